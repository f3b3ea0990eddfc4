' Turns a fixed-width partner invoice file into delimited accounting entry lines. Each input line
' is cut into TTC, TVA and HT amount blocks, plus an optional D3E block, filled in from lookups in
' the accounting database, and written out as up to six output lines. Parcourir_Fichier_FacPart
' opens the shared connection Con2 and drives the read loop. Eclater_Donnees_FacPart parses a line
' and calls the lookup helpers, and Ecrire_Lignes_Globales_Part picks which lines to emit through
' Ecrire_Ligne_Part. Every lookup helper queries through Con2, so they only work while
' Parcourir_Fichier_FacPart holds it open. Each method catches its own exceptions and reports them
' through Afficher_Erreur instead of rethrowing.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb

Module FacPart

    ''' <summary>
    ''' Shared connection for every query in this module, including the one in
    ''' Type_Partenaire_SIREN. It is opened and closed only by Parcourir_Fichier_FacPart.
    ''' </summary>
    Public Con2 As OleDbConnection

    ''' <summary>
    ''' Entry point. It reads the file line by line and sends each line through parsing and then
    ''' writing, keeping the module counters up to date.
    ''' </summary>
    Public Sub Parcourir_Fichier_FacPart( _
                                   ByVal Nom_Fichier As String)


        Try

            Dim fichier As FileStream
            Dim sReader As StreamReader

            Dim buffer_ligne As String
            Dim Lignes_Fac_Part As S_Lignes_Globales_Part


            ' The connection must be open before the loop, because parsing each line runs several
            ' queries on Con2.
            Con2 = New OleDbConnection(_CONNECTION_ & _DB_COMPTA_)
            Con2.Open()
            fichier = New FileStream(Nom_Fichier, FileMode.Open, FileAccess.Read)
            ' Ouvre le fichier en lecture seule
            sReader = New StreamReader(fichier, System.Text.Encoding.UTF8)

            ' The counters are reset for each file. nb_ligne_part_ecrites is raised inside
            ' Ecrire_Lignes_Globales_Part, not here.
            nb_lignes_part_lues = 0
            nb_lignes_part_traitees = 0
            nb_ligne_part_ecrites = 0


            ' Lecture des lignes du fichier 
            Do


                ' ReadLine returns Nothing only at end of stream. A blank line comes back as ""
                ' and still goes through parsing and writing.
                buffer_ligne = sReader.ReadLine()

                ' Teste si ligne vide 
                If buffer_ligne Is Nothing Then
                    Exit Do
                End If

                nb_lignes_part_lues = nb_lignes_part_lues + 1
                ' Lookups happen during parsing, so a line costs several database round trips
                ' before anything is written.
                Lignes_Fac_Part = Eclater_Donnees_FacPart(buffer_ligne)

                nb_lignes_part_traitees = nb_lignes_part_traitees + 1


                Ecrire_Lignes_Globales_Part(Lignes_Fac_Part)

            Loop

            ' When no output line was written, an empty output file is created, or an existing one
            ' is truncated, so the output path still exists after the run.
            If nb_ligne_part_ecrites = 0 Then
                File.Create(Fichier_Fact_Part_Sortie).Close()

            End If

            Con2.Close()
            Con2 = Nothing

            ' Ferme le fichier 
            sReader.Close()
            sReader = Nothing
            fichier.Close()
            fichier = Nothing





        Catch _Exception As Exception

            ' Gestion des erreurs 
            Afficher_Erreur("Parcourir_Fichier_FacPart" & _Exception.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Slices one fixed-width line by 1-based Mid$ positions into the S_Lignes_Globales_Part
    ''' structure. Database values such as dates, VAT code and accounts are resolved along the way.
    ''' The TTC, TVA, HT and D3E amount blocks are each 51 characters wide, starting at 100, 151,
    ''' 202 and 253. Inside each block the type is at +0 (3 chars), the amount at +3 (16 chars) and
    ''' the sens at +34.
    ''' </summary>
    Public Function Eclater_Donnees_FacPart( _
    ByVal ligne As String) _
    As S_Lignes_Globales_Part


        Dim Lignes As S_Lignes_Globales_Part


        Try
            Lignes = New S_Lignes_Globales_Part

            ' SIREN is the first 9 characters of the 14-character SIRET, so both are read from
            ' position 1.
            Lignes.Ligne_Part_TTC.En_Tete_Generale.SIREN = Mid$(ligne, 1, 9)

            ' Récupère En_tete debut de ligne départ 
            Lignes.Ligne_Part_TTC.En_Tete_Generale.SIRET = Mid$(ligne, 1, 14)

            ' Récupère Num_Fact_Part 
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Fact_Part = Mid$(ligne, 15, 12)
            ' The header fields lie back to back from position 15 to 90. Position 91 is skipped
            ' before Num_Chantier at 92–98, and 99 is skipped before the TTC block.
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Date_Facture = Mid$(ligne, 27, 10)
            Lignes.Ligne_Part_TTC.En_Tete_Generale.En_Tete = Mid$(ligne, 37, 33)
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Mode_Reglement = Mid$(ligne, 70, 4)
            Lignes.Ligne_Part_TTC.En_Tete_Generale.En_Tete_2 = Mid$(ligne, 74, 8)
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Facture_GEOD = Mid$(ligne, 82, 9)
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Chantier = Mid$(ligne, 92, 7)

            ' Num_Facture_GEOD and Num_Chantier are the keys used by every
            ' Compta_Facture_Partenaire lookup, so they must be read before this call.
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Date_Creation_Facture = Recuperer_Date_Creat_Facture_Partenaire( _
                  Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Facture_GEOD, _
                  Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Chantier)


            ' These early copies give the HT and TVA lines the header as it stands now. They are
            ' assigned again below once the due date is known.
            Lignes.Ligne_Part_HT.En_Tete_Generale = Lignes.Ligne_Part_TTC.En_Tete_Generale
            Lignes.Ligne_Part_TVA.En_Tete_Generale = Lignes.Ligne_Part_TTC.En_Tete_Generale


            ' Récupère  Type de montant 
            Lignes.Ligne_Part_TTC.Type_Montant = Mid$(ligne, 100, 3)
            ' Only the TTC amount is normalised here. Commas are removed, then points become
            ' commas, so "1,234.50" becomes "1234,50" before FormatNumber. In that call, -1 takes
            ' the regional default number of decimals and TriState.False turns off digit grouping.
            Lignes.Ligne_Part_TTC.Montant = FormatNumber(Trim$( _
                                                    Replace(Replace(Mid$(ligne, 103, 16), ",", ""), ".", ",")), -1, , , TriState.False)

            Lignes.Ligne_Part_TTC.Sens_Ecriture = Mid$(ligne, 134, 1)

            Lignes.Ligne_Part_TTC.Compte_Compta = _COMPTE_TTC_PART_

            ' The TTC line uses the opposite convention to the TVA and HT lines below. A "C" TTC
            ' line with "D" TVA/HT lines gets _FACTURE_P on all three, and the reverse gets
            ' _AVOIR_P on all three.
            If Lignes.Ligne_Part_TTC.Sens_Ecriture = "D" Then
                Lignes.Ligne_Part_TTC.Type_Piece = _AVOIR_P
            Else
                Lignes.Ligne_Part_TTC.Type_Piece = _FACTURE_P
            End If

            Lignes.Ligne_Part_TTC.Type_TVA = ""
            Lignes.Ligne_Part_TTC.Axe2 = ";;;"

            ' Type_Piece is passed in the parameter named Sens_Ecriture. The callee compares it
            ' with _AVOIR_P to decide whether to push the date to a later Monday.
            Lignes.Ligne_Part_TTC.En_Tete_Generale.Date_Echeance_Facture = Recuperer_Date_Echeance_Facture_Part(Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Facture_GEOD, _
                                                                             Lignes.Ligne_Part_TTC.En_Tete_Generale.Num_Chantier, _
                                                                             Lignes.Ligne_Part_TTC.Type_Piece)

            ' Assigned again so the HT and TVA headers also hold Date_Echeance_Facture, which only
            ' the TTC header had until now.
            Lignes.Ligne_Part_HT.En_Tete_Generale = Lignes.Ligne_Part_TTC.En_Tete_Generale
            Lignes.Ligne_Part_TVA.En_Tete_Generale = Lignes.Ligne_Part_TTC.En_Tete_Generale

            Lignes.Ligne_Part_TVA.Type_Montant = Mid$(ligne, 151, 3)
            Lignes.Ligne_Part_TVA.Montant = FormatNumber(Trim$(Mid$(ligne, 154, 16)), -1, , , TriState.False)
            Lignes.Ligne_Part_TVA.Sens_Ecriture = Mid$(ligne, 185, 1)

            If Lignes.Ligne_Part_TVA.Sens_Ecriture = "D" Then
                Lignes.Ligne_Part_TVA.Type_Piece = _FACTURE_P
            Else
                Lignes.Ligne_Part_TVA.Type_Piece = _AVOIR_P
            End If


            ' The VAT code comes from the rate stored for this invoice in
            ' Compta_Facture_Partenaire, not from the file.
            Lignes.Ligne_Part_TVA.Type_TVA = Recuperer_Type_TVA(Lignes.Ligne_Part_TVA.En_Tete_Generale)

            ' The TVA account depends on the VAT code. The "5" and "10" codes, the "" returned
            ' when no row or rate is found, and any other value all fall into Case Else, which
            ' leaves Compta_Compta unset and only reports it.
            Select Case Lignes.Ligne_Part_TVA.Type_TVA

                Case "3"

                    Lignes.Ligne_Part_TVA.Compte_Compta = _COMPTE_TVA19_PART_
                Case "0"
                    Lignes.Ligne_Part_TVA.Compte_Compta = _COMPTE_TVA0_PART_

                ' For these codes a subcontractor, or a SIREN in the forced autoliquidation list,
                ' gets the deductible subcontracting account instead of the standard 20 % one.
                Case "2", "200"

                    If Est_Sous_Traitant(Lignes.Ligne_Part_TVA.En_Tete_Generale.SIREN, _
                                      Type_Partenaire_SIREN(Lignes.Ligne_Part_TVA.En_Tete_Generale.SIREN) _
                                      ) Then

                        Lignes.Ligne_Part_TVA.Compte_Compta = _COMPTE_TVA_PART_SSTT_DEC_
                    Else
                        Lignes.Ligne_Part_TVA.Compte_Compta = _COMPTE_TVA20_PART_
                    End If

                Case Else
                    Afficher_Erreur("Aucun compte compta trouvé pour le chantier - " & _
                                     Lignes.Ligne_Part_TVA.En_Tete_Generale.Num_Chantier & _
                                     " : num facture - " & _
                                      Lignes.Ligne_Part_TVA.En_Tete_Generale.Num_Facture_GEOD & _
                                      " TVA : " & Lignes.Ligne_Part_TVA.Type_TVA)
            End Select
            Lignes.Ligne_Part_TVA.Axe2 = ";;;"

            ' The HT block has the same layout as the TTC block, 102 characters further on. The HT
            ' account and VAT code are looked up from the header rather than read from the line.
            Lignes.Ligne_Part_HT.Type_Montant = Mid$(ligne, 202, 3)
            Lignes.Ligne_Part_HT.Montant = FormatNumber(Trim$(Mid$(ligne, 205, 16)), -1, , , TriState.False)
            Lignes.Ligne_Part_HT.Sens_Ecriture = Mid$(ligne, 236, 1)
            Lignes.Ligne_Part_HT.Compte_Compta = Recuperer_CompteHT_Facture_Partenaire(Lignes.Ligne_Part_HT.En_Tete_Generale)
            Lignes.Ligne_Part_HT.Type_TVA = Recuperer_Type_TVA(Lignes.Ligne_Part_HT.En_Tete_Generale)

            If Lignes.Ligne_Part_HT.Sens_Ecriture = "D" Then
                Lignes.Ligne_Part_HT.Type_Piece = _FACTURE_P
            Else
                Lignes.Ligne_Part_HT.Type_Piece = _AVOIR_P
            End If

            ' The TTC, TVA and D3E TVA lines get the fixed ";;;" as Axe2. Only the HT lines get a
            ' value from Recuperer_Axe2 for the site.
            Lignes.Ligne_Part_HT.Axe2 = Recuperer_Axe2(Lignes.Ligne_Part_HT.En_Tete_Generale.Num_Chantier)

            ' Cas de la TVA à 20 % pour les D3E pour les factures avant août 

            Lignes.Ligne_Part_D3E_HT.En_Tete_Generale.Date_Facture = "_NOTHING_"


            ' Three spaces at 253–255 mean the line has no D3E block.
            If Mid$(ligne, 253, 3) <> "   " Then

                Lignes.Ligne_Part_D3E_TVA.En_Tete_Generale = Lignes.Ligne_Part_TTC.En_Tete_Generale
                Lignes.Ligne_Part_D3E_TVA.Type_Montant = Mid$(ligne, 253, 3)
                Lignes.Ligne_Part_D3E_TVA.Montant = FormatNumber(Trim$(Mid$(ligne, 256, 16)), -1, , , TriState.False)
                Lignes.Ligne_Part_D3E_TVA.Sens_Ecriture = Mid$(ligne, 287, 1)
                ' The D3E TVA line reuses the account and VAT code already worked out for the main
                ' TVA line, so it must come after the Select Case above.
                Lignes.Ligne_Part_D3E_TVA.Compte_Compta = Lignes.Ligne_Part_TVA.Compte_Compta

                If Lignes.Ligne_Part_D3E_TVA.Sens_Ecriture = "D" Then
                    Lignes.Ligne_Part_D3E_TVA.Type_Piece = _FACTURE_P
                Else
                    Lignes.Ligne_Part_D3E_TVA.Type_Piece = _AVOIR_P
                End If

                Lignes.Ligne_Part_D3E_TVA.Type_TVA = Lignes.Ligne_Part_TVA.Type_TVA
                Lignes.Ligne_Part_D3E_TVA.Axe2 = ";;;"
                Lignes.Ligne_Part_D3E_HT.En_Tete_Generale = Lignes.Ligne_Part_TTC.En_Tete_Generale
                ' D3E HT reads the same type, amount and sens as D3E TVA from the 253 block. Only
                ' the account, Type_TVA and Axe2 differ.
                Lignes.Ligne_Part_D3E_HT.Type_Montant = Mid$(ligne, 253, 3)
                Lignes.Ligne_Part_D3E_HT.Montant = FormatNumber(Trim$(Mid$(ligne, 256, 16)), -1, , , TriState.False)
                Lignes.Ligne_Part_D3E_HT.Sens_Ecriture = Mid$(ligne, 287, 1)
                Lignes.Ligne_Part_D3E_HT.Compte_Compta = _COMPTE_HT_D3E_PART_

                If Lignes.Ligne_Part_D3E_HT.Sens_Ecriture = "D" Then
                    Lignes.Ligne_Part_D3E_HT.Type_Piece = _FACTURE_P
                Else
                    Lignes.Ligne_Part_D3E_HT.Type_Piece = _AVOIR_P
                End If

                Lignes.Ligne_Part_D3E_HT.Type_TVA = ""
                Lignes.Ligne_Part_D3E_HT.Axe2 = Recuperer_Axe2(Lignes.Ligne_Part_D3E_HT.En_Tete_Generale.Num_Chantier)

            End If

            Eclater_Donnees_FacPart = Lignes


        Catch _Exception As Exception

            ' Gestion des erreurs 
            Afficher_Erreur("Eclater_Donnees_FacPart : " & _Exception.Message)

        End Try


    End Function


    ''' <summary>
    ''' Maps the VAT rate stored for the invoice to a code. "19,6" gives "3", "5,5" gives "5", "10"
    ''' gives "10", and zero gives _P_EXO_. A rate of 20 is settled by Profil_TVA. With no row, an
    ''' unknown rate or "20,6", the result is "".
    ''' </summary>
    Public Function Recuperer_Type_TVA(ByVal En_Tete As S_En_Tete_Generale_Part) As String
        Try


            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim buffer_type_tva As String

            cmd = New OleDbCommand()

            buffer_type_tva = ""
            ' The rate is compared as text, so each spelling the database may hold ("20", "20,00",
            ' "20,0") needs its own Case.
            cmd.CommandText = "SELECT Taux_TVA FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            cmd.CommandText = cmd.CommandText & " AND Num_Affaire=?"
            ' OleDb parameters are positional. They must be added in the same order as the ?
            ' marks, whatever their names.
            cmd.Parameters.AddWithValue("@Num_Piece", If(En_Tete.Num_Facture_GEOD, ""))
            cmd.Parameters.AddWithValue("@Num_Affaire", If(En_Tete.Num_Chantier, ""))
            cmd.Connection = Con2
            dr = cmd.ExecuteReader()

            If dr.Read() = True Then

                Select Case dr.Item("Taux_TVA").ToString

                    Case "20,6"
                        Afficher_Erreur("Type de TVA Plus utilisé --> TVA à " & dr.Item("Taux_TVA"))

                    Case "19,6"
                        buffer_type_tva = "3" ' TVA à 19,6 %
                    Case "5,5"
                        buffer_type_tva = "5" ' TVA à 5,5%
                    Case "0,00", "0"
                        buffer_type_tva = _P_EXO_ ' TVA à 0 % : Exoneré
                    ' At 20 % the code depends on the partner. Exemption is checked first, then
                    ' subcontracting after the cutoff date, as in Profil_TVA.
                    ' Type_Partenaire_SIREN runs once for each helper.
                    Case "20", "20,00", "20,0"

                        buffer_type_tva = CStr(Profil_TVA(CDate(En_Tete.Date_Facture), _
                                                           Est_Exonere_TVA(En_Tete.SIREN, Type_Partenaire_SIREN(En_Tete.SIREN)), _
                                                           Est_Sous_Traitant(En_Tete.SIREN, Type_Partenaire_SIREN(En_Tete.SIREN))))

                    Case "10", "10,00", "10,0"
                        buffer_type_tva = "10" ' TVA à 10 %
                    Case Else
                        Afficher_Erreur("Type de TVA inconnu pour la TVA à " & dr.Item("Taux_TVA"))


                End Select
            End If

            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Recuperer_Type_TVA = buffer_type_tva

        Catch _Exception As Exception
            Afficher_Erreur("Recuperer_Type_TVA : " & _Exception.Message)
            Recuperer_Type_TVA = Nothing


        End Try

    End Function


    ''' <summary>
    ''' Reads the Exempte_TVA flag for the SIREN. Any nonzero value gives True. No row leaves the
    ''' flag at 0 and gives False. A DBNull value makes CInt throw, which also ends in False through
    ''' the Catch.
    ''' </summary>
    Private Function Est_Exonere_TVA(ByVal Siren As String, ByVal Type_Partenaire As Integer) As Boolean

        Dim cmd As OleDbCommand
        Dim dr As OleDbDataReader
        Dim Table_Partenaire As String
        Dim Fournisseur_Exonere As Integer

        Try

            cmd = New OleDbCommand()
            ' Compta_Fournisseur is the default table, so a partner type matching none of the
            ' cases, such as the 0 that Type_Partenaire_SIREN returns on error, is looked up
            ' there. The table name only ever comes from these fixed literals.
            Table_Partenaire = "Compta_Fournisseur"
            Select Case Type_Partenaire
                Case _EDB_
                    Table_Partenaire = "Compta_Fournisseur"
                Case _VMO_
                    Table_Partenaire = "Compta_StructureCCH"
                Case _MOE_
                    Table_Partenaire = "Compta_StructureCCH"
                Case _FDV_
                    Table_Partenaire = "Compta_StructureCCH"
            End Select

            cmd.CommandText = "SELECT Exempte_TVA as ST FROM " & Table_Partenaire & " WHERE Siren=?"
            cmd.Parameters.AddWithValue("@Siren", If(Siren, ""))
            cmd.Connection = Con2

            dr = cmd.ExecuteReader()
            If dr.Read Then

                Fournisseur_Exonere = CInt(dr.Item("ST"))
            End If
            dr.Close()

            If Fournisseur_Exonere = 0 Then
                Return False
            Else
                Return True
            End If


        Catch ex As Exception

            Afficher_Erreur("Est_Exonere_TVA : " & ex.Message)

            Est_Exonere_TVA = False


        End Try

    End Function


    ''' <summary>
    ''' Order matters: exemption wins over subcontracting. For example, an exempt subcontractor
    ''' invoice dated after the cutoff still gives _P_EXO_, not _P_SST_.
    ''' </summary>
    Private Function Profil_TVA(ByVal Date_Fac_P As Date, _
                                ByVal Exonere_TVA As Boolean, _
                                ByVal Sous_traitant As Boolean) As Integer

        Try

            If Exonere_TVA = True Then
                Return _P_EXO_
            ElseIf (Sous_traitant = True) And (Date_Fac_P > CDate("31/12/2013")) Then
                Return _P_SST_
            Else
                Return _P_STD_
            End If

        Catch ex As Exception

            Afficher_Erreur("Profil_TVA : " & ex.Message)

            Profil_TVA = 0
        End Try
    End Function

    ' 23/03/2018 : modification règle de gestion des comptes comptables sur catégorie d'affaire 
    Public Function Recuperer_CompteHT_Facture_Partenaire(ByVal EN_Tete As S_En_Tete_Generale_Part) As String

        ' Picks the HT account from the affaire's Type_Affaire. With no Compta_Affaire row, or an
        ' unknown type, the result is "".
        Try

            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim buffer_Compte As String

            cmd = New OleDbCommand()

            cmd.CommandText = "SELECT Type_Affaire, Type_Travaux_Habitat FROM Compta_Affaire WHERE Num_Affaire=?"
            cmd.Parameters.AddWithValue("@Num_Affaire", If(EN_Tete.Num_Chantier, ""))
            cmd.Connection = Con2
            dr = cmd.ExecuteReader()
            buffer_Compte = ""

            If dr.Read() = True Then

                ' With VB's And, all three checks run: both partner lookups and CDate. A
                ' Date_Facture that CDate cannot parse throws, and the method returns Nothing
                ' through the Catch.
                If dr.Item("Type_Affaire") = "W" Then

                    If (Est_Sous_Traitant(EN_Tete.SIREN, _
                                            Type_Partenaire_SIREN(EN_Tete.SIREN)) _
                            And (CDate(EN_Tete.Date_Facture) > CDate("31/12/2013")) _
                            And Not (Est_Exonere_TVA(EN_Tete.SIREN, _
                            Type_Partenaire_SIREN(EN_Tete.SIREN)))) Then


                        buffer_Compte = _COMPTE_HT_W_PART_STT_
                    Else
                        buffer_Compte = _COMPTE_HT_W_PART_
                    End If

                ElseIf dr.Item("Type_Affaire") = "S" Then

                    ' The text must match exactly. Any other Type_Travaux_Habitat value, including
                    ' a different case or spacing, takes the other S account.
                    If dr.Item("Type_Travaux_Habitat") = "Bilan avant achat" Then
                        buffer_Compte = _COMPTE_HT_S_PART_
                    Else
                        buffer_Compte = _COMPTE_HT_AUTRE_S_PART_
                    End If


                Else
                    Afficher_Erreur("Type d'affaire non connu :" & _
                                        dr.Item("Type_Affaire") & " sur l'affaire : " & EN_Tete.Num_Chantier)
                End If
            End If

            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Recuperer_CompteHT_Facture_Partenaire = buffer_Compte

        Catch _Exception As Exception
            Afficher_Erreur("Recuperer_CompteHT_Facture_Partenaire : " & _Exception.Message)
            Recuperer_CompteHT_Facture_Partenaire = Nothing


        End Try

    End Function


    ''' <summary>
    ''' Builds one output record from 17 fields joined by Separateur, with no separator after the
    ''' last field. SIREN is not written, since it is contained in SIRET. Changing the field order
    ''' changes the output file layout.
    ''' </summary>
    Public Sub Ecrire_Ligne_Part(ByVal Ligne_Part As S_Ligne_Part)

        Try

            Dim ligne As String

            ' Construction de la ligne 

            ligne = Ligne_Part.En_Tete_Generale.SIRET + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Num_Fact_Part + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Date_Facture + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.En_Tete + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Mode_Reglement + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.En_Tete_2 + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Num_Facture_GEOD + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Num_Chantier + Separateur
            ligne = ligne + Ligne_Part.Type_Montant + Separateur
            ligne = ligne + Ligne_Part.Montant + Separateur
            ligne = ligne + Ligne_Part.Sens_Ecriture + Separateur
            ligne = ligne + Ligne_Part.Compte_Compta + Separateur
            ligne = ligne + Ligne_Part.Type_TVA + Separateur

            ligne = ligne + Ligne_Part.Axe2 + Separateur
            ligne = ligne + Ligne_Part.Type_Piece + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Date_Creation_Facture + Separateur
            ligne = ligne + Ligne_Part.En_Tete_Generale.Date_Echeance_Facture

            ' Ajout de la ligne au fichier 
            Ajouter_Ligne_Fichier(Fichier_Fact_Part_Sortie, ligne)


        Catch _Exception As Exception
            Afficher_Erreur("Ecrire_Ligne_Part : " & _Exception.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Writes the lines for one input line in a fixed order: TTC, TVA, an optional mirrored TVA,
    ''' HT, then the optional D3E TVA and D3E HT. That gives three to six lines, each counted in
    ''' nb_ligne_part_ecrites.
    ''' </summary>
    Public Sub Ecrire_Lignes_Globales_Part( _
                        ByVal Lignes As S_Lignes_Globales_Part)

        ' 28/08/2014 : cf modif. dans Ecrire_Lignes_Globales

        Try

            ' And runs Est_Sous_Traitant and CDate before AndAlso tests the VAT code. If
            ' Date_Facture cannot be parsed, the Catch is reached before any line of this input is
            ' written.
            If Est_Sous_Traitant(Lignes.Ligne_Part_TVA.En_Tete_Generale.SIREN, _
                                 Type_Partenaire_SIREN(Lignes.Ligne_Part_TVA.En_Tete_Generale.SIREN)) And _
                                 (CDate(Lignes.Ligne_Part_TTC.En_Tete_Generale.Date_Facture) > CDate("31/12/2013")) AndAlso _
                     (Lignes.Ligne_Part_TVA.Type_TVA = _P_SST_ Or Lignes.Ligne_Part_TVA.Type_TVA = _P_STD_) Then

                ' When the condition holds, the TTC line is written with the HT amount instead of
                ' the amount read from the file.
                Lignes.Ligne_Part_TTC.Montant = Lignes.Ligne_Part_HT.Montant
            End If

            ' Ecriture Ligne TTC 
            Ecrire_Ligne_Part(Lignes.Ligne_Part_TTC)
            nb_ligne_part_ecrites = nb_ligne_part_ecrites + 1

            ' Ecriture Ligne TVA 
            Ecrire_Ligne_Part(Lignes.Ligne_Part_TVA)
            nb_ligne_part_ecrites = nb_ligne_part_ecrites + 1


            ' Same condition as above. It adds a second TVA line to the collected-VAT account with
            ' the sens reversed. For example, a "D" TVA line gets a "C" twin for the same amount,
            ' so the two offset each other.
            If Est_Sous_Traitant(Lignes.Ligne_Part_TVA.En_Tete_Generale.SIREN, _
                                 Type_Partenaire_SIREN(Lignes.Ligne_Part_TVA.En_Tete_Generale.SIREN)) And _
                                 (CDate(Lignes.Ligne_Part_TTC.En_Tete_Generale.Date_Facture) > CDate("31/12/2013")) AndAlso _
                    (Lignes.Ligne_Part_TVA.Type_TVA = _P_SST_ Or Lignes.Ligne_Part_TVA.Type_TVA = _P_STD_) Then

                Lignes.Ligne_Part_TVA.Compte_Compta = _COMPTE_TVA_PART_SSTT_COL_

                If Lignes.Ligne_Part_TVA.Sens_Ecriture = "D" Then
                    Lignes.Ligne_Part_TVA.Sens_Ecriture = "C"
                Else
                    Lignes.Ligne_Part_TVA.Sens_Ecriture = "D"

                End If

                Ecrire_Ligne_Part(Lignes.Ligne_Part_TVA)
                nb_ligne_part_ecrites = nb_ligne_part_ecrites + 1

            End If

            ' Ecriture Ligne HT 
            Ecrire_Ligne_Part(Lignes.Ligne_Part_HT)
            nb_ligne_part_ecrites = nb_ligne_part_ecrites + 1


            ' The marker set in Eclater_Donnees_FacPart is still there when the line had no D3E
            ' block.
            If Lignes.Ligne_Part_D3E_HT.En_Tete_Generale.Date_Facture <> "_NOTHING_" Then

                ' Ecriture Ligne TVA 
                Ecrire_Ligne_Part(Lignes.Ligne_Part_D3E_TVA)
                nb_ligne_part_ecrites = nb_ligne_part_ecrites + 1

                Ecrire_Ligne_Part(Lignes.Ligne_Part_D3E_HT)
                nb_ligne_part_ecrites = nb_ligne_part_ecrites + 1

            End If

        Catch _Exception As Exception
            Afficher_Erreur("Ecrire_Lignes_Globales_Part : " & _Exception.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns Date_Creation for the partner invoice as text, or "" when no row matches. A DBNull
    ''' in that column makes the assignment throw, and the method returns Nothing through the Catch.
    ''' </summary>
    Private Function Recuperer_Date_Creat_Facture_Partenaire(ByVal NumFact_GEOD As String, _
                                                       ByVal Num_Chantier As String) As String


        Try

            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim buffer_date As String

            cmd = New OleDbCommand()

            buffer_date = ""
            cmd.CommandText = "SELECT Date_Creation FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            cmd.CommandText = cmd.CommandText & " AND Num_Affaire=?"
            cmd.Parameters.AddWithValue("@Num_Piece", If(NumFact_GEOD, ""))
            cmd.Parameters.AddWithValue("@Num_Affaire", If(Num_Chantier, ""))
            cmd.Connection = Con2


            dr = cmd.ExecuteReader()

            If dr.Read() = True Then

                buffer_date = dr.Item("Date_Creation")

            End If


            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Recuperer_Date_Creat_Facture_Partenaire = buffer_date


        Catch _Exception As Exception
            Afficher_Erreur("Recuperer_Date_Creat_Facture_Partenaire : " & _Exception.Message)
            Recuperer_Date_Creat_Facture_Partenaire = Nothing


        End Try

    End Function

    ''' <summary>
    ''' The due date starts from the creation date. Credit notes keep it unchanged. Other pieces
    ''' move to the second Monday after it, and honoraire MOE invoices on an affaire with unpaid
    ''' client invoices move a further second Monday on.
    ''' </summary>
    Private Function Recuperer_Date_Echeance_Facture_Part(ByVal NumFact_GEOD As String, _
                                                     ByVal Num_Chantier As String, ByVal Sens_Ecriture As String) As String


        Try

            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim buffer_date As String

            cmd = New OleDbCommand()


            buffer_date = ""


            ' COUNT(*) always returns one row, so the branch below runs whenever the query
            ' succeeds. Nb_Non_Acq is the number of client invoices on the affaire with Acquittee
            ' = 0.
            cmd.CommandText = "SELECT  count(*) as Nb_Non_Acq FROM Compta_Facture_Client WHERE Acquittee=0 "
            cmd.CommandText = cmd.CommandText & " AND Num_Affaire=?;"
            cmd.Parameters.AddWithValue("@Num_Affaire", If(Num_Chantier, ""))
            cmd.Connection = Con2

            dr = cmd.ExecuteReader()

            If dr.Read() = True Then

                buffer_date = Recuperer_Date_Creat_Facture_Partenaire(NumFact_GEOD, Num_Chantier)

                ' The caller passes Type_Piece here, so only an _AVOIR_P piece skips the shift.
                If Sens_Ecriture <> _AVOIR_P Then

                    buffer_date = Deuxieme_Lundi_Consecutif(buffer_date)
                    ' Example: a creation date on a Wednesday first moves 12 days to a Monday.
                    ' When this condition holds, that Monday moves 14 more days, 26 days in all.
                    If Est_Honoraire_Fac_Part(NumFact_GEOD, Num_Chantier) And (Est_MOE_Fact_Part(NumFact_GEOD, Num_Chantier)) _
                       And (dr.Item("Nb_Non_Acq") <> 0) Then

                        buffer_date = Deuxieme_Lundi_Consecutif(buffer_date)
                    End If
                End If

            End If


            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Recuperer_Date_Echeance_Facture_Part = buffer_date


        Catch _Exception As Exception
            Afficher_Erreur("Recuperer_Date_Echeance_Facture_Part : " & _Exception.Message)
            Recuperer_Date_Echeance_Facture_Part = Nothing


        End Try

    End Function


    ''' <summary>
    ''' Adds 15 minus the Monday-based weekday number, so the result is never the coming Monday but
    ''' the one after it. A Friday (5) gets 10 days, since Friday plus 3 is the next Monday. A
    ''' Monday gets 14. An unparseable date, including "", throws and returns Nothing.
    ''' </summary>
    Private Function Deuxieme_Lundi_Consecutif(ByVal Date_F As String) As String
        Dim Nb_J As Double


        Try

            Select Case Weekday(DateValue(Date_F), FirstDayOfWeek.Monday)
                Case 1 ' Lundi
                    Nb_J = 14

                Case 2 ' Mardi
                    Nb_J = 13

                Case 3 ' Mercredi
                    Nb_J = 12

                Case 4 ' Jeudi
                    Nb_J = 11

                Case 5 ' Vendredi
                    Nb_J = 10

                Case 6 ' Samedi
                    Nb_J = 9

                Case 7 ' Dimanche
                    Nb_J = 8

            End Select

            ' The result is turned back into text with CStr, so its format follows the current
            ' culture, as does DateValue's parsing of the input.
            Deuxieme_Lundi_Consecutif = CStr(DateAdd(DateInterval.Day, Nb_J, DateValue(Date_F)))

        Catch ex As Exception
            Afficher_Erreur("Deuxieme_Lundi_Consecutif : " & ex.Message)
            Deuxieme_Lundi_Consecutif = Nothing


        End Try

    End Function

    ''' <summary>
    ''' True only when the invoice row exists and its SIREN's Num_Structure in Compta_StructureCCH
    ''' starts with "MOE".
    ''' </summary>
    Private Function Est_MOE_Fact_Part(ByVal NumFact_GEOD As String, ByVal NumChantier As String) As Boolean

        Try

            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim buffer As Boolean

            cmd = New OleDbCommand()
            buffer = False
            cmd.CommandText = "SELECT SIREN FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            cmd.CommandText = cmd.CommandText & " AND Num_Affaire=?"
            cmd.Parameters.AddWithValue("@Num_Piece", If(NumFact_GEOD, ""))
            cmd.Parameters.AddWithValue("@Num_Affaire", If(NumChantier, ""))
            cmd.Connection = Con2

            dr = cmd.ExecuteReader()

            If dr.Read Then

                If Type_Partenaire_SIREN(dr.Item("SIREN").ToString) = _MOE_ Then

                    buffer = True
                End If
            End If


            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Est_MOE_Fact_Part = buffer

        Catch ex As Exception

            Afficher_Erreur("Est_MOE_Fact_Part : " & ex.Message)
            Est_MOE_Fact_Part = False


        End Try

    End Function


    ''' <summary>
    ''' True only when Categorie_Facture is exactly "Honoraire" for the given invoice and affaire.
    ''' </summary>
    Private Function Est_Honoraire_Fac_Part(ByVal NumFact_GEOD As String, ByVal NumChantier As String) As Boolean

        Try

            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim buffer As Boolean

            cmd = New OleDbCommand()
            buffer = False

            cmd.CommandText = "SELECT Categorie_Facture FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            cmd.CommandText = cmd.CommandText & " AND Num_Affaire=?"
            cmd.Parameters.AddWithValue("@Num_Piece", If(NumFact_GEOD, ""))
            cmd.Parameters.AddWithValue("@Num_Affaire", If(NumChantier, ""))
            cmd.Connection = Con2

            dr = cmd.ExecuteReader()

            If dr.Read Then

                If dr.Item("Categorie_Facture") = "Honoraire" Then

                    buffer = True
                End If
            End If


            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Est_Honoraire_Fac_Part = buffer


        Catch ex As Exception
            Afficher_Erreur("Est_Honoraire_Fac_Part : " & ex.Message)
            Est_Honoraire_Fac_Part = False


        End Try

    End Function

    ''' <summary>
    ''' Linear search of the forced autoliquidation list, using indices 1 to Count and stopping at
    ''' the first match. If the list cannot be read, the Catch returns False.
    ''' </summary>
    Private Function Est_Inclus_Autoliquidation(ByVal Siren As String) As Boolean


        Try

            Dim idx As Integer
            Dim trouve As Boolean


            trouve = False
            idx = 1
            While (idx <= Lst_Part_AutoLiquidation_Force.Count) And Not trouve

                If Siren = Lst_Part_AutoLiquidation_Force(idx).ToString Then
                    trouve = True

                Else
                    idx = idx + 1
                End If

            End While


            Return trouve

        Catch ex As Exception
            Afficher_Erreur("Est_Inclus_Autoliquidation : " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' A SIREN in the forced autoliquidation list counts as a subcontractor without any query.
    ''' Otherwise the Sous_Traitant flag is read from the table chosen by partner type. Any nonzero
    ''' value gives True, while DBNull or no row gives False.
    ''' </summary>
    Private Function Est_Sous_Traitant(ByVal Siren As String, ByVal Type_Partenaire As Integer) As Boolean

        Dim cmd As OleDbCommand
        Dim dr As OleDbDataReader
        Dim Table_Partenaire As String
        Dim Sous_Traitant As Integer

        Try
            cmd = New OleDbCommand()
            Table_Partenaire = "Compta_Fournisseur"
            Sous_Traitant = 0


            If Est_Inclus_Autoliquidation(Siren) Then

                Return True
            End If

            ' Same table choice as in Est_Exonere_TVA. Unmatched types keep Compta_Fournisseur.
            Select Case Type_Partenaire

                Case _EDB_
                    Table_Partenaire = "Compta_Fournisseur"
                Case _VMO_
                    Table_Partenaire = "Compta_StructureCCH"
                Case _MOE_
                    Table_Partenaire = "Compta_StructureCCH"
                Case _FDV_
                    Table_Partenaire = "Compta_StructureCCH"
            End Select

            cmd.CommandText = "SELECT Sous_Traitant as ST FROM " & Table_Partenaire & " WHERE Siren=?"
            cmd.Parameters.AddWithValue("@Siren", If(Siren, ""))
            cmd.Connection = Con2

            dr = cmd.ExecuteReader()
            If dr.Read Then

                If IsDBNull(dr.Item("ST")) Then
                    Sous_Traitant = 0
                Else
                    Sous_Traitant = CInt(dr.Item("ST"))
                End If
            End If
            dr.Close()

            If Sous_Traitant = 0 Then
                Return False
            Else
                Return True
            End If


        Catch ex As Exception
            Afficher_Erreur("Est_Sous_Traitant : " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Classifies a SIREN by the first three characters of its Num_Structure in
    ''' Compta_StructureCCH. "MOE", "FDV" and "VMO" give the matching constants. Any other prefix,
    ''' or a SIREN absent from that table, gives _EDB_, and an error gives 0.
    ''' </summary>
    Private Function Type_Partenaire_SIREN(ByVal Siren As String) As Integer

        Try

            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim Type_StructureCCH As String
            Dim Num_Partenaire As Integer

            cmd = New OleDbCommand()
            Num_Partenaire = _EDB_

            cmd.CommandText = "SELECT Num_Structure as NB FROM Compta_StructureCCH WHERE Siren=?"
            cmd.Parameters.AddWithValue("@Siren", If(Siren, ""))
            cmd.Connection = FacPart.Con2
            dr = cmd.ExecuteReader()

            If dr.Read() = True Then
                ' Mid$ returns fewer characters when Num_Structure is shorter than three, and such
                ' a value matches no Case, so the result stays _EDB_.
                Type_StructureCCH = Mid$(CStr(dr.Item("NB")), 1, 3)

                Select Case Type_StructureCCH
                    Case "MOE"
                        Num_Partenaire = _MOE_
                    Case "FDV"
                        Num_Partenaire = _FDV_
                    Case "VMO"
                        Num_Partenaire = _VMO_

                End Select

            End If

            '***** Libération des ressources ******************************************************************** 
            cmd = Nothing
            dr.Close()
            dr = Nothing

            Return Num_Partenaire

        Catch ex As Exception
            Afficher_Erreur("Type_Partenaire_SIREN : " & ex.Message)

            Return 0
        End Try
    End Function

End Module
