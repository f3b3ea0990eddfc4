' Builds the Affaire_Mercatique reporting table in the SQL Server output base from an Oracle
' source read through a linked server, and computes theoretical margins for an affaire.
' Main_Affaire_Mercatique drives the load in a fixed order: it drops the table through Drop_Table,
' recreates it, fills it in one dynamic batch, then rewrites coded columns and the societaire
' flag, raising Send_Message and Statut_Actu along the way. Calcul_MargeTheo applies hard-coded
' bands for the named barèmes and passes any other barème to Calcul_MargeTheo_Nouveaux_Bareme.
' That method reads rates from the output base, including Affaire_Mercatique, so it returns 0 for
' an affaire not yet loaded there. Each method catches its own errors, logs them through
' Afficher_Erreur and returns 0 or False instead of throwing.
Imports VB = Microsoft.VisualBasic
Imports ETL_FCT_GENE.FCT_GENE

Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports ADODB

Partial Public Class MainApp

    ''' <summary>
    ''' Raised by Main_Affaire_Mercatique after each field rewrite step, with a progress label such
    ''' as "Modif Champs 3/5".
    ''' </summary>
    Public Event Statut_Actu As Statut_ActuEventHandler
    ''' <summary>
    ''' Raised for stage messages such as table created, data fetched or transfer done.
    ''' Main_Affaire_Mercatique also raises it with an "[ERR]" prefix when it fails.
    ''' </summary>
    Public Event Send_Message As Send_MessageEventHandler

#Region "METHODES FONCTIONS MESSAGE"
    ''' <summary>
    ''' Calcule la marge théorique
    ''' </summary>
    ''' <param name="Bareme">Libelle du barème</param>
    ''' <param name="PV">Prix de vente</param>
    ''' <param name="DebourseCentrale">Montant du débourisé central</param>
    ''' <returns>Double</returns>
    Private Function Calcul_MargeTheo(ByVal Bareme As String, ByVal Type_Contrat As String, ByVal PV As Double, ByVal DebourseCentrale As Double, Optional ByVal Num_Affaire As String = "") As Double
        ' The result is the barème margin on PV plus a central margin on DebourseCentrale. For
        ' example, with Barème 2004 a PV of 20000 falls in the 15000–50000 band and gives
        ' 20000*0.12+450 = 2850; a DebourseCentrale of 830 gives 830/0.83*0.17 = 170, so 3020 is
        ' returned.
        Try
            Dim Marge As Double = 0
            Dim MargeCentrale As Double

            'Pour calculer la marge centrale : Marge Centrale = Debourse Centrale / 0.83 * 0.17
            If PV >= 0 Then
                ' A negative PV skips every barème, so Marge stays 0 but the central margin is
                ' still added. Labels must match exactly, accents included; any other label goes
                ' to the database-driven calculation.
                Select Case Bareme
                    Case "Barème 2000"
                        If PV < 30489.8 Then
                            Marge = PV * 0.11
                        ElseIf PV >= 30489.8 And PV <= 76224.51 Then
                            Marge = (PV * 0.08) + 914.69
                        ElseIf PV > 76224.51 Then
                            Marge = (PV * 0.06) + 2439.18
                        End If
                    Case "Barème 2001"
                        If PV < 30489.8 Then
                            Marge = PV * 0.12
                        ElseIf PV >= 30489.8 And PV <= 76224.51 Then
                            Marge = (PV * 0.09) + 914.69
                        ElseIf PV > 76224.51 Then
                            Marge = (PV * 0.07) + 2439.18
                        End If
                    Case "Barème 2002"
                        If PV < 50000 Then
                            Marge = PV * 0.12
                        ElseIf PV >= 50000 And PV <= 90000 Then
                            Marge = (PV * 0.09) + 1500
                        ElseIf PV >= 90000 And PV <= 255000 Then
                            Marge = (PV * 0.05) + 5100
                        ElseIf PV > 255000 Then
                            ' Above 255000 the rate is flat; at 255000 the previous band gives
                            ' 0.05*255000+5100 = 17850, which is the same as 0.07*255000.
                            Marge = PV * 0.07
                        End If
                    Case "Barème 2004"
                        ' The bands meet without a jump: at 15000 both 0.15*15000 and
                        ' 0.12*15000+450 give 2250.
                        If PV < 15000 Then
                            Marge = PV * 0.15
                        ElseIf PV >= 15000 And PV <= 50000 Then
                            Marge = (PV * 0.12) + 450
                        ElseIf PV >= 50000 And PV <= 90000 Then
                            Marge = (PV * 0.09) + 1950
                        ElseIf PV > 90000 Then
                            Marge = (PV * 0.07) + 3750
                        End If
                    Case "Barème 2006"
                        ' Barème 2006 ignores PV bands and depends only on the contract type. The
                        ' two CMI labels get 9% and anything else gets 12.5%, so a PV of 100000
                        ' gives 9000 or 12500.
                        If Type_Contrat = "CMI avec plan" Or Type_Contrat = "CMI sans plan" Then
                            Marge = PV * 0.09
                        Else
                            Marge = PV * 0.125
                        End If
                    Case Else
                        ' Num_Affaire only matters on this path, where it selects the affaire's
                        ' rows in the output base.
                        Marge = Calcul_MargeTheo_Nouveaux_Bareme(Bareme, Type_Contrat, PV, Num_Affaire)
                End Select
            End If

            'Calcul de la marge centrale
            MargeCentrale = DebourseCentrale / 0.83 * 0.17

            'On retourne la marge théo
            Calcul_MargeTheo = Marge + MargeCentrale

        Catch ex As Exception
            ' Any exception is logged and turns the whole result into 0, central margin included.
            Afficher_Erreur("Calcul_MargeTheo:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Calcul_MargeTheo = 0
        End Try
    End Function

    ''' <summary>
    ''' Takes the rates from the barème tables through the affaire's Chantier row, the commission
    ''' decision from Affaire_Mercatique and COD_Support, and the amounts from accepted
    ''' Contrat_Avenant rows. If either of the first two lookups finds no row, 0 is returned.
    ''' </summary>
    Private Function Calcul_MargeTheo_Nouveaux_Bareme(ByVal Bareme As String, ByVal Type_Contrat As String, ByVal PV As Double, ByVal Num_Affaire As String) As Double
        Try
            Dim Marge As Double = 0
            Dim Req As String
            Dim ConMarge As DBSQLServer
            Dim TxMargeCD As Single, TXFondCouverture As Single, TxComApp As Single
            Dim Prix_HT_Contrat As Double = 0, Prix_HT_Avenant As Double = 0
            Dim Media As String, CodeAppel As String
            ' Opens its own connection on the output base for these lookups, separate from the
            ' shared Init connections, and closes it before returning normally.
            ConMarge = New DBSQLServer
            ConMarge.Ouvrir_Base(Me.Init._CONNECTION_STRING_SORTIE_)


            ' A negative PV returns 0 without querying; apart from this test, PV never enters the
            ' formula.
            If PV >= 0 Then
                Req = "SELECT HABAFF_HABBAREMETAUX.TXMARGECH, HABAFF_HABBAREMETAUX.TXFONDCOUVERTURE, "
                Req = Req & "HABAFF_HABBAREMETAUX.TXCOMAPPORT FROM Chantier INNER JOIN "
                Req = Req & "(HABAFF_HABBAREMEMARGE INNER JOIN HABAFF_HABBAREMETAUX ON "
                Req = Req & "HABAFF_HABBAREMEMARGE.BAREMETAUX_ID = HABAFF_HABBAREMETAUX.BAREMETAUX_ID) "
                Req = Req & "ON Chantier.Bareme_Marge = HABAFF_HABBAREMEMARGE.LIBELLE "
                ' Quotes are doubled so that a quote in Num_Affaire or Bareme stays inside the SQL
                ' literal.
                Req = Req & "WHERE Chantier.Num_Affaire='" & Replace(Num_Affaire, "'", "''") & "' "
                Req = Req & " AND Chantier.Bareme_Marge = '" & Replace(Bareme, "'", "''") & "';"
                ConMarge.Requete_Lire(Req)
                ' The join requires the Chantier row's Bareme_Marge to equal Bareme and to match a
                ' HABAFF_HABBAREMEMARGE libellé. Only the first row's rates are read.
                If ConMarge.Reader.RecordCount > 0 Then
                    ' The rates are percentages and are divided by 100 in the formula below.
                    TxMargeCD = ConMarge.Reader.Fields("TXMARGECH").Value
                    TXFondCouverture = ConMarge.Reader.Fields("TXFONDCOUVERTURE").Value
                    TxComApp = ConMarge.Reader.Fields("TXCOMAPPORT").Value


                    Req = "SELECT Affaire_Mercatique.Media, COD_Support.CODAPPEL "
                    Req = Req & "FROM Affaire_Mercatique INNER JOIN COD_Support ON "
                    Req = Req & "Affaire_Mercatique.Code_Support = COD_Support.CODSUPPORT_ID "
                    Req = Req & "WHERE Affaire_Mercatique.Num_Affaire = '" & Replace(Num_Affaire, "'", "''") & "';"
                    ConMarge.Requete_Lire(Req)
                    ' Affaire_Mercatique must already be loaded by Main_Affaire_Mercatique, and
                    ' the affaire's support code must exist in COD_Support; otherwise the margin
                    ' stays 0.
                    If ConMarge.Reader.RecordCount > 0 Then
                        Media = ConMarge.Reader.Fields("Media").Value
                        CodeAppel = ConMarge.Reader.Fields("CODAPPEL").Value


                        ' The contract amount comes from one accepted 'Contrat' row. The outer SUM
                        ' always returns a single row, holding NULL when nothing matches, and that
                        ' NULL becomes 0 below.
                        Req = "SELECT SUM(Debourse_prevu) as MTHT FROM("
                        Req = Req & " SELECT TOP 1 Debourse_prevu FROM Contrat_Avenant "
                        Req = Req & " WHERE Contrat_Avenant.Num_Affaire='" & Replace(Num_Affaire, "'", "''") & "' AND "
                        Req = Req & " Contrat_Avenant.Modele='Contrat' AND "
                        Req = Req & " Contrat_Avenant.Accepte=1) as t"
                        ConMarge.Requete_Lire(Req)
                        If IsDBNull(ConMarge.Reader.Fields("MTHT").Value) Then
                            Prix_HT_Contrat = 0
                        Else
                            Prix_HT_Contrat = ConMarge.Reader.Fields("MTHT").Value
                        End If

                        ' Amendments are all accepted rows whose Modele is not 'Contrat', summed.
                        ' The sum is NULL when there are none, hence the IsDBNull test.
                        Req = "SELECT Sum(Contrat_Avenant.Debourse_prevu) AS MTHT FROM Contrat_Avenant "
                        Req = Req & "WHERE Contrat_Avenant.Num_Affaire='" & Replace(Num_Affaire, "'", "''") & "' AND "
                        Req = Req & "Contrat_Avenant.Modele<>'Contrat' AND "
                        Req = Req & "Contrat_Avenant.Accepte=1;"
                        ConMarge.Requete_Lire(Req)
                        If IsDBNull(ConMarge.Reader.Fields("MTHT").Value) Then
                            Prix_HT_Avenant = 0
                        Else
                            Prix_HT_Avenant = ConMarge.Reader.Fields("MTHT").Value
                        End If

                        'Calcul du taux theo
                        Dim TauxTheo As Single = TxMargeCD + TXFondCouverture
                        'Calcul Theo sur Contrat
                        If Media <> "Apporteur" And CodeAppel <> "FV00" Then
                            ' The commission rate applies only to the contract amount, and only
                            ' when the media is not "Apporteur" and the call code is not "FV00";
                            ' amendments always use margin plus coverage. For example, rates 10, 2
                            ' and 3 with a contract of 100000 and amendments of 20000 give
                            ' 100000*0.15 + 20000*0.12 = 17400.
                            TauxTheo = TauxTheo + TxComApp
                        End If

                        'Calcul de la Marge Theorique
                        Marge = (Prix_HT_Contrat * (TauxTheo / 100)) + (Prix_HT_Avenant * (TxMargeCD + TXFondCouverture) / 100)

                    End If
                End If
            End If
            ConMarge.Fermer_Base()
            ConMarge = Nothing

            'on retourne la marge théo
            Calcul_MargeTheo_Nouveaux_Bareme = Marge

        Catch ex As Exception
            ' A failed query, or a NULL rate, media or call code assigned to these typed
            ' variables, throws and ends up here with a result of 0.
            Afficher_Erreur("Calcul_MargeTheo_Nouveaux_Bareme:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Calcul_MargeTheo_Nouveaux_Bareme = 0
        End Try
    End Function
#End Region

#Region "METHODES FONCTIONS MESSAGE"
    ''' <summary>
    ''' Drops a table in the chosen kind of base if it exists. It returns True only when a drop ran
    ''' and succeeded, and False when the table is absent, on error, or for a TypeBase with no
    ''' matching case, since the function value is then never set. Connection_String is used only by
    ''' the SQL Server branch.
    ''' </summary>
    Public Function Drop_Table(ByVal Connection_String As String, ByVal Table_Name As String, ByVal TypeBase As Type_Base) As Boolean
        Try
            Select Case TypeBase

                ' Opens a new Oracle connection into Init._CON_ORACLE_2_, replacing any earlier
                ' one. It drops without checking that the table exists, so a missing table comes
                ' back as a failure.
                Case Type_Base.TBOracle
                    Me.Init._CON_ORACLE_2_ = New DBOracle
                    Init._CON_ORACLE_2_.Ouvrir_Base(Init._CONNECTION_STRING_)
                    If Me.Drop_Table_Oracle(Me.Init._CON_ORACLE_2_, Table_Name) Then
                        Drop_Table = True
                    Else
                        Drop_Table = False
                    End If

                Case Type_Base.TBSQLServer
                    ' Existence is checked through the shared _CON_SQLSERVER_ connection, which
                    ' must already be open. The drop itself runs on a new connection built from
                    ' Connection_String.
                    Me.Init._CON_SQLSERVER_.Requete_Lire("SELECT Count(TABLE_NAME) as Nb FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='" & Replace(Table_Name, "'", "''") & "';")
                    If Me.Init._CON_SQLSERVER_.Reader.Fields("Nb").Value > 0 Then
                        Me.Init._CON_SQLSERVER_2_ = New DBSQLServer
                        Me.Init._CON_SQLSERVER_2_.Ouvrir_Base(Connection_String)
                        If Me.Drop_Table_SQLServer(Me.Init._CON_SQLSERVER_2_, Table_Name) Then
                            Drop_Table = True
                        Else
                            Drop_Table = False
                        End If
                    Else
                        Drop_Table = False
                    End If

                Case Type_Base.TBAccess
                    Dim CON As DBAccess
                    Dim Rs As Recordset
                    CON = New DBAccess
                    Rs = New Recordset

                    ' DBAccess opens its own base in read-write mode, and existence is tested
                    ' against the MSysObjects system table.
                    CON.Ouvrir_Base(ConnectModeEnum.adModeReadWrite)
                    Rs.Open("SELECT count(Name) FROM MSysObjects WHERE Name='" & Replace(Table_Name, "'", "''") & "'", CON.cn, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified)
                    If Rs.Fields(0).Value > 0 Then
                        ' Table_Name is concatenated unquoted here and in the other DROP
                        ' statements, so it must be a plain valid identifier.
                        CON.cn.Execute("DROP TABLE " & Table_Name)
                        Drop_Table = True
                    Else
                        Drop_Table = False
                    End If
                    Rs.Close()
                    CON.cn.Close()

            End Select

        Catch ex As Exception
            Afficher_Erreur("Drop_Table:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Drop_Table = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the outcome of Requete_Modifier on the given connection and logs an error when it
    ''' returns False.
    ''' </summary>
    Private Function Drop_Table_SQLServer(ByVal DBSQR As DBSQLServer, ByVal Table_Name As String) As Boolean
        Try
            If DBSQR.Requete_Modifier("DROP TABLE " & Table_Name & ";") = False Then
                Afficher_Erreur("Erreur lors de la suppresion de la table " & Table_Name, Me.Init._LOG_FILE_, 1048576)
                Return False
            End If

            Return True

        Catch ex As Exception
            Afficher_Erreur("Drop_Table_SQLServer:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like the SQL Server variant but on an Oracle connection; the statement text ends with
    ''' a semicolon.
    ''' </summary>
    Private Function Drop_Table_Oracle(ByVal DBOra As DBOracle, ByVal Table_Name As String) As Boolean
        Try
            If DBOra.Requete_Modifier("DROP TABLE " & Table_Name & ";") = False Then
                Afficher_Erreur("Erreur lors de la suppresion de la table " & Table_Name, Init._LOG_FILE_, 1048576)
                Return False
            End If
            Return True

        Catch ex As Exception
            Afficher_Erreur("Drop_Table_Oracle:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies a source table through the linked server into a new SQL Server table on the shared
    ''' connection.
    ''' </summary>
    Private Function Transfer_Table_LnkORACLE_SQLSERVER(ByVal Table_Name As String, ByVal Table_Name_Dest As String) As Boolean
        Try
            RaiseEvent Send_Message("Préparation du transfert de la table " & Table_Name & " vers " & Table_Name_Dest)
            'Copie de la table dans SQLSERVER
            Dim Req As String
            ' SELECT INTO creates Table_Name_Dest, so that table must not exist beforehand;
            ' Drop_Table can clear it. Table_Name sits inside the quoted OPENQUERY text, so it
            ' must contain no single quote.
            Req = "SELECT * INTO " & Table_Name_Dest & " FROM OPENQUERY(SS_TELRIRIA,'" & "SELECT * FROM " & Table_Name & "');"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(Req)
            RaiseEvent Send_Message("Transfert terminé")
            ' Returns True whenever no exception is raised; the result of Requete_Modifier is not
            ' checked.
            Return True
        Catch ex As Exception
            Afficher_Erreur("Transfer_Table_LnkORACLE_SQLSERVER:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function
#End Region

#Region "AFFAIRES"
    ''' <summary>
    ''' Rebuilds Affaire_Mercatique in this order: drop, create, bulk insert, recoding, age,
    ''' Ref_Client, then the societaire flag. It returns True only if no step throws.
    ''' </summary>
    Private Function Main_Affaire_Mercatique() As Boolean
        Try

            'Récupération de la table Affaire_Mercatique
            Drop_Table(Me.Init._CONNECTION_STRING_SORTIE_, "Affaire_Mercatique", Type_Base.TBSQLServer)
            'Création de la table
            Dim sSQL As String

            ' Est_Societaire and Age_Client are not in the INSERT below, so they stay NULL until
            ' the later updates fill them.
            sSQL = "create table Affaire_Mercatique(Num_Affaire varchar(8), Est_Societaire BIT, Adresse_Chantier varchar(250), CP_Chantier varchar(6), Ville_Chantier varchar(40), "
            sSQL = sSQL & "CP_Client varchar(6), Ville_Client varchar(40), Civilite_Client varchar(20), Nom_Client varchar(40), "
            sSQL = sSQL & "Prenom_Client varchar(40), Date_Naissance_Client date, Age_Client integer, "
            sSQL = sSQL & "Annee_Proprietaire integer, Acheteur_Torvevan integer, Mode_Occupation varchar(50), "
            sSQL = sSQL & "Residence varchar(20), Habitation varchar(20), Media varchar(50), Origine varchar(50), "
            sSQL = sSQL & "Date_Creation date, Code_Support varchar(50), Libelle_Code_Support varchar(50), Delais_Debut_Travaux varchar(50), Delais_Fin_Travaux varchar(50), "
            sSQL = sSQL & "Budget_Initial varchar(50), Possede_Plan char(1), Plan_Realise_Par_Pro char(1), "
            sSQL = sSQL & "Consult_Concurrence char(1), Besoin_Financement char(1), Guide_Envoye varchar(50), Reprise char(1), CodeAppel varchar(8), Type_Gestion char(1), TYPE_ETUDE char(1));"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Send_Message("Affaire Mercatique : Table créée")

            'Alimentation de la table Affaire_Mercatique 
            sSQL = "declare @TheDate char(10),@MyString varchar(max)"
            ' The whole batch runs as one T-SQL string. @TheDate is spliced into the Oracle query
            ' as a to_date literal, and @MyString first holds the Oracle SELECT.
            sSQL = sSQL & "set @TheDate =   '30/01/2006'"
            sSQL = sSQL & "set @MyString =  '"
            sSQL = sSQL & "SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT,HABAFF.HABADRCHANTIER.COMPVOIE || CHR(32) || HABAFF.HABADRCHANTIER.NOVOIE,"
            sSQL = sSQL & "HABAFF.HABADRCHANTIER.CODPOSTAL,HABAFF.HABADRCHANTIER.BURDIST,HABAFF.HABAFFAIRE.CPCLIENT,HABAFF.HABAFFAIRE.VILCLIENT,HABAFF.HABAFFAIRE.CIVILITECLIENT,"
            sSQL = sSQL & "HABAFF.HABAFFAIRE.NOMCLIENT,HABAFF.HABAFFAIRE.PRENOMCLIENT,HABAFF.HABAFFAIRE.DATNAISCLIENT,HABAFF.HABAFFAIRE.ANNEEPROPRIO,HABAFF.HABAFFAIRE.ACHETEURCAMIF,"
            sSQL = sSQL & "HABAFF.HABTYPDOMICIL.LIBELLE,HABAFF.HABAFFAIRE.RESIDENCE,HABAFF.HABAFFAIRE.HABITATION,HABAPP.HABMEDIA.LIBELLE AS LI,HABAFF.HABORIGINE.LIBELLE AS LIB,"
            ' Date_Creation takes the creation date for affaires created on or before @TheDate,
            ' and the feasibility date for later ones.
            sSQL = sSQL & "CASE WHEN HABAFF.HABAFFAIRE.DATCREAT<=to_date(''' + @TheDate + ''', ''DD/MM/YYYY'') THEN HABAFF.HABAFFAIRE.DATCREAT ELSE HABAFF.HABAFFAIRE.DATFAISABILITE END AS D ,"
            sSQL = sSQL & "HABAFF.HABCODSUPPORT.CODSUPPORT_ID, HABAFF.HABCODSUPPORT.LIBELLE AS LIB0, HABAFF.HABDELAI.LIBELLE AS LIB1, HABDELAI_1.LIBELLE as LIB2,"
            sSQL = sSQL & "HABAFF.HABBUDGETINIT.LIBELLE AS LIB3, HABAFF.HABAFFAIRE.POSSEDEPLAN, HABAFF.HABAFFAIRE.PLANPARPRO, HABAFF.HABAFFAIRE.CONSULTCONCUR,"
            sSQL = sSQL & "HABAFF.HABAFFAIRE.BESOINFINAN, HABAFF.HABTYPGUIDENV.LIBELLE AS LIB4, HABAFF.HABAFFAIRE.REPRISE , HABAFF.HABCODSUPPORT.CODAPPEL, HABAFF.HABAFFAIRE.TYPE_GESTION, HABAFF.HABAFFAIRE.TYPEETUDE "
            sSQL = sSQL & "FROM HABAFF.HABAFFAIRE,HABAFF.HABTYPDOMICIL,HABAPP.HABMEDIA,HABAFF.HABORIGINE,HABAFF.HABBUDGETINIT,HABAFF.HABTYPGUIDENV,HABAFF.HABDELAI,"
            ' The Oracle (+) outer joins keep every affaire even when a lookup row is missing;
            ' those lookup columns then come back NULL.
            sSQL = sSQL & "HABAFF.HABDELAI HABDELAI_1,HABAFF.HABCODSUPPORT,HABAFF.HABADRCHANTIER WHERE HABAFF.HABAFFAIRE.TYPDOMICIL_ID = HABAFF.HABTYPDOMICIL.TYPDOMICIL_ID (+) "
            sSQL = sSQL & "AND HABAFF.HABAFFAIRE.MEDIA_ID = HABAPP.HABMEDIA.MEDIA_ID (+) AND HABAFF.HABAFFAIRE.ORIGINE_ID = HABAFF.HABORIGINE.ORIGINE_ID (+) "
            sSQL = sSQL & "AND HABAFF.HABAFFAIRE.BUDGETINIT_ID = HABAFF.HABBUDGETINIT.BUDGETINIT_ID (+) AND HABAFF.HABAFFAIRE.TYPGUIDENV_ID = HABAFF.HABTYPGUIDENV.TYPGUIDENV_ID (+) "
            sSQL = sSQL & "AND HABAFF.HABAFFAIRE.DELAIDEBTRAV = HABAFF.HABDELAI.DELAI_ID (+) AND HABAFF.HABAFFAIRE.DELAIFINTRAV = HABDELAI_1.DELAI_ID (+) "
            sSQL = sSQL & "AND HABAFF.HABAFFAIRE.CODSUPPORT_ID = HABAFF.HABCODSUPPORT.CODSUPPORT_ID (+) AND HABAFF.HABAFFAIRE.ADRCHANTIER_ID = HABAFF.HABADRCHANTIER.ADRCHANTIER_ID (+)' "
            ' This SET reads the previous @MyString, doubles its quotes to embed it in OPENQUERY,
            ' and overwrites it with the INSERT that EXEC then runs. The INSERT relies on SELECT *
            ' order, so the Oracle column list must stay aligned with this column list.
            sSQL = sSQL & "set @MyString =  N' INSERT INTO Affaire_Mercatique ( Num_Affaire, Adresse_Chantier, CP_Chantier, Ville_Chantier, CP_Client, Ville_Client, Civilite_Client, Nom_Client, Prenom_Client, Date_Naissance_Client, Annee_Proprietaire, "
            sSQL = sSQL & "Acheteur_Torvevan, Mode_Occupation, Residence, Habitation, Media, Origine, Date_Creation, Code_Support,Libelle_Code_Support, Delais_Debut_Travaux, Delais_Fin_Travaux, Budget_Initial, Possede_Plan, Plan_Realise_Par_Pro, "
            sSQL = sSQL & "Consult_Concurrence, Besoin_Financement, Guide_Envoye, Reprise, CodeAppel,Type_Gestion, TYPE_ETUDE ) SELECT * FROM OPENQUERY(SS_TELRIRIA,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            sSQL = sSQL & " EXEC (@MyString)"

            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)

            RaiseEvent Send_Message("Affaire Mercatique : Données récupèrées")

            ' Residence and Habitation arrive as the codes '1' and '2'; any other value is left
            ' unchanged by these four updates.
            sSQL = "UPDATE Affaire_Mercatique SET Residence='Principale' WHERE Residence='1'"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs 1/5")

            sSQL = "UPDATE Affaire_Mercatique SET Residence='Secondaire' WHERE Residence='2'"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs 2/5")

            sSQL = "UPDATE Affaire_Mercatique SET Habitation='Maison' WHERE Habitation='1'"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs 3/5")

            sSQL = "UPDATE Affaire_Mercatique SET Habitation='Appartement' WHERE Habitation='2'"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs 4/5")

            'rajout de l'age client - modif du 20/05/2009
            sSQL = "UPDATE Affaire_Mercatique SET Age_Client=YEAR(SYSDATETIMEOFFSET())-YEAR(Date_Naissance_Client)"
            ' Age is only the difference of calendar years, so a client whose birthday is still to
            ' come this year is counted one year older. A NULL birth date leaves Age_Client NULL.
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs 5/5")

            ' The Est_Societaire updates below join Temp_Ref_Client and depend on it being present
            ' after this call.
            Ref_Client()

            'Modification du 02/02/2016
            'Récupération du champ Est_Societaire
            'Pour le type étude Service
            sSQL = "UPDATE m "
            ' Affaires found in Affaire_Service take the PP_Societaire value of their client;
            ' affaires with no match keep NULL.
            sSQL = sSQL & " SET m.Est_Societaire = t.PP_Societaire "
            sSQL = sSQL & " FROM Affaire_Mercatique AS m INNER JOIN Affaire_Service As a ON m.Num_Affaire = a.Num_Affaire_Service "
            sSQL = sSQL & " INNER JOIN Temp_Ref_Client As t ON a.Num_Client = t.PP_Num_Client_Interne "
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs Est_Societaire 1/2")

            'Pour le type étude Travaux
            sSQL = "UPDATE m "
            ' This update runs second, so an affaire present in both Affaire_Service and
            ' Affaire_Travaux ends up with the Travaux client's value.
            sSQL = sSQL & " SET m.Est_Societaire = t.PP_Societaire "
            sSQL = sSQL & " FROM Affaire_Mercatique AS m INNER JOIN Affaire_Travaux As a ON m.Num_Affaire = a.Num_Affaire_Travaux "
            sSQL = sSQL & " INNER JOIN Temp_Ref_Client As  t ON a.Num_Client = t.PP_Num_Client_Interne"
            Me.Init._CON_SQLSERVER_.Requete_Modifier(sSQL)
            RaiseEvent Statut_Actu("Affaire_Mercatique : Modif Champs Est_Societaire 2/2")
            'Fin modif du 02/02/2016

            RaiseEvent Send_Message("Affaire Mercatique : Données modifiées")

            Main_Affaire_Mercatique = True
        Catch ex As Exception
            ' Errors are reported both to listeners and to the log; steps already executed are not
            ' rolled back here.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_Affaire_Mercatique:" & ex.Message, Me.Init._LOG_FILE_, 1048576)
            Main_Affaire_Mercatique = False
        End Try
    End Function

#End Region
End Class
