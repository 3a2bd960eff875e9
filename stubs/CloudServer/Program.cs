// Stand-in for the cloud sync service that SyncNios4V2 talks to (login, sync_all, file_download),
// which can't be had here. It does the service's work as the library's calls need it, on
// 127.0.0.1, with the data of each cloud database kept in memory while it runs.
//
//   dotnet run --project stubs/CloudServer -- PORT ACCOUNTS.json
//   ACCOUNTS.json: [{"email":"a@b.c","password":"pw","token":"tok","id":7,"db":["demo"]}]
//   The library is pointed at it with CSyncNios4.ServerUrl = "http://127.0.0.1:PORT".
//
// Wire format
//   GET /_master/?action=user_login&token=T | &email=E&password=P  (system is ignored)
//     {"error":false,"user":{"token":T,"id":N},"db":[{"name":DB},...]}
//     {"error":true,"error_message":"..."}
//   POST /_sync/?action=sync_all&token&db&tid_sync&partial_send&partial&partial_from
//     A wrong token, or a database the account may not use: {"result":"KO","code":..,"message":..}.
//     When tid_sync is newer than any tid given for the database (its data was lost, as after a
//     restart) nothing is stored and the answer is {"result":"OK","reset":true}: the client wipes
//     its data and syncs again from tid 0.
//     Body (the client's changes, every key optional; unknown keys are ignored):
//       so_tables, so_fields, so_users  rows of those tables, as the client keeps them
//       delete_tables, delete_fields    [{"tid","tablename","fieldname"}]: marks the table's or the
//                                       field's row eli=1
//       delete_rows                     [{"tablename","gguid"}]
//       rows                            [{"gguid","tid","arc","ut","uta","client","tablename",
//                                         "command","cvalues": JSON text of the column values,
//                                         "files":[{"gguid": gguidfile, "file": base64}]}]
//     Each item stored gets a new tid (yyyyMMddHHmmss in UTC, strictly increasing); "files" are
//     kept apart for file_download. One row per table (so_tables), per table and field
//     (so_fields), per gguid (so_users) and per table and gguid (rows).
//     With partial_send=1 the answer is {"result":"OK"}. Otherwise it holds what changed after
//     tid_sync: {"result":"OK","tid": newest tid, "total": rows changed,
//       "rows": the page of `partial` rows (all without it) from `partial_from`, ordered by tid,
//       and on the page from 0 also "so_tables","so_fields","so_users","delete_rows"
//       ([{"tablename","gguid","tid"}])}.
//   GET /_sync/?action=file_download&token&db&gguid&tablename[&thumb=1]
//     The bytes of an uploaded attachment; 404 when there is none, 401 for a wrong token or
//     database. thumb=1 gives the same file: no thumbnail renderer is rebuilt.
using System.Globalization;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

var accounts = JArray.Parse(File.ReadAllText(args[1]));
var databases = new Dictionary<string, CloudDatabase>();
var listener = new HttpListener();
listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
listener.Start();
Console.WriteLine("Cloud service stand-in on http://127.0.0.1:" + args[0] + "/");

while (true)
{
    var context = listener.GetContext();
    var query = context.Request.QueryString;
    try
    {
        var account = accounts.OfType<JObject>().FirstOrDefault(a => query["token"] != null
            ? (string)a["token"] == query["token"]
            : (string)a["email"] == query["email"] && (string)a["password"] == query["password"]);
        var allowed = account != null && account["db"].Any(d => (string)d == query["db"]);
        switch (context.Request.Url.AbsolutePath.TrimEnd('/') + "?" + query["action"])
        {
            case "/_master?user_login":
                Reply(context, account == null
                    ? new JObject { ["error"] = true, ["error_message"] = query["token"] != null ? "Invalid token" : "Wrong e-mail or password" }
                    : new JObject
                    {
                        ["error"] = false,
                        ["user"] = new JObject { ["token"] = account["token"], ["id"] = account["id"] },
                        ["db"] = new JArray(account["db"].Select(d => new JObject { ["name"] = d })),
                    });
                break;
            case "/_sync?sync_all":
                if (account == null) { Reply(context, Ko("E401", "Invalid token")); break; }
                if (!allowed) { Reply(context, Ko("E403", "The cloud database " + query["db"] + " is not available")); break; }
                if (!databases.TryGetValue(query["db"], out var database)) databases[query["db"]] = database = new CloudDatabase();
                string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
                Reply(context, database.Sync(JObject.Parse(body), Number(query["tid_sync"]), query["partial_send"] == "1",
                    query["partial"] == null ? int.MaxValue : (int)Number(query["partial"]), (int)Number(query["partial_from"])));
                break;
            case "/_sync?file_download":
                byte[] file = null;
                if (allowed && databases.TryGetValue(query["db"], out var source)) source.Files.TryGetValue(query["gguid"] ?? "", out file);
                context.Response.StatusCode = !allowed ? 401 : file == null ? 404 : 200;
                if (file != null) context.Response.OutputStream.Write(file);
                context.Response.Close();
                break;
            default:
                context.Response.StatusCode = 404;
                context.Response.Close();
                break;
        }
    }
    catch (Exception ex)
    {
        Console.WriteLine(ex);
        Reply(context, Ko("E500", ex.Message));
    }
}

static JObject Ko(string code, string message) => new JObject { ["result"] = "KO", ["code"] = code, ["message"] = message };

static long Number(string text) => text == null ? 0 : (long)double.Parse(text, CultureInfo.InvariantCulture);

static void Reply(HttpListenerContext context, JObject answer)
{
    var bytes = Encoding.UTF8.GetBytes(answer.ToString(Formatting.None));
    context.Response.ContentType = "application/json";
    context.Response.OutputStream.Write(bytes);
    context.Response.Close();
}

class CloudDatabase
{
    readonly Dictionary<string, JObject> tables = new(), fields = new(), users = new(), rows = new(), deleted = new();
    public readonly Dictionary<string, byte[]> Files = new();
    long lastTid;

    long NextTid()
    {
        var now = DateTime.UtcNow;
        now = new DateTime(now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second);
        if (lastTid > 0)
        {
            var last = DateTime.ParseExact(lastTid.ToString(), "yyyyMMddHHmmss", CultureInfo.InvariantCulture);
            if (now <= last) now = last.AddSeconds(1);
        }
        return lastTid = long.Parse(now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture));
    }

    static string Key(params JToken[] parts) => string.Join("|", parts.Select(p => ((string)p ?? "").ToLowerInvariant()));

    static IEnumerable<JObject> Items(JObject body, string name) => body[name] is JArray list ? list.OfType<JObject>() : Enumerable.Empty<JObject>();

    void Store(Dictionary<string, JObject> into, string key, JObject item)
    {
        item["tid"] = NextTid();
        into[key] = item;
    }

    void MarkDeleted(Dictionary<string, JObject> into, string key)
    {
        if (into.TryGetValue(key, out var item)) { item["eli"] = 1; item["tid"] = NextTid(); }
    }

    public JObject Sync(JObject body, long tidSync, bool partialSend, int partial, int partialFrom)
    {
        if (tidSync > lastTid) return new JObject { ["result"] = "OK", ["reset"] = true };

        foreach (var t in Items(body, "so_tables")) Store(tables, Key(t["tablename"]), t);
        foreach (var f in Items(body, "so_fields")) Store(fields, Key(f["tablename"], f["fieldname"]), f);
        foreach (var u in Items(body, "so_users")) Store(users, Key(u["gguid"]), u);
        foreach (var t in Items(body, "delete_tables")) MarkDeleted(tables, Key(t["tablename"]));
        foreach (var f in Items(body, "delete_fields")) MarkDeleted(fields, Key(f["tablename"], f["fieldname"]));
        foreach (var r in Items(body, "rows"))
        {
            foreach (var file in r["files"] is JArray files ? files.OfType<JObject>() : Enumerable.Empty<JObject>())
                Files[(string)file["gguid"]] = Convert.FromBase64String((string)file["file"]);
            r.Remove("files");
            deleted.Remove(Key(r["tablename"], r["gguid"]));
            Store(rows, Key(r["tablename"], r["gguid"]), r);
        }
        foreach (var d in Items(body, "delete_rows"))
        {
            rows.Remove(Key(d["tablename"], d["gguid"]));
            Store(deleted, Key(d["tablename"], d["gguid"]), new JObject { ["tablename"] = d["tablename"], ["gguid"] = d["gguid"] });
        }
        if (partialSend) return new JObject { ["result"] = "OK" };

        JArray After(Dictionary<string, JObject> items) => new(items.Values.Where(i => (long)i["tid"] > tidSync).OrderBy(i => (long)i["tid"]));
        var changed = After(rows);
        var answer = new JObject
        {
            ["result"] = "OK",
            ["tid"] = lastTid,
            ["total"] = changed.Count,
            ["rows"] = new JArray(changed.Skip(partialFrom).Take(partial)),
        };
        if (partialFrom == 0)
        {
            answer["so_tables"] = After(tables);
            answer["so_fields"] = After(fields);
            answer["so_users"] = After(users);
            answer["delete_rows"] = After(deleted);
        }
        return answer;
    }
}
