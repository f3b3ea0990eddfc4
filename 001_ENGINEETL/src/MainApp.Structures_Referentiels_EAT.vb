' Rebuilds reference tables in the SQL Server output database from the SS_HABICOPY linked server.
' Each method drops its target table and then refills it. Some methods create the table and fill
' it with an INSERT that reads the remote query through OPENQUERY. Others hand a source table name
' and a target name to Transfer_Table_LnkORACLE_SQLSERVER. All of them build their SQL in the
' shared ChaineSQL field, so it only ever holds the statement built last. They report progress
' through Send_Message. Any exception is caught, logged with the method name, and turned into a
' False return, so one failed table does not stop the caller.
Imports ETL_FCT_GENE
Imports System.Data.OleDb
Imports Oracle.DataAccess.Client

Partial Public Class MainApp
    'Var Message Envoyé vers l'IHM

    Private Function Main_StructureCCH_Competence() As Boolean
        ' Builds one row per distinct structure, sector and competence label, then sets two 0/1
        ' flags from the raw rows kept in TmpStructureCCH_Competence. The temp table must stay in
        ' place until the last flag update has read it.
        Try
            'Ajouts 18/07/2014
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "StructureCCH_Competence", Type_Base.TBSQLServer)
            ' The temp table is also dropped here, at the start. A failed earlier run skips the
            ' final drop, and SELECT INTO below would fail if the table already existed.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TmpStructureCCH_Competence", Type_Base.TBSQLServer)

            ' Only the first three columns are filled by the INSERT. Mono_Travaux and
            ' Multi_Travaux stay NULL until the updates further down.
            ChaineSQL = "Create table StructureCCH_Competence (Num_Structure varchar(9), Num_Secteur varchar(255), Competence varchar(255), Mono_Travaux int, Multi_Travaux int)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("StructureCCH_Competence : Table créée")


            ' SELECT INTO creates TmpStructureCCH_Competence from the shape of the remote result.
            ' Its columns take the remote names MOACHSC, NUMSECTEUR, LIBELLE and MULTITRAVAUX, and
            ' the later statements refer to those names.
            ChaineSQL = "SELECT * INTO TmpStructureCCH_Competence FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL = ChaineSQL + "SELECT HABOFF.HABCOMPETENCEMOACH.MOACHSC, HABOFF.HABSECTEUR.NUMSECTEUR, HABOFF.HABTRAVDETAILLE.LIBELLE, HABOFF.HABTRAVCOMPETENCE.MULTITRAVAUX "
            ChaineSQL = ChaineSQL + "FROM (((HABOFF.HABCOMPETENCEMOACH LEFT JOIN HABOFF.HABSECTEUR ON HABOFF.HABCOMPETENCEMOACH.SECTEUR_ID = HABOFF.HABSECTEUR.SECTEUR_ID) LEFT JOIN HABOFF.HABTRAVCOMPETENCE ON HABOFF.HABCOMPETENCEMOACH.COMPETENCEMOACH_ID = HABOFF.HABTRAVCOMPETENCE.COMPETENCEMOACH_ID) LEFT JOIN HABOFF.HABTRAVOFFRE ON HABOFF.HABTRAVCOMPETENCE.TRAVOFFRE_ID = HABOFF.HABTRAVOFFRE.TRAVOFFRE_ID) LEFT JOIN HABOFF.HABTRAVDETAILLE ON HABOFF.HABTRAVOFFRE.TRAVDETAILLE_ID = HABOFF.HABTRAVDETAILLE.TRAVDETAILLE_ID "
            ' Because this filter runs remotely after the LEFT JOINs, it drops any competence
            ' whose join chain never reaches a detailed work label.
            ChaineSQL = ChaineSQL + "WHERE HABOFF.HABTRAVDETAILLE.LIBELLE is not null "

            ChaineSQL = ChaineSQL + "ORDER BY HABOFF.HABCOMPETENCEMOACH.MOACHSC, HABOFF.HABSECTEUR.NUMSECTEUR, HABOFF.HABTRAVDETAILLE.LIBELLE')"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "INSERT INTO StructureCCH_Competence (Num_Structure,Num_Secteur,Competence)"
            ' GROUP BY turns duplicates into a single row. Suppose the raw data has (S1, 10,
            ' Peinture) twice, once with MULTITRAVAUX 1 and once with 0. It gives one row here,
            ' and the flags below record both values.
            ChaineSQL = ChaineSQL + " SELECT MOACHSC,NUMSECTEUR,LIBELLE FROM TmpStructureCCH_Competence GROUP BY MOACHSC,NUMSECTEUR,LIBELLE"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Turns NULL competences into empty strings, so that Competence compares as a value
            ' rather than as NULL.
            ChaineSQL = "UPDATE StructureCCH_Competence SET Competence='' WHERE Competence IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'On init à 0 puis on passe les champs a 1 si MT=1 et MO=0
            ChaineSQL = "UPDATE StructureCCH_Competence SET Multi_Travaux=0"
            ' Both flags are set to 0 before any is set to 1, so rows with no match end at 0
            ' instead of NULL.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE StructureCCH_Competence SET Mono_Travaux=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' The subquery is correlated on the outer row's Competence and matched on
            ' Num_Structure, but not on sector. Take a raw row (S1, 10, Peinture, 1). It sets
            ' Multi_Travaux=1 on every S1/Peinture row, including the one for sector 20.
            ChaineSQL = "UPDATE StructureCCH_Competence SET Multi_Travaux=1 WHERE Num_Structure IN("
            ChaineSQL = ChaineSQL + "SELECT MOACHSC FROM TmpStructureCCH_Competence WHERE MultiTravaux=1 AND "
            ChaineSQL = ChaineSQL + "StructureCCH_Competence.Competence = TmpStructureCCH_Competence.Libelle)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This runs independently of the Multi update. With raw rows (S1, 10, Peinture, 1) and
            ' (S1, 20, Peinture, 0), each S1/Peinture row ends with Multi_Travaux=1 and
            ' Mono_Travaux=1.
            ChaineSQL = "UPDATE StructureCCH_Competence SET Mono_Travaux=1 WHERE Num_Structure IN("
            ChaineSQL = ChaineSQL + "SELECT MOACHSC FROM TmpStructureCCH_Competence WHERE MultiTravaux=0 AND "
            ChaineSQL = ChaineSQL + "StructureCCH_Competence.Competence = TmpStructureCCH_Competence.Libelle)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This drop comes last because every statement above reads the temp table. On an
            ' exception it is skipped, which is why the method also drops the table at its start.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TmpStructureCCH_Competence", Type_Base.TBSQLServer)

            Return True
        Catch e As Exception
            ' Sends the error to the interface, then logs it with the method name through
            ' FCT_GENE.Afficher_Erreur. The call passes Init._LOG_FILE_ and 1024 * 1024
            ' (1,048,576). Returning False lets the caller see which table failed.
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_StructureCCH_Competence:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_StructureCCH_Fournisseur() As Boolean
        ' Copies links between artisans and structures into StructureCCH_Fournisseur. ARTISAN_ID
        ' is stored as Fournisseur_ID, and the LEFT JOIN keeps links whose structure is missing,
        ' with Num_Structure left NULL.
        Try
            'Ajouts 18/07/2014
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "StructureCCH_Fournisseur", Type_Base.TBSQLServer)

            ChaineSQL = "Create table StructureCCH_Fournisseur (Structure_Artisan_ID varchar(22), Num_Structure varchar(9), Fournisseur_ID varchar(22))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("StructureCCH_Fournisseur : Table créée")

            'Ajouts 18/07/2014
            ChaineSQL = "declare @MyString varchar(max)"
            ' The first SET holds the remote SELECT as plain text. That text is still SQL Server
            ' syntax here, so its own quotes would end the literal if embedded directly.
            ChaineSQL = ChaineSQL + "set @MyString =  '"
            ChaineSQL = ChaineSQL + "SELECT HABFOU.HABSTRUCTUREARTISAN.STRUCTURE_ARTISAN_ID, HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABSTRUCTUREARTISAN.ARTISAN_ID "
            ChaineSQL = ChaineSQL + "FROM HABFOU.HABSTRUCTUREARTISAN LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABFOU.HABSTRUCTUREARTISAN.STRUCTURE_ID = HABFOU.HABSTRUCTURECCH.STRUCTURE_ID' "
            ' The second SET overwrites the variable with an INSERT around OPENQUERY. REPLACE
            ' doubles each single quote in the saved query, so the query can sit inside
            ' OPENQUERY's quoted argument. OPENQUERY only accepts a literal string, which is why
            ' the text is built and then run through EXEC.
            ChaineSQL = ChaineSQL + "set @MyString =  N' INSERT INTO StructureCCH_Fournisseur ( Structure_Artisan_ID, Num_Structure, Fournisseur_ID ) "
            ' SELECT * fills the INSERT columns by position. The remote column order must
            ' therefore match the column list above.
            ChaineSQL = ChaineSQL + " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL + " EXEC    (@MyString)"
            ' The declare, both SETs and the EXEC go to SQL Server as a single batch, because
            ' @MyString only lives within that batch.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("StructureCCH_Fournisseur : Données récupèrées")

            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_StructureCCH_Fournisseur:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_StructureCCH_Indispo() As Boolean
        ' Copies structure unavailability periods into StructureCCH_Indispo, using the same
        ' dynamic OPENQUERY pattern as the supplier table.
        Try
            'Ajouts 18/07/2014
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "StructureCCH_Indispo", Type_Base.TBSQLServer)

            ChaineSQL = "Create table StructureCCH_Indispo (Indispo_Structure_ID varchar(22), Date_Debut_Indispo date, Date_Fin_Indispo date, Motif_Indispo varchar(50), Num_Structure varchar(9), Type_Indispo varchar(8))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("StructureCCH_Indispo : Table créée")

            'Ajouts 18/07/2014
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL + "set @MyString =  '"
            ChaineSQL = ChaineSQL + "SELECT HABFOU.HABINDISPOSTRUCTURE.INDISPOSTRUCTURE_ID, HABFOU.HABINDISPOSTRUCTURE.DATDEBINDISPO, HABFOU.HABINDISPOSTRUCTURE.DATFININDISPO, HABFOU.HABMOTIFINDISPOSTRUCTURE.LIBELLE, HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABINDISPOSTRUCTURE.TYPEINDISPO "
            ' Both joins are LEFT joins, so an unavailability with an unknown reason or structure
            ' is still copied, with NULL in Motif_Indispo or Num_Structure.
            ChaineSQL = ChaineSQL + "FROM (HABFOU.HABINDISPOSTRUCTURE LEFT JOIN HABFOU.HABMOTIFINDISPOSTRUCTURE ON HABFOU.HABINDISPOSTRUCTURE.MOTIFINDISPO_ID = HABFOU.HABMOTIFINDISPOSTRUCTURE.MOTIFINDISPOSTRUCTURE_ID) LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABFOU.HABINDISPOSTRUCTURE.STRUCTURE_ID = HABFOU.HABSTRUCTURECCH.STRUCTURE_ID' "
            ChaineSQL = ChaineSQL + "set @MyString =  N' INSERT INTO StructureCCH_Indispo ( Indispo_Structure_ID, Date_Debut_Indispo, Date_Fin_Indispo, Motif_Indispo, Num_Structure, Type_Indispo ) "
            ChaineSQL = ChaineSQL + " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL + " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("StructureCCH_Indispo : Données récupèrées")

            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_StructureCCH_Indispo:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_Equipe_Regionale() As Boolean
        ' Builds Equipe_Regionale from staff records, their links to CCH entities and the
        ' structures of those entities. The result has one row per employee and structure reached.
        Try
            'Ajouts 18/07/2014
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Equipe_Regionale", Type_Base.TBSQLServer)

            ChaineSQL = "Create table Equipe_Regionale (Login varchar(8), Nom_Employe varchar(50), Prenom_Employe varchar(50), Role_Employe varchar(50), Region varchar(22), Num_Structure varchar(9), Date_Deb_Fonction Date, Date_Fin_Fonction Date)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Equipe_Regionale : Table créée")

            'Ajouts 18/07/2014
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL + "set @MyString =  '"
            ChaineSQL = ChaineSQL + "SELECT HABFOU.HABPERSONNELCH.USEREMPLOYE, HABFOU.HABPERSONNELCH.NOMEMPLOYE, HABFOU.HABPERSONNELCH.PRENOMEMPLOYE, HABFOU.HABROLEPERSCH.LIBELLE, HABFOU.HABCCH.REGION, HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABPERSONNELCH.DATDEBVAL, HABFOU.HABPERSONNELCH.DATFINVAL "
            ' The RIGHT JOIN starts from every HABPERSONNELCH employee, even one with no
            ' correspondent link. The WHERE clause then keeps only employees whose chain reaches a
            ' structure. An employee whose CCH has two structures gives two rows.
            ChaineSQL = ChaineSQL + "FROM (((HABFOU.HABCCH_CORRESPONDANTCH RIGHT JOIN HABFOU.HABPERSONNELCH ON HABFOU.HABCCH_CORRESPONDANTCH.EMPLOYE_ID = HABFOU.HABPERSONNELCH.EMPLOYE_ID) LEFT JOIN HABFOU.HABCCH ON HABFOU.HABCCH_CORRESPONDANTCH.CCH_ID = HABFOU.HABCCH.CCH_ID) LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABFOU.HABCCH.CCH_ID = HABFOU.HABSTRUCTURECCH.CCH_ID) LEFT JOIN HABFOU.HABROLEPERSCH ON HABFOU.HABPERSONNELCH.ROLE_ID = HABFOU.HABROLEPERSCH.ROLE_ID "
            ChaineSQL = ChaineSQL + "WHERE (((HABFOU.HABSTRUCTURECCH.NumStructure) Is Not Null)) "
            ChaineSQL = ChaineSQL + "ORDER BY HABFOU.HABPERSONNELCH.USEREMPLOYE, HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE' "
            ' The remote SELECT lists eight columns in the same order as this INSERT list.
            ' USEREMPLOYE goes to Login and DATDEBVAL/DATFINVAL go to the function dates.
            ChaineSQL = ChaineSQL + "set @MyString =  N' INSERT INTO Equipe_Regionale ( Login, Nom_Employe, Prenom_Employe, Role_Employe, Region, Num_Structure, Date_Deb_Fonction, Date_Fin_Fonction ) "
            ChaineSQL = ChaineSQL + " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL + " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Equipe_Regionale : Données récupèrées")

            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_Equipe_Regionale:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_Secteur() As Boolean
        ' Rebuilds the Secteur table from the remote sectors, with their region number and postal
        ' codes.
        Try
            'Ajouts 18/07/2014
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Secteur", Type_Base.TBSQLServer)

            ChaineSQL = "Create table Secteur (Num_Secteur varchar(255), Region varchar(255), Code_Postal varchar(5), Libelle_Secteur varchar(255))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Secteur : Table créée")

            'Ajouts 18/07/2014
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL + "set @MyString =  '"
            ChaineSQL = ChaineSQL + "SELECT HABOFF.HABSECTEUR.NUMSECTEUR, HABOFF.HABREGION.NUMREGION, HABOFF.HABCODPOSTAUX.NUMCODPOSTAUX, HABOFF.HABSECTEUR.LIBELLE "
            ' Joining postal codes gives one row per sector and postal code. A sector with no
            ' postal code still gives one row, with Code_Postal NULL.
            ChaineSQL = ChaineSQL + "FROM (HABOFF.HABSECTEUR LEFT JOIN HABOFF.HABREGION ON HABOFF.HABSECTEUR.REGION_ID = HABOFF.HABREGION.REGION_ID) LEFT JOIN HABOFF.HABCODPOSTAUX ON HABOFF.HABSECTEUR.SECTEUR_ID = HABOFF.HABCODPOSTAUX.SECTEUR_ID' "
            ChaineSQL = ChaineSQL + "set @MyString =  N' INSERT INTO Secteur ( Num_Secteur, Region, Code_Postal, Libelle_Secteur ) "
            ChaineSQL = ChaineSQL + " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL + " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This message text is what the interface receives when the Secteur load ends.
            RaiseEvent Send_Message("Moach : Données récupèrées")

            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_Secteur:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Avenant_EAT() As Boolean
        ' Drops Avenant_EAT and then passes the source table HABAFF.HABAVENANTEAT and the target
        ' name to Transfer_Table_LnkORACLE_SQLSERVER, which receives no column list.
        Try
            RaiseEvent Send_Message("Debut Avenant_EAT")

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Avenant_EAT", Type_Base.TBSQLServer)

            ' Only the two table names are passed, so the target is named Avenant_EAT whatever the
            ' source is called.
            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.HABAVENANTEAT", "Avenant_EAT")

            RaiseEvent Send_Message("Fin Avenant_EAT")

            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Avenant_EAT:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_COD_Support() As Boolean
        ' Same drop-then-transfer sequence for COD_Support. Unlike Avenant_EAT, no end message is
        ' sent on success.
        Try
            RaiseEvent Send_Message("Debut Main_COD_Support")
            'Création de la table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "COD_Support", Type_Base.TBSQLServer)

            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.HABCODSUPPORT", "COD_Support")
            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_COD_Support:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Contrat_EAT() As Boolean
        ' Creates Contrat_EAT with an explicit column list, then fills it from the remote contract
        ' table joined to reasons, catalogue prices and cases.
        Try
            RaiseEvent Send_Message("Début Contrat EAT")
            'Drop de la table pour partir d'une base propre
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Contrat_EAT", Type_Base.TBSQLServer)
            RaiseEvent Send_Message("Contrat_EAT : Table dropée")


            'Creation de la table
            ChaineSQL = "create table Contrat_EAT(Contrat_EAT_ID varchar(22), Version integer, Etude_Thermique bit, "
            ChaineSQL = ChaineSQL & "Etude_Thermique_HT float, Etude_Thermique_TTC float, Plan_Masse bit, Vue_Plan bit, "
            ChaineSQL = ChaineSQL & "Facade bit, Perspective bit, Etude_HT float, Avenant bit, Avenant_ID varchar(22), "
            ChaineSQL = ChaineSQL & "Motif_CH_Non_Remise varchar(70), Motif_Refus_CH varchar(70), Contrat_Valide bit, "
            ChaineSQL = ChaineSQL & "Proposition_Travaux float, Remise_Commercial float, Prix_Catalogue_HT float, Revue_Documentaire_ID varchar(22), "
            ChaineSQL = ChaineSQL & "Date_Creation date, Delai_Remise integer, Etat_Lieux bit, Etat_Lieux_HT float, Etat_Lieux_TC float, "
            ChaineSQL = ChaineSQL & "Etude_Complement bit, Etude_Complement_HT float, Etude_Complement_TTC float, Budget_Previsionnel_TTC float, "
            ChaineSQL = ChaineSQL & "Duree_Validite_Lettre integer, Date_Remise date, Esquisse bit, Notice_Descriptive bit, Estimation bit, "
            ChaineSQL = ChaineSQL & "Notice_Point_Litige bit, Duree_Travaux_Previsionnel integer, Duree_Validite_Offre integer, Commentaires varchar(4000), "
            ChaineSQL = ChaineSQL & "Num_Affaire varchar(7), Accord_Client bit, Date_Accord_Client date, Proposition_Acceptee bit, Date_Reele_Remise_Etude date, "
            ChaineSQL = ChaineSQL & "Num_Facture_MOE varchar(8), Date_Facture_MOE date, Facture_MOE_TVA float, Facture_MOE_TTC float, Numero integer, Descriptif bit)"

            ' The table is created before the INSERT because the OPENQUERY INSERT needs the target
            ' to exist.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_EAT : Table créée")


            ' Here the parts are joined with & and each starts with a space, so the keywords stay
            ' separated inside the batch.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL & " set @MyString =  '"
            ' In VB, doubled quotes become single double quotes, giving Oracle quoted aliases for
            ' the two LIBELLE columns. Aliases do not matter to the positional INSERT, but this
            ' column order must follow the Contrat_EAT list exactly.
            ChaineSQL = ChaineSQL & " SELECT c.CONTRATEAT_ID,c.VERSION,c.ETUDETHERMIQUE,c.MTETUDETHERMIQUE,c.MTTTCETUDETHERMIQUE,c.PLANMASSE,c.VUEPLAN,c.FACADE,c.PERSPECTIVE,c.MTHTETUDE,c.AVENANT,c.AVENANT_ID,m.LIBELLE ""LIBELLE NON REMISE"",m2.LIBELLE ""LIBELLE REFUS"",c.VALIDECONTRATETUDE,c.MTPROPOSITIONTRAVAUX,c.REMISECOMMERCIALE,p.PRIXEAT,c.REVUE_DOCUMENTAIRE_ID,c.DATCREAT,c.DELAIREMISE,c.ETATLIEUX,c.MTHTETATLIEUX,c.MTTTCETATLIEUX,c.ETUDECOMPL,c.MTHTETUDECOMPL,c.MTTTCETUDECOMPL,c.BUDGETPREVTTC,c.DUREEVALIDLETTRE,c.DATREMISE,c.ESQUISSE,c.NOTICEDESC,c.ESTIMATION,c.NOTICEPOINTLITIG,c.DUREEPREVTRAV,c.DUREEVALIDOFFRE,c.COMMENTTRAVAUX,a.AFFAIRECLIENT,c.ACCORDCLIENT,c.DATACCORDCLIENT,c.PROPOSITIONACCEPTEE,c.DATREELREMISEETUDE,c.NUMFACMOE,c.DATFACMOE,c.MTTVA,c.MTTTC,c.NUMERO,c.DESCRIPTIF"
            ChaineSQL = ChaineSQL & " FROM HABAFF.HABCONTRATEAT c"
            ' HABMOTIF is joined twice, under aliases m and m2, so the non-delivery reason and the
            ' refusal reason each get their own label.
            ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF m ON c.MOTIFCHNONREMISE=m.MOTIF_ID"
            ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF m2 ON c.MOTIFREFUSCH=m2.MOTIF_ID"
            ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.PRIXCATALOGEAT p ON c.PRIX_CATALOG_EAT_ID=p.PRIXEAT_ID"
            ' This is an inner JOIN, unlike the others. A contract with no matching HABAFFAIRE row
            ' is left out of Contrat_EAT, while a missing reason or price only leaves NULL.
            ChaineSQL = ChaineSQL & " JOIN HABAFF.HABAFFAIRE a ON c.AFFAIRE_ID=a.AFFAIRE_ID '"

            ' Each name here lines up by position with the remote SELECT. Adding or moving a
            ' column means editing the CREATE TABLE, this list and the SELECT together.
            ChaineSQL = ChaineSQL & " set @MyString =  N' INSERT INTO Contrat_EAT ( Contrat_EAT_ID,Version,Etude_Thermique,Etude_Thermique_HT,Etude_Thermique_TTC,Plan_Masse,Vue_Plan,Facade,Perspective,Etude_HT,Avenant," & _
                "Avenant_ID,Motif_CH_Non_Remise,Motif_Refus_CH,Contrat_Valide,Proposition_Travaux,Remise_Commercial,Prix_Catalogue_HT,Revue_Documentaire_ID,Date_Creation," & _
                " Delai_Remise,Etat_Lieux,Etat_Lieux_HT," & _
                " Etat_Lieux_TC,Etude_Complement,Etude_Complement_HT,Etude_Complement_TTC,Budget_Previsionnel_TTC," & _
                " Duree_Validite_Lettre,Date_Remise,Esquisse,Notice_Descriptive,Estimation,Notice_Point_Litige," & _
                "Duree_Travaux_Previsionnel,Duree_Validite_Offre,Commentaires,Num_Affaire,Accord_Client," & _
                "Date_Accord_Client,Proposition_Acceptee,Date_Reele_Remise_Etude,Num_Facture_MOE,Date_Facture_MOE," & _
                "Facture_MOE_TVA,Facture_MOE_TTC,Numero,Descriptif)"

            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_EAT : Données Contrat EAT récupèrées")

            Return True
        Catch e As Exception
            ' Same handling as the other methods, but the message is prefixed ERR without brackets
            ' and the log uses the label Main_Contrat_EAT.
            RaiseEvent Send_Message("ERR" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_Contrat_EAT:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_HABAFF_HABBAREMEMARGE() As Boolean
        ' Rebuilds HABAFF_HABBAREMEMARGE by dropping it and passing HABAFF.HABBAREMEMARGE to the
        ' shared transfer routine.
        Try
            RaiseEvent Send_Message("Debut HABAFF_HABBAREMEMARGE")
            'Création de la table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "HABAFF_HABBAREMEMARGE", Type_Base.TBSQLServer)

            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.HABBAREMEMARGE", "HABAFF_HABBAREMEMARGE")
            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_HABAFF_HABBAREMEMARGE:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_HABAFF_HABBAREMETAUX() As Boolean
        ' Same drop-then-transfer sequence for HABAFF.HABBAREMETAUX into HABAFF_HABBAREMETAUX.
        Try
            RaiseEvent Send_Message("Debut HABAFF_HABBAREMETAUX")
            'Création de la table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "HABAFF_HABBAREMETAUX", Type_Base.TBSQLServer)

            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.HABBAREMETAUX", "HABAFF_HABBAREMETAUX")
            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_HABAFF_HABBAREMETAUX:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

    Private Function Main_HABAFF_HABMOTIF() As Boolean
        ' Copies HABAFF.HABMOTIF, the table that Contrat_EAT also reads remotely for its reason
        ' labels, into HABAFF_HABMOTIF.
        Try
            RaiseEvent Send_Message("Debut HABAFF_HABMOTIF")
            'Création de la table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "HABAFF_HABMOTIF", Type_Base.TBSQLServer)

            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.HABMOTIF", "HABAFF_HABMOTIF")
            Return True
        Catch e As Exception
            RaiseEvent Send_Message("[ERR]" & e.Message)
            FCT_GENE.Afficher_Erreur("Main_HABAFF_HABMOTIF:" & e.Message, Init._LOG_FILE_, 1024 * 1024)
            Return False
        End Try
    End Function

End Class
