' Builds the Chantier table in the SQL Server output database, with one row per affaire number,
' from local tables and from data read through the SS_HABICOPY linked server. Main_Chantier drops
' and recreates the table and gathers the affaire numbers into work tables. It then inserts the
' descriptive columns and calls a fixed sequence of helpers, each of which fills one or a few
' computed columns with UPDATE statements. All SQL passes through the shared ChaineSQL field and
' Init._CON_SQLSERVER_.Requete_Modifier, so each statement is built and run before the next one is
' assigned. The helpers read work tables that Main_Chantier creates and, in some cases, columns
' that earlier helpers filled, so the call order matters.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO
Imports ETL_FCT_GENE.FCT_GENE
Partial Public Class MainApp
    '##################################################################################
    '########################### VARIABLES ############################################
    '##################################################################################

    '##################################################################################
    '########################### FONCTIONS ############################################
    '##################################################################################

    '########################## 60_CHANTIER ###########################################
    Private Function Main_Chantier() As Boolean
        ' The statements in this body run one after another, and an exception from any of them
        ' skips the rest, including the final drops of the work tables.
        Try

            ' Dropping the output table and both work tables first makes each run start from
            ' nothing. The SELECT ... INTO steps below create their target tables, and SQL Server
            ' rejects them if the table already exists.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Chantier", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_Chantier", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_Chantier_Regrpt", Type_Base.TBSQLServer)

            ' The INSERT further down fills only Num_Affaire and the descriptive columns.
            ' Duree_Travaux, Taux_Avancement, Date_MAJ_Avancement, the amounts and the margin
            ' columns start as NULL and are set by the update steps that follow.
            ChaineSQL = "Create table Chantier (Num_Affaire varchar(22), Num_Client varchar(10), Num_CCH_Affaire varchar(9), Num_Region varchar(2), Type_Travaux_Habitat varchar(50), Type_Travaux_CCH varchar(50), Type_Travaux_Contrat varchar(50), "
            ChaineSQL += "Date_Sign_Client date, Date_Sign_CH date, Date_Ouverture_Chantier date, Etat_Affaire varchar(50), Statut_Comptable varchar(50),Date_Mise_Cloture date, Duree_Travaux integer, Date_PV_Reception date, Validation_Reception integer, Reserve integer, "
            ChaineSQL += "Date_Relance30 date, Date_Relance50 date, Date_Levee_Reserve date, Bareme_Marge varchar(50),Date_Refus date, Date_Resiliation date, Taux_Avancement real, Date_MAJ_Avancement date, "
            ChaineSQL += "Validation_Ecart_Marge Integer, Motif_Ecart_Marge varchar(70), Contrat_Produit real, Contrat_Signe_Clt real, Contrat_Signe_Clt_CH real, Contrat_Non_Signe real, "
            ChaineSQL += "Penalite_GEOD real, Penalite_KDP real, Facture_Client_Situation real, Facture_Client_Libre real, Facture_Client_Produit real, Facture_Client_Travaux real, Facture_Client_DEEE real, Facture_Client_Total real, "
            ChaineSQL += "Facture_Partenaire_Produit real, Facture_Partenaire_Honoraire real, Facture_Partenaire_Entreprise real, Facture_Partenaire_Centrale real, Facture_Partenaire_Libre real, Facture_Partenaire_DEEE real, Facture_Partenaire_Total real, "
            ChaineSQL += "Debourse_Entreprise_Signe real, Debourse_Entreprise_Total real, Debourse_Honoraire real,Debourse_Honoraire_Signe real, Debourse_Centrale real, Debourse_Total real, Dispo_Facture real, Marge_Theorique real, Marge_Theo_Valide integer, Marge_Reelle real, RefOpe varchar(10))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Chantier : Table créée")

            ' The affaire list starts as the distinct numbers in Contrat_Avenant, and GROUP BY
            ' keeps one row per number, so an affaire with three amendments appears once.
            ChaineSQL = "SELECT Contrat_Avenant.Num_Affaire INTO Temp_Chantier FROM Contrat_Avenant GROUP BY Contrat_Avenant.Num_Affaire ORDER BY Contrat_Avenant.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Temp_Chantier : Table créée")

            ' This insert and the next two add affaires that appear in an invoice or expense table
            ' but have no row in Contrat_Avenant. They are found by the LEFT JOIN whose
            ' Contrat_Avenant side is NULL.
            ChaineSQL = "INSERT INTO Temp_Chantier ( Num_Affaire ) SELECT Facture_Client_Travaux.Num_Affaire "
            ChaineSQL += "FROM Facture_Client_Travaux LEFT JOIN Contrat_Avenant ON Facture_Client_Travaux.Num_Affaire = Contrat_Avenant.Num_Affaire "
            ChaineSQL += "WHERE (((Contrat_Avenant.Num_Affaire) Is Null)) GROUP BY Facture_Client_Travaux.Num_Affaire ORDER BY Facture_Client_Travaux.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Temp_Chantier : Table Modifiée 1/4")


            ' An affaire that is absent from Contrat_Avenant but present in both
            ' Facture_Client_Travaux and Facture_Partenaire_Travaux is added by both steps, so
            ' Temp_Chantier can hold the same number twice at this point.
            ChaineSQL = "INSERT INTO Temp_Chantier ( Num_Affaire ) SELECT Facture_Partenaire_Travaux.Num_Affaire "
            ChaineSQL += "FROM Facture_Partenaire_Travaux LEFT JOIN Contrat_Avenant ON Facture_Partenaire_Travaux.Num_Affaire = Contrat_Avenant.Num_Affaire "
            ChaineSQL += "WHERE (((Contrat_Avenant.Num_Affaire) Is Null)) GROUP BY Facture_Partenaire_Travaux.Num_Affaire ORDER BY Facture_Partenaire_Travaux.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Temp_Chantier : Table Modifiée 2/4")

            ChaineSQL = "INSERT INTO Temp_Chantier ( Num_Affaire ) SELECT Debourses.Num_Affaire "
            ChaineSQL += "FROM Debourses LEFT JOIN Contrat_Avenant ON Debourses.Num_Affaire = Contrat_Avenant.Num_Affaire "
            ' The HAVING clause keeps a NULL Num_Affaire from Debourses out of the list.
            ChaineSQL += "WHERE (((Contrat_Avenant.Num_Affaire) Is Null)) GROUP BY Debourses.Num_Affaire HAVING (Debourses.Num_Affaire Is Not Null) ORDER BY Debourses.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Temp_Chantier : Table Modifiée 3/4")

            ' Regrouping into Temp_Chantier_Regrpt removes the duplicates the previous inserts can
            ' create, so the Chantier insert produces one row per distinct number. For example, an
            ' affaire A1 added by both invoice steps ends up as a single A1 here.
            ChaineSQL = "SELECT Temp_Chantier.Num_Affaire INTO Temp_Chantier_Regrpt FROM Temp_Chantier GROUP BY Temp_Chantier.Num_Affaire ORDER BY Temp_Chantier.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Temp_Chantier_Regrpt : Table créée")

            ' The joins are nested: Affaire_Travaux is first left-joined to the remote result TP
            ' on AFFAIRECLIENT, and that pair is then left-joined to Temp_Chantier_Regrpt. Every
            ' collected affaire therefore gets a row even when Affaire_Travaux or the remote data
            ' has nothing for it, and those columns are left NULL.
            ChaineSQL = "INSERT INTO Chantier ( Num_Affaire, Num_Client, Num_CCH_Affaire, Num_Region, Type_Travaux_Habitat,"
            ChaineSQL += "Type_Travaux_CCH, Type_Travaux_Contrat, Date_Sign_Client, Date_Sign_CH, Date_Ouverture_Chantier,"
            ChaineSQL += "Etat_Affaire, Statut_Comptable, Date_Mise_Cloture, Date_PV_Reception, Validation_Reception, Reserve,"
            ChaineSQL += "Date_Relance30, Date_Relance50, Date_Levee_Reserve, Date_Refus, Date_Resiliation, Bareme_Marge,"
            ChaineSQL += "Validation_Ecart_Marge, Motif_Ecart_Marge, RefOpe )"
            ChaineSQL += "SELECT Temp_Chantier_Regrpt.Num_Affaire, Affaire_Travaux.Num_Client, Affaire_Travaux.Num_CCH_Affaire,"
            ChaineSQL += "Affaire_Travaux.Num_Region, Affaire_Travaux.Type_Travaux_Habitat, Affaire_Travaux.Type_Travaux_CCH,"
            ChaineSQL += "TP.LIBELLE, TP.DATSIGNCLIENT,TP.DATSIGNCH, TP.DATOUVCHANT,"
            ChaineSQL += "Affaire_Travaux.Etat_Affaire, TP.LB0,TP.DATMISECLOTURE, TP.DATRECEPTION,"
            ChaineSQL += "TP.VALIDE, TP.RESERVECHANTIER,TP.DATRELANCE1, TP.DATRELANCE2,"
            ChaineSQL += "TP.DATLEVEE, TP.DATREFUSE,TP.DATRESILIE, TP.LB1,"
            ChaineSQL += "TP.VALIDECARTMARGE, TP.LB2,TP.REFOPE "
            ' OPENQUERY sends the quoted text as it stands to SS_HABICOPY and runs it there, so
            ' any single quote inside it would have to be doubled. LB0, LB1 and LB2 rename three
            ' LIBELLE columns that would otherwise share a name with HABTYPCONTRAT.LIBELLE.
            ChaineSQL += "FROM Temp_Chantier_Regrpt LEFT JOIN Affaire_Travaux LEFT JOIN OPENQUERY(SS_HABICOPY,'SELECT "
            ChaineSQL += "HABAFF.HABTYPCONTRAT.LIBELLE, HABAFF.HABCONTRAT.DATSIGNCLIENT,"
            ChaineSQL += "HABAFF.HABCONTRAT.DATSIGNCH, HABAFF.HABOPERATION.DATOUVCHANT,"
            ChaineSQL += "HABAFF.HABETATCOMPTABLE.LIBELLE AS LB0,"
            ChaineSQL += "HABAFF.HABOPERATION.DATMISECLOTURE, HABAFF.HABOPERATION.DATRECEPTION,"
            ChaineSQL += "HABAFF.HABOPERATION.VALIDE, HABAFF.HABOPERATION.RESERVECHANTIER,"
            ChaineSQL += "HABAFF.HABOPERATION.DATRELANCE1, HABAFF.HABOPERATION.DATRELANCE2,"
            ChaineSQL += "HABAFF.HABOPERATION.DATLEVEE, HABAFF.HABCONTRAT.DATREFUSE,"
            ChaineSQL += "HABAFF.HABCONTRAT.DATRESILIE, HABAFF.HABBAREMEMARGE.LIBELLE AS LB1,"
            ChaineSQL += "HABAFF.HABAFFAIRE.VALIDECARTMARGE, HABAFF.HABMOTIF.LIBELLE AS LB2, "
            ChaineSQL += "HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABAFFAIRE.REFOPE "
            ' HABAFFAIRE drives the remote query. Each LEFT JOIN, including the nested pairs
            ' HABOPERATION with HABETATCOMPTABLE and HABCONTRAT with HABTYPCONTRAT, keeps an
            ' affaire even when the linked record is missing.
            ChaineSQL += " FROM HABAFF.HABAFFAIRE LEFT JOIN HABAFF.HABBAREMEMARGE ON "
            ChaineSQL += " HABAFF.HABAFFAIRE.BAREMEMARGE_ID = HABAFF.HABBAREMEMARGE.BAREMEMARGE_ID "
            ChaineSQL += " LEFT JOIN HABAFF.HABOPERATION LEFT JOIN HABAFF.HABETATCOMPTABLE ON "
            ChaineSQL += " HABAFF.HABOPERATION.ETATCOMPTABLE_ID = HABAFF.HABETATCOMPTABLE.ETATCOMPTABLE_ID ON "
            ChaineSQL += " HABAFF.HABAFFAIRE.OPERATION_ID = HABAFF.HABOPERATION.OPERATION_ID LEFT JOIN "
            ChaineSQL += " HABAFF.HABCONTRAT LEFT JOIN HABAFF.HABTYPCONTRAT ON "
            ChaineSQL += " HABAFF.HABCONTRAT.TYPCONTRAT_ID = HABAFF.HABTYPCONTRAT.TYPCONTRAT_ID ON "
            ChaineSQL += " HABAFF.HABAFFAIRE.CONTRAT_ID = HABAFF.HABCONTRAT.CONTRAT_ID LEFT JOIN "
            ChaineSQL += " HABAFF.HABMOTIF ON HABAFF.HABAFFAIRE.MOTIFECARTMARGEGLOBAL = HABAFF.HABMOTIF.MOTIF_ID') AS TP "
            ChaineSQL += " ON Affaire_Travaux.Num_Affaire_Travaux = TP.AFFAIRECLIENT ON Temp_Chantier_Regrpt.Num_Affaire = Affaire_Travaux.Num_Affaire_Travaux "
            ChaineSQL += " ORDER BY Temp_Chantier_Regrpt.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Chantier : Données insèrées")

            ' Right after the insert every amount column is NULL, so this WHERE matches all rows
            ' and sets the 25 listed amounts to zero. The margin columns,
            ' Debourse_Honoraire_Signe, Duree_Travaux and Taux_Avancement are not in the list and
            ' stay NULL here.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Produit = 0, Chantier.Contrat_Signe_Clt = 0, Chantier.Contrat_Signe_Clt_CH = 0, Chantier.Contrat_Non_Signe = 0, Chantier.Penalite_GEOD = 0, Chantier.Penalite_KDP = 0, Chantier.Facture_Client_Situation = 0, Chantier.Facture_Client_Libre = 0, Chantier.Facture_Client_Produit = 0, Chantier.Facture_Client_Travaux = 0, Chantier.Facture_Client_DEEE = 0, Chantier.Facture_Client_Total = 0, Chantier.Facture_Partenaire_Produit = 0, Chantier.Facture_Partenaire_Honoraire = 0, Chantier.Facture_Partenaire_Entreprise = 0, Chantier.Facture_Partenaire_Centrale = 0, Chantier.Facture_Partenaire_Libre = 0, Chantier.Facture_Partenaire_DEEE = 0, Chantier.Facture_Partenaire_Total = 0, Chantier.Debourse_Entreprise_Signe = 0, Chantier.Debourse_Entreprise_Total = 0, Chantier.Debourse_Honoraire = 0, Chantier.Debourse_Centrale = 0, Chantier.Debourse_Total = 0, Chantier.Dispo_Facture = 0 "
            ChaineSQL += "WHERE (((Chantier.Contrat_Produit) Is Null) AND ((Chantier.Contrat_Signe_Clt) Is Null) AND ((Chantier.Contrat_Signe_Clt_CH) Is Null) AND ((Chantier.Contrat_Non_Signe) Is Null) AND ((Chantier.Penalite_GEOD) Is Null) AND ((Chantier.Penalite_KDP) Is Null) AND ((Chantier.Facture_Client_Situation) Is Null) AND ((Chantier.Facture_Client_Libre) Is Null) AND ((Chantier.Facture_Client_Produit) Is Null) AND ((Chantier.Facture_Client_Travaux) Is Null) AND ((Chantier.Facture_Client_DEEE) Is Null) AND ((Chantier.Facture_Client_Total) Is Null) AND ((Chantier.Facture_Partenaire_Produit) Is Null) AND ((Chantier.Facture_Partenaire_Honoraire) Is Null) AND ((Chantier.Facture_Partenaire_Entreprise) Is Null) AND ((Chantier.Facture_Partenaire_Centrale) Is Null) AND ((Chantier.Facture_Partenaire_Libre) Is Null) AND ((Chantier.Facture_Partenaire_DEEE) Is Null) AND ((Chantier.Facture_Partenaire_Total) Is Null) AND ((Chantier.Debourse_Entreprise_Signe) Is Null) "
            ChaineSQL += "AND ((Chantier.Debourse_Entreprise_Total) Is Null) AND ((Chantier.Debourse_Honoraire) Is Null) AND ((Chantier.Debourse_Centrale) Is Null) AND ((Chantier.Debourse_Total) Is Null) AND ((Chantier.Dispo_Facture) Is Null))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 1/33")

            ' tmp_Chantier_Agr is dropped first because the SELECT ... INTO built below creates
            ' it.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "tmp_Chantier_Agr", Type_Base.TBSQLServer)

            ' OPENQUERY accepts only a literal query string, so the remote query is first stored
            ' in @MyString. It is then wrapped in a second statement, where REPLACE doubles each
            ' single quote, and the result is run with EXEC. The INNER JOIN keeps only affaires
            ' that have a HABAFFAIRECRM record.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += " set @MyString =  '"
            ChaineSQL += " SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT as Num_Affaire,"
            ChaineSQL += " HABAFF.HABAFFAIRECRM.DUREE_CONTRACTUELLE_CHANTIER as Duree_Chantier,"
            ChaineSQL += " HABAFF.HABAFFAIRECRM.MARGETHEORIQUE as Marge_Theo,"
            ChaineSQL += " HABAFF.HABAFFAIRECRM.MARGETHEORIQUE_VALID as Marge_Theo_Valide,"
            ChaineSQL += " HABAFF.HABAFFAIRECRM.DISPOSURFACTURE as Dispo_Sur_Facture,"
            ChaineSQL += " HABAFF.HABAFFAIRECRM.MARGE_REEL as Marge_Reelle "
            ChaineSQL += " FROM HABAFF.HABAFFAIRE "
            ChaineSQL += " INNER JOIN HABAFF.HABAFFAIRECRM"
            ChaineSQL += " ON HABAFF.HABAFFAIRECRM.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID '"
            ChaineSQL += " set @MyString =  N' "
            ChaineSQL += " SELECT * INTO tmp_Chantier_Agr FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"
            RaiseEvent Statut_Actu("Chantier : Données d'agrégat temporaire insèrées")
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' The helpers report steps 2/33 onward, which, with step 1 above, makes the 33 counted
            ' steps. Each helper catches and logs its own error and returns False, and these
            ' results are not read here, so the sequence goes on after a failed helper.
            ' Contrat_Sign_Clt_CH must run after Contrat_Produit.
            Duree_Travaux()
            Taux_Avancement()
            Contrat_Produit()
            Contrat_Sign_Clt()
            Contrat_Sign_Clt_CH()
            Contrat_Non_Signe()
            Penalite_GEOD()
            Penalite_KDP()
            Facture_Client_Situation()
            Facture_Client_Libre()
            Facture_Client_Produit()
            Facture_Client_Travaux()
            Facture_Client_DEEE()
            Facture_Client_Total()
            Facture_Partenaire_Produit()
            Facture_Partenaire_Honoraire()
            Facture_Partenaire_Entreprise()
            Facture_Partenaire_Centrale()
            Facture_Partenaire_Libre()
            Facture_Partenaire_DEEE()
            Facture_Partenaire_Total()
            Debourse_Entreprise_Signe()
            Debourse_Entreprise_Total()
            Debourse_Honoraire()
            Debourse_Honoraire_Signe()
            Debourse_Centrale()
            Debourse_Total()
            Taux_Marge_Fixe()
            Marge_Theorique_GEOD()
            Marge_Theorique_Valide_GEOD()
            Marge_Reelle_GEOD()
            Dispo_facture_GEOD()

            ' The work tables are dropped only after the last helper, because Duree_Travaux reads
            ' tmp_Chantier_Agr.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_Chantier", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_Chantier_Regrpt", Type_Base.TBSQLServer)

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "tmp_Chantier_Agr", Type_Base.TBSQLServer)

            ' Assigning to the function name sets the return value, which is True only when no
            ' statement in this body threw.
            Main_Chantier = True

        Catch ex As Exception
            ' The message goes to the UI through Send_Message and to Init._LOG_FILE_ prefixed with
            ' the function name, so a log line shows which step failed. The helpers below handle
            ' errors the same way.
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Call Afficher_Erreur("Main_Chantier:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    'Durée_Travaux
    Private Function Duree_Travaux() As Boolean
        Try

            ' The INNER JOIN update sets Duree_Travaux only for affaires present in
            ' tmp_Chantier_Agr. Every other row keeps the NULL it got at insert.
            ChaineSQL = "UPDATE Chantier"
            ChaineSQL += " SET Duree_Travaux= tmp_Chantier_Agr.Duree_Chantier "
            ChaineSQL += " FROM Chantier INNER JOIN tmp_Chantier_Agr ON"
            ChaineSQL += " tmp_Chantier_Agr.Num_Affaire = Chantier.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This turns those rows, and affaires whose remote duration is itself NULL, into 0.
            ChaineSQL = "UPDATE Chantier SET Duree_Travaux=0 WHERE Duree_Travaux IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 2/33")

            Duree_Travaux = True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Call Afficher_Erreur("Duree_Travaux:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    'Taux_Avancement
    Private Function Taux_Avancement() As Boolean
        Try
            ' Both work tables are dropped first so the two SELECT ... INTO statements can
            ' recreate them. If a previous call failed midway, they may still exist at this point.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPTxChantier", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPTxChantier2", Type_Base.TBSQLServer)

            ' Avancement readings are matched to affaires through OPERATION_ID, so several
            ' affaires sharing one operation each receive the same readings.
            ChaineSQL = " SELECT * INTO TMPTxChantier FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL += "SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT As Num_Affaire, HABAFF.HABAVANCEMENT.DATAVCMT AS DT, HABAFF.HABAVANCEMENT.TXAVCMT "
            ChaineSQL += " FROM HABAFF.HABAVANCEMENT INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABAVANCEMENT.OPERATION_ID = HABAFF.HABAFFAIRE.OPERATION_ID "
            ChaineSQL += "')"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            ' For each affaire, only the rows whose DT equals that affaire's latest DT are kept,
            ' using the correlated MAX on T. For example, a reading of 30 on one date and 60 on a
            ' later date leaves only the 60 row. Two readings on the same latest date are both
            ' kept, and each update below takes its value from one of them.
            ChaineSQL = "SELECT Num_Affaire, TXAVCMT, DT INTO TMPTxChantier2 FROM TMPTxChantier "
            ChaineSQL += "WHERE Num_Affaire IN(Select G.Num_Affaire FROM( "
            ChaineSQL += "SELECT TMPTxChantier.Num_Affaire, MAX(TMPTxChantier.DT) as D "
            ChaineSQL += "FROM TMPTxChantier GROUP BY TMPTxChantier.Num_Affaire)G) "
            ChaineSQL += "AND DT=(SELECT E FROM (SELECT MAX(T.DT) as E "
            ChaineSQL += "FROM TMPTxChantier T WHERE TMPTxChantier.Num_Affaire=T.NUM_AFFAIRE "
            ChaineSQL += "GROUP BY T.Num_Affaire) F) "
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            ' Both updates join on Num_Affaire, so affaires without any dated reading keep NULL in
            ' Date_MAJ_Avancement and Taux_Avancement. Unlike the amount columns, no zero is
            ' written for them.
            ChaineSQL = "UPDATE Chantier SET Chantier.Date_MAJ_Avancement=TMPTxChantier2.DT"
            ChaineSQL += " FROM Chantier, TMPTxChantier2 "
            ChaineSQL += " WHERE Chantier.Num_Affaire=TMPTxChantier2.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            ChaineSQL = "UPDATE Chantier SET Chantier.Taux_Avancement=TMPTxChantier2.TXAVCMT"
            ChaineSQL += " FROM Chantier, TMPTxChantier2 "
            ChaineSQL += "WHERE Chantier.Num_Affaire=TMPTxChantier2.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPTxChantier", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPTxChantier2", Type_Base.TBSQLServer)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 3/33")
            Taux_Avancement = True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Call Afficher_Erreur("Taux_Avancement:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    'Contrat_Produit

    Private Function Contrat_Produit() As Boolean
        Try

            ' The correlated subquery sums Montant_HT of the 'Facture produits' lines for each
            ' affaire, so lines of 1500 and 500 give 2000. An affaire with no such line gets NULL
            ' from the subquery, which overwrites the zero set in Main_Chantier, hence the reset
            ' below.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Produit= (SELECT Sum(C2.Montant_HT) AS S  FROM Facture_Client_Travaux C2 "
            ChaineSQL += " WHERE Chantier.Num_Affaire=C2.Num_Affaire AND C2.Libelle_Facture='Facture produits' "
            ChaineSQL += " GROUP BY C2.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Produit=0 WHERE Contrat_Produit IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 4/33")
            Contrat_Produit = True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Call Afficher_Erreur("Contrat_Produit:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    'Contrat_Sign_Clt
    Private Function Contrat_Sign_Clt() As Boolean
        Try

            ' This sums amendments with Date_Sign_Client set and Date_Sign_CH empty, and only for
            ' affaires whose Affaire_Travaux row has Faisabilite = 1. For example, 4000 signed
            ' only by the client plus 6000 signed on both dates gives 4000. An affaire without a
            ' matching Affaire_Travaux row ends with 0 after the next statement.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Signe_Clt= (SELECT Sum(Contrat_Avenant.Montant_HT) AS Somme_Montant "
            ChaineSQL += "FROM Contrat_Avenant INNER JOIN Affaire_Travaux ON Contrat_Avenant.Num_Affaire = Affaire_Travaux.Num_Affaire_Travaux "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Contrat_Avenant.Num_Affaire AND (((Contrat_Avenant.Date_Sign_Client) Is Not Null) And ((Contrat_Avenant.Date_Sign_CH) Is Null) And ((Affaire_Travaux.Faisabilite) = 1)) "
            ChaineSQL += " GROUP BY Contrat_Avenant.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Contrat_Signe_Clt=0 WHERE Contrat_Signe_Clt IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 5/33")
            Contrat_Sign_Clt = True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Call Afficher_Erreur("Contrat_Sign_Clt:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    'Contrat_Sign_Clt_CH

    Private Function Contrat_Sign_Clt_CH() As Boolean
        Try

            ' Unlike Contrat_Sign_Clt, the filter here is Accepte = 1 rather than the signature
            ' dates, with the same inner join and Faisabilite = 1 condition.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Signe_Clt_CH= (SELECT Sum(Contrat_Avenant.Montant_HT) AS Somme_Montant "
            ChaineSQL += "FROM Contrat_Avenant INNER JOIN Affaire_Travaux ON Contrat_Avenant.Num_Affaire = Affaire_Travaux.Num_Affaire_Travaux "
            ChaineSQL += "WHERE Chantier.Num_Affaire = Contrat_Avenant.Num_Affaire AND Affaire_Travaux.Faisabilite = 1 And Contrat_Avenant.Accepte = 1 "
            ChaineSQL += " GROUP BY Contrat_Avenant.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Zeroing before the subtraction below matters, because NULL minus the product amount
            ' would stay NULL. With a zero, an affaire with 2000 in products but no accepted
            ' amendment gets -2000.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Signe_Clt_CH=0 WHERE Contrat_Signe_Clt_CH IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Contrat_Signe_Clt_CH becomes accepted amendments minus the product amount. For
            ' example, 10000 accepted minus 2000 of 'Facture produits' gives 8000. Contrat_Produit
            ' must already be filled and zeroed, so Contrat_Produit() has to run before this
            ' function. Every row of an affaire holds the same product amount, so it is taken once
            ' (Max) even when the affaire has several rows.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Signe_Clt_CH= Chantier.Contrat_Signe_Clt_CH-(SELECT Max(C.Contrat_Produit) AS Produit_Torvevan FROM chantier C"
            ChaineSQL += " WHERE Chantier.Num_Affaire = C.Num_Affaire GROUP BY C.Num_Affaire "
            ChaineSQL += "HAVING Max(C.Contrat_Produit) Is Not Null)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 6/33")
            Contrat_Sign_Clt_CH = True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Call Afficher_Erreur("Contrat_Sign_Clt_CH:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

End Class
