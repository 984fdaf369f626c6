' A stand-in for the CRM 4.0 SDK and server: the metadata classes that MSCRM4 reads, and
' the one schema that the stand-in serves, read from schema.txt at first use.
Namespace Microsoft.Crm.Sdk.Metadata

    ''' <summary>
    ''' Only these fifteen types exist here, while the SDK's AttributeType also holds others such as
    ''' PartyList, UniqueIdentifier and Virtual, so a schema.txt line naming one of those fails in
    ''' Enum.Parse.
    ''' </summary>
    Public Enum AttributeType
        [String]
        Memo
        [Integer]
        [Boolean]
        DateTime
        Money
        [Decimal]
        Float
        Picklist
        State
        Status
        Lookup
        Customer
        Owner
        PrimaryKey
    End Enum

    Public Enum AttributeRequiredLevel
        None
        Recommended
        Required
        SystemRequired
    End Enum

    ''' <summary>
    ''' Only All exists here, where the SDK's EntityItems also has EntityOnly, IncludeAttributes and
    ''' more, and the MetadataService here ignores the value either way.
    ''' </summary>
    Public Enum EntityItems
        All
    End Enum

    ''' <summary>
    ''' Only EntitiesOnly exists here, unlike the SDK's MetadataItems, which can also ask for
    ''' attributes, relationships or all; the MetadataService here ignores it and always leaves
    ''' Attributes unset.
    ''' </summary>
    Public Enum MetadataItems
        EntitiesOnly
    End Enum

    Public Class CrmAttributeType
        Inherits CrmValue(Of AttributeType)
    End Class

    Public Class CrmAttributeRequiredLevel
        Inherits CrmValue(Of AttributeRequiredLevel)
    End Class

    ''' <summary>
    ''' Only the text is kept, while the SDK's LocLabel also carries a LanguageCode.
    ''' </summary>
    Public Class LocLabel
        Public Property Label As String
    End Class

    ''' <summary>
    ''' Only the user's label is kept, without the SDK's LocLabels array that holds a label for each
    ''' language.
    ''' </summary>
    Public Class CrmLabel
        Public Property UserLocLabel As LocLabel
    End Class

    Public Class [Option]
        Public Property Value As CrmNumber
        Public Property Label As CrmLabel
    End Class

    Public Class EntityMetadata
        Public Property LogicalName As String
        Public Property DisplayName As CrmLabel
        Public Property Attributes As AttributeMetadata()
    End Class

    Public Class AttributeMetadata
        Public Property LogicalName As String
        Public Property DisplayName As CrmLabel
        Public Property AttributeType As New CrmAttributeType
        Public Property ValidForCreate As Boolean
        Public Property ValidForUpdate As Boolean
        Public Property ValidForRead As Boolean
        Public Property RequiredLevel As New CrmAttributeRequiredLevel
    End Class

    Public Class PicklistAttributeMetadata
        Inherits AttributeMetadata
        Public Property Options As [Option]()
    End Class

    Public Class StateAttributeMetadata
        Inherits AttributeMetadata
        Public Property Options As [Option]()
    End Class

    Public Class LookupAttributeMetadata
        Inherits AttributeMetadata
        Public Property Targets As List(Of String)
    End Class

    ' schema.txt: an entity line "logicalname|Display Name", then its attributes, each on an
    ' indented line "logicalname|Display Name|Type|create|update|read|RequiredLevel|extra",
    ' where extra is "value,Label;..." for Picklist and State, and "entity,..." for a lookup.
    ' An empty display name gives no label.
    Friend Module Schema
        Private Loaded As List(Of EntityMetadata)

        Friend Function Entities() As List(Of EntityMetadata)
            If Loaded Is Nothing Then
                Dim Read As New List(Of EntityMetadata)
                Using R As New IO.StreamReader(GetType(Schema).Assembly.GetManifestResourceStream("schema.txt"))
                    Dim L As String = R.ReadLine()
                    Do While L IsNot Nothing
                        Dim F() As String = L.Trim.Split("|"c)
                        If L.StartsWith(" ") Then
                            Read.Last.Attributes = Read.Last.Attributes.Concat({Attribute(F)}).ToArray
                        ElseIf L.Length > 0 AndAlso Not L.StartsWith("#") Then
                            Read.Add(New EntityMetadata With {.LogicalName = F(0), .DisplayName = Label(F(1)), .Attributes = New AttributeMetadata() {}})
                        End If
                        L = R.ReadLine()
                    Loop
                End Using
                Loaded = Read
            End If
            Return Loaded
        End Function

        ' The entity of that logical name; one that the schema doesn't hold is a fault.
        Friend Function Entity(ByVal Name As String) As EntityMetadata
            Dim E As EntityMetadata = Entities().Find(Function(X) X.LogicalName = Name)
            If E Is Nothing Then Throw Fault("The entity " & Name & " does not exist")
            Return E
        End Function

        ' The attribute of that name; one that the entity doesn't hold is a fault.
        Friend Function Attribute(ByVal EntityName As String, ByVal Name As String) As AttributeMetadata
            Dim A As AttributeMetadata = Entity(EntityName).Attributes.FirstOrDefault(Function(X) X.LogicalName = Name)
            If A Is Nothing Then Throw Fault("The entity " & EntityName & " has no attribute " & Name)
            Return A
        End Function

        ' The property classes that carry a value of the type; a lookup property also carries
        ' a customer or an owner.
        Friend Function Takes(ByVal Type As AttributeType) As Type()
            Select Case Type
                Case AttributeType.String, AttributeType.Memo : Return {GetType(StringProperty)}
                Case AttributeType.Integer : Return {GetType(CrmNumberProperty)}
                Case AttributeType.Boolean : Return {GetType(CrmBooleanProperty)}
                Case AttributeType.DateTime : Return {GetType(CrmDateTimeProperty)}
                Case AttributeType.Money : Return {GetType(CrmMoneyProperty)}
                Case AttributeType.Decimal : Return {GetType(CrmDecimalProperty)}
                Case AttributeType.Float : Return {GetType(CrmFloatProperty)}
                Case AttributeType.Picklist : Return {GetType(PicklistProperty)}
                Case AttributeType.State : Return {GetType(StateProperty)}
                Case AttributeType.Status : Return {GetType(StatusProperty)}
                Case AttributeType.Lookup : Return {GetType(LookupProperty)}
                Case AttributeType.Customer : Return {GetType(CustomerProperty), GetType(LookupProperty)}
                Case AttributeType.Owner : Return {GetType(OwnerProperty), GetType(LookupProperty)}
                Case Else : Return {GetType(KeyProperty)}
            End Select
        End Function

        Private Function Attribute(ByVal F() As String) As AttributeMetadata
            Dim A As AttributeMetadata
            Dim Type As AttributeType = [Enum].Parse(GetType(AttributeType), F(2))
            Select Case Type
                Case AttributeType.Picklist, AttributeType.State
                    Dim Opts As [Option]() = F(7).Split(";"c).Select(Function(O) New [Option] With {.Value = New CrmNumber(O.Split(","c)(0)), .Label = Label(O.Split(","c)(1))}).ToArray
                    A = If(Type = AttributeType.State, New StateAttributeMetadata With {.Options = Opts}, New PicklistAttributeMetadata With {.Options = Opts})
                Case AttributeType.Lookup, AttributeType.Customer, AttributeType.Owner
                    A = New LookupAttributeMetadata With {.Targets = F(7).Split(","c).ToList}
                Case Else
                    A = New AttributeMetadata
            End Select
            A.LogicalName = F(0)
            A.DisplayName = Label(F(1))
            A.AttributeType.Value = Type
            A.ValidForCreate = F(3) = "Y"
            A.ValidForUpdate = F(4) = "Y"
            A.ValidForRead = F(5) = "Y"
            A.RequiredLevel.Value = [Enum].Parse(GetType(AttributeRequiredLevel), F(6))
            Return A
        End Function

        Private Function Label(ByVal Text As String) As CrmLabel
            If Text.Length = 0 Then Return Nothing
            Return New CrmLabel With {.UserLocLabel = New LocLabel With {.Label = Text}}
        End Function
    End Module
End Namespace
