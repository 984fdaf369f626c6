' The calls that only a COM caller makes: Status, QueryManual and QueryOperatorList.
Public Class ComCalls
    Inherits Files

    <Fact> Public Sub Status()
        Dim MCRM As CRM = New MSCRM4
        Assert.Equal("NOT READY", MCRM.Status())
        MCRM.Login("http://localhost:5555/|SampleTestOrg|||")
        Assert.Equal("READY", MCRM.Status())
    End Sub

    ' This is the only test that creates accounts, so that it knows all of them.
    <Fact> Public Sub QueryManual()
        Dim MCRM As CRM = New MSCRM4
        MCRM.Login("http://localhost:5555/|SampleTestOrg|||")
        Dim F As String = Out()
        Assert.Equal("NOT FOUND", MCRM.QueryManual("account", F))
        Assert.False(IO.File.Exists(F))
        Dim A As String = MCRM.Create("account", Param("name|String|Acme, Inc")).Substring(3)
        Dim B As String = MCRM.Create("account", Param("accountnumber|String|42", "name|String|Beta")).Substring(3)
        Assert.Equal("OK:2:name,accountid,accountnumber", MCRM.QueryManual("account", F))
        Assert.Equal({"Acme" & Chr(30) & " Inc," & A, "Beta," & B & ",42"}, Lines(F))
    End Sub

    <Fact> Public Sub QueryOperatorList()
        Assert.Equal("Equal,NotEqual,GreaterThan,LessThan,Like,NotLike,Null,NotNull", New MSCRM4().QueryOperatorList())
    End Sub
End Class
