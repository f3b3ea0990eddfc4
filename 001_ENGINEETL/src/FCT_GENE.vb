Imports System.IO
Imports System.ServiceProcess

Namespace Global.ETL_FCT_GENE

    ''' <summary>
    ''' Shared functions of the engine and its window: the log and the service restart.
    ''' </summary>
    Public Module FCT_GENE

        ''' <summary>
        ''' Appends a dated line to the log file; past Taille_Max, the oldest lines are dropped
        ''' first, as the export programs trim their logs.
        ''' </summary>
        Public Sub Afficher_Erreur(ByVal Message As String, ByVal Fichier As String, Optional ByVal Taille_Max As Long = 1048576)
            Try
                Dim Ligne As String = Now & " : " & Message
                If File.Exists(Fichier) Then
                    Dim Ch As String = File.ReadAllText(Fichier)
                    If Ch.Length > Taille_Max Then
                        If Right(Ch, 2) = ControlChars.NewLine Then Ch = Left(Ch, Len(Ch) - 2)
                        ' Drops the oldest line until the text and the new line fit, one byte
                        ' counted as 8 as in Vider_Log.
                        While (Len(Ligne) + Len(Ch)) * 8 > Taille_Max And InStr(2, Ch, ControlChars.Cr) > 0
                            Ch = Mid(Ch, InStr(2, Ch, ControlChars.Cr))
                        End While
                        File.WriteAllText(Fichier, Ch & ControlChars.NewLine)
                    End If
                End If
                File.AppendAllText(Fichier, Ligne & ControlChars.NewLine)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Restarts a Windows service: stops it when it runs, then starts it again.
        ''' </summary>
        Public Sub RebootService(ByVal Service As String, ByVal Utilisateur As String, ByVal Mot_De_Passe As String)
            Dim Sc As New ServiceController(Service)
            If Sc.Status = ServiceControllerStatus.Running Then
                Sc.Stop()
                Sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(60))
            End If
            Sc.Start()
            Sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(60))
        End Sub

    End Module

End Namespace
