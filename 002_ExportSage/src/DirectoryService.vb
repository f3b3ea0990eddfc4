''' <summary>
''' Folder copies for the backup of the Sage source folder.
''' </summary>
Public Class DirectoryService

    ''' <summary>
    ''' Copies the source folder, its files and subfolders, into the destination folder.
    ''' </summary>
    Public Shared Sub CopyDirectory(ByVal Source As String, ByVal Destination As String)
        Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(Source, Destination)
    End Sub

End Class
