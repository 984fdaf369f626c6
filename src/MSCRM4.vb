' Exposes the CRM 4 SDK web services to COM callers through plain string arguments, local text
' files and string results, most of which begin with OK, ERROR or NOT FOUND. Login splits a
' pipe-separated credential string, finds the named organization through the discovery service and
' stores one CrmService and one MetadataService in fields; Status reports whether that worked, and
' the record and metadata calls all use those two fields. Create, Update and the two filtered
' queries read field lists from parameter files through the base class's ParamFile and turn each
' value into an SDK property with StringToProperty. Records come back as DynamicEntity objects and
' are written to UTF-8 files or returned inline, with every value passed through TypeToString so
' that commas and line breaks cannot split a row.
Option Explicit On
Option Strict On
Option Compare Binary
Imports Microsoft.Win32
Imports QUAROVIO.EMAIL2DB.CRMDiscovery
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Crm.Sdk
Imports Microsoft.Crm.Sdk.Metadata
Imports Microsoft.Crm.Sdk.Query
Imports Microsoft.Crm.SdkTypeProxy
Imports Microsoft.Crm.SdkTypeProxy.Metadata

''' <summary>
''' The ComClass attribute binds the class to the three GUID constants below, and ComVisible lets
''' late-bound callers create it; the member dispatch IDs come from the ComDispId enumeration.
''' </summary>
<ComClass(MSCRM4.ClassId, MSCRM4.InterfaceId, MSCRM4.EventsId), _
ComVisible(True)> _
Public Class MSCRM4
    Inherits CRM   '  COM Interface to CRM



    ' Class GUID info
    Public Const ClassId As String = "49047b07-8137-478c-be96-ebd0df23ee5b"
    ''' <summary>
    ''' Registered COM clients locate the class and its interfaces by these values, so changing any
    ''' of them means registering again.
    ''' </summary>
    Public Const InterfaceId As String = "3cc04656-bed2-4220-8c08-f0091bb73a9d"
    Public Const EventsId As String = "9d9f720d-91f5-4b49-a1d6-9e9e94f31d1a"

    ' Copied from CRM.NET
    Private URL As String
    ''' <summary>
    ''' Login fills these five fields from its argument before it builds the services; apart from
    ''' that they are only passed on to GetCrmServices.
    ''' </summary>
    Private Organization As String
    Private Domain As String
    Private Username As String
    Private Password As String

    ' Crm Services
    Private CRM As CrmService
    ''' <summary>
    ''' Both services stay Nothing until a Login finds the organization. The record methods go
    ''' through CRM, while DescribeEntity and ListEntities go through Meta.
    ''' </summary>
    Private Meta As MetadataService

    '  UTF8 encode to capture the multi byte field delimiter
    Private UTF8 As New UTF8Encoding

    '  Errors that are not handled in Try /Catch
    Private CDomain As AppDomain

#Region "COM Registration Functions"
    ''' <summary>
    ''' Runs during COM registration. It adds Control, MiscStatus, TypeLib and Version subkeys under
    ''' the class's CLSID key, so regasm must already have created that key.
    ''' </summary>
    <ComRegisterFunctionAttribute()> _
    Public Shared Sub RegisterClass(ByVal t As Type)
        Dim regKey As RegistryKey, guidString As String
        Dim newKey0, newKey1, newKey2 As RegistryKey

        ' Open subkey under ClassesRoot
        guidString = "CLSID\\" & t.GUID.ToString("B")
        ' The key is opened writable because subkeys are created beneath it. If it does not exist,
        ' the result is Nothing and the next line throws.
        regKey = Registry.ClassesRoot.OpenSubKey(guidString, True)

        ' Add the Control subkey.
        newKey0 = regKey.CreateSubKey("Control")
        newKey0.Close()

        ' Add the MiscStatus
        newKey0 = regKey.CreateSubKey("MiscStatus")
        ' The MiscStatus default value is written exactly as given.
        newKey0.SetValue("", "131201")
        newKey0.Close()

        '  Need to get the TLBID of the assembly
        Dim TLBId As Guid

        ' Add the TypeLib subkey from the Assembly.
        newKey1 = regKey.CreateSubKey("TypeLib")
        ' The TypeLib subkey must carry the type library GUID of the whole assembly, not the class
        ' GUID, so that COM can find the matching type library.
        TLBId = Marshal.GetTypeLibGuidForAssembly(t.Assembly)
        newKey1.SetValue("", TLBId.ToString("B"))
        newKey1.Close()

        ' Add the Version subkey.
        newKey2 = regKey.CreateSubKey("Version")
        Dim TLBVersion As Version = t.Assembly.GetName().Version()
        Dim CompatibleVersion As String = TLBVersion.ToString()
        If CompatibleVersion = "0.0.0.0" Then CompatibleVersion = "1.0"
        newKey2.SetValue("", CompatibleVersion)
        newKey2.Close()
        regKey.Close()

    End Sub

    ''' <summary>
    ''' Runs during COM unregistration. DeleteSubKeyTree removes the class's CLSID key together with
    ''' every subkey RegisterClass added.
    ''' </summary>
    <ComUnregisterFunctionAttribute()> _
    Public Shared Sub UnregisterClass(ByVal t As Type)
        Dim guidString As String
        guidString = "CLSID\\" & t.GUID.ToString("B")
        Registry.ClassesRoot.DeleteSubKeyTree(guidString)
    End Sub
#End Region

    ''' <summary>
    ''' Each new instance subscribes FatalHandler to the AppDomain's UnhandledException event. The
    ''' handler body is empty, and subscribing alone does not stop the runtime from ending the
    ''' process after such an exception.
    ''' </summary>
    Public Sub New()
        CDomain = AppDomain.CurrentDomain
        AddHandler CDomain.UnhandledException, AddressOf FatalHandler
    End Sub

#Region "Private Enumerations"
    ''' <summary>
    ''' These are fixed dispatch IDs, numbered from &amp;H64 (100) upward in alphabetical order of
    ''' the member names. Late-bound callers that cache IDs depend on these values, so new members
    ''' should get new numbers rather than shifting the existing ones.
    ''' </summary>
    Private Enum ComDispId
        Attach = &H64
        Create = &H65
        DescribeEntity = &H66
        Init = &H67
        ListEntities = &H68
        Login = &H69
        QueryManual = &H6A
        QueryMultiple = &H6B
        QueryOperatorList = &H6C
        QuerySingle = &H6D
        Retrieve = &H6E
        Status = &H6F
        Update = &H70
        Version = &H71
    End Enum

#End Region
    ' Errors that are unhandled are caught and reported
    Public Sub FatalHandler(ByVal sender As Object, ByVal args As System.UnhandledExceptionEventArgs)
        ' Nothing to log with 
    End Sub

    ''' <summary>
    ''' Init has no body and exists only to satisfy the base class's override.
    ''' </summary>
    <DispId(ComDispId.Init)> Public Overrides Sub Init()
    End Sub

    '  Get a list of the attributes on an entities (useful for debugging)
    <DispId(ComDispId.DescribeEntity)> Public Overrides Function DescribeEntity(ByVal EntityName As String, ByVal ToFile As String) As String
        ' Reads the metadata of one entity and writes one pipe-separated line per attribute to
        ' ToFile, then returns "OK" or "ERROR:" followed by the exception text. It needs Meta, so
        ' it fails unless Login has succeeded.
        Dim S As System.IO.StreamWriter = Nothing
        Dim RetStr As String
        Dim AttType As AttributeType
        Dim SB As System.Text.StringBuilder = Nothing
        Dim N As String = ""
        Dim First As Boolean = False
        Dim Picklist As PicklistAttributeMetadata
        Dim StateList As StateAttributeMetadata
        Dim LookupList As LookupAttributeMetadata
        Dim Attribute As AttributeMetadata
        Dim Opt As [Option]
        Try
            Dim Req As New RetrieveEntityRequest
            ' EntityItems.All is required because the default request does not return the
            ' attribute list that the loop below walks.
            Req.EntityItems = EntityItems.All
            Req.LogicalName = EntityName
            Dim Res As RetrieveEntityResponse = CType(Meta.Execute(Req), RetrieveEntityResponse)
            ' The file is opened only after the metadata call succeeds, so a failed request leaves
            ' any earlier file untouched. False means an existing file is overwritten, not
            ' appended to.
            S = New System.IO.StreamWriter(ToFile, False, UTF8)
            For Each Attribute In Res.EntityMetadata.Attributes
                ' A fresh builder for each attribute keeps option text from one attribute out of
                ' the next; types not matched below leave it empty.
                SB = New System.Text.StringBuilder()
                AttType = Attribute.AttributeType.Value
                Select Case AttType
                    Case AttributeType.[Picklist]
                        ' First suppresses the separator before the first option. For options 1
                        ' "Red" and 2 "Blue", the result is options={1,Red;2,Blue}.
                        First = True
                        SB.Append("options={")
                        Picklist = CType(Attribute, PicklistAttributeMetadata)
                        For Each Opt In Picklist.Options
                            If Not First Then
                                SB.Append(";")
                            Else
                                First = False
                            End If
                            SB.Append(Opt.Value.Value.ToString())
                            SB.Append(",")
                            ' A missing label on any option throws. The Catch then returns ERROR,
                            ' but the lines already written stay in the file because Finally still
                            ' closes the writer.
                            SB.Append(Opt.Label.UserLocLabel.Label.ToString())
                        Next
                        SB.Append("}")
                        Exit Select
                    Case AttributeType.State
                        First = True
                        SB.Append("options={")
                        ' State attributes use the same options={value,label;...} layout as
                        ' picklists.
                        StateList = CType(Attribute, StateAttributeMetadata)
                        For Each Opt In StateList.Options
                            If Not First Then
                                SB.Append(";")
                            Else
                                First = False
                            End If
                            SB.Append(Opt.Value.Value.ToString())
                            SB.Append(",")
                            SB.Append(Opt.Label.UserLocLabel.Label.ToString())
                        Next
                        SB.Append("}")
                        Exit Select
                    Case AttributeType.[Lookup]
                        LookupList = DirectCast(Attribute, LookupAttributeMetadata)
                        SB.Append("linktotypes={")   ' {ttt,uuu,vvv}
                        ' Lookup targets are joined with commas. For example, targets account and
                        ' contact give linktotypes={account,contact}.
                        SB.Append(Join(LookupList.Targets.ToArray, ","))
                        SB.Append("}")
                        Exit Select
                End Select
                ' Attributes without a localized display label keep N empty and are left out of
                ' the file entirely.
                If Attribute.DisplayName Is Nothing Then
                    N = ""
                Else
                    If Attribute.DisplayName.UserLocLabel Is Nothing Then
                        N = ""
                    Else
                        N = Attribute.DisplayName.UserLocLabel.Label.ToString()
                    End If
                End If

                Dim FieldData As String = SB.ToString
                If N.Length > 0 Then
                    ' Each line has eight fields: logical name, display label, the type name from
                    ' ToString("G") such as Picklist, the BoolToY result for create, update and
                    ' read, a required flag that is true for both Required and SystemRequired, and
                    ' the option or target text.
                    S.WriteLine(Join(New String() {Attribute.LogicalName, Attribute.DisplayName.UserLocLabel.Label.ToString(), AttType.ToString("G"), BoolToY(Attribute.ValidForCreate), BoolToY(Attribute.ValidForUpdate), BoolToY(Attribute.ValidForRead), BoolToY((Attribute.RequiredLevel.Value = AttributeRequiredLevel.SystemRequired) Or (Attribute.RequiredLevel.Value = AttributeRequiredLevel.Required)), FieldData}, "|"))
                End If
            Next
            RetStr = "OK"
        Catch ex As Exception
            ' The full exception text, including its stack trace, goes back to the caller after
            ' the ERROR: prefix.
            RetStr = "ERROR:" + ex.ToString
        Finally
            If S IsNot Nothing Then
                S.Close()
                S = Nothing
            End If
        End Try
        Return RetStr
    End Function

    '  The args for this function are different from the base COM module; 
    '  ACT! does not support multi-parameter arguments to functions
    <DispId(ComDispId.ListEntities)> Public Overrides Function ListEntities(ByVal ToFile As String) As String
        ' Writes one "logicalname|displaylabel" line per entity to ToFile. Entities without a
        ' localized display label are skipped, and the result is "OK" or "ERROR:" followed by the
        ' exception text.
        Dim S As System.IO.StreamWriter = Nothing
        Dim N As String
        Dim RetStr As String
        Try
            Dim Req As New RetrieveAllEntitiesRequest
            ' EntitiesOnly limits the response to entity-level metadata, which is all the loop
            ' reads. RetrieveAsIfPublished also includes customizations that have not been
            ' published yet.
            Req.MetadataItems = MetadataItems.EntitiesOnly
            Req.RetrieveAsIfPublished = True
            Dim MetadataResponse As RetrieveAllEntitiesResponse = CType(Meta.Execute(Req), RetrieveAllEntitiesResponse)
            S = New System.IO.StreamWriter(ToFile, False, UTF8)
            For Each EM As EntityMetadata In MetadataResponse.CrmMetadata
                If EM.DisplayName Is Nothing Then
                    N = ""
                Else
                    If EM.DisplayName.UserLocLabel Is Nothing Then
                        N = ""
                    Else
                        N = EM.DisplayName.UserLocLabel.Label.ToString()
                    End If
                End If
                If N.Length > 0 Then
                    S.WriteLine(Join(New String() {EM.LogicalName, N}, "|"))
                End If
            Next
            RetStr = "OK"
        Catch ex As Exception
            RetStr = "ERROR:" + ex.ToString
        Finally
            If S IsNot Nothing Then
                S.Close()
                S = Nothing
            End If
        End Try
        Return RetStr
    End Function

    '  The args for this function are different from the base COM module; 
    '  ACT! does not support multi-parameter arguments to functions
    <DispId(ComDispId.Login)> Public Overrides Function Login(ByVal LoginParams As String) As String
        ' Replaces the stored connection. The services are rebuilt every time, so a second Login
        ' to another organization switches every later call over to it.
        Dim RetStr As String
        Try
            '  URL|Organization|Domain|Username|Password
            Dim S() As String = LoginParams.Split("|"c)
            URL = S(0)
            Organization = S(1)
            Domain = S(2)
            Username = S(3)
            Password = S(4)
            ' An empty Impersonate means no CallerId is set. The services are cleared first, so
            ' if no organization name matches, none is left set and an error is returned.
            Me.CRM = Nothing
            Meta = Nothing
            ' Discovery errors are not caught inside GetCrmServices, so they surface here as
            ' "ERROR: " plus the exception text.
            Call GetCrmServices(Username, Password, URL, Organization, Domain, "")
            ' Only CRM is tested; GetCrmServices always sets Meta in the same step that sets CRM.
            If Me.CRM Is Nothing Then
                Return "ERROR: Organization " + Organization + " Not Found"
            End If
            RetStr = "OK"
        Catch ex As Exception
            RetStr = "ERROR: " + ex.ToString
        End Try
        Return RetStr
    End Function

    '  Retrieve a single record of type EntityType with ID EntityID.  Store the retrieved record in ToFile as 
    '  Fieldname|Value
    <DispId(ComDispId.Retrieve)> Public Overrides Function Retrieve(ByVal EntityType As String, ByVal EntityID As String, ByVal ToFile As String) As String
        ' Fetches one record with all its columns and writes it to ToFile as "name|value" lines in
        ' the order the SDK returns the properties. The result is "OK", "ERROR:Not Found", or
        ' another "ERROR" message.
        Dim S As System.IO.StreamWriter = Nothing
        Try
            Dim V As String
            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If
            If EntityID.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If
            If ToFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If
            ' Build and execute the request
            Dim Target As New TargetRetrieveDynamic
            ' The Guid constructor throws FormatException for text that is not a Guid, and the
            ' Catch returns that as ERROR.
            Target.EntityId = New Guid(EntityID)
            Target.EntityName = EntityType
            Dim request As New RetrieveRequest
            request.Target = Target
            request.ColumnSet = New AllColumns()
            ' ReturnDynamicEntities makes the response a DynamicEntity, which the cast below
            ' expects; without it, the SDK returns a typed entity class.
            request.ReturnDynamicEntities = True
            Dim retrieved As RetrieveResponse = CType(CRM.Execute(request), RetrieveResponse)
            '  If nothing retrieved then return - record has probably been deleted
            If retrieved.BusinessEntity Is Nothing Then
                Return "ERROR:Not Found"
            End If
            Dim entity As DynamicEntity = CType(retrieved.BusinessEntity, DynamicEntity)
            S = New System.IO.StreamWriter(ToFile, False, UTF8)
            ' Each value goes through TypeToString, so commas and line breaks inside a value
            ' cannot create extra lines or fields in the file.
            For Each p As [Property] In entity.Properties
                If p Is Nothing Then
                    V = ""
                Else
                    V = TypeToString(p)
                End If
                S.WriteLine(Join(New String() {p.Name, V}, "|"))
            Next
            Return "OK"
        Catch ex As Exception
            Return "ERROR:" + ex.ToString
        Finally
            If S IsNot Nothing Then
                S.Close()
                S = Nothing
            End If
        End Try
    End Function

    ' Create a record of type EntityType based on a file.  The format of the file is: 
    ' Fieldname|FieldType|Value  (e.g. Firstname|String|Fred)
    <DispId(ComDispId.Create)> Public Overrides Function Create(ByVal EntityType As String, ByVal FromFile As String) As String
        ' Builds a new DynamicEntity from the parameter file and creates it. On success it returns
        ' "OK:" followed by the new record's Guid.
        Try
            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If
            If FromFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If
            ' Dir returns an empty string when no file matches the path, and that is the existence
            ' test used here and in the methods that follow.
            If Dir(FromFile).Length = 0 Then
                Return "ERROR: From File " + FromFile + " Does Not Exist"
            End If
            ' ParamFile belongs to the base class. The code uses only its Keys and Item, and each
            ' item's Field, FieldData (the type word) and Value.
            Dim PF As New CRM.ParamFile(FromFile)
            Dim dataItem As New DynamicEntity(EntityType)
            dataItem.Properties = New PropertyCollection
            For Each K As String In PF.Keys
                Dim P As CRM.ParamObj = PF.Item(K)
                ' Every parameter adds a property whose name comes from P.Field and whose SDK type
                ' comes from the type word. If StringToProperty throws, the whole create stops
                ' before anything is sent.
                dataItem.Properties.Add(StringToProperty(P.Field, P.FieldData, P.Value))
            Next
            ' Execute the creation
            Dim ID As Guid = CRM.Create(dataItem)
            Return ("OK:" + ID.ToString())
        Catch ex As System.Web.Services.Protocols.SoapException
            ' SOAP faults from the service are reported with their fault code, message and stack
            ' trace. The inner exception is only noted as present or absent.
            Return ("ERROR: OrganizationServiceFault.  " + _
            "Code: " + ex.Code.ToString() + _
            "  Message: " + ex.Message + _
            "  Plugin Trace: " + ex.StackTrace.ToString() + _
            "  Inner Fail: " + If(ex.InnerException Is Nothing, "No Inner Fault", "Has Inner Fault"))
        Catch ex As Exception
            Return ("ERROR: " + ex.ToString + " " + ex.Message)
        End Try
    End Function

    '  Update a record of type EntityType based on a file.  The format of the file is: 
    ' Fieldname|FieldType|Value  (e.g. Firstname|String|Fred)
    <DispId(ComDispId.Update)> Public Overrides Function Update(ByVal EntityType As String, ByVal ID As String, ByVal FromFile As String) As String
        ' Changes an existing record. Fields in the file replace or add properties on the
        ' retrieved record, and then the whole entity is sent back with CRM.Update.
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
            Dim PF As New CRM.ParamFile(FromFile)
            ' The whole record is read first, so the update sends back every retrieved column
            ' alongside the changed ones. Properties are matched by the file key K. The plain
            ' Retrieve gives a typed entity, so the record is asked for as a dynamic one.
            Dim request As New RetrieveRequest With {.ColumnSet = New AllColumns(), .ReturnDynamicEntities = True,
                .Target = New TargetRetrieveDynamic With {.EntityId = New Guid(ID), .EntityName = EntityType}}
            ' An ID that is not a Guid throws here, and the Catch returns that as "ERROR: ...".
            Dim dataItem As DynamicEntity = CType(CType(CRM.Execute(request), RetrieveResponse).BusinessEntity, DynamicEntity)
            For Each K As String In PF.Keys
                Dim P As CRM.ParamObj = PF.Item(K)
                ' The match is on the file key K, while the new property is named from P.Field.
                ' The replacement therefore only lines up with the existing property when the key
                ' and the field name are the same text.
                If dataItem.Properties.Contains(K) Then
                    dataItem.Properties(K) = StringToProperty(P.Field, P.FieldData, P.Value)
                Else
                    dataItem.Properties.Add(StringToProperty(P.Field, P.FieldData, P.Value))
                End If
            Next

            ' Execute the update
            CRM.Update(dataItem)
            Return "OK"
        Catch ex As System.Web.Services.Protocols.SoapException
            Return ("ERROR: OrganizationServiceFault.  " + _
            "Code: " + ex.Code.ToString() + _
            "  Message: " + ex.Message + _
            "  Plugin Trace: " + ex.StackTrace.ToString() + _
            "  Inner Fail: " + If(ex.InnerException Is Nothing, "No Inner Fault", "Has Inner Fault"))
        Catch ex As Exception
            Return ("ERROR: " + ex.ToString + " " + ex.Message)
        End Try
    End Function

    '  Report whether the service is ready
    <DispId(ComDispId.[Status])> Public Overrides Function Status() As String
        ' Reports READY as soon as CRM is set; it makes no call to the server and does not check
        ' Meta.
        If CRM Is Nothing Then
            Return "NOT READY"
        Else
            Return "READY"
        End If
    End Function

    '  Retrieve multiple records with a given Query
    <DispId(ComDispId.QueryManual)> Public Overrides Function QueryManual(ByVal Query As String, ByVal ToFile As String) As String
        ' Runs a RetrieveMultiple built from the Query string and writes one comma-separated line
        ' per record. The result is "OK:count:fieldnames", or "NOT FOUND" when no record matches.
        Dim IsFirst As Boolean
        Dim S As System.IO.StreamWriter = Nothing
        Dim F As List(Of String) = New List(Of String)
        Dim RetStr As String
        Dim TS As String = "", Fname As String
        Try
            ' The Query string is passed straight to the QueryExpression constructor. No criteria,
            ' columns or paging are set here.
            Dim Q As New QueryExpression(Query)
            Dim Req As New RetrieveMultipleRequest()
            Req.Query = Q
            Req.ReturnDynamicEntities = True
            Dim Results As RetrieveMultipleResponse = CType(CRM.Execute(Req), RetrieveMultipleResponse)
            ' An empty result returns before ToFile is opened, so an earlier file with that name
            ' stays as it was.
            If Results.BusinessEntityCollection.BusinessEntities.Count = 0 Then
                Return "NOT FOUND"
            End If

            S = New System.IO.StreamWriter(ToFile, False, UTF8)
            For Each EntityIn As BusinessEntity In Results.BusinessEntityCollection.BusinessEntities
                Dim entity As DynamicEntity = CType(EntityIn, DynamicEntity)
                IsFirst = True
                '  Collect field names for output
                For Each Prop As [Property] In entity.Properties
                    ' F accumulates field names across records in the order they are first seen,
                    ' and it is never reset between records.
                    If Not F.Contains(Prop.Name) Then
                        F.Add(Prop.Name)
                    End If
                Next
                ' Each row has one value per name in F at that moment, so earlier rows can be
                ' shorter than later ones. For example, if record 1 has a and b, and record 2 has
                ' a, b and c, the lines read "x,y" and "x,y,z", and the result ends with ":a,b,c".
                For Each Fname In F
                    If entity.Properties.Contains(Fname) Then
                        TS = TypeToString(entity.Properties(Fname))
                    Else
                        TS = ""
                    End If
                    If IsFirst Then
                        IsFirst = False
                    Else
                        ' A field that the record lacks still gets a comma, which keeps later
                        ' values in their columns.
                        TS = "," + TS
                    End If
                    S.Write(TS)
                Next
                S.WriteLine("")
            Next
            Return "OK:" + Results.BusinessEntityCollection.BusinessEntities.Count.ToString + ":" + Join(F.ToArray, ",")
        Catch ex As Exception
            RetStr = "ERROR: " + ex.ToString
        Finally
            If S IsNot Nothing Then
                S.Close()
                S = Nothing
            End If
        End Try
        Return RetStr
    End Function


    '  Get a list of records of type EntityType for fields in from file, convert to Filter
    <DispId(ComDispId.QueryMultiple)> Public Overrides Function QueryMultiple(ByVal EntityType As String, ByVal Columns As String, ByVal UseOr As Boolean, ByVal RowCount As Integer, ByVal FromFile As String, ByVal ToFile As String) As String
        ' Builds a filtered query from the parameter file, one condition per entry joined by Or or
        ' And, and writes up to RowCount records from the first page to ToFile.
        Dim Q As New QueryExpression
        Dim Expression As New FilterExpression
        Dim IsFirst As Boolean
        Dim S As System.IO.StreamWriter = Nothing
        Dim CFile() As String = {}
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
            Dim PF As New CRM.ParamFile(FromFile)
            ' UseOr applies one operator to all conditions; the filter does not mix And and Or.
            If UseOr Then
                Expression.FilterOperator = LogicalOperator.Or
            Else
                Expression.FilterOperator = LogicalOperator.And
            End If
            For Each K As String In PF.Keys
                Dim P As CRM.ParamObj = PF.Item(K)
                ' Each entry becomes a condition of the form field, operator, value. An unknown
                ' operator text throws inside GetConditionOperator, and the Catch returns "ERROR:
                ' ...".
                Expression.AddCondition(New ConditionExpression(P.Field, GetConditionOperator(P.Op), P.Value))
            Next
            Q.Criteria = Expression
            If Columns.Length = 0 Then
                ' Without Columns, only the primary key is requested; its name is the entity name
                ' plus "id", so contact becomes contactid.
                Q.ColumnSet = New ColumnSet(New String() {EntityType + "id"})
            Else
                ' The split does no trimming, so "firstname, lastname" asks for a column named "
                ' lastname" with a leading space.
                CFile = Columns.Split(","c)
                Q.ColumnSet = New ColumnSet(CFile)
            End If
            Q.EntityName = EntityType
            Q.PageInfo = New PagingInfo
            Q.PageInfo.PageNumber = 1
            ' Only page 1 is requested, with RowCount as the page size, so records beyond the
            ' first RowCount are never fetched.
            Q.PageInfo.Count = RowCount
            Dim Req As New RetrieveMultipleRequest()
            Req.Query = Q
            Req.ReturnDynamicEntities = True
            Dim Results As RetrieveMultipleResponse = CType(CRM.Execute(Req), RetrieveMultipleResponse)
            If Results.BusinessEntityCollection.BusinessEntities.Count = 0 Then
                Return "NOT FOUND"
            End If

            S = New System.IO.StreamWriter(ToFile, False, UTF8)
            For Each EntityIn As BusinessEntity In Results.BusinessEntityCollection.BusinessEntities
                Dim entity As DynamicEntity = CType(EntityIn, DynamicEntity)
                Dim ColumnName As String
                ' If Columns was not specified
                If Columns = "" Then
                    '  Default ID
                    S.WriteLine(TypeToString(entity.Properties(EntityType + "id")))
                Else
                    ' Values follow the order of Columns, and a column missing from a record
                    ' writes nothing between its commas.
                    IsFirst = True
                    For Each ColumnName In CFile
                        Dim TS As String
                        If entity.Properties.Contains(ColumnName) Then
                            TS = TypeToString(entity.Properties(ColumnName))
                        Else
                            TS = ""
                        End If
                        If IsFirst Then
                            IsFirst = False
                        Else
                            TS = "," + TS
                        End If

                        S.Write(TS)
                    Next
                    S.WriteLine("")
                End If
            Next
            ' With Columns empty, CFile stays the empty array, so the result is "OK:3:" for three
            ' records; otherwise it is "OK:3:" followed by the requested names.
            Return "OK:" + Results.BusinessEntityCollection.BusinessEntities.Count.ToString + ":" + Join(CFile.ToArray, ",")
        Catch ex As Exception
            Return "ERROR: " + ex.ToString
        Finally
            If S IsNot Nothing Then
                S.Close()
                S = Nothing
            End If
        End Try
    End Function

    '  Get the first record of type EntityType for fields in from file, convert to Filter
    <DispId(ComDispId.QuerySingle)> Public Overrides Function QuerySingle(ByVal EntityType As String, ByVal Columns As String, ByVal UseOr As Boolean, ByVal FromFile As String) As String
        ' Works like QueryMultiple but fetches a single record and returns its values inline. The
        ' result is "OK:" followed by comma-separated values, or the record's id when Columns is
        ' empty.
        Dim Q As New QueryExpression
        Dim Expression As New FilterExpression
        Dim R As String = "", ST As String = ""
        Dim CFile() As String = {}
        Try
            If EntityType.Length = 0 Then
                Return "ERROR: Entity Type Not Specified"
            End If
            If FromFile.Length = 0 Then
                Return "ERROR: From File Not Specified"
            End If
            If Dir(FromFile).Length = 0 Then
                Return ("ERROR: From File " + FromFile + " Does Not Exist")
            End If
            Dim PF As New CRM.ParamFile(FromFile)
            If UseOr Then
                Expression.FilterOperator = LogicalOperator.Or
            Else
                Expression.FilterOperator = LogicalOperator.And
            End If
            For Each K As String In PF.Keys
                Dim P As CRM.ParamObj = PF.Item(K)
                Expression.AddCondition(New ConditionExpression(P.Field, GetConditionOperator(P.Op), P.Value))
            Next
            Q.Criteria = Expression
            If Columns.Length = 0 Then
                Q.ColumnSet = New ColumnSet(New String() {EntityType + "id"})
            Else
                CFile = Columns.Split(","c)
                Q.ColumnSet = New ColumnSet(CFile)
            End If
            Q.EntityName = EntityType
            Q.PageInfo = New PagingInfo
            Q.PageInfo.PageNumber = 1
            ' A page size of 1 means that when several records match, only the first one the
            ' server returns is used.
            Q.PageInfo.Count = 1
            Dim Req As New RetrieveMultipleRequest()
            Req.Query = Q
            Req.ReturnDynamicEntities = True
            Dim Results As RetrieveMultipleResponse = CType(CRM.Execute(Req), RetrieveMultipleResponse)
            If Results.BusinessEntityCollection.BusinessEntities.Count = 0 Then
                Return ("NOT FOUND")
            End If

            ' The result holds at least one entity at this point, because the empty case returned
            ' above.
            Dim entity As DynamicEntity = CType(Results.BusinessEntityCollection.BusinessEntities(0), DynamicEntity)
            ' If Columns was specified
            If Columns.Length > 0 Then
                Dim ColumnName As String
                Dim IsFirst As Boolean = True
                For Each ColumnName In CFile
                    If entity.Properties.Contains(ColumnName) Then
                        ST = TypeToString(entity.Properties(ColumnName))
                    Else
                        ST = ""
                    End If
                    ' For example, Columns "firstname,lastname" on a record with only firstname
                    ' Fred gives "OK:Fred,".
                    If IsFirst Then IsFirst = False Else ST = "," + ST
                    R = R + ST
                Next
                Return "OK:" + R
            Else
                ' This line reads entity.Properties directly, so a record without the key property
                ' throws, and the Catch then returns it as ERROR.
                Return "OK:" + TypeToString(entity.Properties(EntityType + "id"))
            End If
        Catch ex As System.Web.Services.Protocols.SoapException
            ' For SOAP faults, the fault detail's inner text comes first, because the service puts
            ' its own error description there.
            Return "ERROR: " + ex.Detail.InnerText + " " + ex.ToString
        Catch ex As Exception
            Return "ERROR: " + ex.ToString
        End Try
    End Function

    '  Convert the ACT! operator to a Filter Expression operator
    Private Function GetConditionOperator(ByVal Op As String) As ConditionOperator
        Dim Co As ConditionOperator
        ' Enum.TryParse without ignoreCase is case-sensitive, so the text must match a
        ' ConditionOperator name exactly. It also accepts a numeric string. Any other text
        ' raises an error, which the query returns as "ERROR: ...".
        If [Enum].TryParse(Of ConditionOperator)(Op, Co) Then
            Return Co
        Else
            Throw New ArgumentException("Unknown Operator " + Op)
        End If
    End Function

    '  Return a list of the operators administered in Filter Expression
    <DispId(ComDispId.QueryOperatorList)> Public Overrides Function QueryOperatorList() As String
        Try
            ' These names are exactly the texts GetConditionOperator accepts in a parameter file.
            ' On failure this returns an empty string rather than an ERROR message.
            Return Join([Enum].GetNames(GetType(ConditionOperator)), ",")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '  Attach an attachment to a given target record
    <DispId(ComDispId.Attach)> Public Overrides Function Attach(ByVal EntityType As String, ByVal EntityID As String, ByVal FileName As String, ByVal FromFile As String) As String
        ' Stores a local file as an annotation linked to the given record. FileName becomes the
        ' note's subject and file name and picks the mime type, and FromFile is the path that is
        ' read.
        Dim FS As FileStream = Nothing
        Dim FB() As Byte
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
            ' All four required arguments and the file's existence are checked before any Guid is
            ' parsed or any network call is made.
            If Len(Dir(FromFile)) = 0 Then
                Return "ERROR: File not found " + FromFile
            End If
            Dim ID As Guid = New Guid(EntityID)
            Dim Note As New DynamicEntity("annotation")
            Note.Properties = New PropertyCollection
            ' Set the File Name and MimeType.
            Note.Properties("subject") = FileName
            Note.Properties("filename") = FileName
            Note.Properties("mimetype") = MimeType(FileName)

            ' objectid links the note to its parent record, and the lookup needs both the entity
            ' type and the Guid to identify it.
            Note.Properties("objectid") = New LookupProperty("objectid", New Lookup(EntityType, ID))
            FS = New System.IO.FileStream(FromFile, FileMode.Open, FileAccess.Read)
            ' The buffer is sized to the whole file. An empty file gives an empty array and an
            ' empty body, and a file of more than Integer.MaxValue bytes makes CInt throw, which
            ' the Catch returns as ERROR.
            ReDim FB(CInt(FS.Length) - 1)
            Call FS.Read(FB, 0, CInt(FS.Length))
            ' The service takes documentbody as a Base64 string, not as raw bytes.
            Note.Properties("documentbody") = Convert.ToBase64String(FB)
            Dim NoteID As Guid = Me.CRM.Create(Note)
            Return "OK: " + NoteID.ToString()
        Catch ex As Exception
            Return "ERROR: " + ex.ToString
        Finally
            If FS IsNot Nothing Then
                ' Finally closes the stream on both the success path and the error path, so the
                ' file is not left locked.
                FS.Close()
            End If
        End Try
    End Function

    '  A bunch of handy utility functions used for massaging data
    Private Function TypeToString(ByVal pr As Object) As String
        ' Turns an SDK property wrapper, or the bare value inside one, into text for a file or a
        ' result string. It checks property types before value types, and unknown types give
        ' "Unknown Type" followed by the type name instead of throwing.
        Dim StringOut As String = ""

        If TypeOf pr Is StringProperty Then
            Dim sp As StringProperty = CType(pr, StringProperty)
            ' Line breaks in string properties become the literal %CRLF%, which the caller can
            ' turn back into line breaks. Because of this, the control-character replacement at
            ' the end never sees a line break in a string property.
            StringOut = sp.Value.Replace(vbCrLf, "%CRLF%")
        ElseIf TypeOf pr Is CrmNumberProperty Then
            Dim np As CrmNumberProperty = CType(pr, CrmNumberProperty)
            StringOut = np.Value.Value.ToString()
        ElseIf TypeOf pr Is CrmBooleanProperty Then
            Dim bp As CrmBooleanProperty = CType(pr, CrmBooleanProperty)
            StringOut = bp.Value.Value.ToString()
        ElseIf TypeOf pr Is PicklistProperty Then
            Dim pk As PicklistProperty = CType(pr, PicklistProperty)
            StringOut = pk.Value.Value.ToString()
        ElseIf TypeOf pr Is LookupProperty Then
            Dim lk As LookupProperty = CType(pr, LookupProperty)
            ' Only the Guid of a lookup property is written. A bare Lookup value further down
            ' writes "type|guid" instead.
            StringOut = lk.Value.Value.ToString()
        ElseIf TypeOf pr Is StateProperty Then
            Dim st As StateProperty = CType(pr, StateProperty)
            ' State values are already text, the state's name, so no conversion is needed.
            StringOut = st.Value
        ElseIf TypeOf pr Is StatusProperty Then
            Dim st As StatusProperty = CType(pr, StatusProperty)
            StringOut = st.Value.Value.ToString()
        ElseIf TypeOf pr Is CrmDecimalProperty Then
            Dim dp As CrmDecimalProperty = CType(pr, CrmDecimalProperty)
            StringOut = dp.Value.Value.ToString()
        ElseIf TypeOf pr Is CrmFloatProperty Then
            Dim fp As CrmFloatProperty = CType(pr, CrmFloatProperty)
            StringOut = fp.Value.Value.ToString()
        ElseIf TypeOf pr Is CrmMoneyProperty Then
            Dim cp As CrmMoneyProperty = CType(pr, CrmMoneyProperty)
            StringOut = cp.Value.Value.ToString()
        ElseIf TypeOf pr Is CrmDateTimeProperty Then
            Dim dt As CrmDateTimeProperty = CType(pr, CrmDateTimeProperty)
            ' CrmDateTime holds its value as a string, so the date text comes out in whatever form
            ' the server sent.
            StringOut = dt.Value.Value
        ElseIf TypeOf pr Is OwnerProperty Then
            Dim up As OwnerProperty = CType(pr, OwnerProperty)
            StringOut = up.Value.Value.ToString()
        ElseIf TypeOf pr Is KeyProperty Then
            Dim key As KeyProperty = CType(pr, KeyProperty)
            StringOut = key.Value.Value.ToString()
        ElseIf TypeOf pr Is CustomerProperty Then
            Dim cust As CustomerProperty = CType(pr, CustomerProperty)
            StringOut = cust.Value.Value.ToString()
        ElseIf TypeOf pr Is UniqueIdentifierProperty Then
            Dim uid As UniqueIdentifierProperty = CType(pr, UniqueIdentifierProperty)
            StringOut = uid.Value.Value.ToString()
        ElseIf TypeOf pr Is String Then
            ' A plain String skips the %CRLF% step, so its line breaks are changed at the end
            ' instead.
            StringOut = CStr(pr)
        ElseIf TypeOf pr Is CrmNumber Then
            Dim np As CrmNumber = CType(pr, CrmNumber)
            StringOut = np.Value.ToString()
        ElseIf TypeOf pr Is CrmBoolean Then
            Dim bp As CrmBoolean = CType(pr, CrmBoolean)
            StringOut = bp.Value.ToString()
        ElseIf TypeOf pr Is Picklist Then
            Dim pk As Picklist = CType(pr, Picklist)
            StringOut = pk.Value.ToString()
        ElseIf TypeOf pr Is Status Then
            Dim st As Status = CType(pr, Status)
            StringOut = st.Value.ToString()
        ElseIf TypeOf pr Is CrmDecimal Then
            Dim dp As CrmDecimal = CType(pr, CrmDecimal)
            StringOut = dp.Value.ToString()
        ElseIf TypeOf pr Is CrmFloat Then
            Dim fp As CrmFloat = CType(pr, CrmFloat)
            StringOut = fp.Value.ToString()
        ElseIf TypeOf pr Is CrmMoney Then
            Dim cp As CrmMoney = CType(pr, CrmMoney)
            StringOut = cp.Value.ToString()
        ElseIf TypeOf pr Is CrmDateTime Then
            Dim dt As CrmDateTime = CType(pr, CrmDateTime)
            StringOut = dt.Value
        ElseIf TypeOf pr Is Owner Then
            Dim up As Owner = CType(pr, Owner)
            StringOut = up.Value.ToString()
        ElseIf TypeOf pr Is Key Then
            Dim key As Key = CType(pr, Key)
            StringOut = key.Value.ToString()
        ElseIf TypeOf pr Is Customer Then
            Dim cust As Customer = CType(pr, Customer)
            StringOut = cust.Value.ToString()
        ElseIf TypeOf pr Is UniqueIdentifier Then
            Dim uid As UniqueIdentifier = CType(pr, UniqueIdentifier)
            StringOut = uid.Value.ToString()
        ElseIf TypeOf pr Is Lookup Then
            Dim lk As Lookup = CType(pr, Lookup)
            ' This branch puts a pipe inside the value, so any reader that splits name|value lines
            ' has to split only at the first pipe.
            StringOut = lk.type + "|" + lk.Value.ToString()
        ElseIf pr.GetType.IsPrimitive Then
            StringOut = pr.ToString
        Else
            StringOut = "Unknown Type " + pr.GetType.ToString
        End If

        '  And remove the commas and crlf in the output stream or caller will get confused
        StringOut = StringOut.Replace(",", Chr(30))
        ' Commas become control character 30 and line breaks become control character 27, so one
        ' value cannot add fields or rows. For example, "Smith, Jones" comes out as Smith, then
        ' character 30, then " Jones".
        StringOut = StringOut.Replace(vbCrLf, Chr(27))
        Return StringOut
    End Function
    ''' <summary>
    ''' Turns one parameter-file entry, given as a name, a type word and a text value, into the
    ''' matching SDK property. The type word is not case-sensitive. Numeric types fall back to 0
    ''' when the text does not parse, while picklist and status fall back to Nothing.
    ''' </summary>
    Private Function StringToProperty(ByVal PropertyName As String, ByVal AttType As String, ByVal Val As String) As [Property]
        Try
            Select Case AttType.ToLower()
                ' Picklist and status values become a PicklistProperty or a StatusProperty
                ' holding an integer. Text that is not an integer gives Nothing instead of a
                ' property. A state value is the state's name, such as Active.
                Case "picklist", "status"
                    Dim P As Integer = 0
                    If Integer.TryParse(Val, P) Then
                        If AttType.ToLower() = "status" Then Return New StatusProperty(PropertyName, New Status(P))
                        Return (New PicklistProperty(PropertyName, New Picklist(P)))
                    Else
                        Return Nothing
                    End If
                Case "state"
                    Return New StateProperty(PropertyName, Val)
                Case "customer", "lookup", "owner"
                    ' A lookup value is "<entitytype> <guid>" separated by one space. A bare Guid
                    ' gets an empty entity type. A malformed Guid throws and the Catch reports it.
                    Dim S() As String = Val.Split(" "c)
                    ' A value with more than one space splits into more parts; then S(1) is only
                    ' the text after the first space and may be empty, which makes the Guid
                    ' constructor throw.
                    If S.Count = 1 Then
                        Return New LookupProperty(PropertyName, New Lookup("", New Guid(Val)))
                    Else
                        Return New LookupProperty(PropertyName, New Lookup(S(0), New Guid(S(1))))
                    End If
                Case "decimal"
                    Dim P As Decimal
                    ' The parse uses the current culture, so the decimal separator depends on the
                    ' machine's locale. For example, "12.5" gives 12.5 and "abc" gives 0.
                    If Not Decimal.TryParse(Val, P) Then
                        P = 0
                    End If
                    Return New CrmDecimalProperty(PropertyName, New CrmDecimal(P))
                Case "integer"
                    Dim P As Integer
                    If Not Integer.TryParse(Val, P) Then
                        P = 0
                    End If
                    Return New CrmNumberProperty(PropertyName, New CrmNumber(P))
                Case "bigint"
                    Dim P As Long
                    If Not Long.TryParse(Val, P) Then
                        P = 0
                    End If
                    ' CInt throws OverflowException for values outside the Integer range, and the
                    ' Catch then reports it.
                    Return New CrmNumberProperty(PropertyName, New CrmNumber(CInt(P)))
                Case "boolean"
                    Dim P As Boolean
                    ' The value is true for "true", "y" or "yes" in any case, or exactly "1";
                    ' anything else, including an empty string, is false.
                    If (Val.ToLower = "true") Or (Val.ToLower = "y") Or (Val.ToLower = "yes") Or (Val = "1") Then
                        P = True
                    Else
                        P = False
                    End If
                    Return New CrmBooleanProperty(PropertyName, New CrmBoolean(P))
                Case "money"
                    Dim M As New CrmMoney
                    Dim D As Decimal
                    ' Money text that does not parse becomes 0, the same as decimal, so a bad
                    ' amount is saved as zero rather than rejected.
                    If Not Decimal.TryParse(Val, D) Then
                        D = 0
                    End If
                    M.Value = D
                    Return New CrmMoneyProperty(PropertyName, M)
                Case "datetime"
                    Dim T As DateTime
                    ' A date that fails to parse becomes the current local time. It is handed to
                    ' CrmDateTime in the sortable form, yyyy-MM-ddTHH:mm:ss, in any culture.
                    If Not DateTime.TryParse(Val, T) Then
                        T = Now
                    End If
                    Return New CrmDateTimeProperty(PropertyName, New CrmDateTime(T.ToString("s")))
                Case "string", "memo"
                    Return New StringProperty(PropertyName, Val)
                ' A type word not listed here, such as "float", gives Nothing, and Nothing is also
                ' what the caller adds to the property collection.
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            ' A value that fails to convert is an error of the call, named by its field.
            Throw New ArgumentException("Field " + PropertyName + ": " + ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Finds a content type for a file name through the registry. Any failure, or an extension with
    ''' no Content Type value, falls back to application/octet-stream.
    ''' </summary>
    Private Function MimeType(ByVal Filename As String) As String
        Dim MTy As String = "application/octet-stream"
        Try
            ' The extension comes with its leading dot, for example ".pdf", which is the form the
            ' registry uses for its subkey names under the classes root.
            Dim Extension As String = IO.Path.GetExtension(Filename).ToLower()
            Dim ExtensionKey As RegistryKey
            ' Open HKEY_CLASSES_ROOT\.ext and look for Content Type
            ExtensionKey = Registry.ClassesRoot.OpenSubKey(Extension)
            If ExtensionKey IsNot Nothing Then
                If ExtensionKey.GetValue("Content Type") IsNot Nothing Then
                    MTy = ExtensionKey.GetValue("Content Type").ToString()
                End If
                ExtensionKey.Close()
            End If
        Catch ex As Exception
            ' No mime type found or error in lookup
        End Try
        ' The default value set at the top is returned whenever the lookup fails at any step.
        Return MTy
    End Function

    ' These are from CRM.net
    '  Try to find the correct webservices
    Private Sub GetCrmServices(ByVal Username As String, ByVal Password As String, ByVal URL As String, ByVal Organization As String, ByVal Domain As String, ByVal Impersonate As String)
        ' With no user name, both services are built from URL and Organization and sign in with
        ' the process's default Windows credentials, so Domain and Password are ignored.
        ' Otherwise, the discovery service supplies a ticket and the service URLs for the named
        ' organization.
        If Username.Length = 0 Then
            Me.CRM = GetCrmService(URL, Organization)
            Meta = GetMetadataService(URL, Organization)
        Else
            ' First, get all organizations for a specified user. 
            Dim discoveryService As New CrmDiscoveryService()
            Dim builder As New UriBuilder(URL)
            ' Only the scheme, host and port of URL are kept; the path is replaced with the
            ' discovery service path.
            builder.Path = "//MSCRMServices//2007//SPLA//CrmDiscoveryService.asmx"
            discoveryService.Url = builder.ToString()
            Dim orgsRequest As New RetrieveOrganizationsRequest()
            orgsRequest.UserId = (Domain + "\" + Username)
            orgsRequest.Password = Password

            ' Make the request to the Discovery service. 
            Dim orgsResponse As RetrieveOrganizationsResponse = CType(discoveryService.Execute(orgsRequest), RetrieveOrganizationsResponse)

            '  Then get a ticket + URLS for the service
            For Each orgDetail As OrganizationDetail In orgsResponse.OrganizationDetails
                ' Organization names are matched case-insensitively. The loop does not stop at a
                ' match, so if several entries match, the last one's services remain.
                If orgDetail.OrganizationName.ToLower = Organization.ToLower Then
                    Dim ticketRequest As New RetrieveCrmTicketRequest()
                    ticketRequest.OrganizationName = orgDetail.OrganizationName
                    ticketRequest.UserId = (Domain + "\" + Username)
                    ticketRequest.Password = Password
                    Dim ticketResponse As RetrieveCrmTicketResponse = CType(discoveryService.Execute(ticketRequest), RetrieveCrmTicketResponse)

                    Dim RealToken As New CrmAuthenticationToken()
                    ' The same token, including its ticket and CallerId, is shared by both
                    ' services built below.
                    RealToken.AuthenticationType = 2
                    RealToken.OrganizationName = ticketRequest.OrganizationName

                    RealToken.CrmTicket = ticketResponse.CrmTicket
                    '  Impersonate - Run as the specified user
                    If Impersonate.Length > 0 Then
                        ' An Impersonate value that is not a Guid throws here and ends the Login
                        ' with ERROR.
                        RealToken.CallerId = New Guid(Impersonate)
                    End If
                    Dim RealCRM As New CrmService()
                    RealCRM.CrmAuthenticationTokenValue = RealToken
                    RealCRM.Url = orgDetail.CrmServiceUrl

                    Dim RealMeta As New MetadataService()
                    RealMeta.CrmAuthenticationTokenValue = RealToken
                    RealMeta.Url = orgDetail.CrmMetadataServiceUrl
                    ' Both fields are assigned together, so CRM and Meta always point at the same
                    ' organization.
                    Me.CRM = RealCRM
                    Meta = RealMeta
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds only the record service, with the same discovery steps as GetCrmServices. Any
    ''' exception, or no matching organization, gives Nothing instead of an error.
    ''' </summary>
    Private Function GetCrmService(ByVal Username As String, ByVal Password As String, ByVal URL As String, ByVal Organization As String, ByVal Domain As String, ByVal Impersonate As String) As CrmService
        Dim service As CrmService = Nothing
        If Username.Length = 0 Then
            service = GetCrmService(URL, Organization)
            '  Impersonate - Run as the specified user
            If Impersonate.Length > 0 Then
                ' In the default-credential path, CallerId is set on the token that the
                ' two-argument overload attached to the service.
                service.CrmAuthenticationTokenValue.CallerId = New Guid(Impersonate)
            End If
        Else
            Try
                ' First, get all organizations for a specified user. 
                Dim discoveryService As New CrmDiscoveryService()
                Dim builder As New UriBuilder(URL)
                builder.Path = "//MSCRMServices//2007//SPLA//CrmDiscoveryService.asmx"
                discoveryService.Url = builder.ToString()
                Dim orgsRequest As New RetrieveOrganizationsRequest()
                orgsRequest.UserId = Domain & "\" & Username
                orgsRequest.Password = Password

                ' Make the request to the Discovery service. 
                Dim orgsResponse As RetrieveOrganizationsResponse = CType(discoveryService.Execute(orgsRequest), RetrieveOrganizationsResponse)

                '  Then get a ticket + URLS for the service
                For Each orgDetail As OrganizationDetail In orgsResponse.OrganizationDetails
                    If orgDetail.OrganizationName.ToLower = Organization.ToLower Then
                        Dim ticketRequest As New RetrieveCrmTicketRequest()
                        ticketRequest.OrganizationName = orgDetail.OrganizationName
                        ticketRequest.UserId = Domain & "\" & Username
                        ticketRequest.Password = Password
                        Dim ticketResponse As RetrieveCrmTicketResponse = CType(discoveryService.Execute(ticketRequest), RetrieveCrmTicketResponse)

                        Dim RealToken As New CrmAuthenticationToken()
                        RealToken.AuthenticationType = 2
                        RealToken.OrganizationName = ticketRequest.OrganizationName

                        RealToken.CrmTicket = ticketResponse.CrmTicket
                        '  Impersonate - Run as the specified user
                        If Impersonate.Length > 0 Then
                            RealToken.CallerId = New Guid(Impersonate)
                        End If
                        Dim RealCRM As New CrmService()
                        RealCRM.CrmAuthenticationTokenValue = RealToken
                        RealCRM.Url = orgDetail.CrmServiceUrl
                        Return RealCRM
                    End If
                Next
            Catch soapEx As System.Web.Services.Protocols.SoapException
                ' Both Catch branches discard the exception, so a caller sees only Nothing and
                ' cannot tell a failed sign-in from a missing organization.
                Return Nothing
            Catch soapEx As Exception
                Return Nothing
            End Try
        End If
        ' This line is reached with Nothing when discovery finds no matching organization.
        Return service
    End Function

    Private Function GetCrmService(ByVal organizationName As String) As CrmService
        ' With no server URL, the service keeps the URL its proxy class was built with.
        Return GetCrmService(Nothing, organizationName)
    End Function

    ''' <summary>
    ''' Builds a record service that signs in with the process's Windows credentials. Its token
    ''' carries only the organization name.
    ''' </summary>
    Private Function GetCrmService(ByVal crmServerUrl As String, ByVal organizationName As String) As CrmService
        Dim token As New CrmAuthenticationToken()
        token.OrganizationName = organizationName
        Dim service As New CrmService()

        ' A URL is used only for its scheme, host and port; the path is always replaced with the
        ' CrmService path.
        If crmServerUrl IsNot Nothing AndAlso crmServerUrl.Length > 0 Then
            ' Get the service URL using the CRMServer parameter. 
            Dim serviceUriBuilder As New UriBuilder(crmServerUrl)
            serviceUriBuilder.Path = "//MSCRMServices//2007//CrmService.asmx"
            service.Url = serviceUriBuilder.Uri.ToString()
        End If

        ' DefaultCredentials are the credentials of the account the process runs under, so no
        ' password is sent by this code.
        service.Credentials = System.Net.CredentialCache.DefaultCredentials
        service.CrmAuthenticationTokenValue = token
        Return service

    End Function


    '  And the Metadata services
    Private Function GetMetadataService(ByVal Username As String, ByVal Password As String, ByVal URL As String, ByVal Organization As String, ByVal Domain As String, ByVal Impersonate As String) As Global.Microsoft.Crm.SdkTypeProxy.Metadata.MetadataService
        ' An empty user name uses the direct default-credential path, the same rule the record
        ' service follows.
        If Username = "" Then
            Return GetMetadataService(URL, Organization)
        End If
        Try
            Dim discoveryService As New CrmDiscoveryService()
            Dim builder As New UriBuilder(URL)
            builder.Path = "//MSCRMServices//2007//SPLA//CrmDiscoveryService.asmx"
            discoveryService.Url = builder.ToString()
            Dim orgsRequest As New RetrieveOrganizationsRequest()
            orgsRequest.UserId = (Domain + "\" + Username)
            orgsRequest.Password = Password

            ' Make the request to the Discovery service. 
            Dim orgsResponse As RetrieveOrganizationsResponse = CType(discoveryService.Execute(orgsRequest), RetrieveOrganizationsResponse)

            '  Then get a ticket + URLS for the service
            For Each orgDetail As OrganizationDetail In orgsResponse.OrganizationDetails
                If orgDetail.OrganizationName.ToLower = Organization.ToLower Then
                    Dim ticketRequest As New RetrieveCrmTicketRequest()
                    ticketRequest.OrganizationName = orgDetail.OrganizationName
                    ticketRequest.UserId = (Domain + "\" + Username)
                    ticketRequest.Password = Password
                    Dim ticketResponse As RetrieveCrmTicketResponse = CType(discoveryService.Execute(ticketRequest), RetrieveCrmTicketResponse)

                    Dim RealToken As New CrmAuthenticationToken()
                    RealToken.AuthenticationType = 2
                    RealToken.OrganizationName = ticketRequest.OrganizationName
                    RealToken.CrmTicket = ticketResponse.CrmTicket

                    ' Impersonate is not read in this method, so the metadata token carries no
                    ' CallerId.
                    Dim RealMeta As New Global.Microsoft.Crm.SdkTypeProxy.Metadata.MetadataService()
                    RealMeta.CrmAuthenticationTokenValue = RealToken
                    RealMeta.Url = orgDetail.CrmMetadataServiceUrl
                    Return RealMeta
                End If
            Next
        Catch soapEx As System.Web.Services.Protocols.SoapException
            Return Nothing
        Catch soapEx As Exception
            Return Nothing
        End Try
        ' Reached when no organization name matches, the same result as a caught exception.
        Return Nothing
    End Function

    ' Direct Fetch of metadata
    Private Function GetMetadataService(ByVal crmServerUrl As String, ByVal organizationName As String) As Global.Microsoft.Crm.SdkTypeProxy.Metadata.MetadataService
        ' This mirrors the two-argument GetCrmService but points at the MetadataService path,
        ' which is why it needs its own service class.
        Dim token As New CrmAuthenticationToken()
        token.OrganizationName = organizationName

        Dim service As New Global.Microsoft.Crm.SdkTypeProxy.Metadata.MetadataService()

        If crmServerUrl IsNot Nothing AndAlso crmServerUrl.Length > 0 Then
            ' Get the service URL using the CRMServer parameter. 
            Dim serviceUriBuilder As New UriBuilder(crmServerUrl)
            serviceUriBuilder.Path = "//MSCRMServices//2007//MetadataService.asmx"
            service.Url = serviceUriBuilder.Uri.ToString()
        End If
        ' The metadata service signs in with the process's Windows credentials, just as the record
        ' service does.
        service.Credentials = System.Net.CredentialCache.DefaultCredentials
        service.CrmAuthenticationTokenValue = token
        Return service
    End Function

End Class
