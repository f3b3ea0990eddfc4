Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' Completes supplier lines using the pilotage database and an e-mail list loaded from the source
''' file. Fields are always split on a literal '%'. Each failure is shown and turned into a marker
''' string rather than thrown.
''' </summary>
Module Fonctions_Sign_Four

    'Déclaration de tableau d'email
    Private Tab_Email_Fochalbe As List(Of Parametres.SEmail_Fochable)

    '__________________________________________________________________________________________________
    ' Cette fonction traite la ligne compléter par le siret, le ssts pour le fournisseur
    '__________________________________________________________________________________________________
    Public Function Traiter_Ligne_fochalbe(ByVal Ligne As String) As String

        Try
            ' Récupére Siren
            Dim Siren_four As String = Recupere_Siren_fochalbe(Ligne)

            ' Charge le tableau des mail de foch.
            Chargement_Tableau_Email_Fochalbe()

            ' Retourne la ligne complétée
            Traiter_Ligne_fochalbe = Ligne + "%" + Siren_CCH_Fournisseur(Siren_four) + "%" + Siret_Fournisseur(Siren_four) + "%" + Recupere_Mail_Siren(Siren_four)

        Catch ex As Exception
            ' Any exception replaces the whole line with "__NULL__". The caller still writes that
            ' marker and counts it, so the batch goes on.
            Fonctions.Afficher_Erreur(ex.Message)
            Return "__NULL__"
        End Try
    End Function

    '__________________________________________________________________________________________________
    ' Cette fonction écrit la ligne dans le fochalbe 
    '__________________________________________________________________________________________________
    Public Sub Ecrire_Ligne_fochalbe(ByVal Ligne As String)
        ' The path is plain concatenation, so Repertoire_Destination_Sage must end with a path
        ' separator. Lines are appended, so existing content in the file is kept. Errors are only
        ' shown, and the caller still counts the line as written.
        Try
            Call Fonctions.Ajouter_Ligne_Fichier(Parametres.Repertoire_Destination_Sage + Parametres.Fichier_fochalbe, Ligne)
        Catch ex As Exception
            Fonctions.Afficher_Erreur(ex.Message)
        End Try
    End Sub

    '__________________________________________________________________________________________________
    ' Cette fonction récupere le siren sur chaque ligne du fochalbe
    '__________________________________________________________________________________________________
    Public Function Recupere_Siren_fochalbe(ByVal Ligne As String) As String
        Dim tb() As String
        Try
            ' Fields are zero-based, so tb(2) is the third '%' field. A line with fewer than three
            ' fields raises an index error, which is caught here and gives "__NULL__".
            tb = Split(Ligne, "%")
            Recupere_Siren_fochalbe = tb(2)
        Catch ex As Exception
            Fonctions.Afficher_Erreur(ex.Message)
            Return "__NULL__"
        End Try
    End Function


    '__________________________________________________________________________________________________
    ' Cette fonction retourne le numero de CCH
    '__________________________________________________________________________________________________
    Public Function Siren_CCH_Fournisseur(ByVal Siren As String) As String

        Dim cnx As OleDbConnection
        Dim cmnd As OleDbCommand
        Dim DR As OleDbDataReader
        Dim resultat As String

        Try
            ' The two settings are joined with nothing between them, so together they must form
            ' one complete OLE DB connection string.
            cnx = New OleDbConnection(Parametres._CONNECTION_ + Parametres._DB_PILOTAGE_)
            cmnd = New OleDbCommand()

            ' Returned when no row matches this Siren.
            resultat = "0"

            'requete
            cmnd.CommandText = "SELECT Soumis_Declaration_Annuelle FROM StructureCCH_Administratif, StructureCCH WHERE "
            cmnd.CommandText = cmnd.CommandText + " StructureCCH_Administratif.Num_Structure = StructureCCH.Num_Structure "
            cmnd.CommandText = cmnd.CommandText + " AND Siren=?"
            ' OLE DB binds parameters by position, not by name. AddWithValue calls must follow the
            ' order of '?' in the query. A Nothing Siren is sent as "".
            cmnd.Parameters.AddWithValue("?", If(Siren, ""))
            cmnd.Connection = cnx


            'on ouvre la connexion
            cnx.Open()
            DR = cmnd.ExecuteReader
            ' Only the first row is read. Any value other than exactly "0" or "1" becomes "0",
            ' including a database null, which reads as empty text. The result is always one of
            ' these two.
            If (DR.Read) Then
                resultat = DR("Soumis_Declaration_Annuelle").ToString
                If resultat <> "0" And resultat <> "1" Then
                    resultat = "0"
                End If
            End If
            cmnd = Nothing
            'On ferme le data reader DR et la connexion
            DR.Close()
            DR = Nothing

            cnx.Close()
            cnx = Nothing

            Siren_CCH_Fournisseur = resultat

        Catch ex As Exception
            Call Fonctions.Afficher_Erreur(ex.Message)
            ' This marker ends with a double quote: __NULL__".
            Return "__NULL__" + """"
        End Try
    End Function

    '__________________________________________________________________________________________________
    '' Cette fonction retourne le siret du fournisseur 
    '__________________________________________________________________________________________________
    Public Function Siret_Fournisseur(ByVal Siren As String) As String


        Dim cnx As OleDbConnection
        Dim cmnd As OleDbCommand
        Dim DR As OleDbDataReader
        Dim resultat As String

        Try
            cnx = New OleDbConnection(Parametres._CONNECTION_ + Parametres._DB_PILOTAGE_)
            cmnd = New OleDbCommand()
            ' Stays empty when no 14-character Siret exists for this Siren.
            resultat = ""
            'requete
            cmnd.CommandText = "SELECT Siret FROM "
            cmnd.CommandText = cmnd.CommandText + "(SELECT Fournisseurs.Siret, Fournisseurs.Siren"
            cmnd.CommandText = cmnd.CommandText + " FROM(Fournisseurs)"
            cmnd.CommandText = cmnd.CommandText + " UNION"
            cmnd.CommandText = cmnd.CommandText + " SELECT StructureCCH.Siret, StructureCCH.Siren"
            cmnd.CommandText = cmnd.CommandText + " FROM StructureCCH)"
            ' Rows from both tables are merged, only 14-character Sirets are kept, and GROUP BY
            ' removes duplicates. If one Siren has several distinct Sirets, only the first row
            ' read is used, and the query sets no order.
            cmnd.CommandText = cmnd.CommandText + " WHERE Len(Siret)='14' "
            cmnd.CommandText = cmnd.CommandText + " AND Siren=? GROUP BY Siret"
            cmnd.Parameters.AddWithValue("?", If(Siren, ""))
            cmnd.Connection = cnx


            'on ouvre la connexion
            cnx.Open()
            DR = cmnd.ExecuteReader
            If (DR.Read) Then
                resultat = DR("Siret").ToString
                'dénormalisation du siret
                If Len(resultat) = 14 Then
                    ' Mid is one-based. Example: "12345678900012" becomes "123 456 789 00012",
                    ' grouped as 3+3+3+5 characters.
                    resultat = Mid(resultat, 1, 3) + " " + Mid(resultat, 4, 3) + " " + Mid(resultat, 7, 3) + " " + Mid(resultat, 10, 5)
                End If
            End If
            cmnd = Nothing
            'On ferme le data reader DR et la connexion
            DR.Close()
            DR = Nothing

            cnx.Close()
            cnx = Nothing

            Siret_Fournisseur = resultat

        Catch ex As Exception
            Call Fonctions.Afficher_Erreur(ex.Message)
            Return "__NULL__" + """"
        End Try

    End Function


    '__________________________________________________________________________________________________
    ' Cette procédure charge le tableau des e-mails par siren
    '__________________________________________________________________________________________________
    Public Sub Chargement_Tableau_Email_Fochalbe()

        Dim Ligne As String
        Dim EMail_Fochable As Parametres.SEmail_Fochable

        ' The list is replaced on each call, but only after the file opens. If opening fails, the
        ' previous list stays, or Nothing on the first call, and the later lookup then returns
        ' "__NULL__".
        Try
            'on cree le dataring fs (readonly)
            Dim fs As New FileStream(Parametres.Repertoire_Source_Sage + Parametres.Fichier_bechalbe, FileMode.Open, FileAccess.Read)
            'on cree le streamreader sr (readonly) qui ouvre le flux fs
            Dim sr As New StreamReader(fs, System.Text.Encoding.UTF8) ' lecture en UTF8

            ' Instanciation de la structure email_fochable
            Tab_Email_Fochalbe = New List(Of Parametres.SEmail_Fochable)

            'Lecture du fichier fochalbe
            Do
                'on lit une ligne
                Ligne = sr.ReadLine()
                ' Si c'est nulle, on a fini
                If Ligne Is Nothing Then
                    'on ne traite pas
                Else
                    'on fait des choses avec la ligne
                    EMail_Fochable.E_mail = Recupere_champN(Ligne, 23)
                    ' Zero-based fields: index 23 holds the e-mail and index 2 the Siren. A
                    ' shorter line stores "__NULL__" for the missing field and shows an error. The
                    ' structure is a value type, so Add stores a copy and reusing the variable is
                    ' fine.
                    EMail_Fochable.Siren = Recupere_champN(Ligne, 2)
                    Tab_Email_Fochalbe.Add(EMail_Fochable)
                End If
            Loop Until Ligne Is Nothing

            'on referme le sr et le fs
            sr.Close()
            sr.Dispose()
            fs.Close()
            fs.Dispose()

        Catch ex As System.Exception
            Fonctions.Afficher_Erreur(ex.Message)
        End Try
    End Sub

    '_____________________________________________________________________________________________________________
    ' Cette fonction retourne la valeur du champ passé en argument
    '_____________________________________________________________________________________________________________
    Public Function Recupere_champN(ByVal Ligne As String, ByVal Num_Champ As Integer) As String
        Dim tb() As String
        Try
            tb = Split(Ligne, "%")
            ' Num_Champ is zero-based. An index past the last field is caught and gives
            ' "__NULL__".
            Recupere_champN = tb(Num_Champ)
        Catch ex As Exception
            Fonctions.Afficher_Erreur(ex.Message)
            Return "__NULL__"
        End Try
    End Function

    '_____________________________________________________________________________________________________________
    ' Cette fonction retourne le mail correspondant au siren
    '_____________________________________________________________________________________________________________
    Public Function Recupere_Mail_Siren(ByVal Siren As String) As String

        Dim trouve As Boolean
        Dim compt As Integer
        Dim Mail As String


        Try
            ' Initialisations
            trouve = False
            compt = 0
            Mail = ""

            'On parcours le tableau
            While (Not trouve) And (compt < Tab_Email_Fochalbe.Count)
                ' Linear search where the first match wins. If a Siren appears on several lines,
                ' the earliest line's e-mail is used. No match returns "".
                If Tab_Email_Fochalbe(compt).Siren = Siren Then
                    Mail = Tab_Email_Fochalbe(compt).E_mail
                    trouve = True
                Else
                    compt = compt + 1
                End If
            End While

            'on récupére l'adresse mail
            Return Mail
        Catch ex As Exception
            Fonctions.Afficher_Erreur(ex.Message)
            Return "__NULL__"
        End Try
    End Function

End Module
