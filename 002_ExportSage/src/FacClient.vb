' Turns a fixed-width customer invoice file into accounting entry lines: each input line becomes
' one header entry with the amount including tax, plus one VAT line and one analytic amount line
' for each VAT block it holds. Parcourir_Fichier_FacClient reads the lines,
' Eclater_Donnees_FacClient_Fixe cuts each one into an S_Lignes_Globales, and
' Ecrire_Fichier_FClient writes it out. The Recuperer_Valeurs_* routines fill in accounts, entry
' sides and the invoice or credit-note type by querying Compta_Facture_Client on the invoice and
' site numbers, each opening and closing its own connection. The module-level counters are reset
' for each file, and the count of written lines decides whether an empty output file is created.
' Every routine catches its exceptions and reports them through Afficher_Erreur instead of passing
' them up.
Imports System.IO
Imports Export_Sage.Structures_Client

Module FacClient
   ''' <summary>
   ''' Parcourir les données du fichier des factures client et créer le fichier FC
   ''' </summary>
   ''' <param name="Nom_Fichier">Fichier en entrée pour créer le fichier des factures client</param>
   Public Sub Parcourir_Fichier_FacClient(ByVal Nom_Fichier As String)
      Try

         ' The input is opened read-only and decoded as UTF-8; the reader is closed before the
         ' underlying stream at the end.
         Dim fic As FileStream = New FileStream(Nom_Fichier, FileMode.Open, FileAccess.Read)
         Dim lecteur As StreamReader = New StreamReader(fic, System.Text.Encoding.UTF8)
         Dim Lignes As S_Lignes_Globales
         Dim laDerniereLigne As String
         Dim ligne As String
         ' The counters restart at zero for each file; nb_ligne_cli_ecrites is raised by
         ' Ecrire_Fichier_FClient and checked after the loop.
         nb_ligne_cli_ecrites = 0
         nb_lignes_cli_lues = 0
         nb_lignes_cli_traitees = 0
         ' Because the previous-line memory starts as "", a blank first line counts as a repeat
         ' and is skipped.
         laDerniereLigne = ""
         Do
            ligne = lecteur.ReadLine()
            ' A line identical to the one just before it is skipped, so back-to-back duplicate
            ' invoice lines give one entry; duplicates that are not adjacent are still processed.
            ' The Nothing test covers the final pass, since the body runs once more at end of
            ' file.
            If ligne Is Nothing Or laDerniereLigne = ligne Then
            Else
               ' récupère chacune des colonnes dans une structure
               nb_lignes_cli_lues += 1
               ' Each line is cut with the fixed-column layout, then written at once, so invoices
               ' come out in input order.
               Lignes = Eclater_Donnees_FacClient_Fixe(ligne)
               nb_lignes_cli_traitees += 1
               Ecrire_Fichier_FClient(Lignes)
            End If
            ' Stored even when the line was skipped, so a run of three equal lines still yields
            ' only one entry.
            laDerniereLigne = ligne
         Loop While ligne IsNot Nothing

         ' If no line at all was written, an empty output file is still created so that the file
         ' exists.
         If nb_ligne_cli_ecrites = 0 Then
            File.Create(Fichier_Fact_Client_Sortie).Close()
         End If
         lecteur.Close()
         lecteur = Nothing
         fic.Close()
         fic = Nothing

      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Parcourir les valeurs de la ligne pour remplir la structure FacClient
   ''' </summary>
   ''' <param name="ligne">Ligne en cours à parser</param>
   Public Function Eclater_Donnees_FacClient(ByVal ligne As String) As S_Lignes_Globales
      ' Handles a tab-separated line: field 1 holds the header at fixed positions, field 2 the
      ' amount including tax, field 3 the currency, field 4 is ignored, and from field 5 on the
      ' VAT detail comes in groups of five (type, rate, VAT, net, gross), with i giving the
      ' position within the group.
      Try
         Dim ligneFacClient As S_Lignes_Globales
         Dim nb_tva_0 As Integer
         Dim valeur As String
         Dim i, j As Integer
         Dim continueDansLigne As Boolean
         Dim val_temp As String
         Dim ligneTVATemp As S_Ligne_Tx_TVA
         Dim ligneMontTVATemp As S_Ligne_Montant_TVA

         ligneTVATemp = New S_Ligne_Tx_TVA
         ligneMontTVATemp = New S_Ligne_Montant_TVA
         ligneFacClient = New S_Lignes_Globales
         j = 1
         nb_tva_0 = 0
         i = 0
         valeur = ligne
         continueDansLigne = False
         ligneFacClient.Lignes_Tx_TVA = New List(Of S_Ligne_Tx_TVA)
         ligneFacClient.Lignes_Mtt_TVA = New List(Of S_Ligne_Montant_TVA)
         val_temp = ""
         ' The loop goes on while text remains and the previous pass still found a tab; once no
         ' tab is left, continueDansLigne ends it after that pass, and Case Else ignores that last
         ' pass.
         Do While Len(valeur) > 0 And continueDansLigne = False
            If InStr(valeur, vbTab) = 0 Then
               continueDansLigne = True
            Else
               val_temp = Mid(valeur, 1, (InStr(valeur, vbTab) - 1))
            End If

            Select Case j
               Case 1 'entete de la facture
                  ligneFacClient.Ligne_Fac.Corps_En_Tete.Num_Fact_Client = Mid(val_temp, 1, 9)
                  ligneFacClient.Ligne_Fac.Corps_En_Tete.EnTete1 = Mid(val_temp, 10, 8)
                  ligneFacClient.Ligne_Fac.Corps_En_Tete.Num_Chantier = Mid(val_temp, 18, 7)
                  ligneFacClient.Ligne_Fac.Corps_En_Tete.Date_Facture = Mid(val_temp, 26, 10)
                  ligneFacClient.Ligne_Fac.Corps_En_Tete.EnTete2 = Mid(val_temp, 36, 45)
                  ' Called only after the invoice and site numbers are set, because
                  ' Recuperer_Valeurs_Facture queries on both.
                  Recuperer_Valeurs_Facture(ligneFacClient.Ligne_Fac)
                  ligneFacClient.Ligne_Fac.Corps_Pied.Type_Ecriture = _X_
                  ligneFacClient.Ligne_Fac.Corps_Pied.Axe2 = ";;;"

               Case 2 'montant TTC
                  ligneFacClient.Ligne_Fac.Montant_TTC = FormatNumber(Trim(val_temp), , , , False)

               Case 3 'devise
                  ligneFacClient.Ligne_Fac.Corps_En_Tete.Devise = val_temp

               Case 4 'code TVA $5PP
                  ' le code tva n'est plus utilisé

               Case Else
                  'detail TVA
                  If val_temp <> vbTab And val_temp <> "0,00" And val_temp <> "" And continueDansLigne = False Then

                     ' Warns when two VAT pairs are already stored; it fires again on every later
                     ' non-empty detail field.
                     If ligneFacClient.Lignes_Mtt_TVA.Count = 2 Then
                        Afficher_Erreur("Attention D3E possible sur la facture " & ligneFacClient.Ligne_Fac.Corps_En_Tete.Num_Fact_Client)
                     End If
                     Select Case i
                        Case 0 'type TVA
                           ' Types other than 5 and 3 are reported but still stored.
                           If val_temp <> "5" And val_temp <> "3" Then
                              Afficher_Erreur("Type de TVA inconnu : " & val_temp)
                           End If
                           ligneTVATemp.Type_TVA = val_temp
                           i += 1
                        Case 1 'taux TVA
                           ligneTVATemp.Taux_TVA = val_temp
                           i += 1
                        Case 2 'montant TVA
                           ligneTVATemp.Montant_TVA = FormatNumber(Trim(val_temp), , , , False)

                           i += 1
                        Case 3 'montant HT
                           ligneMontTVATemp.Montant_HT = FormatNumber(Trim(val_temp), , , , False)
                           i += 1
                        Case 4 'montant TTC
                           ligneMontTVATemp.Montant_TTC = FormatNumber(Trim(val_temp), , , , False)
                           ' Back to 0 so that the next non-empty field starts a new group of
                           ' five.
                           i = 0
                           nb_tva_0 += 1

                           If nb_tva_0 <> 0 Then
                              ' The invoice header is passed in so that both detail lines carry it
                              ' and look up the same invoice row.
                              Recuperer_Valeurs_Tx_TVA(ligneTVATemp, ligneFacClient.Ligne_Fac.Corps_En_Tete)
                              Recuperer_Valeurs_Mtt_TVA(ligneMontTVATemp, ligneFacClient.Ligne_Fac.Corps_En_Tete)
                              ligneFacClient.Ligne_Fac.Corps_Pied.Type_Ecriture = ligneTVATemp.Corps_Pied.Type_Ecriture
                              ligneFacClient.Ligne_Fac.Corps_Pied.Sens_Ecriture = ligneTVATemp.Corps_Pied.Sens_Ecriture

                              ligneFacClient.Lignes_Tx_TVA.Add(ligneTVATemp)
                              ligneFacClient.Lignes_Mtt_TVA.Add(ligneMontTVATemp)
                           End If
                     End Select
                  End If
            End Select
            j += 1
            ' Len + 2 drops the field and its tab because Mid is 1-based; with val_temp "12,50" (5
            ' characters), the rest starts at position 7.
            valeur = Mid(valeur, Len(val_temp) + 2)
         Loop
         ' On an exception the Catch falls through, and the function returns the default
         ' S_Lignes_Globales.
         Return ligneFacClient
      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Function
   ''' <summary>
   ''' Parcourir les données du fichier et créer le fichier
   ''' </summary>
   ''' <param name="ligne">Ligne en cours de traitement</param>
   Public Function Eclater_Donnees_FacClient_Fixe(ByVal ligne As String) As S_Lignes_Globales
      Try
         Dim ligneFacClient As S_Lignes_Globales
         Dim ligneTVATemp As S_Ligne_Tx_TVA
         Dim ligneMontTVATemp As S_Ligne_Montant_TVA
         Dim cmd As OleDb.OleDbCommand
         Dim con As OleDb.OleDbConnection
         Dim dtr As OleDb.OleDbDataReader
         Dim nb_tva_0 As Integer
         Dim valeur As String
         Dim i, j As Integer
         Dim continueDansLigne As Boolean
         Dim typTVATemp, requeteBase As String

         ' One connection serves every VAT block; it is opened and closed again for each block
         ' read.
         con = New OleDb.OleDbConnection(_CONNECTION_ & _DB_COMPTA_)

         ligneTVATemp = New S_Ligne_Tx_TVA
         ligneMontTVATemp = New S_Ligne_Montant_TVA
         ligneFacClient = New S_Lignes_Globales
         j = 1
         nb_tva_0 = 0
         i = 0
         valeur = ligne
         continueDansLigne = False
         ligneFacClient.Lignes_Tx_TVA = New List(Of S_Ligne_Tx_TVA)
         ligneFacClient.Lignes_Mtt_TVA = New List(Of S_Ligne_Montant_TVA)

         ' récupère l'entete de la facture
         ligneFacClient.Ligne_Fac.Corps_En_Tete.Num_Fact_Client = Mid(ligne, 1, 9)
         ' Header columns: invoice number 1–9, then 10–17, site 18–24, date 26–35 (column 25 is
         ' not read), then 36–65.
         ligneFacClient.Ligne_Fac.Corps_En_Tete.EnTete1 = Mid(ligne, 10, 8)
         ligneFacClient.Ligne_Fac.Corps_En_Tete.Num_Chantier = Mid(ligne, 18, 7)
         ligneFacClient.Ligne_Fac.Corps_En_Tete.Date_Facture = Mid(ligne, 26, 10)
         ligneFacClient.Ligne_Fac.Corps_En_Tete.EnTete2 = Mid(ligne, 36, 30)
         ' Runs after the invoice and site numbers are filled, since its query uses them.
         Recuperer_Valeurs_Facture(ligneFacClient.Ligne_Fac)
         ligneFacClient.Ligne_Fac.Corps_Pied.Type_Ecriture = _GENERAL_
         ligneFacClient.Ligne_Fac.Corps_Pied.Axe2 = ";;;"
         ' Amount including tax is at columns 81–92 and currency at 93–95; columns 96–100 are not
         ' read.
         ligneFacClient.Ligne_Fac.Montant_TTC = FormatNumber(Trim(Mid(ligne, 81, 12)), , , , False)
         ligneFacClient.Ligne_Fac.Corps_En_Tete.Devise = Mid(ligne, 93, 3)

         ' on boucle 4 fois maximum sur les lignes tva
         Do While Mid(ligne, 101 + i * 42, 1) <> "" And i < 4
            typTVATemp = Mid(ligne, 101 + i * 42, 1)
            ' A blank type marks an empty block; it is skipped, but i still advances, so later
            ' blocks are read at their own offsets.
            If typTVATemp <> " " Then
               If typTVATemp <> "5" And typTVATemp <> "3" And typTVATemp <> "0" And typTVATemp <> "4" And typTVATemp <> "2" And typTVATemp <> "10" And typTVATemp <> "7" And typTVATemp <> "6" Then
                  ' An unknown type is reported but still processed; Recuperer_Valeurs_Tx_TVA then
                  ' falls back to the zero-rate account for it.
                  Afficher_Erreur("Type de TVA inconnu : " & typTVATemp)
               End If
               ' The input codes are remapped to those Recuperer_Valeurs_Tx_TVA knows: 4 becomes
               ' 0, 7 becomes 2 and 6 becomes 10.
               If typTVATemp = "4" Then
                  typTVATemp = "0"
               End If
               ' 7,00, 2,00, 10pp
               If typTVATemp = "7" Then
                  typTVATemp = "2"
               End If
               If typTVATemp = "6" Then
                  typTVATemp = "10"
               End If
               ' Checked after the remapping, so a rate of "7,00" gives type 7 whatever code came
               ' in, for example an input type 3.
               If Trim(Mid(ligne, 102 + i * 42, 5)) = "7,00" Then
                  typTVATemp = "7"
               End If

               ligneTVATemp.Type_TVA = typTVATemp
               ligneTVATemp.Taux_TVA = Mid(ligne, 102 + i * 42, 5)
               ligneTVATemp.Montant_TVA = FormatNumber(Trim(Mid(ligne, 107 + i * 42, 12)), , , , False)

               ligneMontTVATemp.Montant_HT = FormatNumber(Trim(Mid(ligne, 119 + i * 42, 12)), , , , False)
               ligneMontTVATemp.Montant_TTC = FormatNumber(Trim(Mid(ligne, 131 + i * 42, 12)), , , , False)

               ' The VAT line is filled first and the amount line second; each runs its own
               ' queries against the same invoice header.
               Recuperer_Valeurs_Tx_TVA(ligneTVATemp, ligneFacClient.Ligne_Fac.Corps_En_Tete)
               Recuperer_Valeurs_Mtt_TVA(ligneMontTVATemp, ligneFacClient.Ligne_Fac.Corps_En_Tete)

               ' Done after the remapping and after the lookups, so the amount line carries the
               ' final code.
               ligneMontTVATemp.Type_TVA = ligneTVATemp.Type_TVA

               ' The header takes the entry type of the VAT line, which Recuperer_Valeurs_Tx_TVA
               ' sets to _GENERAL_.
               ligneFacClient.Ligne_Fac.Corps_Pied.Type_Ecriture = ligneTVATemp.Corps_Pied.Type_Ecriture

               ' renseigner l'avoir / facture
               requeteBase = "SELECT Avoir FROM Compta_Facture_Client WHERE Num_Facture=?"
               ' Unlike the other lookups, this one also filters on the rate: " 5,50" becomes
               ' "5.50" and then 5.5 through Val.
               requeteBase = requeteBase & " AND Num_Affaire=? AND Taux_TVA=?"
               con.Open()
               cmd = New OleDb.OleDbCommand(requeteBase, con)
               cmd.Parameters.AddWithValue("@Num_Facture", ligneMontTVATemp.Corps_En_Tete.Num_Fact_Client)
               cmd.Parameters.AddWithValue("@Num_Affaire", ligneMontTVATemp.Corps_En_Tete.Num_Chantier)
               cmd.Parameters.AddWithValue("@Taux_TVA", Val(Replace(ligneTVATemp.Taux_TVA, ",", ".")))
               dtr = cmd.ExecuteReader()
               ' The header goes on the side opposite to its VAT lines: with Avoir "0" the header
               ' is a debit while the VAT and amount lines are credits. If no row matches this
               ' rate, the side set by an earlier block stays, and the last matching block wins.
               If dtr.Read Then
                  If dtr.Item("Avoir") = "0" Then
                     ligneFacClient.Ligne_Fac.Corps_Pied.Sens_Ecriture = _DEBIT_
                     ligneFacClient.Ligne_Fac.Corps_Pied.Type_Facture = _FACTURE_C
                  Else
                     ligneFacClient.Ligne_Fac.Corps_Pied.Sens_Ecriture = _CREDIT_
                     ligneFacClient.Ligne_Fac.Corps_Pied.Type_Facture = _AVOIR_C
                  End If
               End If
               cmd = Nothing
               dtr.Close()
               dtr = Nothing
               con.Close()
               ' Both lines are added together, so index k in each list belongs to the same block.
               ligneFacClient.Lignes_Tx_TVA.Add(ligneTVATemp)
               ligneFacClient.Lignes_Mtt_TVA.Add(ligneMontTVATemp)
            End If
            ' After the loop, i is the index of the first block not read, for example 4 when four
            ' blocks were handled.
            i += 1

         Loop
         con = Nothing
         ' si une ligne tva est existante, on génère un fichier d'erreur car il s'agit d'une d3e
         typTVATemp = Mid(ligne, 101 + i * 42, 1)
         ' A line that ends after its last block gives "" here, which is no block either.
         If Trim(typTVATemp) <> "" Then
            ' The extra block is reported, yet it is still turned into a VAT line and an amount
            ' line below.
            Afficher_Erreur("CLIENT : D3E Détectée!!! : " & typTVATemp)
            ' The amounts are read at the extra block i. Type_TVA keeps the value from the last
            ' block read.
            ligneTVATemp.Taux_TVA = Mid(ligne, 102 + i * 42, 5)
            ligneTVATemp.Montant_TVA = FormatNumber(Trim(Mid(ligne, 107 + i * 42, 12)), , , , False)
            ligneMontTVATemp.Montant_HT = FormatNumber(Trim(Mid(ligne, 119 + i * 42, 12)), , , , False)
            ligneMontTVATemp.Montant_TTC = FormatNumber(Trim(Mid(ligne, 131 + i * 42, 12)), , , , False)
            Recuperer_Valeurs_Tx_TVA(ligneTVATemp, ligneFacClient.Ligne_Fac.Corps_En_Tete)
            Recuperer_Valeurs_Mtt_TVA(ligneMontTVATemp, ligneFacClient.Ligne_Fac.Corps_En_Tete)
            ligneFacClient.Ligne_Fac.Corps_Pied.Type_Ecriture = ligneTVATemp.Corps_Pied.Type_Ecriture
            ' The header takes the side opposite to the VAT line's, as in the loop above.
            ligneFacClient.Ligne_Fac.Corps_Pied.Sens_Ecriture = If(ligneTVATemp.Corps_Pied.Sens_Ecriture = _DEBIT_, _CREDIT_, _DEBIT_)
            ligneFacClient.Lignes_Tx_TVA.Add(ligneTVATemp)
            ligneFacClient.Lignes_Mtt_TVA.Add(ligneMontTVATemp)
         End If

         ' On an exception the Catch falls through, and the default S_Lignes_Globales is returned.
         Return ligneFacClient
      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Sets the header account from the invoice's Type_Facture: W and S each have their own account.
   ''' For P, a null label or "Dédommagement" gives the D account and "Pénalité" gives the P
   ''' account. Any other type or label, or a missing row, leaves Compte_Compta unchanged; ByRef
   ''' writes straight into the caller's structure.
   ''' </summary>
   Public Sub Recuperer_Valeurs_Facture(ByRef val As S_Ligne_Facture)
      Try
         Dim cmd As OleDb.OleDbCommand
         Dim con As OleDb.OleDbConnection
         Dim dtr As OleDb.OleDbDataReader
         Dim requete As String

         con = New OleDb.OleDbConnection(_CONNECTION_ & _DB_COMPTA_)

         ' récupération du numéro de compte
         requete = "SELECT Type_Facture, Libelle_Facture FROM Compta_Facture_Client WHERE Num_Facture=?"
         requete = requete & " AND Num_Affaire=?"
         con.Open()
         cmd = New OleDb.OleDbCommand(requete, con)
         cmd.Parameters.AddWithValue("@Num_Facture", val.Corps_En_Tete.Num_Fact_Client)
         cmd.Parameters.AddWithValue("@Num_Affaire", val.Corps_En_Tete.Num_Chantier)
         dtr = cmd.ExecuteReader()

         ' Only the first matching row is used.
         If dtr.Read Then
            Select Case dtr.Item("Type_Facture")
               Case "W"
                  val.Corps_Pied.Compte_Compta = _COMPTE_TTC_W_
               Case "S"
                  val.Corps_Pied.Compte_Compta = _COMPTE_TTC_S_
               Case "P"
                  If IsDBNull(dtr.Item("Libelle_Facture")) Then
                     val.Corps_Pied.Compte_Compta = _COMPTE_TTC_D_
                  Else
                     Select Case dtr.Item("Libelle_Facture")
                        Case "Dédommagement"
                           val.Corps_Pied.Compte_Compta = _COMPTE_TTC_D_
                        Case "Pénalité"
                           val.Corps_Pied.Compte_Compta = _COMPTE_TTC_P_
                     End Select
                  End If
            End Select
         End If
         cmd = Nothing
         dtr.Close()
         dtr = Nothing
         con.Close()
         con = Nothing
      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Sub

   ''' <summary>
   '''  Affecter les valeurs correspondant à la structure ligne de tva
   ''' </summary>
   ''' <param name="val">Structure de type S_Ligne_Tx_TVA passer par référence</param>
   Public Sub Recuperer_Valeurs_Tx_TVA(ByRef val As S_Ligne_Tx_TVA, ByVal val2 As S_Corps_En_Tete)
      Try
         Dim cmd As OleDb.OleDbCommand
         Dim con As OleDb.OleDbConnection
         Dim dtr As OleDb.OleDbDataReader
         Dim requete As String

         con = New OleDb.OleDbConnection(_CONNECTION_ & _DB_COMPTA_)

         ' The VAT line carries the invoice header so it can be written with the same reference
         ' fields.
         val.Corps_En_Tete = val2 ' concerve la meme valeur

         ' Each known type code has its own VAT account; any other code is reported and booked on
         ' the zero-rate account.
         Select Case val.Type_TVA
            Case "7"
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA7_
            Case "5"
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA55_
            Case "3"
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA196_
            Case "0"
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA0_
            Case "10"
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA10_
            Case "2"
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA20_
            Case Else
               Afficher_Erreur("Un taux de TVA non connu a été trouvé sur la facture : " & val2.Num_Fact_Client)
               val.Corps_Pied.Compte_Compta = _COMPTE_TVA0_
         End Select

         val.Corps_Pied.Type_Ecriture = _GENERAL_

         ' récupération du sens_ecriture
         requete = "SELECT Avoir FROM Compta_Facture_Client WHERE Num_Facture=?"
         requete = requete & " AND Num_Affaire=?"
         con.Open()
         cmd = New OleDb.OleDbCommand(requete, con)
         cmd.Parameters.AddWithValue("@Num_Facture", val2.Num_Fact_Client)
         cmd.Parameters.AddWithValue("@Num_Affaire", val2.Num_Chantier)
         dtr = cmd.ExecuteReader()
         If dtr.Read Then
            ' VAT lines go opposite to the header: credit for an invoice (Avoir "0"), debit for a
            ' credit note. With no row, the side and type stay unset.
            If dtr.Item("Avoir") = "0" Then
               val.Corps_Pied.Sens_Ecriture = _CREDIT_
               val.Corps_Pied.Type_Facture = _FACTURE_C
            Else
               val.Corps_Pied.Sens_Ecriture = _DEBIT_
               val.Corps_Pied.Type_Facture = _AVOIR_C
            End If
         End If
         cmd = Nothing
         dtr.Close()
         dtr = Nothing
         con.Close()
         con = Nothing

         ' VAT lines get no analytic section and the fixed Axe2 ";;;", unlike the amount lines.
         val.Corps_Pied.Axe2 = ";;;"
         val.Corps_Pied.Section_Analytique = ""
      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Sub
   ''' <summary>
   '''  Affecter les valeurs correspondant à la structure ligne de montant TVA
   ''' </summary>
   ''' <param name="val">Structure de type S_Ligne_Montant_TVA passer par référence</param>
   Public Sub Recuperer_Valeurs_Mtt_TVA(ByRef val As S_Ligne_Montant_TVA, ByVal val2 As S_Corps_En_Tete)
      Try
         Dim cmd As OleDb.OleDbCommand
         Dim con As OleDb.OleDbConnection
         Dim dtr As OleDb.OleDbDataReader

         con = New OleDb.OleDbConnection(_CONNECTION_ & _DB_COMPTA_)
         cmd = New OleDb.OleDbCommand

         val.Corps_En_Tete = val2 ' conserve la meme valeur
         ' Amount lines are analytic entries with the fixed section; their side follows the same
         ' Avoir rule as the VAT lines.
         val.Corps_Pied.Section_Analytique = _SECTION_ANALYTIQUE_
         val.Corps_Pied.Type_Ecriture = _ANALYTIQUE_

         ' récupération du sens_ecriture
         cmd.CommandText = "SELECT Avoir, Type_Facture, Libelle_Facture FROM Compta_Facture_Client WHERE Num_Facture=?"
         cmd.CommandText = cmd.CommandText & " AND Num_Affaire=?"
         cmd.Parameters.AddWithValue("@Num_Facture", val2.Num_Fact_Client)
         cmd.Parameters.AddWithValue("@Num_Affaire", val2.Num_Chantier)

         cmd.Connection = con

         con.Open()
         dtr = cmd.ExecuteReader()
         If dtr.Read Then
            If dtr.Item("Avoir") = "0" Then
               val.Corps_Pied.Sens_Ecriture = _CREDIT_
               val.Corps_Pied.Type_Facture = _FACTURE_C
            Else
               val.Corps_Pied.Sens_Ecriture = _DEBIT_
               val.Corps_Pied.Type_Facture = _AVOIR_C
            End If


            ' W and P invoices use separate net accounts for credit notes (_A) and invoices (_F),
            ' while S uses one account. A P label other than the two listed, or a missing row,
            ' leaves the account unset.
            Select Case dtr.Item("Type_Facture")
               Case "W"
                  If val.Corps_Pied.Type_Facture = _AVOIR_C Then
                     val.Corps_Pied.Compte_Compta = _COMPTE_HT_W_A
                  Else
                     val.Corps_Pied.Compte_Compta = _COMPTE_HT_W_F
                  End If
               Case "S"
                  val.Corps_Pied.Compte_Compta = _COMPTE_HT_S
               Case "P"
                  If IsDBNull(dtr.Item("Libelle_Facture")) Then
                     If val.Corps_Pied.Type_Facture = _AVOIR_C Then
                        val.Corps_Pied.Compte_Compta = _COMPTE_HT_D_A
                     Else
                        val.Corps_Pied.Compte_Compta = _COMPTE_HT_D_F
                     End If
                  Else
                     Select Case dtr.Item("Libelle_Facture")
                        Case "Dédommagement"
                           If val.Corps_Pied.Type_Facture = _AVOIR_C Then
                              val.Corps_Pied.Compte_Compta = _COMPTE_HT_D_A
                           Else
                              val.Corps_Pied.Compte_Compta = _COMPTE_HT_D_F
                           End If
                        Case "Pénalité"
                           If val.Corps_Pied.Type_Facture = _AVOIR_C Then
                              val.Corps_Pied.Compte_Compta = _COMPTE_HT_P_A
                           Else
                              val.Corps_Pied.Compte_Compta = _COMPTE_HT_P_F
                           End If
                     End Select
                  End If
            End Select
         End If
         dtr.Close()
         cmd = Nothing
         dtr.Close()
         dtr = Nothing
         con.Close()
         con = Nothing

         ' Axe2 comes from Recuperer_Axe2 for the site number, after the connection is closed.
         val.Corps_Pied.Axe2 = Recuperer_Axe2(val2.Num_Chantier)

      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Sub
   ''' <summary>
   ''' Ecrire les lignes de la facture client dans le fichier de sortie
   ''' </summary>
   ''' <param name="Lignes">Structure de données de la facture client</param>
   Public Sub Ecrire_Fichier_FClient(ByVal Lignes As S_Lignes_Globales)
      ' The header is always written. Then both lists are read at the same index, which relies on
      ' them having equal counts, as the parser adds them in pairs.
      Try
         ' ecriture de la ligne d'en-tête 
         Ecrire_Ligne_Facture(Lignes.Ligne_Fac)
         nb_ligne_cli_ecrites += 1

         ' ecriture des lignes de TVA
         For i As Integer = 0 To Lignes.Lignes_Tx_TVA.Count - 1
            ' ecriture d'une ligne de montant uniquement si le montant est différent de 0
            If Lignes.Lignes_Tx_TVA(i).Montant_TVA <> "0,00" Then
               ' Only the exact text "0,00" holds back a line, so a zero written any other way is
               ' still output.
               Ecrire_Ligne_Tx_TVA(Lignes.Lignes_Tx_TVA.Item(i))
               nb_ligne_cli_ecrites += 1
            End If
            ' ecriture de TVA uniquement si le montant HT est différent de 0
            If Lignes.Lignes_Mtt_TVA(i).Montant_HT <> "0,00" Then
               Ecrire_Ligne_Montant_TVA(Lignes.Lignes_Mtt_TVA.Item(i))
               ' Every line written is counted, and Parcourir_Fichier_FacClient uses that total to
               ' decide whether to create an empty file.
               nb_ligne_cli_ecrites += 1
            End If
         Next
      Catch ex As Exception
         Afficher_Erreur(ex.Message)
      End Try
   End Sub

End Module
