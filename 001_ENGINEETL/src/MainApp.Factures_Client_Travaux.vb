' Rebuilds the Facture_Client_Travaux table in the output SQL Server base and fills it with client
' invoices read through the SS_HABICOPY linked server. Main_Facture_Client_Travaux drops and
' recreates the table, then reads the client rows of Param_Facture on Init._CON_SQLSERVER_. For
' each of those rows it runs a dynamic OPENQUERY insert on a second connection, and
' Type_Facture_ID decides the filter used. After loading, a series of updates on the first
' connection derives the Acquittee flag and makes credit note amounts negative. The method uses
' Init._CON_SQLSERVER_ without opening it, so that connection must already be open when it is
' called.
Imports System.Data.OleDb
Imports ETL_FCT_GENE.FCT_GENE
Imports ENGINE_ETL.MainApp.Type_Base
Imports ENGINE_ETL.MainApp.Erreur_ETL
Imports Oracle.DataAccess.Client
Imports Microsoft.Win32
Imports System.Data.SqlClient

Partial Public Class MainApp

    ''' <summary>
    ''' Returns True only once the table has been rebuilt, filled and post-processed. Any exception
    ''' on the way is logged and turned into False. The table is left in whatever state the last
    ''' successful statement produced.
    ''' </summary>
    Private Function Main_Facture_Client_Travaux() As Boolean
        'Déclaration des variables
        Dim Indice As Integer
        '----------Insertion des données


        Try

            ' Dropping the table first makes every run a full reload. This also keeps the sign
            ' flip at the end correct, because it negates credit notes exactly once on freshly
            ' inserted rows.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Facture_Client_Travaux", Type_Base.TBSQLServer)

            'Construire Table Facture_Client_Travaux
            ChaineSQL = "create table Facture_Client_Travaux(Facture_Client_ID varchar(22), Num_Client varchar(10), "
            ChaineSQL &= "Num_Affaire varchar(8), Date_Facture date, Num_Facture varchar(10), Libelle_Type_Facture varchar(50), "
            ChaineSQL &= "Libelle_Facture varchar(50), Montant_HT real, Taux_TVA real, Montant_TTC real, Montant_HT_DEEE real, Taux_TVA_DEEE real, Date_Acquittement date, Acquittee integer, "
            ChaineSQL &= "Avoir integer, Intervenant varchar(20), Situation_ID varchar(22))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Facture_Client_Travaux : Table créée")

            'Connexion sur habicopy
            Init._CON_SQLSERVER_2_ = New DBSQLServer
            ' The inserts run on this second connection while the first one keeps the
            ' Param_Facture recordset open and positioned. Both connections point at the same
            ' output connection string.
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            ChaineSQL = "select Type_Facture_ID, Libelle_Type_Facture, Libelle_Facture_A_Exclure from Param_Facture where Facture = 'Client' and Facture_Service=0"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ' RecordCount is read after moving to the last record, and MoveFirst then rewinds. The
            ' loop therefore starts on the first parameter row and runs once per row, advancing
            ' with MoveNext.
            Init._CON_SQLSERVER_.Reader.MoveLast()
            Dim nb_rowSQL As Integer = Init._CON_SQLSERVER_.Reader.RecordCount
            Init._CON_SQLSERVER_.Reader.MoveFirst()

            For Indice = 1 To nb_rowSQL

                ' Each branch builds the same three-step T-SQL batch. First @MyString holds the
                ' remote SELECT text. It is then rewrapped as INSERT ... SELECT * FROM
                ' OPENQUERY(SS_HABICOPY, '...'), with every quote in it doubled by REPLACE, and
                ' executed. char(39) places a quote in the remote text, so Type_Facture_ID reaches
                ' the remote query as a quoted literal. Type 2 also drops invoices whose label
                ' equals Libelle_Facture_A_Exclure.
                If Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value = 2 Then
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL &= "set @MyString =  '"
                    ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, "
                    ChaineSQL &= "HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE, HABFACC.HABFACTCLIENTMTS.MTHT, "
                    ChaineSQL &= "HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, HABFACC.HABFACTURECLIENTS.MTHTCOTISENV, HABFACC.HABFACTURECLIENTS.TXTVACOTISENV, HABFACC.HABFACTURECLIENTS.DATEACQUITTEMENT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.UTILISCREAT, HABFACC.HABFACTURECLIENTS.SITUATIONID "
                    ' The RIGHT JOIN keeps invoices that have no amount row. For those invoices
                    ' MTHT, TAUXTVA and MTTTC arrive as NULL.
                    ChaineSQL &= "FROM (HABFACC.HABFACTCLIENTMTS RIGHT JOIN HABFACC.HABFACTURECLIENTS "
                    ChaineSQL &= "ON HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID = HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID) "
                    ChaineSQL &= "INNER JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                    ChaineSQL &= "WHERE HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID=" & "' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "'+ CHAR(39) + ' "
                    ' The label sits two quoting levels deep, so each quote is written four times.
                    ' O'X becomes O''''X in the VB text and O''X once @MyString is assigned.
                    ' REPLACE turns that into O''''X inside the OPENQUERY literal, which EXEC
                    ' reads back as O''X. Inside the char(39) quotes of the remote query this
                    ' finally means O'X.
                    ChaineSQL &= "AND HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE <> " & "' + char(39) + '" & Replace(Init._CON_SQLSERVER_.Reader.Fields("Libelle_Facture_A_Exclure").Value & "", "'", "''''") & "' + char(39) "
                    ' SELECT * inserts by position, so the sixteen remote columns must stay in the
                    ' same order as this column list. For example, MTHTCOTISENV lands in
                    ' Montant_HT_DEEE, TXTVACOTISENV in Taux_TVA_DEEE, FACTUREAVOIR in Avoir and
                    ' UTILISCREAT in Intervenant.
                    ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Travaux ( Facture_Client_ID, Num_Client, Num_Affaire, Date_Facture, Num_Facture, "
                    ChaineSQL &= "Libelle_Type_Facture, Libelle_Facture, Montant_HT, Taux_TVA, Montant_TTC, Montant_HT_DEEE, Taux_TVA_DEEE, Date_Acquittement, Avoir, Intervenant, Situation_ID ) "
                    ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                    ChaineSQL &= " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                ElseIf Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value = 7 Then
                    'Pour les factures Aides Prestataires facturés, ne retenir que les opérations supérieures à 2 
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL &= "set @MyString =  '"
                    ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, "
                    ChaineSQL &= "HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE, HABFACC.HABFACTCLIENTMTS.MTHT, "
                    ChaineSQL &= "HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, HABFACC.HABFACTURECLIENTS.MTHTCOTISENV, HABFACC.HABFACTURECLIENTS.TXTVACOTISENV, HABFACC.HABFACTURECLIENTS.DATEACQUITTEMENT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.UTILISCREAT, HABFACC.HABFACTURECLIENTS.SITUATIONID "
                    ChaineSQL &= "FROM (HABFACC.HABFACTCLIENTMTS RIGHT JOIN HABFACC.HABFACTURECLIENTS "
                    ChaineSQL &= "ON HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID = HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID) "
                    ChaineSQL &= "INNER JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                    ChaineSQL &= "WHERE (((HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID)=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) + ') "
                    ' For type 7, an invoice is kept when MOTIFFACTCLIENT is above 2 or is NULL.
                    ' The explicit Is Null test is needed because a NULL never satisfies >2.
                    ChaineSQL &= "AND ((HABFACC.HABFACTURECLIENTS.MOTIFFACTCLIENT)>2 Or (HABFACC.HABFACTURECLIENTS.MOTIFFACTCLIENT) Is Null))' "
                    ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Travaux ( Facture_Client_ID, Num_Client, Num_Affaire, Date_Facture, Num_Facture, "
                    ChaineSQL &= "Libelle_Type_Facture, Libelle_Facture, Montant_HT, Taux_TVA, Montant_TTC, Montant_HT_DEEE, Taux_TVA_DEEE, Date_Acquittement, Avoir, Intervenant, Situation_ID ) "
                    ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                    ChaineSQL &= " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                ElseIf Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value <> 9 Then
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL &= "set @MyString =  '"
                    ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, "
                    ChaineSQL &= "HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE, HABFACC.HABFACTCLIENTMTS.MTHT, "
                    ChaineSQL &= "HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, HABFACC.HABFACTURECLIENTS.MTHTCOTISENV, HABFACC.HABFACTURECLIENTS.TXTVACOTISENV, HABFACC.HABFACTURECLIENTS.DATEACQUITTEMENT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.UTILISCREAT, HABFACC.HABFACTURECLIENTS.SITUATIONID "
                    ChaineSQL &= "FROM (HABFACC.HABFACTCLIENTMTS RIGHT JOIN HABFACC.HABFACTURECLIENTS "
                    ChaineSQL &= "ON HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID = HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID) "
                    ChaineSQL &= "INNER JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                    ChaineSQL &= "WHERE (((HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID)=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) + '))' "
                    ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Travaux ( Facture_Client_ID, Num_Client, Num_Affaire, Date_Facture, Num_Facture, "
                    ChaineSQL &= "Libelle_Type_Facture, Libelle_Facture, Montant_HT, Taux_TVA, Montant_TTC, Montant_HT_DEEE, Taux_TVA_DEEE, Date_Acquittement, Avoir, Intervenant, Situation_ID ) "
                    ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                    ChaineSQL &= " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                Else
                    ' Type 9 keeps only invoices whose LIBELLEFACTURE equals the
                    ' Libelle_Type_Facture of the parameter row. It uses the same four-fold quote
                    ' escaping as type 2.
                    ChaineSQL = "declare @MyString varchar(max)"
                    ChaineSQL &= "set @MyString =  '"
                    ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID, HABFACC.HABFACTURECLIENTS.CLIENT, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT, HABFACC.HABFACTURECLIENTS.DATECREATION, HABFACC.HABFACTURECLIENTS.NUMFACTURECLIENT, "
                    ChaineSQL &= "HABFACC.HABTYPFACTURESCLIENT.LIBELLETYPFACTURE, HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE, HABFACC.HABFACTCLIENTMTS.MTHT, "
                    ChaineSQL &= "HABFACC.HABFACTCLIENTMTS.TAUXTVA, HABFACC.HABFACTCLIENTMTS.MTTTC, HABFACC.HABFACTURECLIENTS.MTHTCOTISENV, HABFACC.HABFACTURECLIENTS.TXTVACOTISENV, HABFACC.HABFACTURECLIENTS.DATEACQUITTEMENT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR, "
                    ChaineSQL &= "HABFACC.HABFACTURECLIENTS.UTILISCREAT, HABFACC.HABFACTURECLIENTS.SITUATIONID "
                    ChaineSQL &= "FROM (HABFACC.HABFACTCLIENTMTS RIGHT JOIN HABFACC.HABFACTURECLIENTS "
                    ChaineSQL &= "ON HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID = HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID) "
                    ChaineSQL &= "INNER JOIN HABFACC.HABTYPFACTURESCLIENT ON HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID = HABFACC.HABTYPFACTURESCLIENT.TYPFACTURE_ID "
                    ChaineSQL &= "WHERE (((HABFACC.HABFACTURECLIENTS.TYPFACTURE_ID)=' + char(39) + '" & Init._CON_SQLSERVER_.Reader.Fields("Type_Facture_ID").Value & "' + char(39) + ') "
                    ChaineSQL &= " AND HABFACC.HABFACTURECLIENTS.LIBELLEFACTURE = " & "' + char(39) + '" & Replace(Init._CON_SQLSERVER_.Reader.Fields("Libelle_Type_Facture").Value & "", "'", "''''") & "' + char(39)+')' "
                    ChaineSQL &= "set @MyString =  N' INSERT INTO Facture_Client_Travaux ( Facture_Client_ID, Num_Client, Num_Affaire, Date_Facture, Num_Facture, "
                    ChaineSQL &= "Libelle_Type_Facture, Libelle_Facture, Montant_HT, Taux_TVA, Montant_TTC, Montant_HT_DEEE, Taux_TVA_DEEE, Date_Acquittement, Avoir, Intervenant, Situation_ID ) "
                    ChaineSQL &= " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
                    ChaineSQL &= " EXEC    (@MyString)"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)
                End If
                ' The progress message is raised after MoveNext, so it reports the row just
                ' processed, for example 3/12 after the third of twelve parameter rows.
                Init._CON_SQLSERVER_.Reader.MoveNext()
                RaiseEvent Statut_Actu("Facture_Client_Travaux : Insertion données " & Indice & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)
            Next

            RaiseEvent Send_Message("Facture_Client_Travaux : Données récupèrées")

            'Fermer la connexion sur habicopy
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            ' The four Acquittee updates run in this order, and a later one overwrites an earlier
            ' one on any row both match. Because a comparison with NULL is never true, a row with
            ' a NULL Date_Acquittement is matched only by the fourth statement and ends with 0.
            ChaineSQL = "UPDATE Facture_Client_Travaux SET Acquittee=1 WHERE Date_Acquittement IS NOT NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Travaux : Données modifiées 1/5")

            'acquittee=1
            ChaineSQL = "UPDATE Facture_Client_Travaux SET Acquittee=1 WHERE Date_Acquittement<>''"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Travaux : Données modifiées 2/5")

            ChaineSQL = "UPDATE Facture_Client_Travaux SET Acquittee=0 WHERE Date_Acquittement=''"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Travaux : Données modifiées 3/5")

            ChaineSQL = "UPDATE Facture_Client_Travaux SET Acquittee=0 WHERE Date_Acquittement IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Travaux : Données modifiées 4/5")

            'Mise à jour des montants avoirs par des montants négatifs
            ChaineSQL = "UPDATE Facture_Client_Travaux SET Montant_HT=-1*Montant_HT, Montant_TTC=-1*Montant_TTC "
            ChaineSQL &= " WHERE avoir=1"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Facture_Client_Travaux : Données modifiées 5/5")

            RaiseEvent Send_Message("Facture_Client_Travaux : Données modifiées")

            Return True

        Catch ex As Exception

            ' The error goes both to the message event, tagged [ERR], and to the log file through
            ' Afficher_Erreur, prefixed with the method name.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Facture_Client_Travaux:" & ex.Message, Init._LOG_FILE_, 1048576L)

            Return False

        End Try

    End Function

End Class
