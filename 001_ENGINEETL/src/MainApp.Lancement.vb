' Drives the ETL run. main_app loads the parameters, opens the Oracle input database and checks
' the Habicopy database. If both succeed, it opens SQL Server and runs the load steps one after
' another. Main_Transfert_Database separately copies SQL Server data to Access and then restarts
' the SQL Server service. Both methods report progress by raising Send_Message, Work,
' One_Work_Done and Fin_Thread, and write milestones through Afficher_Erreur to Init._LOG_FILE_,
' so Init.Init_Param must run before either reads Init. The nested ComINI class wraps the Windows
' ANSI profile functions to test whether a section exists in an INI file.
Imports ETL_FCT_GENE.FCT_GENE
Imports Oracle.DataAccess.Client
Imports System.Data.OleDb

Partial Public Class MainApp

#Region " Variables declarations "

#End Region

    ''' <summary>
    ''' Runs the whole load on the calling thread and ends by raising Fin_Thread with
    ''' "Thread_Main_App". That event is raised only when the Try block finishes; on an exception,
    ''' only the exception's message is logged and Fin_Thread is not raised.
    ''' </summary>
    Private Sub main_app()

        Try

            ' Parameters load first because every log call below reads Init._LOG_FILE_.
            Init.Init_Param()

            Afficher_Erreur("Début du programme", Init._LOG_FILE_, 1048576)

            ' Everything else needs the Oracle connection. When it fails, only the error is
            ' logged, no SQL Server work happens and no Oracle disconnect is attempted.
            If Connexion_Oracle() Then

                RaiseEvent Send_Message("Connexion Oracle OK")

                ' Habicopy_Update gates the whole load. When it returns False, the run logs the
                ' problem, shows a message box, skips SQL Server entirely and still disconnects
                ' from Oracle. Habicopy_Update_NB runs only after a successful check and before
                ' SQL Server is opened.
                If Habicopy_Update() Then

                    Habicopy_Update_NB()

                    ' If the SQL Server connection fails, this block is skipped without any log
                    ' entry and control falls through to the Oracle disconnect.
                    If Connexion_SQLServer() Then

                        RaiseEvent Send_Message("Connexion SQLServer OK")

                        ' Each step follows the same frame: Work announces it, the step function
                        ' runs, and One_Work_Done carries the step name and its return value as
                        ' text. The return value is used only for that text, so a failing step
                        ' does not stop the ones after it, and the steps run in the order listed.
                        RaiseEvent Work("Start MSYS_Client")
                        RaiseEvent One_Work_Done("Main_MSYS_Client : " & Main_MSYS_Client().ToString)

                        RaiseEvent Work("Start COD_Support")
                        RaiseEvent One_Work_Done("Main_COD_Support : " & Main_COD_Support().ToString)

                        RaiseEvent Work("Start Media_Comm")
                        RaiseEvent One_Work_Done("Main_Media_Comm : " & Main_Media_Comm().ToString)

                        RaiseEvent Work("Start Regroupt_Support")
                        RaiseEvent One_Work_Done("Main_Regroupt_Support : " & Main_Regroupt_Support().ToString)

                        RaiseEvent Work("Start HABAFF_HABMOTIF")
                        RaiseEvent One_Work_Done("Main_HABAFF_HABMOTIF :" & Main_HABAFF_HABMOTIF().ToString)

                        RaiseEvent Work("Start HABAFF_HABBAREMETAUX")
                        RaiseEvent One_Work_Done("Main_HABAFF_HABBAREMETAUX :" & Main_HABAFF_HABBAREMETAUX().ToString)

                        RaiseEvent Work("Start HABAFF_HABBAREMEMARGE")
                        RaiseEvent One_Work_Done("Main_HABAFF_HABBAREMEMARGE :" & Main_HABAFF_HABBAREMEMARGE().ToString)

                        RaiseEvent Work("Start Revue_Documentaire")
                        ' Revue_Documentaire, Contrat_EAT and Avenant_EAT have no parentheses, but
                        ' they are still evaluated here because ToString applies to their results.
                        RaiseEvent One_Work_Done("Revue_Documentaire : " & Revue_Documentaire.ToString)

                        RaiseEvent Work("Start Contrat_EAT")
                        RaiseEvent One_Work_Done("Contrat_EAT : " & Contrat_EAT.ToString)

                        RaiseEvent Work("Start Avenant_EAT")
                        RaiseEvent One_Work_Done("Avenant_EAT : " & Avenant_EAT.ToString)

                        RaiseEvent Work("Start Affaire_Travaux")
                        RaiseEvent One_Work_Done("Main_Affaire_Travaux : " & Main_Affaire_Travaux().ToString)

                        RaiseEvent Work("Start Affaire_Service")
                        RaiseEvent One_Work_Done("Main_Affaire_Service : " & Main_Affaire_Service().ToString)

                        RaiseEvent Work("Start Affaire_Mercatique")
                        RaiseEvent One_Work_Done("Main_Affaire_Mercatique : " & Main_Affaire_Mercatique().ToString)

                        RaiseEvent Work("Start Contrat_Avenant")
                        RaiseEvent One_Work_Done("Main_Contrat_Avenant : " & Main_Contrat_Avenant().ToString)

                        RaiseEvent Work("Start Lettre_Engagement")
                        RaiseEvent One_Work_Done("Main_Lettre_Engagement : " & Main_Lettre_Engagement().ToString)

                        RaiseEvent Work("Start Etude_Faisabilite")
                        RaiseEvent One_Work_Done("Main_Etude_Faisabilite : " & Main_Etude_Faisabilite().ToString)

                        RaiseEvent Work("Start Proposition")
                        RaiseEvent One_Work_Done("Main_Proposition : " & Main_Proposition().ToString)

                        RaiseEvent Work("Start Besoin_Client")
                        RaiseEvent One_Work_Done("Main_Besoin_Client : " & Main_Besoin_Client().ToString)

                        RaiseEvent Work("Start Appel")
                        RaiseEvent One_Work_Done("Main_Appel : " & Main_Appel().ToString)

                        RaiseEvent Work("Start Renseignement")
                        RaiseEvent One_Work_Done("Main_Renseignement : " & Main_Renseignement().ToString)

                        RaiseEvent Work("Start Reclamation")
                        RaiseEvent One_Work_Done("Main_Reclamation : " & Main_Reclamation().ToString)

                        RaiseEvent Work("Start StructureCCH")
                        RaiseEvent One_Work_Done("Main_StructureCCH : " & Main_StructureCCH().ToString)

                        RaiseEvent Work("Start StructureCCH_Administratif")
                        RaiseEvent One_Work_Done("Main_StructureCCH_Administratif : " & Main_StructureCCH_Administratif().ToString)

                        RaiseEvent Work("Start StructureCCH_Competence")
                        RaiseEvent One_Work_Done("Main_StructureCCH_Competence : " & Main_StructureCCH_Competence().ToString)

                        RaiseEvent Work("Start StructureCCH_Indispo")
                        RaiseEvent One_Work_Done("Main_StructureCCH_Indispo : " & Main_StructureCCH_Indispo().ToString)

                        RaiseEvent Work("Start StructureCCH_Fournisseur")
                        RaiseEvent One_Work_Done("Main_StructureCCH_Fournisseur : " & Main_StructureCCH_Fournisseur().ToString)

                        RaiseEvent Work("Start Fournisseurs")
                        RaiseEvent One_Work_Done("Main_Fournisseurs : " & Main_Fournisseurs().ToString)

                        RaiseEvent Work("Start Adresse_Fournisseurs")
                        RaiseEvent One_Work_Done("Main_Adresse_Fournisseurs : " & Main_Adresse_Fournisseurs().ToString)

                        RaiseEvent Work("Start Contrat_Partenariat")
                        RaiseEvent One_Work_Done("Main_Contrat_Partenariat : " & Main_Contrat_Partenariat().ToString)

                        RaiseEvent Work("Start Convention_Artisan")
                        RaiseEvent One_Work_Done("Main_Convention_Artisan : " & Main_Convention_Artisan().ToString)

                        RaiseEvent Work("Start Assurance_Artisan")
                        RaiseEvent One_Work_Done("Main_Assurance_Artisan : " & Main_Assurance_Artisan().ToString)

                        RaiseEvent Work("Start Moach")
                        RaiseEvent One_Work_Done("Main_Moach : " & Main_Moach().ToString)

                        RaiseEvent Work("Start Secteur")
                        RaiseEvent One_Work_Done("Main_Secteur :" & Main_Secteur().ToString)

                        RaiseEvent Work("Start Equipe_Regionale")
                        RaiseEvent One_Work_Done("Main_Equipe_Regionale : " & Main_Equipe_Regionale().ToString)

                        RaiseEvent Work("Start Produit_Torvevan")
                        RaiseEvent One_Work_Done("Main_Produit_Torvevan : " & Main_Produit_Torvevan().ToString)

                        RaiseEvent Work("Start Debourses")
                        RaiseEvent One_Work_Done("Main_Debourses : " & Main_Debourses().ToString)

                        RaiseEvent Work("Start Situation")
                        RaiseEvent One_Work_Done("Main_Situation : " & Main_Situation().ToString)

                        RaiseEvent Work("Start Facture_Client_Travaux")
                        RaiseEvent One_Work_Done("Main_Facture_Client_Travaux : " & Main_Facture_Client_Travaux().ToString)

                        RaiseEvent Work("Start Facture_Client_Service")
                        RaiseEvent One_Work_Done("Main_Facture_Client_Service : " & Main_Facture_Client_Service().ToString)

                        RaiseEvent Work("Start Facture_Client_Penalites")
                        RaiseEvent One_Work_Done("Main_Facture_Client_Penalites : " & Main_Facture_Client_Penalites().ToString)

                        RaiseEvent Work("Start Facture_Partenaire_Travaux")
                        RaiseEvent One_Work_Done("Main_Facture_Partenaire_Travaux : " & Main_Facture_Partenaire_Travaux().ToString)

                        RaiseEvent Work("Start Facture_Partenaire_Service")
                        RaiseEvent One_Work_Done("Main_Facture_Partenaire_Service : " & Main_Facture_Partenaire_Service().ToString)

                        RaiseEvent Work("Start Chantier")
                        RaiseEvent One_Work_Done("Main_Chantier : " & Main_Chantier().ToString)

                        RaiseEvent Work("Start Chantier_Complement")
                        RaiseEvent One_Work_Done("Main_Chantier_Complement : " & Main_Chantier_Complement().ToString)

                        ' SQL Server is closed only on this path, after the last step. Oracle
                        ' stays open until after the Habicopy block.
                        Deconnexion_SQLServer()

                    End If

                Else
                    Afficher_Erreur("La base de données Habicopy n'est pas à jour", Init._LOG_FILE_, 1048576)
                    ' MsgBox is modal, so this thread waits here until someone dismisses the box
                    ' before it disconnects from Oracle.
                    MsgBox("La base de données Habicopy n'est pas à jour")
                End If

                'Deconnexion Oracle
                If Not (Deconnexion_Oracle()) Then
                    ' A failed disconnect is only logged, and the run continues to the closing log
                    ' entry.
                    Afficher_Erreur("Problème lors de la déconnexion de la base d'entrée ORACLE", Init._LOG_FILE_, 1048576)
                End If

            Else
                'Problème de connexion à Oracle
                Afficher_Erreur("Problème de connexion à la base d'entrée ORACLE", Init._LOG_FILE_, 1048576)
            End If

            ' This line is reached after both the successful and the failed Oracle paths, so every
            ' run that does not throw logs an end marker.
            Afficher_Erreur("Fin du programme", Init._LOG_FILE_, 1048576)

            'FERMETURE DU THREAD PRINCIPAL
            RaiseEvent Fin_Thread("Thread_Main_App")
        Catch ex As Exception
            Afficher_Erreur(ex.Message, Init._LOG_FILE_, 1048576)
        End Try
    End Sub

    ''' <summary>
    ''' Copies data to Access and restarts the SQL Server service, but only when FLG_ERR is False;
    ''' FLG_ERR is not set in this file. Fin_Thread with "Main_Transfert_Database" is raised whether
    ''' or not the transfer ran, unless an exception occurs.
    ''' </summary>
    Private Sub Main_Transfert_Database()
        Try

            If Not (FLG_ERR) Then

                Afficher_Erreur("Début du Transfert vers Access", Init._LOG_FILE_, 1048576)

                'Connexion SQL Server pour transfert access
                If Connexion_SQLServer() Then

                    ' The transfer result is used only as text in the event, so a failed transfer
                    ' still leads to the disconnect and the restart.
                    RaiseEvent One_Work_Done("Transfert_Access : " & Transfert_Access().ToString)
                    ' The connection is closed here, before the service restart below stops the
                    ' server.
                    Deconnexion_SQLServer()

                Else
                    ' A failed connection is logged, but it does not prevent the service restart
                    ' below.
                    Afficher_Erreur("Problème lors de la connexion à la base SQLServer", Init._LOG_FILE_, 1048576)
                End If

                Afficher_Erreur("Redémarrage du service SQLServer", Init._LOG_FILE_, 1048576)

                ' The restart runs on both the connected and the failed path. It uses the service
                ' name, account name and password read from Init.
                RebootService(Init._SERVICE_SQLSERVER_, Init._SERVICE_USER_, Init._SERVICE_PASSWD_)

                Afficher_Erreur("Service SQLServer redémarré", Init._LOG_FILE_, 1048576)

                Afficher_Erreur("Fin du Transfert vers Access", Init._LOG_FILE_, 1048576)

            End If

            'FERMETURE DU THREAD DE TRANSFER DANS ACCESS
            RaiseEvent Fin_Thread("Main_Transfert_Database")

        Catch ex As Exception
            ' Only the message is logged, and Fin_Thread is not raised on this path.
            Afficher_Erreur(ex.Message, Init._LOG_FILE_, 1048576)
        End Try
    End Sub

#Region " Class ComINI "

    Partial Public Class ComINI

        ''' <summary>
        ''' These are ANSI kernel32 profile functions that take raw buffer pointers.
        ''' GetPrivateProfileSection writes the section's key=value lines into the buffer, each
        ''' ending in a null. It returns the number of characters copied, not counting the final
        ''' null, and returns 0 for a missing section.
        ''' </summary>
        Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedBuffer As IntPtr, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        Private Declare Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer As IntPtr, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedBuffer As IntPtr, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Long
        Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long

        ''' <summary>
        ''' Reports whether File contains Section by reading the section's contents and treating any
        ''' nonzero count as True. A section that exists but has no entries also yields 0, so it is
        ''' reported as False. Any exception shows a message box and returns False.
        ''' </summary>
        Public Function ExisteSection(ByVal File As String, ByVal Section As String) As Boolean
            Try
                ' StringToHGlobalAnsi copies 1024 null characters into an unmanaged ANSI buffer of
                ' 1025 bytes (1024 plus a terminator), and nSize 1024 keeps the call inside that
                ' buffer. The buffer contents are never read, only the count. A section longer
                ' than the buffer is truncated, and that still gives a nonzero count and True.
                Return (GetPrivateProfileSection(Section, System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi("".PadRight(1024, Chr(0))), 1024, File) <> 0)
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        End Function

    End Class

#End Region

End Class
