/*
 * Checks two log helpers on Main: Message_Log appends a dated line to the file named by the static
 * Flog, and Vider_Log trims a log to its newest whole lines.
 */
using System;
using System.IO;
using Xunit;
using Affaire_annuléé_ADV_2;

public class LogTests
{
    [Fact]
    public void Message_Log_writes_a_dated_line()
    {
        string log = Path.GetTempFileName();
        // The file is deleted so that Message_Log creates it and exactly one line is expected.
        File.Delete(log);
        Main.Flog = log;
        Main.Message_Log("Initialisation");
        string[] lines = File.ReadAllLines(log);
        Assert.Single(lines);
        string date = lines[0].Substring(0, lines[0].IndexOf(" : "));
        Assert.True(DateTime.Now - DateTime.Parse(date) < TimeSpan.FromMinutes(1));
        Assert.EndsWith(" : Initialisation", lines[0]);
    }

    [Fact]
    public void Vider_Log_keeps_the_newest_whole_lines_under_the_limit()
    {
        string log = Path.GetTempFileName();
        string text = "";
        for (int i = 1; i <= 40; i++) text += "ligne numero " + i.ToString("00") + "\r\n";
        File.WriteAllText(log, text);
        // 40 lines of 17 characters (680) pass the limit; (message + kept) * 8 must then fall under it.
        Main.Vider_Log(log, "nouvelle", 400);
        string kept = File.ReadAllText(log);
        Assert.True((kept.Length + "nouvelle".Length) * 8 <= 400);
        Assert.Equal("\r\nligne numero 39\r\nligne numero 40", kept);
    }
}
