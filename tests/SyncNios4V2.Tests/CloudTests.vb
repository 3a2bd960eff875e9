Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Login and attachment downloads through the cloud service stand-in, started on a free loopback port.
''' </summary>
Public Class CloudTests
    Implements IDisposable

    Private ReadOnly Servizio As Process
    Private ReadOnly Url As String

    Public Sub New()
        Dim Sonda As New TcpListener(IPAddress.Loopback, 0)
        Sonda.Start()
        Dim Porta As Integer = CType(Sonda.LocalEndpoint, IPEndPoint).Port
        Sonda.Stop()
        Url = "http://127.0.0.1:" & Porta
        Dim Account As String = Path.GetTempFileName()
        File.WriteAllText(Account, "[{""email"":""ann@example.com"",""password"":""secret"",""token"":""tok-ann"",""id"":7,""db"":[""demo""]}]")
        Servizio = Process.Start(New ProcessStartInfo("dotnet", "CloudServer.dll " & Porta & " " & Account) With {.WorkingDirectory = AppContext.BaseDirectory, .RedirectStandardOutput = True})
        Servizio.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Servizio.Kill()
    End Sub

    <Fact>
    Public Sub LoginWithTokenOrPasswordGivesTheAccount()
        Dim Sync As New CSyncNios4 With {.ServerUrl = Url}

        Assert.Equal("demo", Sync.Login("ann@example.com", "secret")("db")(0)("name").ToString)
        Assert.Equal("tok-ann", Sync.Token)
        Assert.Equal(7L, Sync.IdUser)
        Dim PerToken As New CSyncNios4 With {.ServerUrl = Url}
        Assert.NotNull(PerToken.Login("tok-ann"))
        Assert.Equal(7L, PerToken.IdUser)

        Assert.Null(Sync.Login("ann@example.com", "wrong"))
        Assert.Equal("Wrong e-mail or password", Sync.ErrorN.ErrorMessage)
        Assert.Null(Sync.Login("nobody"))
        Assert.Equal("Invalid token", Sync.ErrorN.ErrorMessage)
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
        DB.SaveFile(CDatabaseNios4.FileType.File, New Byte() {9, 8, 7}, "customers", "f1", "a.txt", True)
        Assert.True(Sync.Synchronize("tok-ann", "demo", DB.DBConnection, 0))

        Assert.Equal(New Byte() {9, 8, 7}, Sync.DownloadFile("customers", "f1", True))
        Assert.Null(Sync.DownloadFile("customers", "f2", False))
        Assert.Equal("E000", Sync.ErrorN.ErrorCode)
        Assert.Null(Sync.DownloadFile("customers", "f1", False, "wrong"))
        Assert.Equal("E28W", Sync.ErrorN.ErrorCode)

        Dim Altro As CSyncNios4 = NuovoSync()
        Altro.ServerUrl = Url
        Altro.DBNameCloud = "demo"
        Altro.Token = "tok-ann"
        Altro.DB.SaveFileInDB = False
        Altro.DB.SaveFileDirectory = Directory.CreateTempSubdirectory("files").FullName
        Assert.Equal(New Byte() {9, 8, 7}, Altro.DB.DownloadFileAndSave("customers", "f1", "a.txt", CDatabaseNios4.FileType.File))
        Assert.Equal(New Byte() {9, 8, 7}, Altro.DB.RecoverFile("customers", "f1"))
        Assert.Equal(Of Object)("a.txt", Altro.DB.GetSQL("SELECT filename FROM lo_file").Rows(0)(0))
    End Sub

End Class
