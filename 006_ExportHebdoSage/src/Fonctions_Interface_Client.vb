Imports System.Data.Odbc
Imports System.Data.OleDb

''' <summary>
''' Groups three helpers for the client export: reading one client row from the pilotage database
''' into an S_Client, writing that structure as one delimited line to the weekly client output file,
''' and counting a client number in MSYS_INTER_SAGE.
''' </summary>
Module Fonctions_Interface_Client

''' <summary>
''' Column order is fixed: 16 fields joined by Separateur, with no separator after the last one.
''' </summary>
Public Sub Ecrire_Ligne_Client(ByVal Client As Structure_Interface_Client.S_Client)
    ' Any failure while building or appending is only logged, so that client's line is simply
    ' absent from the output file.
    Try
     Dim Ligne As String

     Ligne = Client.Num_Client & Paramètres.Separateur
     Ligne = Ligne & Client.Civilite & Paramètres.Separateur
     Ligne = Ligne & Client.Nom & Paramètres.Separateur
     Ligne = Ligne & Client.Prenom & Paramètres.Separateur
     Ligne = Ligne & Client.Complement_Nom & Paramètres.Separateur
     Ligne = Ligne & Client.Complement_Voie & Paramètres.Separateur
     Ligne = Ligne & Client.Voie & Paramètres.Separateur
     Ligne = Ligne & Client.Localite & Paramètres.Separateur
     Ligne = Ligne & Client.CP & Paramètres.Separateur
     Ligne = Ligne & Client.Ville & Paramètres.Separateur
     Ligne = Ligne & Client.Pays & Paramètres.Separateur
     Ligne = Ligne & Client.Date_Maj & Paramètres.Separateur
     Ligne = Ligne & Client.Tel_Dom & Paramètres.Separateur
     Ligne = Ligne & Client.Tel_Pro & Paramètres.Separateur
     Ligne = Ligne & Client.Tel_GSM & Paramètres.Separateur
     ' With 16 fields this gives exactly 15 separators; a field that itself contains Separateur
     ' would shift every later column.
     Ligne = Ligne & Client.Email_Administratif

     ' Output path comes from Paramètres, so every call appends to the same file.
     Ajouter_Ligne_Fichier(Paramètres.Fichier_Hebdo_Client_Sortie, Ligne)
    Catch ex As System.Exception
        Afficher_Erreur(ex.Message)
    End Try
End Sub

Public Sub Traitement_Client_Pilotage(ByVal dr As OleDbDataReader, ByRef Cl As Structure_Interface_Client.S_Client)
    ' Cl is ByRef and fields are assigned in column order, so an exception partway, say at Ville,
    ' leaves Num_Client through CP holding this row's values and Ville through Email_Administratif
    ' holding whatever the caller passed in.
    Try
        ' Unlike the other columns, Num_Client has no DBNull test; a null here raises, gets
        ' logged, and leaves every other field of Cl as it was.
        Cl.Num_Client = dr("Num_Client")

        If (IsDBNull(dr("Civilite"))) Then
            ' Null columns are written as empty text so the line keeps its column count.
            Cl.Civilite = ""
        Else
            Cl.Civilite = dr("Civilite")
        End If

        If (IsDBNull(dr("Nom"))) Then
            Cl.Nom = ""
        Else
            Cl.Nom = dr("Nom")
        End If

        If (IsDBNull(dr("Prenom"))) Then
            Cl.Prenom = ""
        Else
            Cl.Prenom = dr("Prenom")
        End If

        If (IsDBNull(dr("Complement_Nom"))) Then
            Cl.Complement_Nom = ""
        Else
            Cl.Complement_Nom = dr("Complement_Nom")
        End If

        If (IsDBNull(dr("Complement_Voie"))) Then
            Cl.Complement_Voie = ""
        Else
            Cl.Complement_Voie = dr("Complement_Voie")
        End If

        If (IsDBNull(dr("Voie"))) Then
            Cl.Voie = ""
        Else
            Cl.Voie = dr("Voie")
        End If

        If (IsDBNull(dr("Localite"))) Then
            Cl.Localite = ""
        Else
            Cl.Localite = dr("Localite")
        End If

        If (IsDBNull(dr("CP"))) Then
            Cl.CP = ""
        Else
            Cl.CP = dr("CP")
        End If

        If (IsDBNull(dr("Ville"))) Then
            Cl.Ville = ""
        Else
            Cl.Ville = dr("Ville")
        End If

        If (IsDBNull(dr("Pays"))) Then
            Cl.Pays = ""
        Else
            Cl.Pays = dr("Pays")
        End If

        ' The column is read as Date_MAJ and stored in Date_Maj; Visual Basic names are
        ' case-insensitive, so the field matches whatever case the column uses.
        If (IsDBNull(dr("Date_MAJ"))) Then
            Cl.Date_Maj = ""
        Else
            Cl.Date_Maj = dr("Date_MAJ")
        End If

        If (IsDBNull(dr("Tel_Dom"))) Then
            Cl.Tel_Dom = ""
        Else
            Cl.Tel_Dom = dr("Tel_Dom")
        End If

        If (IsDBNull(dr("Tel_Pro"))) Then
            Cl.Tel_Pro = ""
        Else
            Cl.Tel_Pro = dr("Tel_Pro")
        End If

        If (IsDBNull(dr("Tel_GSM"))) Then
            Cl.Tel_GSM = ""
        Else
            Cl.Tel_GSM = dr("Tel_GSM")
        End If

        If (IsDBNull(dr("Email_Administratif"))) Then
            Cl.Email_Administratif = ""
        Else
            Cl.Email_Administratif = dr("Email_Administratif")
        End If
    Catch ex As System.Exception
        Afficher_Erreur(ex.Message)
    End Try
End Sub

Public Function Est_Present_Client_Pilotage(ByVal Num_Client As String) As Boolean
    Try
        ' The connection string is the two Paramètres values concatenated with nothing between
        ' them, so any delimiter must already be in one of them.
        Dim cn As New OleDbConnection(Paramètres._CONNECTION_ & Paramètres._DB_PILOTAGE_)
        Dim dr As OleDbDataReader
        Dim cmd As OleDbCommand
        Dim SQL As String
        Dim Present As Boolean = False

        ' COUNT without GROUP BY yields one row even when nothing matches, with Nb = 0 in that
        ' case.
        SQL = "SELECT COUNT(Num_Client) as Nb" & _
              " FROM MSYS_INTER_SAGE " & _
              " WHERE Num_Client=?;"

        cn.Open()
        cmd = New OleDbCommand(SQL, cn)
        ' OLE DB binds "?" by position, not by name, so parameters must be added in placeholder
        ' order.
        cmd.Parameters.AddWithValue("@Num_Client", Num_Client)

        dr = cmd.ExecuteReader()
        If (dr.Read()) Then
            ' True only when no row in MSYS_INTER_SAGE carries this number.
            If (dr("Nb") = 0) Then
                Present = True
            End If
        Else
            ' No result row gets logged and leaves the return value False.
            Afficher_Erreur("Erreur durant la recherche du client " & Num_Client)
        End If

        ' Reader is closed before the connection, since an open reader keeps the connection busy.
        dr.Close()
        dr = Nothing

        cmd = Nothing

        cn.Close()
        cn = Nothing

        Return Present

    Catch ex As System.Exception
        ' After logging, control leaves the Function without a Return, so the caller gets the
        ' Boolean default False, the same result as when the client is found.
        Afficher_Erreur(ex.Message)
    End Try
End Function
End Module
