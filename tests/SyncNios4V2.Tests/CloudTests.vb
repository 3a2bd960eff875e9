Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Login and attachment downloads through the cloud service stand-in, started on a free loopback port.
''' </summary>
Public Class CloudTests
    Implements IDisposable

    ''' <summary>
    ''' The running server process; Avvia replaces it on a restart, and Dispose kills whichever
    ''' instance is current.
    ''' </summary>
    Private Servizio As Process
    Private ReadOnly Url As String
    ''' <summary>
    ''' Kept so that Avvia can start the server again with the same port and account file, so Url
    ''' stays valid after a restart.
    ''' </summary>
    Private ReadOnly Argomenti As String

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port; the probe is stopped at once so the
        ' server process can bind that port.
        Dim Sonda As New TcpListener(IPAddress.Loopback, 0)
        Sonda.Start()
        Dim Porta As Integer = CType(Sonda.LocalEndpoint, IPEndPoint).Port
        Sonda.Stop()
        Url = "http://127.0.0.1:" & Porta
        Dim Account As String = Path.GetTempFileName()
        ' One account with its token, user id 7 and one database named demo; the assertions below
        ' expect exactly these values.
        File.WriteAllText(Account, "[{""email"":""ann@example.com"",""password"":""secret"",""token"":""tok-ann"",""id"":7,""db"":[""demo""]}]")
        Argomenti = "CloudServer.dll " & Porta & " " & Account
        Avvia()
    End Sub

    Private Sub Avvia()
        ' The working directory is the test output folder, so the relative dll name resolves
        ' there; standard output is redirected so the next line can wait on it.
        Servizio = Process.Start(New ProcessStartInfo("dotnet", Argomenti) With {.WorkingDirectory = AppContext.BaseDirectory, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so no request is sent before the process
        ' has started.
        Servizio.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' xUnit creates and disposes a new instance for each test, so each test gets its own server
    ''' process.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Servizio.Kill()
    End Sub

    <Fact>
    Public Sub LoginWithTokenOrPasswordGivesTheAccount()
        Dim Sync As New CSyncNios4 With {.ServerUrl = Url}

        ' A password login returns the account, whose first db entry is named demo, and fills
        ' Token and IdUser on the same instance.
        Assert.Equal("demo", Sync.Login("ann@example.com", "secret")("db")(0)("name").ToString)
        Assert.Equal("tok-ann", Sync.Token)
        Assert.Equal(7L, Sync.IdUser)
        ' A new instance that logs in with the token alone still gets IdUser 7.
        Dim PerToken As New CSyncNios4 With {.ServerUrl = Url}
        Assert.NotNull(PerToken.Login("tok-ann"))
        Assert.Equal(7L, PerToken.IdUser)

        ' A failed login returns Nothing and puts the server's message in ErrorN.
        Assert.Null(Sync.Login("ann@example.com", "wrong"))
        Assert.Equal("Wrong e-mail or password", Sync.ErrorN.ErrorMessage)
        Assert.Null(Sync.Login("nobody"))
        Assert.Equal("Invalid token", Sync.ErrorN.ErrorMessage)
        ' No server from this test listens on port 1, so the login can't connect and returns
        ' Nothing.
        Assert.Null(New CSyncNios4 With {.ServerUrl = "http://127.0.0.1:1"}.Login("tok-ann"))
    End Sub

    <Fact>
    Public Sub AnUploadedAttachmentIsDownloadedAndSaved()
        Dim Sync As CSyncNios4 = NuovoSync()
        Sync.ServerUrl = Url
        Dim DB As CDatabaseNios4 = Sync.DB
        DB.CreateTable("customers")
        DB.CreateField(CDatabaseNios4.FieldType.File, "customers", "doc", "Doc")
        Dim Riga As CDatabaseNios4.RowN4 = DB.NewRowN4("customers")
        Riga("doc") = "{""gguidfile"":""f1"",""filename"":""a.txt""}"
        Riga.Save()
        ' The final True keeps the bytes in the database; the sync below uploads the row and the
        ' attachment using tid 0.
        DB.SaveFile(CDatabaseNios4.FileType.File, New Byte() {9, 8, 7}, "customers", "f1", "a.txt", True)
        Assert.True(Sync.Synchronize("tok-ann", "demo", DB.DBConnection, 0))

        Assert.Equal(New Byte() {9, 8, 7}, Sync.DownloadFile("customers", "f1", True))
        ' An unknown file id and a wrong fourth argument fail with different error codes.
        Assert.Null(Sync.DownloadFile("customers", "f2", False))
        Assert.Equal("E000", Sync.ErrorN.ErrorCode)
        Assert.Null(Sync.DownloadFile("customers", "f1", False, "wrong"))
        Assert.Equal("E28W", Sync.ErrorN.ErrorCode)

        ' A second client with a separate database, which keeps attachments in a folder instead of
        ' the database.
        Dim Altro As CSyncNios4 = NuovoSync()
        Altro.ServerUrl = Url
        Altro.DBNameCloud = "demo"
        Altro.Token = "tok-ann"
        Altro.DB.SaveFileInDB = False
        Altro.DB.SaveFileDirectory = Directory.CreateTempSubdirectory("files").FullName
        Altro.DB.CreateTable("customers")
        Altro.DB.SetSQL("ALTER TABLE customers ADD doc MEMO")
        ' The doc column is added and registered in so_fields directly, without CreateField.
        Altro.DB.SetSQL("INSERT INTO so_fields (gguid,tablename,fieldname,fieldtype) VALUES ('fd','customers','doc',28)")
        ' With the third argument True the insert is not queued in lo_syncbox, so the sync below
        ' does not push this copy of the row back.
        Altro.DB.SetSQL("INSERT INTO customers (gguid) VALUES ('" & Riga("gguid") & "')", Nothing, True)
        Assert.True(Altro.Synchronize("tok-ann", "demo", Altro.DB.DBConnection, 0))
        ' DownloadFileAndSave fetches the bytes and stores them. RecoverFile then reads them back
        ' locally, and lo_file keeps the name a.txt.
        Assert.Equal(New Byte() {9, 8, 7}, Altro.DB.DownloadFileAndSave("customers", "f1", "a.txt", CDatabaseNios4.FileType.File))
        Assert.Equal(New Byte() {9, 8, 7}, Altro.DB.RecoverFile("customers", "f1"))
        Assert.Equal(Of Object)("a.txt", Altro.DB.GetSQL("SELECT filename FROM lo_file").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SyncRunsInBatchesAndPagesAndAWipeRemovesTheSavedFiles()
        Dim A As CSyncNios4 = NuovoSync()
        A.ServerUrl = Url
        ' Two rows per batch, so three rows take two steps in each direction.
        A.NumberRowSync = 2
        A.DB.CreateTable("customers")
        A.DB.CreateField(CDatabaseNios4.FieldType.File, "customers", "doc", "Doc")
        ' These SaveInSynBox calls mark the table, the field and user 7 for upload together with
        ' the rows.
        A.DB.SaveInSynBox("so_tables", "*customers")
        A.DB.SaveInSynBox("so_fields", "*customers|doc")
        ' The admin flag 1 and user flag 0 in param come back on client B as optionsadmin 1 and
        ' optionsbase 0.
        A.DB.SetSQL("INSERT INTO so_users (gguid,username,id,[param]) VALUES ('u1','ann',7,'{""is_admin"":1,""is_user"":0}')")
        A.DB.SaveInSynBox("so_users", "*7")
        For Each Nome In {"a", "b", "c"}
            Dim Riga As CDatabaseNios4.RowN4 = A.DB.NewRowN4("customers")
            Riga("doc") = "{""gguidfile"":""" & Nome & """}"
            Riga.Save()
            A.DB.SaveFile(CDatabaseNios4.FileType.File, New Byte() {1}, "customers", Nome, "", True)
        Next
        Dim Stati As New List(Of String)
        ' Records each SendStatus as cumulative upload/download counts.
        AddHandler A.SendStatus, Sub(Mittente, Stato) Stati.Add(Stato("upload").ToString & "/" & Stato("download").ToString)

        Assert.True(A.Synchronize("tok-ann", "demo", A.DB.DBConnection, 0))
        ' Uploads report 2, then 3; downloads then report 2, then 3, never more than one batch per
        ' step.
        Assert.Equal({"2/0", "3/0", "3/2", "3/3"}, Stati)

        Dim B As CSyncNios4 = NuovoSync()
        B.ServerUrl = Url
        B.NumberRowSync = 2
        B.DB.SaveFileInDB = False
        B.DB.SaveFileDirectory = Directory.CreateTempSubdirectory("files").FullName
        Dim Tid As Double = 0
        ' Client B logs in with e-mail and password and gets all three rows, three ListNewData
        ' entries and three files with the zipped extension.
        Assert.True(B.Synchronize("ann@example.com", "secret", "demo", B.DB.DBConnection, Tid))
        Assert.Equal(3, Conta(B.DB, "SELECT * FROM customers"))
        Assert.Equal(3, B.ListNewData.Count)
        Assert.Equal(3, Directory.GetFiles(B.DB.SaveFileDirectory, "*.filenios4").Length)
        Assert.Equal(New Object() {0, 1}, B.DB.GetSQL("SELECT optionsbase, optionsadmin FROM so_localusers").Rows(0).ItemArray)

        ' WaitForExit frees the port before Avvia starts the server again with the same arguments.
        Servizio.Kill()
        Servizio.WaitForExit()
        Avvia()
        ' After this sync against the restarted server, the test expects customers to be empty,
        ' the saved files removed and Tid at 0.
        Assert.True(B.Synchronize("ann@example.com", "secret", "demo", B.DB.DBConnection, Tid))
        Assert.Equal(0, Conta(B.DB, "SELECT * FROM customers"))
        Assert.Empty(Directory.GetFiles(B.DB.SaveFileDirectory))
        Assert.Equal(0.0, Tid)
    End Sub

End Class
