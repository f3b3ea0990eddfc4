Imports System.IO
Imports System.Linq
Imports Mono.Data.Sqlite
Imports Export_Sage_Date

''' <summary>
''' xUnit builds a new instance for each test, so each test gets a fresh folder, database and log.
''' The constructor also changes the process's current folder.
''' </summary>
Public Class Axe2_Tests

    Private ReadOnly Log As String

    ''' <summary>
    ''' The program's fixed paths C:\Bases\... land under a folder "C:" of the working folder: a
    ''' folder of the test's own, holding BDD_Compta and the log.
    ''' </summary>
    Public Sub New()
        Dim Dossier As String = Path.Combine(Path.GetTempPath(), "axe2_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Dossier, "C:", "Bases", "Sage_SAV"))
        Environment.CurrentDirectory = Dossier
        Log = Path.Combine(Dossier, "C:", "Bases", "Sage_SAV", "Export_Sage_Date.log")
        File.WriteAllText(Log, "")
        Using Cn As New SqliteConnection("Data Source=" & Path.Combine(Dossier, "C:", "Bases", "BDD_Compta.mdb"))
            Cn.Open()
            ' After the schema come four affairs: A1 complete, A2 with no region, A3 with a region
            ' and a type the tables don't list, and A4 with no type.
            Using Cmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BDD_Compta.sql")) &
                                           "INSERT INTO Compta_Affaire (Num_Affaire, Num_Region, Type_Travaux_Habitat, RefOpe) VALUES ('A1', '3', 'Rénovation', 'OP1');" &
                                           "INSERT INTO Compta_Affaire (Num_Affaire, Num_Region, Type_Travaux_Habitat, RefOpe) VALUES ('A2', NULL, 'CMI', 'OP2');" &
                                           "INSERT INTO Compta_Affaire (Num_Affaire, Num_Region, Type_Travaux_Habitat, RefOpe) VALUES ('A3', '12', 'Piscine', 'OP3');" &
                                           "INSERT INTO Compta_Affaire (Num_Affaire, Num_Region, Type_Travaux_Habitat, RefOpe) VALUES ('A4', '3', NULL, 'OP4')", Cn)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Refills the code tables that the axis line is built from.
        Parametres.Init_Param()
    End Sub

    <Fact>
    Public Sub Une_affaire_donne_region_type_chantier_et_RefOpe()
        Assert.Equal("R3;RENO;A1;OP1", Fonctions.Recuperer_Axe2("A1"))
    End Sub

    <Fact>
    Public Sub Une_affaire_sans_region_garde_le_premier_champ_vide_et_le_journalise()
        ' The first message creates the log.
        File.Delete(Log)
        Assert.Equal(";CMI_;A2;OP2", Fonctions.Recuperer_Axe2("A2"))
        Assert.Contains("Région absente sur le chantier A2", File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub Un_log_de_plus_de_1_Mo_ne_garde_que_ses_dernieres_lignes_entieres_et_le_message()
        ' A few long lines: the loop cuts one line a pass.
        Dim Ligne As New String("x"c, 39999)
        ' 30 lines of 40 000 characters, each with its LF, make 1 200 000 characters, above 1 048
        ' 576.
        File.WriteAllText(Log, String.Concat(Enumerable.Repeat(Ligne & vbLf, 30)))
        Fonctions.Recuperer_Axe2("A2")
        Dim Texte As String = File.ReadAllText(Log)
        ' 131 072 is the upper bound checked. Three kept lines are 120 000 characters, plus the
        ' message.
        Assert.InRange(Texte.Length, 1, 131072)
        Assert.EndsWith("Région absente sur le chantier A2" & Environment.NewLine, Texte)
        ' The kept text begins at a line end: three whole old lines, then the message.
        Dim Lignes As String() = Texte.Split(CChar(vbLf))
        Assert.Equal(New String() {"", Ligne, Ligne, Ligne}, Lignes.Take(4))
        Assert.Equal(6, Lignes.Length)
    End Sub

    <Fact>
    Public Sub Un_code_inconnu_ou_un_type_absent_laisse_son_champ_vide()
        ' Region "12" and type "Piscine" match no table row.
        Assert.Equal(";;A3;OP3", Fonctions.Recuperer_Axe2("A3"))
        Assert.Equal("R3;;A4;OP4", Fonctions.Recuperer_Axe2("A4"))
    End Sub

    <Fact>
    Public Sub Un_chantier_inconnu_donne_une_ligne_vide()
        Assert.Equal("", Fonctions.Recuperer_Axe2("X9"))
    End Sub

End Class
