// Stand-in for Excel as a host program: opens a workbook whose first sheet is read from a CSV file and starts
// the add-in as Excel starts a COM add-in. Usage: ExcelHost.exe [book.csv] [--addin Fenvirel.xlMessenger.dll]
using System;
using System.IO;
using System.Windows.Forms;

namespace ExcelHost
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            string csv = null;
            string addin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fenvirel.xlMessenger.dll");
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--addin" && i + 1 < args.Length) addin = args[++i];
                else csv = args[i];
            }
            Application.Run(new HostForm(csv, addin));
        }
    }
}
