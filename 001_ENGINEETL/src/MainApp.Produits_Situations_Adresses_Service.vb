' Four functions each rebuild one output table in the SQL Server database behind
' Init._CONNECTION_STRING_SORTIE_. Each one drops the table, recreates it, copies rows from the
' linked server SS_HABICOPY through OPENQUERY, then fixes values with UPDATE statements, all
' through Init._CON_SQLSERVER_. Main_Affaire_Service first reads Param_Affaire from the output
' database, so that table has to exist and be filled before it runs. None of the functions calls
' another, and they share only the Init connections and the events. Each one reports steps through
' Send_Message and Statut_Actu, and on an exception it logs through Afficher_Erreur and returns
' False.
Imports ETL_FCT_GENE.FCT_GENE

Partial Public Class MainApp

#Region "Main_Produit_Torvevan"
    ''' <summary>
    ''' Rebuilds Produit_Torvevan with a full copy of product orders. On any failure it logs and
    ''' returns False. Steps already run are not undone, so the table can be left empty or missing.
    ''' </summary>
    Private Function Main_Produit_Torvevan() As Boolean
        Try
            ' Dropping before the CREATE lets the function run again and again; CREATE TABLE would
            ' fail if the table from an earlier run were still there.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Produit_Torvevan", Type_Base.TBSQLServer)
            'Table Produit_Torvevan
            ChaineSQL = "Create table Produit_Torvevan (Produit_Torvevan_ID varchar(22), Num_Affaire varchar(8), Montant_HT real, Montant_TTC real, Taux_TVA real, Num_Commande varchar(12), Date_Commande date);"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Produit_Torvevan : Table créée")

            ' @MyString first holds the plain remote SELECT. The next SET replaces it with an
            ' INSERT whose OPENQUERY argument is that SELECT, wrapped as a string literal, and
            ' EXEC then runs that INSERT.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL &= "set @MyString =  '"
            ChaineSQL &= "SELECT HABAFF.HABPRODCAMIF.PRODCAMIF_ID, HABAFF.HABAFFAIRE.AFFAIRECLIENT, "
            ChaineSQL &= "HABAFF.HABPRODCAMIF.MTHT, HABAFF.HABPRODCAMIF.MTTTC, HABAFF.HABPRODCAMIF.TXTVA, "
            ChaineSQL &= "HABAFF.HABPRODCAMIF.NUMCOMMANDE, HABAFF.HABPRODCAMIF.DATCOMMANDE FROM HABAFF.HABPRODCAMIF "
            ChaineSQL &= "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABPRODCAMIF.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID' "
            ' INSERT ... SELECT * matches columns by position. The order of this column list has
            ' to follow the order of the remote SELECT list, or values land in the wrong columns
            ' or fail conversion.
            ChaineSQL &= "set @MyString =  N' INSERT INTO Produit_Torvevan ( Produit_Torvevan_ID, Num_Affaire, Montant_HT, Montant_TTC, Taux_TVA, Num_Commande, "
            ChaineSQL &= "Date_Commande )"
            ' REPLACE doubles every single quote in the remote text so it survives inside the
            ' quoted OPENQUERY argument. For example, 'x' inside the remote query becomes ''x'' in
            ' the outer literal.
            ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ' OPENQUERY accepts only a literal string, so the statement is built as text and run
            ' through EXEC instead of passing the query as a variable.
            ChaineSQL &= " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Produit_Torvevan : Données récupèrées")

            Return True
        Catch ex As Exception
            ' The error goes to the UI as a message starting with [ERR], and to the log file with
            ' the function name in front.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Produit_Torvevan:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region

#Region "Main_Situation"
    ''' <summary>
    ''' Rebuilds Situation with customer progress invoices and their amounts, then turns the label
    ''' codes into text. Same failure rule as Main_Produit_Torvevan.
    ''' </summary>
    Private Function Main_Situation() As Boolean
        Try
            ' Same rebuild pattern as Main_Produit_Torvevan: drop, create, fill over the linked
            ' server, then the label updates below.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Situation", Type_Base.TBSQLServer)
            'Table Situation
            ChaineSQL = "create table Situation(Situation_Client_ID varchar(22), Num_Affaire varchar(8), Date_Situation date, Acceptee integer, "
            ChaineSQL &= "Num_Situation varchar(9), Libelle varchar(30), Montant_HT real, Taux_TVA real, Montant_TTC real, Taux_Situation real, "
            ChaineSQL &= "Montant_Contrat real)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Situation : Table créée")

            ' Same two-step @MyString construction as in Main_Produit_Torvevan, with the remote
            ' SELECT joining situations to their amounts and, through the operation, to the
            ' business number.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL &= "set @MyString =  '"
            ChaineSQL &= "SELECT HABAFF.HABSITUCLIENT.SITUCLIENT_ID, HABAFF.HABAFFAIRE.AFFAIRECLIENT, "
            ChaineSQL &= "HABAFF.HABSITUCLIENT.DATSITU, HABAFF.HABSITUCLIENT.ACCEPTEE, HABAFF.HABSITUCLIENT.NUMSITUATION, "
            ' CODELIBELLE is cast to a 30-character string remotely, so it arrives as text that
            ' the updates below can compare with '0', '1' and '2'.
            ChaineSQL &= " CAST(HABAFF.HABSITUCLIENT.CODELIBELLE as varchar2(30)), HABAFF.HABSITUCLIENTMT.MTHT, HABAFF.HABSITUCLIENTMT.TXTVA, HABAFF.HABSITUCLIENTMT.MTTTC, "
            ChaineSQL &= "HABAFF.HABSITUCLIENT.TAUXSITUATION FROM ((HABAFF.HABSITUCLIENT "
            ChaineSQL &= "INNER JOIN HABAFF.HABSITUCLIENTMT ON HABAFF.HABSITUCLIENT.SITUCLIENT_ID = HABAFF.HABSITUCLIENTMT.SITUCLIENT_ID) "
            ' The join to HABAFFAIRE goes through HABOPERATION on OPERATION_ID, so a situation is
            ' copied once for each business linked to its operation.
            ChaineSQL &= "INNER JOIN HABAFF.HABOPERATION ON HABAFF.HABSITUCLIENT.OPERATION_ID = HABAFF.HABOPERATION.OPERATION_ID) "
            ChaineSQL &= "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABOPERATION.OPERATION_ID = HABAFF.HABAFFAIRE.OPERATION_ID' "
            ' The column list names ten columns and the remote SELECT returns ten values;
            ' Montant_Contrat is not in the list and stays NULL after the insert.
            ChaineSQL &= "set @MyString =  N' INSERT INTO Situation ( Situation_Client_ID, Num_Affaire, Date_Situation, Acceptee, Num_Situation, "
            ChaineSQL &= "Libelle, Montant_HT, Taux_TVA, Montant_TTC, Taux_Situation ) "
            ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL &= " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Situation : Données récupèrées")

            ' The three updates map label codes to text: code 0 becomes Acompte, 1 becomes
            ' Situation intermédiaire, 2 becomes Situation finale. Any other code keeps its raw
            ' value.
            ChaineSQL = "Update Situation SET Libelle='Acompte' WHERE Libelle='0'"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Situation : Modif Champs 1/3")

            ChaineSQL = "Update Situation SET Libelle='Situation intermédiaire' WHERE Libelle='1'"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Situation : Modif Champs 2/3")

            ChaineSQL = "Update Situation SET Libelle='Situation finale' WHERE Libelle='2'"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Situation : Modif Champs 3/3")

            RaiseEvent Send_Message("Situation : Données modifiées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Situation:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region

#Region "Main_Adresse_Fournisseurs"
    ''' <summary>
    ''' Rebuilds Adresse_Fournisseurs from four supplier tables on SS_HABICOPY, each joined to its
    ''' address, then adds each supplier's bank details from a temporary table. On failure it logs
    ''' and returns False, and steps already run stay in place.
    ''' </summary>
    Private Function Main_Adresse_Fournisseurs() As Boolean
        Try
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Adresse_Fournisseurs", Type_Base.TBSQLServer)
            ' The temporary table is also dropped here, so a copy left behind by an earlier failed
            ' run cannot block the work below.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPAdresseFournisseurs", Type_Base.TBSQLServer)
            Dim ChaineSQL As String
            'Table fournisseur Personne morale 
            ChaineSQL = "Create table Adresse_Fournisseurs (Fournisseur_ID varchar(22), Raison_Sociale varchar(50), Nom varchar(50), "
            ChaineSQL &= "Prenom varchar(50), Adresse1 varchar(50), Adresse2 varchar(50), Complement_Adresse varchar(50), "
            ChaineSQL &= "CP varchar(5), Dept varchar(2), Ville varchar(50), Telephone varchar(15), Telecopie varchar(15), Portable varchar(15), "
            ChaineSQL &= "Email varchar(100), RIB varchar(25));"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Adresse_Fournisseurs : Table crée")

            'Insertion des données sur les tables fournisseurs
            ChaineSQL = "INSERT INTO Adresse_Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom, Prenom, Adresse1, Adresse2, Complement_Adresse, CP, Dept, Ville, Telephone, Telecopie, Portable, Email ) "
            ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,'"
            ' SUBSTR runs on the remote side and keeps the first two characters of the postal code
            ' as Dept. For example, CP 75011 gives Dept 75.
            ChaineSQL &= "SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABSTRUCTURECCH.RAISONSOCIALE, HABFOU.HABSTRUCTURECCH.NOMFOURNISSEUR, HABFOU.HABSTRUCTURECCH.PRENOMFOURNISSEUR, HABFOU.HABADRESSEFOUR.ADRESSE1, HABFOU.HABADRESSEFOUR.ADRESSE2, HABFOU.HABADRESSEFOUR.COMPLEMENTADRESSE, HABFOU.HABADRESSEFOUR.CODPOSTAL, SUBSTR(HABFOU.HABADRESSEFOUR.CODPOSTAL,1,2) AS Dept, HABFOU.HABADRESSEFOUR.VILLE, HABFOU.HABSTRUCTURECCH.TELEPHONE, HABFOU.HABSTRUCTURECCH.TELECOPIE, HABFOU.HABSTRUCTURECCH.PORTABLE, HABFOU.HABSTRUCTURECCH.EMAIL "
            ' LEFT JOIN keeps suppliers with no matching address; their address, CP, Dept and
            ' Ville columns are NULL.
            ChaineSQL &= "FROM HABFOU.HABSTRUCTURECCH LEFT JOIN HABFOU.HABADRESSEFOUR ON HABFOU.HABSTRUCTURECCH.ADRESSE_ID = HABFOU.HABADRESSEFOUR.ADRESSE_ID"
            ChaineSQL &= "');"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Adresse_Fournisseurs : Insertion Données 1/4")

            ' The other three source tables return phones before addresses, so their column lists
            ' use that order instead. Each INSERT appends rows, and none removes IDs already
            ' present.
            ChaineSQL = "INSERT INTO Adresse_Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom, Prenom, Telephone, Telecopie, Portable, Email, Adresse1, Adresse2, Complement_Adresse, CP, Dept, Ville ) "
            ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL &= "SELECT HABFOU.HABARTISANCH.FOURNISSEUR_ID, HABFOU.HABARTISANCH.RAISONSOCIALE, HABFOU.HABARTISANCH.NOMFOURNISSEUR, HABFOU.HABARTISANCH.PRENOMFOURNISSEUR, HABFOU.HABARTISANCH.TELEPHONE, HABFOU.HABARTISANCH.TELECOPIE, HABFOU.HABARTISANCH.PORTABLE, HABFOU.HABARTISANCH.EMAIL, HABFOU.HABADRESSEFOUR.ADRESSE1, HABFOU.HABADRESSEFOUR.ADRESSE2, HABFOU.HABADRESSEFOUR.COMPLEMENTADRESSE, HABFOU.HABADRESSEFOUR.CODPOSTAL, SUBSTR(HABFOU.HABADRESSEFOUR.CODPOSTAL,1,2) AS Dept, HABFOU.HABADRESSEFOUR.VILLE "
            ChaineSQL &= "FROM HABFOU.HABARTISANCH LEFT JOIN HABFOU.HABADRESSEFOUR ON HABFOU.HABARTISANCH.ADRESSE_ID = HABFOU.HABADRESSEFOUR.ADRESSE_ID"
            ChaineSQL &= "');"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Adresse_Fournisseurs : Insertion Données 2/4")

            ChaineSQL = "INSERT INTO Adresse_Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom, Prenom, Telephone, Telecopie, Portable, Email, Adresse1, Adresse2, Complement_Adresse, CP, Dept, Ville ) "
            ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL &= "SELECT HABFOU.HABFOURPRODUITCH.FOURNISSEUR_ID, HABFOU.HABFOURPRODUITCH.RAISONSOCIALE, HABFOU.HABFOURPRODUITCH.NOMFOURNISSEUR, HABFOU.HABFOURPRODUITCH.PRENOMFOURNISSEUR, HABFOU.HABFOURPRODUITCH.TELEPHONE, HABFOU.HABFOURPRODUITCH.TELECOPIE, HABFOU.HABFOURPRODUITCH.PORTABLE, HABFOU.HABFOURPRODUITCH.EMAIL, HABFOU.HABADRESSEFOUR.ADRESSE1, HABFOU.HABADRESSEFOUR.ADRESSE2, HABFOU.HABADRESSEFOUR.COMPLEMENTADRESSE, HABFOU.HABADRESSEFOUR.CODPOSTAL, SUBSTR(HABFOU.HABADRESSEFOUR.CODPOSTAL,1,2) AS Dept, HABFOU.HABADRESSEFOUR.VILLE "
            ChaineSQL &= "FROM HABFOU.HABFOURPRODUITCH LEFT JOIN HABFOU.HABADRESSEFOUR ON HABFOU.HABFOURPRODUITCH.ADRESSE_ID = HABFOU.HABADRESSEFOUR.ADRESSE_ID"
            ChaineSQL &= "');"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Adresse_Fournisseurs : Insertion Données 3/4")

            ChaineSQL = "INSERT INTO Adresse_Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom, Prenom, Telephone, Telecopie, Portable, Email, Adresse1, Adresse2, Complement_Adresse, CP, Dept, Ville ) "
            ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL &= "SELECT HABFOU.HABFOURSERVICECH.FOURNISSEUR_ID, HABFOU.HABFOURSERVICECH.RAISONSOCIALE, HABFOU.HABFOURSERVICECH.NOMFOURNISSEUR, HABFOU.HABFOURSERVICECH.PRENOMFOURNISSEUR, HABFOU.HABFOURSERVICECH.TELEPHONE, HABFOU.HABFOURSERVICECH.TELECOPIE, HABFOU.HABFOURSERVICECH.PORTABLE, HABFOU.HABFOURSERVICECH.EMAIL, HABFOU.HABADRESSEFOUR.ADRESSE1, HABFOU.HABADRESSEFOUR.ADRESSE2, HABFOU.HABADRESSEFOUR.COMPLEMENTADRESSE, HABFOU.HABADRESSEFOUR.CODPOSTAL, SUBSTR(HABFOU.HABADRESSEFOUR.CODPOSTAL,1,2) AS Dept, HABFOU.HABADRESSEFOUR.VILLE "
            ChaineSQL &= "FROM HABFOU.HABFOURSERVICECH LEFT JOIN HABFOU.HABADRESSEFOUR ON HABFOU.HABFOURSERVICECH.ADRESSE_ID = HABFOU.HABADRESSEFOUR.ADRESSE_ID"
            ChaineSQL &= "');"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Adresse_Fournisseurs : Insertion Données 4/4")

            'RIB
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPAdresseFournisseurs", Type_Base.TBSQLServer)
            ChaineSQL = "SELECT * INTO TMPAdresseFournisseurs FROM OPENQUERY(SS_HABICOPY,'SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID as Fournisseur_ID,"
            ' Nested two-argument CONCAT calls join the bank code, branch code, account number and
            ' key into one RIB string. This works around the two-argument limit of the remote
            ' CONCAT.
            ChaineSQL &= "CONCAT(HABFOU.HABSTRUCTURECCH.CODBANQUE,CONCAT(HABFOU.HABSTRUCTURECCH.CODGUICHET,CONCAT(HABFOU.HABSTRUCTURECCH.NUMCOMPTE,"
            ChaineSQL &= "HABFOU.HABSTRUCTURECCH.CLERIB))) AS RIB FROM HABFOU.HABSTRUCTURECCH union "
            ' UNION removes identical (ID, RIB) rows across the four sources. An ID that has two
            ' different RIBs still gives two rows.
            ChaineSQL &= "SELECT HABFOU.HABARTISANCH.FOURNISSEUR_ID, CONCAT(HABFOU.HABARTISANCH.CODBANQUE, "
            ChaineSQL &= "CONCAT(HABFOU.HABARTISANCH.CODGUICHET, CONCAT(HABFOU.HABARTISANCH.NUMCOMPTE, HABFOU.HABARTISANCH.CLERIB))) AS RIB "
            ChaineSQL &= "FROM HABFOU.HABARTISANCH UNION "
            ChaineSQL &= "SELECT HABFOU.HABFOURPRODUITCH.FOURNISSEUR_ID, CONCAT(HABFOU.HABFOURPRODUITCH.CODBANQUE, "
            ChaineSQL &= "CONCAT(HABFOU.HABFOURPRODUITCH.CODGUICHET, CONCAT(HABFOU.HABFOURPRODUITCH.NUMCOMPTE, "
            ChaineSQL &= "HABFOU.HABFOURPRODUITCH.CLERIB))) AS RIB FROM HABFOU.HABFOURPRODUITCH UNION "
            ChaineSQL &= "SELECT HABFOU.HABFOURSERVICECH.FOURNISSEUR_ID, CONCAT(HABFOU.HABFOURSERVICECH.CODBANQUE, "
            ChaineSQL &= "CONCAT(HABFOU.HABFOURSERVICECH.CODGUICHET, CONCAT(HABFOU.HABFOURSERVICECH.NUMCOMPTE, HABFOU.HABFOURSERVICECH.CLERIB))) AS RIB "
            ' ORDER BY and SELECT INTO run on the local server, over the rows already returned by
            ' OPENQUERY.
            ChaineSQL &= "FROM HABFOU.HABFOURSERVICECH') ORDER BY Fournisseur_ID;"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Blank RIBs are set to an empty string first. The next UPDATE then assigns every row
            ' again from the temporary table.
            ChaineSQL = "UPDATE Adresse_Fournisseurs SET RIB='' WHERE RIB IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' This correlated subquery has to return at most one row for each Fournisseur_ID. If
            ' an ID has two rows in TMPAdresseFournisseurs, SQL Server raises an error, which ends
            ' up in the Catch below.
            ChaineSQL = "UPDATE Adresse_Fournisseurs SET Adresse_Fournisseurs.RIB=(SELECT TMPAdresseFournisseurs.RIB FROM "
            ChaineSQL &= "TMPAdresseFournisseurs WHERE Adresse_Fournisseurs.Fournisseur_ID=TMPAdresseFournisseurs.Fournisseur_ID)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPAdresseFournisseurs", Type_Base.TBSQLServer)

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Adresse_Fournisseurs:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region

#Region "Main_Affaire_Service"
    ''' <summary>
    ''' Rebuilds Affaire_Service with one remote INSERT for each work type listed in Param_Affaire
    ''' with Type_Affaire 2, then adjusts the creation and feasibility dates. On failure it logs and
    ''' returns False, without undoing earlier steps.
    ''' </summary>
    Private Function Main_Affaire_Service() As Boolean
        Try
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Affaire_Service", Type_Base.TBSQLServer)
            Dim ChaineSQL As String
            'Table Affaire_Service
            ChaineSQL = "create table Affaire_Service(Num_Affaire_Service varchar(8), Num_Client varchar(10), Num_CCH_Affaire varchar(10), "
            ChaineSQL &= "Num_CCH_Attribue varchar(10), Num_CCH_Responsable varchar(10), Date_Creation date, Date_Faisabilite date,Date_Reel_Creat date, "
            ChaineSQL &= "Type_Travaux_Habitat varchar(50), Type_Travaux_CCH varchar(50), Etat_Affaire varchar(50), Num_Region varchar(255), "
            ChaineSQL &= "Faisabilite integer, Motif_CH_Non_Faisabilite varchar(70), Proposition_Acceptee integer, "
            ChaineSQL &= "Motif_Refus_CH_Affaire varchar(70), Motif_Refus_CCH_Affaire varchar(70), "
            ChaineSQL &= "Date_Accepte_Refus date, Date_Premier_Contact_VAT date, Personne_Traite_Appel varchar(22), "
            ChaineSQL &= "Moach_Responsable varchar(255), Prise_En_Charge integer, Motif_CCH_Non_Prise varchar(70), "
            ChaineSQL &= "Motif_CH_Non_Prise varchar(70), Date_Prevue_VAT date, Moach_Realise_VAT varchar(22), "
            ChaineSQL &= "Date_Reelle_VAT date, Motif_Annulation_VAT varchar(70), Prise_En_Charge_Apres_VAT integer, "
            ChaineSQL &= "Motif_CCH_Non_Prise_VAT varchar(70), Motif_CH_Non_Prise_VAT varchar(70), Necessite_Etude_Faisabilite integer,"
            ChaineSQL &= " Utiliscreat varchar(20), RefCom varchar(10), RefOpe varchar(10) )"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Affaire_Service : Table créée")

            ' A second connection holds the Param_Affaire reader open while the inserts run on
            ' Init._CON_SQLSERVER_. This way the loop does not reuse the connection that owns the
            ' reader.
            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            Dim nbrecords As Integer

            ChaineSQL = "select Type_Travaux from Param_Affaire where Type_Affaire=2"
            Init._CON_SQLSERVER_2_.Requete_Lire(ChaineSQL)

            ' Moving to the last record before reading RecordCount gives a full count for the
            ' progress message. MoveFirst then puts the reader back on the first row before the
            ' loop.
            Init._CON_SQLSERVER_2_.Reader.MoveLast()
            nbrecords = Init._CON_SQLSERVER_2_.Reader.RecordCount
            Init._CON_SQLSERVER_2_.Reader.MoveFirst()

            'Insertion des données sur les affaires de service
            RaiseEvent Statut_Actu("Affaire_Service : Recuperation des type affaires BAA")
            Dim nb = 0
            ' Each pass copies the remote businesses whose grouped work type equals the current
            ' Type_Travaux value, then moves the reader forward. The loop ends at EOF.
            While (Not Init._CON_SQLSERVER_2_.Reader.EOF)
                'Exemple : Si Type_Trav_Param = 30 --> pas là
                'Si Type_Trav_Param = 31 -->31 Cuisine, 32 Salle de bain, 33 Changement radiateurs, 34 Placards, 35 Volets roulants
                ChaineSQL = "declare @MyString varchar(max)"
                ChaineSQL &= "set @MyString =  '"
                ChaineSQL &= "SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABAFFAIRE.CLIENT, HABAFF.HABAFFAIRE.CCHAFFAIRE, "
                ' DATCREAT is selected twice. The copy aliased DATCR fills Date_Reel_Creat, which
                ' keeps the original creation date after Date_Creation is overwritten below.
                ChaineSQL &= "HABAFF.HABAFFAIRE.CCHATTRIBUE, HABAFF.HABAFFAIRE.CCHRESP, HABAFF.HABAFFAIRE.DATCREAT,HABAFF.HABAFFAIRE.DATFAISABILITE,HABAFF.HABAFFAIRE.DATCREAT AS DATCR, "
                ChaineSQL &= "HABAFF.HABTYPTRAV.LIBELLE, HABAFF.HABETATAFFAIRE.LIBELLE AS LB, HABAFF.HABAFFAIRE.NUMREGION, "
                ChaineSQL &= "HABAFF.HABAFFAIRE.FAISABCH, HABAFF.HABMOTIF.LIBELLE AS LBL, HABAFF.HABAFFAIRE.PROPOSITIONACCEPTEE, "
                ChaineSQL &= "HABMOTIF_1.LIBELLE AS LIB1, HABMOTIF_2.LIBELLE AS LIB2, HABAFF.HABAFFAIRE.DATACCEPTREFUS, "
                ChaineSQL &= "HABAFF.HABVAT.DATCONTACT, HABAFF.HABVAT.NOMTRAITAPPEL, HABAFF.HABVAT.MOACHRESPAFFAIRE, "
                ChaineSQL &= "HABAFF.HABVAT.PRISEENCHARGE, HABMOTIF_3.LIBELLE AS LIB3, HABMOTIF_4.LIBELLE AS LIB4, HABAFF.HABVAT.DATPREVVAT, "
                ChaineSQL &= "HABAFF.HABVAT.NOMREALVAT, HABAFF.HABVAT.DATREELVAT, HABMOTIF_5.LIBELLE AS LIB5, "
                ChaineSQL &= "HABAFF.HABVAT.PRISEENCHARGEAPRESVAT, HABMOTIF_6.LIBELLE AS LIB6, HABMOTIF_7.LIBELLE AS LIB7, "
                ChaineSQL &= "HABAFF.HABVAT.ETUDEFAISAB, HABTYPTRAV_1.LIBELLE AS LIB_T, HABAFF.HABAFFAIRE.UTILISCREAT, HABAFF.HABAFFAIRE.REFCOM, HABAFF.HABAFFAIRE.REFOPE "
                ChaineSQL &= "FROM (((((((((((HABAFF.HABAFFAIRE LEFT JOIN HABAFF.HABTYPTRAV ON HABAFF.HABAFFAIRE.TYPTRAVRGPT_ID = HABAFF.HABTYPTRAV.TYPTRAV_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABETATAFFAIRE ON HABAFF.HABAFFAIRE.ETATAFFAIRE_ID = HABAFF.HABETATAFFAIRE.ETATAFFAIRE_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABMOTIF ON HABAFF.HABAFFAIRE.MOTIFCHNONFAISAB = HABAFF.HABMOTIF.MOTIF_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABMOTIF HABMOTIF_1 ON HABAFF.HABAFFAIRE.MOTIFREFUSCH = HABMOTIF_1.MOTIF_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABMOTIF HABMOTIF_2 ON HABAFF.HABAFFAIRE.MOTIFREFUSCCH = HABMOTIF_2.MOTIF_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABVAT ON HABAFF.HABAFFAIRE.VAT_ID = HABAFF.HABVAT.VAT_ID) LEFT JOIN HABAFF.HABMOTIF "
                ChaineSQL &= "HABMOTIF_3 ON HABAFF.HABVAT.MOTIFCCHNONPRISE = HABMOTIF_3.MOTIF_ID) LEFT JOIN HABAFF.HABMOTIF "
                ChaineSQL &= "HABMOTIF_4 ON HABAFF.HABVAT.MOTIFCHNONPRISE = HABMOTIF_4.MOTIF_ID) LEFT JOIN HABAFF.HABMOTIF "
                ChaineSQL &= "HABMOTIF_5 ON HABAFF.HABVAT.MOTIFANNULVAT = HABMOTIF_5.MOTIF_ID) LEFT JOIN HABAFF.HABMOTIF "
                ChaineSQL &= "HABMOTIF_6 ON HABAFF.HABVAT.MOTIFCCHNONPRISEVAT = HABMOTIF_6.MOTIF_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABMOTIF HABMOTIF_7 ON HABAFF.HABVAT.MOTIFCHNONPRISEVAT = HABMOTIF_7.MOTIF_ID) "
                ChaineSQL &= "LEFT JOIN HABAFF.HABTYPTRAV HABTYPTRAV_1 ON HABAFF.HABAFFAIRE.TYPTRAVCCH_ID = HABTYPTRAV_1.TYPTRAV_ID "
                ' The Type_Travaux value is pasted straight into the remote WHERE clause without
                ' quotes. For example, a value of 7 gives TYPTRAVRGPT_ID=7 followed by the closing
                ' quote of the @MyString literal.
                ChaineSQL &= "WHERE HABAFF.HABAFFAIRE.TYPTRAVRGPT_ID=" & Init._CON_SQLSERVER_2_.Reader.Fields("Type_Travaux").Value & "'; "
                ChaineSQL &= "set @MyString =  N' INSERT INTO Affaire_Service ( Num_Affaire_Service, Num_Client, Num_CCH_Affaire, Num_CCH_Attribue, Num_CCH_Responsable, "
                ChaineSQL &= "Date_Creation,Date_Faisabilite,Date_Reel_Creat, Type_Travaux_Habitat, Etat_Affaire, Num_Region, Faisabilite, Motif_CH_Non_Faisabilite, "
                ChaineSQL &= "Proposition_Acceptee, Motif_Refus_CH_Affaire, Motif_Refus_CCH_Affaire, Date_Accepte_Refus, "
                ChaineSQL &= "Date_Premier_Contact_VAT, Personne_Traite_Appel, Moach_Responsable, Prise_En_Charge, Motif_CCH_Non_Prise, "
                ChaineSQL &= "Motif_CH_Non_Prise, Date_Prevue_VAT, Moach_Realise_VAT, Date_Reelle_VAT, Motif_Annulation_VAT, "
                ' The positions in this list follow the SELECT: LIB_T comes after ETUDEFAISAB, so
                ' Type_Travaux_CCH sits after Necessite_Etude_Faisabilite and not next to
                ' Type_Travaux_Habitat.
                ChaineSQL &= "Prise_En_Charge_Apres_VAT, Motif_CCH_Non_Prise_VAT, Motif_CH_Non_Prise_VAT, Necessite_Etude_Faisabilite, Type_Travaux_CCH, Utiliscreat, RefCom, RefOpe )  SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                ChaineSQL &= " EXEC    (@MyString)"
                Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

                nb += 1
                ' nb counts the finished inserts, so the status line reads, for example, 3/5 after
                ' the third of five work types.
                RaiseEvent Statut_Actu("Affaire_Service : Insertion des données " & nb & "/" & nbrecords)
                Init._CON_SQLSERVER_2_.Reader.MoveNext()
            End While
            ' The reader and the second connection are released, and Init._CON_SQLSERVER_2_ is
            ' cleared, only after the loop completes.
            Init._CON_SQLSERVER_2_.Reader.Close()
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            ' This step has to run before the next one. Rows created up to the cutoff first get
            ' Date_Faisabilite set from Date_Creation, so the next copy leaves their creation date
            ' unchanged.
            ChaineSQL = "UPDATE Affaire_Service SET Date_Faisabilite=Date_Creation WHERE Date_Creation<=CAST('30/01/2006' as date)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Affaire_Service : MAJ des données 1/2")

            ' This copies Date_Faisabilite into Date_Creation on every row. A row after the cutoff
            ' with no feasibility date ends up with a NULL Date_Creation, while Date_Reel_Creat
            ' still holds the remote creation date.
            ChaineSQL = "UPDATE Affaire_Service SET Date_Creation=Date_Faisabilite"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Affaire_Service : MAJ des données 2/2")

            RaiseEvent Send_Message("Affaire_Service : Données modifiées")

            Return True

        Catch ex As Exception
            ' Same reporting as the other functions: an [ERR] message to the UI and a log entry
            ' with the function name in front.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Affaire_Service:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region
End Class
