' Lists the affaires that had activity on a single extraction day and writes one client line for
' each to the affaire list output file. The day is chosen, split into year, month and day, and
' matched against MSYS_Ref_semaine in a union of five queries. For each affaire number returned,
' the client is looked up and registered, Axe2 is fetched, and the line is written. These steps
' use the routines in Fonctions_Liste_Affaires, in that order. The output file is created empty
' when nothing is written, and the three module-level counters record the run.
Imports System.Data.OleDb
Imports System.IO
Imports Export_Sage.Structures_Liste_Affaires
Imports Export_Sage.Fonctions_Liste_Affaires

Module Liste_Affaires


    ''' <summary>
    ''' Permet de récupérer les differentes informations concernant le client
    ''' </summary>
    ''' <param name="Date_Extract">Prend en parametre la date extraction des donnees </param>

    Public Sub Recuperer_Liste_Affaires(Optional ByVal Date_Extract As String = "")

        Try
            'On recupere les jours de la semaines dans la base de pilotage
            Dim Connec_Pilotage As New OleDbConnection(_CONNECTION_ & _DB_PILOTAGE_)
            Dim Command As New OleDbCommand
            Dim Resultat As OleDbDataReader
            Dim An_Extract As String
            Dim Mois_Extract As String
            Dim Jour_Extract As String
            Dim Ligne_Affaire As New S_Ligne_Affaire
            Dim requette As String = Nothing

            If Date_Extract = "" Then
                    ' The check compares against the French day name, so it relies on a French
                    ' culture. On Monday the default goes back 3 days, to the previous Friday, and
                    ' on any other day it goes back 1 day.
                    If Format(Now, "dddd") = "lundi" Then
                        ' The Date result is stored in the String parameter through implicit
                        ' conversion, and CDate below parses it back.
                        Date_Extract = DateAdd(DateInterval.DayOfYear, -3, Now)
                    Else
                        Date_Extract = DateAdd(DateInterval.DayOfYear, -1, Now)
                    End If

            End If
            Dim dtExtract As Date
            dtExtract = CDate(Date_Extract)
            ' The parts are plain integers with no leading zero, so a ninth month gives "9", and
            ' they are placed in the SQL as numeric literals.
            An_Extract = dtExtract.Year.ToString
            dtExtract = CDate(Date_Extract)
            Mois_Extract = dtExtract.Month.ToString
            dtExtract = CDate(Date_Extract)
            Jour_Extract = dtExtract.Day.ToString
            Afficher_Erreur("Annee : " & An_Extract & " - Mois : " & Mois_Extract & " - Jour : " & Jour_Extract)

            ' The five branches are chantiers signed that day, EAT client invoices, EAT partner
            ' invoices, service client invoices by invoice date, and service affaires with partner
            ' invoices by creation date. GROUP BY leaves one row per affaire number.
            requette = "SELECT Num_Aff from ("
            requette += "SELECT Chantier.Num_Affaire AS Num_Aff "
            requette += " FROM MSYS_Ref_semaine INNER JOIN Chantier ON MSYS_Ref_semaine.Date = Chantier.Date_Sign_CH "
            requette += " WHERE (MSYS_Ref_semaine.année=" & An_Extract & " AND MSYS_Ref_semaine.Mois=" & Mois_Extract & " AND MSYS_Ref_semaine.Jour=" & Jour_Extract & ")"

            requette += " UNION "

            requette += "SELECT Facture_Client_Travaux.Num_Affaire as Num_Aff "
            requette += "FROM Facture_Client_Travaux, MSYS_Ref_semaine "
            requette += "WHERE Facture_Client_Travaux.Date_Facture = MSYS_Ref_semaine.Date "
            requette += "AND Facture_Client_Travaux.Libelle_Type_Facture='Facture Liée à EAT' "
            requette += "AND MSYS_Ref_semaine.année=" & An_Extract
            requette += " AND MSYS_Ref_semaine.Mois=" & Mois_Extract
            requette += " AND MSYS_Ref_semaine.Jour=" & Jour_Extract

            requette += " UNION "

            requette += "SELECT Facture_Partenaire_Travaux.Num_Affaire as Num_Aff "
            requette += "FROM Facture_Partenaire_Travaux, MSYS_Ref_semaine "
            requette += "WHERE Facture_Partenaire_Travaux.Date_Creation=MSYS_Ref_semaine.Date "
            requette += "AND Facture_Partenaire_Travaux.Libelle_Type_Facture='Facture Liée à EAT' "
            requette += "AND MSYS_Ref_semaine.année=" & An_Extract
            requette += " AND MSYS_Ref_semaine.Mois=" & Mois_Extract
            requette += " AND MSYS_Ref_semaine.Jour=" & Jour_Extract

            requette += " UNION "

            requette += "SELECT Affaire_Service.Num_Affaire_Service AS Num_Aff "
            requette += " FROM MSYS_Ref_semaine INNER JOIN (Affaire_Service INNER JOIN Facture_Client_Service ON "
            requette += " Affaire_Service.Num_Affaire_Service = Facture_Client_Service.Num_Affaire) ON "
            requette += " MSYS_Ref_semaine.Date = Facture_Client_Service.Date_Facture "
            requette += " WHERE MSYS_Ref_semaine.année=" & An_Extract
            requette += " AND MSYS_Ref_semaine.Mois=" & Mois_Extract
            requette += " AND MSYS_Ref_semaine.Jour=" & Jour_Extract
            requette += " UNION "
            requette += "SELECT Affaire_Service.Num_Affaire_Service AS Num_Aff "
            requette += " FROM MSYS_Ref_semaine INNER JOIN (Affaire_Service INNER JOIN Facture_Partenaire_Service ON "
            requette += " Affaire_Service.Num_Affaire_Service = Facture_Partenaire_Service.Num_Affaire) ON "
            ' Unlike the other branches, this one matches the day on the affaire's creation date,
            ' not on an invoice date.
            requette += " MSYS_Ref_semaine.Date = Affaire_Service.Date_Creation "
            requette += " WHERE MSYS_Ref_semaine.année=" & An_Extract
            requette += " AND MSYS_Ref_semaine.Mois=" & Mois_Extract
            requette += " AND MSYS_Ref_semaine.Jour=" & Jour_Extract

            requette += ") GROUP BY Num_Aff;"

            Command.CommandText = requette
            Command.Connection = Connec_Pilotage
            Connec_Pilotage.Open()
            Resultat = Command.ExecuteReader
            ' The counters are reset at the start of each run. They go up together for every row,
            ' because failures inside the helper routines are caught and never reach this loop.
            nb_lignes_liste_aff_lues = 0
            nb_lignes_liste_aff_traitees = 0
            nb_ligne_liste_aff_ecrites = 0
            'On parcours les lignes 
            While Resultat.Read
                ' Resetting to the default structure empties Info_Client, so an affaire whose
                ' client lookup finds no row never carries over the previous affaire's client.
                Ligne_Affaire = Nothing
                Recuperer_Info_Client(Resultat("Num_Aff"), Ligne_Affaire.Info_Client)
                nb_lignes_liste_aff_lues += 1
                'On ajoute le client a la base de pilotage si pas deja present
                Ajout_Client_Sage_Pilotage(Ligne_Affaire.Info_Client.Num_Client)
                Ligne_Affaire.Axe2 = Recuperer_Axe2(Resultat("Num_Aff"))
                nb_lignes_liste_aff_traitees += 1
                Ecrire_Ligne_Affaire(Ligne_Affaire)
                nb_ligne_liste_aff_ecrites += 1
                Ligne_Affaire = Nothing
            End While
            If nb_ligne_liste_aff_ecrites = 0 Then
                ' An empty file is still created when nothing was written, so later steps always
                ' find the output file.
                IO.File.Create(Fichier_Liste_Affaires_Sortie).Close()
            End If
            Command = Nothing
            Resultat.Close()
            Resultat = Nothing
            Connec_Pilotage.Close()
            Connec_Pilotage = Nothing
        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

End Module
