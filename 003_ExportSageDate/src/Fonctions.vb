Imports System.Data.OleDb
Imports System.IO

Module Fonctions

    ' Videer un fichier texte, pour le nettoyer
    Public Sub Vider_Log(ByVal Nom_Fichier As String, ByVal Texte As String)
        Try
            ' A log that does not exist yet has nothing to trim; the next write creates it.
            If Dir(Nom_Fichier) = "" Then Return
            ' Vérifier que le fichier ne contient pas plus de 1 Mo
            Dim Fichier As New StreamReader(Nom_Fichier)
            Dim Donnees_Log As String
            Dim Sr As StreamWriter
            Donnees_Log = Fichier.ReadToEnd
            ' Files of 1048576 characters or fewer are left as they are.
            If Donnees_Log.Length > 1048576 Then
                ' Vider le fichier log
                If Microsoft.VisualBasic.Right(Donnees_Log, 2) = vbCrLf Then
                    Donnees_Log = Microsoft.VisualBasic.Left(Donnees_Log, Len(Donnees_Log) - 2)
                End If
                ' Keeps dropping the oldest line until (message + log length) times 8 is at most
                ' 1048576, which is about 131072 characters in all.
                While (Len(Texte) + Len(Donnees_Log)) * 8 > 1048576
                    ' Searching from position 2 skips a leading LF, so each pass cuts one line and
                    ' the kept text starts at the next LF, which ends a line on both systems.
                    Donnees_Log = Microsoft.VisualBasic.Mid(Donnees_Log, InStr(2, Donnees_Log, vbLf))
                End While
                ' The reader must be closed before the file can be deleted and recreated.
                Fichier.Close()
                File.Delete(Nom_Fichier)
                Sr = File.CreateText(Nom_Fichier)
                Sr.Write(Donnees_Log.ToArray, 0, Len(Donnees_Log))
                Sr.Dispose()
                Sr.Close()
            End If
            Fichier.Close()
        Catch ex As Exception
            MsgBox("Vider_Log : " & ex.Message)
        End Try
    End Sub

    ' Permettre d'ajouter une ligne à un fichier texte
    Public Sub Ajouter_Ligne_Fichier(ByVal Nom_Fichier As String, ByVal Texte As String)
        Try
            Dim f As New FileStream(Nom_Fichier, FileMode.OpenOrCreate, FileAccess.Write)
            Dim s As New StreamWriter(f)
            ' OpenOrCreate starts writing at offset 0, so moving to the end makes the write an
            ' append.
            f.Position = f.Length
            s.WriteLine(Texte)
            s.Dispose()
            s.Close()
            s = Nothing
            f.Dispose()
            f.Close()
            f = Nothing
        Catch
            MsgBox(Err.Description)
        End Try
    End Sub

    ' Récupérer les données analytiques des chantiers
    Public Function Recuperer_Axe2(ByVal Num_Chantier As String) As String
        Try
            Dim Connexion As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=C:\Bases\BDD_Compta.mdb")
            Dim Comm As New OleDbCommand
            Dim Lecteur As OleDbDataReader
            Dim Ligne_Axe2 As String = ""
            ' Préparer la commande
            Comm.CommandText = "SELECT Num_Region, Type_Travaux_Habitat, RefCom, RefOpe, Type_Affaire "
            Comm.CommandText += "FROM Compta_Affaire WHERE Num_Affaire=?"
            ' OLE DB binds ? by position, not by name, and a Nothing chantier is sent as an empty
            ' string.
            Comm.Parameters.AddWithValue("@Num_Affaire", If(Num_Chantier, ""))
            Comm.Connection = Connexion
            ' Ouvrir la connexion
            Connexion.Open()
            ' Lancer la requête
            Lecteur = Comm.ExecuteReader
            ' With no matching affaire the result is an empty string, and on any error it is
            ' Nothing.
            If Lecteur.Read Then
                If Not IsDBNull(Lecteur.Item("Num_Region")) Then
                    Ligne_Axe2 = Region_Axe2(Lecteur.Item("Num_Region")) & ";"
                Else
                    Afficher_Erreur("Région absente sur le chantier " & Num_Chantier)
                    ' The empty region field keeps the other columns in place:
                    ' region;travaux;chantier;RefOpe.
                    Ligne_Axe2 = ";"
                End If
                Ligne_Axe2 += Type_Travaux_Axe2(Lecteur.Item("Type_Travaux_Habitat") & "")
                Ligne_Axe2 += ";" & Num_Chantier & ";"
                Ligne_Axe2 &= Lecteur.Item("RefOpe")
            End If
            ' Fermer la communication
            Comm = Nothing
            Lecteur.Close()
            Lecteur = Nothing
            Connexion.Close()
            Connexion = Nothing
            Recuperer_Axe2 = Ligne_Axe2
        Catch ex As Exception
            Afficher_Erreur("Recuperer_Axe2 : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ' Table de correspondance des codes travaux pour les codes de l'axe 2 (type d'opération)
    Public Function Type_Travaux_Axe2(ByVal Tra As String) As String
        Dim i As Integer
        Dim Trouve As Boolean
        Trouve = False
        i = 0
        ' With no match, i ends at the row count and the result is an empty field.
        While Not Trouve And i < TB_Travaux.GetLength(0)
            If TB_Travaux(i, 0) = Tra Then
                Trouve = True
            Else
                i = i + 1
            End If
        End While
        Type_Travaux_Axe2 = If(Trouve, TB_Travaux(i, 1), "")
    End Function

    ' Table de correspondance des régions pour les codes de l'axe 2 (région)
    Public Function Region_Axe2(ByVal Reg As String) As String
        Dim i As Integer
        Dim Trouve As Boolean
        Trouve = False
        i = 0
        While Not Trouve And i < TB_Region.GetLength(0)
            If TB_Region(i, 0) = Reg Then
                Trouve = True
            Else
                i = i + 1
            End If
        End While
        Region_Axe2 = If(Trouve, TB_Region(i, 1), "")
    End Function

    ' Gérer l'affichage des erreurs
    Public Sub Afficher_Erreur(ByVal Message As String)
        ' Trimming first lets the size check count the message about to be added.
        Vider_Log("C:\Bases\Sage_SAV\Export_Sage_Date.log", Now & " : " & Message)
        Ajouter_Ligne_Fichier("C:\Bases\Sage_SAV\Export_Sage_Date.log", Now & " : " & Message)
    End Sub

End Module
