' Reads from the pilotage database over OLE DB the clients to export, and hands them one row at a
' time to the client processing and writing routines. One query joins three sources with UNION.
' Each source is filtered by a date threshold built from NbJour, and an outer grouping leaves one
' row per distinct set of client columns. For each row, Traitement_Client_Pilotage runs with the
' reader and Client, then Ecrire_Ligne_Client runs with Client, and two module-level counters
' track progress. Liaison_Pilotage is set to "OK" once the query has run.
Option Explicit On

Imports System.Environment
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.Data.OleDb

Module Interface_Client
    ''' <summary>
    ''' Errors are logged, then rethrown so that the caller does not mark the export done; the
    ''' counts are logged only when the whole loop completes.
    ''' </summary>
    Public Sub Traitement_Interface_Client()
        Try
            ''Chaines de connection
            Dim OcmdClient As OleDbCommand
            ' The connection string is _CONNECTION_ followed by _DB_PILOTAGE_. The connection is
            ' created here but opened only after the whole query text is built.
            Dim OCONNChaine_Pilotage As New OleDbConnection(_CONNECTION_ & _DB_PILOTAGE_)
            Dim Client As S_Client = Nothing
            'initialisation des variables
            Dim ODRClient As OleDbDataReader
            'Requete Liste des colonnes
            Dim SQLClient As String
            ' The outer SELECT lists the same sixteen columns in the same order as each UNION
            ' branch. The reader therefore has the same column layout whichever branch a row came
            ' from.
            SQLClient = "SELECT Num_Client, Civilite, Nom, Prenom, Complement_Nom, Complement_Voie, Voie, Localite, CP, "
            SQLClient = SQLClient & " Ville, Pays, Date_MAJ, Tel_Dom, Tel_Pro, Tel_GSM, Email_Administratif FROM ("
            SQLClient = SQLClient & "SELECT Affaire_Travaux.Num_Client, MSYS_Client.Civilite, MSYS_Client.Nom, MSYS_Client.Prenom, "
            SQLClient = SQLClient & "MSYS_Client.Complement_Nom, MSYS_Client.Complement_Voie, MSYS_Client.Voie, MSYS_Client.Localite, "
            SQLClient = SQLClient & "MSYS_Client.CP, MSYS_Client.Ville, MSYS_Client.Pays, MSYS_Client.Date_MAJ, MSYS_Client.Tel_Dom, "
            SQLClient = SQLClient & "MSYS_Client.Tel_Pro, MSYS_Client.Tel_GSM, MSYS_Client.Email_Administratif "
            SQLClient = SQLClient & "FROM Affaire_Travaux INNER JOIN MSYS_Client ON Affaire_Travaux.Num_Client=MSYS_Client.Num_Client "
            SQLClient = SQLClient & "GROUP BY Affaire_Travaux.Num_Client, MSYS_Client.Civilite, MSYS_Client.Nom, MSYS_Client.Prenom, "
            SQLClient = SQLClient & "MSYS_Client.Complement_Nom, MSYS_Client.Complement_Voie, MSYS_Client.Voie, MSYS_Client.Localite, "
            SQLClient = SQLClient & "MSYS_Client.CP, MSYS_Client.Ville, MSYS_Client.Pays, MSYS_Client.Date_MAJ, MSYS_Client.Tel_Dom, "
            SQLClient = SQLClient & "MSYS_Client.Tel_Pro, MSYS_Client.Tel_GSM, MSYS_Client.Email_Administratif, "
            ' First branch: clients with an Affaire_Travaux whose own Date_MAJ is on or after
            ' Date() plus NbJour days, and whose affair state is none of the six excluded ones.
            ' NbJour is pasted into the SQL as text, so NbJour = -7 gives DateAdd('d',-7,Date()),
            ' seven days before today. Grouping also by Etat_Affaire can yield one row per state,
            ' but Etat_Affaire is not selected, so those rows are identical and the UNION merges
            ' them.
            SQLClient = SQLClient & "Affaire_Travaux.Etat_Affaire HAVING (((MSYS_Client.Date_MAJ)>=DateAdd('d'," & NbJour & ",Date())) AND "
            SQLClient = SQLClient & "((Affaire_Travaux.Etat_Affaire)<>'En attente' And (Affaire_Travaux.Etat_Affaire)<>'Sans suite' "
            SQLClient = SQLClient & "And (Affaire_Travaux.Etat_Affaire)<>'Affaire annulée' And "
            SQLClient = SQLClient & "(Affaire_Travaux.Etat_Affaire)<>'Produit' And "
            SQLClient = SQLClient & "(Affaire_Travaux.Etat_Affaire)<>'Opération annulée' And "
            SQLClient = SQLClient & "(Affaire_Travaux.Etat_Affaire)<>'Nouvelle affaire'))"
            SQLClient = SQLClient & " UNION "
            SQLClient = SQLClient & "SELECT MSYS_Client.Num_Client, MSYS_Client.Civilite, MSYS_Client.Nom, MSYS_Client.Prenom, "
            SQLClient = SQLClient & " MSYS_Client.Complement_Nom, MSYS_Client.Complement_Voie, MSYS_Client.Voie, MSYS_Client.Localite, "
            SQLClient = SQLClient & " MSYS_Client.CP, MSYS_Client.Ville, MSYS_Client.Pays, MSYS_Client.Date_MAJ, MSYS_Client.Tel_Dom, "
            SQLClient = SQLClient & " MSYS_Client.Tel_Pro, MSYS_Client.Tel_GSM, MSYS_Client.Email_Administratif FROM Chantier INNER JOIN "
            SQLClient = SQLClient & " MSYS_Client ON Chantier.Num_Client = MSYS_Client.Num_Client WHERE "
            ' Second branch: clients with a Chantier in one of the four listed states and a
            ' Date_Sign_CH on or after the same threshold. The client's Date_MAJ is not tested in
            ' this branch.
            SQLClient = SQLClient & " (((Chantier.Etat_Affaire)='Réceptionnée sans réserves' Or "
            SQLClient = SQLClient & " (Chantier.Etat_Affaire)='Réceptionnée avec réserves' Or (Chantier.Etat_Affaire)='Opération annulée' "
            SQLClient = SQLClient & " Or (Chantier.Etat_Affaire)='Opération en cours') AND "
            SQLClient = SQLClient & "((Chantier.Date_Sign_CH)>=DateAdd('d'," & NbJour & ",Date()))) GROUP BY MSYS_Client.Num_Client, "
            SQLClient = SQLClient & " MSYS_Client.Civilite, MSYS_Client.Nom, MSYS_Client.Prenom, MSYS_Client.Complement_Nom, "
            SQLClient = SQLClient & " MSYS_Client.Complement_Voie, MSYS_Client.Voie, MSYS_Client.Localite, MSYS_Client.CP, "
            SQLClient = SQLClient & " MSYS_Client.Ville, MSYS_Client.Pays, MSYS_Client.Date_MAJ, MSYS_Client.Tel_Dom, "
            SQLClient = SQLClient & " MSYS_Client.Tel_Pro, MSYS_Client.Tel_GSM, MSYS_Client.Email_Administratif "
            SQLClient = SQLClient & " UNION "
            SQLClient = SQLClient & "SELECT MSYS_Client.Num_Client, MSYS_Client.Civilite, MSYS_Client.Nom, MSYS_Client.Prenom, "
            SQLClient = SQLClient & " MSYS_Client.Complement_Nom, MSYS_Client.Complement_Voie, MSYS_Client.Voie, MSYS_Client.Localite, "
            SQLClient = SQLClient & " MSYS_Client.CP, MSYS_Client.Ville, MSYS_Client.Pays, MSYS_Client.Date_MAJ, MSYS_Client.Tel_Dom, "
            ' Third branch: clients with an Affaire_Service of type 'Bilan avant achat' that has
            ' an invoice dated on or after the threshold. Several such invoices for one client
            ' collapse into one row through the GROUP BY.
            SQLClient = SQLClient & " MSYS_Client.Tel_Pro, MSYS_Client.Tel_GSM, MSYS_Client.Email_Administratif FROM (Affaire_Service "
            SQLClient = SQLClient & " INNER JOIN MSYS_Client ON Affaire_Service.Num_Client = MSYS_Client.Num_Client) INNER JOIN "
            SQLClient = SQLClient & " Facture_Client_Service ON Affaire_Service.Num_Affaire_Service = Facture_Client_Service.Num_Affaire"
            SQLClient = SQLClient & " WHERE Affaire_Service.Type_Travaux_Habitat='Bilan avant achat' AND "
            SQLClient = SQLClient & " Facture_Client_Service.Date_Facture>=DateAdd('d'," & NbJour & ",Date()) GROUP BY MSYS_Client.Num_Client, "
            SQLClient = SQLClient & " MSYS_Client.Civilite, MSYS_Client.Nom, MSYS_Client.Prenom, MSYS_Client.Complement_Nom, "
            SQLClient = SQLClient & " MSYS_Client.Complement_Voie, MSYS_Client.Voie, MSYS_Client.Localite, MSYS_Client.CP, "
            SQLClient = SQLClient & " MSYS_Client.Ville, MSYS_Client.Pays, MSYS_Client.Date_MAJ, MSYS_Client.Tel_Dom, MSYS_Client.Tel_Pro, "
            SQLClient = SQLClient & "MSYS_Client.Tel_GSM, MSYS_Client.Email_Administratif "
            ' UNION already drops rows that are identical across branches, and the outer GROUP BY
            ' over all sixteen columns keeps that one-row-per-distinct-client-data result. A
            ' client matching all three branches with the same column values appears once.
            SQLClient = SQLClient & ") GROUP BY Num_Client, Civilite, Nom, Prenom, Complement_Nom, Complement_Voie, Voie, Localite, CP, "
            SQLClient = SQLClient & " Ville, Pays, Date_MAJ, Tel_Dom, Tel_Pro, Tel_GSM, Email_Administratif"
            'Activation de la connection pilotage
            OCONNChaine_Pilotage.Open()
            OcmdClient = New OleDbCommand(SQLClient, OCONNChaine_Pilotage)
            ODRClient = OcmdClient.ExecuteReader
            ' Set only after Open and ExecuteReader have both succeeded, so a connection or SQL
            ' failure leaves Liaison_Pilotage unchanged by this method.
            Liaison_Pilotage = "OK"
            Call Afficher_Erreur("Liaison pilotage OK")
            While ODRClient.Read()
                Call Traitement_Client_Pilotage(ODRClient, Client)
                ' A row is counted as processed before it is written. If Ecrire_Ligne_Client
                ' throws, the processed count ends one above the written count.
                Nb_Lignes_traitees_Client = Nb_Lignes_traitees_Client + 1
                Call Ecrire_Ligne_Client(Client)
                Nb_Lignes_ecrites_Client = Nb_Lignes_ecrites_Client + 1
            End While

            ' The counters are not reset in this method, so these totals include anything added to
            ' them before this call.
            Call Afficher_Erreur("Nb_Lignes_traitees_Client=" & Nb_Lignes_traitees_Client)
            Call Afficher_Erreur("Nb_Lignes_ecrites_Client=" & Nb_Lignes_ecrites_Client)
            Call Afficher_Erreur("Traitements OK")
            'Fermeture des accès pilotage 
            OcmdClient = Nothing
            ' The reader is closed before its connection, because an OleDbConnection with an open
            ' reader cannot run other commands.
            ODRClient.Close()
            ODRClient = Nothing
            OCONNChaine_Pilotage.Close()
            OCONNChaine_Pilotage = Nothing
        Catch ex As Exception
            Call Afficher_Erreur(ex.Message)
            ' A bare Throw rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Sub
End Module
