' Login with a user name, against the discovery stand-in started here on a free local port.
Public Class DiscoveryLogin
    Inherits Files

    Private Shared ReadOnly URL As String = StartDiscovery()

    Private Shared Function StartDiscovery() As String
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Dim Prefix As String = "http://localhost:" & Port & "/"
        Dim T As New Threading.Thread(Sub() Global.CrmDiscovery.Program.Main({Prefix, "SampleTestOrg"})) With {.IsBackground = True}
        T.Start()
        For I As Integer = 1 To 50
            Try
                Using New Net.Sockets.TcpClient("localhost", Port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return Prefix
    End Function

    <Fact> Public Sub LoginWithUserName()
        Dim MCRM As CRM = New MSCRM4
        Assert.Equal("OK", MCRM.Login(URL & "|SampleTestOrg||fred|secret"))
        Assert.Equal("READY", MCRM.Status())
        Dim ID As String = MCRM.Create("contact", Param("lastname|String|Ticket")).Substring(3)
        Dim F As String = Out()
        Assert.Equal("OK", MCRM.Retrieve("contact", ID, F))
        Assert.Equal({"lastname|Ticket", "contactid|" & ID}, Lines(F))
    End Sub

    ' No organization matches: Login answers an error, and no service, not even the one of
    ' an earlier Login, stays set.
    <Fact> Public Sub LoginWithUnknownOrganization()
        Dim MCRM As CRM = New MSCRM4
        Assert.Equal("OK", MCRM.Login(URL & "|SampleTestOrg||fred|secret"))
        Assert.Equal("ERROR: Organization OtherOrg Not Found", MCRM.Login(URL & "|OtherOrg||fred|secret"))
        Assert.Equal("NOT READY", MCRM.Status())
    End Sub
End Class
