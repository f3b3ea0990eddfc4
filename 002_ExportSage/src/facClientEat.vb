Imports System.IO
Imports System.Data.OleDb
Imports Export_Sage.Structures_Client
''' <summary>
''' The EAT client invoice file, counterpart of facPartenaireEat: its TVA and HT lines get the
''' client accounts of FacClient and the VAT type of the invoice's rate.
''' </summary>
Module facClientEat
    ''' <summary>
    ''' Shared by both procedures: Parcourir_Fichier_FacCliEat opens it before its loop and closes
    ''' it after, and Recuperer_Type_TVA_Client runs its query on it, so that function works only
    ''' while the loop is running.
    ''' </summary>
    Dim Con As OleDbConnection
    ''' <summary>
    ''' Copies Fichier_facClientEat line by line into Fichier_facClientEat_Sortie, rewriting fields
    ''' 11 and 12 of TVA and HT lines from the database, then puts the output in place of the input.
    ''' Lines of any other kind in field 8, such as TTC, are copied unchanged.
    ''' </summary>
    Public Sub Parcourir_Fichier_FacCliEat()
        Try
            Dim Stream_Entree As FileStream
            Dim En_Tete As S_Corps_En_Tete
            Dim Ligne_Split() As String
            Dim Compteur_Lignes As Integer
            Dim Ligne_Tempo As String
            Dim Fic_Reader As StreamReader
            Dim Ligne_TVA As S_Ligne_Tx_TVA
            Dim Ligne_HT As S_Ligne_Montant_TVA
            '--- On instancie la connexion ---
            Con = New OleDbConnection(_CONNECTION_ & _DB_COMPTA_)
            Con.Open()
            '--- Ouverture du fichier de sorties comptable ---
            Stream_Entree = New FileStream(Fichier_facClientEat, FileMode.Open, FileAccess.Read)
            Fic_Reader = New StreamReader(Stream_Entree, System.Text.Encoding.UTF8)

            Compteur_Lignes = 0
            Do
                Ligne_Tempo = Fic_Reader.ReadLine
                If Ligne_Tempo IsNot Nothing Then
                    Ligne_Split = Split(Ligne_Tempo, ";")
                    ' Reset on each line so that no header field of the previous line carries
                    ' over.
                    En_Tete = Nothing
                    ' Fields 2, 6 and 7 form the header. A line with fewer than nine fields
                    ' throws, and the Catch then ends the whole pass before the input is replaced.
                    En_Tete.Date_Facture = Ligne_Split(2)
                    En_Tete.Num_Fact_Client = Ligne_Split(6)
                    En_Tete.Num_Chantier = Ligne_Split(7)
                    Select Case Ligne_Split(8)
                        Case "TVA"
                            Ligne_TVA = Nothing
                            ' Worked case from the tests: invoice F1 at 20 % gets account 445720
                            ' and type "2" here, and its HT line gets 706100 with type "2".
                            Ligne_TVA.Type_TVA = Recuperer_Type_TVA_Client(En_Tete)
                            Recuperer_Valeurs_Tx_TVA(Ligne_TVA, En_Tete)
                            Ligne_Split(11) = Ligne_TVA.Corps_Pied.Compte_Compta
                            Ligne_Split(12) = Ligne_TVA.Type_TVA
                            Ajouter_Ligne_Fichier(Fichier_facClientEat_Sortie, UnSplit(Ligne_Split, ";"))
                        Case "HT"
                            Ligne_HT = Nothing
                            Recuperer_Valeurs_Mtt_TVA(Ligne_HT, En_Tete)
                            Ligne_Split(11) = Ligne_HT.Corps_Pied.Compte_Compta
                            ' The HT line looks the type up with its own query instead of reusing
                            ' a TVA line's result, so it gets a type even when no TVA line comes
                            ' before it.
                            Ligne_Split(12) = Recuperer_Type_TVA_Client(En_Tete)
                            Ajouter_Ligne_Fichier(Fichier_facClientEat_Sortie, UnSplit(Ligne_Split, ";"))
                        Case Else
                            Ajouter_Ligne_Fichier(Fichier_facClientEat_Sortie, Ligne_Tempo)
                    End Select
                    Compteur_Lignes = Compteur_Lignes + 1
                End If
            Loop Until Ligne_Tempo Is Nothing
            ' An empty input never calls Ajouter_Ligne_Fichier, so the output is created here, and
            ' closed at once, for the Move below to find.
            If Compteur_Lignes = 0 Then
                System.IO.File.Create(Fichier_facClientEat_Sortie).Close()
            End If
            ' The reader still holds Fichier_facClientEat open, so everything is closed before the
            ' Delete.
            Con.Close()
            Con = Nothing
            Fic_Reader.Close()
            Fic_Reader = Nothing
            Stream_Entree.Close()
            Stream_Entree = Nothing
            'On Remplace le fichier "final" par le fichier contenant les traitements EAT
            System.IO.File.Delete(Fichier_facClientEat)
            System.IO.File.Move(Fichier_facClientEat_Sortie, Fichier_facClientEat)
        Catch ex As Exception
            Afficher_Erreur("Parcourir_Fichier_FacCliEat : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Client VAT type of the invoice's rate, as FacClient's codes: 3 for 19,6, 5 for 5,5, 0, 7,
    ''' 10, and 2 for 20. "" when the invoice or the rate is unknown.
    ''' </summary>
    Private Function Recuperer_Type_TVA_Client(ByVal En_Tete As S_Corps_En_Tete) As String
        Dim Commande As OleDbCommand
        Dim Reader_Com As OleDbDataReader
        Dim Type_TVA_Local As String = ""
        Try
            ' The two ? markers are positional, so the parameters must be added in this order:
            ' invoice, then affair.
            Commande = New OleDbCommand("SELECT Taux_TVA FROM Compta_Facture_Client WHERE Num_Facture=? AND Num_Affaire=?", Con)
            ' A header field left Nothing is sent as an empty string.
            Commande.Parameters.AddWithValue("?", If(En_Tete.Num_Fact_Client, ""))
            Commande.Parameters.AddWithValue("?", If(En_Tete.Num_Chantier, ""))
            Reader_Com = Commande.ExecuteReader
            ' Only the first matching row is read. With no row, the result stays empty.
            If Reader_Com.Read Then
                ' Taux_TVA is converted to Double and matched exactly, so 5.5 gives "5" and 20
                ' gives "2". A null rate makes CDbl throw, and the Catch returns an empty result.
                Select Case CDbl(Reader_Com("Taux_TVA"))
                    Case 19.6 : Type_TVA_Local = "3"
                    Case 5.5 : Type_TVA_Local = "5"
                    Case 0 : Type_TVA_Local = "0"
                    Case 7 : Type_TVA_Local = "7"
                    Case 10 : Type_TVA_Local = "10"
                    Case 20 : Type_TVA_Local = "2"
                    Case Else
                        ' An unlisted rate is reported and leaves the type empty for that line.
                        Afficher_Erreur("Type de TVA inconnu pour la TVA à " & Reader_Com("Taux_TVA"))
                End Select
            End If
            Reader_Com.Close()
            Return Type_TVA_Local
        Catch ex As Exception
            Afficher_Erreur("Recuperer_Type_TVA_Client : " & ex.Message)
            Return ""
        End Try
    End Function
End Module
