/*
 * Copies cancelled works affairs from the Pilotage database into the Extract_CH table
 * Affaire_annulee_ADV2, then exports the last week of that table to a semicolon-separated file and
 * mails it. Lancer drives the whole run in a fixed order: insert, close both connections,
 * Creer_csv, then Envoie_csv. Creer_csv sets the shared FCsv path that Envoie_csv attaches. The
 * shared connectE field is reopened by Creer_csv after Lancer closes it. Every step reports
 * through Message_Log, which appends timestamped lines to a log file beside the executable and
 * trims that file when it grows too large.
 */
using System;
using System.Linq;
using System.Reflection;
using System.IO;
using System.Data.SqlClient;
using System.Net.Mail;
using System.Net;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Affaire_annuléé_ADV_2
{
    internal static class Main
    {

        #region Déclaration

        /// <summary>
        /// Both connection strings point at the same server, which lets the Pilotage query refer to
        /// Extract_CH.dbo by its three-part name.
        /// </summary>
        const string CSExtract = "Server=sql-server.example;Database=Extract_CH;User Id=<user>;Password=<password>;";
        const string CSPilotage = "Server=sql-server.example;Database=Pilotage;User Id=<user>;Password=<password>;";
        const string Etat_Annule = "Affaire annulée";
        public static SqlConnection connectE;
        public static SqlConnection connectP;
        public static string Flog;
        public static string FCsv;

        #endregion

        #region Méthodes

        [STAThread]
        public static void Lancer()
        {
            try
            {
                //Recherche du fichier LOG - initialisation
                string ApplicationDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
                // CodeBase is a URI, so the directory comes back as "file:..." and the prefix is
                // stripped to get a file path.
                ApplicationDirectory = ApplicationDirectory.Replace("file:", "");
                // Flog must be set before the first Message_Log call, since every log write uses
                // this path.
                Flog = ApplicationDirectory + "\\aff_ann_2.log";

                //Initialise SqlCommand pour les requêtes
                Main.Message_Log("-------------------------------------------------------------");
                Main.Message_Log("Initialisation");
                Main.connectE = new SqlConnection();
                Main.connectE.ConnectionString = CSExtract;
                Main.connectE.Open();
                Main.Message_Log("Connexion Extract_CH : " + Main.connectE.State.ToString());
                Main.connectP = new SqlConnection();
                Main.connectP.ConnectionString = CSPilotage;
                Main.connectP.Open();
                Main.Message_Log("Connexion Pilotage : " + Main.connectP.State.ToString());
                SqlCommand cmdSqlExtract;
                SqlCommand cmdSqlPilotage;
                cmdSqlExtract = Main.connectE.CreateCommand();
                cmdSqlPilotage = Main.connectP.CreateCommand();
                DateTime DateJour;
                int NbRecord = 0;
                // DateJour is midnight yesterday. A run on 15 March stamps every inserted row with
                // 14 March as its cancellation date.
                DateJour = DateAndTime.DateAdd(DateInterval.Day, -1, DateAndTime.Now.Date).Date;
                cmdSqlPilotage.CommandText = "SELECT Num_Affaire_Travaux, Etat_Affaire, Motif_CCH_Non_Prise_VAT FROM Pilotage.dbo.Affaire_Travaux ";
                cmdSqlPilotage.CommandText += " WHERE Necessite_Etude_Faisabilite Is NULL AND Etat_Affaire =";
                // The NOT IN subquery skips affairs already copied, so running again on the same
                // day adds no duplicates. '01/01/2014' reads the same whether the server expects
                // day or month first.
                cmdSqlPilotage.CommandText += "'" + Etat_Annule + "' AND Date_Creation>='01/01/2014' AND Num_Affaire_Travaux NOT IN (SELECT Num_Affaire FROM Extract_CH.dbo.Affaire_annulee_ADV2);";

                // The reader stays open on connectP while the inserts run on connectE, so each
                // insert gets a connection that is not busy with an open reader.
                SqlDataReader sqlReader = cmdSqlPilotage.ExecuteReader();
                Main.Message_Log("Requete Pilotage : " + cmdSqlPilotage.CommandText);
                while (sqlReader.Read() == true)
                {

                    cmdSqlExtract.CommandText = "INSERT INTO Affaire_annulee_ADV2 (Num_Affaire, Motif_Ann, Date_annulation) ";
                    cmdSqlExtract.CommandText += " values(@Num_Affaire, @Motif_Ann, @Date_annulation);";
                    // Parameters are cleared on each row because the same command object is reused
                    // for every insert.
                    cmdSqlExtract.Parameters.Clear();
                    cmdSqlExtract.Parameters.AddWithValue("@Num_Affaire", sqlReader["Num_Affaire_Travaux"].ToString());
                    cmdSqlExtract.Parameters.AddWithValue("@Motif_Ann", sqlReader["Motif_CCH_Non_Prise_VAT"].ToString());
                    // The date is sent as text in the current culture's short date format, and the
                    // server converts it back to a date.
                    cmdSqlExtract.Parameters.AddWithValue("@Date_annulation", Strings.FormatDateTime(DateJour, DateFormat.ShortDate));
                    NbRecord = cmdSqlExtract.ExecuteNonQuery();
                }
                sqlReader.Close();
                cmdSqlExtract.Dispose(); cmdSqlExtract = null;
                cmdSqlPilotage.Dispose(); cmdSqlPilotage = null;
                // Creer_csv opens its own Extract_CH connection.
                Main.connectP.Close();
                Main.connectE.Close();
                // Both methods catch their own exceptions. Envoie_csv still runs after a failed
                // export and then logs its own error.
                Creer_csv();
                Envoie_csv();
            }
            catch (Exception ex)
            {
                // Any failure in the run, including a failed connection, is only logged. No row is
                // rolled back.
                Main.Message_Log("Main : " + ex.Message);
            }
        }


        /// <summary>
        /// Each message gets a timestamp prefix from Ajouter_Ligne_Fichier. A failure while logging
        /// shows a message box, so it cannot itself be logged.
        /// </summary>
        public static void Message_Log(string Mon_Text)
        {
            try
            {
                if (ExistFile(Flog))
                {
                    // The limit of 10,000,000 is compared with the character count of the whole
                    // log, and trimming happens only above it.
                    Vider_Log(Flog, DateAndTime.Now.ToString() + " : " + Mon_Text, 10 * 1000 * 1000);
                }
                Ajouter_Ligne_Fichier(Flog, Mon_Text, true);
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Message_Log : " + ex.Message, MsgBoxStyle.OkOnly, null);

            }
        }

        public static void Ajouter_Ligne_Fichier(string Nom_Fichier, string Texte, bool Add_Date = true)
        {
            FileStream myLogFile;
            StreamWriter sw;

            try
            {
                // OpenOrCreate does not truncate the file, and moving Position to Length before
                // anything is written makes each call append. Opening and closing the file on
                // every call writes each line to disk straight away.
                myLogFile = new FileStream(Nom_Fichier, FileMode.OpenOrCreate, FileAccess.Write);
                sw = new StreamWriter(myLogFile);
                myLogFile.Position = myLogFile.Length;
                if (Add_Date)
                {
                    sw.WriteLine(DateAndTime.Now.ToString() + " : " + Texte);
                }
                else
                {
                    sw.WriteLine(Texte);
                }
                sw.Dispose(); sw.Close(); sw = null;
                myLogFile.Dispose(); myLogFile.Close(); myLogFile = null;
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
            }
        }


        /// <summary>
        /// FileInfo.Extension includes the dot, so the argument must look like ".csv". The
        /// comparison is case-sensitive, and the loop stops at the first match. A missing directory
        /// returns false.
        /// </summary>
        public static bool Exist_Fichier_Ext(string Extension, string Repertoire)
        {
            try
            {
                FileInfo fi;
                string[] files;
                bool IsOK = false;
                int i;
                i = 0;
                files = Directory.GetFiles(Repertoire);
                while (i < files.Length & IsOK == false)
                {
                    fi = new FileInfo(files[i]);
                    if (fi.Extension == Extension)
                    {
                        IsOK = true;
                    }
                    fi = null;
                    i += 1;
                }
                return IsOK;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public static bool ExistFile(string Chemin)
        {
            try
            {
                //return true if File exist else false
                if (File.Exists(Chemin) == true)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                return false;
            }
        }


        /// <summary>
        /// Texte is used only to size the trim and is never written to the file.
        /// </summary>
        public static void Vider_Log(string Nom_Fichier, string Texte, double Size_Limit)
        {
            try
            {
                StreamReader sr;
                StreamWriter sw;
                string monTexte;
                sr = new StreamReader(Nom_Fichier);
                monTexte = sr.ReadToEnd();
                if (monTexte.Length > Size_Limit)
                {
                    // A trailing CRLF is dropped before trimming, which also leaves the rewritten
                    // file without a final line break.
                    if (Strings.Right(monTexte, 2) == "\r\n")
                    {
                        monTexte = Strings.Left(monTexte, Strings.Len(monTexte) - 2);
                    }
                    // Whole leading lines are dropped until (message length + log length) × 8 fits
                    // the limit. With a 10,000,000 limit the kept text ends up at or below
                    // 1,250,000 characters minus the message length.
                    while ((Strings.Len(Texte) + Strings.Len(monTexte)) * 8 > Size_Limit)
                    {
                        // The search starts at position 2 so it passes the "\r" the text now
                        // begins with and jumps to the next line break. If none is left, InStr
                        // returns 0, Mid rejects that start, and the exception ends in the catch.
                        monTexte = Strings.Mid(monTexte, Strings.InStr(2, monTexte, "\r", CompareMethod.Binary));
                    }
                    // The reader must be closed before the delete, because it still holds the file
                    // open.
                    sr.Close();
                    File.Delete(Nom_Fichier);
                    sw = File.CreateText(Nom_Fichier);
                    sw.Write(monTexte.ToArray(), 0, Strings.Len(monTexte));
                    sw.Dispose();
                    sw.Close();
                }
                sr.Close();
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Vider_Log : " + ex.Message, MsgBoxStyle.OkOnly, null);
            }
        }


        public static void Envoie_csv()
        {
            try
            {
                SmtpClient SmtpServer = new SmtpClient();
                MailMessage msg = new MailMessage();


                Message_Log("Préparation à l'envoie par mail");
                Attachment fichier;
                // FCsv comes from Creer_csv. If that method failed before setting the path,
                // building this attachment throws, and the error is logged under the Envoie_Excel
                // label.
                fichier = new Attachment(FCsv);
                SmtpServer.Credentials = new NetworkCredential("<smtp-user>", "<smtp-password>");
                // Port 587 is the standard SMTP submission port.
                SmtpServer.Port = 587;
                SmtpServer.Host = "mail-server.example";
                msg.From = new MailAddress("service-si@company.example");
                msg.To.Add("destinataire@company.example");
                msg.CC.Add("copie@company.example");
                msg.Subject = "Affaires annulées";
                msg.Body = "Bonjour,\r\n\r\nVeuillez trouver ci-joint la liste des affaires annulées de la veille.\r\n\r\nCordialement,\r\nLe SI";
                msg.Attachments.Add(fichier);
                SmtpServer.Send(msg);
                Message_Log("Message envoyé");
            }
            catch (Exception ex)
            {
                Main.Message_Log("Envoie_Excel : " + ex.Message);
            }
        }

        public static void Creer_csv()
        {
            SqlCommand cmdSqlExtract;
            DateTime DateJour;
            int nbLigne = 0;
            SqlDataReader sqlReader;

            try
            {
                //On récupère les données datant de n jours
                DateJour = DateAndTime.DateAdd(DateInterval.Day, -7, DateAndTime.Now.Date).Date;
                Main.Message_Log("Fichier CSV");
                nbLigne = 0;

                Main.connectE = new SqlConnection();
                Main.connectE.ConnectionString = CSExtract;
                Main.connectE.Open();
                Main.Message_Log("Connexion Extract_CH : " + Main.connectE.State.ToString());
                cmdSqlExtract = Main.connectE.CreateCommand();
                //Nombre de données à1 récupérer
                cmdSqlExtract.CommandText = "SELECT COUNT(*) as NB FROM Extract_CH.dbo.Affaire_annulee_ADV2 ";
                cmdSqlExtract.CommandText += " WHERE Date_annulation>=@Date_annulation;";
                // This parameter stays bound for the second query below, because the command's
                // Parameters collection is never cleared.
                cmdSqlExtract.Parameters.AddWithValue("@Date_annulation", Strings.FormatDateTime(DateJour, DateFormat.ShortDate));
                sqlReader = cmdSqlExtract.ExecuteReader();
                sqlReader.Read();
                // The count is only written to the log. The number of lines in the file is counted
                // separately in nbLigne.
                Main.Message_Log("Requete Extract_CH COUNT : " + sqlReader["NB"].ToString());
                sqlReader.Close();

                // The unqualified table name resolves in the connection's own database,
                // Extract_CH.
                cmdSqlExtract.CommandText = "SELECT Num_Affaire, Date_annulation, Motif_Ann FROM Affaire_annulee_ADV2 ";
                cmdSqlExtract.CommandText += " WHERE Date_annulation>=@Date_annulation ORDER BY Date_annulation DESC;";
                sqlReader = cmdSqlExtract.ExecuteReader();
                Main.Message_Log("Requete Extract_CH : " + cmdSqlExtract.CommandText);

                //Recherche du fichier CSV - initialisation
                string ApplicationDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
                ApplicationDirectory = ApplicationDirectory.Replace("file:", "");
                FCsv = ApplicationDirectory + "\\aff_ann.csv";

                // The old file has to be deleted first, because Ajouter_Ligne_Fichier only ever
                // appends and would otherwise extend the previous export.
                if (ExistFile(FCsv))
                {
                    File.Delete(FCsv);
                }
                Main.Message_Log("Création du fichier");
                Ajouter_Ligne_Fichier(FCsv, "Affaire;Date_annulation;Motif_Ann", false);
                Main.Message_Log("Lecture des données et écriture dans le fichier");
                while (sqlReader.Read() == true)
                {
                    nbLigne += 1;
                    // Each field is trimmed, and the stored date goes through a string round-trip
                    // to print only its short date. A value that does not parse as a date throws,
                    // which stops the export partway through the file.
                    Ajouter_Ligne_Fichier(FCsv, Strings.Trim(sqlReader["Num_Affaire"].ToString()) + ";" + Conversions.ToDate(Strings.Trim(sqlReader["Date_annulation"].ToString())).ToShortDateString() + ";" + Strings.Trim(sqlReader["Motif_Ann"].ToString()), false);
                }
                Main.Message_Log("Fichier créé - Nb élément : " + nbLigne);

                sqlReader.Close();
                cmdSqlExtract.Dispose(); cmdSqlExtract = null;
                // The file holds rows newest first, and FCsv now names the file that Envoie_csv
                // will attach.
                Main.connectE.Close();

            }
            catch (Exception ex)
            {
                Main.Message_Log("Creer_Csv : " + ex.Message);
            }
        }

        #endregion
    }
}
