/*
 * End-to-end test of Main.Lancer against live SQL Server databases and a mail log file named by
 * the MAIL_LOG environment variable. It seeds Affaire_Travaux in Pilotage, empties
 * Affaire_annulee_ADV2 in Extract_CH, and runs the job. It then checks the copied rows, the CSV
 * next to the assembly and the single mail. A second run must add no rows. Test parallelization is
 * off, so these tests and LogTests, which also sets static Main state, never run at the same time.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;
using Affaire_annuléé_ADV_2;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class LancerTests
{
    const string Serveur = "Server=sql-server.example;User Id=u;Password=p;Database=";

    /// <summary>
    /// Appends the database name to the connection prefix and opens a fresh connection for each
    /// call. Returns the first column of the first row, which callers use for COUNT queries.
    /// </summary>
    static object Executer(string Base, string Sql)
    {
        using (var cn = new SqlConnection(Serveur + Base))
        {
            cn.Open();
            return new SqlCommand(Sql, cn).ExecuteScalar();
        }
    }

    [Fact]
    public void Lancer_copies_the_cancelled_affairs_once_writes_the_csv_and_mails_it()
    {
        Executer("Pilotage", "DELETE FROM Affaire_Travaux; " +
            "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Etat_Affaire, Motif_CCH_Non_Prise_VAT, Necessite_Etude_Faisabilite, Date_Creation) VALUES ('A001', 'Affaire annulée', 'Prix', NULL, '2025-03-01'); " +
            "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Etat_Affaire, Motif_CCH_Non_Prise_VAT, Necessite_Etude_Faisabilite, Date_Creation) VALUES ('A002', 'Affaire annulée', 'Délai', NULL, '2026-01-10'); " +
            "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Etat_Affaire, Motif_CCH_Non_Prise_VAT, Necessite_Etude_Faisabilite, Date_Creation) VALUES ('A003', 'Affaire signée', 'Aucun', NULL, '2026-01-10'); " +
            // Created before 2014: not copied.
            "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Etat_Affaire, Motif_CCH_Non_Prise_VAT, Necessite_Etude_Faisabilite, Date_Creation) VALUES ('A004', 'Affaire annulée', 'Prix', NULL, '2013-06-01');");
        Executer("Extract_CH", "DELETE FROM Affaire_annulee_ADV2");
        string mailLog = Environment.GetEnvironmentVariable("MAIL_LOG");
        long mailAvant = new FileInfo(mailLog).Length;

        Main.Lancer();

        string hier = DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd");
        Assert.Equal(2L, Executer("Extract_CH", "SELECT COUNT(*) FROM Affaire_annulee_ADV2 WHERE Num_Affaire IN ('A001', 'A002') AND Date_annulation = '" + hier + "'"));
        Assert.Equal(2L, Executer("Extract_CH", "SELECT COUNT(*) FROM Affaire_annulee_ADV2"));
        string[] csv = File.ReadAllLines(Path.Combine(Path.GetDirectoryName(typeof(Main).Assembly.Location), "aff_ann.csv"));
        string jour = DateTime.Today.AddDays(-1).ToShortDateString();
        // The header maps to an empty key and sorts first, and the data lines sort by content, so
        // the order the file is written in does not matter.
        Assert.Equal(new[] { "Affaire;Date_annulation;Motif_Ann", "A001;" + jour + ";Prix", "A002;" + jour + ";Délai" }, csv.OrderBy(l => l.StartsWith("Affaire") ? "" : l).ToArray());
        Thread.Sleep(500);
        string mail;
        // ReadWrite sharing lets the log be opened while another process still has it open for
        // writing.
        using (var sr = new StreamReader(new FileStream(mailLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
        {
            sr.BaseStream.Position = mailAvant;
            mail = sr.ReadToEnd();
        }
        // One "MESSAGE FOLLOWS" marker in the new text means exactly one mail was logged.
        Assert.Single(Regex.Matches(mail, "MESSAGE FOLLOWS"));
        Assert.Contains("name=aff_ann.csv", mail);

        // A rerun on the same data must leave the count at 2, so affairs already copied are not
        // inserted again.
        Main.Lancer();
        Assert.Equal(2L, Executer("Extract_CH", "SELECT COUNT(*) FROM Affaire_annulee_ADV2"));
    }
}
