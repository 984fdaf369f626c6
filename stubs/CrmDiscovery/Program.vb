' A stand-in for the CRM 4.0 discovery service, a sign-in service: it answers the SOAP Execute
' calls that CRMDiscovery/Reference.vb sends, for the organizations named on its command line.
' It accepts any user name and password and rebuilds no CRM authentication; a ticket is a new
' Guid. Usage: CrmDiscovery.exe <URL prefix, e.g. http://localhost:5555/> <organization>...
Public Module Program
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Crm As XNamespace = "http://schemas.microsoft.com/crm/2007/CrmDiscoveryService"
    Private ReadOnly Xsi As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"

    Public Sub Main(ByVal Args() As String)
        Dim Prefix As String = Args(0)
        Dim Ids As Dictionary(Of String, Guid) = Args.Skip(1).ToDictionary(Function(O) O, Function(O) Guid.NewGuid())
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Console.WriteLine("Serving " & String.Join(", ", Ids.Keys) & " on " & Prefix)
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Body As XElement
            Try
                Body = New XElement(Crm + "ExecuteResponse", Execute(XDocument.Load(Context.Request.InputStream).Descendants(Crm + "Request").First(), Prefix, Ids))
            Catch ex As Exception
                Context.Response.StatusCode = 500
                Body = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", ex.Message), New XElement("detail", ex.Message))
            End Try
            Context.Response.ContentType = "text/xml; charset=utf-8"
            Using W As New IO.StreamWriter(Context.Response.OutputStream)
                W.Write(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XAttribute(XNamespace.Xmlns + "xsi", Xsi), New XElement(Soap + "Body", Body)).ToString())
            End Using
        Loop
    End Sub

    ' The Response element for a RetrieveOrganizationsRequest or a RetrieveCrmTicketRequest.
    Private Function Execute(ByVal Request As XElement, ByVal Prefix As String, ByVal Ids As Dictionary(Of String, Guid)) As XElement
        Dim Type As String = Request.Attribute(Xsi + "type").Value
        Select Case Type.Substring(Type.IndexOf(":") + 1)
            Case "RetrieveOrganizationsRequest"
                ' Every organization named on the command line is listed for whoever signs in,
                ' whereas the CRM 4.0 discovery service lists only the organizations of the user
                ' whose credentials it checks.
                Return Answer("RetrieveOrganizationsResponse", New XElement(Crm + "OrganizationDetails", Ids.Keys.Select(Function(O) Detail(O, Prefix, Ids))))
            Case "RetrieveCrmTicketRequest"
                Dim Name As String = Request.Element(Crm + "OrganizationName").Value
                If Not Ids.ContainsKey(Name) Then Throw New ArgumentException("The organization " & Name & " is not served here")
                Return Answer("RetrieveCrmTicketResponse", New XElement(Crm + "CrmTicket", Guid.NewGuid().ToString()), Detail(Name, Prefix, Ids), New XElement(Crm + "ExpirationDate", DateTime.UtcNow.AddHours(8).ToString("s")))
            Case Else
                ' Any other request becomes a fault here, whereas the CRM 4.0 discovery service
                ' also answers other requests, such as RetrievePolicyRequest.
                Throw New NotSupportedException(Type & " is not served here")
        End Select
    End Function

    Private Function Answer(ByVal Type As String, ByVal ParamArray Content() As Object) As XElement
        Return New XElement(Crm + "Response", New XAttribute(Xsi + "type", Type), Content)
    End Function

    Private Function Detail(ByVal Organization As String, ByVal Prefix As String, ByVal Ids As Dictionary(Of String, Guid)) As XElement
        Return New XElement(Crm + "OrganizationDetail",
            New XElement(Crm + "OrganizationId", Ids(Organization)),
            New XElement(Crm + "OrganizationName", Organization),
            New XElement(Crm + "FriendlyName", Organization),
            New XElement(Crm + "CrmMetadataServiceUrl", Prefix & "MSCRMServices/2007/MetadataService.asmx"),
            New XElement(Crm + "CrmServiceUrl", Prefix & "MSCRMServices/2007/CrmService.asmx"))
    End Function
End Module
