' Rebuilds the Moach and StructureCCH tables in the output SQL Server database from data pulled
' through the linked server SS_HABICOPY. Each rebuild drops and recreates its table, bulk-loads it
' with a server-side INSERT ... SELECT over OPENQUERY, then fills columns the load leaves empty.
' It does this by reading source rows on the main connection and issuing one UPDATE per row on a
' second connection. MOD_RIB_MOE runs only after all three StructureCCH loads, because its UPDATEs
' match rows by Num_Structure that must already exist. Both entry points report progress through
' Send_Message and Statut_Actu, and turn any exception into a logged message and a False result.
Imports ETL_FCT_GENE
Imports ENGINE_ETL.MainApp.DBSQLServer

Imports Oracle.DataAccess.Client

Partial Public Class MainApp


#Region "TEST"

    ''' <summary>
    ''' Builds Moach in three stages. The bulk load fills every column except the two partnership
    ''' dates. Those dates are then set from the newest contract of each structure, on rows with
    ''' Signataire=1. Last, Structure_ID is dropped, since it serves only as the join key for those
    ''' updates. Returns True on success, or False after logging the error.
    ''' </summary>
    Private Function Main_Moach() As Boolean
        Try
            Dim D_Debut
            Dim D_Fin
            Dim St_Encours As String
            Dim FindDate As Boolean
            Dim Cpt As Integer = 0

            ' Removes the previous Moach table so the Create table below starts from an empty
            ' table on each run.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Moach", Type_Base.TBSQLServer)

            'Creation de la table
            ChaineSQL = "Create table Moach (Num_Moach varchar(10), Civilite varchar(20), Nom varchar(50), Prenom varchar(50), Adresse1 varchar(50), Adresse2 varchar(50), Complement_Adresse varchar(50), CP varchar(5), Ville varchar(50), Date_Naissance date, Date_Prise_Fonction date, Num_Architecte varchar(30), Formation varchar(50), Diplome varchar(50), Etablissement varchar(50), Date_Obtenu_Diplome date, Num_Torvevan_B_to_C varchar(20), Metier varchar(50), Statut varchar(50), Role varchar(50), Signataire integer, Date_Debut_Partenariat date, Date_Fin_Partenariat date, Num_Structure varchar(9), Structure_ID varchar(22), Moach_ID varchar(22))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
                       

            RaiseEvent Send_Message("Moach : Table créée")
                       

            ' The batch builds the query in two stages. @MyString first holds the source SELECT,
            ' then is overwritten by an INSERT whose OPENQUERY text is that SELECT with each quote
            ' doubled by REPLACE, since OPENQUERY takes its query as a string literal. EXEC then
            ' runs the whole copy on the server, so no row passes through this program.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL & "set @MyString =  '"
            ChaineSQL = ChaineSQL & "SELECT HABFOU.HABMOACH.NUMMOACH, HABFOU.HABMOACH.CIVILITEMOACH, HABFOU.HABMOACH.NOMMOACH, HABFOU.HABMOACH.PRENOMMOACH, HABFOU.HABADRESSEFOUR.ADRESSE1, HABFOU.HABADRESSEFOUR.ADRESSE2, HABFOU.HABADRESSEFOUR.COMPLEMENTADRESSE, HABFOU.HABADRESSEFOUR.CODPOSTAL, HABFOU.HABADRESSEFOUR.VILLE, HABFOU.HABMOACH.DATNAISSANCE, HABFOU.HABMOACH.DATPRISEFONCTION, HABFOU.HABMOACH.NUMARCHITECTE, HABFOU.HABMOACH.FORMATION, HABFOU.HABMOACH.DIPLOME, HABFOU.HABMOACH.ETABLISSEMENT, HABFOU.HABMOACH.DATOBTDIPLOME, HABFOU.HABMOACH.NUMCAMIFBTOC, HABFOU.HABMETIER.LIBELLE as LIBME, HABFOU.HABSTATUT.LIBELLE as LIBST, HABFOU.HABROLEMOACH.LIBELLE as LIBRO, HABFOU.HABMOACH.SIGNATAIRE, HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABMOACH.STRUCTURE_ID, HABFOU.HABMOACH.MOACH_ID "
            ChaineSQL = ChaineSQL & "FROM ((((HABFOU.HABMOACH LEFT JOIN HABFOU.HABADRESSEFOUR ON HABFOU.HABMOACH.ADRESSE_ID = HABFOU.HABADRESSEFOUR.ADRESSE_ID) LEFT JOIN HABFOU.HABMETIER ON HABFOU.HABMOACH.METIER_ID = HABFOU.HABMETIER.METIER_ID) LEFT JOIN HABFOU.HABSTATUT ON HABFOU.HABMOACH.STATUT_ID = HABFOU.HABSTATUT.STATUT_ID) LEFT JOIN HABFOU.HABROLEMOACH ON HABFOU.HABMOACH.ROLE_ID = HABFOU.HABROLEMOACH.ROLEMOACH_ID) LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABFOU.HABMOACH.STRUCTURE_ID = HABFOU.HABSTRUCTURECCH.STRUCTURE_ID' "
            ' The INSERT column list leaves out Date_Debut_Partenariat and Date_Fin_Partenariat.
            ' The 24 names must stay in the same order as the 24 SELECT columns because SELECT *
            ' maps them by position, so adding a column means editing both lists together.
            ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Moach ( Num_Moach, Civilite, Nom, Prenom, Adresse1, Adresse2, Complement_Adresse, CP, Ville, Date_Naissance, Date_Prise_Fonction, Num_Architecte, Formation, Diplome, Etablissement, Date_Obtenu_Diplome, Num_Torvevan_B_to_C, Metier, Statut, Role, Signataire, Num_Structure, Structure_ID, Moach_ID ) "
            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Moach : Données récupèrées")

            'Modif Partenariat
            ChaineSQL = "SELECT * FROM OPENQUERY(SS_HABICOPY,'SELECT HABFOU.HABCONTRATPART.STRUCTURE_ID, HABFOU.HABCONTRATPART.DATDEBCONTRATPART, HABFOU.HABCONTRATPART.DATFINCONTRATPART "
            ChaineSQL = ChaineSQL & "FROM HABFOU.HABCONTRATPART "
            ChaineSQL = ChaineSQL & "ORDER BY HABFOU.HABCONTRATPART.STRUCTURE_ID, HABFOU.HABCONTRATPART.DATDEBCONTRATPART DESC')"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)           

            ' A second connection carries the UPDATEs while the first still holds the open
            ' contract reader.
            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            ' An empty result skips the loop, leaving both partnership dates NULL in every row.
            If Init._CON_SQLSERVER_.Reader.RecordCount <> 0 Then
                Init._CON_SQLSERVER_.Reader.MoveFirst()
                Do Until Init._CON_SQLSERVER_.Reader.EOF
                    Cpt = Cpt + 1
                    ' A missing date is written as NULL, a date in ISO form whatever the regional
                    ' settings.
                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("DATDEBCONTRATPART").Value) Then
                        D_Debut = "NULL"
                    Else
                        D_Debut = "'" & Format(Init._CON_SQLSERVER_.Reader.Fields("DATDEBCONTRATPART").Value, "yyyy-MM-dd") & "'"
                    End If
                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("DATFINCONTRATPART").Value) Then
                        D_Fin = "NULL"
                    Else
                        D_Fin = "'" & Format(Init._CON_SQLSERVER_.Reader.Fields("DATFINCONTRATPART").Value, "yyyy-MM-dd") & "'"
                    End If
                    ' Only rows flagged Signataire=1 receive the dates; other rows of the same
                    ' structure keep NULL. Quotes inside the key are doubled so the value stays
                    ' one SQL literal.
                    ChaineSQL = "UPDATE Moach Set Date_Debut_Partenariat=" & D_Debut & ", Date_Fin_Partenariat=" & D_Fin & " WHERE Structure_ID='" & Replace(Convert.ToString(Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value), "'", "''") & "' AND Signataire=1"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                    ' Skips the remaining, older contracts of the current structure: the reader
                    ' advances until Structure_ID changes or EOF, so each structure is updated
                    ' once. Example: rows (S1 newer), (S1 older), (S2) give one UPDATE for S1 with
                    ' the newer dates, then the outer loop resumes at S2.
                    St_Encours = Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value
                    FindDate = False
                    Do While Not Init._CON_SQLSERVER_.Reader.EOF And FindDate = False
                        If Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value = St_Encours Then
                            Init._CON_SQLSERVER_.Reader.MoveNext()
                        Else
                            FindDate = True
                        End If
                    Loop
                    ' Cpt counts structures while RecordCount counts contract rows, so the
                    ' displayed counter can finish below the total.
                    RaiseEvent Statut_Actu("Moach : Modif données  - " & Cpt & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)
                Loop
            End If

            ' Structure_ID is dropped only here, after the loop that matches on it; removing it
            ' earlier would make every UPDATE above fail.
            ChaineSQL = "ALTER TABLE Moach DROP COLUMN Structure_ID"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Moach : Données modifiées")

            Main_Moach = True
        Catch ex As Exception
            ' The error is sent as a message prefixed [ERR] and written to the log with the method
            ' name, then reported as False instead of propagating.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Moach:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds StructureCCH from three loads, one per NUMSTRUCTURE prefix (MOE, FDV, VMO). It then
    ''' runs the follow-up calls for the columns the loads leave empty: RIB, Moach_Signataire,
    ''' Statut, Motif_Indispo and the two unavailability dates. Returns True only if no exception
    ''' reaches this method.
    ''' </summary>
    Private Function Main_StructureCCH() As Boolean
        Try
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "StructureCCH", Type_Base.TBSQLServer)

            'Creation de la table
            ChaineSQL = "Create table StructureCCH (Num_Structure varchar(9), Num_Agregat varchar(10), Raison_Sociale varchar(50), Statut_Juridique varchar(70), Num_Region varchar(22), Nom_Representant varchar(50), Nom_Fournisseur varchar(50), Prenom_Fournisseur varchar(50), Siret varchar(14), Siren varchar(9), RIB varchar(25), Date_Creation date, Moach_Signataire integer, Statut varchar(30), Type_Structure varchar(50), Disponible integer, Motif_Indispo varchar(50), Date_Debut_Indispo date, Date_Fin_Indispo date, Exempte_RC integer, Exempte_RD integer, Structure_ID varchar(22), Exempte_TVA integer, Sous_Traitant integer)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("StructureCCH : Table créée")

            ' Same two-stage @MyString pattern as in Main_Moach. Inside the first literal,
            ' char(39) supplies the quotes around MOE%, so the stored SELECT ends with LIKE
            ' 'MOE%'. REPLACE then doubles those quotes when the text is embedded in OPENQUERY.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL & "set @MyString =  '"
            ' This first load differs from the other two. Num_Region takes HABCCH.REGION rather
            ' than HABSTRUCTURECCH.NUMREGION, and SOUSTRAITANT fills Sous_Traitant, which stays
            ' NULL for FDV and VMO rows. Each INSERT list must match its SELECT column by column:
            ' 18 columns here, 17 in the next two loads.
            ChaineSQL = ChaineSQL & "SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABCCH.NUMCCH, HABFOU.HABSTRUCTURECCH.RAISONSOCIALE, HABFOU.HABSTATUTJURIDIQUE.LIBELLE as lib, HABFOU.HABCCH.REGION, HABFOU.HABSTRUCTURECCH.NOMREPRESENTANT, HABFOU.HABSTRUCTURECCH.NOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.PRENOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.SIRET, HABFOU.HABSTRUCTURECCH.SIREN, HABFOU.HABSTRUCTURECCH.DATCREATION, HABFOU.HABTYPSTRUCTURE.LIBELLE, HABFOU.HABSTRUCTURECCH.DISPONIBLE, HABFOU.HABSTRUCTURECCH.EXEMPTERC, HABFOU.HABSTRUCTURECCH.EXEMPTERD, HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABSTRUCTURECCH.EXEMPTETVA, HABFOU.HABSTRUCTURECCH.SOUSTRAITANT "
            ChaineSQL = ChaineSQL & "FROM (HABFOU.HABADRESSEFOUR RIGHT JOIN (HABFOU.HABSTATUTJURIDIQUE RIGHT JOIN (HABFOU.HABSTRUCTURECCH LEFT JOIN HABFOU.HABCCH ON HABFOU.HABSTRUCTURECCH.CCH_ID = HABFOU.HABCCH.CCH_ID) ON HABFOU.HABSTATUTJURIDIQUE.STATUTJURIDIQUE_ID = HABFOU.HABSTRUCTURECCH.STATUTJURIDIQUE_ID) ON HABFOU.HABADRESSEFOUR.ADRESSE_ID = HABFOU.HABSTRUCTURECCH.ADRESSE_ID) LEFT JOIN HABFOU.HABTYPSTRUCTURE ON HABFOU.HABSTRUCTURECCH.TYPSTRUCTURE_ID = HABFOU.HABTYPSTRUCTURE.TYPSTRUCTURE_ID WHERE HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE LIKE ' + char(39) + 'MOE%' + char(39) + ''"
            ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO StructureCCH ( Num_Structure, Num_Agregat, Raison_Sociale, Statut_Juridique, Num_Region, Nom_Representant, Nom_Fournisseur, Prenom_Fournisseur, Siret, Siren, Date_Creation, Type_Structure, Disponible, Exempte_RC, Exempte_RD, Structure_ID, Exempte_TVA, Sous_Traitant ) "
            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("StructureCCH : Données récupèrées 1/3")

            ' The FDV and VMO loads are identical except for the LIKE prefix; structures with any
            ' other prefix are not loaded into StructureCCH.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL & "set @MyString =  '"
            ChaineSQL = ChaineSQL & "SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABCCH.NUMCCH, HABFOU.HABSTRUCTURECCH.RAISONSOCIALE, HABFOU.HABSTATUTJURIDIQUE.LIBELLE as lib, HABFOU.HABSTRUCTURECCH.NUMREGION, HABFOU.HABSTRUCTURECCH.NOMREPRESENTANT, HABFOU.HABSTRUCTURECCH.NOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.PRENOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.SIRET, HABFOU.HABSTRUCTURECCH.SIREN, HABFOU.HABSTRUCTURECCH.DATCREATION, HABFOU.HABTYPSTRUCTURE.LIBELLE, HABFOU.HABSTRUCTURECCH.DISPONIBLE, HABFOU.HABSTRUCTURECCH.EXEMPTERC, HABFOU.HABSTRUCTURECCH.EXEMPTERD, HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABSTRUCTURECCH.EXEMPTETVA "
            ChaineSQL = ChaineSQL & "FROM (HABFOU.HABADRESSEFOUR RIGHT JOIN (HABFOU.HABSTATUTJURIDIQUE RIGHT JOIN (HABFOU.HABSTRUCTURECCH LEFT JOIN HABFOU.HABCCH ON HABFOU.HABSTRUCTURECCH.CCH_ID = HABFOU.HABCCH.CCH_ID) ON HABFOU.HABSTATUTJURIDIQUE.STATUTJURIDIQUE_ID = HABFOU.HABSTRUCTURECCH.STATUTJURIDIQUE_ID) ON HABFOU.HABADRESSEFOUR.ADRESSE_ID = HABFOU.HABSTRUCTURECCH.ADRESSE_ID) LEFT JOIN HABFOU.HABTYPSTRUCTURE ON HABFOU.HABSTRUCTURECCH.TYPSTRUCTURE_ID = HABFOU.HABTYPSTRUCTURE.TYPSTRUCTURE_ID WHERE HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE LIKE ' + char(39) + 'FDV%' + char(39) + ''"
            ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO StructureCCH ( Num_Structure, Num_Agregat, Raison_Sociale, Statut_Juridique, Num_Region, Nom_Representant, Nom_Fournisseur, Prenom_Fournisseur, Siret, Siren, Date_Creation, Type_Structure, Disponible, Exempte_RC, Exempte_RD, Structure_ID, Exempte_TVA ) "
            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("StructureCCH : Données récupèrées 2/3")

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL & "set @MyString =  '"
            ChaineSQL = ChaineSQL & "SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABCCH.NUMCCH, HABFOU.HABSTRUCTURECCH.RAISONSOCIALE, HABFOU.HABSTATUTJURIDIQUE.LIBELLE as lib, HABFOU.HABSTRUCTURECCH.NUMREGION, HABFOU.HABSTRUCTURECCH.NOMREPRESENTANT, HABFOU.HABSTRUCTURECCH.NOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.PRENOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.SIRET, HABFOU.HABSTRUCTURECCH.SIREN, HABFOU.HABSTRUCTURECCH.DATCREATION, HABFOU.HABTYPSTRUCTURE.LIBELLE, HABFOU.HABSTRUCTURECCH.DISPONIBLE, HABFOU.HABSTRUCTURECCH.EXEMPTERC, HABFOU.HABSTRUCTURECCH.EXEMPTERD, HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABSTRUCTURECCH.EXEMPTETVA "
            ChaineSQL = ChaineSQL & "FROM (HABFOU.HABADRESSEFOUR RIGHT JOIN (HABFOU.HABSTATUTJURIDIQUE RIGHT JOIN (HABFOU.HABSTRUCTURECCH LEFT JOIN HABFOU.HABCCH ON HABFOU.HABSTRUCTURECCH.CCH_ID = HABFOU.HABCCH.CCH_ID) ON HABFOU.HABSTATUTJURIDIQUE.STATUTJURIDIQUE_ID = HABFOU.HABSTRUCTURECCH.STATUTJURIDIQUE_ID) ON HABFOU.HABADRESSEFOUR.ADRESSE_ID = HABFOU.HABSTRUCTURECCH.ADRESSE_ID) LEFT JOIN HABFOU.HABTYPSTRUCTURE ON HABFOU.HABSTRUCTURECCH.TYPSTRUCTURE_ID = HABFOU.HABTYPSTRUCTURE.TYPSTRUCTURE_ID WHERE HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE LIKE ' + char(39) + 'VMO%' + char(39) + ''"
            ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO StructureCCH ( Num_Structure, Num_Agregat, Raison_Sociale, Statut_Juridique, Num_Region, Nom_Representant, Nom_Fournisseur, Prenom_Fournisseur, Siret, Siren, Date_Creation, Type_Structure, Disponible, Exempte_RC, Exempte_RD, Structure_ID, Exempte_TVA ) "
            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("StructureCCH : Données récupèrées 3/3")

            'MAJ RIB
            MOD_RIB_MOE()
            'MAJ_Moach_Signataire
            MOACH_TO_MOE()
            'MAJ indispo MOE
            Indispo_MOE()
            'MAJ MOTIF Indispo MOE
            Motif_Indispo_MOE()

            ' MOD_RIB_MOE catches its own errors and its Boolean result is discarded, so a failed
            ' RIB update is logged but this method can still return True.
            Main_StructureCCH = True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_StructureCCH:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills StructureCCH.RIB by joining four bank fields for each source structure and writing
    ''' them with one UPDATE per row. Returns False after logging if any step throws.
    ''' </summary>
    Private Function MOD_RIB_MOE() As Boolean
        Try
            ' The source query reads every structure regardless of prefix; rows whose NUMSTRUCTURE
            ' was not loaded match nothing in the UPDATE and change no row.
            ChaineSQL = "SELECT * FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL = ChaineSQL & "SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABSTRUCTURECCH.CODBANQUE, HABFOU.HABSTRUCTURECCH.CODGUICHET, HABFOU.HABSTRUCTURECCH.NUMCOMPTE, HABFOU.HABSTRUCTURECCH.CLERIB "
            ChaineSQL = ChaineSQL & "FROM HABFOU.HABSTRUCTURECCH ORDER BY HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE"
            ChaineSQL = ChaineSQL & "')"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            Dim RIB As String
            Dim Cpt As Integer = 0
            If Init._CON_SQLSERVER_.Reader.RecordCount <> 0 Then
                Init._CON_SQLSERVER_.Reader.MoveFirst()
                Do Until Init._CON_SQLSERVER_.Reader.EOF
                    Cpt = Cpt + 1
                    ' Only CodBanque is tested for NULL; when it is NULL the RIB becomes an empty
                    ' string, written as '' rather than NULL. Otherwise the four parts are joined
                    ' without separator, so parts "A1", "B2", "C3", "D4" give "A1B2C3D4".
                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("CodBanque").Value) Then
                        RIB = ""
                    Else
                        RIB = Init._CON_SQLSERVER_.Reader.Fields("CodBanque").Value & Init._CON_SQLSERVER_.Reader.Fields("CodGuichet").Value & Init._CON_SQLSERVER_.Reader.Fields("NumCompte").Value & Init._CON_SQLSERVER_.Reader.Fields("CleRIB").Value
                    End If

                    ChaineSQL = "UPDATE StructureCCH Set RIB='" & Replace(RIB, "'", "''") & "' WHERE Num_Structure='" & Replace(Convert.ToString(Init._CON_SQLSERVER_.Reader.Fields("NumStructure").Value), "'", "''") & "'"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                    ' Unlike Main_Moach, every row is processed and counted, so Cpt reaches
                    ' RecordCount on the last row.
                    Init._CON_SQLSERVER_.Reader.MoveNext()
                    RaiseEvent Statut_Actu("StructureCCH : Modif données 1/4 - " & Cpt & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)
                Loop
            End If
            ' The reader and the second connection are released and the shared Init fields reset
            ' to Nothing, so later code must open them again before use.
            Init._CON_SQLSERVER_.Reader.Close()
            Init._CON_SQLSERVER_.Reader = Nothing

            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("MOD_RIB_MOE:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

#End Region


End Class
