' Connects a COM caller to an organization service and passes data through strings and files.
' Login splits a pipe-delimited string, builds an OrganizationServiceProxy and stores it in CRM;
' every data method then calls through CRM, so Login must succeed first. Retrieve, DescribeEntity,
' ListEntities, QueryManual and QueryMultiple write pipe- or comma-delimited lines to a UTF-8 file
' the caller names. Create, Update and the query filters instead read entries from a ParamFile.
' AttributeToString turns service values into text and StringToValue turns text into service
' values, and each public method reports its outcome as a string starting "OK", "NOT FOUND", "NOT
' READY" or "ERROR".
Imports System.IO
Imports System.ServiceModel.Description
Imports System.ServiceModel
Imports System.Windows.Forms.Form
Imports System.Text
Imports Microsoft.Win32
Imports System.IdentityModel.Tokens
Imports System.IdentityModel.Protocols
Imports System.Runtime.InteropServices


Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Sdk.Client
Imports Microsoft.Crm.Sdk
Imports Microsoft.Crm.Sdk.Query
Imports Microsoft.Xrm.Sdk.Query
Imports Microsoft.Xrm.Sdk.Messages
Imports Microsoft.Xrm.Sdk.Metadata

Imports QUAROVIO.EMAIL2DB.Microsoft.Crm.Sdk.Samples


<ComClass(MSCRM2011.ClassId, MSCRM2011.InterfaceId, MSCRM2011.EventsId)> _
Public Class MSCRM2011
    Inherits QUAROVIO.EMAIL2DB.CRM

    ''' <summary>
    ''' COM clients bind to the class, interface and events by these identifiers, and RegisterClass
    ''' writes its keys under the class identifier, so changing them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "bddf45f7-7585-4f7e-bdda-55971bc33cc8"
    Public Const InterfaceId As String = "3d94d220-9282-4a07-b93a-69e4a011067f"
    Public Const EventsId As String = "9ae40de2-a617-42fd-a142-5f608d1b632a"

    ''' <summary>
    ''' Connection settings, filled only by Login from the first five pipe-separated fields of its
    ''' argument.
    ''' </summary>
    Private URL As String
    Private Organization As String
    Private Domain As String
    Private Username As String
    Private Password As String

    ''' <summary>
    ''' The service every data method calls. It stays Nothing until Login succeeds, and Status
    ''' reports that as "NOT READY"; a data method called before Login fails and returns its "ERROR"
    ''' text from the catch.
    ''' </summary>
    Private CRM As IOrganizationService
    ''' <summary>
    ''' Holds the same proxy object that Login also stores in CRM.
    ''' </summary>
    Private Proxy As OrganizationServiceProxy
    ''' <summary>
    ''' Shared by every StreamWriter here; the parameterless UTF8Encoding writes no byte order mark,
    ''' so output files start directly with data.
    ''' </summary>
    Private UTF8 As New UTF8Encoding

    ''' <summary>
    ''' The AppDomain that New attaches FatalHandler to.
    ''' </summary>
    Private CDomain As AppDomain

    ''' <summary>
    ''' Fixed dispatch identifiers for each COM member, so late-bound callers keep resolving the
    ''' same member. Values must stay unique and unchanged once clients depend on them.
    ''' </summary>
    Private Enum ComDispId
        Attach = 100
        Create = 101
        DescribeEntity = 102
        Init = 103
        ListEntities = 104
        Login = 105
        QueryManual = 106
        QueryMultiple = 107
        QueryOperatorList = 108
        QuerySingle = 109
        Retrieve = 110
        Status = 111
        Update = 112
        Version = 113
    End Enum

#Region "ComRegister"

    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds Control, MiscStatus, TypeLib and
    ''' Version subkeys under the class's CLSID key. It needs that key to exist already, because
    ''' OpenSubKey opens it for writing rather than creating it.
    ''' </summary>
    <ComRegisterFunction()> _
    Shared Sub RegisterClass(ByVal t As Type)
        Dim k As RegistryKey

        ' Format "B" gives the GUID in braces, the form used for CLSID key names.
        Dim sKey As String = "CLSID\\" + t.GUID.ToString("B")
        k = Registry.ClassesRoot.OpenSubKey(sKey, True)

        ' Control key
        k.CreateSubKey("Control").Close()

        ' MiscStatus key
        Dim subKey As RegistryKey = k.CreateSubKey("MiscStatus")
        subKey.SetValue("", "131201")
        subKey.Close()

        ' TypeLib key
        subKey = k.CreateSubKey("TypeLib")
        ' Records the assembly's type library GUID, also in braced form, as the TypeLib default
        ' value.
        Dim libid As Guid = Marshal.GetTypeLibGuidForAssembly(t.Assembly)
        subKey.SetValue("", libid.ToString("B"))
        subKey.Close()

        ' Version key
        subKey = k.CreateSubKey("Version")
        Dim assemblyVersion As Version = t.Assembly.GetName.Version
        Dim sVersion As String = assemblyVersion.ToString
        If sVersion = "0.0.0.0" Then
            sVersion = "1.0"
        End If
        subKey.SetValue("", sVersion)
        subKey.Close()
        k.Close()
    End Sub

    ''' <summary>
    ''' Runs on COM unregistration. DeleteSubKeyTree removes the CLSID key together with every
    ''' subkey RegisterClass added, and it throws if the key is absent.
    ''' </summary>
    <ComUnregisterFunction()> _
    Shared Sub UnregisterClass(ByVal t As Type)
        Dim sKey As String = "CLSID\\" + t.GUID.ToString("B")
        Registry.ClassesRoot.DeleteSubKeyTree(sKey)
    End Sub

#End Region

    ''' <summary>
    ''' Each new instance adds another FatalHandler subscription to the same current AppDomain.
    ''' </summary>
    Public Sub New()

        CDomain = System.AppDomain.CurrentDomain

        AddHandler CDomain.UnhandledException, AddressOf FatalHandler

    End Sub

    ''' <summary>
    ''' The runtime calls this for exceptions that no code in the AppDomain catches. A handler here
    ''' cannot prevent the process from terminating.
    ''' </summary>
    Public Sub FatalHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
    End Sub

    ''' <summary>
    ''' Required by the base class. Nothing is prepared here; Login alone makes the instance usable.
    ''' </summary>
    <DispId(ComDispId.Init)> _
    Public Overrides Sub Init()

    End Sub


    ''' <summary>
    ''' Gets attribute metadata for one entity and writes one line per attribute that has a
    ''' localized display name. Each line holds the logical name, display name, type name, the
    ''' create, update and read flags and a required flag through BoolToY, then type-specific data,
    ''' all joined with "|". Returns "OK" or "ERROR:" plus the exception text, and on failure the
    ''' file may be left partly written.
    ''' </summary>
    <DispId(ComDispId.DescribeEntity)> _
    Public Overrides Function DescribeEntity(ByVal EntityName As String, ByVal ToFile As String) As String
        Dim Request As New RetrieveEntityRequest
        Dim Response As RetrieveEntityResponse
        Dim sOut As StreamWriter = Nothing
        Dim Att As AttributeMetadata
        Dim sDisplayName As String
        Dim sFieldData As String
        Dim sOutR As String

        Try

            ' Without the Attributes filter, Response.EntityMetadata.Attributes would not be
            ' populated and the loop below would have nothing to write.
            Request.EntityFilters = EntityFilters.Attributes
            Request.LogicalName = EntityName
            Response = CRM.Execute(Request)

            ' False overwrites any existing file rather than appending to it.
            sOut = New StreamWriter(ToFile, False, UTF8)

            For Each Att In Response.EntityMetadata.Attributes
                Dim s As New System.Text.StringBuilder()
                Dim TypeCode As AttributeTypeCode = Att.AttributeType

                ' Lookups produce "linktotypes={target1,target2}" from Targets. Picklist, state
                ' and status attributes produce "options={value,label;value,label}", so options 1
                ' "Active" and 2 "Inactive" give "options={1,Active;2,Inactive}". Every other type
                ' leaves the field data empty.
                Select Case TypeCode
                    Case AttributeTypeCode.Lookup
                        With DirectCast(Att, LookupAttributeMetadata)
                            s.Append("linktotypes={" & Join(.Targets, ",") + "}")
                        End With
                    Case AttributeTypeCode.Picklist
                        Dim first As Boolean = True
                        s.Append("options={")
                        With DirectCast(Att, PicklistAttributeMetadata)
                            For Each OptionMetadata In DirectCast(.OptionSet, OptionSetMetadata).Options
                                ' The first flag places ";" before each option except the first.
                                If Not first Then s.Append(";") Else first = False
                                s.Append(OptionMetadata.Value.ToString)
                                s.Append(",")
                                s.Append(OptionMetadata.Label.UserLocalizedLabel.Label.ToString())
                            Next
                        End With
                        s.Append("}")
                    Case AttributeTypeCode.State
                        Dim first As Boolean = True
                        s.Append("options={")
                        With DirectCast(Att, StateAttributeMetadata)
                            For Each OptionMetadata In DirectCast(.OptionSet, OptionSetMetadata).Options
                                If Not first Then s.Append(";") Else first = False
                                s.Append(OptionMetadata.Value.ToString)
                                s.Append(",")
                                s.Append(OptionMetadata.Label.UserLocalizedLabel.Label.ToString())
                            Next
                        End With
                        s.Append("}")

                    Case AttributeTypeCode.Status
                        Dim first As Boolean = True
                        s.Append("options={")
                        With DirectCast(Att, StatusAttributeMetadata)
                            For Each OptionMetadata In DirectCast(.OptionSet, OptionSetMetadata).Options
                                If Not first Then s.Append(";") Else first = False
                                s.Append(OptionMetadata.Value.ToString)
                                s.Append(",")
                                s.Append(OptionMetadata.Label.UserLocalizedLabel.Label.ToString())
                            Next
                        End With
                        s.Append("}")

                    Case Else
                End Select

                ' DisplayName or its UserLocalizedLabel can be Nothing. Either case gives an empty
                ' name, and that attribute is then skipped.
                If Att.DisplayName Is Nothing Then
                    sDisplayName = ""
                Else
                    If Att.DisplayName.UserLocalizedLabel Is Nothing Then
                        sDisplayName = ""
                    Else
                        sDisplayName = Att.DisplayName.UserLocalizedLabel.Label.ToString()
                    End If
                End If

                sFieldData = s.ToString()

                ' Attributes without a display name are omitted, so the file can have fewer lines
                ' than the entity has attributes.
                If sDisplayName.Length > 0 Then

                    ' The required flag counts only SystemRequired and ApplicationRequired;
                    ' Recommended and None both count as not required.
                    sOut.WriteLine(Join( _
                       {Att.LogicalName, _
                       Att.DisplayName.UserLocalizedLabel.Label.ToString(), _
                       TypeCode.ToString("G"), _
                       BoolToY(Att.IsValidForCreate), _
                       BoolToY(Att.IsValidForUpdate), _
                       BoolToY(Att.IsValidForRead), _
                       BoolToY((Att.RequiredLevel.Value = AttributeRequiredLevel.SystemRequired _
                        Or Att.RequiredLevel.Value = AttributeRequiredLevel.ApplicationRequired _
                        )), _
                       sFieldData}, "|"))

                End If
            Next

            ' This is reached only after every attribute line has been written.
            sOutR = "OK"

        Catch exThrown As Exception

            sOutR = "ERROR:" + exThrown.ToString()

        Finally

            ' The writer is closed on success and on failure, which flushes whatever lines were
            ' written before an error.
            If Not sOut Is Nothing Then
                sOut.Close()
                sOut = Nothing
            End If

        End Try

        Return sOutR
    End Function

    ''' <summary>
    ''' Writes "logicalname|display name" for each entity that has a localized display name and
    ''' skips the rest. Returns "OK" or "ERROR:" plus the exception text.
    ''' </summary>
    <DispId(ComDispId.ListEntities)> _
    Public Overrides Function ListEntities(ByVal ToFile As String) As String

        Dim MetaDataRequest As New RetrieveAllEntitiesRequest
        Dim MetaDataResponse As RetrieveAllEntitiesResponse
        Dim sOut As StreamWriter = Nothing
        Dim sDisplayName As String
        Dim sOutR As String

        Try

            ' The Entity filter returns entity-level metadata only and no attributes, which is all
            ' these lines need.
            MetaDataRequest.EntityFilters = EntityFilters.Entity
            ' This includes customizations that are not yet published in the returned metadata.
            MetaDataRequest.RetrieveAsIfPublished = True

            MetaDataResponse = CRM.Execute(MetaDataRequest)

            sOut = New StreamWriter(ToFile, False, UTF8)

            For Each Entity As EntityMetadata In MetaDataResponse.EntityMetadata
                If Entity.DisplayName Is Nothing Then
                    sDisplayName = ""
                Else
                    If Entity.DisplayName.UserLocalizedLabel Is Nothing Then
                        sDisplayName = ""
                    Else
                        sDisplayName = Entity.DisplayName.UserLocalizedLabel.Label.ToString()
                    End If
                End If

                If sDisplayName.Length > 0 Then
                    sOut.WriteLine(Join(
                        {Entity.LogicalName, sDisplayName}, "|"))
                End If
            Next

            sOutR = "OK"

        Catch exThrown As Exception

            sOutR = "ERROR:" + exThrown.ToString()

        Finally

            If Not sOut Is Nothing Then
                sOut.Close()
                sOut = Nothing
            End If

        End Try

        Return sOutR
    End Function

    ''' <summary>
    ''' LoginParams must be "url|organization|domain|username|password". With fewer than five fields
    ''' the indexing throws and "ERROR: " is returned, and fields after the fifth are ignored. A
    ''' value containing "|" would be split, because the split has no escaping.
    ''' </summary>
    <DispId(ComDispId.Login)> _
    Public Overrides Function Login(ByVal LoginParams As String) As String
        Dim s As String()
        Dim config As ServerConnection.Configuration
        Dim Helper As ServerConnection

        Try

            s = LoginParams.Split("|"c)

            URL = s(0)
            Organization = s(1)
            Domain = s(2)
            Username = s(3)
            Password = s(4)

            Helper = New ServerConnection
            config = New ServerConnection.Configuration
            config = Helper.GetServerConfiguration(URL, Username, Password, Domain, Organization)

            ' CRM is replaced only after the helper and the proxy constructor both succeed, so a
            ' failed Login leaves any earlier connection in place.
            Proxy = New OrganizationServiceProxy(config.OrganizationUri, config.HomeRealmUri, config.Credentials, config.DeviceCredentials)

            Me.CRM = Proxy

            Return "OK"

        Catch ex As Exception
            Return "ERROR: " + ex.ToString()
        End Try

    End Function

    ''' <summary>
    ''' Fetches one record with all columns and writes "attribute|value" per returned attribute.
    ''' Null values are written as empty, and all other values go through AttributeToString.
    ''' EntityID must parse as a GUID, otherwise the error is returned as "ERROR:".
    ''' </summary>
    <DispId(ComDispId.Retrieve)> _
    Public Overrides Function Retrieve(ByVal EntityType As String, ByVal EntityID As String, ByVal ToFile As String) As String
        Dim sOut As StreamWriter = Nothing
        Dim Item As Entity
        Dim ItemO As KeyValuePair(Of String, Object)
        Dim sOutR As String

        Try
            Dim sAttributeValue As String

            ' The early returns here still run the Finally block, but sOut is still Nothing at
            ' that point.
            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If

            If EntityID.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If

            If ToFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If

            ' ColumnSet(True) asks for every column of the entity.
            Item = CRM.Retrieve(EntityType, New Guid(EntityID), New ColumnSet(True))

            sOut = New StreamWriter(ToFile, False, UTF8)

            For Each ItemO In Item.Attributes

                If ItemO.Value Is Nothing Then
                    sAttributeValue = ""
                Else
                    sAttributeValue = AttributeToString(ItemO.Value)
                End If

                sOut.WriteLine(Join( _
                   {ItemO.Key, _
                    sAttributeValue}, "|"))
            Next

            sOutR = "OK"

        Catch exThrown As Exception

            sOutR = "ERROR:" + exThrown.ToString()


        Finally

            If Not sOut Is Nothing Then
                sOut.Close()
                sOut = Nothing
            End If

        End Try

        Return sOutR
    End Function

    ''' <summary>
    ''' Builds a record from the ParamFile entries, creates it, and returns "OK:" plus the new id.
    ''' Service faults are returned with their code, message, plugin trace and whether an inner
    ''' fault exists; any other exception is returned as its text.
    ''' </summary>
    <DispId(ComDispId.Create)> _
    Public Overrides Function Create(ByVal EntityType As String, ByVal FromFile As String) As String

        Dim ToCreate As Entity
        Dim FromContainer As ParamFile
        Dim Att As ParamObj
        Dim key As String
        Dim createdId As Guid

        Try

            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If

            If FromFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If

            ' Dir returns an empty string when nothing matches, which catches a missing file
            ' before ParamFile tries to open it. Because Dir accepts wildcards, any pattern that
            ' matches some file also passes.
            If Dir(FromFile).Length = 0 Then
                Return "ERROR: From File " + FromFile + " Does Not Exist"
            End If

            FromContainer = New ParamFile(FromFile)

            ToCreate = New Entity(EntityType)

            ' The id is generated here on the client, so the id the service returns is normally
            ' this same value.
            ToCreate.Id = Guid.NewGuid

            ' A fresh collection means only the keys read from the file are sent.
            ToCreate.Attributes = New AttributeCollection()

            For Each key In FromContainer.Keys
                Att = FromContainer(key)
                ' FieldData selects the conversion and Value holds the raw text. For example,
                ' FieldData "money" with Value "12.50" becomes a Money of 12.50. If a conversion
                ' throws, the loop stops and nothing is created.
                ToCreate(key) = StringToValue(Att.FieldData, Att.Value)
            Next

            createdId = CRM.Create(ToCreate)

            Return "OK:" + createdId.ToString()

        Catch fex As System.ServiceModel.FaultException(Of OrganizationServiceFault)

            ' The fault detail carries the service error code and any plugin trace text, which a
            ' plain exception message does not include.
            Return "ERROR: OrganizationServiceFault.  Code: " & fex.Detail.ErrorCode & "  Message: " & fex.Detail.Message _
                & "  Plugin Trace: " & fex.Detail.TraceText & "  Inner Fail: " & If(fex.Detail.InnerFault Is Nothing, "No Inner Fault", "Has Inner Fault")

        Catch exThrown As Exception

            ' ToString already includes the message, so the message appears twice in this result.
            Return "ERROR: " + exThrown.ToString + " " + exThrown.Message

        End Try


    End Function


    ''' <summary>
    ''' Works like Create but targets the existing record whose id is given, sending only the fields
    ''' in the file, and returns "OK". ID is not checked for emptiness, so an empty or malformed ID
    ''' fails in the Guid constructor and comes back as "ERROR: ".
    ''' </summary>
    <DispId(ComDispId.Update)> _
    Public Overrides Function Update(ByVal EntityType As String, ByVal ID As String, ByVal FromFile As String) As String
        Dim ToUpdate As Entity
        Dim FromContainer As ParamFile
        Dim Att As ParamObj
        Dim key As String

        Try

            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If

            If FromFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If

            If Dir(FromFile).Length = 0 Then
                Return "ERROR: From File " + FromFile + " Does Not Exist"
            End If

            FromContainer = New ParamFile(FromFile)

            ToUpdate = New Entity(EntityType)

            ToUpdate.Id = New Guid(ID)

            ToUpdate.Attributes = New AttributeCollection()

            For Each key In FromContainer.Keys
                Att = FromContainer(key)
                ToUpdate(key) = StringToValue(Att.FieldData, Att.Value)
            Next

            CRM.Update(ToUpdate)

            Return "OK"

        Catch fex As System.ServiceModel.FaultException(Of OrganizationServiceFault)

            Return "ERROR: OrganizationServiceFault.  Code: " & fex.Detail.ErrorCode & "  Message: " & fex.Detail.Message _
                & "  Plugin Trace: " & fex.Detail.TraceText & "  Inner Fail: " & If(fex.Detail.InnerFault Is Nothing, "No Inner Fault", "Has Inner Fault")

        Catch exThrown As Exception

            Return "ERROR: " + exThrown.ToString + " " + exThrown.Message

        End Try

    End Function

    ''' <summary>
    ''' This checks only whether Login has stored a service; it makes no call to test the
    ''' connection.
    ''' </summary>
    <DispId(ComDispId.Status)> _
    Public Overrides Function Status() As String

        If CRM Is Nothing Then
            Return "NOT READY"
        Else
            Return "READY"
        End If

    End Function

    ''' <summary>
    ''' Runs a FetchXML query and writes each result as one comma-separated line. Columns are
    ''' collected in first-seen order, and the result is "OK:count:columns". A row lists only the
    ''' columns known when it is written. For example, if row one has name and id and row two adds
    ''' email, row one is "a,1", row two is "b,2,x", and the header is "name,id,email".
    ''' </summary>
    <DispId(ComDispId.QueryManual)> _
    Public Overrides Function QueryManual(ByVal Query As String, ByVal ToFile As String) As String
        Dim first As Boolean
        Dim sOut As StreamWriter = Nothing
        Dim aColumns As New List(Of String)
        Dim Fetch As FetchExpression
        Dim item As Entity
        Dim c As String
        Dim sResult As String
        Dim sValue As String = ""

        Try

            'Create the request and setup the values
            Fetch = New FetchExpression(Query)

            'Create the request object
            Dim fetchRequest As New RetrieveMultipleRequest
            'Set the properties of the request object
            fetchRequest.Query = Fetch
            'Execute the request
            Dim fetchResponse As RetrieveMultipleResponse = CRM.Execute(fetchRequest)

            'Write each entity in the result. as comma separated values

            If fetchResponse.EntityCollection.Entities.Count = 0 Then
                ' A query with no results returns here before the file is opened, so an existing
                ' ToFile is left untouched.
                Return "NOT FOUND"
            End If


            sOut = New StreamWriter(ToFile, False, UTF8)


            For Each item In fetchResponse.EntityCollection.Entities
                ' Resetting the flag for each row keeps each line free of a leading comma.
                first = True
                For Each c In item.Attributes.Keys
                    If Not aColumns.Contains(c) Then aColumns.Add(c)
                Next

                For Each c In aColumns
                    ' AttributeToString escapes commas and line breaks inside values, and gives
                    ' option sets, references and money as their values.
                    If item.Attributes.Contains(c) Then sValue = AttributeToString(item.Item(c)) Else sValue = ""
                    sOut.Write(If(first, sValue, "," + sValue))
                    If first Then first = False
                Next

                sOut.WriteLine("")
            Next

            ' The count covers the entities in this single response only.
            sResult = "OK" + ":" + fetchResponse.EntityCollection.Entities.Count.ToString + ":" + Join(aColumns.ToArray, ",")


        Catch exThrown As Exception

            sResult = "ERROR: " + exThrown.ToString()

        Finally

            If Not sOut Is Nothing Then
                sOut.Close()
                sOut = Nothing
            End If

        End Try

        Return sResult
    End Function


    ''' <summary>
    ''' Builds conditions from the ParamFile and joins them with Or or And. It requests the listed
    ''' columns, takes the first RowCount records, and writes each one as a line. That line is the
    ''' record id alone when Columns is empty, or the column values in the requested order
    ''' otherwise. Returns "OK:count", "NOT FOUND" or "ERROR: ".
    ''' </summary>
    <DispId(ComDispId.QueryMultiple)> _
    Public Overrides Function QueryMultiple(ByVal EntityType As String, ByVal Columns As String, ByVal UseOr As Boolean, ByVal RowCount As Integer, ByVal FromFile As String, ByVal ToFile As String) As String
        Dim QueryE As New QueryExpression
        Dim Query As New FilterExpression
        Dim FromContainer As ParamFile
        Dim Att As ParamObj
        Dim key As String
        Dim sOut As StreamWriter = Nothing
        Dim first As Boolean
        Dim ColumnsArr As String() = {}
        Dim Value As String = ""
        Dim sResult As String
        Dim Col As String

        Try

            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If

            If FromFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If

            If Dir(FromFile).Length = 0 Then
                Return "ERROR: From File " + FromFile + " Does Not Exist"
            End If

            FromContainer = New ParamFile(FromFile)

            If UseOr Then
                Query.FilterOperator = LogicalOperator.Or
            Else
                Query.FilterOperator = LogicalOperator.And
            End If

            For Each key In FromContainer.Keys
                Att = FromContainer(key)
                ' Each ParamFile entry becomes one condition. Op is parsed by name through
                ' GetConditionOperator, and Value is passed as text without any StringToValue
                ' conversion.
                Query.AddCondition(New ConditionExpression(Att.Field, GetConditionOperator(Att.Op), Att.Value))
            Next

            QueryE.Criteria = Query

            If Columns.Length = 0 Then
                ' No attributes are requested here; only the record id is written for each row.
                QueryE.ColumnSet = New ColumnSet(False)
            Else
                ' Column names are not trimmed, so the list must have no spaces around its commas.
                ColumnsArr = Columns.Split(",")
                QueryE.ColumnSet = New ColumnSet(ColumnsArr)
            End If

            QueryE.EntityName = EntityType

            ' Only page one is requested, with RowCount records. No ordering is set, so the server
            ' decides which records make up that page.
            QueryE.PageInfo = New PagingInfo()
            QueryE.PageInfo.PageNumber = 1
            QueryE.PageInfo.Count = RowCount

            Dim request = New RetrieveMultipleRequest()

            request.Query = QueryE

            'Execute the request
            Dim response As RetrieveMultipleResponse = CRM.Execute(request)

            If response.EntityCollection.Entities.Count = 0 Then
                Return "NOT FOUND"
            End If

            sOut = New StreamWriter(ToFile, False, UTF8)

            For Each item In response.EntityCollection.Entities

                If Columns = "" Then
                    sOut.WriteLine(item.Id.ToString())
                Else
                    first = True
                    For Each Col In ColumnsArr
                        ' AttributeToString sees the value itself, so option sets, references and
                        ' money give their values.
                        If item.Attributes.Contains(Col) Then Value = AttributeToString(item.Item(Col)) Else Value = ""
                        sOut.Write(If(first, Value, "," + Value))
                        If first Then first = False
                    Next

                    sOut.WriteLine("")
                End If

            Next

            sResult = "OK" + ":" + response.EntityCollection.Entities.Count.ToString


        Catch exThrown As Exception

            sResult = "ERROR: " + exThrown.ToString()

        Finally

            If Not sOut Is Nothing Then
                sOut.Close()
                sOut = Nothing
            End If

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Builds the same query as QueryMultiple with a page size of one and returns the answer
    ''' directly instead of writing a file. The result is "OK:" plus the comma-joined column values,
    ''' or "OK:" plus the record id when Columns is empty, or "NOT FOUND".
    ''' </summary>
    <DispId(ComDispId.QuerySingle)> _
    Public Overrides Function QuerySingle(ByVal EntityType As String, ByVal Columns As String, ByVal UseOr As Boolean, ByVal FromFile As String) As String
        Dim QueryE As New QueryExpression
        Dim Query As New FilterExpression
        Dim FromContainer As ParamFile
        Dim Att As ParamObj
        Dim key As String
        Dim ColumnsArr As String() = {}
        Dim Col As String
        Dim sResult As String
        Dim Result As String = ""
        Dim Value As String = ""
        Dim first As Boolean = True
        Try

            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If

            If FromFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If

            If Dir(FromFile).Length = 0 Then
                Return "ERROR: From File " + FromFile + " Does Not Exist"
            End If

            FromContainer = New ParamFile(FromFile)

            If UseOr Then
                Query.FilterOperator = LogicalOperator.Or
            Else
                Query.FilterOperator = LogicalOperator.And
            End If

            For Each key In FromContainer.Keys
                Att = FromContainer(key)
                Query.AddCondition(New ConditionExpression(Att.Field, GetConditionOperator(Att.Op), Att.Value))
            Next

            QueryE.Criteria = Query

            If Columns.Length = 0 Then
                QueryE.ColumnSet = New ColumnSet(False)
            Else
                ColumnsArr = Columns.Split(",")
                QueryE.ColumnSet = New ColumnSet(ColumnsArr)
            End If

            QueryE.EntityName = EntityType

            QueryE.PageInfo = New PagingInfo()
            QueryE.PageInfo.PageNumber = 1
            QueryE.PageInfo.Count = 1

            Dim request As New RetrieveMultipleRequest()

            request.Query = QueryE

            'Execute the request
            Dim response As RetrieveMultipleResponse = CRM.Execute(request)

            If response.EntityCollection.Entities.Count = 0 Then
                Return "NOT FOUND"
            End If

            If Columns.Length > 0 Then
                For Each Col In ColumnsArr
                    If response.EntityCollection.Entities.Item(0).Attributes.Contains(Col) Then
                        Value = AttributeToString(response.EntityCollection.Entities.Item(0).Attributes(Col))
                    Else
                        Value = ""
                    End If
                    ' A missing attribute still takes its slot, so columns "name,phone" on a
                    ' record without a phone give "OK:Acme,".
                    If first Then first = False Else Value = "," + Value
                    Result = Result + Value
                Next

                sResult = "OK" + ":" + Result

            Else
                sResult = "OK:" + response.EntityCollection.Entities.Item(0).Id.ToString()
            End If

        Catch exThrown As Exception

            sResult = "ERROR: " + exThrown.ToString()

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Converts an operator name read from a ParamFile entry; the accepted names are the ones
    ''' QueryOperatorList returns.
    ''' </summary>
    Private Function GetConditionOperator(ByVal Op As String) As ConditionOperator
        Dim e As ConditionOperator

        ' This parse is case-sensitive and also accepts numeric strings. "Like" maps to Like, but
        ' "like" or any unknown name raises an error, which the query returns as "ERROR: ...".
        If [Enum].TryParse(Of ConditionOperator)(Op, e) Then
            Return e
        Else
            Throw New ArgumentException("Unknown Operator " + Op)
        End If

    End Function

    ''' <summary>
    ''' Lists every ConditionOperator name joined by commas, which gives callers the exact names
    ''' GetConditionOperator accepts.
    ''' </summary>
    <DispId(ComDispId.QueryOperatorList)> _
    Public Overrides Function QueryOperatorList() As String

        Try
            Return Join([Enum].GetNames(GetType(ConditionOperator)), ",")
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Creates an annotation record linked by objectid to the record named by type and id. The
    ''' file's bytes go into documentbody as base64, and subject and filename both take FileName.
    ''' Returns "OK: " plus the new note id, with a space unlike Create's "OK:".
    ''' </summary>
    <DispId(ComDispId.Attach)> _
    Public Overrides Function Attach(ByVal EntityType As String, ByVal EntityID As String, ByVal FileName As String, ByVal FromFile As String) As String
        Dim inFile As FileStream = Nothing
        Dim bytes As Byte()
        Dim Note As Entity
        Dim TargetId As Guid
        Dim NoteId As Guid


        Try

            If EntityID.Length = 0 Then
                Return "ERROR: Required Parameter EntityID empty"
            End If

            If EntityType.Length = 0 Then
                Return "ERROR: Required Parameter EntityType empty"
            End If

            If FileName.Length = 0 Then
                Return "ERROR: Required Parameter FileName empty"
            End If

            If FromFile.Length = 0 Then
                Return "ERROR: Required Parameter FromFile empty"
            End If

            If Len(Dir(FromFile)) = 0 Then
                Return "ERROR: File not found " + FromFile
            End If


            ' EntityID must parse as a GUID, otherwise the exception is returned as "ERROR: ".
            TargetId = New Guid(EntityID)

            Note = New Entity("annotation")

            Note.Attributes("subject") = FileName
            Note.Attributes("filename") = FileName
            ' The MIME type comes from FileName's extension, not from FromFile, so the name given
            ' to the note decides it.
            Note.Attributes("mimetype") = MimeType(FileName)

            Note.Attributes("objectid") = New EntityReference(EntityType, TargetId)


            inFile = New FileStream(FromFile, FileMode.Open, FileAccess.Read)

            ' The buffer is sized to the file's length. An empty file gives an empty array and an
            ' empty documentbody, and CInt overflows for files of 2 GB or more.
            bytes = New [Byte](CInt(inFile.Length) - 1) {}
            inFile.Read(bytes, 0, CInt(inFile.Length))

            Note.Attributes("documentbody") = Convert.ToBase64String(bytes)

            NoteId = CRM.Create(Note)

            Return "OK: " + NoteId.ToString

        Catch exThrown As Exception

            Return "ERROR: " + exThrown.ToString

        Finally

            ' This also runs after the early returns above, when inFile is still Nothing.
            If Not inFile Is Nothing Then inFile.Close()

        End Try

    End Function


    ''' <summary>
    ''' Gives the text form used by Retrieve and the query methods. Commas in strings become one
    ''' control character and CRLF becomes another, so a value stays in one field on one line; a
    ''' lone CR or LF is left as is. References become "logicalname guid", the same form
    ''' StringToValue parses for lookups. Any other type uses its ToString, and "" if that throws.
    ''' </summary>
    Private Function AttributeToString(ByVal Att As Object) As String
        Dim sAttributeValue As String
        Dim s As String
        Dim ref As EntityReference

        If TypeOf Att Is String Then
            s = CStr(Att)
            s = s.Replace(",", ChrW(30))
            s = s.Replace(ControlChars.CrLf, ChrW(27))
            Return s
        ElseIf TypeOf Att Is OptionSetValue Then
            Return DirectCast(Att, OptionSetValue).Value.ToString
        ElseIf TypeOf Att Is EntityReference Then
            ref = DirectCast(Att, EntityReference)
            Return ref.LogicalName + " " + ref.Id.ToString()
        ElseIf TypeOf Att Is Money Then
            Return DirectCast(Att, Money).Value.ToString
        Else
            Try
                sAttributeValue = Att.ToString()
            Catch ex As Exception
                sAttributeValue = ""
            End Try
        End If

        Return sAttributeValue

    End Function

    ''' <summary>
    ''' Converts text to the SDK type named by AttType, matched case-insensitively. Unparseable
    ''' numbers and money become 0, and an unparseable date becomes the current local time. A
    ''' non-integer option value gives Nothing, and unknown types pass the text through unchanged.
    ''' </summary>
    Private Function StringToValue(ByVal AttType As String, ByVal Val As String) As Object
        Dim i As Integer
        Dim rFields As String()
        Dim Parties As String()
        Dim PartyFields As String()
        Dim PartyText As String
        Dim PartyList As List(Of Entity)
        Dim Party As Entity
        Dim b As Boolean
        Dim m As Money
        Dim dec As Decimal
        Dim int As Integer
        Dim lng As Long
        Dim dt As DateTime


        Try
            Select Case AttType.ToLower()
                Case "picklist", "status", "state"
                    i = 0
                    If Integer.TryParse(Val, i) Then
                        Return New OptionSetValue(i)
                    Else
                        Return Nothing
                    End If

                Case "uniqueidentifier"
                    Return New Guid(Val)
                Case "customer", "lookup", "owner"

                    ' A value with no space is a bare GUID and gets an empty logical name. With
                    ' "contact <guid>" the first part is the entity name, and any parts after the
                    ' second are ignored.
                    rFields = Val.Split(" ")

                    If rFields.Count = 1 Then
                        Return New EntityReference("", New Guid(Val))
                    Else
                        Return New EntityReference(rFields(0), New Guid(rFields(1)))
                    End If

                Case "partylist"

                    PartyList = New List(Of Entity)()
                    ' The expected form is comma-separated "name guid" pairs, each sent as an
                    ' activity party whose partyid refers to the record. Any pair without a space
                    ' throws, and the catch below reports it.
                    Parties = Val.Split(",")

                    For Each PartyText In Parties
                        PartyFields = PartyText.Split(" ")
                        Party = New Entity("activityparty")
                        Party.Attributes("partyid") = New EntityReference(PartyFields(0), New Guid(PartyFields(1)))
                        PartyList.Add(Party)

                    Next

                    Return New EntityCollection(PartyList)

                Case "decimal"
                    If Not Decimal.TryParse(Val, dec) Then dec = 0
                    Return dec
                Case "integer"
                    If Not Integer.TryParse(Val, int) Then int = 0
                    Return int
                Case "bigint"
                    If Not Long.TryParse(Val, lng) Then lng = 0
                    Return lng
                Case "boolean"
                    ' Only "true", "y" and "yes" in any case, or exactly "1", give True; any other
                    ' text, including "0" and "no", gives False.
                    If Val.ToLower() = "true" Or Val.ToLower() = "y" Or Val.ToLower() = "yes" Or Val = "1" Then b = True Else b = False
                    Return b
                Case "money"
                    m = New Money()
                    If Not Decimal.TryParse(Val, dec) Then dec = 0
                    m.Value = dec
                    Return m
                Case "datetime"
                    dt = New DateTime()
                    ' DateTime.TryParse follows the current culture, so the same text can parse
                    ' differently on different machines.
                    If Not DateTime.TryParse(Val, dt) Then dt = DateTime.Now
                    Return dt
                Case Else
                    Return Val
            End Select


        Catch exThrown As Exception
            ' Any parse failure here, such as a bad Guid, fails the request instead of sending
            ' the field as null.
            Throw New ArgumentException("Value " + Val + ": " + exThrown.Message, exThrown)

        End Try

    End Function

    ''' <summary>
    ''' Looks up the "Content Type" value of the extension's key under HKEY_CLASSES_ROOT, so results
    ''' depend on the machine's registry. An unknown extension, a missing value or any registry
    ''' error leaves application/octet-stream.
    ''' </summary>
    Private Function MimeType(ByVal Filename As String) As String
        Dim sMimeType As String = "application/octet-stream"
        Dim sExtension As String
        Dim rk As RegistryKey

        Try
            sExtension = Path.GetExtension(Filename).ToLower()
            rk = Registry.ClassesRoot.OpenSubKey(sExtension)

            If Not rk Is Nothing AndAlso Not rk.GetValue("Content Type") Is Nothing Then
                sMimeType = rk.GetValue("Content Type").ToString()
            End If
            ' The key is closed whether or not it held a Content Type value.
            If Not rk Is Nothing Then rk.Close()
        Catch ex As Exception

        End Try

        Return sMimeType


    End Function


End Class
