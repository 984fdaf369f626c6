' One test for each TestForm button, through MSCRM4 held as CRM the way TestForm holds it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute above turns off parallel test runs, since every test here works in the
''' one shared local organization.
''' </summary>
Public Class Jobs
    Inherits Files

    Private ReadOnly MCRM As CRM = New MSCRM4

    Public Sub New()
        ' Asserting the "OK" here makes every test fail at once if the server can't be reached.
        Assert.Equal("OK", MCRM.Login("http://localhost:5555/|SampleTestOrg|||"))
    End Sub

    ' A new contact with a last name of its own, so that records of other tests don't match.
    Private Function NewContact(ByRef LastName As String) As String
        ' The GUID suffix keeps the last name unique, and the ByRef parameter hands it back for
        ' queries and expected lines.
        LastName = "Smith" & Guid.NewGuid().ToString("N")
        Dim R As String = MCRM.Create("contact", Param("firstname|String|Fred", "lastname|String|" & LastName, "emailaddress1|String|fred@example.com"))
        ' Create answers "OK:" followed by the new id, which Substring(3) strips off.
        Assert.StartsWith("OK:", R)
        Return R.Substring(3)
    End Function

    <Fact> Public Sub Login()
        Assert.Equal("OK", MCRM.Login("http://localhost:5555/|SampleTestOrg|||"))
    End Sub

    <Fact> Public Sub List()
        Dim F As String = Out()
        Assert.Equal("OK", MCRM.ListEntities(F))
        ' ListEntities writes one name|label line per entity.
        Assert.Equal({"contact|Contact", "account|Account", "annotation|Note"}, Lines(F))
    End Sub

    <Fact> Public Sub Describe()
        Dim F As String = Out()
        Assert.Equal("OK", MCRM.DescribeEntity("contact", F))
        Dim L() As String = Lines(F)
        ' Each line is name|label|type, then four Y/N flags, then an extra field that lists
        ' picklist options or lookup targets.
        Assert.Contains("lastname|Last Name|String|Y|Y|Y|Y|", L)
        Assert.Contains("statuscode|Status Reason|Status|Y|Y|Y|N|", L)
        Assert.Contains("gendercode|Gender|Picklist|Y|Y|Y|N|options={1,Male;2,Female}", L)
        Assert.Contains("statecode|Status|State|N|Y|Y|Y|options={0,Active;1,Inactive}", L)
        ' versionnumber has no display label and is left out.
        Assert.DoesNotContain(L, Function(X) X.StartsWith("versionnumber"))
        ' F is reused for the second entity's description.
        Assert.Equal("OK", MCRM.DescribeEntity("account", F))
        Assert.Contains("primarycontactid|Primary Contact|Lookup|Y|Y|Y|N|linktotypes={contact}", Lines(F))
    End Sub

    <Fact> Public Sub CreateAndRetrieve()
        Dim LastName As String = Nothing
        Dim ID As String = NewContact(LastName)
        Dim F As String = Out()
        Assert.Equal("OK", MCRM.Retrieve("contact", ID, F))
        ' Retrieve writes attribute|value lines in the order the fields were set, with the id
        ' last.
        Assert.Equal({"firstname|Fred", "lastname|" & LastName, "emailaddress1|fred@example.com", "contactid|" & ID}, Lines(F))
    End Sub

    <Fact> Public Sub Update()
        Dim LastName As String = Nothing
        Dim ID As String = NewContact(LastName)
        Assert.Equal("OK", MCRM.Update("contact", ID, Param("firstname|String|Frederick", "telephone1|String|555 0100")))
        Dim F As String = Out()
        MCRM.Retrieve("contact", ID, F)
        ' Changed fields keep their place, and a newly set field such as telephone1 comes after
        ' the id.
        Assert.Equal({"firstname|Frederick", "lastname|" & LastName, "emailaddress1|fred@example.com", "contactid|" & ID, "telephone1|555 0100"}, Lines(F))
    End Sub

    <Fact> Public Sub QuerySingle()
        Dim LastName As String = Nothing
        Dim ID As String = NewContact(LastName)
        ' The answer is "OK:" followed by the chosen columns joined by commas; fullname is empty
        ' here, so the line ends with a comma.
        Assert.Equal("OK:" & ID & ",Fred,fred@example.com,", MCRM.QuerySingle("contact", "contactid,firstname,emailaddress1,fullname", False, Param("lastname|Equal|" & LastName)))
        ' A first column that the record lacks still keeps its place.
        Assert.Equal("OK:,Fred", MCRM.QuerySingle("contact", "telephone1,firstname", False, Param("lastname|Equal|" & LastName)))
    End Sub

    <Fact> Public Sub QueryMultiple()
        Dim LastName As String = Nothing
        NewContact(LastName)
        NewContact(Nothing)
        ' The update gives a third contact the shared last name, so two records match, while the
        ' contact with a name of its own doesn't.
        MCRM.Update("contact", NewContact(Nothing), Param("lastname|String|" & LastName, "firstname|String|Ann"))
        Dim F As String = Out()
        ' The answer is OK:count:columns, and the file gets one comma-joined row per match; 25
        ' bounds the rows.
        Assert.Equal("OK:2:firstname,lastname,emailaddress1", MCRM.QueryMultiple("contact", "firstname,lastname,emailaddress1", False, 25, Param("lastname|Equal|" & LastName), F))
        Assert.Equal({"Fred," & LastName & ",fred@example.com", "Ann," & LastName & ",fred@example.com"}, Lines(F))
    End Sub

    <Fact> Public Sub Attach()
        Dim ID As String = NewContact(Nothing)
        Dim Doc As String = Out()
        IO.File.WriteAllText(Doc, "Hello")
        Dim R As String = MCRM.Attach("contact", ID, "a.txt", Doc)
        ' Attach answers "OK: " followed by the new note's id, hence Substring(4).
        Assert.StartsWith("OK: ", R)
        Dim F As String = Out()
        Assert.Equal("OK", MCRM.Retrieve("annotation", R.Substring(4), F))
        ' The note stores the name as both subject and filename, and the content as base64:
        ' "Hello" becomes SGVsbG8=.
        Assert.Equal({"subject|a.txt", "filename|a.txt", "mimetype|application/octet-stream", "objectid|" & ID, "documentbody|SGVsbG8=", "annotationid|" & R.Substring(4)}, Lines(F))
    End Sub
End Class
