''' <summary>
''' A Windows form where each button passes form text, and usually a file path picked in the Open or
''' Save dialog, to one call on the shared MCRM object. Most handlers show the returned string in a
''' message box. MCRM is created as an MSCRM4 when the form loads, so every handler depends on Load
''' having run first. QuerySingle writes its result into txtEntityID, and Update, Attach and
''' Retrieve later read that box.
''' </summary>
Public Class TestForm
    ''' <summary>
    ''' The single back-end instance shared by every handler; it stays Nothing until Load runs.
    ''' </summary>
    Private MCRM As CRM
    Private Sub TestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MCRM = New MSCRM4
    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Dim strResponse As String
        ' With no user name, the login string ends in three empty fields, e.g. "u|o|||"; otherwise
        ' user and password fill the last two fields after an empty third, e.g. "u|o||name|pw".
        If txtUser.Text.Length = 0 Then
            strResponse = MCRM.Login(txtURL.Text & "|" & txtOrg.Text & "|||")
        Else
            strResponse = MCRM.Login(txtURL.Text & "|" & txtOrg.Text & "||" & txtUser.Text & "|" & txtPass.Text)
        End If
        ' The OkCancel buttons are shown, but which one is pressed is never read.
        MsgBox(strResponse, MsgBoxStyle.OkCancel, "CRM Response")
    End Sub

    Private Sub btnList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnList.Click
        If Save.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim File As String = Save.FileName
        MsgBox(MCRM.ListEntities(File))
    End Sub

    Private Sub btnDescribe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDescribe.Click
        If Save.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim File As String = Save.FileName
        MsgBox(MCRM.DescribeEntity(txtEntityName.Text, File))
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        If Open.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim File As String = Open.FileName
        MsgBox(MCRM.Create(txtEntityName.Text, File))
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        If Open.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim File As String = Open.FileName
        MsgBox(MCRM.Update(txtEntityName.Text, txtEntityID.Text, File))
    End Sub

    Private Sub btnQuerySingle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuerySingle.Click
        If Open.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim strFile As String = Open.FileName
        ' The field list is the entity name plus "id" and three fixed attributes, so "contact"
        ' asks for "contactid,firstname,emailaddress1,fullname".
        txtEntityID.Text = MCRM.QuerySingle(txtEntityName.Text, txtEntityName.Text & "id" & ",firstname,emailaddress1,fullname", False, strFile)
    End Sub

    Private Sub btnQueryMultiple_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQueryMultiple.Click
        If Open.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        ' This exits early on an empty path even after OK, before the second dialog opens.
        If Open.FileName.Length = 0 Then
            Exit Sub
        End If
        If Save.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        If Save.FileName.Length = 0 Then
            Exit Sub
        End If
        ' Both an input and an output file are needed; the 25 and False are passed as fixed
        ' values.
        MsgBox(MCRM.QueryMultiple(txtEntityName.Text, "firstname,lastname,emailaddress1", False, 25, Open.FileName, Save.FileName))
    End Sub

    Private Sub btnAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttach.Click
        If Open.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        If Open.FileName.Length = 0 Then
            Exit Sub
        End If

        ' The attachment name is the path without its folder, so "C:\docs\a.pdf" gives "a.pdf".
        MsgBox(MCRM.Attach(txtEntityName.Text, txtEntityID.Text, IO.Path.GetFileName(Open.FileName), Open.FileName))
    End Sub

    Private Sub btnRetrieve_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRetrieve.Click
        If Save.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        If Save.FileName.Length = 0 Then
            Exit Sub
        End If
        ' Every "OK:" in the ID box is removed before use, so a prefixed response left there still
        ' yields the bare ID.
        MsgBox(MCRM.Retrieve(txtEntityName.Text, Replace(txtEntityID.Text, "OK:", ""), Save.FileName))
    End Sub
End Class
