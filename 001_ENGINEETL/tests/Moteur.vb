Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Mono.Data.Sqlite
Imports ENGINE_ETL

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the engine as the window does: a MainApp, its INI, Start_Main_App, and the events.
''' </summary>
Public Class Moteur
    Public ReadOnly Dossier As String = Path.Combine(Path.GetTempPath(), "etl_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Travaux As New List(Of String)
    Private ReadOnly Fini As New ManualResetEvent(False)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Dossier, "oracle"))
        For Each Schema As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "oracle"), "*.sql")
            Oracle(Path.GetFileNameWithoutExtension(Schema), File.ReadAllText(Schema))
        Next
    End Sub

    ''' <summary>Runs SQL on one schema file of the Oracle stand-in.</summary>
    Public Sub Oracle(ByVal Schema As String, ByVal Sql As String)
        Using Cn As New SqliteConnection("Data Source=" & Path.Combine(Dossier, "oracle", Schema & ".db"))
            Cn.Open()
            Using Cmd As New SqliteCommand(Sql, Cn)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The last working day, as Habicopy_Update expects it: Friday on a Monday.</summary>
    Public Shared Function Dernier_Jour_Ouvre() As String
        Return Today.AddDays(If(Today.DayOfWeek = DayOfWeek.Monday, -3, -1)).ToString("yyyy-MM-dd")
    End Function

    Public Sub Lancer(ByVal Min_Update As Integer, ByVal Base_Sortie As String)
        Dim Ini As String = Path.Combine(Dossier, "ENGINE_ETL.ini")
        File.WriteAllText(Ini, "[FICHIERS]" & vbLf & "_LOG_FILE_=" & Path.Combine(Dossier, "etl.log") & vbLf &
            "[DONNEES]" & vbLf & "_CONNECTION_STRING_=Data Source=" & Path.Combine(Dossier, "oracle") & ";User Id=u;Password=p" & vbLf &
            "_CONNECTION_STRING_SORTIE_=Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=" & Base_Sortie & ";User ID=u;Password=p" & vbLf &
            "[PARAMETRES]" & vbLf & "_MIN_UPDATE_HABICOPY_=" & Min_Update & vbLf)
        Dim Engine As New MainApp()
        Engine.Init._INI_FILE_ = Ini
        AddHandler Engine.Send_Message, Sub(M) Messages.Add(M)
        AddHandler Engine.Work, Sub(M) Travaux.Add(M)
        ' RaiseEvent evaluates its argument, the load itself, only when the event has a handler.
        AddHandler Engine.One_Work_Done, Sub(M) Travaux.Add(M)
        AddHandler Engine.Fin_Thread, Sub(N) Fini.Set()
        Engine.Start_Main_App()
        Assert.True(Fini.WaitOne(TimeSpan.FromMinutes(10)), "Fin_Thread")
    End Sub
End Class

Public Class Habicopy_Tests

    Private Shared ReadOnly Controles As String() = {"Analysing_Date_Creation_Appels : OK", "Analysing_Date_Creation_Affaires_Travaux : OK", "Analysing_Date_Creation_Contrats : OK", "Analysing_Date_Creation_Factures_Clients : OK", "Analysing_Date_Creation_Factures_Partenaires : OK"}

    <Fact>
    Public Sub Les_cinq_tables_a_jour_passent_le_controle()
        Dim M As New Moteur()
        Dim Jour As String = Moteur.Dernier_Jour_Ouvre()
        M.Oracle("HABAPP", "INSERT INTO HABAPPEL VALUES ('" & Jour & "')")
        M.Oracle("HABAFF", "INSERT INTO HABAFFAIRE VALUES ('" & Jour & "'); INSERT INTO HABAVENANT VALUES ('" & Jour & "')")
        M.Oracle("HABFACC", "INSERT INTO HABFACTURECLIENTS VALUES ('" & Jour & "')")
        M.Oracle("HABFACF", "INSERT INTO HABFACTUREFOURS VALUES ('2020-01-01'); INSERT INTO HABFACTUREFOURS VALUES ('" & Jour & "')")

        M.Lancer(5, "ETL_Test")

        Assert.Equal("Connexion Oracle OK", M.Messages(0))
        Assert.Equal(Controles, M.Messages.Skip(1).Take(5).ToArray())
        Assert.Contains("Connexion SQLServer OK", M.Messages)
    End Sub

    <Fact>
    Public Sub Trois_tables_en_retard_sous_le_minimum_arretent_le_chargement()
        Dim M As New Moteur()
        Dim Jour As String = Moteur.Dernier_Jour_Ouvre()
        Dim Ancien As String = Today.AddDays(-10).ToString("yyyy-MM-dd")
        M.Oracle("HABAPP", "INSERT INTO HABAPPEL VALUES ('" & Jour & "')")
        M.Oracle("HABAFF", "INSERT INTO HABAFFAIRE VALUES ('" & Ancien & "'); INSERT INTO HABCONTRAT VALUES ('" & Ancien & "')")
        M.Oracle("HABFACC", "INSERT INTO HABFACTURECLIENTS VALUES ('" & Jour & "')")
        M.Oracle("HABFACF", "INSERT INTO HABFACTUREFOURS VALUES ('" & Ancien & "')")

        M.Lancer(4, "ETL_Test")

        Assert.Equal({"Connexion Oracle OK", Controles(0), Controles(3)}, M.Messages.ToArray())
        Assert.Empty(M.Travaux)
    End Sub

End Class
