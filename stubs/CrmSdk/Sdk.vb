' A stand-in for the CRM 4.0 SDK and server: only the types and members that MSCRM4 calls,
' written from those calls. Records: the entities and their typed properties.
Namespace Microsoft.Crm.Sdk

    Public Class CrmAuthenticationToken
        Public Property AuthenticationType As Integer
        Public Property OrganizationName As String
        Public Property CrmTicket As String
        Public Property CallerId As Guid
    End Class

    Public MustInherit Class BusinessEntity
    End Class

    Public Class DynamicEntity
        Inherits BusinessEntity
        Public Property Name As String
        Public Property Properties As PropertyCollection

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    ' The properties of a record in order. Item(name) gives a property's value; it takes
    ' a [Property], or a String that becomes a StringProperty of that name.
    Public Class PropertyCollection
        Inherits System.Collections.ObjectModel.Collection(Of [Property])

        Default Public Overloads Property Item(ByVal Name As String) As Object
            Get
                Dim P As [Property] = Find(Name)
                Return If(P Is Nothing, Nothing, P.Boxed)
            End Get
            Set(ByVal Value As Object)
                If TypeOf Value Is String Then Value = New StringProperty(Name, Value)
                Dim Found As [Property] = Find(Name)
                If Found Is Nothing Then Add(Value) Else Me(IndexOf(Found)) = Value
            End Set
        End Property

        Public Overloads Function Contains(ByVal Name As String) As Boolean
            Return Find(Name) IsNot Nothing
        End Function

        Private Function Find(ByVal Name As String) As [Property]
            Return Me.FirstOrDefault(Function(X) X IsNot Nothing AndAlso X.Name = Name)
        End Function
    End Class

    Public MustInherit Class [Property]
        Public Property Name As String
        Friend MustOverride ReadOnly Property Boxed As Object
    End Class

    Public MustInherit Class TypedProperty(Of T)
        Inherits [Property]
        Public Property Value As T

        Public Sub New()
        End Sub

        Public Sub New(ByVal Name As String, ByVal Value As T)
            Me.Name = Name
            Me.Value = Value
        End Sub

        Friend Overrides ReadOnly Property Boxed As Object
            Get
                Return Value
            End Get
        End Property
    End Class

    Public Class StringProperty
        Inherits TypedProperty(Of String)
        Public Sub New(ByVal Name As String, ByVal Value As String)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class CrmNumberProperty
        Inherits TypedProperty(Of CrmNumber)
        Public Sub New(ByVal Name As String, ByVal Value As CrmNumber)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class CrmBooleanProperty
        Inherits TypedProperty(Of CrmBoolean)
        Public Sub New(ByVal Name As String, ByVal Value As CrmBoolean)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class PicklistProperty
        Inherits TypedProperty(Of Picklist)
        Public Sub New(ByVal Name As String, ByVal Value As Picklist)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class LookupProperty
        Inherits TypedProperty(Of Lookup)
        Public Sub New(ByVal Name As String, ByVal Value As Lookup)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class CrmDecimalProperty
        Inherits TypedProperty(Of CrmDecimal)
        Public Sub New(ByVal Name As String, ByVal Value As CrmDecimal)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class CrmMoneyProperty
        Inherits TypedProperty(Of CrmMoney)
        Public Sub New(ByVal Name As String, ByVal Value As CrmMoney)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class CrmDateTimeProperty
        Inherits TypedProperty(Of CrmDateTime)
        Public Sub New(ByVal Name As String, ByVal Value As CrmDateTime)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class KeyProperty
        Inherits TypedProperty(Of Key)
        Public Sub New(ByVal Name As String, ByVal Value As Key)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class StateProperty
        Inherits TypedProperty(Of String)
        Public Sub New(ByVal Name As String, ByVal Value As String)
            MyBase.New(Name, Value)
        End Sub
    End Class

    Public Class StatusProperty
        Inherits TypedProperty(Of Status)
        Public Sub New(ByVal Name As String, ByVal Value As Status)
            MyBase.New(Name, Value)
        End Sub
    End Class

    ''' <summary>
    ''' This class and the next three lack the (name, value) constructor that the SDK's property
    ''' classes have, so Name and Value must be set after New.
    ''' </summary>
    Public Class CrmFloatProperty
        Inherits TypedProperty(Of CrmFloat)
    End Class

    Public Class OwnerProperty
        Inherits TypedProperty(Of Owner)
    End Class

    Public Class CustomerProperty
        Inherits TypedProperty(Of Customer)
    End Class

    Public Class UniqueIdentifierProperty
        Inherits TypedProperty(Of UniqueIdentifier)
    End Class

    ' A typed value; as text it is its Value's text, which is what the queries compare.
    Public MustInherit Class CrmValue(Of T)
        ''' <summary>
        ''' No IsNull exists here, while the SDK's value classes also carry IsNull and
        ''' IsNullSpecified, so in this stub a null value can only be shown by leaving the property
        ''' out.
        ''' </summary>
        Public Property Value As T

        Public Sub New()
        End Sub

        Public Sub New(ByVal Value As T)
            Me.Value = Value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
    End Class

    Public Class CrmNumber
        Inherits CrmValue(Of Integer)
        Public Sub New(ByVal Value As Integer)
            MyBase.New(Value)
        End Sub
    End Class

    Public Class CrmBoolean
        Inherits CrmValue(Of Boolean)
        Public Sub New(ByVal Value As Boolean)
            MyBase.New(Value)
        End Sub
    End Class

    Public Class Picklist
        Inherits CrmValue(Of Integer)
        Public Sub New(ByVal Value As Integer)
            MyBase.New(Value)
        End Sub
    End Class

    Public Class CrmDecimal
        Inherits CrmValue(Of Decimal)
        Public Sub New(ByVal Value As Decimal)
            MyBase.New(Value)
        End Sub
    End Class

    ''' <summary>
    ''' No constructor takes a value, unlike the SDK's CrmMoney; the same holds for CrmFloat, Owner,
    ''' Customer and UniqueIdentifier below.
    ''' </summary>
    Public Class CrmMoney
        Inherits CrmValue(Of Decimal)
    End Class

    Public Class CrmDateTime
        Inherits CrmValue(Of String)
        Public Sub New(ByVal Value As String)
            MyBase.New(Value)
        End Sub
    End Class

    Public Class Key
        Inherits CrmValue(Of Guid)
        Public Sub New(ByVal Value As Guid)
            MyBase.New(Value)
        End Sub
    End Class

    ''' <summary>
    ''' Only a type is carried, with no name, where the SDK's Lookup also carries the record's name.
    ''' </summary>
    Public Class Lookup
        Inherits CrmValue(Of Guid)
        Public Property [type] As String

        Public Sub New(ByVal EntityType As String, ByVal Value As Guid)
            MyBase.New(Value)
            Me.type = EntityType
        End Sub
    End Class

    Public Class Status
        Inherits CrmValue(Of Integer)
        Public Sub New(ByVal Value As Integer)
            MyBase.New(Value)
        End Sub
    End Class

    Public Class CrmFloat
        Inherits CrmValue(Of Double)
    End Class

    ''' <summary>
    ''' Only a Guid is carried; the SDK's Owner, like its Customer, also names the record's type,
    ''' which here only a Lookup keeps.
    ''' </summary>
    Public Class Owner
        Inherits CrmValue(Of Guid)
    End Class

    Public Class Customer
        Inherits CrmValue(Of Guid)
    End Class

    Public Class UniqueIdentifier
        Inherits CrmValue(Of Guid)
    End Class
End Namespace
