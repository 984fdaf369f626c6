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
        Me.lblOrg = New System.Windows.Forms.Label()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.lblURL = New System.Windows.Forms.Label()
        Me.txtPass = New System.Windows.Forms.TextBox()
        Me.lblPass = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.Open = New System.Windows.Forms.OpenFileDialog()
        Me.Save = New System.Windows.Forms.SaveFileDialog()
        Me.btnList = New System.Windows.Forms.Button()
        Me.txtEntityName = New System.Windows.Forms.TextBox()
        Me.btnDescribe = New System.Windows.Forms.Button()
        Me.lblEntity = New System.Windows.Forms.Label()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.lblID = New System.Windows.Forms.Label()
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
        'lblOrg
        '
        Me.lblOrg.AutoSize = True
        Me.lblOrg.Location = New System.Drawing.Point(252, 44)
        Me.lblOrg.Name = "lblOrg"
        Me.lblOrg.Size = New System.Drawing.Size(24, 13)
        Me.lblOrg.TabIndex = 18
        Me.lblOrg.Text = "Org"
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(43, 41)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(203, 20)
        Me.txtURL.TabIndex = 17
        Me.txtURL.Text = "http://crmhost.example:5555/"
        '
        'lblURL
        '
        Me.lblURL.AutoSize = True
        Me.lblURL.Location = New System.Drawing.Point(8, 44)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(29, 13)
        Me.lblURL.TabIndex = 16
        Me.lblURL.Text = "URL"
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
        'lblPass
        '
        Me.lblPass.AutoSize = True
        Me.lblPass.Location = New System.Drawing.Point(252, 15)
        Me.lblPass.Name = "lblPass"
        Me.lblPass.Size = New System.Drawing.Size(53, 13)
        Me.lblPass.TabIndex = 14
        Me.lblPass.Text = "Password"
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
        'btnLogin
        '
        Me.btnLogin.Location = New System.Drawing.Point(11, 67)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(484, 23)
        Me.btnLogin.TabIndex = 20
        Me.btnLogin.Text = "Login"
        Me.btnLogin.UseVisualStyleBackColor = True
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
        'lblEntity
        '
        Me.lblEntity.AutoSize = True
        Me.lblEntity.Location = New System.Drawing.Point(12, 129)
        Me.lblEntity.Name = "lblEntity"
        Me.lblEntity.Size = New System.Drawing.Size(33, 13)
        Me.lblEntity.TabIndex = 25
        Me.lblEntity.Text = "Entity"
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
        'lblID
        '
        Me.lblID.AutoSize = True
        Me.lblID.Location = New System.Drawing.Point(12, 185)
        Me.lblID.Name = "lblID"
        Me.lblID.Size = New System.Drawing.Size(18, 13)
        Me.lblID.TabIndex = 28
        Me.lblID.Text = "ID"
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
        Me.Controls.Add(Me.lblID)
        Me.Controls.Add(Me.txtEntityID)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.lblEntity)
        Me.Controls.Add(Me.btnDescribe)
        Me.Controls.Add(Me.txtEntityName)
        Me.Controls.Add(Me.btnList)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.txtOrg)
        Me.Controls.Add(Me.lblOrg)
        Me.Controls.Add(Me.txtURL)
        Me.Controls.Add(Me.lblURL)
        Me.Controls.Add(Me.txtPass)
        Me.Controls.Add(Me.lblPass)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Name = "TestForm"
        Me.Text = "TestFirn_"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtOrg As System.Windows.Forms.TextBox
    Friend WithEvents lblOrg As System.Windows.Forms.Label
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents lblURL As System.Windows.Forms.Label
    Friend WithEvents txtPass As System.Windows.Forms.TextBox
    Friend WithEvents lblPass As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents Open As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Save As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnList As System.Windows.Forms.Button
    Friend WithEvents txtEntityName As System.Windows.Forms.TextBox
    Friend WithEvents btnDescribe As System.Windows.Forms.Button
    Friend WithEvents lblEntity As System.Windows.Forms.Label
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents lblID As System.Windows.Forms.Label
    Friend WithEvents txtEntityID As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnQuerySingle As System.Windows.Forms.Button
    Friend WithEvents btnQueryMultiple As System.Windows.Forms.Button
    Friend WithEvents btnAttach As System.Windows.Forms.Button
    Friend WithEvents btnRetrieve As System.Windows.Forms.Button
End Class
