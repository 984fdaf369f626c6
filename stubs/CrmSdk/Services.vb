' A stand-in for the CRM 4.0 SDK and server: the two services do a CRM server's work in
' memory. The records live for the whole process, shared by every CrmService.
Namespace Microsoft.Crm.SdkTypeProxy

    Friend Module Faults
        ' A server's fault, as it comes back over SOAP, with the message in its Detail.
        Friend Function Fault(ByVal Message As String) As SoapException
            Dim Detail As XmlNode = New XmlDocument().CreateElement(SoapException.DetailElementName.Name)
            Detail.InnerText = Message
            Return New SoapException(Message, SoapException.ServerFaultCode, "", Detail)
        End Function
    End Module

    Public MustInherit Class Request
    End Class

    Public MustInherit Class Response
    End Class

    Public Class TargetRetrieveDynamic
        Public Property EntityName As String
        Public Property EntityId As Guid
    End Class

    Public Class RetrieveRequest
        Inherits Request
        Public Property Target As TargetRetrieveDynamic
        Public Property ColumnSet As ColumnSetBase
        Public Property ReturnDynamicEntities As Boolean
    End Class

    Public Class RetrieveResponse
        Inherits Response
        Public Property BusinessEntity As BusinessEntity
    End Class

    Public Class RetrieveMultipleRequest
        Inherits Request
        Public Property Query As QueryExpression
        Public Property ReturnDynamicEntities As Boolean
    End Class

    Public Class BusinessEntityCollection
        Public Property BusinessEntities As New List(Of BusinessEntity)
    End Class

    Public Class RetrieveMultipleResponse
        Inherits Response
        Public Property BusinessEntityCollection As New BusinessEntityCollection
    End Class

    ' A record in the typed form that the server's proxy classes give; the plain Retrieve
    ' answers with one, not with a DynamicEntity.
    Public Class TypedEntity
        Inherits BusinessEntity
        Public ReadOnly Property Record As DynamicEntity

        Public Sub New(ByVal Record As DynamicEntity)
            Me.Record = Record
        End Sub
    End Class

    Public Class CrmService
        Public Property Url As String
        Public Property Credentials As System.Net.ICredentials
        Public Property CrmAuthenticationTokenValue As CrmAuthenticationToken

        Private Shared ReadOnly Records As New List(Of DynamicEntity)

        ' Stores a copy under a new id, held in the key property <entityname>id.
        Public Function Create(ByVal Entity As BusinessEntity) As Guid
            Dim D As DynamicEntity = Entity
            Check(D)
            Dim ID As Guid = Guid.NewGuid()
            Dim Stored As DynamicEntity = Copy(D, Nothing)
            Stored.Properties(D.Name & "id") = New KeyProperty(D.Name & "id", New Key(ID))
            Records.Add(Stored)
            Return ID
        End Function

        Public Function Retrieve(ByVal EntityName As String, ByVal ID As Guid, ByVal Columns As ColumnSetBase) As BusinessEntity
            Return New TypedEntity(Copy(Find(EntityName, ID), Columns))
        End Function

        ' Replaces the properties sent on the record that the key property names.
        Public Sub Update(ByVal Entity As BusinessEntity)
            Dim D As DynamicEntity = Entity
            Check(D)
            Dim K As Key = TryCast(D.Properties(D.Name & "id"), Key)
            Dim Stored As DynamicEntity = Find(D.Name, If(K Is Nothing, Guid.Empty, K.Value))
            For Each P As [Property] In Copy(D, Nothing).Properties
                Stored.Properties(P.Name) = P
            Next
        End Sub

        Public Function Execute(ByVal Request As Request) As Response
            If TypeOf Request Is RetrieveRequest Then
                Dim R As RetrieveRequest = Request
                Return New RetrieveResponse With {.BusinessEntity = If(R.ReturnDynamicEntities, Copy(Find(R.Target.EntityName, R.Target.EntityId), R.ColumnSet), Retrieve(R.Target.EntityName, R.Target.EntityId, R.ColumnSet))}
            End If
            ' The records of EntityName that meet the criteria, page PageNumber of Count rows.
            Dim Q As QueryExpression = CType(Request, RetrieveMultipleRequest).Query
            Schema.Entity(Q.EntityName)
            Dim Found As IEnumerable(Of DynamicEntity) = Records.Where(Function(X) X.Name = Q.EntityName AndAlso (Q.Criteria Is Nothing OrElse Q.Criteria.Matches(X)))
            If Q.PageInfo IsNot Nothing Then
                Found = Found.Skip((Q.PageInfo.PageNumber - 1) * Q.PageInfo.Count).Take(Q.PageInfo.Count)
            End If
            Dim Res As New RetrieveMultipleResponse
            Res.BusinessEntityCollection.BusinessEntities.AddRange(Found.Select(Function(X) Copy(X, Q.ColumnSet)))
            Return Res
        End Function

        Private Shared Function Find(ByVal EntityName As String, ByVal ID As Guid) As DynamicEntity
            Schema.Entity(EntityName)
            Dim Stored As DynamicEntity = Records.Find(Function(X) X.Name = EntityName AndAlso CType(X.Properties(EntityName & "id"), Key).Value = ID)
            If Stored Is Nothing Then Throw Fault("No " & EntityName & " with the id " & ID.ToString() & " exists")
            Return Stored
        End Function

        ' The entity must exist, and each property sent must name one of its attributes and be
        ' of the class that the attribute's type takes; a date must be in the sortable form
        ' yyyy-MM-ddTHH:mm:ss.
        Private Shared Sub Check(ByVal Entity As DynamicEntity)
            Schema.Entity(Entity.Name)
            For Each P As [Property] In Entity.Properties.Where(Function(X) X IsNot Nothing)
                If Not Schema.Takes(Schema.Attribute(Entity.Name, P.Name).AttributeType.Value).Contains(P.GetType()) Then
                    Throw Fault("The attribute " & P.Name & " of " & Entity.Name & " does not take a " & P.GetType().Name)
                End If
                If TypeOf P Is CrmDateTimeProperty AndAlso Not DateTime.TryParseExact(CType(P, CrmDateTimeProperty).Value.Value, "s", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
                    Throw Fault("The value of " & P.Name & " is not a valid date")
                End If
            Next
        End Sub

        ' The record's properties that the columns name (all where they name none), always
        ' with its key, in a collection of its own. Each column must be an attribute.
        Private Shared Function Copy(ByVal Entity As DynamicEntity, ByVal Columns As ColumnSetBase) As DynamicEntity
            Dim Names As ColumnSet = TryCast(Columns, ColumnSet)
            If Names IsNot Nothing Then Names.Attributes.ForEach(Sub(N) Schema.Attribute(Entity.Name, N))
            Dim C As New DynamicEntity(Entity.Name) With {.Properties = New PropertyCollection}
            For Each P As [Property] In Entity.Properties
                If P IsNot Nothing AndAlso (Names Is Nothing OrElse Names.Attributes.Contains(P.Name) OrElse P.Name = Entity.Name & "id") Then
                    C.Properties.Add(P)
                End If
            Next
            Return C
        End Function
    End Class
End Namespace

Namespace Microsoft.Crm.SdkTypeProxy.Metadata

    Public MustInherit Class MetadataServiceRequest
    End Class

    Public MustInherit Class MetadataServiceResponse
    End Class

    Public Class RetrieveEntityRequest
        Inherits MetadataServiceRequest
        Public Property EntityItems As EntityItems
        Public Property LogicalName As String
    End Class

    Public Class RetrieveEntityResponse
        Inherits MetadataServiceResponse
        Public Property EntityMetadata As EntityMetadata
    End Class

    Public Class RetrieveAllEntitiesRequest
        Inherits MetadataServiceRequest
        Public Property MetadataItems As MetadataItems
        Public Property RetrieveAsIfPublished As Boolean
    End Class

    Public Class RetrieveAllEntitiesResponse
        Inherits MetadataServiceResponse
        Public Property CrmMetadata As EntityMetadata()
    End Class

    Public Class MetadataService
        Public Property Url As String
        Public Property Credentials As System.Net.ICredentials
        Public Property CrmAuthenticationTokenValue As CrmAuthenticationToken

        ' One entity with its attributes, or every entity without them (EntitiesOnly).
        Public Function Execute(ByVal Request As MetadataServiceRequest) As MetadataServiceResponse
            If TypeOf Request Is RetrieveEntityRequest Then
                Return New RetrieveEntityResponse With {.EntityMetadata = Schema.Entity(CType(Request, RetrieveEntityRequest).LogicalName)}
            End If
            Return New RetrieveAllEntitiesResponse With {.CrmMetadata = Schema.Entities().Select(Function(E) New EntityMetadata With {.LogicalName = E.LogicalName, .DisplayName = E.DisplayName}).ToArray}
        End Function
    End Class
End Namespace
