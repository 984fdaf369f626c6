' A late-bound COM caller: CreateObject of the name given first, then each call that follows
' (a method name and its arguments; calls separated by a lone --) made with CallByName on
' that one object, each result printed on its own line.
Module Program
    Sub Main(ByVal Args() As String)
        Dim Target As Object = CreateObject(Args(0))
        Dim Words As New List(Of String)
        For Each A As String In Args.Skip(1).Concat({"--"})
            If A = "--" Then
                If Words.Count > 0 Then Console.WriteLine(CallByName(Target, Words(0), CallType.Method, Words.Skip(1).ToArray()))
                Words.Clear()
            Else
                Words.Add(A)
            End If
        Next
    End Sub
End Module
