/*
 * Test helpers that run the built TriggerNios4 program as a separate process against a separate
 * cloud server process. Cloud starts CloudServer.dll on a free loopback port with one account.
 * Local creates and opens database files through CDatabaseNios4. Trigger copies the program into a
 * folder of its own, writes the settings file there, runs the program and reads back the lines it
 * added to log.txt. A test fills a file with Local, points a Trigger at it and at Cloud.Url, and
 * each Run performs one sync.
 */
using System.Data.OleDb;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using Newtonsoft.Json;
using SyncNios4V2;

namespace TriggerNios4.Tests;

/// <summary>The cloud service stand-in, started on a free loopback port with one account.</summary>
public sealed class Cloud : IDisposable
{
    public const string Email = "ann@example.com", Password = "secret", Token = "tok-ann", Database = "demo";
    public readonly string Url;
    private readonly string accounts = Path.GetTempFileName();
    private readonly int port;
    private Process process;

    public Cloud()
    {
        // Port 0 lets the system pick a free loopback port; the probe stops at once so the server
        // process can bind that port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Url = "http://127.0.0.1:" + port;
        File.WriteAllText(accounts, JsonConvert.SerializeObject(new[] { new { email = Email, password = Password, token = Token, id = 7, db = new[] { Database } } }));
        Start();
    }

    private void Start()
    {
        process = Process.Start(new ProcessStartInfo("dotnet", $"CloudServer.dll {port} {accounts}") { WorkingDirectory = AppContext.BaseDirectory, RedirectStandardOutput = true });
        // The server prints its first line only after its listener has started, so this read
        // blocks until requests can be served.
        process.StandardOutput.ReadLine();
    }

    public void Restart()
    {
        // Killing the process discards the server's in-memory databases. The same port and
        // accounts file are reused, so Url stays valid.
        process.Kill();
        process.WaitForExit();
        Start();
    }

    public void Dispose() => process.Kill();
}

public static class Local
{
    /// <summary>An Access file with table customers (city, photo) and one row per city, marked for upload; the first row has a photo.</summary>
    public static CDatabaseNios4 Database(string path, params string[] cities)
    {
        var db = Open(path, true);
        db.CheckDatabase();
        db.CreateTable("customers");
        db.CreateField(CDatabaseNios4.FieldType.Text, "customers", "city", "City");
        db.CreateField(CDatabaseNios4.FieldType.Image, "customers", "photo", "Photo");
        db.SaveInSynBox("so_tables", "*customers");
        db.SaveInSynBox("so_fields", "*customers|city");
        db.SaveInSynBox("so_fields", "*customers|photo");
        db.SetSQL("INSERT INTO so_users (gguid,username,param,id) VALUES ('u7','ann@example.com','{\"is_admin\":1,\"is_user\":1}',7)");
        db.SaveInSynBox("so_users", "u7");
        foreach (var city in cities)
        {
            var row = db.NewRowN4("customers");
            row["city"] = city;
            // Only entries equal to the first city get a photo. The field holds JSON naming
            // gguidfile f-<city>, and SaveFile stores bytes 1, 2, 3 under that same gguid, for
            // example f-Rome.
            if (city == cities[0])
            {
                row["photo"] = "{\"gguidfile\":\"f-" + city + "\",\"filename\":\"photo.png\"}";
                db.SaveFile(CDatabaseNios4.FileType.Image, new byte[] { 1, 2, 3 }, "customers", "f-" + city, "photo.png", true);
            }
            row.Save();
        }
        return db;
    }

    public static CDatabaseNios4 Open(string path, bool create = false)
    {
        // Writing zero bytes wipes any existing file, and the OleDb layer opens an empty file as
        // an empty database.
        if (create) File.WriteAllBytes(path, Array.Empty<byte>());
        var connection = new OleDbConnection { ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + path };
        connection.Open();
        var db = new CSyncNios4().DB;
        db.DBConnection = connection;
        return db;
    }

    public static List<string> Cities(CDatabaseNios4 db) =>
        db.GetSQL("SELECT city FROM customers ORDER BY city").Rows.Cast<System.Data.DataRow>().Select(r => (string)r["city"]).ToList();
}

/// <summary>A copy of TriggerNios4 in a folder of its own, with its settings file beside it.</summary>
public sealed class Trigger
{
    public readonly string Folder = Directory.CreateTempSubdirectory("trigger").FullName;
    private string SettingsFile => Path.Combine(Folder, "triggersyncnios4.json");

    public Trigger()
    {
        var bin = AppContext.BaseDirectory;
        // The DLLs and TriggerNios4's .json files let dotnet TriggerNios4.dll run from this
        // folder. Because the program looks beside its own assembly, its settings and log.txt live
        // here too.
        foreach (var file in Directory.GetFiles(bin, "*.dll").Concat(Directory.GetFiles(bin, "TriggerNios4.*.json")))
            File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)));
        // Native assets are copied under their relative runtimes/ paths, so the copy resolves them
        // the same way the build folder does.
        foreach (var runtime in new[] { "unix", RuntimeInformation.RuntimeIdentifier })
            foreach (var file in Directory.GetFiles(Path.Combine(bin, "runtimes", runtime), "*", SearchOption.AllDirectories))
            {
                var copy = Path.Combine(Folder, Path.GetRelativePath(bin, file));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(file, copy);
            }
    }

    public Dictionary<string, object> Settings
    {
        get => JsonConvert.DeserializeObject<Dictionary<string, object>>(File.ReadAllText(SettingsFile));
        set => File.WriteAllText(SettingsFile, JsonConvert.SerializeObject(value));
    }

    /// <summary>
    /// Throws KeyNotFoundException until a successful run has written a tid.
    /// </summary>
    public double Tid => Convert.ToDouble(Settings["tid"]);

    /// <summary>Runs the program and gives the lines it added to log.txt.</summary>
    public string[] Run()
    {
        var log = Path.Combine(Folder, "log.txt");
        // log.txt is appended across runs, so the count taken before the run marks where this
        // run's lines start: 3 lines before and 6 after gives the last 3.
        int before = File.Exists(log) ? File.ReadAllLines(log).Length : 0;
        var process = Process.Start(new ProcessStartInfo("dotnet", "TriggerNios4.dll") { WorkingDirectory = Folder, RedirectStandardOutput = true });
        // Draining stdout before waiting keeps a full output pipe from blocking the child.
        process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        return File.ReadAllLines(log).Skip(before).ToArray();
    }
}
