Imports System.Data.OleDb
Imports ETL_FCT_GENE

Partial Public Class MainApp

    'Déclaration des événements

    Private Function Main_Assurance_Artisan() As Boolean

        ' Rebuilds Assurance_Artisan from scratch on each run. The table is dropped and recreated,
        ' then filled from the linked server SS_HABICOPY, and its two ID columns are resolved
        ' through a temporary copy of the holder columns. Returns True once every step has run.
        ' Otherwise it returns False after reporting and logging the exception; steps that already
        ' ran are not undone.
        Try

            'Creation table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Assurance_Artisan", Type_Base.TBSQLServer)
            ' The temporary table is also dropped up front, because SELECT INTO at the
            ' temporary-table stage fails if a table of that name is left from an earlier run that
            ' stopped before its final drop.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPAssurance_Artisan", Type_Base.TBSQLServer)

            ' IDs are held as varchar(22) here and in the other tables of this file, so the UPDATE
            ' joins below compare strings with strings.
            ChaineSQL = "Create table Assurance_Artisan (Assurance_ID varchar(22), Type_Assurance varchar(1), Date_Debut_Assurance date, Date_Fin_Assurance date, Num_Police varchar(50), Compagnie varchar(50), Fournisseur_ID varchar(22), Structure_ID varchar(22))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Assurance_Artisan : Table créée")

            'Assurances
            ChaineSQL = "declare @MyString varchar(max)"
            ' The whole batch is sent as one string. At this point @MyString receives only the
            ' plain remote SELECT, with no quoting applied yet.
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABFOU.HABASSURANCE.ASSURANCE_ID, HABFOU.HABASSURANCE.DISCRIMINATOR, HABFOU.HABASSURANCE.DATDEBASSURANCE, HABFOU.HABASSURANCE.DATFINASSURANCE, HABFOU.HABASSURANCE.NUMPOLICE, HABFOU.HABASSURANCE.COMPAGNIE "
            ChaineSQL += "FROM HABFOU.HABASSURANCE' "
            ' Fournisseur_ID and Structure_ID are left NULL here and filled from the temp table
            ' below.
            ChaineSQL += "set @MyString =  N' INSERT INTO Assurance_Artisan ( Assurance_ID, Type_Assurance, Date_Debut_Assurance, Date_Fin_Assurance, Num_Police, Compagnie ) "
            ' OPENQUERY only takes a literal string, so the remote query is held in @MyString, its
            ' quotes are doubled with REPLACE, and the whole INSERT is run through EXEC. SELECT *
            ' fills the INSERT columns by position, so the remote column order must match the
            ' column list.
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ' EXEC runs the INSERT text now held in @MyString. In the SET just before, the right
            ' side is evaluated with the old @MyString (the remote SELECT) before it is
            ' overwritten, so one variable serves both stages. Example: a remote query containing
            ' 'A' is embedded as ''A'' inside the OPENQUERY literal and reaches the linked server
            ' as 'A' again.
            ChaineSQL += " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Assurance_Artisan : Données récupèrées")

            'Table temporaire
            ChaineSQL = "SELECT * INTO  TMPAssurance_Artisan FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL += "SELECT HABFOU.HABASSURANCE.ASSURANCE_ID, HABFOU.HABASSURANCE.ARTISANRC_ID, HABFOU.HABASSURANCE.ARTISANRD_ID, HABFOU.HABASSURANCE.STRUCTURERC_ID, HABFOU.HABASSURANCE.STRUCTURERD_ID "
            ChaineSQL += "FROM HABFOU.HABASSURANCE ORDER BY HABFOU.HABASSURANCE.ASSURANCE_ID')"
            ' The temporary table keeps both possible holders (ARTISANRC_ID, ARTISANRD_ID) and
            ' both structure columns for each policy, so the updates below can pick one of them in
            ' a fixed order.
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            'Fournisseur_ID
            ChaineSQL = "UPDATE Assurance_Artisan SET Fournisseur_ID=("
            ' The scalar subquery must return at most one row per Assurance_ID, so each
            ' ASSURANCE_ID is expected once in the temporary table. A row with no match gets NULL
            ' here.
            ChaineSQL += "SELECT ARTISANRC_ID FROM TMPAssurance_Artisan WHERE "
            ChaineSQL += "TMPAssurance_Artisan.ASSURANCE_ID=Assurance_Artisan.ASSURANCE_ID)"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ' Runs after the RC pass and only touches rows that are still NULL, so the RC holder
            ' wins when both are set. Example: a policy with ARTISANRC_ID NULL and ARTISANRD_ID
            ' 'X' gets 'X', while one with 'A' and 'B' keeps 'A'.
            ChaineSQL = "UPDATE Assurance_Artisan SET Fournisseur_ID=("
            ChaineSQL += "SELECT ARTISANRD_ID FROM TMPAssurance_Artisan WHERE "
            ChaineSQL += "TMPAssurance_Artisan.ASSURANCE_ID=Assurance_Artisan.ASSURANCE_ID)"
            ChaineSQL += " WHERE Fournisseur_ID IS NULL"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ' Rows with neither holder end up with an empty string rather than NULL.
            ChaineSQL = "UPDATE Assurance_Artisan SET Fournisseur_ID=''"
            ' This step must come last. Run before the RD pass, it would turn the NULLs into ''
            ' and the IS NULL filter would then skip the RD fallback.
            ChaineSQL += " WHERE Fournisseur_ID IS NULL"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            'Structure_ID
            ChaineSQL = "UPDATE Assurance_Artisan SET Structure_ID=("
            ' Structure_ID follows the same order as Fournisseur_ID: STRUCTURERC_ID first,
            ' STRUCTURERD_ID only where the value is still NULL, and an empty string for whatever
            ' remains.
            ChaineSQL += "SELECT StructureRC_ID FROM TMPAssurance_Artisan WHERE "
            ChaineSQL += "TMPAssurance_Artisan.ASSURANCE_ID=Assurance_Artisan.ASSURANCE_ID)"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ChaineSQL = "UPDATE Assurance_Artisan SET Structure_ID=("
            ChaineSQL += "SELECT StructureRD_ID FROM TMPAssurance_Artisan WHERE "
            ChaineSQL += "TMPAssurance_Artisan.ASSURANCE_ID=Assurance_Artisan.ASSURANCE_ID)"
            ChaineSQL += " WHERE Structure_ID IS NULL"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ChaineSQL = "UPDATE Assurance_Artisan SET Structure_ID=''"
            ChaineSQL += " WHERE Structure_ID IS NULL"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ' The temporary table is dropped only on the success path. If an earlier step throws,
            ' the table stays until the drop at the start of the next run.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPAssurance_Artisan", Type_Base.TBSQLServer)

            RaiseEvent Send_Message("Assurance_Artisan : Données modifiées")


            Return True


        Catch ex As Exception
            ' The error goes both to listeners of Send_Message, with an [ERR] prefix, and to the
            ' log file, prefixed by the method name so the failing stage can be told apart.
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Main_Assurance_Artisan:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds Contrat_Partenariat in one batch. Unlike the SELECT * loads, the outer SELECT names
    ''' the remote columns, so each value lands in the column named for it rather than by position
    ''' alone.
    ''' </summary>
    Private Function Main_Contrat_Partenariat() As Boolean

        Try

            'Creation table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Contrat_Partenariat", Type_Base.TBSQLServer)

            ChaineSQL = "Create table Contrat_Partenariat (Contrat_Partenariat_ID varchar(22), Date_Debut_Partenariat date, Date_Fin_Partenariat date, Num_Structure varchar(9))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Contrat_Partenariat : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABFOU.HABCONTRATPART.CONTRATPART_ID, HABFOU.HABCONTRATPART.DATDEBCONTRATPART, HABFOU.HABCONTRATPART.DATFINCONTRATPART, HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE "
            ' The LEFT JOIN keeps contracts without a structure; their Num_Structure is NULL.
            ChaineSQL += "FROM HABFOU.HABCONTRATPART LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABFOU.HABCONTRATPART.STRUCTURE_ID = HABFOU.HABSTRUCTURECCH.STRUCTURE_ID' "
            ChaineSQL += "set @MyString =  N' INSERT INTO Contrat_Partenariat ( Contrat_Partenariat_ID, Date_Debut_Partenariat, Date_Fin_Partenariat, Num_Structure ) "
            ' CONVERT(date, ...) drops the time part of the remote dates.
            ChaineSQL += " SELECT CONTRATPART_ID,CONVERT(date,DATDEBCONTRATPART), CONVERT(date,DATFINCONTRATPART),NUMSTRUCTURE FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Contrat_Partenariat : Données récupèrées")

            ' True means only that the batch ran without raising; a copy of zero rows still
            ' returns True.
            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Main_Contrat_Partenariat:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Drops, recreates and fills Convention_Artisan in one batch, writing five of its six columns.
    ''' </summary>
    Private Function Main_Convention_Artisan() As Boolean

        Try

            'Creation table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Convention_Artisan", Type_Base.TBSQLServer)

            ChaineSQL = "Create table Convention_Artisan (Convention_ID varchar(22), Date_Creation date, Date_Debut_Convention date, Date_Fin_Convention date, Type_Activite varchar(50), Structure_Artisan_ID varchar(22))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Convention_Artisan : Table créée")


            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABFOU.HABCONVENTION.CONVENTION_ID, HABFOU.HABCONVENTION.DATCREATCONVENTION, HABFOU.HABCONVENTION.DATDEBCONVENTION, HABFOU.HABCONVENTION.DATFINCONVENTION, HABFOU.HABCONVENTION.STRUCTURE_ARTISAN_ID "
            ChaineSQL += "FROM HABFOU.HABCONVENTION' "
            ' Type_Activite is not in the column list, so it stays NULL.
            ChaineSQL += "set @MyString =  N' INSERT INTO Convention_Artisan ( Convention_ID, Date_Creation, Date_Debut_Convention, Date_Fin_Convention, Structure_Artisan_ID ) "
            ' SELECT * maps the five remote columns by position onto Convention_ID, Date_Creation,
            ' Date_Debut_Convention, Date_Fin_Convention and Structure_Artisan_ID. The remote
            ' SELECT list must therefore stay in the same order as this column list.
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Convention_Artisan : Données récupèrées")

            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Main_Convention_Artisan:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds Fournisseurs from three supplier sources and then completes it. Service suppliers,
    ''' product suppliers and artisans are inserted first. RIB and the A_Jour flags are then set by
    ''' updates that only touch rows already present, so the inserts must run first.
    ''' </summary>
    Private Function Main_Fournisseurs() As Boolean

        Try

            'Creation table
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Fournisseurs", Type_Base.TBSQLServer)
            ' Each source fills only its own columns: Exempte_RC, Exempte_RD and Statut_Artisan
            ' are set only for artisans. RIB and A_Jour_RC/A_Jour_RD are set afterwards by
            ' updates.
            ChaineSQL = "Create table Fournisseurs (Fournisseur_ID varchar(22), Raison_Sociale varchar(50), Nom_Fournisseur varchar(50), Prenom_Fournisseur varchar(50), Siret varchar(14), Siren varchar(9), Type_Fournisseur varchar(50), RIB varchar(25), Date_Creation date, Exempte_RC integer, A_Jour_RC integer, Exempte_RD integer, A_Jour_RD integer, Statut_Artisan varchar(50), Exempte_TVA integer, Sous_Traitant integer, Statut integer)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Fournisseurs : Table créée")


            ' Every step runs even after one fails; the load reports False if any did.
            'Fournisseur de service 
            Dim Ok As Boolean = Fournisseur_Service()
            'Fournisseur de produit 
            Ok = Fournisseur_Produit() And Ok
            'Entreprise artisan 
            Ok = Entreprise_Artisan() And Ok

            'Rib
            Ok = MAJ_RIB_Fournisseur() And Ok

            'Mise à Jour A_Jour_RC et A_Jour_RD
            Ok = A_Jour_RC() And Ok
            Ok = A_Jour_RD() And Ok

            ' Each helper catches its own exceptions and returns False, so their failures reach
            ' this method as a False value in Ok rather than as an exception.
            Return Ok

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Main_Fournisseurs:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Fills Fournisseurs.RIB. An (ID, RIB) pair from each of four remote sources is copied into a
    ''' temporary table and then matched on Fournisseur_ID.
    ''' </summary>
    Private Function MAJ_RIB_Fournisseur() As Boolean
        Try

            'Récupération RIB
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)
            ' A local ChaineSQL is declared here and hides the shared field used by the other
            ' methods, so the SQL text built in this method leaves that field unchanged.
            Dim ChaineSQL As String = "SELECT * INTO TMPFournisseurs FROM OPENQUERY(SS_HABICOPY,'SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID as Fournisseur_ID,"
            ' CONCAT is nested two arguments at a time to join bank code, branch code, account
            ' number and key. A standard French RIB gives 5 + 5 + 11 + 2 = 23 characters, which
            ' fits RIB varchar(25).
            ChaineSQL += "CONCAT(HABFOU.HABSTRUCTURECCH.CODBANQUE,CONCAT(HABFOU.HABSTRUCTURECCH.CODGUICHET,CONCAT(HABFOU.HABSTRUCTURECCH.NUMCOMPTE,"
            ' UNION removes only identical (ID, RIB) pairs. If one ID has two different RIBs, the
            ' scalar subquery in the update below fails.
            ChaineSQL += "HABFOU.HABSTRUCTURECCH.CLERIB))) AS RIB FROM HABFOU.HABSTRUCTURECCH union "
            ' Each UNION branch returns two columns in the same order, ID then RIB. The structure
            ' branch aliases STRUCTURE_ID to Fournisseur_ID because a UNION takes its column names
            ' from its first branch, and the temporary table gets its names from there.
            ChaineSQL += "SELECT HABFOU.HABARTISANCH.FOURNISSEUR_ID, CONCAT(HABFOU.HABARTISANCH.CODBANQUE, "
            ChaineSQL += "CONCAT(HABFOU.HABARTISANCH.CODGUICHET, CONCAT(HABFOU.HABARTISANCH.NUMCOMPTE, HABFOU.HABARTISANCH.CLERIB))) AS RIB "
            ChaineSQL += "FROM HABFOU.HABARTISANCH UNION "
            ChaineSQL += "SELECT HABFOU.HABFOURPRODUITCH.FOURNISSEUR_ID, CONCAT(HABFOU.HABFOURPRODUITCH.CODBANQUE, "
            ChaineSQL += "CONCAT(HABFOU.HABFOURPRODUITCH.CODGUICHET, CONCAT(HABFOU.HABFOURPRODUITCH.NUMCOMPTE, "
            ChaineSQL += "HABFOU.HABFOURPRODUITCH.CLERIB))) AS RIB FROM HABFOU.HABFOURPRODUITCH UNION "
            ChaineSQL += "SELECT HABFOU.HABFOURSERVICECH.FOURNISSEUR_ID, CONCAT(HABFOU.HABFOURSERVICECH.CODBANQUE, "
            ChaineSQL += "CONCAT(HABFOU.HABFOURSERVICECH.CODGUICHET, CONCAT(HABFOU.HABFOURSERVICECH.NUMCOMPTE, HABFOU.HABFOURSERVICECH.CLERIB))) AS RIB "
            ChaineSQL += "FROM HABFOU.HABFOURSERVICECH') ORDER BY Fournisseur_ID;"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'Mise à jour RIB
            ChaineSQL = "UPDATE Fournisseurs SET Fournisseurs.RIB=(SELECT TMPFournisseurs.RIB FROM "
            ChaineSQL += "TMPFournisseurs WHERE Fournisseurs.Fournisseur_ID=TMPFournisseurs.Fournisseur_ID)"
            ' Every Fournisseurs row is updated. Rows with no match in TMPFournisseurs get NULL,
            ' so any RIB value present before this call does not survive it.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)

            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("MAJ_RIB_Fournisseur:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts service suppliers with the literal type 'Fournisseur de service'. Besides RIB and
    ''' the A_Jour flags, Exempte_RC, Exempte_RD, Statut_Artisan and Statut are left NULL for these
    ''' rows.
    ''' </summary>
    Private Function Fournisseur_Service() As Boolean

        Try
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ' char(39) puts quotes around the type label inside @MyString. REPLACE then doubles
            ' them, so they reach the remote query as a quoted literal.
            ChaineSQL += "SELECT HABFOU.HABFOURSERVICECH.FOURNISSEUR_ID, HABFOU.HABFOURSERVICECH.RAISONSOCIALE, HABFOU.HABFOURSERVICECH.NOMFOURNISSEUR, HABFOU.HABFOURSERVICECH.PRENOMFOURNISSEUR, HABFOU.HABFOURSERVICECH.SIRET, HABFOU.HABFOURSERVICECH.SIREN, ' + char(39) + 'Fournisseur de service' + char(39) + ' AS Type_Fournisseur, HABFOU.HABFOURSERVICECH.DATCREATION, HABFOU.HABFOURSERVICECH.SOUSTRAITANT, HABFOU.HABFOURSERVICECH.EXEMPTETVA "
            ChaineSQL += "FROM HABFOU.HABFOURSERVICECH' "
            ChaineSQL += "set @MyString =  N' INSERT INTO Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom_Fournisseur, Prenom_Fournisseur, Siret, Siren, Type_Fournisseur, Date_Creation, Sous_Traitant, Exempte_TVA ) "
            ' SELECT * works by position: the ten remote columns, with the type literal seventh,
            ' land on the ten listed columns in order. SOUSTRAITANT must therefore stay before
            ' EXEMPTETVA in the remote list.
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Fournisseur : Données récupèrées 1/5")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Fournisseur_Service:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Has the same shape as Fournisseur_Service but reads the product table and uses the type
    ''' 'Fournisseur de produit'. Both append to Fournisseurs, so an ID present in both sources
    ''' gives two rows.
    ''' </summary>
    Private Function Fournisseur_Produit() As Boolean

        Try
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABFOU.HABFOURPRODUITCH.FOURNISSEUR_ID, HABFOU.HABFOURPRODUITCH.RAISONSOCIALE, HABFOU.HABFOURPRODUITCH.NOMFOURNISSEUR, HABFOU.HABFOURPRODUITCH.PRENOMFOURNISSEUR, HABFOU.HABFOURPRODUITCH.SIRET, HABFOU.HABFOURPRODUITCH.SIREN, ' + char(39) + 'Fournisseur de produit' + char(39) + ' AS Type_Fournisseur, HABFOU.HABFOURPRODUITCH.DATCREATION, HABFOU.HABFOURPRODUITCH.SOUSTRAITANT, HABFOU.HABFOURPRODUITCH.EXEMPTETVA "
            ChaineSQL += "FROM HABFOU.HABFOURPRODUITCH' "
            ChaineSQL += "set @MyString =  N' INSERT INTO Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom_Fournisseur, Prenom_Fournisseur, Siret, Siren, Type_Fournisseur, Date_Creation, Sous_Traitant, Exempte_TVA ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Fournisseurs : Données récupèrées 2/5")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Fournisseur_Produit:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Inserts artisans with the type 'Entreprise', filling the fourteen columns that have values
    ''' for artisans, including the exemption and status fields.
    ''' </summary>
    Private Function Entreprise_Artisan() As Boolean

        Try


            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ' Statut_Artisan comes from the status label through a LEFT JOIN, so it is NULL when
            ' the artisan has no matching status.
            ChaineSQL += "SELECT HABFOU.HABARTISANCH.FOURNISSEUR_ID, HABFOU.HABARTISANCH.RAISONSOCIALE, HABFOU.HABARTISANCH.NOMFOURNISSEUR, HABFOU.HABARTISANCH.PRENOMFOURNISSEUR, HABFOU.HABARTISANCH.SIRET, HABFOU.HABARTISANCH.SIREN, ' + char(39) + 'Entreprise' + char(39) + ' AS Type_Fournisseur, HABFOU.HABARTISANCH.DATCREATION, HABFOU.HABARTISANCH.EXEMPTERC, HABFOU.HABARTISANCH.EXEMPTERD, HABFOU.HABSTATUT.LIBELLE, HABFOU.HABARTISANCH.EXEMPTETVA, HABFOU.HABARTISANCH.SOUSTRAITANT, HABFOU.HABARTISANCH.STATUT "
            ChaineSQL += "FROM HABFOU.HABARTISANCH LEFT JOIN HABFOU.HABSTATUT ON HABFOU.HABARTISANCH.STATUT_ID = HABFOU.HABSTATUT.STATUT_ID' "
            ' The artisan SELECT ends with EXEMPTETVA, SOUSTRAITANT and STATUT, matching
            ' Exempte_TVA, Sous_Traitant and Statut here. In the other two loads Sous_Traitant
            ' comes before Exempte_TVA, so each column list must match its own remote SELECT.
            ChaineSQL += "set @MyString =  N' INSERT INTO Fournisseurs ( Fournisseur_ID, Raison_Sociale, Nom_Fournisseur, Prenom_Fournisseur, Siret, Siren, Type_Fournisseur, Date_Creation, Exempte_RC, Exempte_RD, Statut_Artisan, Exempte_TVA, Sous_Traitant, Statut ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC  (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Fournisseurs : Données récupèrées 3/5")
            Return True


        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("Entreprise_Artisan:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recomputes A_Jour_RC for all suppliers in three steps. The policies of qualifying artisans
    ''' are copied to a temporary table, every flag is reset to 0, and the flag is then set to 1 for
    ''' suppliers with a current policy. Because the reset comes before the set, running it twice on
    ''' the same day gives the same result.
    ''' </summary>
    Private Function A_Jour_RC() As Boolean

        Try
            ' Dropping first frees the name TMPFournisseurs, which MAJ_RIB_Fournisseur or an
            ' earlier failed run may have left in place; SELECT INTO needs the name to be free.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)
            ' Only artisans with STATUT_ID=1 that are not RC-exempt (EXEMPTERC 0 or NULL) are
            ' collected. Service and product suppliers never appear, so their flag always stays 0.
            ChaineSQL = "SELECT * INTO TMPFournisseurs FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL += "SELECT HABFOU.HABARTISANCH.FOURNISSEUR_ID, HABFOU.HABASSURANCE.DATDEBASSURANCE, HABFOU.HABASSURANCE.DATFINASSURANCE "
            ChaineSQL += "FROM HABFOU.HABARTISANCH INNER JOIN HABFOU.HABASSURANCE ON HABFOU.HABARTISANCH.FOURNISSEUR_ID = HABFOU.HABASSURANCE.ARTISANRC_ID "
            ChaineSQL += "WHERE HABFOU.HABARTISANCH.STATUT_ID=1 AND (HABFOU.HABARTISANCH.EXEMPTERC=0 Or HABFOU.HABARTISANCH.EXEMPTERC Is Null) "
            ChaineSQL += "ORDER BY HABFOU.HABARTISANCH.FOURNISSEUR_ID, HABFOU.HABASSURANCE.DATDEBASSURANCE DESC')"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'A jour
            ChaineSQL = "UPDATE Fournisseurs SET A_Jour_RC=0"
            ' Resetting first means a supplier whose policies have all expired loses an earlier 1,
            ' and rows never matched get 0 rather than NULL.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' A supplier is flagged when at least one policy ends today or later. For example, a
            ' policy ending today gives 1, and one that ended yesterday gives 0. The ORDER BY in
            ' the temp query does not matter here, since IN only tests membership.
            ChaineSQL = "set dateformat dmy UPDATE Fournisseurs SET A_Jour_RC=1 WHERE Fournisseurs.Fournisseur_ID IN ("
            ChaineSQL += "SELECT FOURNISSEUR_ID FROM TMPFournisseurs "
            ' CAST(GETDATE() as date) drops the time of day, so the test compares calendar dates
            ' on the SQL Server side. A policy with a NULL end date fails the >= test and does not
            ' count.
            ChaineSQL += "WHERE DATFINASSURANCE>=CAST(GETDATE() as  date))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("A_Jour_RC:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recomputes A_Jour_RD in the same three steps as A_Jour_RC, using policies where the artisan
    ''' is the RD holder. Any change to the rule for a current policy has to be made in both
    ''' methods.
    ''' </summary>
    Private Function A_Jour_RD() As Boolean

        Try
            ' TMPFournisseurs is the shared scratch name for MAJ_RIB_Fournisseur, A_Jour_RC and
            ' this method. They can only run one after another on the same database, as
            ' Main_Fournisseurs calls them.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)
            ' Same rule as A_Jour_RC, using the RD holder and EXEMPTERD.
            ChaineSQL = "SELECT * INTO TMPFournisseurs FROM OPENQUERY(SS_HABICOPY,'"
            ChaineSQL += "SELECT HABFOU.HABARTISANCH.FOURNISSEUR_ID, HABFOU.HABASSURANCE.DATDEBASSURANCE, HABFOU.HABASSURANCE.DATFINASSURANCE "
            ChaineSQL += "FROM HABFOU.HABARTISANCH INNER JOIN HABFOU.HABASSURANCE ON HABFOU.HABARTISANCH.FOURNISSEUR_ID = HABFOU.HABASSURANCE.ARTISANRD_ID "
            ChaineSQL += "WHERE HABFOU.HABARTISANCH.STATUT_ID=1 AND (HABFOU.HABARTISANCH.EXEMPTERD=0 Or HABFOU.HABARTISANCH.EXEMPTERD Is Null) "
            ChaineSQL += "ORDER BY HABFOU.HABARTISANCH.FOURNISSEUR_ID, HABFOU.HABASSURANCE.DATDEBASSURANCE DESC')"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            'A jour
            ChaineSQL = "UPDATE Fournisseurs SET A_Jour_RD=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "set dateformat dmy UPDATE Fournisseurs SET A_Jour_RD=1 WHERE Fournisseurs.Fournisseur_ID IN ("
            ChaineSQL += "SELECT FOURNISSEUR_ID FROM TMPFournisseurs "
            ChaineSQL += "WHERE DATFINASSURANCE>=CAST(GETDATE() as  date))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Dropping at the end leaves the name free for the next SELECT INTO. On failure the
            ' table stays until the drop at the start of the next call.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMPFournisseurs", Type_Base.TBSQLServer)

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" + ex.Message)
            Afficher_Erreur("A_Jour_RD:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function


End Class
