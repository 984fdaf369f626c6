<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtOrg = New System.Windows.Forms.TextBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.txtPass = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Open = New System.Windows.Forms.OpenFileDialog()
        Me.Save = New System.Windows.Forms.SaveFileDialog()
        Me.btnList = New System.Windows.Forms.Button()
        Me.txtEntityName = New System.Windows.Forms.TextBox()
        Me.btnDescribe = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtEntityID = New System.Windows.Forms.TextBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnQuerySingle = New System.Windows.Forms.Button()
        Me.btnQueryMultiple = New System.Windows.Forms.Button()
        Me.btnAttach = New System.Windows.Forms.Button()
        Me.btnRetrieve = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtOrg
        '
        Me.txtOrg.Location = New System.Drawing.Point(311, 41)
        Me.txtOrg.Name = "txtOrg"
        Me.txtOrg.Size = New System.Drawing.Size(182, 20)
        Me.txtOrg.TabIndex = 19
        Me.txtOrg.Text = "SampleTestOrg"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(252, 44)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(24, 13)
        Me.Label26.TabIndex = 18
        Me.Label26.Text = "Org"
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(43, 41)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(203, 20)
        Me.txtURL.TabIndex = 17
        Me.txtURL.Text = "http://crmhost.example:5555/"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(8, 44)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(29, 13)
        Me.Label25.TabIndex = 16
        Me.Label25.Text = "URL"
        '
        'txtPass
        '
        Me.txtPass.Location = New System.Drawing.Point(311, 12)
        Me.txtPass.Name = "txtPass"
        Me.txtPass.Size = New System.Drawing.Size(182, 20)
        Me.txtPass.TabIndex = 15
        Me.txtPass.Text = "YOUR_PASSWORD"
        Me.txtPass.UseSystemPasswordChar = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(252, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Password"
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(8, 15)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(29, 13)
        Me.lblUser.TabIndex = 13
        Me.lblUser.Text = "User"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(43, 12)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(203, 20)
        Me.txtUser.TabIndex = 12
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(11, 67)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(484, 23)
        Me.Button1.TabIndex = 20
        Me.Button1.Text = "Login"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Open
        '
        Me.Open.FileName = "OpenFileDialog1"
        '
        'btnList
        '
        Me.btnList.Location = New System.Drawing.Point(11, 96)
        Me.btnList.Name = "btnList"
        Me.btnList.Size = New System.Drawing.Size(125, 24)
        Me.btnList.TabIndex = 22
        Me.btnList.Text = "List"
        Me.btnList.UseVisualStyleBackColor = True
        '
        'txtEntityName
        '
        Me.txtEntityName.Location = New System.Drawing.Point(67, 126)
        Me.txtEntityName.Name = "txtEntityName"
        Me.txtEntityName.Size = New System.Drawing.Size(209, 20)
        Me.txtEntityName.TabIndex = 23
        '
        'btnDescribe
        '
        Me.btnDescribe.Location = New System.Drawing.Point(142, 97)
        Me.btnDescribe.Name = "btnDescribe"
        Me.btnDescribe.Size = New System.Drawing.Size(134, 23)
        Me.btnDescribe.TabIndex = 24
        Me.btnDescribe.Text = "Describe"
        Me.btnDescribe.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 129)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(33, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Entity"
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(11, 152)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(265, 24)
        Me.btnCreate.TabIndex = 26
        Me.btnCreate.Text = "Create"
        Me.btnCreate.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 185)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(18, 13)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "ID"
        '
        'txtEntityID
        '
        Me.txtEntityID.Location = New System.Drawing.Point(67, 182)
        Me.txtEntityID.Name = "txtEntityID"
        Me.txtEntityID.Size = New System.Drawing.Size(209, 20)
        Me.txtEntityID.TabIndex = 27
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(12, 208)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(265, 24)
        Me.btnUpdate.TabIndex = 29
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnQuerySingle
        '
        Me.btnQuerySingle.Location = New System.Drawing.Point(282, 152)
        Me.btnQuerySingle.Name = "btnQuerySingle"
        Me.btnQuerySingle.Size = New System.Drawing.Size(212, 24)
        Me.btnQuerySingle.TabIndex = 30
        Me.btnQuerySingle.Text = "Query Single"
        Me.btnQuerySingle.UseVisualStyleBackColor = True
        '
        'btnQueryMultiple
        '
        Me.btnQueryMultiple.Location = New System.Drawing.Point(281, 122)
        Me.btnQueryMultiple.Name = "btnQueryMultiple"
        Me.btnQueryMultiple.Size = New System.Drawing.Size(212, 24)
        Me.btnQueryMultiple.TabIndex = 31
        Me.btnQueryMultiple.Text = "Query Multiple"
        Me.btnQueryMultiple.UseVisualStyleBackColor = True
        '
        'btnAttach
        '
        Me.btnAttach.Location = New System.Drawing.Point(281, 208)
        Me.btnAttach.Name = "btnAttach"
        Me.btnAttach.Size = New System.Drawing.Size(211, 24)
        Me.btnAttach.TabIndex = 32
        Me.btnAttach.Text = "Attach"
        Me.btnAttach.UseVisualStyleBackColor = True
        '
        'btnRetrieve
        '
        Me.btnRetrieve.Location = New System.Drawing.Point(12, 238)
        Me.btnRetrieve.Name = "btnRetrieve"
        Me.btnRetrieve.Size = New System.Drawing.Size(265, 24)
        Me.btnRetrieve.TabIndex = 33
        Me.btnRetrieve.Text = "Retrieve"
        Me.btnRetrieve.UseVisualStyleBackColor = True
        '
        'TestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(506, 414)
        Me.Controls.Add(Me.btnRetrieve)
        Me.Controls.Add(Me.btnAttach)
        Me.Controls.Add(Me.btnQueryMultiple)
        Me.Controls.Add(Me.btnQuerySingle)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtEntityID)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnDescribe)
        Me.Controls.Add(Me.txtEntityName)
        Me.Controls.Add(Me.btnList)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.txtOrg)
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me.txtURL)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.txtPass)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Name = "TestForm"
        Me.Text = "TestFirn_"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtOrg As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents txtPass As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Open As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Save As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnList As System.Windows.Forms.Button
    Friend WithEvents txtEntityName As System.Windows.Forms.TextBox
    Friend WithEvents btnDescribe As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtEntityID As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnQuerySingle As System.Windows.Forms.Button
    Friend WithEvents btnQueryMultiple As System.Windows.Forms.Button
    Friend WithEvents btnAttach As System.Windows.Forms.Button
    Friend WithEvents btnRetrieve As System.Windows.Forms.Button
End Class
