' Stand-in for the COM Scripting.FileSystemObject: a class compiled into the program, so that
' CreateObject("Scripting.FileSystemObject") finds it. Only FileExists is called; it reads a
' Windows path, whose backslashes separate folders.
Namespace Global.Scripting

    Public Class FileSystemObject

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return IO.File.Exists(FileSpec.Replace("\"c, "/"c))
        End Function

    End Class

End Namespace
