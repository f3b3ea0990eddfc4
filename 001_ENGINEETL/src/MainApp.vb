' Checks that several Oracle source tables already hold rows created on the previous working day,
' and counts how many of them do. The count is compared with a configured minimum to decide
' whether the data is fresh enough. Helper methods open and close the Oracle and SQL Server
' connections kept on the shared Init object, run an external batch file and wait for it, and
' double apostrophes for SQL text. Connexion_Oracle must run before any query method, because they
' all read through Init._CON_ORACLE_. Habicopy_Update must set Date_Systeme before the Analysing
' functions read it. Errors are logged through FCT_GENE.Afficher_Erreur and turned into a False
' result instead of being rethrown.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports ETL_FCT_GENE

Partial Public Class MainApp
#Region "Variables et Events"

#Region "Variables"
    ''' <summary>
    ''' Shared query buffer; every query method overwrites it completely before calling
    ''' Requete_Lire, so no value carries over between methods.
    ''' </summary>
    Dim ChaineSQL As String

    ''' <summary>
    ''' Today's date with no time part, written only by Habicopy_Update. If an Analysing function
    ''' runs before that, it compares against the default Date value instead of today.
    ''' </summary>
    Dim Date_Systeme As Date

    ''' <summary>
    ''' Shared configuration and connection holder: log file path, minimum pass count, batch path,
    ''' connection strings and the open Oracle and SQL Server connections.
    ''' </summary>
    Public Init As New InitApp

#End Region
#Region "Evènements"
#End Region
#End Region
#Region "Constructeur / Destructeur"
#End Region
#Region "Methodes privée"

    ''' <summary>
    ''' Runs the five freshness checks in a fixed order and counts how many pass. No check stops the
    ''' others. Each one catches its own errors, so a failing table only lowers the count. For
    ''' example, with a minimum of 4, one stale table still gives True, while two stale tables give
    ''' False.
    ''' </summary>
    Private Function Habicopy_Update() As Boolean
        Try
            Dim flg_update = 0

            ' Formatting to "dd/MM/yyyy" and converting back drops the time of day. The round trip
            ' relies on CDate reading that text with the current culture, day first.
            Date_Systeme = CDate(Format(Now, "dd/MM/yyyy"))

            If Analysing_Date_Creation_Appels() = True Then
                flg_update = flg_update + 1
                RaiseEvent Send_Message("Analysing_Date_Creation_Appels : OK")
            End If

            If Analysing_Date_Creation_Affaires_Travaux() = True Then
                flg_update = flg_update + 1
                RaiseEvent Send_Message("Analysing_Date_Creation_Affaires_Travaux : OK")
            End If

            If Analysing_Date_Creation_Contrats() = True Then
                flg_update = flg_update + 1
                RaiseEvent Send_Message("Analysing_Date_Creation_Contrats : OK")
            End If

            If Analysing_Date_Creation_Factures_Clients() = True Then
                flg_update = flg_update + 1
                RaiseEvent Send_Message("Analysing_Date_Creation_Factures_Clients : OK")
            End If

            If Analysing_Date_Creation_Factures_Partenaires() = True Then
                flg_update = flg_update + 1
                RaiseEvent Send_Message("Analysing_Date_Creation_Factures_Partenaires : OK")
            End If

            ' The pass count ranges from 0 to 5, so a minimum above 5 can never be met, and a
            ' minimum of 0 or less always returns True.
            If flg_update >= Init._MIN_UPDATE_HABICOPY_ Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Reached only by errors outside the individual checks, such as the date conversion
            ' above. The run is then treated as not updated.
            FCT_GENE.Afficher_Erreur("HABICOPY_UPDATE:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the most recent call date and compares it with the expected previous working day. It
    ''' returns True when the date matches or is later, and False when it is older or the query
    ''' fails. The other four Analysing functions use the same decision rules on their own tables.
    ''' </summary>
    Private Function Analysing_Date_Creation_Appels() As Boolean
        Try
            Dim flg = False

            ChaineSQL = "SELECT DISTINCT " & _
              "HABAPP.HABAPPEL.DATAPPEL " & _
              "FROM " & _
              "HABAPP.HABAPPEL " & _
              "ORDER BY " & _
              "HABAPP.HABAPPEL.DATAPPEL DESC"

            ' If Requete_Lire returns False, flg stays False, so a failed query counts as stale
            ' data.
            If Init._CON_ORACLE_.Requete_Lire(ChaineSQL) = True Then

                ' Because of DISTINCT and the descending ORDER BY, the first row holds the latest
                ' date in the table. Only that row is examined.
                Init._CON_ORACLE_.Oreader.Read()

                ' With Sunday as the first day, Weekday returns 1 for Sunday and 2 for Monday. On
                ' a Monday, AddDays(-3) lands on the Friday. On any other day, AddDays(-1) gives
                ' the day before, so on a Sunday the expected day is Saturday.
                Dim jDay As Integer = Weekday(Date_Systeme, FirstDayOfWeek.Sunday)
                If jDay = 2 Then ' si le jour en cours est lundi
                    ' The equality test compares day-first strings, which ignores any time stored
                    ' in the column. The ordering test below uses year-first strings, because
                    ' those compare character by character in calendar order. Day-first strings
                    ' would rank the 31st of one month above the 1st of the next.
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATAPPEL"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-3), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATAPPEL"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-3), "yyyyMMdd") Then
                        flg = False
                    Else
                        ' Anything after the expected day, such as today or a future date, still
                        ' counts as fresh, but it is logged as a post-dated record.
                        flg = True
                        FCT_GENE.Afficher_Erreur("Appel post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                Else
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATAPPEL"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-1), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATAPPEL"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-1), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Appel post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                End If
            End If

            Return flg
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Analysing_Date_Creation_Appels:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same decision as for calls, applied to the latest DATCREAT in the business table.
    ''' </summary>
    Private Function Analysing_Date_Creation_Affaires_Travaux() As Boolean
        Try
            Dim flg = False

            ChaineSQL = "SELECT DISTINCT " & _
               "HABAFF.HABAFFAIRE.DATCREAT " & _
               "FROM " & _
               "HABAFF.HABAFFAIRE " & _
               "ORDER BY " & _
               "HABAFF.HABAFFAIRE.DATCREAT DESC"
            If Init._CON_ORACLE_.Requete_Lire(ChaineSQL) = True Then

                Init._CON_ORACLE_.Oreader.Read()

                ' The Monday rule again: the expected date is three days back on Mondays and one
                ' day back otherwise.
                Dim jDay As Integer = Weekday(Date_Systeme, FirstDayOfWeek.Sunday)
                If jDay = 2 Then ' si le jour en cours est lundi
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATCREAT"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-3), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATCREAT"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-3), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Affaire travaux post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                Else
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATCREAT"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-1), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATCREAT"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-1), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Affaire travaux post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                End If
            End If

            Return flg
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Analysing_Date_Creation_Affaires_Travaux:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same decision applied to the latest DATECREATION of the customer invoice table.
    ''' </summary>
    Private Function Analysing_Date_Creation_Factures_Clients() As Boolean
        Try
            Dim flg = False

            ChaineSQL = "SELECT DISTINCT " & _
               "HABFACC.HABFACTURECLIENTS.DATECREATION " & _
               "FROM " & _
               "HABFACC.HABFACTURECLIENTS " & _
               "ORDER BY " & _
               "HABFACC.HABFACTURECLIENTS.DATECREATION DESC"

            If Init._CON_ORACLE_.Requete_Lire(ChaineSQL) = True Then

                Init._CON_ORACLE_.Oreader.Read()

                ' Uses the same year-first ordering comparison as the other checks. An older
                ' latest date gives False, and a later date gives True with a log entry.
                Dim jDay As Integer = Weekday(Date_Systeme, FirstDayOfWeek.Sunday)
                If jDay = 2 Then ' si le jour en cours est lundi
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-3), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-3), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Facture clients post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                Else
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-1), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-1), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Facture clients post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                End If
            End If

            Return flg
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Analysing_Date_Creation_Factures_Clients:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same decision applied to the latest DATECREATION of the partner invoice table.
    ''' </summary>
    Private Function Analysing_Date_Creation_Factures_Partenaires() As Boolean
        Try
            Dim flg = False

            ChaineSQL = "SELECT DISTINCT " & _
               "HABFACF.HABFACTUREFOURS.DATECREATION " & _
               "FROM " & _
               "HABFACF.HABFACTUREFOURS " & _
               "ORDER BY " & _
               "HABFACF.HABFACTUREFOURS.DATECREATION DESC"

            If Init._CON_ORACLE_.Requete_Lire(ChaineSQL) = True Then

                Init._CON_ORACLE_.Oreader.Read()

                ' As in the other checks, the Monday test decides between the three-day and
                ' one-day offsets.
                Dim jDay As Integer = Weekday(Date_Systeme, FirstDayOfWeek.Sunday)
                If jDay = 2 Then ' si le jour en cours est lundi
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-3), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-3), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Facture Partenaires post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                Else
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-1), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATECREATION"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-1), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Facture Partenaires post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                End If
            End If

            Return flg
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Analysing_Date_Creation_Factures_Partenaires:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Contracts and amendments are checked together. The newest creation date across both tables
    ''' decides the result, so recent rows in either table are enough.
    ''' </summary>
    Private Function Analysing_Date_Creation_Contrats() As Boolean
        Try
            Dim flg = False

            ' The UNION sits in a subquery so that the outer ORDER BY sorts the merged dates by
            ' the shared column name DATCREATION. UNION also removes dates that appear in both
            ' tables.
            ChaineSQL = "SELECT DATCREATION FROM ("

            ChaineSQL = ChaineSQL & " SELECT DISTINCT " & _
                "HABAFF.HABCONTRAT.DATCREATION " & _
                " FROM " & _
                "HABAFF.HABCONTRAT "

            ChaineSQL = ChaineSQL & " UNION "

            ChaineSQL = ChaineSQL & " SELECT DISTINCT " & _
                "HABAFF.HABAVENANT.DATCREATION " & _
                " FROM " & _
                "HABAFF.HABAVENANT "

            ChaineSQL = ChaineSQL & " )"

            ChaineSQL = ChaineSQL & " ORDER BY DATCREATION DESC"

            If Init._CON_ORACLE_.Requete_Lire(ChaineSQL) = True Then

                ' The first row is the latest date from either table, and it is read under the
                ' column name DATCREATION given by the first SELECT.
                Init._CON_ORACLE_.Oreader.Read()

                Dim jDay As Integer = Weekday(Date_Systeme, FirstDayOfWeek.Sunday)
                If jDay = 2 Then
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATCREATION"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-3), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATCREATION"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-3), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Contrat post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                Else
                    If Format(Init._CON_ORACLE_.Oreader.Item("DATCREATION"), "dd/MM/yyyy") = Format(Date_Systeme.AddDays(-1), "dd/MM/yyyy") Then
                        flg = True
                    ElseIf Format(Init._CON_ORACLE_.Oreader.Item("DATCREATION"), "yyyyMMdd") < Format(Date_Systeme.AddDays(-1), "yyyyMMdd") Then
                        flg = False
                    Else
                        flg = True
                        FCT_GENE.Afficher_Erreur("Contrat post daté trouvé", Init._LOG_FILE_, 1048576)
                    End If
                End If

            End If

            Return flg
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Analysing_Date_Creation_Contrats:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    Private Function Habicopy_Update_NB() As Boolean

    End Function

    ''' <summary>
    ''' Queries structures whose Num_Structure has no row in Moach. The warning depends only on the
    ''' Boolean returned by Requete_Lire; no rows are read here, and nothing is returned to the
    ''' caller.
    ''' </summary>
    Private Sub Test_StructureCCH()
        Try
            ChaineSQL = "SELECT StructureCCH.Num_Structure, StructureCCH.Raison_Sociale "
            ChaineSQL = ChaineSQL & "FROM StructureCCH LEFT JOIN Moach ON StructureCCH.Num_Structure = Moach.Num_Structure "
            ChaineSQL = ChaineSQL & "WHERE (((StructureCCH.Num_Structure) Not In (select Num_Structure from Moach)));"

            If Init._CON_ORACLE_.Requete_Lire(ChaineSQL) = True Then
                FCT_GENE.Afficher_Erreur("Au moins une structure n'a pas de moach", Init._LOG_FILE_, 1048576)
            End If

        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Test_StructureCCH:" & ex.Message, Init._LOG_FILE_, 1048576)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the configured batch file and blocks the calling thread until it exits. The exit code
    ''' is not read, so the result is True whenever the process starts and finishes without an
    ''' exception.
    ''' </summary>
    Private Function Transfert_Access() As Boolean
        Try
            RaiseEvent Send_Message("Execution Process encours")
            Dim myprocess As New System.Diagnostics.Process
            With myprocess
                .StartInfo.FileName = Init._BAT_TRANSFERT_ACCESS_
                .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            End With

            ' WaitForExit comes before Close so that the success message is only raised after the
            ' batch has finished.
            myprocess.Start()
            myprocess.WaitForExit()

            myprocess.Close()

            RaiseEvent Send_Message("Transfert vers BDD_Pilotage OK")
            Return True
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Transfert_Access:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces any existing SQL Server object with a new one opened on the output connection
    ''' string. If opening throws, the new, unopened object stays in Init._CON_SQLSERVER_ and False
    ''' is returned.
    ''' </summary>
    Private Function Connexion_SQLServer() As Boolean
        Try
            Init._CON_SQLSERVER_ = New DBSQLServer
            Init._CON_SQLSERVER_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)
            Return True
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Connexion_SQLServer:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection and then clears the reference. A second call finds Nothing, which
    ''' raises a NullReferenceException that is logged and returned as False.
    ''' </summary>
    Private Function Deconnexion_SQLServer() As Boolean
        Try
            Init._CON_SQLSERVER_.Fermer_Base()
            Init._CON_SQLSERVER_ = Nothing
            Return True
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Deconnexion_SQLServer:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the Oracle connection that every query method in this class reads through. It must
    ''' succeed before Habicopy_Update or Test_StructureCCH is called.
    ''' </summary>
    Private Function Connexion_Oracle() As Boolean
        Try
            Init._CON_ORACLE_ = New DBOracle
            Init._CON_ORACLE_.Ouvrir_Base(Init._CONNECTION_STRING_)
            Return True
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Connexion_Oracle:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the SQL Server disconnect: closes first, then sets the reference to Nothing.
    ''' Calling it without an open connection returns False after logging.
    ''' </summary>
    Private Function Deconnexion_Oracle() As Boolean
        Try
            Init._CON_ORACLE_.Fermer_Base()
            Init._CON_ORACLE_ = Nothing
            Return True
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Deconnexion_Oracle:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can be placed inside a quoted SQL literal. For
    ''' example, "l'eau" has one quote, so the loop runs once: Left = "l'", Right = "eau", Hold =
    ''' "l''", and the result is "l''eau". Text without quotes, including an empty string, is
    ''' returned unchanged.
    ''' </summary>
    Private Function Apostrophe(ByVal Chaine As String) As String
        Try
            Dim x As Integer = 0
            Dim Pos As Integer
            Dim LeftChaine As String
            Dim RightChaine As String
            Dim HoldChaine As String

            HoldChaine = ""
            RightChaine = ""
            Pos = InStr(Chaine, "'")

            If Pos <> 0 Then
                ' The loop count equals the number of apostrophes: the length minus the length
                ' after removing them. Each pass consumes exactly one apostrophe from the front of
                ' Chaine.
                For x = 1 To Len(Chaine) - Len(Replace(Chaine, "'", "", , , CompareMethod.Text))
                    Pos = InStr(Chaine, "'")
                    LeftChaine = Mid(Chaine, 1, Pos)
                    RightChaine = Mid(Chaine, Pos + 1, Len(Chaine))
                    ' LeftChaine already ends with the apostrophe found, so appending one more
                    ' gives the doubled quote.
                    HoldChaine = HoldChaine & LeftChaine & "'"
                    Chaine = RightChaine
                Next
                ' After the last pass, RightChaine holds the text following the final apostrophe,
                ' which still has to be appended.
                Apostrophe = HoldChaine & RightChaine
            Else
                Apostrophe = Chaine
            End If
        Catch ex As Exception
            FCT_GENE.Afficher_Erreur("Apostrophe:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return Chaine
        End Try
    End Function

#End Region

#Region "Propriétés"
    Public _threadCalculs1 As System.Threading.Thread
    Public _threadCalculs2 As System.Threading.Thread
    Public FLG_ERR As Boolean = False
#End Region
End Class
