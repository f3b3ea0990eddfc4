''' <summary>
''' Drives one export run from start to finish, and each step writes progress to Afficher_Erreur. A
''' command-line argument can fix the extraction date. Without one, the Sage source folder is first
''' copied into a dated backup folder. Then the supplier file is processed and deleted, plain files
''' are copied, and the affaire list and EAT invoice steps run when their configuration flags equal
''' "O". Every run ends with a merge batch, an e-mail, and an optional exit.
''' </summary>
Module General


    Sub main()
        Try

            ' The client and partner invoice block further down runs only when this flag is False.
            Dim Sauvegarde_Fichiers As Boolean = True

            'Parcours de la ligne de commande
            Dim Arguments() As String = Environment.GetCommandLineArgs
            Dim Argu As String = ""
            Afficher_Erreur("###############################################" & vbCrLf & "Début des traitements")

            If Arguments.Length > 1 Then
                Afficher_Erreur("Argument : " & Arguments(1))
                ' C_d vaut : c_d2013-09-08 Ex : Export_Sage/c_d2013-09-08

                Select Case Mid(Arguments(1), 3, 1)
                    Case "d"
                        Argu = Mid(Arguments(1), 4, 10)
                End Select

            End If

            ' The backup runs only when no date was supplied, so a rerun for a chosen date leaves
            ' the backups alone.
            If Argu = "" Then
                Sav_Fichier = "En cours..."
                'On regarde si le dernier fichier a bien été récupéré
                If Not IO.Directory.Exists(Repertoire_Sauvegarde_Sage & Format(Now, "yyyy-MM-dd")) Then
                    My.Computer.FileSystem.CopyDirectory(Repertoire_Source_Sage, Repertoire_Sauvegarde_Sage & Format(Now, "yyyy-MM-dd"))
                End If
                Sav_Fichier = "OK"
                Afficher_Erreur("Sauvegarde des fichiers : OK")
            End If

            Afficher_Erreur("Signaletique Fournisseur : DEBUT")
            'Fichier signaletique Fournisseur
            If ExistFile(Repertoire_Source_Sage & "\" & Fichier_fochalbe) Then
                Fic_Sign_Part_OK = "OK"
                Afficher_Erreur("Fichier Signaletique Fournisseur : OK")
                Taille_fochalbe = Nb_Lignes_Fichier(Repertoire_Source_Sage & Fichier_fochalbe)
                Afficher_Erreur("Taille fichier signaletique fournisseur : " & Taille_fochalbe)
                Sign_Four.Sign_Fournisseur()
                Afficher_Erreur("Traitements Signaletique Fournisseur : OK")

                'Suppression du fichier Signaletique Fournisseur
                IO.File.Delete(Repertoire_Source_Sage & Fichier_fochalbe)
                Sign_Part_OK = True
                Afficher_Erreur("Fichier Signaletique Fournisseur source supprimé : OK")
            Else
                Fic_Sign_Part_OK = "ERREUR"
            End If


            'C'est uniquement une copie de fichier sans traitement
            Copie_Fichier = "En cours..."
            Copie_Fichier_Sans_Traitement()
            Copie_Fichier = "OK"
            Afficher_Erreur("Copie des fichiers : OK")

            If Not Sauvegarde_Fichiers Then

                'Ajout des lignes dans le fichier Facture CLI T
                Afficher_Erreur("CLIENT : DEBUT")
                'Fichier Client
                If ExistFile(Fichier_Fact_Client_Entree) Then
                    Fic_Cli_OK = "OK"
                    Afficher_Erreur("Fichier Client : OK")
                    Afficher_Erreur("Modif fichier client : OK")
                    taille_client = Nb_Lignes_Fichier(Fichier_Fact_Client_Entree)
                    Afficher_Erreur("Taille fichier client : " & taille_client)
                    'Parcours du fichier client
                    Parcourir_Fichier_FacClient(Fichier_Fact_Client_Entree)
                    Afficher_Erreur("Traitements client : OK")
                    'Suppression du fichier client temporaire
                    IO.File.Delete(Fichier_Fact_Client_Entree)
                    Cli_OK = True
                    Afficher_Erreur("Tempo client suppr : OK")
                Else
                    Fic_Cli_OK = "ERREUR"
                End If
                Afficher_Erreur("CLIENT : TERMINE")
                'Ajout des lignes dans le fichier Facture PART T
                Afficher_Erreur("PARTENAIRE : DEBUT")
                'Fichier partenaire
                If ExistFile(Fichier_Fact_Part_Entree) Then
                    Fic_Part_OK = "OK"
                    Afficher_Erreur("Fichier Partenaire : OK")
                    taille_part = Nb_Lignes_Fichier(Fichier_Fact_Part_Entree)
                    Afficher_Erreur("Taille fichier partenaire : " & taille_part)

                    'Parcours du fichier partenaire
                    Parcourir_Fichier_FacPart(Fichier_Fact_Part_Entree)
                    Afficher_Erreur("Traitements partenaire : OK")
                    'Suppression du fichier partenaire temporaire
                    IO.File.Delete(Fichier_Fact_Part_Entree)
                    Part_OK = True
                    Afficher_Erreur("Tempo partenaire suppr : OK")
                Else
                    Fic_Part_OK = "ERREUR"
                End If
                Afficher_Erreur("PARTENAIRE : TERMINE")
            End If

            If EXEC_LST_AFF = "O" Then
                Afficher_Erreur("LST AFFAIRE : DEBUT")
                ' Argu is empty unless a "d" argument was given, and in that case
                ' Recuperer_Liste_Affaires works out its own default date.
                Recuperer_Liste_Affaires(Argu)
                List_Aff_OK = True
                Afficher_Erreur("LST AFFAIRE : TERMINE")
            End If

            If EXEC_PART_EAT = "O" Then
                Afficher_Erreur("Parcourir_Fichier_FacPartEat : DEBUT")
                Parcourir_Fichier_FacPartEat()
                Afficher_Erreur("Parcourir_Fichier_FacPartEat : TERMINE")
            End If


            If EXEC_CLI_EAT = "O" Then
                Afficher_Erreur("Parcourir_Fichier_FacCliEat : DEBUT")
                Parcourir_Fichier_FacCliEat()
                Afficher_Erreur("Parcourir_Fichier_FacCliEat : TERMINE")
            End If


            ' The merge and the e-mail run on every pass, whether or not the optional steps above
            ' ran.
            Fusion_Fichiers_EAT()

            Envoie_Mail()

            ' With Auto_quitter "1", the main form is closed and End stops the process at once.
            If Auto_quitter = "1" Then
                Frm_Main.Close()
                End
            End If

        Catch ex As Exception
            Afficher_Erreur("main : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the fixed merge batch file and blocks until it exits. This ensures the merged files
    ''' exist before main goes on to Envoie_Mail, and that the closing log banner is written only
    ''' after the merge.
    ''' </summary>
    Public Sub Fusion_Fichiers_EAT()
        Try
            Dim Process_fusion As Process = New Process()
            Afficher_Erreur("Fusion_Fichiers_EAT: Start")
            Process_fusion.StartInfo.FileName = "C:\Bases\ETL\BAT\Fusion_Factures_EAT.bat"
            Process_fusion.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            Process_fusion.Start()
            Process_fusion.WaitForExit()
            Process_fusion.Close()
            Process_fusion = Nothing
            Afficher_Erreur("Fusion_Fichiers_EAT: FIN")
            Afficher_Erreur("Traitements terminés" & vbCrLf & "###############################################" & vbCrLf & vbCrLf)

        Catch ex As Exception
            Afficher_Erreur("Fusion_Fichiers_EAT : " & ex.Message)
        End Try
    End Sub

End Module
