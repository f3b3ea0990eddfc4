' Builds and writes one output line per affaire for the affaire list export, using the pilotage
' database through OleDb. The client's number, civility, last name and first name are looked up
' for an affaire, and that client number is registered in MSYS_INTER_SAGE if it is missing. The
' caller then joins these fields with an Axe2 value into one separated line. Each routine opens
' and closes its own connection, and any exception is logged through Afficher_Erreur rather than
' raised, so a calling loop keeps going after a failure.
Imports System.Data.OleDb
Imports Export_Sage.Structures_Liste_Affaires

Module Fonctions_Liste_Affaires

    ''' <summary>
    ''' Récupération des informations du client d'une affaire
    ''' </summary>
    ''' <param name="Num_Chantier"></param>
    ''' <param name="Client"></param>
    ''' <remarks></remarks>
    Public Sub Recuperer_Info_Client(ByVal Num_Chantier As String, ByRef Client As S_Info_Client)
        Try
            'ouverture de la base pilotage
            Dim Connec_Pilotage As New OleDbConnection(_CONNECTION_ & _DB_PILOTAGE_)
            'Enregistrements de la table Client
            Dim Command As New OleDbCommand
            Dim Resultat As OleDbDataReader


            ' The outer SELECT wraps two branches, service affaires and works affaires, each
            ' joined to Affaire_Mercatique on the affaire number. The number is looked for in both
            ' tables.
            Command.CommandText = "SELECT Num_Client, Civilite, Nom, Prenom FROM("

            Command.CommandText += "SELECT Affaire_Service.Num_Client, Affaire_Mercatique.Civilite_Client AS Civilite, "
            Command.CommandText += " Affaire_Mercatique.Nom_Client AS Nom, Affaire_Mercatique.Prenom_Client AS Prenom"
            Command.CommandText += " FROM Affaire_Service INNER JOIN Affaire_Mercatique ON Affaire_Service.Num_Affaire_Service = Affaire_Mercatique.Num_Affaire"
            Command.CommandText += " WHERE Affaire_Mercatique.Num_Affaire=?"

            Command.CommandText += " UNION "

            Command.CommandText += " SELECT Affaire_Travaux.Num_Client, Affaire_Mercatique.Civilite_Client AS Civilite, "
            Command.CommandText += " Affaire_Mercatique.Nom_Client AS Nom, Affaire_Mercatique.Prenom_Client AS Prenom"
            Command.CommandText += " FROM Affaire_Travaux INNER JOIN Affaire_Mercatique ON Affaire_Travaux.Num_Affaire_Travaux = Affaire_Mercatique.Num_Affaire"
            Command.CommandText += " WHERE Affaire_Mercatique.Num_Affaire=?"

            Command.CommandText += ")"
            ' OleDb binds parameters by position, not by name, so the same value is added twice,
            ' once for each "?" in the two branches. A Nothing affaire number is sent as an empty
            ' string.
            Command.Parameters.AddWithValue("@Num_Affaire1", If(Num_Chantier, ""))
            Command.Parameters.AddWithValue("@Num_Affaire2", If(Num_Chantier, ""))

            Command.Connection = Connec_Pilotage
            Connec_Pilotage.Open()
            Resultat = Command.ExecuteReader
            If Resultat.Read Then
                ' Num_Client is copied without a DBNull check, unlike the three name fields below,
                ' which fall back to "".
                Client.Num_Client = Resultat("Num_Client")


                If IsDBNull(Resultat("Nom")) Then
                    Client.Nom_Client = ""
                Else
                    Client.Nom_Client = Resultat("Nom")
                End If

                If IsDBNull(Resultat("Prenom")) Then
                    Client.Prenom_Client = ""
                Else
                    Client.Prenom_Client = Resultat("Prenom")
                End If

                If IsDBNull(Resultat("Civilite")) Then
                    Client.Civilite = ""
                Else
                    Client.Civilite = Resultat("Civilite")
                End If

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

    ''' <summary>
    ''' ecriture d'une ligne aprés reformatage dans le fichier de sortie
    ''' </summary>
    ''' <param name="Ligne_Affaire"></param>
    ''' <remarks></remarks>
    Public Sub Ecrire_Ligne_Affaire(ByVal Ligne_Affaire As S_Ligne_Affaire)
        Try
            ' An Axe2 whose first character is ";" is not written at all, so that affaire gets no
            ' output line.
            If Mid(Ligne_Affaire.Axe2, 1, 1) <> ";" Then
                Dim Ligne As String = Ligne_Affaire.Axe2 & Separateur
                Ligne += Ligne_Affaire.Info_Client.Num_Client & Separateur
                Ligne += Ligne_Affaire.Info_Client.Civilite & Separateur
                Ligne += Ligne_Affaire.Info_Client.Nom_Client & Separateur
                Ligne += Ligne_Affaire.Info_Client.Prenom_Client
                Ajouter_Ligne_Fichier(Fichier_Liste_Affaires_Sortie, Ligne)
            End If


        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ajout du client si pas deja present dans la base de pilotage
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Ajout_Client_Sage_Pilotage(ByVal Num_Client As String)
        Try
            'ouverture de la base pilotage
            Dim Connec_Pilotage As New OleDbConnection(_CONNECTION_ & _DB_PILOTAGE_)
            'Enregistrements de la table Client
            Dim Command As New OleDbCommand
            Dim Resultat As OleDbDataReader

            Command.CommandText = "SELECT count(Num_Client) as nb FROM MSYS_INTER_SAGE WHERE Num_Client=?;"
            Command.Parameters.AddWithValue("@Num_Client", If(Num_Client, ""))
            Command.Connection = Connec_Pilotage
            Connec_Pilotage.Open()
            Resultat = Command.ExecuteReader
            If Resultat.Read Then
                ' The insert runs only when the count is 0, which keeps a client number from being
                ' added twice by this routine.
                If Resultat("nb") = 0 Then
                    ' Closing and reopening the connection frees it from the still-open reader,
                    ' because ADO.NET will not run another command on a connection that has an
                    ' open DataReader.
                    Connec_Pilotage.Close()
                    Command.CommandText = "INSERT INTO MSYS_INTER_SAGE values(?);"
                    Connec_Pilotage.Open()
                    ' Zero affected rows is logged as an error, but no exception is thrown.
                    If Command.ExecuteNonQuery = 0 Then
                        Afficher_Erreur("Erreur lors de l'ajout du client " & Num_Client & " dans la base pilotage")
                    End If
                End If
            End If
            Resultat.Close()
            Resultat = Nothing
            Connec_Pilotage.Close()
            Connec_Pilotage = Nothing
            Command = Nothing
        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

End Module
