' Rebuilds two SQL Server output tables of partner supplier invoices, one for works and one for
' services, by copying rows from the linked server SS_HABICOPY. Each function drops and recreates
' its table, then reads the matching Param_Facture rows on Init._CON_SQLSERVER_. For each
' parameter row it sends one T-SQL batch through a second connection, Init._CON_SQLSERVER_2_, and
' that batch pulls remote rows with OPENQUERY and inserts them. Both functions share the ChaineSQL
' field and the two Init connections, so they must run one after the other. Each negates
' credit-note amounts at the end and returns True, or returns False after reporting and logging an
' exception.
Imports Oracle.DataAccess.Client
Imports system.Threading
Imports ETL_FCT_GENE
Imports ETL_FCT_GENE.FCT_GENE
Partial Public Class MainApp


    ''Fichier de sortie 1.0
    ''Facture_Partemaire_Travaux
    Private Function Main_Facture_Partenaire_Travaux() As Boolean

        Try


            ' Drop_Table is called before create table, so a table left by an earlier run does not
            ' make the create fail, and the inserts start from an empty table.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Facture_Partenaire_Travaux", Type_Base.TBSQLServer)
            ' Column order here does not matter to the inserts, which name every target column.
            ' Categorie_Facture is filled from Param_Facture, not from the remote query.
            ChaineSQL = "create table Facture_Partenaire_Travaux(Facture_Four_ID varchar(22), Date_Creation date, Date_Facture_Four date, "
            ChaineSQL = ChaineSQL & "Num_Facture varchar(15), Libelle_Type_Facture varchar(50), Categorie_Facture varchar(50), Montant_HT real, Montant_TTC real, Taux_TVA real, "
            ChaineSQL = ChaineSQL & "Montant_HT_DEEE real, Taux_TVA_DEEE real, Avoir real, Num_Affaire varchar(8), Debourse_ID varchar(22), Num_Piece varchar(10), "
            ChaineSQL = ChaineSQL & "Fournisseur_ID varchar(22), Siren varchar(14), Paiement real, Validation real, "
            ChaineSQL = ChaineSQL & "Date_Valide_Paiement date, Mode_Paiement varchar(4), Motif_Depassement_OS varchar(50), Intervenant varchar(50))"

            ' The DDL runs on the first connection, which is also used to read Param_Facture and
            ' to run the final UPDATE.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Facture_Partenaire_Travaux : Table créée")

            ' A separate connection runs the insert batches so that the Param_Facture recordset
            ' kept open on _CON_SQLSERVER_ is not disturbed while the loop walks it.
            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            ' Facture_Service=0 selects the works parameter rows. Each row gives an invoice type,
            ' the category text to stamp on its rows and, for type 4, a work-type label to
            ' exclude.
            ChaineSQL = "select Type_Facture_ID, Categorie_Facture, Libelle_Facture_A_Exclure from Param_Facture where Facture = 'Partenaire' and Facture_Service=0"

            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)
            ' The record count is read after MoveLast, and MoveFirst sends the cursor back, so the
            ' count covers the whole result before the loop uses it as its bound.
            Init._CON_SQLSERVER_.Reader.MoveLast()
            Dim _REC_COUNT As Integer = Init._CON_SQLSERVER_.Reader.RecordCount
            Init._CON_SQLSERVER_.Reader.MoveFirst()

            ' The loop makes one pass per parameter row. With a count of zero no batch is sent and
            ' only the final UPDATE runs.
            For I As Integer = 1 To _REC_COUNT
                ' Type 4 needs the affair's work type, so only this branch joins the affair tables
                ' and filters on a work-type label. Other types are copied by type alone.
                If Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value = 4 Then

                    ' The batch is one string with no separators between statements: it declares
                    ' @MyString, sets it to the remote SELECT text, sets it again to the INSERT
                    ' that wraps that text in OPENQUERY, then runs EXEC on it.
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL = ChaineSQL & "set @MyString =  '"
                    ' DISTINCT collapses invoice rows that the joins to affairs and work types
                    ' below can repeat.
                    ChaineSQL = ChaineSQL & "SELECT DISTINCT HABFACF.HABFACTUREFOURS.FACTUREFOUR_ID,"
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.DATECREATION, HABFACF.HABFACTUREFOURS.DATEFACTUREFOUR, HABFACF.HABFACTUREFOURS.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABTYPFACTURESFOUR.LIBELLETYPFACTURE, HABFACF.HABFACTUREFOURS.MTHT, HABFACF.HABFACTUREFOURS.MTTTC, HABFACF.HABFACTUREFOURS.TAUXTVA, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.MTHTCOTISENV, HABFACF.HABFACTUREFOURS.TXTVACOTISENV, HABFACF.HABFACTUREFOURS.AVOIR, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.AFFAIRECLIENT, HABFACF.HABFACTUREFOURS.DEBOURSEID, HABFACF.HABFACTUREFOURS.NUMPIECE, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.FOURNISSEURID, HABFACF.HABFACTUREFOURS.NUMFOURAFACTURER, HABFACF.HABFACTUREFOURS.PAIEMENT, HABFACF.HABFACTUREFOURS.VALIDATION, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.DATVALPAIEMENT, HABFACF.HABFACTUREFOURS.MODEPAIEMENT, HABFACF.HABMOTIFDEPASSEMTOS.LIBELLE, HABFACF.HABFACTUREFOURS.UTILISCREAT,"
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.TYPFACTURE_ID "
                    ChaineSQL = ChaineSQL & "FROM HABFACF.HABFACTUREFOURS LEFT JOIN HABFACF.HABTYPFACTURESFOUR ON HABFACF.HABFACTUREFOURS.TYPFACTURE_ID = HABFACF.HABTYPFACTURESFOUR.TYPFACTURE_ID "
                    ' This is nested join syntax: HABAFFAIRE is first joined to HABTYPTRAV, and
                    ' that pair is then left-joined to the invoices on AFFAIRECLIENT.
                    ChaineSQL = ChaineSQL & "LEFT JOIN HABAFF.HABAFFAIRE LEFT JOIN HABAFF.HABTYPTRAV ON HABAFF.HABAFFAIRE.TYPTRAVRGPT_ID = HABAFF.HABTYPTRAV.TYPTRAV_ID ON HABFACF.HABFACTUREFOURS.AFFAIRECLIENT = HABAFF.HABAFFAIRE.AFFAIRECLIENT "
                    ChaineSQL = ChaineSQL & "LEFT JOIN HABFACF.HABMOTIFDEPASSEMTOS ON HABFACF.HABFACTUREFOURS.MOTIFDEPASSEMTOS_ID = HABFACF.HABMOTIFDEPASSEMTOS.MOTIFDEPASSEMTOS_ID "
                    ' Inside the first literal, ' + char(39) + ' inserts a bare quote, so for
                    ' Type_Facture_ID 4 the remote text reads TYPFACTURE_ID='4'.
                    ChaineSQL = ChaineSQL & " WHERE HABFACF.HABFACTUREFOURS.TYPFACTURE_ID=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) + ' AND "
                    ' Because the filter compares HABTYPTRAV.LIBELLE, invoices with no matching
                    ' affair or work type drop out, since a comparison with NULL is never true.
                    ' Invoices without a NUMPIECE are also skipped.
                    ChaineSQL = ChaineSQL & "HABAFF.HABTYPTRAV.LIBELLE<>' + char(39) + '" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Libelle_Facture_A_Exclure").Value) & "' + char(39) + ' AND HABFACF.HABFACTUREFOURS.NUMPIECE Is Not Null '"

                    ' This SET reads the previous @MyString inside REPLACE before overwriting it,
                    ' which captures the remote SELECT text into the INSERT. Swapping the two SETs
                    ' would lose that text.
                    ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Facture_Partenaire_Travaux ( Facture_Four_ID, Date_Creation, Date_Facture_Four, Num_Facture, "
                    ChaineSQL = ChaineSQL & "Libelle_Type_Facture, Montant_HT, Montant_TTC, Taux_TVA, Montant_HT_DEEE, Taux_TVA_DEEE, Avoir, Num_Affaire, Debourse_ID, "
                    ChaineSQL = ChaineSQL & "Num_Piece, Fournisseur_ID, Siren, Paiement, Validation, Date_Valide_Paiement, Mode_Paiement, "
                    ' Remote columns map by position onto the listed targets: AFFAIRECLIENT to
                    ' Num_Affaire, NUMFOURAFACTURER to Siren, MTHTCOTISENV and TXTVACOTISENV to
                    ' the DEEE columns, and UTILISCREAT to Intervenant.
                    ChaineSQL = ChaineSQL & "Categorie_Facture, Motif_Depassement_OS, Intervenant ) SELECT TP.FACTUREFOUR_ID,TP.DATECREATION,TP.DATEFACTUREFOUR,"
                    ChaineSQL = ChaineSQL & "TP.NUMFACTUREFOUR,TP.LIBELLETYPFACTURE,TP.MTHT,TP.MTTTC,TP.TAUXTVA,TP.MTHTCOTISENV,TP.TXTVACOTISENV,"
                    ChaineSQL = ChaineSQL & "TP.AVOIR,TP.AFFAIRECLIENT,TP.DEBOURSEID,TP.NUMPIECE,TP.FOURNISSEURID,TP.NUMFOURAFACTURER,TP.PAIEMENT,"
                    ' The ''' sequences close and reopen the N'' literal around the category, so
                    ' the inserted SELECT carries it as a quoted constant: a category X becomes
                    ' 'X' on every row of this type.
                    ChaineSQL = ChaineSQL & "TP.VALIDATION,TP.DATVALPAIEMENT,TP.MODEPAIEMENT,'''+'" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Categorie_Facture").Value) & "'+''',TP.LIBELLE,TP.UTILISCREAT"
                    ' REPLACE doubles every quote in the remote text so it fits inside OPENQUERY's
                    ' own string literal. For example, TYPFACTURE_ID='4' becomes
                    ' TYPFACTURE_ID=''4'' within the quotes passed to SS_HABICOPY.
                    ChaineSQL = ChaineSQL & " FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''') AS TP '"
                    ' EXEC runs the built INSERT as dynamic SQL, because OPENQUERY accepts only a
                    ' literal query string, not a variable.
                    ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                Else

                    ' This follows the same batch pattern as the type-4 branch, without the affair
                    ' joins, the work-type filter or DISTINCT.
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL = ChaineSQL & "set @MyString =  '"
                    ChaineSQL = ChaineSQL & "SELECT HABFACF.HABFACTUREFOURS.FACTUREFOUR_ID, HABFACF.HABFACTUREFOURS.DATECREATION, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.DATEFACTUREFOUR, HABFACF.HABFACTUREFOURS.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABTYPFACTURESFOUR.LIBELLETYPFACTURE, HABFACF.HABFACTUREFOURS.MTHT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.MTTTC, HABFACF.HABFACTUREFOURS.TAUXTVA, HABFACF.HABFACTUREFOURS.MTHTCOTISENV, HABFACF.HABFACTUREFOURS.TXTVACOTISENV, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.AVOIR, HABFACF.HABFACTUREFOURS.AFFAIRECLIENT, HABFACF.HABFACTUREFOURS.DEBOURSEID, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.NUMPIECE, HABFACF.HABFACTUREFOURS.FOURNISSEURID, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.NUMFOURAFACTURER, HABFACF.HABFACTUREFOURS.PAIEMENT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.VALIDATION, HABFACF.HABFACTUREFOURS.DATVALPAIEMENT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.MODEPAIEMENT, HABFACF.HABMOTIFDEPASSEMTOS.LIBELLE, HABFACF.HABFACTUREFOURS.UTILISCREAT,HABFACF.HABFACTUREFOURS.TYPFACTURE_ID "
                    ChaineSQL = ChaineSQL & "FROM (HABFACF.HABFACTUREFOURS LEFT JOIN HABFACF.HABTYPFACTURESFOUR ON HABFACF.HABFACTUREFOURS.TYPFACTURE_ID = HABFACF.HABTYPFACTURESFOUR.TYPFACTURE_ID) "
                    ChaineSQL = ChaineSQL & "LEFT JOIN HABFACF.HABMOTIFDEPASSEMTOS ON HABFACF.HABFACTUREFOURS.MOTIFDEPASSEMTOS_ID = HABFACF.HABMOTIFDEPASSEMTOS.MOTIFDEPASSEMTOS_ID "
                    ' The WHERE keeps only rows of the current parameter type and, as in the
                    ' type-4 branch, only those with a NUMPIECE.
                    ChaineSQL = ChaineSQL & "WHERE ((HABFACF.HABFACTUREFOURS.TYPFACTURE_ID=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) + ') "
                    ChaineSQL = ChaineSQL & ") AND (((HABFACF.HABFACTUREFOURS.NUMPIECE) Is Not Null))'"

                    ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Facture_Partenaire_Travaux ( Facture_Four_ID, Date_Creation, Date_Facture_Four, "
                    ChaineSQL = ChaineSQL & "Num_Facture, Libelle_Type_Facture, Montant_HT, Montant_TTC, Taux_TVA, Montant_HT_DEEE, Taux_TVA_DEEE, Avoir, "
                    ChaineSQL = ChaineSQL & "Num_Affaire, Debourse_ID, Num_Piece, Fournisseur_ID, Siren, Paiement, Validation, "
                    ChaineSQL = ChaineSQL & "Date_Valide_Paiement, Mode_Paiement, Categorie_Facture, Motif_Depassement_OS,Intervenant ) "
                    ChaineSQL = ChaineSQL & "SELECT TP.FACTUREFOUR_ID, TP.DATECREATION, TP.DATEFACTUREFOUR, TP.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "TP.LIBELLETYPFACTURE, TP.MTHT, TP.MTTTC, TP.TAUXTVA, TP.MTHTCOTISENV, TP.TXTVACOTISENV, "
                    ChaineSQL = ChaineSQL & "TP.AVOIR, TP.AFFAIRECLIENT, TP.DEBOURSEID, TP.NUMPIECE, TP.FOURNISSEURID, "
                    ChaineSQL = ChaineSQL & "TP.NUMFOURAFACTURER, TP.PAIEMENT, TP.VALIDATION, TP.DATVALPAIEMENT, "
                    ' Here apostrophes in the category are replaced with spaces rather than passed
                    ' to Valeur_Requete_Distante, so l'entretien is stored as l entretien and no
                    ' quote from the category reaches the constant.
                    ChaineSQL = ChaineSQL & "TP.MODEPAIEMENT, '''+'" + Replace(Init._CON_SQLSERVER_.Reader.Fields("Categorie_Facture").Value, "'", " ") + "'+''', TP.LIBELLE, TP.UTILISCREAT "
                    ChaineSQL = ChaineSQL & " FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''') AS TP '"
                    ChaineSQL = ChaineSQL & " EXEC    (@MyString)"

                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                End If

                ' MoveNext also runs on the last row, leaving the recordset past its end. The loop
                ' stops on its count, so nothing reads that position.
                Init._CON_SQLSERVER_.Reader.MoveNext()
                ' The progress text reads RecordCount again after the move, while the loop bound
                ' was fixed before the loop began.
                RaiseEvent Statut_Actu("Facture_Partenaire_Travaux : Insertion données " & I & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)

            Next

            ' The second connection is closed and released once all types are inserted, and the
            ' next function opens a fresh one.
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing
            ' Credit notes (avoir=1) get negative amounts: Montant_HT 120 and Montant_TTC 144
            ' become -120 and -144. The table was just recreated, so each row is negated once per
            ' run.
            ChaineSQL = "UPDATE Facture_Partenaire_Travaux SET Montant_HT=-1*Montant_HT, Montant_TTC=-1*Montant_TTC WHERE avoir=1"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Facture_Partenaire_Travaux : Données modifiées")
            Return True

        Catch EX As Exception
            ' On any failure the message goes to listeners and is logged with the function name as
            ' a prefix. False tells the caller the table may be incomplete.
            RaiseEvent Send_Message("[ERR]" & EX.Message)
            FCT_GENE.Afficher_Erreur("Main_Facture_Partenaire_Travaux:" & EX.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function


    'Fichier de sortie 2.0
    'Facture_Partenaire_Service
    Private Function Main_Facture_Partenaire_Service() As Boolean
        Try

            ' This is the same drop-and-create sequence as the works table, with fewer columns: no
            ' DEEE amounts, Debourse_ID or overrun reason.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Facture_Partenaire_Service", Type_Base.TBSQLServer)
            ' Avoir, Paiement and Validation are integers here, while the works table stores them
            ' as real.
            ChaineSQL = "create table Facture_Partenaire_Service(Facture_Four_ID varchar(22), Date_Creation date, Date_Facture_Four date, "
            ChaineSQL = ChaineSQL & "Num_Facture varchar(15), Libelle_Type_Facture varchar(50), Categorie_Facture varchar(50), Montant_HT real, Montant_TTC real, Taux_TVA real, "
            ChaineSQL = ChaineSQL & "Avoir integer, Num_Affaire varchar(9), Num_Piece varchar(10), "
            ChaineSQL = ChaineSQL & "Fournisseur_ID varchar(22), Siren varchar(9), Paiement integer, Validation integer, "
            ChaineSQL = ChaineSQL & "Date_Valide_Paiement date, Mode_Paiement varchar(4), Intervenant varchar(50));"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Facture_Partenaire_Service : Table créée")

            ' As in the works function, inserts run on their own connection while _CON_SQLSERVER_
            ' holds the parameter recordset.
            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)
            ' Facture_Service=1 selects the service parameter rows. Here Libelle_Facture is a
            ' work-type label to keep, not one to exclude.
            ChaineSQL = "select Type_Facture_ID, Categorie_Facture, Libelle_Facture from Param_Facture where Facture = 'Partenaire' and Facture_Service=1"

            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)
            Init._CON_SQLSERVER_.Reader.MoveLast()
            Dim _REC_COUNT As Integer = Init._CON_SQLSERVER_.Reader.RecordCount
            Init._CON_SQLSERVER_.Reader.MoveFirst()

            For I As Integer = 1 To _REC_COUNT
                ' As for works, type 4 is the only type filtered by the affair's work type.
                If Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value = 4 Then

                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL = ChaineSQL & "set @MyString =  '"
                    ' DISTINCT removes duplicate rows that the affair and work-type joins can
                    ' introduce.
                    ChaineSQL = ChaineSQL & "SELECT DISTINCT HABFACF.HABFACTUREFOURS.FACTUREFOUR_ID, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.DATECREATION, HABFACF.HABFACTUREFOURS.DATEFACTUREFOUR, HABFACF.HABFACTUREFOURS.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABTYPFACTURESFOUR.LIBELLETYPFACTURE, HABFACF.HABFACTUREFOURS.MTHT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.MTTTC, HABFACF.HABFACTUREFOURS.TAUXTVA, HABFACF.HABFACTUREFOURS.AVOIR, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.AFFAIRECLIENT, HABFACF.HABFACTUREFOURS.NUMPIECE, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.FOURNISSEURID, HABFACF.HABFACTUREFOURS.NUMFOURAFACTURER, HABFACF.HABFACTUREFOURS.PAIEMENT, HABFACF.HABFACTUREFOURS.VALIDATION, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.DATVALPAIEMENT, HABFACF.HABFACTUREFOURS.MODEPAIEMENT, HABFACF.HABFACTUREFOURS.UTILISCREAT,HABFACF.HABFACTUREFOURS.TYPFACTURE_ID "
                    ChaineSQL = ChaineSQL & "FROM HABFACF.HABFACTUREFOURS LEFT JOIN HABFACF.HABTYPFACTURESFOUR ON HABFACF.HABFACTUREFOURS.TYPFACTURE_ID = HABFACF.HABTYPFACTURESFOUR.TYPFACTURE_ID "
                    ChaineSQL = ChaineSQL & "LEFT JOIN HABAFF.HABAFFAIRE "
                    ChaineSQL = ChaineSQL & "LEFT JOIN HABAFF.HABTYPTRAV ON HABAFF.HABAFFAIRE.TYPTRAVRGPT_ID = HABAFF.HABTYPTRAV.TYPTRAV_ID ON HABFACF.HABFACTUREFOURS.AFFAIRECLIENT = HABAFF.HABAFFAIRE.AFFAIRECLIENT "
                    ChaineSQL = ChaineSQL & "WHERE "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.TYPFACTURE_ID=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) + ' AND "
                    ' Equality on HABTYPTRAV.LIBELLE keeps only invoices whose affair has this
                    ' work type. Unlike the works query, there is no NUMPIECE condition.
                    ChaineSQL = ChaineSQL & "HABAFF.HABTYPTRAV.LIBELLE=' + char(39) + '" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Libelle_Facture").Value) & "' + char(39) "

                    ' The second SET again reads the old @MyString before overwriting it. Remote
                    ' columns map by position as in the works batches, for example
                    ' NUMFOURAFACTURER to Siren.
                    ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Facture_Partenaire_Service ( Facture_Four_ID, Date_Creation, Date_Facture_Four, Num_Facture, "
                    ChaineSQL = ChaineSQL & "Libelle_Type_Facture, Montant_HT, Montant_TTC, Taux_TVA, Avoir, Num_Affaire, "
                    ChaineSQL = ChaineSQL & "Num_Piece, Fournisseur_ID, Siren, Paiement, Validation, Date_Valide_Paiement, Mode_Paiement, "
                    ChaineSQL = ChaineSQL & "Categorie_Facture, Intervenant ) "
                    ChaineSQL = ChaineSQL & "SELECT TP.FACTUREFOUR_ID, TP.DATECREATION, TP.DATEFACTUREFOUR, TP.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "TP.LIBELLETYPFACTURE, TP.MTHT, TP.MTTTC, TP.TAUXTVA, TP.AVOIR, "
                    ChaineSQL = ChaineSQL & "TP.AFFAIRECLIENT, TP.NUMPIECE, "
                    ChaineSQL = ChaineSQL & "TP.FOURNISSEURID, TP.NUMFOURAFACTURER, TP.PAIEMENT, TP.VALIDATION, "
                    ' The category is inserted as a quoted constant in the same way as in the
                    ' works function, through Valeur_Requete_Distante.
                    ChaineSQL = ChaineSQL & "TP.DATVALPAIEMENT, TP.MODEPAIEMENT,'''+'" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Categorie_Facture").Value) & "'+''', TP.UTILISCREAT "
                    ChaineSQL = ChaineSQL & "  FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''') AS TP '"
                    ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                Else

                    ' Other service types are copied by type only, with no join to affairs and no
                    ' NUMPIECE condition.
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL = ChaineSQL & "set @MyString =  '"
                    ChaineSQL = ChaineSQL & "SELECT HABFACF.HABFACTUREFOURS.FACTUREFOUR_ID, HABFACF.HABFACTUREFOURS.DATECREATION, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.DATEFACTUREFOUR, HABFACF.HABFACTUREFOURS.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABTYPFACTURESFOUR.LIBELLETYPFACTURE, HABFACF.HABFACTUREFOURS.MTHT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.MTTTC, HABFACF.HABFACTUREFOURS.TAUXTVA, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.AVOIR, HABFACF.HABFACTUREFOURS.AFFAIRECLIENT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.NUMPIECE, HABFACF.HABFACTUREFOURS.FOURNISSEURID, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.NUMFOURAFACTURER, HABFACF.HABFACTUREFOURS.PAIEMENT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.VALIDATION, HABFACF.HABFACTUREFOURS.DATVALPAIEMENT, "
                    ChaineSQL = ChaineSQL & "HABFACF.HABFACTUREFOURS.MODEPAIEMENT, HABFACF.HABFACTUREFOURS.UTILISCREAT,HABFACF.HABFACTUREFOURS.TYPFACTURE_ID "
                    ChaineSQL = ChaineSQL & "FROM HABFACF.HABFACTUREFOURS LEFT JOIN HABFACF.HABTYPFACTURESFOUR "
                    ChaineSQL = ChaineSQL & "ON HABFACF.HABFACTUREFOURS.TYPFACTURE_ID = HABFACF.HABTYPFACTURESFOUR.TYPFACTURE_ID "
                    ' The literal closes after the second char(39), so the remote text ends with
                    ' TYPFACTURE_ID='n' for the current type n.
                    ChaineSQL = ChaineSQL & "WHERE HABFACF.HABFACTUREFOURS.TYPFACTURE_ID=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) "

                    ChaineSQL = ChaineSQL & "set @MyString =  N' INSERT INTO Facture_Partenaire_Service ( Facture_Four_ID, Date_Creation, Date_Facture_Four, "
                    ChaineSQL = ChaineSQL & "Num_Facture, Libelle_Type_Facture, Montant_HT, Montant_TTC, Taux_TVA, Avoir, "
                    ChaineSQL = ChaineSQL & "Num_Affaire, Num_Piece, Fournisseur_ID, Siren, Paiement, Validation, "
                    ChaineSQL = ChaineSQL & "Date_Valide_Paiement, Mode_Paiement, Categorie_Facture, Intervenant ) "
                    ChaineSQL = ChaineSQL & "SELECT TP.FACTUREFOUR_ID, TP.DATECREATION, TP.DATEFACTUREFOUR, TP.NUMFACTUREFOUR, "
                    ChaineSQL = ChaineSQL & "TP.LIBELLETYPFACTURE, TP.MTHT, TP.MTTTC, TP.TAUXTVA, "
                    ChaineSQL = ChaineSQL & "TP.AVOIR, TP.AFFAIRECLIENT, TP.NUMPIECE, TP.FOURNISSEURID, "
                    ChaineSQL = ChaineSQL & "TP.NUMFOURAFACTURER, TP.PAIEMENT, TP.VALIDATION, TP.DATVALPAIEMENT, "
                    ChaineSQL = ChaineSQL & "TP.MODEPAIEMENT, '''+'" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Categorie_Facture").Value) & "'+''', TP.UTILISCREAT "
                    ' Quotes in the remote text are doubled for OPENQUERY, as in the works
                    ' batches.
                    ChaineSQL = ChaineSQL & " FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''') AS TP '"
                    ChaineSQL = ChaineSQL & " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                End If

                ' This advances to the next parameter row. The last call leaves the recordset past
                ' its end, but the loop has already reached its count.
                Init._CON_SQLSERVER_.Reader.MoveNext()
                RaiseEvent Statut_Actu("Facture_Partenaire_Service : Insertion données " & I & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)

            Next

            RaiseEvent Send_Message("Facture_Partenaire_Service : Données récupèrées")

            ' The insert connection is closed before the UPDATE, which runs on the first
            ' connection.
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            ' Credit notes are negated as for works: a row with avoir=1 and Montant_HT 50 ends
            ' with -50.
            ChaineSQL = "UPDATE Facture_Partenaire_Service SET Montant_HT=-1*Montant_HT, Montant_TTC=-1*Montant_TTC where avoir=1"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Facture_Partenaire_Service : Données modifiées")
            Return True

        Catch EX As Exception
            ' This is the same error path as the works function: notify listeners, log with the
            ' function name, return False.
            RaiseEvent Send_Message("[ERR]" & EX.Message)
            FCT_GENE.Afficher_Erreur("Main_Facture_Partenaire_Service:" & EX.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try

    End Function


End Class
