' The rules, branches and error paths that the jobs rest on.
Public Class Rules
    Inherits Files

    Private ReadOnly MCRM As CRM = New MSCRM4

    Public Sub New()
        MCRM.Login("http://localhost:5555/|SampleTestOrg|||")
    End Sub

    Private Function Unique() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    <Fact> Public Sub MissingNamesAndFiles()
        Dim Missing As String = Out()
        Dim ID As String = Guid.NewGuid().ToString()
        Assert.Equal("ERROR: Entity Type Not Specified", MCRM.Create("", Param("lastname|String|X")))
        Assert.Equal("ERROR: Entity Type Not Specified", MCRM.QueryMultiple("", "", False, 25, Param("lastname|Equal|X"), Out()))
        Assert.Equal("ERROR: From File " & Missing & " Does Not Exist", MCRM.Create("contact", Missing))
        Assert.Equal("ERROR: From File " & Missing & " Does Not Exist", MCRM.Update("contact", ID, Missing))
        Assert.Equal("ERROR: From File " & Missing & " Does Not Exist", MCRM.QuerySingle("contact", "", False, Missing))
        Assert.Equal("ERROR: Required Parameter EntityID empty", MCRM.Attach("contact", "", "a.txt", Missing))
        Assert.Equal("ERROR: File not found " & Missing, MCRM.Attach("contact", ID, "a.txt", Missing))
    End Sub

    ' The server's faults come back as text, each through its own catch.
    <Fact> Public Sub UnknownIdsAndEntities()
        Dim ID As String = Guid.NewGuid().ToString()
        Dim R As String = MCRM.Retrieve("contact", ID, Out())
        Assert.StartsWith("ERROR:", R)
        Assert.Contains("No contact with the id " & ID & " exists", R)
        R = MCRM.Update("contact", ID, Param("lastname|String|X"))
        Assert.StartsWith("ERROR: OrganizationServiceFault.  Code: ", R)
        Assert.Contains("Message: No contact with the id " & ID & " exists", R)
        Assert.Contains("Message: The entity nosuch does not exist", MCRM.Create("nosuch", Param("lastname|String|X")))
        Assert.StartsWith("ERROR: The entity nosuch does not exist ", MCRM.QuerySingle("nosuch", "", False, Param("lastname|Equal|X")))
        Assert.StartsWith("ERROR:", MCRM.DescribeEntity("nosuch", Out()))
    End Sub

    ' No match gives NOT FOUND and leaves the output file alone.
    <Fact> Public Sub NotFound()
        Dim F As String = Out()
        Assert.Equal("NOT FOUND", MCRM.QuerySingle("contact", "firstname", False, Param("lastname|Equal|" & Unique())))
        Assert.Equal("NOT FOUND", MCRM.QueryMultiple("contact", "firstname", False, 25, Param("lastname|Equal|" & Unique()), F))
        Assert.False(IO.File.Exists(F))
    End Sub

    ' Blank lines are skipped, the value is the rest of the line, and the type column picks the
    ' property; a type that StringToProperty doesn't know, or a picklist that is no number, sends
    ' nothing, and a value that fails to convert is an error.
    <Fact> Public Sub ParamFileAndFieldTypes()
        Dim Parent As String = Guid.NewGuid().ToString()
        Dim ID As String = MCRM.Create("contact", Param("lastname|String|Smith, Jr|Sr", "", "numberofchildren|Integer|3", "donotemail|Boolean|yes", "gendercode|Picklist|2",
            "statuscode|Status|3", "parentcustomerid|Customer|account " & Parent, "creditlimit|Money|12.50", "birthdate|DateTime|2026-02-01 09:30", "description|Text|x")).Substring(3)
        Assert.Equal("OK", MCRM.Update("contact", ID, Param("gendercode|Picklist|x", "statecode|State|Inactive")))
        Dim F As String = Out()
        Assert.Equal("OK", MCRM.Retrieve("contact", ID, F))
        Assert.Equal({"lastname|Smith" & Chr(30) & " Jr|Sr", "numberofchildren|3", "donotemail|True", "gendercode|2", "statuscode|3", "parentcustomerid|" & Parent,
            "creditlimit|12.50", "birthdate|2026-02-01T09:30:00", "contactid|" & ID, "statecode|Inactive"}, Lines(F))
        Assert.StartsWith("ERROR: System.ArgumentException: Field parentcustomerid: ", MCRM.Create("contact", Param("lastname|String|X", "parentcustomerid|Customer|account " & ID.Substring(1))))
        Assert.Equal("OK:3,True", MCRM.QuerySingle("contact", "numberofchildren,donotemail", False, Param("contactid|Equal|" & ID)))
    End Sub

    ' UseOr joins the conditions with Or; Like takes % wildcards; an operator name that isn't
    ' known is an error.
    <Fact> Public Sub Conditions()
        Dim Name As String = Unique()
        Dim A As String = MCRM.Create("contact", Param("lastname|String|" & Name & "A", "firstname|String|Ann")).Substring(3)
        Dim B As String = MCRM.Create("contact", Param("lastname|String|" & Name & "B", "firstname|String|Bob")).Substring(3)
        Dim Query As String = Param("lastname|Equal|" & Name & "A", "firstname|Equal|Bob")
        Assert.Equal("NOT FOUND", MCRM.QuerySingle("contact", "contactid", False, Query))
        Assert.StartsWith("ERROR: System.ArgumentException: Unknown Operator Equals", MCRM.QuerySingle("contact", "contactid", False, Param("lastname|Equals|" & Name & "A")))
        Dim F As String = Out()
        Assert.Equal("OK:2:contactid", MCRM.QueryMultiple("contact", "contactid", True, 25, Query, F))
        Assert.Equal({A, B}, Lines(F))
        Assert.Equal("OK:" & B, MCRM.QuerySingle("contact", "contactid", False, Param("lastname|Like|" & Name & "%", "firstname|NotLike|A%")))
    End Sub

    ' RowCount bounds the rows; with no columns each row is the record's id.
    <Fact> Public Sub RowCountAndNoColumns()
        Dim Name As String = Unique()
        Dim A As String = MCRM.Create("contact", Param("lastname|String|" & Name)).Substring(3)
        MCRM.Create("contact", Param("lastname|String|" & Name))
        Dim F As String = Out()
        Assert.Equal("OK:1:", MCRM.QueryMultiple("contact", "", False, 1, Param("lastname|Equal|" & Name), F))
        Assert.Equal({A}, Lines(F))
        Assert.Equal("OK:" & A, MCRM.QuerySingle("contact", "", False, Param("lastname|Equal|" & Name)))
    End Sub
End Class
