// Stand-in for the MarketScans program (another product, not here): installed, it registers its
// folder under the registry's App Paths\MARKETSCANS.exe (where 092's CMarketScansManager looks for
// it), runs its scans and exports each one's symbols to <its folder>\AutoExportScans\<folder>\
// <scan>#<id>.txt, a symbol (and its exchange after a tab) a line, as the manager reads them.
// Its scans are the query scans of an OmniData symbols database (092's Lists: a scan's SQLText,
// a condition on the Symbols table), run on that database's symbols.
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;

namespace MarketScansStandIn
{
    public static class MarketScans
    {
        /// <summary>Registers the program's folder, as its installation does.</summary>
        public static void Register(string sFolder)
        {
            using (RegistryKey oKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MARKETSCANS.exe"))
                oKey.SetValue("Path", sFolder);
        }

        /// <summary>Runs the database's query scans and exports their symbols; returns the number of scans.</summary>
        public static int Export(string sDatabase, string sFolder)
        {
            var oDb = new DAO.DBEngine().OpenDatabase(sDatabase);
            var colScans = new List<string[]>();
            DAO.Recordset rs = oDb.OpenRecordset("SELECT [Lists].[ListID], [Lists].[ListName], [Lists].[SQLText], [Folders].[FolderName] FROM [Lists] INNER JOIN [Folders] ON [Lists].[FolderID] = [Folders].[FolderID] WHERE [Lists].[IsQueryBased] <> 0");
            for (; !rs.EOF; rs.MoveNext())
            {
                string sSQL = Convert.ToString(rs.Fields["SQLText"].Value);
                if (sSQL.Trim().Length > 0)
                    colScans.Add(new[] { Convert.ToString(rs.Fields["ListID"].Value), Convert.ToString(rs.Fields["ListName"].Value), sSQL, Convert.ToString(rs.Fields["FolderName"].Value) });
            }
            rs.Close();
            string sExport = Path.Combine(sFolder, "AutoExportScans");
            if (Directory.Exists(sExport)) Directory.Delete(sExport, true);
            foreach (string[] asScan in colScans)
            {
                var colLines = new List<string>();
                DAO.Recordset rsSymbols = oDb.OpenRecordset("SELECT [Symbol], [Exchange] FROM [Symbols] WHERE " + asScan[2] + " ORDER BY [Symbol]");
                for (; !rsSymbols.EOF; rsSymbols.MoveNext())
                    colLines.Add(rsSymbols.Fields["Symbol"].Value + "\t" + rsSymbols.Fields["Exchange"].Value);
                rsSymbols.Close();
                string sScanFolder = Path.Combine(sExport, asScan[3]);
                Directory.CreateDirectory(sScanFolder);
                File.WriteAllLines(Path.Combine(sScanFolder, asScan[1] + "#" + asScan[0] + ".txt"), colLines.ToArray());
            }
            oDb.Close();
            return colScans.Count;
        }

        static void Main(string[] asArgs)
        {
            string sFolder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar);
            Register(sFolder);
            Console.WriteLine("MarketScans: {0} scans exported to {1}.", Export(asArgs[0], sFolder), Path.Combine(sFolder, "AutoExportScans"));
        }
    }
}
