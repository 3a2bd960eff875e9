/*
 * Three end-to-end tests, each starting its own cloud server. The first is a token sync that
 * uploads a database and saves the new tid. The second is a two-client round trip with password
 * login, covering edits, a deletion and the wipe after a server restart. The third is a table of
 * bad settings and refused syncs, each of which must be logged without a finished sync and must
 * leave the settings file exactly as written.
 */
using Xunit;

namespace TriggerNios4.Tests;

public class TriggerTests
{
    /// <summary>
    /// A new temp folder on every call keeps database files from colliding.
    /// </summary>
    private static string Temp(string name) => Path.Combine(Directory.CreateTempSubdirectory("db").FullName, name);

    private static Trigger WithToken(Cloud cloud, string path) =>
        new() { Settings = new() { ["token"] = Cloud.Token, ["dbnamecloud"] = Cloud.Database, ["pathdbaccess"] = path, ["serverurl"] = cloud.Url } };

    private static Trigger WithPassword(Cloud cloud, string path) =>
        new() { Settings = new() { ["username"] = Cloud.Email, ["password"] = Cloud.Password, ["dbnamecloud"] = Cloud.Database, ["pathdbaccess"] = path, ["serverurl"] = cloud.Url } };

    [Fact]
    public void TokenSyncUploadsTheDatabaseAndKeepsTheNewTid()
    {
        using var cloud = new Cloud();
        var pathA = Temp("a.mdb");
        Local.Database(pathA, "Rome");
        var a = WithToken(cloud, pathA);

        var log = a.Run();

        // The settings hold no tid yet, so the program starts from 0.
        Assert.Contains(log, l => l.EndsWith("Start sync db=demo tid=0"));
        // The tid shown in the End line must equal the one saved in the settings file.
        Assert.Contains(log, l => l.EndsWith("End   sync db=demo tid=" + a.Tid));
        Assert.True(a.Tid > 20000101000000);
        // Everything queued has gone up; only so_localusers entries may remain in lo_syncbox.
        Assert.Empty(Local.Open(pathA).GetSQL("SELECT * FROM lo_syncbox WHERE tablename<>'so_localusers'").Rows);
    }

    [Fact]
    public void PasswordSyncFillsAnEmptyDatabaseSendsItsChangesBackAndWipesAfterARestart()
    {
        using var cloud = new Cloud();
        var pathA = Temp("a.mdb");
        var pathB = Temp("b.mdb");
        Local.Database(pathA, "Rome", "Oslo");
        // b starts empty, so everything it ends up with must come down from the cloud, including
        // table definitions, field types and the photo.
        File.WriteAllBytes(pathB, Array.Empty<byte>());
        var a = WithToken(cloud, pathA);
        var b = WithPassword(cloud, pathB);
        a.Run();

        b.Run();

        var dbB = Local.Open(pathB);
        // Nothing changed between the two runs, so both clients end at the same tid.
        Assert.Equal(a.Tid, b.Tid);
        Assert.Equal(new[] { "Oslo", "Rome" }, Local.Cities(dbB));
        Assert.Equal(SyncNios4V2.CDatabaseNios4.FieldType.Image, dbB.ListTypeFields("customers")["photo"]);
        Assert.Equal(new byte[] { 1, 2, 3 }, dbB.RecoverFile("customers", "f-Rome"));
        Assert.Single(dbB.GetSQL("SELECT * FROM so_tables WHERE tablename='customers'").Rows);
        Assert.Single(dbB.GetSQL("SELECT * FROM so_localusers WHERE id=7").Rows);

        // b renames Rome and deletes Oslo, then uploads, then a downloads, which leaves a with
        // Paris alone.
        var rome = dbB.GetRowsN4("customers", "SELECT * FROM customers WHERE city='Rome'")[0];
        rome["city"] = "Paris";
        rome.Save();
        dbB.Delete((string)dbB.GetRowsN4("customers", "SELECT * FROM customers WHERE city='Oslo'")[0]["gguid"], "customers");
        b.Run();
        a.Run();

        Assert.Equal(new[] { "Paris" }, Local.Cities(Local.Open(pathA)));

        // The restart loses the server's data, so b's tid is newer than any the server holds. The
        // sync still ends normally, but b is wiped, photo included.
        cloud.Restart();
        var log = b.Run();

        Assert.Contains(log, l => l.Contains("End   sync"));
        Assert.Empty(Local.Cities(dbB));
        Assert.Null(dbB.RecoverFile("customers", "f-Rome"));
        // A fresh client refills the server, and b, now syncing from scratch, receives only Lima.
        var pathC = Temp("c.mdb");
        Local.Database(pathC, "Lima");
        WithToken(cloud, pathC).Run();
        b.Run();
        Assert.Equal(new[] { "Lima" }, Local.Cities(dbB));
    }

    [Fact]
    public void BadSettingsAndRefusedSyncsAreLoggedAndKeepTheTid()
    {
        using var cloud = new Cloud();
        var path = Temp("a.mdb");
        Local.Database(path, "Rome");
        var trigger = new Trigger();
        var cases = new (string Settings, string Logged)[]
        {
            (null, "Unable to find settings file"),
            ("{not json", "Unable to read settings file"),
            ("{\"dbnamecloud\":\"demo\",\"pathdbaccess\":\"x\"}", "Cloud login data is missing"),
            ("{\"token\":\"t\",\"pathdbaccess\":\"x\"}", "The cloud database name is missing"),
            ("{\"token\":\"t\",\"dbnamecloud\":\"demo\"}", "Connection parameters to the local database are missing"),
            ("{\"token\":\"t\",\"dbnamecloud\":\"demo\",\"pathdbaccess\":\"/nowhere/x.mdb\"}", "Unable to reach Access database"),
            ($"{{\"token\":\"wrong\",\"dbnamecloud\":\"demo\",\"pathdbaccess\":\"{path}\",\"serverurl\":\"{cloud.Url}\",\"tid\":5}}", "!!! Invalid token"),
            ($"{{\"token\":\"{Cloud.Token}\",\"dbnamecloud\":\"other\",\"pathdbaccess\":\"{path}\",\"serverurl\":\"{cloud.Url}\",\"tid\":5}}", "!!! The cloud database other is not available"),
            ($"{{\"username\":\"{Cloud.Email}\",\"password\":\"bad\",\"dbnamecloud\":\"demo\",\"pathdbaccess\":\"{path}\",\"serverurl\":\"{cloud.Url}\",\"tid\":5}}", "!!! Wrong e-mail or password"),
            ($"{{\"username\":\"{Cloud.Email}\",\"password\":\"{Cloud.Password}\",\"dbnamecloud\":\"other\",\"pathdbaccess\":\"{path}\",\"serverurl\":\"{cloud.Url}\",\"tid\":5}}", "!!! The requested cloud database does not exist"),
        };
        // One Trigger folder serves every case, and Run returns only the lines that each run
        // added.
        foreach (var (settings, logged) in cases)
        {
            var file = Path.Combine(trigger.Folder, "triggersyncnios4.json");
            if (settings == null) File.Delete(file); else File.WriteAllText(file, settings);

            var log = trigger.Run();

            Assert.Contains(log, l => l.EndsWith(logged));
            Assert.DoesNotContain(log, l => l.Contains("End   sync"));
            // The program rewrites the settings only after a successful sync, so the file must
            // stay exactly as written, tid of 5 included.
            if (settings != null) Assert.Equal(settings, File.ReadAllText(file));
        }
    }
}
