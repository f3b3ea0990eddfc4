/*
 * Entry point: runs the whole job through Main.Lancer on an STA thread.
 */
namespace Affaire_annuléé_ADV_2
{
    internal static class Program
    {
        [System.STAThread]
        public static void Main()
        {
            global::Affaire_annuléé_ADV_2.Main.Lancer();
        }
    }
}
