' Rebuilds two output tables, Affaire_Travaux and Contrat_Avenant, on the SQL Server output
' database from data read through OPENQUERY on the SS_HABICOPY linked server. Each Main_ function
' drops and recreates its table, fills it with INSERT ... SELECT FROM OPENQUERY statements and
' then reshapes the rows with follow-up UPDATE statements. Progress goes out through Send_Message
' and Statut_Actu, and any exception is logged before the function returns False. All methods
' share the ChaineSQL field and the Init connections: _CON_SQLSERVER_ serves reads and single
' statements, and a freshly opened _CON_SQLSERVER_2_ takes work done while a reader on the first
' is being walked. Main_Contrat_Avenant calls MAJ_DTP and then MAJ_DTP_AVT at its end, and both
' rely on its IDs and Modele values already being in place.
Imports ETL_FCT_GENE
Partial Public Class MainApp

#Region "Affaire_Travaux"

    'Permet de remplir la table Affaire_Travaux
    Private Function Main_Affaire_Travaux() As Boolean
        ' An exception at any step ends the method where it stands, so the table can be left
        ' created but only partly filled, and the caller only sees False.
        Try
            'Supprimer Table Affaire_Travaux si elle éxiste
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Affaire_Travaux", Type_Base.TBSQLServer)

            ' The CREATE column order differs from the INSERT list below, where Type_Travaux_CCH
            ' sits later; only the INSERT list has to match the remote SELECT.
            ChaineSQL = "create table Affaire_Travaux(Num_Affaire_Travaux varchar(8), Num_Client varchar(10), Num_CCH_Affaire varchar(9), "
            ChaineSQL = ChaineSQL & "Num_CCH_Attribue varchar(9), Num_CCH_Responsable varchar(9), Date_Creation date,Date_Faisabilite date,Date_Reel_Creat date, "
            ChaineSQL = ChaineSQL & "Type_Travaux_Habitat varchar(50), Type_Travaux_CCH varchar(50), Etat_Affaire varchar(50), Num_Region varchar(255), "
            ChaineSQL = ChaineSQL & "Faisabilite integer, Motif_CH_Non_Faisabilite varchar(70), Proposition_Acceptee integer, "
            ChaineSQL = ChaineSQL & "Motif_Refus_CH_Affaire varchar(70), Motif_Refus_CCH_Affaire varchar(70), "
            ChaineSQL = ChaineSQL & "Date_Accepte_Refus date, Date_Premier_Contact_VAT date, Personne_Traite_Appel varchar(22), "
            ChaineSQL = ChaineSQL & "Moach_Responsable varchar(255), Prise_En_Charge integer, Motif_CCH_Non_Prise varchar(70), "
            ChaineSQL = ChaineSQL & "Motif_CH_Non_Prise varchar(70), Date_Prevue_VAT date, Moach_Realise_VAT varchar(22), "
            ChaineSQL = ChaineSQL & "Date_Reelle_VAT date, Motif_Annulation_VAT varchar(70), Prise_En_Charge_Apres_VAT integer, "
            ChaineSQL = ChaineSQL & "Motif_CCH_Non_Prise_VAT varchar(70), Motif_CH_Non_Prise_VAT varchar(70), Necessite_Etude_Faisabilite integer, "
            ChaineSQL = ChaineSQL & "Validation_Administrative integer, Validation_Technique integer, Date_Arrivee_CH date,"
            ChaineSQL = ChaineSQL & " Utiliscreat varchar(20), RefCom varchar(10), RefOpe varchar(10) )"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Affaire_Travaux : Table créée")

            ' Each Param_Affaire row with Type_Affaire=1 gives one Type_Travaux id, and one INSERT
            ' runs per id, so affaires whose TYPTRAVRGPT_ID is not listed there never reach the
            ' table.
            ChaineSQL = "select Type_Travaux from Param_Affaire where Type_Affaire=1"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            Init._CON_SQLSERVER_.Reader.MoveFirst()

            Dim cpt As Integer
            Dim nbrecords As Integer

            ' The loop is driven by this count rather than by EOF. With zero rows no INSERT runs
            ' and the table stays empty, while the two UPDATE steps below still run.
            nbrecords = Init._CON_SQLSERVER_.Reader.RecordCount

            ' Inserts go through a second connection so that the Param_Affaire reader on the first
            ' one keeps the position the loop gives it.
            Init._CON_SQLSERVER_2_ = New DBSQLServer()
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            For cpt = 1 To nbrecords
                ' Columns are matched by position to the remote SELECT below, not by name:
                ' DATCREAT feeds both Date_Creation and Date_Reel_Creat (as DT), and LIB9 lands in
                ' Type_Travaux_CCH. Adding or moving a column means changing both lists at the
                ' same position.
                ChaineSQL = "INSERT INTO Affaire_Travaux ( Num_Affaire_Travaux, Num_Client, Num_CCH_Affaire, Num_CCH_Attribue, Num_CCH_Responsable, "
                ChaineSQL = ChaineSQL & " Date_Creation,Date_Faisabilite,Date_Reel_Creat, Type_Travaux_Habitat, Etat_Affaire, Num_Region, Faisabilite, "
                ChaineSQL = ChaineSQL & " Motif_CH_Non_Faisabilite,  Proposition_Acceptee, Motif_Refus_CH_Affaire, Motif_Refus_CCH_Affaire, "
                ChaineSQL = ChaineSQL & " Date_Accepte_Refus, Date_Premier_Contact_VAT, Personne_Traite_Appel, Moach_Responsable, Prise_En_Charge, "
                ChaineSQL = ChaineSQL & " Motif_CCH_Non_Prise,  Motif_CH_Non_Prise, Date_Prevue_VAT, Moach_Realise_VAT, Date_Reelle_VAT, "
                ChaineSQL = ChaineSQL & " Motif_Annulation_VAT, Prise_En_Charge_Apres_VAT, Motif_CCH_Non_Prise_VAT, Motif_CH_Non_Prise_VAT, "
                ChaineSQL = ChaineSQL & " Necessite_Etude_Faisabilite, Type_Travaux_CCH, Date_Arrivee_CH, Validation_Administrative, "
                ChaineSQL = ChaineSQL & " Validation_Technique, Utiliscreat, RefCom, RefOpe )"

                ' OPENQUERY accepts only a literal query text, so the filter value has to be
                ' written into that text here in VB. Any single quote inside the remote query
                ' would need doubling.
                ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,' SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABAFFAIRE.CLIENT, "
                ChaineSQL = ChaineSQL & "HABAFF.HABAFFAIRE.CCHAFFAIRE,  "
                ChaineSQL = ChaineSQL & " HABAFF.HABAFFAIRE.CCHATTRIBUE, HABAFF.HABAFFAIRE.CCHRESP, HABAFF.HABAFFAIRE.DATCREAT, HABAFF.HABAFFAIRE.DATFAISABILITE,"
                ChaineSQL = ChaineSQL & "HABAFF.HABAFFAIRE.DATCREAT AS DT, "
                ChaineSQL = ChaineSQL & " HABAFF.HABTYPTRAV.LIBELLE,  HABAFF.HABETATAFFAIRE.LIBELLE AS LIB0, HABAFF.HABAFFAIRE.NUMREGION,  "
                ChaineSQL = ChaineSQL & " HABAFF.HABAFFAIRE.FAISABCH, HABMOTIF.LIBELLE AS LIB1, "
                ChaineSQL = ChaineSQL & " HABAFF.HABAFFAIRE.PROPOSITIONACCEPTEE, HABMOTIF_1.LIBELLE AS LIB2,  HABMOTIF_2.LIBELLE AS LIB3, HABAFF.HABAFFAIRE.DATACCEPTREFUS, "
                ChaineSQL = ChaineSQL & "HABAFF.HABVAT.DATCONTACT,  "
                ChaineSQL = ChaineSQL & "HABAFF.HABVAT.NOMTRAITAPPEL, HABAFF.HABVAT.MOACHRESPAFFAIRE, HABAFF.HABVAT.PRISEENCHARGE, "
                ChaineSQL = ChaineSQL & " HABMOTIF_3.LIBELLE AS LIB4, HABMOTIF_4.LIBELLE AS LIB5, HABAFF.HABVAT.DATPREVVAT, "
                ChaineSQL = ChaineSQL & " HABAFF.HABVAT.NOMREALVAT, HABAFF.HABVAT.DATREELVAT, HABMOTIF_5.LIBELLE AS LIB6,  "
                ChaineSQL = ChaineSQL & "HABAFF.HABVAT.PRISEENCHARGEAPRESVAT, HABMOTIF_6.LIBELLE AS LIB7, HABMOTIF_7.LIBELLE AS LIB8, "
                ChaineSQL = ChaineSQL & " HABAFF.HABVAT.ETUDEFAISAB, HABTYPTRAV_1.LIBELLE AS LIB9, HABAFF.HABCONTRAT.DATARRIVCH, "
                ChaineSQL = ChaineSQL & " HABAFF.HABCONTRAT.VALIDADMIN, HABAFF.HABCONTRAT.VALIDTECHN, HABAFF.HABAFFAIRE.UTILISCREAT, "
                ChaineSQL = ChaineSQL & "HABAFF.HABAFFAIRE.REFCOM, HABAFF.HABAFFAIRE.REFOPE "
                ' Every join hangs off HABAFFAIRE as a LEFT JOIN, so an affaire lacking a type,
                ' state, motif, VAT or contract row still gets a row, with NULLs in those columns.
                ' HABMOTIF is joined eight times under different aliases, once per motif column.
                ChaineSQL = ChaineSQL & "FROM ((((((((((((HABAFF.HABAFFAIRE "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABTYPTRAV ON HABAFF.HABAFFAIRE.TYPTRAVRGPT_ID = HABAFF.HABTYPTRAV.TYPTRAV_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABETATAFFAIRE ON HABAFF.HABAFFAIRE.ETATAFFAIRE_ID = HABAFF.HABETATAFFAIRE.ETATAFFAIRE_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF ON HABAFF.HABAFFAIRE.MOTIFCHNONFAISAB = HABAFF.HABMOTIF.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_1 ON HABAFF.HABAFFAIRE.MOTIFREFUSCH = HABMOTIF_1.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_2 ON HABAFF.HABAFFAIRE.MOTIFREFUSCCH = HABMOTIF_2.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABVAT ON HABAFF.HABAFFAIRE.VAT_ID = HABAFF.HABVAT.VAT_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_3 ON HABAFF.HABVAT.MOTIFCCHNONPRISE = HABMOTIF_3.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_4 ON HABAFF.HABVAT.MOTIFCHNONPRISE = HABMOTIF_4.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_5 ON HABAFF.HABVAT.MOTIFANNULVAT = HABMOTIF_5.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_6 ON HABAFF.HABVAT.MOTIFCCHNONPRISEVAT = HABMOTIF_6.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABMOTIF HABMOTIF_7 ON HABAFF.HABVAT.MOTIFCHNONPRISEVAT = HABMOTIF_7.MOTIF_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABTYPTRAV HABTYPTRAV_1 ON HABAFF.HABAFFAIRE.TYPTRAVCCH_ID = HABTYPTRAV_1.TYPTRAV_ID) "
                ChaineSQL = ChaineSQL & " LEFT JOIN HABAFF.HABCONTRAT ON HABAFF.HABAFFAIRE.CONTRAT_ID = HABAFF.HABCONTRAT.CONTRAT_ID "
                ' The Type_Travaux value is placed unquoted in the remote WHERE, so it is compared
                ' as a number against TYPTRAVRGPT_ID. The trailing quote and parenthesis close the
                ' OPENQUERY text.
                ChaineSQL = ChaineSQL & " WHERE HABAFF.HABAFFAIRE.TYPTRAVRGPT_ID=" & Init._CON_SQLSERVER_.Reader.Fields("Type_Travaux").Value & "')"


                Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                ' Advancing after the INSERT keeps cpt and the reader in step, and the status then
                ' shows, for example, "3/12" for the third of twelve type ids.
                Init._CON_SQLSERVER_.Reader.MoveNext()
                RaiseEvent Statut_Actu("Affaire_Travaux : Modif données 1/3 - " & cpt & "/" & nbrecords)
            Next
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            ' This must run before the next UPDATE. Rows created on or before the fixed cutoff get
            ' their feasibility date replaced by their creation date, so the copy that follows
            ' leaves their creation date unchanged. For example, a row created before the cutoff
            ' with a later feasibility date ends with both columns at the creation date, while a
            ' row created after it ends with both at the feasibility date.
            ChaineSQL = "UPDATE Affaire_Travaux SET Date_Faisabilite=Date_Creation WHERE Date_Creation<=CAST('30/01/2006' as date)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Affaire_Travaux : Modif données 2/3")

            ' After this, Date_Creation equals Date_Faisabilite on every row. Where the
            ' feasibility date was NULL, the creation date becomes NULL too; Date_Reel_Creat still
            ' holds the original DATCREAT.
            ChaineSQL = "UPDATE Affaire_Travaux SET Date_Creation=Date_Faisabilite"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Affaire_Travaux : Modif données 3/3")

            RaiseEvent Send_Message("Affaire_Travaux : Données modifiées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Affaire_Travaux:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

#End Region

#Region "Contrat_Avenant"

    'Permet de remplir la table Contrat_Avenant
    Private Function Main_Contrat_Avenant() As Boolean
        ' Contract rows are loaded and tagged first, then avenant rows. The avenant fix-ups tell
        ' the two apart only by Modele still being NULL, so this order must hold.
        Try
            'Supprimer Table Contrat_Avenant si elle éxiste
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Contrat_Avenant", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Tmp_DTP", Type_Base.TBSQLServer)

            ' NUMAVENANT exists only to build the avenant Modele text and is dropped again at the
            ' end of the method.
            ChaineSQL = "create table Contrat_Avenant(Contrat_Avenant_ID varchar(23), Num_Affaire varchar(8), Date_Creation date, "
            ChaineSQL = ChaineSQL & "Date_Sign_Client date, Date_Sign_CH date, Modele varchar(15), Duree_Travaux integer, Montant_HT real, "
            ChaineSQL = ChaineSQL & "Montant_TTC real, Taux_TVA real, Accepte integer, Intervenant varchar(255), NUMAVENANT integer, Debourse_prevu real)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Contrat_Avenant : Table créée")

            'CONTRAT SQLSERVER
            ChaineSQL = "declare @MyString varchar(max)"
            ' The remote SELECT is first stored in @MyString, then wrapped. REPLACE doubles every
            ' single quote so the query can sit inside the OPENQUERY literal, and the resulting
            ' INSERT text is run with EXEC.
            ChaineSQL = ChaineSQL & "set @MyString =  '"
            ' Twelve values are selected to match the twelve INSERT columns, leaving Modele and
            ' NUMAVENANT NULL for contract rows. A contract with several HABCONTRATMT rows yields
            ' several rows with the same ID and the same MTDEBOURSEPREVU, which is the case
            ' MAJ_DTP later deals with.
            ChaineSQL = ChaineSQL & "SELECT HABAFF.HABCONTRAT.CONTRAT_ID, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABCONTRAT.DATCREATION, HABAFF.HABCONTRAT.DATSIGNCLIENT, HABAFF.HABCONTRAT.DATSIGNCH, HABAFF.HABCONTRAT.DUREEINITTRAV, HABAFF.HABCONTRATMT.MTHT, HABAFF.HABCONTRATMT.MTTTC, HABAFF.HABCONTRATMT.TXTVA, HABAFF.HABCONTRAT.ACCEPTE, HABAFF.HABCONTRAT.UTILISVALIDADMIN, HABAFF.HABCONTRAT.MTDEBOURSEPREVU "
            ChaineSQL = ChaineSQL & "FROM (HABAFF.HABCONTRAT LEFT JOIN HABAFF.HABCONTRATMT ON HABAFF.HABCONTRAT.CONTRAT_ID = HABAFF.HABCONTRATMT.CONTRAT_ID) LEFT JOIN HABAFF.HABAFFAIRE ON HABAFF.HABCONTRAT.CONTRAT_ID = HABAFF.HABAFFAIRE.CONTRAT_ID "
            ' Only contracts whose affaire has FAISABCH = 1 are kept.
            ChaineSQL = ChaineSQL & "WHERE HABAFF.HABAFFAIRE.FAISABCH = 1 ORDER BY HABAFF.HABAFFAIRE.AFFAIRECLIENT' "
            ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Contrat_Avenant ( Contrat_Avenant_ID, Num_Affaire, Date_Creation, Date_Sign_Client, Date_Sign_CH, Duree_Travaux, Montant_HT, Montant_TTC, Taux_TVA, Accepte, Intervenant,Debourse_prevu )  "
            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Contrat_Avenant : Données Contrat récupèrées")

            ' The 'C' prefix keeps contract IDs apart from avenant IDs once both sit in one table;
            ' avenants get 'A' further down.
            ChaineSQL = "UPDATE Contrat_Avenant SET contrat_avenant_id='C' + contrat_avenant_id"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Contrat_Avenant : Modif données Contrat 1/6")

            ' Setting Modele here marks every row present so far as a contract, and the avenant
            ' steps below depend on that mark.
            ChaineSQL = "UPDATE Contrat_Avenant SET Modele='Contrat'"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Contrat_Avenant : Modif données Contrat 2/6")

            ' NULL amounts come from contracts without a HABCONTRATMT row through the LEFT JOIN,
            ' and are turned into 0 here.
            ChaineSQL = "UPDATE Contrat_Avenant SET Montant_HT=0 WHERE Montant_HT IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Contrat_Avenant : Modif données Contrat 3/6")

            ChaineSQL = "UPDATE Contrat_Avenant SET Montant_TTC=0 WHERE Montant_TTC IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Contrat_Avenant : Modif données Contrat 4/6")

            ChaineSQL = "UPDATE Contrat_Avenant SET Taux_TVA=0 WHERE Taux_TVA IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Contrat_Avenant : Modif données Contrat 5/6")

            ChaineSQL = "UPDATE Contrat_Avenant SET Duree_Travaux=0 WHERE Duree_Travaux IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Contrat_Avenant : Modif données Contrat 6/6")

            'AVENANT SQLSERVER
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL & "set @MyString =  '"
            ' Avenants are inner-joined to their contract and affaire, so an avenant whose
            ' contract or affaire row is missing is not imported, and no FAISABCH filter applies
            ' to them. The amount join stays LEFT, which can again give NULLs.
            ChaineSQL = ChaineSQL & "SELECT HABAFF.HABAVENANT.AVENANT_ID, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABAVENANT.DATCREATION, "
            ChaineSQL = ChaineSQL & "HABAFF.HABAVENANT.DATSIGNCLIENT, HABAFF.HABAVENANT.DATSIGNCH, HABAFF.HABAVENANT.DUREESUP, HABAFF.HABAVENANTMT.MTHT, HABAFF.HABAVENANTMT.MTTTC, "
            ChaineSQL = ChaineSQL & "HABAFF.HABAVENANTMT.TXTVA, HABAFF.HABAVENANT.VALIDE, HABAFF.HABAVENANT.UTILISVALID, HABAFF.HABAVENANT.NUMAVENANT, HABAFF.HABAVENANT.MTDEBOURSEPREVUAV "
            ChaineSQL = ChaineSQL & "FROM ((HABAFF.HABAVENANT LEFT JOIN HABAFF.HABAVENANTMT ON HABAFF.HABAVENANT.AVENANT_ID = HABAFF.HABAVENANTMT.AVENANT_ID) "
            ChaineSQL = ChaineSQL & "INNER JOIN HABAFF.HABCONTRAT ON HABAFF.HABAVENANT.CONTRAT_ID = HABAFF.HABCONTRAT.CONTRAT_ID) "
            ChaineSQL = ChaineSQL & "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABCONTRAT.CONTRAT_ID = HABAFF.HABAFFAIRE.CONTRAT_ID' "
            ' This list has thirteen columns, with NUMAVENANT placed before Debourse_prevu in the
            ' same order as the remote SELECT.
            ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Contrat_Avenant ( Contrat_Avenant_ID, Num_Affaire, Date_Creation, Date_Sign_Client, "
            ChaineSQL = ChaineSQL & "Date_Sign_CH, Duree_Travaux, Montant_HT, Montant_TTC, Taux_TVA, Accepte, Intervenant, NUMAVENANT,Debourse_prevu ) "
            ChaineSQL = ChaineSQL & " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Contrat_Avenant : Données Avenant récupèrées")

            ' The Modele IS NULL filter limits these fixes to the avenant rows just inserted,
            ' because contract rows already carry 'Contrat'.
            ChaineSQL = "UPDATE Contrat_Avenant SET Montant_HT=0 WHERE Montant_HT IS NULL AND Modele IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 1/7")

            ChaineSQL = "UPDATE Contrat_Avenant SET Montant_TTC=0 WHERE Montant_TTC IS NULL AND Modele IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 2/7")

            ChaineSQL = "UPDATE Contrat_Avenant SET Taux_TVA=0 WHERE Taux_TVA IS NULL AND Modele IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 3/7")

            ChaineSQL = "UPDATE Contrat_Avenant SET Duree_Travaux=0 WHERE Duree_Travaux IS NULL AND Modele IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 4/7")

            ' This must run before Modele is filled: once the next step sets Modele, these rows no
            ' longer match the filter and would keep their unprefixed IDs.
            ChaineSQL = "UPDATE Contrat_Avenant SET contrat_avenant_id='A' + contrat_avenant_id WHERE Modele IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 5/7")

            ' For example, NUMAVENANT 2 gives Modele 'Avenant n°2'.
            ChaineSQL = "UPDATE Contrat_Avenant SET Modele=('Avenant n°' + CAST(NUMAVENANT as varchar)) WHERE Modele IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 6/7")

            ' NUMAVENANT is dropped only after its value has been copied into Modele.
            ChaineSQL = "ALTER TABLE Contrat_Avenant DROP COLUMN NUMAVENANT"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat 7/7")

            ' Both helpers return a Boolean that is discarded here. A failure inside them shows
            ' only through their own message and log, and this method still returns True.
            Call MAJ_DTP()
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Contrat MAJ_DTP")

            Call MAJ_DTP_AVT()
            RaiseEvent Send_Message("Contrat_Avenant : Modif données Avenant MAJ_DTP_AVT")

            RaiseEvent Send_Message("Contrat_Avenant : Données modifiées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Contrat_Avenant:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    'Permet de mettre à 0 le déboursé prévu des lignes en double pour les contrats ayant des TVA différentes
    Private Function MAJ_DTP() As Boolean
        Try

            ' Rows are grouped by affaire, so all contract rows of one affaire with a non-zero
            ' Debourse_prevu are counted together. Affaires with a single such row are left
            ' untouched.
            ChaineSQL = "SELECT Num_Affaire, Count(Contrat_Avenant.Contrat_Avenant_ID) AS NbTVA "
            ChaineSQL = ChaineSQL & "FROM Contrat_Avenant "
            ChaineSQL = ChaineSQL & "WHERE Modele = 'Contrat' And Debourse_prevu <> 0 "
            ChaineSQL = ChaineSQL & "GROUP BY Contrat_Avenant.Num_Affaire, Contrat_Avenant.Modele "
            ChaineSQL = ChaineSQL & "HAVING Count(Contrat_Avenant.Contrat_Avenant_ID)>1"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ' When no group is found, the second connection is never opened, so there is nothing
            ' to close.
            If Init._CON_SQLSERVER_.Reader.RecordCount > 0 Then

                Init._CON_SQLSERVER_2_ = New DBSQLServer()
                Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

                Init._CON_SQLSERVER_.Reader.MoveFirst()
                While Init._CON_SQLSERVER_.Reader.EOF = False

                    ChaineSQL = "SELECT Debourse_prevu FROM Contrat_Avenant "
                    ' Quotes in Num_Affaire are doubled so the value stays inside the literal. The
                    ' rows are then edited in place through this reader instead of by an UPDATE
                    ' statement.
                    ChaineSQL = ChaineSQL & "WHERE Num_Affaire='" & Convert.ToString(Init._CON_SQLSERVER_.Reader.Fields("Num_Affaire").Value).Replace("'", "''") & "' AND Modele = 'Contrat' And Debourse_prevu <> 0"
                    Init._CON_SQLSERVER_2_.Requete_Lire(ChaineSQL)
                    If Init._CON_SQLSERVER_2_.Reader.RecordCount > 0 Then

                        Init._CON_SQLSERVER_2_.Reader.MoveFirst()

                        ' The query above returns the same NbTVA rows as the count, so the first
                        ' NbTVA-1 in reader order are zeroed and the last keeps its amount.
                        For index = 1 To CInt(Init._CON_SQLSERVER_.Reader.Fields("NbTVA").Value) - 1

                            ' For example, an affaire with three rows of 900 each ends with 0, 0
                            ' and 900, so its total is 900 rather than 2700.
                            Init._CON_SQLSERVER_2_.Reader.Update("Debourse_prevu", 0)
                            Init._CON_SQLSERVER_2_.Reader.MoveNext()

                        Next

                        ' The inner reader is closed before the next affaire's query reuses the
                        ' second connection.
                        Init._CON_SQLSERVER_2_.Reader.Close()
                    End If

                    Init._CON_SQLSERVER_.Reader.MoveNext()

                End While
                Init._CON_SQLSERVER_2_.Fermer_Base()
            End If
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Contrat_Avenant:MAJ_DTP :" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    'Permet de répartir le déboursé prévu des avenants ayant des TVA différentes
    Private Function MAJ_DTP_AVT() As Boolean
        Try

            ' Grouping by Contrat_Avenant_ID finds avenants that arrived as several rows sharing
            ' one ID. The <> test excludes rows whose Modele is 'Contrat' and any whose Modele is
            ' still NULL.
            ChaineSQL = "SELECT Contrat_Avenant_ID, Count(Contrat_Avenant_ID) AS NbTVA "
            ChaineSQL = ChaineSQL & "FROM Contrat_Avenant "
            ChaineSQL = ChaineSQL & "WHERE Modele <> 'Contrat' And Debourse_prevu <> 0 "
            ChaineSQL = ChaineSQL & "GROUP BY Contrat_Avenant_ID, Modele "
            ChaineSQL = ChaineSQL & "HAVING Count(Contrat_Avenant_ID)>1"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            If Init._CON_SQLSERVER_.Reader.RecordCount > 0 Then

                Init._CON_SQLSERVER_2_ = New DBSQLServer()
                Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

                Init._CON_SQLSERVER_.Reader.MoveFirst()
                While Init._CON_SQLSERVER_.Reader.EOF = False

                    ' Here each row of the group gets a share instead of being zeroed. With NbTVA
                    ' 2 and 1000 on each row, both rows become 500, keeping the total at 1000.
                    ' Debourse_prevu is real, so 1000 with NbTVA 3 gives about 333.33 each. The
                    ' WHERE matches on ID alone, so rows of that ID holding 0 are divided as well
                    ' and stay 0.
                    ChaineSQL = "UPDATE Contrat_Avenant SET Debourse_prevu=Debourse_prevu/" & Init._CON_SQLSERVER_.Reader.Fields("NbTVA").Value
                    ChaineSQL = ChaineSQL & " WHERE Contrat_Avenant_ID='" & Convert.ToString(Init._CON_SQLSERVER_.Reader.Fields("Contrat_Avenant_ID").Value).Replace("'", "''") & "' "

                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                    Init._CON_SQLSERVER_.Reader.MoveNext()

                End While
                ' The second connection is closed only after every group has been updated.
                Init._CON_SQLSERVER_2_.Fermer_Base()
            End If
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Contrat_Avenant:MAJ_DTP :" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

#End Region

End Class
