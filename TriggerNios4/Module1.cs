/*
 * Runs one sync between a local OLE DB database and a cloud database through CSyncNios4, driven by
 * a JSON settings file beside the executable. Main parses the settings, checks that login data, a
 * cloud database name and local connection data are present, opens the connection and calls
 * Synchronize with the stored tid by reference. Only a successful sync writes the tid back, so a
 * failed run starts again from the same point. Every exit, including each failed check, passes
 * through ChiudiProgramma, which appends the buffered log lines to log.txt and ends the process.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.Reflection;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SyncNios4V2;

namespace TriggerNios4
{
    internal static class Module1
    {
        /// <summary>
        /// Lines logged in this run; they stay in memory until ChiudiProgramma appends them to
        /// log.txt.
        /// </summary>
        private static List<string> RigheLOG = new List<string>();

        //Nome file LOG
        private static string percorsoprogramma = "";
        private static string nomefilelog = "";

        //Versione di questo programma
        private static string versione = "1.0.0.0";

        /// <summary>
        /// Any parse error gives null instead of an exception, and Main takes that as the cue to
        /// retry after doubling backslashes. Values come back as Json.NET gives them: strings, long
        /// or double for numbers, JObject or JArray for nested data.
        /// </summary>
        public static Dictionary<string, object> CaricaSettaggi(string StringaSettaggi)
        {
            try
            {
                return JsonConvert.DeserializeObject<Dictionary<string, object>>(StringaSettaggi);
            }
            catch (Exception)
            {
                return null;
            }
        }

        [STAThread]
        public static void Main(string[] args)
        {
            CSyncNios4 Nios4 = new CSyncNios4();
            // Settings and log are looked for next to the running assembly, not in the working
            // directory, so each copy of the program has its own files.
            FileInfo filePercorsoEseguibile = new FileInfo(Assembly.GetExecutingAssembly().Location);
            percorsoprogramma = filePercorsoEseguibile.DirectoryName + Path.DirectorySeparatorChar;
            string percorsofilesettaggi = filePercorsoEseguibile.DirectoryName + Path.DirectorySeparatorChar + "triggersyncnios4.json";
            nomefilelog = percorsoprogramma + "log.txt";
            SegnaLOG(tempo() + " > TRIGGER SYNC NIOS4 V." + versione);
            try
            {
                if (!File.Exists(percorsofilesettaggi))
                {
                    SegnaLOG(tempo() + " > !!! Unable to find settings file");
                    ChiudiProgramma();
                }
                string Settaggi = File.ReadAllText(percorsofilesettaggi);
                Dictionary<string, object> dictMain = CaricaSettaggi(Settaggi);
                if (dictMain == null)
                {
                    // Single backslashes in hand-written Windows paths are not valid JSON escapes,
                    // and doubling them all makes them literal: "C:\db\a.mdb" parses as
                    // C:\db\a.mdb on the retry.
                    Settaggi = Settaggi.Replace(@"\", @"\\");
                    dictMain = CaricaSettaggi(Settaggi);
                }
                if (dictMain == null)
                {
                    SegnaLOG(tempo() + " > !!! Unable to read settings file");
                    ChiudiProgramma();
                }
                // A missing key leaves its value empty, and the checks below treat an empty string
                // as missing. A key that holds JSON null throws on ToString and ends in the outer
                // catch.
                string username = "";
                string psw = "";
                string token = "";
                string dbnamecloud = "";
                double tid = 0;
                var pathdbaccess = "";
                string connectionString = "";
                if (dictMain.ContainsKey("username"))
                {
                    username = dictMain["username"].ToString();
                }
                if (dictMain.ContainsKey("password"))
                {
                    psw = dictMain["password"].ToString();
                }
                if (dictMain.ContainsKey("token"))
                {
                    token = dictMain["token"].ToString();
                }
                if (dictMain.ContainsKey("dbnamecloud"))
                {
                    dbnamecloud = dictMain["dbnamecloud"].ToString();
                }
                if (dictMain.ContainsKey("pathdbaccess"))
                {
                    pathdbaccess = dictMain["pathdbaccess"].ToString();
                }
                if (dictMain.ContainsKey("connectionstring"))
                {
                    connectionString = dictMain["connectionstring"].ToString();
                }
                if (dictMain.ContainsKey("tid"))
                {
                    // Accepts the long or double that Json.NET produced, or numeric text. Whole
                    // numbers up to 2^53 stay exact in a double.
                    tid = Conversions.ToDouble(dictMain["tid"]);
                }
                if (dictMain.ContainsKey("serverurl"))
                {
                    Nios4.ServerUrl = dictMain["serverurl"].ToString();
                }
                // This check passes if any one of the three is non-empty, for example a username
                // alone. When a token is present, the token login is used below.
                if (username == "" && psw == "" && token == "")
                {
                    SegnaLOG(tempo() + " > !!! Cloud login data is missing");
                    ChiudiProgramma();
                }
                if (dbnamecloud == "")
                {
                    SegnaLOG(tempo() + " > !!! The cloud database name is missing");
                    ChiudiProgramma();
                }
                if (pathdbaccess == "" && connectionString == "")
                {
                    SegnaLOG(tempo() + " > !!! Connection parameters to the local database are missing");
                    ChiudiProgramma();
                }
                OleDbConnection dbAccess = new OleDbConnection();
                // A file path wins over connectionstring when both are given, and only the path is
                // checked for existence.
                if (pathdbaccess != "")
                {
                    if (!File.Exists(pathdbaccess))
                    {
                        SegnaLOG(tempo() + " > !!! Unable to reach Access database");
                        ChiudiProgramma();
                    }
                    dbAccess.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + pathdbaccess + ";Persist Security Info=False";
                }
                else
                {
                    dbAccess.ConnectionString = connectionString;
                }
                dbAccess.Open();
                SegnaLOG(tempo() + " > Start sync db=" + dbnamecloud + " tid=" + tid.ToString());
                bool ret = false;
                if (token != "")
                {
                    // tid goes in by reference, so the value Synchronize leaves in it is the one
                    // saved below.
                    ret = Nios4.Synchronize(token, dbnamecloud, dbAccess, ref tid);
                }
                else
                {
                    ret = Nios4.Synchronize(username, psw, dbnamecloud, dbAccess, ref tid);
                }
                if (!ret)
                {
                    // The settings file is not rewritten here, so the previous tid stays for the
                    // next run.
                    SegnaLOG(tempo() + " > !!! " + Nios4.ErrorN.ErrorMessage);
                }
                else
                {
                    if (!dictMain.ContainsKey("tid"))
                    {
                        dictMain.Add("tid", tid);
                    }
                    dictMain["tid"] = tid;
                    // The whole file is rebuilt from the dictionary and indented through JToken.
                    // Backslashes come out properly escaped, so the next run parses the file on
                    // the first try.
                    Settaggi = JsonConvert.SerializeObject(dictMain);
                    string Jsonformattato = JToken.Parse(Settaggi).ToString(Newtonsoft.Json.Formatting.Indented);
                    File.WriteAllText(percorsofilesettaggi, Jsonformattato);
                    SegnaLOG(tempo() + " > End   sync db=" + dbnamecloud + " tid=" + tid.ToString());
                }
            }
            catch (Exception ex)
            {
                // Exceptions from opening the database or from Synchronize are logged by message
                // only, and no tid is saved.
                SegnaLOG(tempo() + " > !!! " + ex.Message);
            }
            ChiudiProgramma();
        }

        public static string riga()
        {
            return "-----------------------";
        }

        /// <summary>
        /// Uses the current culture's date format, so log timestamps depend on the machine's
        /// locale.
        /// </summary>
        public static string tempo()
        {
            return DateTime.Now.ToString();
        }

        public static void SegnaLOG(string Stringa)
        {
            RigheLOG.Add(Stringa);
            Console.WriteLine(Stringa);
        }

        public static void ChiudiProgramma()
        {
            try
            {
                if (RigheLOG.Count == 0)
                {
                    return;
                }

                // log.txt is created on first use and appended to afterwards, so it grows across
                // runs.
                if (!File.Exists(nomefilelog))
                {
                    using (StreamWriter sw2 = File.CreateText(nomefilelog))
                    {
                        foreach (string rigaLOG in RigheLOG)
                            sw2.WriteLine(rigaLOG);
                    }
                }
                else
                {
                    using (StreamWriter sw = File.AppendText(nomefilelog))
                    {
                        foreach (string rigaLOG in RigheLOG)
                            sw.WriteLine(rigaLOG);
                    }
                }

                RigheLOG.Clear();
            }
            catch (Exception)
            {
            }
            Environment.Exit(0);
        }
    }
}
