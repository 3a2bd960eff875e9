' Synchronizes a local OleDb database with a cloud service over HTTP and JSON. Synchronize logs in
' with credentials, checks that the requested cloud database appears in the login reply, and then
' runs a synchronization pass with the returned token. If ResetTotale is set after that pass, it
' wipes local data and cached files and runs a full pass from TID 0. RiceviBlocco and
' SpedisciBlocco exchange rows in blocks of NumberRowSync, and DownloadFile fetches single
' attachments. Every public entry point clears the shared ErrorN first and reports failure through
' it, returning Nothing or False instead of throwing.
Imports System.Data.OleDb
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net

Partial Public Class CSyncNios4

    Public UT As CUtilityNios4
    Public DB As CDatabaseNios4

    Private TotaleRigheSYNC As Single = 0
    ''' <summary>
    ''' One error holder shared with UT and DB by the constructor, so a failure raised in any of
    ''' them shows up here for the caller.
    ''' </summary>
    Public ErrorN As New CUtilityNios4.CErrorN
    ''' <summary>
    ''' Block size sent as the partial parameter by RiceviBlocco and by non-partial SpedisciBlocco
    ''' calls.
    ''' </summary>
    Public NumberRowSync As Integer = 1000
    Public ServerTID As Double = 0
    Public DownloadFileInSync As Boolean = True
    Public DownloadAllUser As Boolean = True
    Public ListNewData As New JArray
    Public ListUpdateData As New JArray
    Public ListDeleteData As New JArray
    Public ListNewFieldCurrency As New List(Of String)
    Public ListNewFieldCounter As New List(Of String)
    ''' <summary>
    ''' When not empty, DownloadFile writes a temporary file here. The value is joined directly to
    ''' the file name, so it must end with a directory separator.
    ''' </summary>
    Public PathTempFile As String = ""
    Public IsZipFile As Boolean = True
    Public UploadFile As Boolean = True
    ''' <summary>
    ''' Sent as the system query parameter on every request this class builds.
    ''' </summary>
    Public DBSystem As String = "nios4"
    ''' <summary>
    ''' Address of the cloud service that Login, Synchronize and DownloadFile call.
    ''' </summary>
    Public ServerUrl As String = "https://app.cloudsync.example"

    Public Delegate Sub SendStatusEventHandler(ByVal Sender As CSyncNios4, ByVal PayLoad As JObject)
    Public Event SendStatus As SendStatusEventHandler
    ''' <summary>
    ''' ConfrontaFile returns Nessuna, EliminaLocale or ScaricaFile.
    ''' </summary>
    Private Enum ConfrontoFile
        Nessuna
        Uguali
        EliminaLocale
        InviaFile
        ScaricaFile
    End Enum

    ''' <summary>
    ''' Hands the same ErrorN instance to UT and DB and gives both (and DB its UT) a reference back
    ''' to this object. Properties set here must exist before any sync call.
    ''' </summary>
    Public Sub New()
        UT = New CUtilityNios4

        UT.ErrorN = ErrorN

        DB = New CDatabaseNios4
        DB.ErrorN = ErrorN
        DB.UT = UT
        DB.NT = Me

        UT.NT = Me
    End Sub


    Private _iduser As Long = 0
    ''' <summary>
    ''' Filled from user.id in the reply by both Login overloads.
    ''' </summary>
    Public Property IdUser As Long
        Get
            Return _iduser
        End Get
        Set(ByVal value As Long)
            _iduser = value
        End Set
    End Property

    Private _token As String = ""
    Public Property Token As String
        Get
            Return _token
        End Get
        Set(ByVal value As String)
            _token = value
        End Set
    End Property

    Private _dbnamecloud As String = ""
    Public Property DBNameCloud As String
        Get
            Return _dbnamecloud
        End Get
        Set(ByVal value As String)
            _dbnamecloud = value
        End Set
    End Property

    Private _username As String = ""
    Public Property Username As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Private _password As String = ""
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the stored value of NomeCampo for the row whose gguid is GGUIDRiferimento and compares
    ''' it with ValoreConfronto. An empty ValoreConfronto gives EliminaLocale, an equal value gives
    ''' Nessuna, and a different value gives ScaricaFile. If no row matches, the result is Nessuna
    ''' and GGUIDOld is left untouched.
    ''' </summary>
    Private Function ConfrontaFile(ByVal NomeTabella As String, ByVal NomeCampo As String, ByVal GGUIDRiferimento As String, ByVal ValoreConfronto As String, ByRef GGUIDOld As String) As ConfrontoFile

        ConfrontaFile = ConfrontoFile.Nessuna

        ' Single quotes in the gguid are doubled and names are bracketed, so odd values still form
        ' a valid statement.
        Dim dtDati As DataTable = DB.GetSQL("SELECT gguid," & QuoteName(NomeCampo) & " FROM " & QuoteName(NomeTabella) & " where gguid='" & Replace(GGUIDRiferimento, "'", "''") & "'", Nothing)
        For Each Record As DataRow In dtDati.Rows
            If Record.RowState <> DataRowState.Deleted Then
                ' For an empty incoming value, GGUIDOld is taken from the stored JSON, but only
                ' when the stored field is not empty.
                If ValoreConfronto = "" Then
                    ConfrontaFile = ConfrontoFile.EliminaLocale
                    If UT.DBNullString(Record.Item(NomeCampo)) <> "" Then
                        ' Each backslash is doubled before parsing so the JSON reader keeps it as
                        ' a literal character. For example, C:\a becomes C:\\a.
                        Dim dictdbold As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Replace(Record.Item(NomeCampo), "\", "\\"))
                        GGUIDOld = dictdbold.Item("gguidfile").ToString
                    End If
                    Exit For
                ElseIf ValoreConfronto = UT.DBNullString(Record.Item(NomeCampo)) Then
                    ConfrontaFile = ConfrontoFile.Nessuna
                    Exit For
                ElseIf ValoreConfronto <> UT.DBNullString(Record.Item(NomeCampo)) Then
                    ConfrontaFile = ConfrontoFile.ScaricaFile
                    Dim dictdbold As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Replace(ValoreConfronto, "\", "\\"))
                    GGUIDOld = dictdbold.Item("gguidfile").ToString
                    Exit For
                End If
            End If
        Next

        dtDati.Dispose()
    End Function

    ''' <summary>
    ''' Wraps a table or column name in brackets and doubles any closing bracket, so a]b becomes
    ''' [a]]b].
    ''' </summary>
    Private Function QuoteName(ByVal Nome As String) As String
        Return "[" & Replace(Nome, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Builds a request whose service point allows up to 5 connections and drops idle ones after
    ''' 5000 ms.
    ''' </summary>
    Private Function CreateConnection(url As String) As HttpWebRequest
        ' This setting is process-wide, so it affects every other web request the application
        ' makes.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.ServicePoint.ConnectionLimit = 5
        request.ServicePoint.MaxIdleTime = 5000
        Return request
    End Function

    ''' <summary>
    ''' Checked by Synchronize after the first pass. When True, local data is wiped and a full pass
    ''' from TID 0 follows.
    ''' </summary>
    Dim ResetTotale As Boolean = False
    Dim OperazioniSUFile As New List(Of Dictionary(Of String, Object))
    Dim ContaSYNC_Upload As Single = 0
    Dim ContaSYNC_Download As Single = 0
    Dim ContaSYNC_DownloadNew As Single = 0
    ''' <summary>
    ''' Logs in with an existing token, which is stored even if the call fails. On success, the user
    ''' id is saved and the whole reply is returned.
    ''' </summary>
    Public Function Login(ByVal Token As String) As JObject

        ErrorN.ResetError()
        _token = Token

        Try

            Dim strJson As String
            Dim Connurl As String = ServerUrl & "/_master/?action=user_login&token=" & Token & "&system=" & DBSystem
            Dim request As HttpWebRequest = CreateConnection(Connurl)
            Dim response As HttpWebResponse = request.GetResponse()
            'create a stream to read the response
            Dim reader As StreamReader = New StreamReader(response.GetResponseStream())
            'decode the json 
            strJson = reader.ReadToEnd
            reader.Close()
            response.Close()
            Dim ws As JObject = JsonConvert.DeserializeObject(Of JObject)(strJson)
            ' The server reports failures in the body through an error flag. In that case only the
            ' message is set, and ErrorCode keeps its reset value.
            If CBool(ws.Item("error")) = True Then
                ErrorN.ErrorMessage = ws.Item("error_message")
                Return Nothing
            End If
            _iduser = ws.Item("user")("id")

            Return ws

        Catch ex As Exception
            ErrorN.ErrorCode = "E24"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Logs in with e-mail and password, both escaped for the query string. The token from the
    ''' reply replaces _token and is used by every later sync and download request.
    ''' </summary>
    Public Function Login(ByVal Username As String, ByVal Password As String) As JObject

        ErrorN.ResetError()

        _username = Username
        _password = Password

        Try

            Dim strJson As String
            Dim Connurl As String = ServerUrl & "/_master/?action=user_login&email=" & Uri.EscapeDataString(Username) & "&password=" & Uri.EscapeDataString(Password) & "&system=" & DBSystem
            Dim request As HttpWebRequest = CreateConnection(Connurl)
            Dim response As HttpWebResponse = request.GetResponse()
            'create a stream to read the response
            Dim reader As StreamReader = New StreamReader(response.GetResponseStream())
            'decode the json 
            strJson = reader.ReadToEnd
            reader.Close()
            response.Close()
            Dim ws As JObject = JsonConvert.DeserializeObject(Of JObject)(strJson)
            If CBool(ws.Item("error")) = True Then
                ErrorN.ErrorMessage = ws.Item("error_message").ToString
                Return Nothing
            End If

            _token = ws.Item("user")("token").ToString
            _iduser = ws.Item("user")("id")

            Return ws

        Catch ex As Exception
            ErrorN.ErrorCode = "E25"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets the connection used by DB without running a sync, for example before calling
    ''' DownloadFile alone.
    ''' </summary>
    Public Sub SetConnection(ByVal DBConnection As OleDbConnection)
        DB.DBConnection = DBConnection
    End Sub

    ''' <summary>
    ''' Runs a complete synchronization for one cloud database. TID is passed by reference through
    ''' to the token-based pass, so the caller gets whatever value it holds afterwards. It is reset
    ''' to 0 when a full resync happens.
    ''' </summary>
    Public Function Synchronize(ByVal UserName As String, ByVal Password As String, ByVal DBNameCloud As String, ByVal DBConnection As OleDbConnection, ByRef TID As Double) As Boolean
        ErrorN.ResetError()

        _username = UserName
        _password = Password
        _dbnamecloud = DBNameCloud
        DB.DBConnection = DBConnection

        Try

            If UT.LogCreation Then
                UT.AddListLog("START SYNC", 0)
                If TID = 0 Then
                    UT.AddListLog("Request complete sync (tid=0)", 1)
                Else
                    Dim dttid As Date = UT.NumToTid(TID)
                    UT.AddListLog("Start Sync TID=" & dttid.ToShortDateString & " " & dttid.ToLongTimeString & " (" & TID.ToString & ")", 1)
                End If
            End If

            'LOGIN ---------------------------------------
            Dim ws As JObject = Login(UserName, Password)
            ' Login has already filled ErrorN, so the method just stops here.
            If IsNothing(ws) Then Return False

            Dim CheckActive As Boolean = False
            ' The login reply lists the databases the user can access in its db array. Names must
            ' match exactly.
            For Each dbCloud As JObject In ws.Item("db")
                If dbCloud.Item("name").ToString = _dbnamecloud Then
                    CheckActive = True
                    Exit For
                End If
            Next

            If CheckActive = False Then
                ErrorN.ErrorMessage = "The requested cloud database does not exist"
                Return False
            End If

            ' Uses the token that Login just stored in _token.
            If Synchronize(_token, _dbnamecloud, DBConnection, TID) = False Then Return False

            ' Full reset: every table named in so_tables is emptied, along with users, the cleanup
            ' tables and the file index. Any failed delete aborts with False.
            If ResetTotale = True Then
                If UT.LogCreation Then
                    UT.AddListLog("SERVER SEND DELETE ALL DATA FOR RESYNC", 0)
                End If

                Dim dttables As DataTable = DB.GetSQL("SELECT * FROM so_tables", Nothing)
                For Each row As DataRow In dttables.Rows
                    If Not DB.SetSQL("DELETE FROM " & QuoteName(row.Item("tablename").ToString), Nothing, True) Then Return False
                Next
                If Not DB.SetSQL("DELETE FROM so_users", Nothing, True) Then Return False
                If Not DB.SetSQL("DELETE FROM lo_cleanbox", Nothing, True) Then Return False
                If Not DB.SetSQL("DELETE FROM lo_cleanfile", Nothing, True) Then Return False

                ' Cached files are named by gguidrif with the .filenios4 or .fileunios4 extension.
                ' They are removed only when a save directory is configured.
                If DB.SaveFileDirectory <> "" Then
                    dttables = DB.GetSQL("SELECT * FROM lo_file", Nothing)
                    For Each row As DataRow In dttables.Rows
                        ' File deletion errors are ignored so that one locked file does not stop
                        ' the reset.
                        Try
                            If System.IO.File.Exists(DB.SaveFileDirectory & IO.Path.DirectorySeparatorChar & row.Item("gguidrif") & ".filenios4") Then
                                System.IO.File.Delete(DB.SaveFileDirectory & IO.Path.DirectorySeparatorChar & row.Item("gguidrif") & ".filenios4")
                            End If

                            If System.IO.File.Exists(DB.SaveFileDirectory & IO.Path.DirectorySeparatorChar & row.Item("gguidrif") & ".fileunios4") Then
                                System.IO.File.Delete(DB.SaveFileDirectory & IO.Path.DirectorySeparatorChar & row.Item("gguidrif") & ".fileunios4")
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                End If

                ' lo_file is cleared only after its rows were read to locate the files on disk.
                If Not DB.SetSQL("DELETE FROM lo_file", Nothing, True) Then Return False

                TID = 0
                ' The second pass's result is returned directly, so the end-of-sync log entry and
                ' SaveLog below are skipped on this path.
                Return Synchronize(_token, _dbnamecloud, DBConnection, TID)
            End If

            If UT.LogCreation Then
                Dim dttid As Date = UT.NumToTid(TID)
                UT.AddListLog("End Sync TID=" & dttid.ToShortDateString & " " & dttid.ToLongTimeString & " (" & TID.ToString & ")", 1)
                UT.SaveLog()
            End If

        Catch ex As Exception
            ErrorN.ErrorCode = "E26"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Downloads one attachment, or its thumbnail, by table and gguid. It uses TokenUser when
    ''' given, otherwise the login token. Returns the bytes, or Nothing on error.
    ''' </summary>
    Public Function DownloadFile(ByVal TableName As String, ByVal GGUIDRif As String, ByVal DownloadThumb As Boolean, Optional ByVal TokenUser As String = "") As Byte()
        ErrorN.ResetError()

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            If TokenUser = "" Then TokenUser = _token

            Dim webClient As New WebClient
            Dim Url As String = ServerUrl & "/_sync/?action=file_download&token=" & TokenUser & "&db=" & _dbnamecloud & "&dos=Windows&dmodel=desktop&gguid=" & GGUIDRif & "&tablename=" & TableName & "&system=" & DBSystem

            If DownloadThumb Then
                Url &= "&thumb=1"
            End If

            ' With a temp path, the data goes to disk first, is read back and the file is deleted.
            ' Without one, it is downloaded straight into memory.
            If PathTempFile <> "" Then
                Dim nomefileTemp As String = Guid.NewGuid.ToString & ".temp"
                webClient.DownloadFile(Url, PathTempFile & nomefileTemp)
                Dim Scaricato As Byte() = System.IO.File.ReadAllBytes(PathTempFile & nomefileTemp)
                System.IO.File.Delete(PathTempFile & nomefileTemp)
                Return Scaricato
            Else
                Return webClient.DownloadData(Url)
            End If
        Catch ex As System.Net.WebException
            ' A 404 is detected from the message text and treated as a missing file rather than a
            ' failure. The code is set to E000 with no message, and a warning is logged with the
            ' gguid.
            If InStr(ex.Message, "404") > 0 Then
                ErrorN.ErrorCode = "E000"
                ErrorN.ErrorMessage = ""
                If Not IsNothing(UT) Then UT.AddWarningLog(ex.Message & " (gguidfile-> " & GGUIDRif & ")")
                Return Nothing
            End If
            ErrorN.ErrorCode = "E28W"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        Catch ex As Exception
            ErrorN.ErrorCode = "E28"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Asks the server for one block of changes since TID, starting at row ContaRighe. With
    ''' NumberRowSync 1000 and ContaRighe 2000, it sends partial=1000&amp;partial_from=2000. Returns
    ''' the parsed reply, or Nothing with ErrorN filled.
    ''' </summary>
    Private Function RiceviBlocco(ByVal TID As Double, ByVal ContaRighe As Single) As Dictionary(Of String, Object)
        ErrorN.ResetError()

        Try

            ' Turns off the 100-Continue handshake, so POST bodies are sent at once without
            ' waiting for the server's interim reply.
            Net.ServicePointManager.Expect100Continue = False

            If UT.LogCreation Then
                UT.AddListLog("!!! - DOWNLOAD DATA", 1)
            End If

            Dim strJson As String
            Dim strCn As String = ServerUrl & "/_sync/?action=sync_all&token=" & _token & "&db=" & _dbnamecloud & "&tid_sync=" & TID & "&dos=Windows&dmodel=desktop"
            strCn &= "&partial=" & NumberRowSync.ToString & "&partial_from=" & ContaRighe.ToString & "&system=" & DBSystem

            Dim httpwebrequestsend As HttpWebRequest = CreateConnection(strCn)
            httpwebrequestsend.ContentType = "application/json"
            httpwebrequestsend.Method = "POST"

            ' This call sends no real data. The body is a fixed placeholder object whose only key,
            ' XXX, holds a list with one empty string.
            Dim dictTableupload As New Dictionary(Of String, Object)
            Dim listRec As New List(Of String)
            listRec.Add("")
            dictTableupload.Add("XXX", listRec)

            Dim json As String = JsonConvert.SerializeObject(dictTableupload)
            Dim bytedict As Byte() = Text.Encoding.UTF8.GetBytes(json)
            httpwebrequestsend.ContentLength = bytedict.Length
            Dim mystream As IO.Stream = httpwebrequestsend.GetRequestStream()
            mystream.Write(bytedict, 0, bytedict.Length)
            mystream.Close()

            'get response
            Dim response As HttpWebResponse = httpwebrequestsend.GetResponse()
            'create a stream to read the response
            Dim reader As StreamReader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
            'decode the json 
            strJson = reader.ReadToEnd
            reader.Close()
            response.Close()
            Dim dd As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(strJson)
            ' A result of KO carries the server's own code and message, which are copied into
            ' ErrorN.
            If dd.Item("result") = "KO" Then
                ErrorN.ErrorCode = dd.Item("code")
                ErrorN.ErrorMessage = dd.Item("message")
                Return Nothing
            End If
            Return dd

        Catch ex As Exception
            ErrorN.ErrorCode = "E076D"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts Valori as JSON to the same sync action as RiceviBlocco, flagging whether this is a
    ''' partial send. Returns the parsed reply, or Nothing with ErrorN filled.
    ''' </summary>
    Private Function SpedisciBlocco(ByVal Valori As Dictionary(Of String, Object), ByVal TID As Double, ByVal InvioParziale As Boolean) As Dictionary(Of String, Object)
        ErrorN.ResetError()

        Try

            Net.ServicePointManager.Expect100Continue = False

            If UT.LogCreation Then
                UT.AddListLog("!!! - UPLOAD DATA", 1)
            End If

            Dim strJson As String
            Dim strCn As String = ServerUrl & "/_sync/?action=sync_all&token=" & _token & "&db=" & _dbnamecloud & "&tid_sync=" & TID & "&dos=Windows&dmodel=desktop&partial_send=" & UT.CONVBO(InvioParziale) & "&system=" & DBSystem
            ' Only a non-partial send also asks for the first block of NumberRowSync rows back,
            ' starting from row 0.
            If InvioParziale = False Then
                strCn &= "&partial=" & NumberRowSync.ToString & "&partial_from=0"
            End If

            Dim httpwebrequestsend As HttpWebRequest = CreateConnection(strCn)

            httpwebrequestsend.ContentType = "application/json"
            httpwebrequestsend.Method = "POST"

            Dim json As String = JsonConvert.SerializeObject(Valori)
            Dim bytedict As Byte() = Text.Encoding.UTF8.GetBytes(json)
            httpwebrequestsend.ContentLength = bytedict.Length
            Dim mystream As IO.Stream = httpwebrequestsend.GetRequestStream()
            mystream.Write(bytedict, 0, bytedict.Length)
            mystream.Close()

            'get response
            Dim response As HttpWebResponse = httpwebrequestsend.GetResponse()
            'create a stream to read the response
            Dim reader As StreamReader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
            'decode the json 
            strJson = reader.ReadToEnd
            reader.Close()
            response.Close()
            Dim ddRis As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(strJson)

            If ddRis.Item("result") = "KO" Then
                ErrorN.ErrorCode = ddRis.Item("code")
                ErrorN.ErrorMessage = ddRis.Item("message")
                Return Nothing
            End If

            Return ddRis

        Catch ex As System.Net.WebException
            ' As in DownloadFile, a 404 in the message gives code E000 with an empty message
            ' instead of an error code.
            If InStr(ex.Message, "404") > 0 Then
                ErrorN.ErrorCode = "E000"
                ErrorN.ErrorMessage = ""
                Return Nothing
            End If
            ErrorN.ErrorCode = "E30W"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        Catch ex As Exception
            ErrorN.ErrorCode = "E30"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

End Class
