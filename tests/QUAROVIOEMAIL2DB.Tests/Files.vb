' Param files and output files in a folder of the test's own.
Public MustInherit Class Files
    Implements IDisposable

    ''' <summary>
    ''' Each instance creates its own GUID-named folder under the temp path, so files of different
    ''' tests don't collide.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    Protected Function Out() As String
        Return IO.Path.Combine(Folder, Guid.NewGuid().ToString("N") & ".txt")
    End Function

    ''' <summary>
    ''' Writes one line per argument to a fresh file and returns its path.
    ''' </summary>
    Protected Function Param(ParamArray L() As String) As String
        Dim F As String = Out()
        IO.File.WriteAllLines(F, L)
        Return F
    End Function

    Protected Function Lines(ByVal F As String) As String()
        Return IO.File.ReadAllLines(F)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
