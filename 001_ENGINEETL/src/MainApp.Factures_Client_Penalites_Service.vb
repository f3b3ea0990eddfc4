' Rebuilds two client-invoice tables in the output SQL Server database from a linked server named
' SS_HABICOPY, driven by parameter rows held in that same output database. For each parameter row,
' a T-SQL batch is assembled and run. The batch stores a remote SELECT in @MyString, then wraps it
' in OPENQUERY inside an INSERT and executes it with EXEC. The read cursor stays on
' Init._CON_SQLSERVER_ while the inserts go through a second connection, Init._CON_SQLSERVER_2_,
' opened on the same connection string and closed after the loop. Local UPDATE statements then
' finish the rows: labels, the sign of credit notes, and flags.
Imports ETL_FCT_GENE.FCT_GENE

Partial Public Class MainApp

    ' Quotes are doubled once for the remote literal and once for the local literal that holds the remote query.
    Private Shared Function Valeur_Requete_Distante(ByVal Valeur As Object) As String
        ' For example, a'b becomes a''''b.
        Return Convert.ToString(Valeur).Replace("'", "''''")
    End Function

    ''' <summary>
    ''' Returns True once the penalty table has been dropped, recreated, filled with one remote
    ''' query per Param_Penalite row where penalite=1, and post-processed; any exception is reported
    ''' and gives False.
    ''' </summary>
    Private Function Main_Facture_Client_Penalites() As Boolean
        Try
            ' The table is dropped and recreated on every run, so the later in-place updates, such
            ' as the sign flip, act on freshly loaded rows only once per load.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Facture_Client_Penalites", Type_Base.TBSQLServer)
            ChaineSQL = "create table Facture_Client_Penalites(Facture_Client_P_ID varchar(22), Num_Client varchar(10), Num_Affaire varchar(8), Date_Facture date, Num_Facture varchar(10), Libelle_Type_Facture varchar(50), Libelle_Facture varchar(50), Montant_HT real, Taux_TVA real, Montant_TTC real, Avoir integer, Intervenant varchar(20), Penalite_KDP integer, Motif_Facture integer)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            Dim i As Integer
            RaiseEvent Send_Message("Facture_Client_Penalites : Table créée")
            ' Inserts go through this second connection, which leaves the Param_Penalite cursor on
            ' the first connection in place while the loop walks it.
            Init._CON_SQLSERVER_2_ = New DBSQLServer()
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)
            ChaineSQL = "select Motif_Facture from Param_Penalite where penalite=1"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)
            ' The cursor is moved to the end before RecordCount is read, then rewound, so the loop
            ' runs nbLignes times and advances one row per pass.
            Init._CON_SQLSERVER_.Reader.MoveLast()
            Dim nbLignes As Integer = Init._CON_SQLSERVER_.Reader.RecordCount
            Init._CON_SQLSERVER_.Reader.MoveFirst()
            For i = 1 To nbLignes
                ' Each pass builds a single batch: the first SET stores the remote SELECT, the
                ' second SET replaces @MyString with an INSERT that embeds it, and EXEC runs that
                ' INSERT locally.
                ChaineSQL = "declare @MyString varchar(max)"
                ChaineSQL &= "set @MyString =  '"
                ChaineSQL &= " SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, "
                ' The motif is written into the select list as a bare constant, so it is read as a
                ' number. It sits seventh, matching Motif_Facture in the INSERT column list,
                ' because SELECT * maps columns by position: for motif 7, every row fetched
                ' carries 7 there.
                ChaineSQL = ChaineSQL & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Motif_Facture").Value) & ", HABFACC.HABFACTCLIENTMTS.MTHT, HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, "
                ChaineSQL &= "HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, HABFACC.HABFACTURECLIENTS.UTILISCREAT "
                ChaineSQL &= "FROM HABFACC.HABFACTURECLIENTS INNER JOIN HABFACC.HABFACTCLIENTMTS "
                ChaineSQL &= "ON HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID = HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID "
                ChaineSQL &= "LEFT JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                ChaineSQL = ChaineSQL & "WHERE HABFACC.HABFACTURECLIENTS.MOTIFFACTCLIENT=" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Motif_Facture").Value) & "' "
                ' The N'...' string is concatenated when the batch runs, so the result is: INSERT
                ' ... SELECT * FROM OPENQUERY(SS_HABICOPY,'<remote query>').
                ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Penalites ( Facture_Client_P_ID, Num_Client, Num_Affaire, Date_Facture, "
                ChaineSQL &= "Num_Facture, Libelle_Type_Facture, Motif_Facture, Montant_HT, Taux_TVA, Montant_TTC, Avoir, "
                ChaineSQL &= "Intervenant ) "
                ' REPLACE doubles every quote of the stored remote query so that it survives as
                ' the single OPENQUERY string literal.
                ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                ChaineSQL &= " EXEC    (@MyString)"
                Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                RaiseEvent Statut_Actu("Facture_Client_Penalites : Insertion données " & i & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)
                Init._CON_SQLSERVER_.Reader.MoveNext()
            Next
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing
            ' The WHERE clause limits the update to rows whose motif has a Param_Penalite entry,
            ' and every inserted row came from such a motif.
            ChaineSQL = "UPDATE Facture_Client_Penalites SET Libelle_Facture=(SELECT Libelle FROM Param_Penalite"
            ChaineSQL &= " WHERE Facture_Client_Penalites.Motif_Facture=Param_Penalite.Motif_Facture)"
            ChaineSQL &= " WHERE Facture_Client_Penalites.Motif_Facture IN (SELECT Motif_Facture FROM Param_Penalite)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' Motif_Facture is dropped only after the label lookup above, which needs it to join
            ' with Param_Penalite.
            ChaineSQL = "ALTER TABLE Facture_Client_Penalites DROP COLUMN Motif_Facture"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' Credit notes (avoir=1) are stored with negative amounts, so an amount of 120 becomes
            ' -120.
            ChaineSQL = "UPDATE Facture_Client_Penalites SET Montant_HT=-1*Montant_HT"
            ChaineSQL &= " WHERE avoir=1"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Facture_Client_Penalites SET Montant_TTC=-1*Montant_TTC"
            ChaineSQL &= " WHERE avoir=1"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Penalites : Données modifiées 1/2")
            ' Every row with an invoice id gets Penalite_KDP set to 0. The column is not filled by
            ' the insert, so it stays NULL until this update.
            ChaineSQL = "UPDATE Facture_Client_Penalites SET Facture_Client_Penalites.Penalite_KDP = 0  where Facture_Client_P_ID is not null"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Penalites : Données modifiées 2/2")
            RaiseEvent Send_Message("Facture_Client_Penalites : Données modifiées")
            Return True
        Catch ex As Exception
            ' Steps that ran before the exception are not undone here, so the table can be left
            ' partly loaded.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Facture_Client_Penalites:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once Facture_Client_Service has been rebuilt from the remote invoices matching
    ''' each Param_Facture row with Facture='Client' and Facture_Service=1, and its Acquittee flag
    ''' and signs set; any exception gives False.
    ''' </summary>
    Private Function Main_Facture_Client_Service() As Boolean
        Try
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Facture_Client_Service", Type_Base.TBSQLServer)
            ChaineSQL = "create table Facture_Client_Service(Facture_Client_ID varchar(22), Num_Client varchar(10), "
            ChaineSQL &= "Num_Affaire varchar(8), Date_Facture date, Num_Facture varchar(10), Libelle_Type_Facture varchar(50), "
            ChaineSQL &= "Libelle_Facture varchar(50), Montant_HT real, Taux_TVA real, Montant_TTC real, "
            ' Acquittee is not in the INSERT column list, so it stays NULL until the updates after
            ' the loop.
            ChaineSQL &= "Avoir integer, Intervenant varchar(20), Situation_ID varchar(22),  Date_Acquittement date, Acquittee integer)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            Dim i As Integer
            RaiseEvent Send_Message("Facture_Client_Service : Table créée")
            Init._CON_SQLSERVER_2_ = New DBSQLServer()
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)
            ChaineSQL = "select Type_Facture_ID, Categorie_Facture, Libelle_Facture from Param_Facture where Facture = 'Client' and Facture_Service=1"
            ' The cursor is positioned the same way as in the penalty loader: MoveLast for the
            ' count, then MoveFirst.
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)
            Init._CON_SQLSERVER_.Reader.MoveLast()
            Dim nbLignes As Integer = Init._CON_SQLSERVER_.Reader.RecordCount
            Init._CON_SQLSERVER_.Reader.MoveFirst()
            For i = 1 To nbLignes
                ' Type 2 rows filter on both the invoice type and the invoice label. Other types
                ' filter on the type only, so one Param_Facture row of another type brings in
                ' every remote invoice of that type.
                If Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value = 2 Then
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL &= "set @MyString =  '"
                    ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, "
                    ChaineSQL &= "HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE, HABFACC.HABFACTCLIENTMTS.MTHT, "
                    ChaineSQL &= "HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, HABFACC.HABFACTURECLIENTS.DATEACQUITTEMENT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.UTILISCREAT, HABFACC.HABFACTURECLIENTS.SITUATIONID "
                    ChaineSQL &= "FROM (HABFACC.HABFACTCLIENTMTS INNER JOIN HABFACC.HABFACTURECLIENTS "
                    ChaineSQL &= "ON HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID = HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID) "
                    ChaineSQL &= "INNER JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                    ' char(39) adds a single quote into @MyString when the batch runs, so the
                    ' remote query compares against quoted text. For type 5 it reads
                    ' TYPFACTURE_ID)='5'. REPLACE later doubles these quotes for OPENQUERY.
                    ChaineSQL = ChaineSQL & "WHERE (((HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID)=' + char(39) + '" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value) & "' + char(39) + ') "
                    ' The parentheses balance across the two conditions: three open before
                    ' TYPFACTURE_ID and the last closes after the label.
                    ChaineSQL = ChaineSQL & "AND HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE=' + char(39) + '" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Libelle_Facture").Value) & "' + char(39) + ')' "
                    ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Service ( Facture_Client_ID, Num_Client, Num_Affaire, Date_Facture, Num_Facture, "
                    ' SELECT * fills these 14 columns by position, in the order the remote select
                    ' list gives them (DATEACQUITTEMENT before FACTUREAVOIR).
                    ChaineSQL &= "Libelle_Type_Facture, Libelle_Facture, Montant_HT, Taux_TVA, Montant_TTC, Date_Acquittement, Avoir, Intervenant, Situation_ID ) "
                    ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                    ChaineSQL &= " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                Else
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL &= "set @MyString =  '"
                    ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, "
                    ChaineSQL &= "HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE, HABFACC.HABFACTCLIENTMTS.MTHT, "
                    ChaineSQL &= "HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, HABFACC.HABFACTURECLIENTS.DATEACQUITTEMENT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.UTILISCREAT, HABFACC.HABFACTURECLIENTS.SITUATIONID "
                    ChaineSQL &= "FROM (HABFACC.HABFACTCLIENTMTS INNER JOIN HABFACC.HABFACTURECLIENTS "
                    ChaineSQL &= "ON HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID = HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID) "
                    ChaineSQL &= "INNER JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                    ChaineSQL = ChaineSQL & "WHERE (((HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID)=' + char(39) + '" & Valeur_Requete_Distante(Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value) & "' + char(39) + '))' "
                    ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Service ( Facture_Client_ID, Num_Client, Num_Affaire, Date_Facture, Num_Facture, "
                    ChaineSQL &= "Libelle_Type_Facture, Libelle_Facture, Montant_HT, Taux_TVA, Montant_TTC, Date_Acquittement, Avoir, Intervenant, Situation_ID ) "
                    ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                    ChaineSQL &= " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                End If
                ' The cursor advances before the progress message, unlike in the penalty loader.
                ' The reported count i/RecordCount is unaffected.
                Init._CON_SQLSERVER_.Reader.MoveNext()
                RaiseEvent Statut_Actu("Facture_Client_Service : Insertion données " & i & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)
            Next
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing
            RaiseEvent Send_Message("Facture_Client_Service : Données récupèrées")
            ' The four updates run in order. On a date column SQL Server converts '' to
            ' 1900-01-01, so step 3 resets rows holding that date to 0 after step 1 set them to 1.
            ' The end result: NULL or 1900-01-01 gives 0, any other date gives 1.
            ChaineSQL = "UPDATE Facture_Client_Service SET Acquittee=1 WHERE Date_Acquittement IS NOT NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Service : Données modifiées 1/5")
            ChaineSQL = "UPDATE Facture_Client_Service SET Acquittee=1 WHERE Date_Acquittement<>''"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Service : Données modifiées 2/5")
            ChaineSQL = "UPDATE Facture_Client_Service SET Acquittee=0 WHERE Date_Acquittement=''"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Service : Données modifiées 3/5")
            ChaineSQL = "UPDATE Facture_Client_Service SET Acquittee=0 WHERE Date_Acquittement IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Service : Données modifiées 4/5")
            ' Both amounts are negated in one statement for any positive avoir value, so HT 100
            ' and TTC 120 become -100 and -120.
            ChaineSQL = "UPDATE Facture_Client_Service SET Montant_HT=-1*Montant_HT, Montant_TTC=-1*Montant_TTC "
            ChaineSQL &= " WHERE avoir>0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Service : Données modifiées 5/5")
            RaiseEvent Send_Message("Facture_Client_Service : Données modifiées")
            Return True
        Catch ex As Exception
            ' As in the penalty loader, the error goes out as a [ERR] message and to the log file,
            ' and earlier statements are not rolled back.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Facture_Client_Service:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

End Class
