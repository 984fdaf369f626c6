' The COM interface to CRM: TestForm holds its backend as CRM, and each CRM version's class
' (MSCRM4, MSCRM2011) inherits it.
Public MustInherit Class CRM
    Public MustOverride Sub Init()
    Public MustOverride Function DescribeEntity(ByVal EntityName As String, ByVal ToFile As String) As String
    Public MustOverride Function ListEntities(ByVal ToFile As String) As String
    Public MustOverride Function Login(ByVal LoginParams As String) As String
    Public MustOverride Function Retrieve(ByVal EntityType As String, ByVal EntityID As String, ByVal ToFile As String) As String
    Public MustOverride Function Create(ByVal EntityType As String, ByVal FromFile As String) As String
    Public MustOverride Function Update(ByVal EntityType As String, ByVal ID As String, ByVal FromFile As String) As String
    Public MustOverride Function Status() As String
    Public MustOverride Function QueryManual(ByVal Query As String, ByVal ToFile As String) As String
    Public MustOverride Function QueryMultiple(ByVal EntityType As String, ByVal Columns As String, ByVal UseOr As Boolean, ByVal RowCount As Integer, ByVal FromFile As String, ByVal ToFile As String) As String
    Public MustOverride Function QuerySingle(ByVal EntityType As String, ByVal Columns As String, ByVal UseOr As Boolean, ByVal FromFile As String) As String
    Public MustOverride Function QueryOperatorList() As String
    Public MustOverride Function Attach(ByVal EntityType As String, ByVal EntityID As String, ByVal FileName As String, ByVal FromFile As String) As String

    '  Y/N flags for the describe file
    Protected Function BoolToY(ByVal B As Boolean) As String
        If B Then
            Return "Y"
        Else
            Return "N"
        End If
    End Function

    '  One line of a param file: Fieldname|FieldType|Value for Create and Update,
    '  Fieldname|Operator|Value for the queries
    Public Class ParamObj
        Public Field As String
        Public FieldData As String
        Public Op As String
        Public Value As String
    End Class

    '  A UTF-8 param file keyed by field name, in the file's order; blank lines are skipped
    Public Class ParamFile
        Inherits Dictionary(Of String, ParamObj)

        Public Sub New(ByVal FileName As String)
            For Each L As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
                If L.Trim.Length > 0 Then
                    ' The value is the rest of the line, so it may hold "|" itself.
                    Dim S() As String = L.Split(New Char() {"|"c}, 3)
                    Me(S(0)) = New ParamObj With {.Field = S(0), .FieldData = S(1), .Op = S(1), .Value = S(2)}
                End If
            Next
        End Sub
    End Class
End Class
