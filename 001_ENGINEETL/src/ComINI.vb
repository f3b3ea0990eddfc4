Partial Public Class MainApp

    Partial Public Class ComINI

        ''' <summary>
        ''' Value of a key, "" when the file, the section or the key is missing.
        ''' </summary>
        Public Function GetCle(ByVal File As String, ByVal Section As String, ByVal Cle As String) As String
            Dim Buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(1024)
            Try
                Dim N As Integer = GetPrivateProfileString(Section, Cle, "", Buffer, 1024, File)
                Return System.Runtime.InteropServices.Marshal.PtrToStringAnsi(Buffer, N)
            Finally
                System.Runtime.InteropServices.Marshal.FreeHGlobal(Buffer)
            End Try
        End Function

        ''' <summary>
        ''' Values of the keys of a section, in file order; an empty collection when it is missing.
        ''' </summary>
        Public Function GetSectionCles(ByVal File As String, ByVal Section As String) As Collection
            Dim Cles As New Collection
            Dim Buffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(32767)
            Try
                Dim N As Integer = GetPrivateProfileSection(Section, Buffer, 32767, File)
                ' The buffer holds "key=value" entries, each ended by a null character.
                For Each Ligne As String In System.Runtime.InteropServices.Marshal.PtrToStringAnsi(Buffer, N).Split(Chr(0))
                    If InStr(Ligne, "=") > 0 Then Cles.Add(Mid(Ligne, InStr(Ligne, "=") + 1))
                Next
                Return Cles
            Finally
                System.Runtime.InteropServices.Marshal.FreeHGlobal(Buffer)
            End Try
        End Function

    End Class

End Class
