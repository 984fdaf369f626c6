' Provides a SOAP client for a discovery web service, together with the data types it exchanges.
' Every call goes through the single Execute operation. The caller fills in one concrete subclass
' of Request, XmlSerializer writes it out, and the reply comes back as the matching concrete
' subclass of Response, which the caller must downcast. Execute blocks until the reply arrives,
' while ExecuteAsync returns at once and delivers the outcome through the ExecuteCompleted event
' as ExecuteCompletedEventArgs. The client also records whether default credentials were switched
' on automatically for a local address, so that a later change of Url can switch them off again.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CRMDiscovery
    
    ''' <summary>
    ''' SOAP proxy tied to its binding by the WebServiceBinding attribute. The namespace given there
    ''' and in the SoapDocumentMethod attribute below must match the XML the server uses, or
    ''' requests and replies won't line up.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CrmDiscoveryServiceSoap", [Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class CrmDiscoveryService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for ExecuteAsync. It is created on first use and then shared by
        ''' every later asynchronous call on this instance.
        ''' </summary>
        Private ExecuteOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has assigned UseDefaultCredentials, or when the initial address was
        ''' not local. While it is False, the Url setter may turn default credentials off on its
        ''' own.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the endpoint from application settings, then turns on default credentials only
        ''' when that address is localhost on port 1024 or higher. It marks that choice as automatic
        ''' so the Url setter can undo it later.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowed Url setter below. The flag still holds its
            ' default False here, so the setter's guard depends only on the base Url and the
            ' settings value.
            Me.Url = My.MySettings.Default.Email2DBMSCRM4_CRMDiscovery1_CrmDiscoveryService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigned through the shadowed property, which also sets the flag to True. The
                ' next line therefore has to reset the flag to False to record the choice as
                ' automatic.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local address leaves UseDefaultCredentials at the base default but still
                ' counts as an explicit choice, so later Url changes never touch it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Declared with Shadows, not Overrides. Code that holds this object as
        ''' SoapHttpClientProtocol or another base type reaches the base Url directly and skips the
        ''' credential handling here.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly rather than the shadowed one, so the flag
                    ' stays False. This setter only ever turns credentials off, never back on.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even of the current value, marks the setting as explicit and stops the
        ''' Url setter from changing it afterwards. Like Url, this is shadowed, so writes through a
        ''' base-type reference don't set the flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from OnExecuteOperationCompleted when an ExecuteAsync call succeeds, fails or is
        ''' cancelled. If no handler is attached at that moment, the outcome is discarded.
        ''' </summary>
        Public Event ExecuteCompleted As ExecuteCompletedEventHandler
        
        ''' <summary>
        ''' Sends Request synchronously as the Execute SOAP action, using document/literal encoding
        ''' and wrapped style, and blocks until the reply arrives. The concrete Request subclass
        ''' decides what is asked for. The return type is the Response base class, so callers cast
        ''' it to the matching subclass, for example RetrieveOrganizationsResponse after a
        ''' RetrieveOrganizationsRequest. SOAP faults and transport failures surface as exceptions
        ''' thrown from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/crm/2007/CrmDiscoveryService/Execute", RequestNamespace:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService", ResponseNamespace:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Execute(ByVal Request As Request) As <System.Xml.Serialization.XmlElementAttribute("Response")> Response
            ' The name passed to Invoke has to equal this method's name, because the base class
            ' finds the method's SOAP attributes by that name. The array carries the one parameter
            ' in declaration order.
            Dim results() As Object = Me.Invoke("Execute", New Object() {Request})
            ' Execute returns a single value, so results holds one element: the object read from
            ' the element named Response by the return attribute.
            Return CType(results(0),Response)
        End Function
        
        ''' <summary>
        ''' Starts the call with no user state, so the completed event reports Nothing in UserState.
        ''' </summary>
        Public Overloads Sub ExecuteAsync(ByVal Request As Request)
            Me.ExecuteAsync(Request, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns immediately and delivers the reply later through ExecuteCompleted. userState
        ''' comes back unchanged in the event arguments and is the key CancelAsync uses to find this
        ''' call.
        ''' </summary>
        Public Overloads Sub ExecuteAsync(ByVal Request As Request, ByVal userState As Object)
            ' Lazy creation keeps one delegate per client instead of allocating a new one for
            ' every call.
            If (Me.ExecuteOperationCompleted Is Nothing) Then
                Me.ExecuteOperationCompleted = AddressOf Me.OnExecuteOperationCompleted
            End If
            ' The base class runs the request and later invokes the callback with an
            ' InvokeCompletedEventArgs. It posts that callback through the synchronization context
            ' captured when the call started, so a call made from a UI thread completes on that
            ' thread.
            Me.InvokeAsync("Execute", New Object() {Request}, Me.ExecuteOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the base class's completion data into ExecuteCompletedEventArgs, keeping
        ''' results, error, cancellation flag and user state, and raises ExecuteCompleted.
        ''' </summary>
        Private Sub OnExecuteOperationCompleted(ByVal arg As Object)
            ' ExecuteCompletedEvent is the hidden delegate field VB creates for the
            ' ExecuteCompleted event. When it is Nothing, no handler is attached, and both the
            ' cast and the event are skipped.
            If (Not (Me.ExecuteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' These arguments are built even when the call failed; the error only surfaces
                ' when a handler reads Result.
                RaiseEvent ExecuteCompleted(Me, New ExecuteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Passes userState to the base class, which cancels the pending asynchronous call started
        ''' with that same state object. The handler then sees Cancelled set, and reading Result
        ''' throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty input counts as not local instead of reaching the Uri constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw UriFormatException,
            ' which propagates to the constructor or the Url setter that called this.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both conditions must hold: a localhost address on port 80 or 443 counts as remote
            ' here, and so does any other host on a high port.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Abstract base for every request passed to Execute. Each XmlInclude names a subclass so
    ''' XmlSerializer can write it under the base element with an xsi:type attribute. A new request
    ''' subclass not listed here can't be serialized, and the serializer throws
    ''' InvalidOperationException when asked to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveCrmUserIdByExternalIdRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveOrganizationsRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveCrmTicketRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveClientPatchesRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrievePolicyRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveOrganizationExtendedDetailsRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsEndUserNotificationAvailableRequest)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveOrganizationRequest))>  _
    Public MustInherit Class Request
    End Class
    
    ''' <summary>
    ''' One patch entry as returned in RetrieveClientPatchesResponse.PatchInfo; each property maps
    ''' to a child element of the same name. Value-type members are always written, and when absent
    ''' from a reply they keep their defaults: Guid.Empty, False and 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class ClientPatchInfo
        
        Private patchIdField As System.Guid
        
        Private titleField As String
        
        Private descriptionField As String
        
        Private isMandatoryField As Boolean
        
        Private depthField As Integer
        
        Private linkIdField As String
        
        Public Property PatchId() As System.Guid
            Get
                Return Me.patchIdField
            End Get
            Set
                Me.patchIdField = value
            End Set
        End Property
        
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set
                Me.titleField = value
            End Set
        End Property
        
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        Public Property IsMandatory() As Boolean
            Get
                Return Me.isMandatoryField
            End Get
            Set
                Me.isMandatoryField = value
            End Set
        End Property
        
        Public Property Depth() As Integer
            Get
                Return Me.depthField
            End Get
            Set
                Me.depthField = value
            End Set
        End Property
        
        Public Property LinkId() As String
            Get
                Return Me.linkIdField
            End Get
            Set
                Me.linkIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One set of service addresses, used as an element of OrganizationExtendedDetail.Endpoints.
    ''' AuthenticationType is kept as the raw integer received; nothing here maps it to named
    ''' values.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class OrganizationEndpoint
        
        Private authenticationTypeField As Integer
        
        Private crmMetadataServiceUrlField As String
        
        Private crmServiceUrlField As String
        
        Private webApplicationUrlField As String
        
        Public Property AuthenticationType() As Integer
            Get
                Return Me.authenticationTypeField
            End Get
            Set
                Me.authenticationTypeField = value
            End Set
        End Property
        
        Public Property CrmMetadataServiceUrl() As String
            Get
                Return Me.crmMetadataServiceUrlField
            End Get
            Set
                Me.crmMetadataServiceUrlField = value
            End Set
        End Property
        
        Public Property CrmServiceUrl() As String
            Get
                Return Me.crmServiceUrlField
            End Get
            Set
                Me.crmServiceUrlField = value
            End Set
        End Property
        
        Public Property WebApplicationUrl() As String
            Get
                Return Me.webApplicationUrlField
            End Get
            Set
                Me.webApplicationUrlField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the same identity fields as OrganizationDetail, but holds its addresses as an array
    ''' of OrganizationEndpoint rather than one flat set, so a caller must choose an entry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class OrganizationExtendedDetail
        
        Private organizationIdField As System.Guid
        
        Private organizationNameField As String
        
        Private friendlyNameField As String
        
        ''' <summary>
        ''' Stays Nothing when the reply has no Endpoints element; an element with no children gives
        ''' an empty array instead, so callers must handle both cases before iterating.
        ''' </summary>
        Private endpointsField() As OrganizationEndpoint
        
        Public Property OrganizationId() As System.Guid
            Get
                Return Me.organizationIdField
            End Get
            Set
                Me.organizationIdField = value
            End Set
        End Property
        
        Public Property OrganizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set
                Me.organizationNameField = value
            End Set
        End Property
        
        Public Property FriendlyName() As String
            Get
                Return Me.friendlyNameField
            End Get
            Set
                Me.friendlyNameField = value
            End Set
        End Property
        
        Public Property Endpoints() As OrganizationEndpoint()
            Get
                Return Me.endpointsField
            End Get
            Set
                Me.endpointsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Names and identifies one organization and carries three service URLs directly. It is
    ''' returned singly inside RetrieveOrganizationResponse and RetrieveCrmTicketResponse, and as an
    ''' array inside RetrieveOrganizationsResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class OrganizationDetail
        
        Private organizationIdField As System.Guid
        
        Private organizationNameField As String
        
        Private friendlyNameField As String
        
        Private crmMetadataServiceUrlField As String
        
        Private crmServiceUrlField As String
        
        Private webApplicationUrlField As String
        
        Public Property OrganizationId() As System.Guid
            Get
                Return Me.organizationIdField
            End Get
            Set
                Me.organizationIdField = value
            End Set
        End Property
        
        Public Property OrganizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set
                Me.organizationNameField = value
            End Set
        End Property
        
        Public Property FriendlyName() As String
            Get
                Return Me.friendlyNameField
            End Get
            Set
                Me.friendlyNameField = value
            End Set
        End Property
        
        Public Property CrmMetadataServiceUrl() As String
            Get
                Return Me.crmMetadataServiceUrlField
            End Get
            Set
                Me.crmMetadataServiceUrlField = value
            End Set
        End Property
        
        Public Property CrmServiceUrl() As String
            Get
                Return Me.crmServiceUrlField
            End Get
            Set
                Me.crmServiceUrlField = value
            End Set
        End Property
        
        Public Property WebApplicationUrl() As String
            Get
                Return Me.webApplicationUrlField
            End Get
            Set
                Me.webApplicationUrlField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Abstract base for every reply from Execute. The XmlInclude list lets XmlSerializer map the
    ''' xsi:type in a reply to one of these subclasses; a reply naming an unlisted type makes
    ''' deserialization throw.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveOrganizationsResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveCrmUserIdByExternalIdResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveCrmTicketResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveClientPatchesResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrievePolicyResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveOrganizationExtendedDetailsResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(IsEndUserNotificationAvailableResponse)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(RetrieveOrganizationResponse))>  _
    Public MustInherit Class Response
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrievePolicyRequest. The policy arrives as one unparsed string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrievePolicyResponse
        Inherits Response
        
        Private policyField As String
        
        Public Property Policy() As String
            Get
                Return Me.policyField
            End Get
            Set
                Me.policyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrieveClientPatchesRequest. PatchInfo stays Nothing when the reply
    ''' carries no PatchInfo element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveClientPatchesResponse
        Inherits Response
        
        Private patchInfoField() As ClientPatchInfo
        
        Public Property PatchInfo() As ClientPatchInfo()
            Get
                Return Me.patchInfoField
            End Get
            Set
                Me.patchInfoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrieveOrganizationExtendedDetailsRequest: an array of
    ''' OrganizationExtendedDetail, each with its own id, names and endpoints.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveOrganizationExtendedDetailsResponse
        Inherits Response
        
        Private organizationExtendedDetailsField() As OrganizationExtendedDetail
        
        Public Property OrganizationExtendedDetails() As OrganizationExtendedDetail()
            Get
                Return Me.organizationExtendedDetailsField
            End Get
            Set
                Me.organizationExtendedDetailsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrieveCrmUserIdByExternalIdRequest. If the element is missing,
    ''' CrmUserId stays Guid.Empty.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveCrmUserIdByExternalIdResponse
        Inherits Response
        
        Private crmUserIdField As System.Guid
        
        Public Property CrmUserId() As System.Guid
            Get
                Return Me.crmUserIdField
            End Get
            Set
                Me.crmUserIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to IsEndUserNotificationAvailableRequest. A missing element reads as False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class IsEndUserNotificationAvailableResponse
        Inherits Response
        
        Private isEndUserNotificationAvailableField As Boolean
        
        Public Property IsEndUserNotificationAvailable() As Boolean
            Get
                Return Me.isEndUserNotificationAvailableField
            End Get
            Set
                Me.isEndUserNotificationAvailableField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrieveCrmTicketRequest: a ticket string, an OrganizationDetail and an
    ''' expiration value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveCrmTicketResponse
        Inherits Response
        
        Private crmTicketField As String
        
        Private organizationDetailField As OrganizationDetail
        
        ''' <summary>
        ''' Kept as the string received. Callers parse it themselves, and nothing here checks its
        ''' format.
        ''' </summary>
        Private expirationDateField As String
        
        Public Property CrmTicket() As String
            Get
                Return Me.crmTicketField
            End Get
            Set
                Me.crmTicketField = value
            End Set
        End Property
        
        Public Property OrganizationDetail() As OrganizationDetail
            Get
                Return Me.organizationDetailField
            End Get
            Set
                Me.organizationDetailField = value
            End Set
        End Property
        
        Public Property ExpirationDate() As String
            Get
                Return Me.expirationDateField
            End Get
            Set
                Me.expirationDateField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrieveOrganizationRequest, carrying a single OrganizationDetail that is
    ''' Nothing if the element is absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveOrganizationResponse
        Inherits Response
        
        Private organizationDetailField As OrganizationDetail
        
        Public Property OrganizationDetail() As OrganizationDetail
            Get
                Return Me.organizationDetailField
            End Get
            Set
                Me.organizationDetailField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the reply to RetrieveOrganizationsRequest. OrganizationDetails holds one
    ''' OrganizationDetail per returned entry and stays Nothing when the element is absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveOrganizationsResponse
        Inherits Response
        
        Private organizationDetailsField() As OrganizationDetail
        
        Public Property OrganizationDetails() As OrganizationDetail()
            Get
                Return Me.organizationDetailsField
            End Get
            Set
                Me.organizationDetailsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Sent inside RetrieveClientPatchesRequest and describes a client through a list of patch ids,
    ''' client type flags, user and organization ids, a language code and three version strings.
    ''' Null strings and a Nothing PatchIds are left out of the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class ClientInfo
        
        Private patchIdsField() As System.Guid
        
        ''' <summary>
        ''' ClientTypes is a flags enum, so several kinds can be combined with Or. XmlSerializer
        ''' writes a combination as the member names separated by spaces; for example, OutlookLaptop
        ''' Or DataMigration (1 + 4 = 5) becomes "OutlookLaptop DataMigration".
        ''' </summary>
        Private clientTypeField As ClientTypes
        
        Private userIdField As System.Guid
        
        Private organizationIdField As System.Guid
        
        Private languageCodeField As Integer
        
        Private officeVersionField As String
        
        Private oSVersionField As String
        
        Private crmVersionField As String
        
        Public Property PatchIds() As System.Guid()
            Get
                Return Me.patchIdsField
            End Get
            Set
                Me.patchIdsField = value
            End Set
        End Property
        
        Public Property ClientType() As ClientTypes
            Get
                Return Me.clientTypeField
            End Get
            Set
                Me.clientTypeField = value
            End Set
        End Property
        
        Public Property UserId() As System.Guid
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property
        
        Public Property OrganizationId() As System.Guid
            Get
                Return Me.organizationIdField
            End Get
            Set
                Me.organizationIdField = value
            End Set
        End Property
        
        Public Property LanguageCode() As Integer
            Get
                Return Me.languageCodeField
            End Get
            Set
                Me.languageCodeField = value
            End Set
        End Property
        
        Public Property OfficeVersion() As String
            Get
                Return Me.officeVersionField
            End Get
            Set
                Me.officeVersionField = value
            End Set
        End Property
        
        Public Property OSVersion() As String
            Get
                Return Me.oSVersionField
            End Get
            Set
                Me.oSVersionField = value
            End Set
        End Property
        
        Public Property CrmVersion() As String
            Get
                Return Me.crmVersionField
            End Get
            Set
                Me.crmVersionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Sends an organization id and one EndUserNotificationClient value. Client is a plain enum, so
    ''' exactly one member goes out, and None (0) is sent when the property was never set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class IsEndUserNotificationAvailableRequest
        Inherits Request
        
        Private organizationIdField As System.Guid
        
        Private clientField As EndUserNotificationClient
        
        Public Property OrganizationId() As System.Guid
            Get
                Return Me.organizationIdField
            End Get
            Set
                Me.organizationIdField = value
            End Set
        End Property
        
        Public Property Client() As EndUserNotificationClient
            Get
                Return Me.clientField
            End Get
            Set
                Me.clientField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Sends ExternalId along with an organization given both by name and by id, plus ticket, user
    ''' id and password strings. Null strings are left out of the XML, while OrganizationId is
    ''' always sent, as Guid.Empty if it was not set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveCrmUserIdByExternalIdRequest
        Inherits Request
        
        Private externalIdField As String
        
        Private organizationNameField As String
        
        Private organizationIdField As System.Guid
        
        Private passportTicketField As String
        
        Private userIdField As String
        
        Private passwordField As String
        
        Public Property ExternalId() As String
            Get
                Return Me.externalIdField
            End Get
            Set
                Me.externalIdField = value
            End Set
        End Property
        
        Public Property OrganizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set
                Me.organizationNameField = value
            End Set
        End Property
        
        Public Property OrganizationId() As System.Guid
            Get
                Return Me.organizationIdField
            End Get
            Set
                Me.organizationIdField = value
            End Set
        End Property
        
        Public Property PassportTicket() As String
            Get
                Return Me.passportTicketField
            End Get
            Set
                Me.passportTicketField = value
            End Set
        End Property
        
        Public Property UserId() As String
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property
        
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Sends an organization name with ticket, user id and password strings. Any member left
    ''' Nothing is omitted from the serialized request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveCrmTicketRequest
        Inherits Request
        
        Private organizationNameField As String
        
        Private passportTicketField As String
        
        Private userIdField As String
        
        Private passwordField As String
        
        Public Property OrganizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set
                Me.organizationNameField = value
            End Set
        End Property
        
        Public Property PassportTicket() As String
            Get
                Return Me.passportTicketField
            End Get
            Set
                Me.passportTicketField = value
            End Set
        End Property
        
        Public Property UserId() As String
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property
        
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Has the same ticket, user id and password members as RetrieveOrganizationsRequest, plus
    ''' OrganizationName. Members left Nothing are omitted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveOrganizationRequest
        Inherits Request
        
        Private passportTicketField As String
        
        Private userIdField As String
        
        Private passwordField As String
        
        Private organizationNameField As String
        
        Public Property PassportTicket() As String
            Get
                Return Me.passportTicketField
            End Get
            Set
                Me.passportTicketField = value
            End Set
        End Property
        
        Public Property UserId() As String
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property
        
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        Public Property OrganizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set
                Me.organizationNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries only ticket, user id and password strings. Unlike RetrieveOrganizationRequest, it
    ''' names no organization.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveOrganizationsRequest
        Inherits Request
        
        Private passportTicketField As String
        
        Private userIdField As String
        
        Private passwordField As String
        
        Public Property PassportTicket() As String
            Get
                Return Me.passportTicketField
            End Get
            Set
                Me.passportTicketField = value
            End Set
        End Property
        
        Public Property UserId() As String
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property
        
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps a single ClientInfo. If ClientInfo is Nothing, the element is omitted from the
    ''' request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveClientPatchesRequest
        Inherits Request
        
        Private clientInfoField As ClientInfo
        
        Public Property ClientInfo() As ClientInfo
            Get
                Return Me.clientInfoField
            End Get
            Set
                Me.clientInfoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Has no members, so the xsi:type written for this subclass is the whole content of the
    ''' request. That is why it still needs its own XmlInclude entry on Request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrievePolicyRequest
        Inherits Request
    End Class
    
    ''' <summary>
    ''' Takes the same three members as RetrieveOrganizationsRequest; only the subclass, and so the
    ''' xsi:type, differs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Class RetrieveOrganizationExtendedDetailsRequest
        Inherits Request
        
        Private passportTicketField As String
        
        Private userIdField As String
        
        Private passwordField As String
        
        Public Property PassportTicket() As String
            Get
                Return Me.passportTicketField
            End Get
            Set
                Me.passportTicketField = value
            End Set
        End Property
        
        Public Property UserId() As String
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property
        
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for ExecuteCompleted. It holds the raw result array from the asynchronous call
    ''' alongside the error, cancellation flag and user state kept by the base class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ExecuteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly, here OnExecuteOperationCompleted,
        ''' creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result first calls RaiseExceptionIfNecessary, which throws
        ''' TargetInvocationException wrapping Error if the call failed, or
        ''' InvalidOperationException if it was cancelled. Handlers should therefore check Error and
        ''' Cancelled first. On success, Result returns the Response, which the caller downcasts
        ''' just like Execute's result.
        ''' </summary>
        Public ReadOnly Property Result() As Response
            Get
                Me.RaiseExceptionIfNecessary
                ' Index 0 holds the single Response read from the wrapped reply.
                Return CType(Me.results(0),Response)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' A flags enum whose members are distinct powers of two (1, 2, 4, 8, 16), so they combine with
    ''' Or and are tested with And. For example, OutlookDesktop Or OutlookConfiguration is 2 + 8 =
    ''' 10. No member has the value 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService"),  _
     System.FlagsAttribute()>  _
    Public Enum ClientTypes
        
        OutlookLaptop = 1
        
        OutlookDesktop = 2
        
        DataMigration = 4
        
        OutlookConfiguration = 8
        
        DataMigrationConfiguration = 16
    End Enum
    
    ''' <summary>
    ''' A plain, non-flags enum with consecutive values 0 to 4, so a field holds exactly one member.
    ''' None = 0 is what an unset field holds.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18053"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/crm/2007/CrmDiscoveryService")>  _
    Public Enum EndUserNotificationClient
        
        None = 0
        
        WebApplication = 1
        
        Portal = 2
        
        Outlook = 3
        
        Email = 4
    End Enum
    
    ''' <summary>
    ''' Handler signature for ExecuteCompleted. The sender is the CrmDiscoveryService instance that
    ''' ran the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub ExecuteCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteCompletedEventArgs)
    
End Namespace
