' A stand-in for the CRM 4.0 SDK and server: the query classes that MSCRM4 builds, and the
' rules by which the in-memory store (Services.vb) answers them.
Namespace Microsoft.Crm.Sdk.Query

    Public MustInherit Class ColumnSetBase
    End Class

    Public Class AllColumns
        Inherits ColumnSetBase
    End Class

    Public Class ColumnSet
        Inherits ColumnSetBase
        Public Property Attributes As New List(Of String)

        Public Sub New(ByVal ParamArray Columns() As String)
            Attributes.AddRange(Columns)
        End Sub
    End Class

    Public Class QueryExpression
        Public Property EntityName As String
        Public Property ColumnSet As ColumnSetBase
        Public Property Criteria As FilterExpression
        Public Property PageInfo As PagingInfo

        Public Sub New()
        End Sub

        Public Sub New(ByVal EntityName As String)
            Me.EntityName = EntityName
        End Sub
    End Class

    Public Class PagingInfo
        Public Property PageNumber As Integer
        Public Property Count As Integer
    End Class

    Public Enum LogicalOperator
        [And]
        [Or]
    End Enum

    ' The operators that the store evaluates; Equal is 0.
    Public Enum ConditionOperator
        ''' <summary>
        ''' Only eight operators exist here, while the SDK's ConditionOperator also holds
        ''' GreaterEqual and LessEqual before Like, and In, Between and others after it, so from
        ''' Like on these numbers differ from the SDK's.
        ''' </summary>
        Equal = 0
        NotEqual
        GreaterThan
        LessThan
        [Like]
        NotLike
        Null
        NotNull
    End Enum

    ''' <summary>
    ''' Only flat conditions are kept; the SDK's FilterExpression can also nest further filters
    ''' through Filters.
    ''' </summary>
    Public Class FilterExpression
        Public Property FilterOperator As LogicalOperator
        Public Property Conditions As New List(Of ConditionExpression)

        Public Sub AddCondition(ByVal Condition As ConditionExpression)
            Conditions.Add(Condition)
        End Sub

        ' No conditions match every record.
        Friend Function Matches(ByVal Entity As DynamicEntity) As Boolean
            If FilterOperator = LogicalOperator.Or AndAlso Conditions.Count > 0 Then
                Return Conditions.Any(Function(C) C.Matches(Entity))
            End If
            Return Conditions.All(Function(C) C.Matches(Entity))
        End Function
    End Class

    Public Class ConditionExpression
        Public Property AttributeName As String
        Public Property [Operator] As ConditionOperator
        Public Property Value As Object

        Public Sub New(ByVal AttributeName As String, ByVal [Operator] As ConditionOperator, ByVal Value As Object)
            Me.AttributeName = AttributeName
            Me.Operator = [Operator]
            Me.Value = Value
        End Sub

        ' The record's value and the condition's value are compared as text, ignoring case, or
        ' as numbers where both are numbers; a missing value meets only Null.
        Friend Function Matches(ByVal Entity As DynamicEntity) As Boolean
            Dim V As Object = Entity.Properties(AttributeName)
            If [Operator] = ConditionOperator.Null Then Return V Is Nothing
            If V Is Nothing Then Return False
            Dim A As String = V.ToString(), B As String = CStr(Value)
            Dim X, Y As Decimal
            Dim Order As Integer = If(Decimal.TryParse(A, X) AndAlso Decimal.TryParse(B, Y), X.CompareTo(Y), String.Compare(A, B, StringComparison.OrdinalIgnoreCase))
            Select Case [Operator]
                Case ConditionOperator.NotEqual
                    Return Order <> 0
                Case ConditionOperator.GreaterThan
                    Return Order > 0
                Case ConditionOperator.LessThan
                    Return Order < 0
                Case ConditionOperator.Like, ConditionOperator.NotLike
                    ' % stands for any run of characters.
                    Return Regex.IsMatch(A, "^" & Regex.Escape(B).Replace("%", ".*") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline) = ([Operator] = ConditionOperator.Like)
                Case ConditionOperator.NotNull
                    Return True
                Case Else
                    Return Order = 0
            End Select
        End Function
    End Class
End Namespace
