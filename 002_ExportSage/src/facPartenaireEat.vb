' Rewrites a semicolon-separated accounting file of partner invoices in place. Each line is read
' and its header fields are copied into a structure. Lines whose field 8 (zero-based) is "TVA" or
' "HT" get their account (field 11) and VAT type code (field 12) filled from lookups against the
' accounting database; any other line is copied unchanged. All lookups share one module-level
' OleDb connection, which Parcourir_Fichier_FacPartEat opens at its start and closes at its end,
' so the private helpers only have a usable connection while that sub runs. Output is written line
' by line to a separate file, which then replaces the input file.
Imports System.IO
Imports System.Data.OleDb
Module facPartenaireEat
    ''' <summary>
    ''' Shared by every lookup function below. It is opened at the start of
    ''' Parcourir_Fichier_FacPartEat and set back to Nothing once the file has been processed.
    ''' </summary>
    Dim Con As OleDbConnection
    Public Sub Parcourir_Fichier_FacPartEat()
        Try
            Dim Stream_Entree As FileStream
            ' Only the Ligne_Part_TTC.En_Tete_Generale part is used. Its fields are reassigned for
            ' every data line, so values from the previous line do not leak into the lookups.
            Dim Ligne_Org As Structures_Part.S_Lignes_Globales_Part
            Dim Ligne_Split() As String
            Dim Compteur_Lignes As Integer
            Dim Ligne_Tempo As String
            Dim Fic_Reader As StreamReader
            '--- On instancie la connexion ---
            Con = New OleDbConnection(_CONNECTION_ & _DB_COMPTA_)
            Con.Open()
            '--- Ouverture du fichier de sorties comptable ---
            Stream_Entree = New FileStream(Fichier_facPartenaireEat, FileMode.Open, FileAccess.Read)
            Fic_Reader = New StreamReader(Stream_Entree, System.Text.Encoding.UTF8)
            Ligne_Org = Nothing

            Compteur_Lignes = 0
            Do
                '--- On parcourt toutes les lignes du fichier comptable ---
                Ligne_Tempo = Fic_Reader.ReadLine
                ' The split runs before the end-of-stream test. ReadLine returns Nothing only at
                ' end of stream, so the Nothing check below is what separates end of file from
                ' data; a blank line comes back as an empty string and goes through the Else
                ' branch.
                Ligne_Split = Split(Ligne_Tempo, ";")
                'Si on est sur une ligne vide, on saute le test suivant.
                If Ligne_Tempo Is Nothing Then
                Else
                    '*************************
                    'on s occupe en premier lieu de facture partenaire Fourrnisseur EDB VMO  --> Compte Compta_Frais_Part_Affaire__JRN_09
                    '*************************
                    With Ligne_Org.Ligne_Part_TTC.En_Tete_Generale
                        ' The SIREN is the first nine characters of the SIRET in field 0, e.g.
                        ' "12345678900012" gives "123456789". Indexes here go up to 18, so a data
                        ' line needs at least 19 fields; a shorter line throws and the outer Catch
                        ' ends the whole run.
                        .SIRET = Ligne_Split(0)
                        .SIREN = Mid$(Ligne_Split(0), 1, 9)
                        .Num_Fact_Part = Ligne_Split(1)
                        .Date_Facture = Ligne_Split(2)
                        .Num_Facture_GEOD = Ligne_Split(6)
                        .Num_Chantier = Ligne_Split(7)
                        .Date_Creation_Facture = Ligne_Split(18)
                    End With
                    ' Field 8 selects the line kind. TVA and HT lines are rebuilt from the
                    ' modified array, while any other value copies the raw line as read.
                    Select Case Ligne_Split(8)
                        Case "TVA"
                            ' Field 12 is replaced by the VAT type code found for this invoice and
                            ' chantier. Field 11 then gets the VAT account for that code, with
                            ' codes "2" and "200" split further on the partner's sub-contractor
                            ' flag.
                            Ligne_Split(12) = Recuperer_Type_TVA(Ligne_Org.Ligne_Part_TTC.En_Tete_Generale)
                            Select Case (Ligne_Split(12))
                                Case "3" 'TVA19,6
                                    Ligne_Split(11) = _COMPTE_TVA19_PART_
                                Case "0"
                                    Ligne_Split(11) = _COMPTE_TVA0_PART_
                                Case "2", "200"
                                    If Est_Sous_Traitant(Ligne_Org.Ligne_Part_TTC.En_Tete_Generale.SIREN, Type_Partenaire_SIREN(Ligne_Org.Ligne_Part_TTC.En_Tete_Generale.SIREN)) Then
                                        Ligne_Split(11) = _COMPTE_TVA_PART_SSTT_DEC_
                                    Else
                                        Ligne_Split(11) = _COMPTE_TVA20_PART_
                                    End If
                                Case Else
                                    ' For codes with no case here, such as "5", "10" or "" when no
                                    ' invoice row was found, the error is shown but the line is
                                    ' still written below with field 11 as it came in.
                                    Afficher_Erreur("Aucun compte compta trouvé pour le chantier - " & Ligne_Org.Ligne_Part_TTC.En_Tete_Generale.Num_Chantier & " : num facture - " & Ligne_Org.Ligne_Part_TTC.En_Tete_Generale.Num_Facture_GEOD & " TVA : " & Ligne_Split(12))
                            End Select

                            ' UnSplit puts a delimiter after every element, so a rebuilt line ends
                            ' with one more ";" than the input, unlike lines copied by Case Else.
                            Ajouter_Ligne_Fichier(Fichier_facPartenaireEat_Sortie, UnSplit(Ligne_Split, ";"))
                        Case "HT"
                            'Récupération du compte de charge ( dans la table compta_facture_partenaire
                            If (Ligne_Split(14) = "EAT_") Then
                                ' Only the exact value "EAT_" in field 14 selects the EAT account;
                                ' any other value uses the default "__STD__" type.
                                Ligne_Split(11) = Recuperer_CompteHT_Facture_Partenaire(Ligne_Org.Ligne_Part_TTC.En_Tete_Generale, "__EAT__")
                            Else
                                Ligne_Split(11) = Recuperer_CompteHT_Facture_Partenaire(Ligne_Org.Ligne_Part_TTC.En_Tete_Generale)
                            End If
                            ' An HT line gets the charge account in field 11 and the same VAT type
                            ' code as a TVA line in field 12.
                            Ligne_Split(12) = Recuperer_Type_TVA(Ligne_Org.Ligne_Part_TTC.En_Tete_Generale)

                            Ajouter_Ligne_Fichier(Fichier_facPartenaireEat_Sortie, UnSplit(Ligne_Split, ";"))
                        Case Else
                            Ajouter_Ligne_Fichier(Fichier_facPartenaireEat_Sortie, Ligne_Tempo)
                    End Select
                    ' Only lines read are counted, not the end of the file.
                    Compteur_Lignes = Compteur_Lignes + 1
                End If
            Loop Until Ligne_Tempo Is Nothing
            ' An input with no lines still yields an empty output file, so the Move below has a
            ' file to move.
            If Compteur_Lignes = 0 Then
                System.IO.File.Create(Fichier_facPartenaireEat_Sortie).Close()
            End If
            ' The reader and stream are closed before the Delete below, because the input file
            ' stays open through Stream_Entree until then.
            Con.Close()
            Con = Nothing
            '---- On ferme ---
            Fic_Reader.Close()
            Fic_Reader = Nothing
            '--- On ferme ---
            Stream_Entree.Close()
            Stream_Entree = Nothing
            'On Remplace le fichier "final" par le fichier contenant les traitements EAT
            System.IO.File.Delete(Fichier_facPartenaireEat)
            ' File.Move does not overwrite an existing destination, which is why the input is
            ' deleted first.
            System.IO.File.Move(Fichier_facPartenaireEat_Sortie, Fichier_facPartenaireEat)
        Catch ex As Exception
            ' Any exception, from a short line, the database or the file swap, is only reported,
            ' and the lines after it are not processed.
            Afficher_Erreur(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Joins the elements with Delimiter placed after each one, the last included: {"a","b","c"}
    ''' gives "a;b;c;". Limit caps how many leading elements are joined, with -1 meaning all, so
    ''' Limit 2 on that array gives "a;b;" and Limit 0 gives "". A Limit larger than the array
    ''' throws.
    ''' </summary>
    Public Function UnSplit(ByVal Expression() As String, Optional ByVal Delimiter As String = ";", Optional ByVal Limit As Integer = -1) As String
        Dim Compteur_Ligne_UnSplit As Integer
        Dim nombre_Elements As Integer
        Dim Ligne_Sortie As String

        Ligne_Sortie = ""
        Compteur_Ligne_UnSplit = 0
        nombre_Elements = Limit
        If Limit = -1 Then
            nombre_Elements = Expression.Count
        End If
        Do While (Compteur_Ligne_UnSplit < nombre_Elements)
            Ligne_Sortie = Ligne_Sortie + Expression(Compteur_Ligne_UnSplit) + Delimiter
            Compteur_Ligne_UnSplit = Compteur_Ligne_UnSplit + 1
        Loop
        UnSplit = Ligne_Sortie
    End Function
    ''' <summary>
    ''' Reads Taux_TVA from the first Compta_Facture_Partenaire row matching invoice number and
    ''' chantier, and maps that text rate to a VAT type code. No row, a 20,6 rate or an unknown rate
    ''' returns ""; an exception is reported and returns Nothing.
    ''' </summary>
    Private Function Recuperer_Type_TVA(ByVal En_Tete As Structures_Part.S_En_Tete_Generale_Part) As String

        Dim Commande As OleDbCommand
        Dim Type_TVA_Local As String
        Dim Reader_Com As OleDbDataReader

        Try
            Commande = New OleDbCommand

            Type_TVA_Local = ""

            ' OleDb binds "?" placeholders by position, so the parameters must be added in the
            ' same order: Num_Piece first, then Num_Affaire. A null field is sent as "".
            Commande.CommandText = "SELECT Taux_TVA FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            Commande.CommandText = Commande.CommandText & " AND Num_Affaire=?"
            Commande.Parameters.AddWithValue("?", If(En_Tete.Num_Facture_GEOD, ""))
            Commande.Parameters.AddWithValue("?", If(En_Tete.Num_Chantier, ""))

            Commande.Connection = Con

            Reader_Com = Commande.ExecuteReader

            If (Reader_Com.Read) Then
                ' The rate is matched as text with a comma decimal separator, so "20", "20,00" and
                ' "20,0" are all treated as 20, while a form such as "20.00" falls to Case Else.
                Select Case Reader_Com("Taux_TVA").ToString
                    Case "20,6" '"TVA à 20,6%" 
                        Afficher_Erreur("Type de TVA Plus utilisé --> TVA à " & Reader_Com("Taux_TVA"))
                    Case "19,6"
                        Type_TVA_Local = "3"
                    Case "5,5"
                        Type_TVA_Local = "5"
                    Case "0,00", "0"
                        Type_TVA_Local = _P_EXO_
                    Case "20", "20,00", "20,0"
                        ' For 20% the code depends on the partner. Profil_TVA gives the exempt
                        ' profile if the SIREN is flagged exempt, the sub-contractor profile if it
                        ' is flagged sub-contractor and the invoice date is past the cutoff, and
                        ' the standard profile otherwise.
                        Type_TVA_Local = Profil_TVA(En_Tete.Date_Facture, Est_Exonere_TVA(En_Tete.SIREN, Type_Partenaire_SIREN(En_Tete.SIREN)), Est_Sous_Traitant(En_Tete.SIREN, Type_Partenaire_SIREN(En_Tete.SIREN)))
                    Case "10", "10,00", "10,0"
                        Type_TVA_Local = "10"
                    Case Else
                        Afficher_Erreur("Type de TVA inconnu pour la TVA à " & Reader_Com("Taux_TVA"))
                End Select
            End If

            Commande = Nothing

            Reader_Com.Close()
            Reader_Com = Nothing

            Recuperer_Type_TVA = Type_TVA_Local


        Catch ex As Exception
            Afficher_Erreur(ex.Message)
            Recuperer_Type_TVA = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads Type_Affaire and Type_Travaux_Habitat for the chantier from Compta_Affaire. For a W
    ''' affair, Type "__STD__" gives the sub-contractor or standard W account, and any other Type
    ''' gives the EAT W account. For an S affair, Type is ignored and the work type picks the
    ''' account. An unknown affair type or a missing row returns "", and an exception returns
    ''' Nothing.
    ''' </summary>
    Private Function Recuperer_CompteHT_Facture_Partenaire(ByVal EN_Tete As Structures_Part.S_En_Tete_Generale_Part, Optional ByVal Type As String = "__STD__") As String
        Dim Commande_Affaire As OleDbCommand
        Dim Reader_Affaire As OleDbDataReader

        Dim Compte_Achat_HT_Facture As String

        Try
            Commande_Affaire = New OleDbCommand
            Commande_Affaire.CommandText = "SELECT Type_Affaire, Type_Travaux_Habitat FROM Compta_Affaire WHERE Num_Affaire=?"
            Commande_Affaire.Parameters.AddWithValue("?", If(EN_Tete.Num_Chantier, ""))
            Commande_Affaire.Connection = Con

            Reader_Affaire = Commande_Affaire.ExecuteReader

            Compte_Achat_HT_Facture = ""
            If Reader_Affaire.Read Then

                '-- on cible si le chantier est un Charpente (W) ou Menuiserie (S), fournisseurs standard ou Eat --
                Select Case (Reader_Affaire("Type_Affaire"))
                    Case "W"
                        '-- Si Affaire Charpente ( W   ) --------------------------------------------------
                        If (Type = "__STD__") Then
                            '-- Si Affaire Charpente ( W   ) Standard --------------------------------------------------
                            If Est_Sous_Traitant(EN_Tete.SIREN, Type_Partenaire_SIREN(EN_Tete.SIREN)) And (CDate(EN_Tete.Date_Facture) > CDate("31/12/2013")) Then
                                Compte_Achat_HT_Facture = _COMPTE_HT_W_PART_STT_ '--> Compte W Standard Sous-traitant
                            Else
                                Compte_Achat_HT_Facture = _COMPTE_HT_W_PART_ '--> Compte W Standard
                            End If
                        Else
                            '-- Si Affaire Charpente ( W   ) EAT --------------------------------------------------
                            Compte_Achat_HT_Facture = _COMPTE_HT_W_PART_EAT_ '--> Compte W EAT
                        End If
                        '-- FIN Si Affaire Charpente ( W   ) --------------------------------------------------
                    Case "S"
                        '-- Si Affaire Menuiserie ( S   ) --------------------------------------------------
                        If (Reader_Affaire("Type_Travaux_Habitat") = "Bilan avant achat") Then
                            Compte_Achat_HT_Facture = _COMPTE_HT_S_PART_ '--> Compte S Bilan avant achat
                        Else
                            Compte_Achat_HT_Facture = _COMPTE_HT_AUTRE_S_PART_ '--> Compte S autres travaux
                        End If
                        '-- FIN Si Affaire Menuiserie ( S   ) --------------------------------------------------
                    Case Else
                        ' Field 11 of the line then receives "", since no account was chosen.
                        Afficher_Erreur("Type d'affaire non connu :" & Reader_Affaire("Type_Affaire") & " sur l'affaire : " & EN_Tete.Num_Chantier)
                End Select
                '-- FIN Si Affaire Charpente ( W ) ou Menuiserie (S) --------------------------------------------------
            End If
            Commande_Affaire = Nothing

            ' Closing the reader frees the shared connection for the next lookup issued through
            ' Con.
            Reader_Affaire.Close()
            Reader_Affaire = Nothing

            Recuperer_CompteHT_Facture_Partenaire = Compte_Achat_HT_Facture
        Catch ex As Exception
            Afficher_Erreur("Recuperer_CompteHT_Facture_Partenaire : " & ex.Message)
            Recuperer_CompteHT_Facture_Partenaire = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when a matching invoice row exists and its SIREN resolves to the _MOE_
    ''' partner type. No row or an exception gives False.
    ''' </summary>
    Private Function Est_MOE_Fact_Part(ByVal NumFact_GEOD As String, ByVal NumChantier As String) As Boolean
        Dim Command As OleDbCommand
        Dim Reader As OleDbDataReader
        Dim MOE As Boolean

        Try

            Command = New OleDbCommand

            MOE = False
            Command.CommandText = "SELECT SIREN FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            Command.CommandText = Command.CommandText & " AND Num_Affaire=?"
            Command.Parameters.AddWithValue("?", If(NumFact_GEOD, ""))
            Command.Parameters.AddWithValue("?", If(NumChantier, ""))
            Command.Connection = Con

            Reader = Command.ExecuteReader

            If (Reader.Read) Then
                If (Type_Partenaire_SIREN(Reader("SIREN").ToString) = _MOE_) Then
                    MOE = True
                End If
            End If

            Command = Nothing

            Reader.Close()
            Reader = Nothing

            Est_MOE_Fact_Part = MOE
        Catch ex As Exception
            Afficher_Erreur("Est_MOE_Fact_Part : " & ex.Message)
            Est_MOE_Fact_Part = False
        End Try

    End Function
    ''' <summary>
    ''' Returns True only when the matching invoice row has Categorie_Facture equal to "Honoraire".
    ''' No row or an exception gives False.
    ''' </summary>
    Private Function Est_Honoraire_Fac_Part(ByVal NumFact_GEOD As String, ByVal NumChantier As String) As Boolean

        Dim Command As OleDbCommand
        Dim Reader As OleDbDataReader
        Dim Honoraire As Boolean

        Try
            Command = New OleDbCommand

            Honoraire = False
            Command.CommandText = "SELECT Categorie_Facture FROM Compta_Facture_Partenaire WHERE Num_Piece=?"
            Command.CommandText = Command.CommandText & " AND Num_Affaire=?"
            Command.Parameters.AddWithValue("?", If(NumFact_GEOD, ""))
            Command.Parameters.AddWithValue("?", If(NumChantier, ""))
            Command.Connection = Con

            Reader = Command.ExecuteReader

            If (Reader.Read) Then
                If (Reader("Categorie_Facture") = "Honoraire") Then
                    Honoraire = True
                End If
            End If
            Command = Nothing

            Reader.Close()
            Reader = Nothing

            Est_Honoraire_Fac_Part = Honoraire
        Catch ex As Exception
            Afficher_Erreur("Est_Honoraire_Fac_Part : " & ex.Message)
            Est_Honoraire_Fac_Part = False
        End Try
    End Function

    ''' <summary>
    ''' Defaults to _EDB_. When Compta_StructureCCH has a row for the SIREN, the first three
    ''' characters of Num_Structure choose the type: "VMO12" gives _VMO_, and any prefix other than
    ''' MOE, FDV or VMO keeps _EDB_. An exception returns Nothing, which is 0 for an Integer.
    ''' </summary>
    Private Function Type_Partenaire_SIREN(ByVal Siren As String) As Integer
        Dim Commande As OleDbCommand
        Dim Reader As OleDbDataReader
        Dim Type_Partenaire As Integer

        Try
            Commande = New OleDbCommand
            Type_Partenaire = _EDB_
            Commande.CommandText = "SELECT Num_Structure as NB FROM Compta_StructureCCH WHERE Siren=?"
            Commande.Parameters.AddWithValue("?", If(Siren, ""))
            Commande.Connection = Con

            Reader = Commande.ExecuteReader

            If (Reader.Read) Then
                Select Case Mid(Reader("NB"), 1, 3)
                    Case "MOE"
                        Type_Partenaire = _MOE_
                    Case "FDV"
                        Type_Partenaire = _FDV_
                    Case "VMO"
                        Type_Partenaire = _VMO_
                End Select
            End If

            Commande = Nothing

            Reader.Close()
            Reader = Nothing

            Type_Partenaire_SIREN = Type_Partenaire
        Catch ex As Exception
            Afficher_Erreur("Type_Partenaire_SIREN : " & ex.Message)
            Type_Partenaire_SIREN = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads the Sous_Traitant flag for the SIREN. The table depends on the partner type: _EDB_ and
    ''' any unmatched type use Compta_Fournisseur, while _VMO_, _MOE_ and _FDV_ use
    ''' Compta_StructureCCH.
    ''' </summary>
    Private Function Est_Sous_Traitant(ByVal Siren As String, ByVal Type_Partenaire As Integer) As Boolean
        Dim Commande As OleDbCommand
        Dim Reader As OleDbDataReader
        Dim Table As String
        Dim Sous_traitant As Integer

        Try
            Commande = New OleDbCommand
            Table = "Compta_Fournisseur"
            Select Case Type_Partenaire
                Case _EDB_
                    Table = "Compta_Fournisseur"
                Case _VMO_
                    Table = "Compta_StructureCCH"
                Case _MOE_
                    Table = "Compta_StructureCCH"
                Case _FDV_
                    Table = "Compta_StructureCCH"
            End Select

            ' The table name is concatenated into the SQL, but it can only be one of the two
            ' literals set above; the SIREN itself goes through a parameter.
            Commande.CommandText = "SELECT Sous_Traitant as ST FROM " & Table & " WHERE Siren=?"
            Commande.Parameters.AddWithValue("?", If(Siren, ""))
            Commande.Connection = Con

            Reader = Commande.ExecuteReader

            ' No row or a NULL flag leaves Sous_traitant at 0, which gives False. Any non-zero
            ' value gives True.
            If (Reader.Read) Then
                If (IsDBNull(Reader("ST"))) Then
                    Sous_traitant = 0
                Else
                    Sous_traitant = CInt(Reader("ST"))
                End If
            End If

            Commande = Nothing

            Reader.Close()
            Reader = Nothing

            If (Sous_traitant = 0) Then
                Est_Sous_Traitant = False
            Else
                Est_Sous_Traitant = True
            End If
        Catch ex As Exception
            Afficher_Erreur("Est_Sous_Traitant : " & ex.Message)
            ' Nothing assigned to a Boolean result is False.
            Est_Sous_Traitant = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same table choice as Est_Sous_Traitant, but reads Exempte_TVA. A non-zero value means
    ''' exempt, and no row means not exempt.
    ''' </summary>
    Private Function Est_Exonere_TVA(ByVal Siren As String, ByVal Type_Partenaire As Integer) As Boolean
        Dim Commande As OleDbCommand
        Dim Reader As OleDbDataReader
        Dim Table As String
        Dim Exonere_Tva As Integer

        Try
            Commande = New OleDbCommand
            Table = "Compta_Fournisseur"
            Select Case Type_Partenaire
                Case _EDB_
                    Table = "Compta_Fournisseur"
                Case _VMO_
                    Table = "Compta_StructureCCH"
                Case _MOE_
                    Table = "Compta_StructureCCH"
                Case _FDV_
                    Table = "Compta_StructureCCH"
            End Select

            Commande.CommandText = "SELECT Exempte_TVA as ST FROM " & Table & " WHERE Siren=?"
            Commande.Parameters.AddWithValue("?", If(Siren, ""))
            Commande.Connection = Con

            Reader = Commande.ExecuteReader

            If (Reader.Read) Then
                ' There is no DBNull check here, so a NULL makes CInt throw; the Catch then
                ' reports it and returns False.
                Exonere_Tva = CInt(Reader("ST"))
            End If

            Commande = Nothing

            Reader.Close()
            Reader = Nothing

            If (Exonere_Tva = 0) Then
                Est_Exonere_TVA = False
            Else
                Est_Exonere_TVA = True
            End If
        Catch ex As Exception
            Afficher_Erreur("Est_Exonere_TVA : " & ex.Message)
            Est_Exonere_TVA = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Exemption takes priority over sub-contracting. For example, an exempt sub-contractor gives
    ''' _P_EXO_, while a non-exempt sub-contractor gives _P_SST_ only for invoice dates after the
    ''' cutoff and _P_STD_ before it.
    ''' </summary>
    Private Function Profil_TVA(ByVal Date_Fac_P As Date, ByVal Exonere_TVA As Boolean, ByVal Sous_traitant As Boolean) As Integer
        Try
            If (Exonere_TVA = True) Then
                Profil_TVA = _P_EXO_
            Else

                If Sous_traitant And (CDate(Date_Fac_P) > CDate("31/12/2013")) Then
                    Profil_TVA = _P_SST_
                Else
                    Profil_TVA = _P_STD_
                End If
            End If
        Catch ex As Exception
            Afficher_Erreur("Profil_TVA : " & ex.Message)
            Profil_TVA = Nothing
        End Try
    End Function
End Module
