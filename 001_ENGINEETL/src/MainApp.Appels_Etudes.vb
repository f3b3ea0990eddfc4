' Rebuilds seven reporting tables in the SQL Server output database from data read through the
' linked server SS_HABICOPY. Each private function follows the same sequence: it drops and
' recreates its table, then runs a T-SQL batch that wraps a remote SELECT in OPENQUERY and inserts
' the rows. Some functions then patch NULLs or derived columns with follow-up UPDATEs. Every
' statement passes through the class-level ChaineSQL field and
' Init._CON_SQLSERVER_.Requete_Modifier. Progress goes out through the Send_Message and
' Statut_Actu events, and failures are logged, with each function returning True or False.
Imports System.Data.OleDb
Imports Oracle.DataAccess.Types
Imports Oracle.DataAccess.Client
Imports ETL_FCT_GENE

Partial Public Class MainApp


#Region "Fonctions CH"

#Region "APPEL"
    ''' <summary>
    ''' Builds Appel in three batches. The first is a bulk load that leaves Type_Appel NULL, and the
    ''' next two UPDATEs fill Type_Appel. The function returns True only if all three batches run
    ''' without an exception.
    ''' </summary>
    Private Function Main_Appel() As Boolean
        Try

            ' Dropping the table first lets the function run again, because the CREATE TABLE below
            ' would fail if Appel still existed.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Appel", Type_Base.TBSQLServer)

            ' ChaineSQL is shared by every function in the class. Each new statement starts with
            ' "=" rather than "+=", so text from the previous statement is never carried over.
            ' Type_Appel is varchar(7), which fits exactly "entrant" or "sortant".
            ChaineSQL = "create table Appel(Appel_ID varchar(22), Intervenant varchar(255), Type_Appel varchar(7), "
            ChaineSQL += "Date_Appel date, Heure_Appel datetime, Est_Exploitable integer, Date_Message date, "
            ChaineSQL += "Date_Rappel date, Heure_Rappel datetime, Tel_Client varchar(20), Nom_Client varchar(50), "
            ChaineSQL += "Commentaire text, Libelle_Destination_Appel varchar(50), Libelle_Media varchar(50), "
            ChaineSQL += "Libelle_Enseigne varchar(50), Libelle_Motif_Appel varchar(50))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Appel : Table créée")

            ' The batch stores the remote SELECT in @MyString, then reuses the same variable to
            ' build the INSERT that wraps that SELECT, and finally runs it with EXEC.
            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAPP.HABAPPEL.APPEL_ID, "
            ChaineSQL += "HABAPP.HABAPPEL.UTILISCREAT, HABAPP.HABAPPEL.DATAPPEL, HABAPP.HABAPPEL.HREAPPEL, "
            ChaineSQL += "HABAPP.HABAPPEL.ESTEXPLOITABLE, HABAPP.HABAPPEL.DATMESSAGE, HABAPP.HABAPPEL.DATRAPPEL, "
            ChaineSQL += "HABAPP.HABAPPEL.HRERAPPEL, HABAPP.HABAPPEL.TELCLIENT, HABAPP.HABAPPEL.NOMCLIENT, "
            ChaineSQL += "HABAPP.HABAPPEL.COMMENTAIRE, HABAPP.HABDESTAPPEL.LIBELLE, HABAPP.HABMEDIA.LIBELLE AS LIBM, "
            ChaineSQL += "HABAPP.HABENSEIGNE.LIBELLE AS LIBE, HABAPP.HABMOTIFAPPEL.LIBELLE as LIB FROM (((HABAPP.HABAPPEL "
            ChaineSQL += "LEFT JOIN HABAPP.HABDESTAPPEL ON HABAPP.HABAPPEL.DESTAPPEL_ID = HABAPP.HABDESTAPPEL.DESTAPPEL_ID) "
            ChaineSQL += "LEFT JOIN HABAPP.HABENSEIGNE ON HABAPP.HABAPPEL.ENSEIGNE_ID = HABAPP.HABENSEIGNE.ENSEIGNE_ID) "
            ChaineSQL += "LEFT JOIN HABAPP.HABMEDIA ON HABAPP.HABAPPEL.MEDIA_ID = HABAPP.HABMEDIA.MEDIA_ID) "
            ChaineSQL += "LEFT JOIN HABAPP.HABMOTIFAPPEL ON HABAPP.HABAPPEL.MOTIFAPPEL_ID = HABAPP.HABMOTIFAPPEL.MOTIFAPPEL_ID' "

            ' The column list leaves out Type_Appel, so the 15 remote columns map by position:
            ' APPEL_ID goes to Appel_ID, UTILISCREAT to Intervenant, LIBM to Libelle_Media, LIBE
            ' to Libelle_Enseigne and LIB to Libelle_Motif_Appel. Type_Appel stays NULL until the
            ' updates below.
            ChaineSQL += "set @MyString =  N' INSERT INTO Appel ( Appel_ID, Intervenant, Date_Appel, Heure_Appel, Est_Exploitable, Date_Message, "
            ChaineSQL += "Date_Rappel, Heure_Rappel, Tel_Client, Nom_Client, Commentaire, Libelle_Destination_Appel, "
            ChaineSQL += "Libelle_Media, Libelle_Enseigne, Libelle_Motif_Appel ) "
            ' REPLACE doubles every single quote in the stored query so it can sit inside
            ' OPENQUERY's string literal; a query containing 'A' would be passed as ''A''. The
            ' surrounding ''' pairs add the quotes that open and close that literal, giving INSERT
            ' ... SELECT * FROM OPENQUERY(SS_HABICOPY,'SELECT ...').
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"


            ' The whole multi-statement batch goes through a single Requete_Modifier call, and any
            ' error it raises lands in the Catch below.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Appel : Données récupèrées")

            ' The second batch marks the ids whose remote TYPAPPEL is 1 as "entrant".
            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += " SELECT HABAPP.HABAPPEL.APPEL_ID FROM HABAPP.HABAPPEL WHERE HABAPP.HABAPPEL.TYPAPPEL=1' "
            ' After this assignment, @MyString holds " SELECT * FROM OPENQUERY(SS_HABICOPY,'
            ' SELECT ... TYPAPPEL=1')", and that text becomes the subquery of the IN clause.
            ChaineSQL += " set @MyString =  '"
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ' Chr(34) places double quotes around the value, which avoids one more level of quote
            ' doubling inside this literal. The T-SQL REPLACE then turns every " into ' before
            ' execution, producing UPDATE Appel SET Appel.type_appel='entrant' WHERE appel_id IN(
            ' SELECT * FROM OPENQUERY(...)). The single quotes already in the subquery are left as
            ' they are.
            ChaineSQL += " set @MyString=REPLACE('UPDATE Appel SET Appel.type_appel=" + Chr(34) + "entrant" + Chr(34) + " " + _
              "WHERE appel_id IN(' + @MyString + ')','" + Chr(34) + "','''') "

            ChaineSQL += " EXEC    (@MyString)"


            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Statut_Actu reports intermediate steps, while Send_Message carries the milestones
            ' and errors.
            RaiseEvent Statut_Actu("Appel : Modif données 1/2")

            ' This third batch repeats the second with TYPAPPEL=2 and "sortant". Rows whose
            ' TYPAPPEL is any other value keep a NULL Type_Appel.
            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += " SELECT HABAPP.HABAPPEL.APPEL_ID FROM HABAPP.HABAPPEL WHERE HABAPP.HABAPPEL.TYPAPPEL=2' "
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " set @MyString=REPLACE('UPDATE Appel SET Appel.type_appel=" + Chr(34) + "sortant" + Chr(34) + " " + _
                "WHERE appel_id IN(' + @MyString + ')','" + Chr(34) + "','''') "

            ChaineSQL += " EXEC    (@MyString)"


            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Appel : Modif données 2/2")

            RaiseEvent Send_Message("Appel : Données modifiées")

            Return True
        Catch ex As Exception
            ' On failure, listeners get the message with an "[ERR]" prefix, and the log entry is
            ' prefixed with the function name so the failing step can be identified. Nothing is
            ' rolled back here, so a table that was already dropped, created or partly filled
            ' stays in that state.
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Appel:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#Region "BESOIN CLIENT"
    ''' <summary>
    ''' Builds Besoin_Client with one row per combination of affair and client work item.
    ''' </summary>
    Private Function Main_Besoin_Client() As Boolean
        Try

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Besoin_Client", Type_Base.TBSQLServer)

            ChaineSQL = "Create table Besoin_Client (Num_Affaire varchar(22), Travaux varchar(50), Realisable integer)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Besoin_Client : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABTRAVCLIENT.AGREGATNIV3, HABAFF.HABTRAVCLIENT.REALISABLE "
            ' The LEFT JOIN keeps affairs that have no HABTRAVCLIENT row, and those rows get NULL
            ' Travaux and Realisable. An affair with three work items produces three rows sharing
            ' the same Num_Affaire.
            ChaineSQL += "FROM HABAFF.HABAFFAIRE LEFT JOIN HABAFF.HABTRAVCLIENT ON HABAFF.HABAFFAIRE.AFFAIRE_ID = HABAFF.HABTRAVCLIENT.AFFAIRE_ID "
            ChaineSQL += "ORDER BY HABAFF.HABAFFAIRE.AFFAIRECLIENT' "

            ' The three remote columns map by position: AFFAIRECLIENT to Num_Affaire, AGREGATNIV3
            ' to Travaux and REALISABLE to Realisable.
            ChaineSQL += "set @MyString =  N' INSERT INTO Besoin_Client ( Num_Affaire, Travaux, Realisable ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Besoin_Client : Données récupèrées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Besoin_Client:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#Region "ETUDE FAISABILITE"
    ''' <summary>
    ''' Builds Etude_Faisabilite by copying each feasibility study together with data from its
    ''' commitment letter, its affair and its two non-delivery reason labels.
    ''' </summary>
    Private Function Main_Etude_Faisabilite() As Boolean
        Try

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Etude_Faisabilite", Type_Base.TBSQLServer)

            ChaineSQL = "create table Etude_Faisabilite(Etude_Faisabilite_ID varchar(22), Date_Creation date, Accord_Client integer, "
            ChaineSQL += "Date_Accord_Client date, Date_Prevue_Remise date, Date_Reelle_Remise date, Montant_HT real, "
            ChaineSQL += "Duree_Validite int, Montant_Travaux_TTC real, Duree_Estimee_Travaux int, Motif_Non_Remise_CH varchar(70), "
            ChaineSQL += "Motif_Non_Remise_CCH varchar(70), Num_Affaire varchar(9), Lettre_Engag_ID varchar(22))"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Etude_Faisabilite : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABETUDEFAISAB.ETUDEFAISAB_ID, HABAFF.HABETUDEFAISAB.DATCREAT, "
            ChaineSQL += "HABAFF.HABETUDEFAISAB.ACCORDCLIENT, HABAFF.HABETUDEFAISAB.DATACCORDCLIENT, "
            ChaineSQL += "HABAFF.HABETUDEFAISAB.DATPREVREMISE, HABAFF.HABETUDEFAISAB.DATREELREMISE, "
            ' Duree_Validite and Duree_Estimee_Travaux are taken from the linked HABLETTREENGAG
            ' row, not from the study itself.
            ChaineSQL += "HABAFF.HABETUDEFAISAB.MTHT, HABAFF.HABLETTREENGAG.DUREEVALIDOFFRE, HABAFF.HABETUDEFAISAB.MTTTCTRAVPREV, "
            ChaineSQL += "HABAFF.HABLETTREENGAG.DUREEPREVTRAV, HABMOTIF_1.LIBELLE, HABAFF.HABMOTIF.LIBELLE AS LIB0, "
            ChaineSQL += "HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABETUDEFAISAB.LETTREENGAG_ID FROM (((HABAFF.HABETUDEFAISAB "
            ' These INNER JOINs mean a study with no matching commitment letter, or a letter with
            ' no matching affair, is not loaded.
            ChaineSQL += "INNER JOIN HABAFF.HABLETTREENGAG ON HABAFF.HABETUDEFAISAB.LETTREENGAG_ID = HABAFF.HABLETTREENGAG.LETTREENGAG_ID) "
            ChaineSQL += "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABLETTREENGAG.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID) "
            ' HABMOTIF is joined twice. The alias HABMOTIF_1 resolves the CH reason and the
            ' unaliased join resolves the CCH reason, and the alias LIB0 gives the second LIBELLE
            ' column a distinct name. Values still land by position, with the CH label going into
            ' Motif_Non_Remise_CH and the CCH label into Motif_Non_Remise_CCH.
            ChaineSQL += "LEFT JOIN HABAFF.HABMOTIF HABMOTIF_1 ON HABAFF.HABETUDEFAISAB.MOTIFCHNONREMISE = HABMOTIF_1.MOTIF_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABMOTIF ON HABAFF.HABETUDEFAISAB.MOTIFCCHNONREMISE = HABAFF.HABMOTIF.MOTIF_ID' "

            ChaineSQL += "set @MyString =  N' INSERT INTO Etude_Faisabilite ( Etude_Faisabilite_ID, Date_Creation, Accord_Client, Date_Accord_Client, "
            ChaineSQL += "Date_Prevue_Remise, Date_Reelle_Remise, Montant_HT, Duree_Validite, Montant_Travaux_TTC, "
            ChaineSQL += "Duree_Estimee_Travaux, Motif_Non_Remise_CH, Motif_Non_Remise_CCH, Num_Affaire,Lettre_Engag_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Etude_Faisabilite : Données récupèrées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Etude_Faisabilite:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#Region "LETTRE ENGAGEMENT"
    ''' <summary>
    ''' Builds Lettre_Engagement from the commitment letters joined to their affair, then replaces
    ''' NULL amounts with zero.
    ''' </summary>
    Private Function Main_Lettre_Engagement() As Boolean
        Try

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Lettre_Engagement", Type_Base.TBSQLServer)

            ChaineSQL = "create table Lettre_Engagement(Lettre_Engag_ID varchar(22), Date_Creation date, Montant_HT_Etat_Lieux real, Etude_Compl integer, "
            ChaineSQL += "Montant_HT_Etude_Compl real, Delais_Remise_Etude_Faisab int, Budget_Prev_TTC_Client real, Duree_Validite real, "
            ChaineSQL += "Date_Remise date, Num_Affaire varchar(8))"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Lettre_Engagement : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABLETTREENGAG.LETTREENGAG_ID, HABAFF.HABLETTREENGAG.DATCREAT, "
            ChaineSQL += "HABAFF.HABLETTREENGAG.MTHTETATLIEUX, HABAFF.HABLETTREENGAG.ETUDECOMPL, HABAFF.HABLETTREENGAG.MTHTETUDECOMPL, "
            ChaineSQL += "HABAFF.HABLETTREENGAG.DELAIREMISE, HABAFF.HABLETTREENGAG.BUDGETPREVTTC, HABAFF.HABLETTREENGAG.DUREEVALIDLETTRE, "
            ChaineSQL += "HABAFF.HABLETTREENGAG.DATREMISE, HABAFF.HABAFFAIRE.AFFAIRECLIENT FROM HABAFF.HABLETTREENGAG "
            ' Because this is an INNER JOIN, a letter whose AFFAIRE_ID has no matching affair is
            ' not copied.
            ChaineSQL += "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABLETTREENGAG.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID' "

            ChaineSQL += "set @MyString =  N' INSERT INTO Lettre_Engagement ( Lettre_Engag_ID, Date_Creation, Montant_HT_Etat_Lieux, Etude_Compl, "
            ChaineSQL += "Montant_HT_Etude_Compl, Delais_Remise_Etude_Faisab, Budget_Prev_TTC_Client, Duree_Validite, "
            ChaineSQL += "Date_Remise, Num_Affaire ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Lettre_Engagement : Données récupèrées")

            ' These three UPDATEs replace NULL amounts with 0; for example, a letter whose
            ' MTHTETUDECOMPL is NULL ends up with Montant_HT_Etude_Compl = 0. Rows that already
            ' have a value are not touched. Each update is reported as step n/3.
            ChaineSQL = "UPDATE Lettre_Engagement SET Montant_HT_Etude_Compl=0 WHERE Montant_HT_Etude_Compl IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Lettre_Engagement : Modif données Contrat 1/3")
            ChaineSQL = "UPDATE Lettre_Engagement SET Montant_HT_Etat_Lieux=0 WHERE Montant_HT_Etat_Lieux IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Lettre_Engagement : Modif données Contrat 2/3")
            ChaineSQL = "UPDATE Lettre_Engagement SET Budget_Prev_TTC_Client=0 WHERE Budget_Prev_TTC_Client IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Lettre_Engagement : Modif données Contrat 3/3")


            RaiseEvent Send_Message("Lettre_Engagement : Données modifiées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Lettre_Engagement:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#Region "PROPOSITION"
    ''' <summary>
    ''' Builds Proposition from the proposals joined to their affair and to both reason labels, then
    ''' replaces a NULL amount with zero.
    ''' </summary>
    Private Function Main_Proposition() As Boolean
        Try

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Proposition", Type_Base.TBSQLServer)

            ChaineSQL = "create table Proposition(Proposition_ID varchar(22), Date_Creation date, Date_Prevue_Remise date, "
            ChaineSQL += "Date_Reelle_Remise date, Montant_Travaux_TTC real, Motif_Non_Remise_Ch varchar(70), "
            ChaineSQL += "Motif_Non_Remise_CCH varchar(70), Num_Affaire varchar(8));"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Proposition : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABPROPOSITION.PROPOSITION_ID, HABAFF.HABPROPOSITION.DATCREAT, "
            ChaineSQL += "HABAFF.HABPROPOSITION.DATPREVREMISE, HABAFF.HABPROPOSITION.DATREELREMISE, HABAFF.HABPROPOSITION.MTTTC, "
            ' In this query the unaliased HABMOTIF carries the CH reason and HABMOTIF_1 (LIB0)
            ' carries the CCH reason, which is the reverse of the aliasing in the study query. The
            ' CH label still comes first, so it lands in Motif_Non_Remise_Ch.
            ChaineSQL += "HABAFF.HABMOTIF.LIBELLE, HABMOTIF_1.LIBELLE AS LIB0, HABAFF.HABAFFAIRE.AFFAIRECLIENT "
            ChaineSQL += "FROM ((HABAFF.HABPROPOSITION INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABPROPOSITION.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABMOTIF ON HABAFF.HABPROPOSITION.MOTIFCHNONREMISE = HABAFF.HABMOTIF.MOTIF_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABMOTIF HABMOTIF_1 ON HABAFF.HABPROPOSITION.MOTIFCCHNONREMISE = HABMOTIF_1.MOTIF_ID' "

            ChaineSQL += "set @MyString =  N' INSERT INTO Proposition ( Proposition_ID, Date_Creation, Date_Prevue_Remise, Date_Reelle_Remise, "
            ChaineSQL += "Montant_Travaux_TTC, Motif_Non_Remise_Ch, Motif_Non_Remise_CCH, Num_Affaire ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Proposition : Données récupèrées")

            ' This runs after the load, so a proposal with a NULL MTTTC ends up with
            ' Montant_Travaux_TTC = 0. No progress message is raised for this step.
            ChaineSQL = "UPDATE Proposition SET Montant_Travaux_TTC=0 WHERE Montant_Travaux_TTC IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Proposition:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#Region "RENSEIGNEMENT"
    ''' <summary>
    ''' Builds Renseignement from the information requests, with their documentation-type,
    ''' request-type and media labels.
    ''' </summary>
    Private Function Main_Renseignement() As Boolean
        Try

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Renseignement", Type_Base.TBSQLServer)

            ChaineSQL = "create table Renseignement(Renseignement_ID varchar(22), Num_Client varchar(22), Commentaire text, "
            ChaineSQL += "Date_Creation date, Heure_Creation datetime, Libelle_Type_Documentation varchar(50), "
            ChaineSQL += "Libelle_Type_Renseignement varchar(50), Libelle_Media varchar(50))"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Renseignement : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"

            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAPP.HABRENSEIGNEMENT.RENSEIGNEMENT_ID, HABAPP.HABRENSEIGNEMENT.NUMCLIENT, "
            ChaineSQL += "HABAPP.HABRENSEIGNEMENT.COMMENTAIRE, HABAPP.HABRENSEIGNEMENT.DATCREATION, HABAPP.HABRENSEIGNEMENT.HRECREATION, "
            ChaineSQL += "HABAPP.HABTYPEDOCUMENTATION.LIBELLE as LIBTY, HABAPP.HABTYPERENSEIGNEMENT.LIBELLE as Lib, HABAPP.HABMEDIA.LIBELLE "
            ' The LEFT JOINs keep every HABRENSEIGNEMENT row even when its documentation type,
            ' request type or media id has no match. In that case the corresponding label is NULL.
            ChaineSQL += "FROM ((HABAPP.HABRENSEIGNEMENT LEFT JOIN HABAPP.HABTYPEDOCUMENTATION "
            ChaineSQL += "ON HABAPP.HABRENSEIGNEMENT.TYPEDOCUMENTATION_ID = HABAPP.HABTYPEDOCUMENTATION.TYPEDOCUMENTATION_ID) "
            ChaineSQL += "LEFT JOIN HABAPP.HABTYPERENSEIGNEMENT ON HABAPP.HABRENSEIGNEMENT.TYPERENSEIGNEMENT_ID = HABAPP.HABTYPERENSEIGNEMENT.TYPERENSEIGNEMENT_ID) "
            ChaineSQL += "LEFT JOIN HABAPP.HABMEDIA ON HABAPP.HABRENSEIGNEMENT.MEDIA_ID = HABAPP.HABMEDIA.MEDIA_ID' "

            ChaineSQL += "set @MyString =  N' INSERT INTO Renseignement ( Renseignement_ID, Num_Client, Commentaire, Date_Creation, Heure_Creation, "
            ChaineSQL += "Libelle_Type_Documentation, Libelle_Type_Renseignement, Libelle_Media ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Renseignement : Données récupèrées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Renseignement:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#Region "DEBOURSE"
    ''' <summary>
    ''' Builds Debourses in three stages. It creates the table, hands row production to five helper
    ''' methods, and then fills Siren and Raison_Sociale from a temporary supplier table.
    ''' </summary>
    Private Function Main_Debourses() As Boolean
        Try
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Debourses", Type_Base.TBSQLServer)
            ' Dropping TMPDebourses at the start removes any copy left by an earlier run that
            ' failed before the final drop. Without this, the SELECT INTO below would fail because
            ' it must create the table.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPDebourses", Type_Base.TBSQLServer)

            ChaineSQL = "create table Debourses(Type_Debourses varchar(2), Nom_Lot varchar(50), "
            ChaineSQL += "Fournisseur_ID varchar(255), Structure_ID varchar(255), Siren varchar(9), Raison_Sociale varchar(50), Date_Signature_OS date, Os_Signe integer, "
            ChaineSQL += "Taux_Avancement_Lot real, Libelle_Type_Marche varchar(50), Montant_HT real, Taux_TVA real, Num_Affaire varchar(8), "
            ChaineSQL += "OS_Modificatif integer, OS_Initial_ID varchar(22), Debourses_ID varchar(22));"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Debourses : Table créée")

            ' The helpers are called in this fixed order, and the supplier enrichment below runs
            ' only after all five have returned.
            OS()
            OS_Modif()
            Produit_Central()
            Honoraires()
            Honoraires_Mod()

            ' SELECT INTO creates TMPDebourses with the columns fournisseur_id, siren and
            ' raisonsociale. Aliasing structure_id lets all four sources share one key column, and
            ' UNION removes rows that are identical in all three columns. No REPLACE is needed
            ' because this remote query contains no quotes.
            ChaineSQL = "SELECT * INTO TMPDebourses FROM OPENQUERY(SS_HABICOPY,'select * FROM ("
            ChaineSQL += "SELECT structure_id as fournisseur_id, siren, raisonsociale from "
            ChaineSQL += "HABFOU.HABSTRUCTURECCH"
            ChaineSQL += " UNION "
            ChaineSQL += "select fournisseur_id, siren, raisonsociale from HABFOU.HABARTISANCH"
            ChaineSQL += " UNION "
            ChaineSQL += "select fournisseur_id, siren, raisonsociale from HABFOU.HABFOURPRODUITCH"
            ChaineSQL += " UNION "
            ChaineSQL += "select fournisseur_id, siren, raisonsociale from HABFOU.HABFOURSERVICECH"
            ChaineSQL += ")')"
            ' Unlike the other progress events, this one carries the full SQL text of the
            ' statement.
            RaiseEvent Statut_Actu(ChaineSQL)
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            ' This is a correlated subquery. A Debourses row with no match in TMPDebourses gets a
            ' NULL Siren. If the temporary table holds two different rows for the same id, the
            ' subquery returns more than one value, the statement errors, and the function returns
            ' False.
            ChaineSQL = "UPDATE Debourses SET Siren=(SELECT Siren FROM TMPDebourses WHERE "
            ChaineSQL += "TMPDebourses.Fournisseur_ID=Debourses.Fournisseur_ID)"
            ChaineSQL += " WHERE Debourses.Fournisseur_ID IS NOT NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This pass runs after the Fournisseur_ID pass. A row with both ids filled therefore
            ' keeps the value matched on Structure_ID, which is NULL when Structure_ID has no
            ' match.
            ChaineSQL = "UPDATE Debourses SET Siren=(SELECT Siren FROM TMPDebourses WHERE "
            ChaineSQL += "TMPDebourses.Fournisseur_ID=Debourses.Structure_ID)"
            ChaineSQL += " WHERE Debourses.Structure_ID IS NOT NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            ' Raison_Sociale is filled with the same two passes, the same order and the same NULL
            ' and duplicate behaviour as Siren.
            ChaineSQL = "UPDATE Debourses SET Raison_Sociale=(SELECT raisonsociale FROM TMPDebourses WHERE "
            ChaineSQL += "TMPDebourses.Fournisseur_ID=Debourses.Fournisseur_ID)"
            ChaineSQL += " WHERE Debourses.Fournisseur_ID IS NOT NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET Raison_Sociale=(SELECT raisonsociale FROM TMPDebourses WHERE "
            ChaineSQL += "TMPDebourses.Fournisseur_ID=Debourses.Structure_ID)"
            ChaineSQL += " WHERE Debourses.Structure_ID IS NOT NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            ' The temporary table is dropped only on the success path; after a failure, the drop
            ' at the start of the next run removes it.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPDebourses", Type_Base.TBSQLServer)
            RaiseEvent Send_Message("Debourses : Données modifiées")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Debourses:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
#End Region

End Class
