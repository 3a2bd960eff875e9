Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class CSyncNios4

    ''' <summary>
    ''' One sync pass with the cloud service: sends what lo_syncbox and lo_cleanbox mark, then
    ''' applies what changed on the service after TID. On success TID becomes the service's newest
    ''' tid. An answer that asks for a wipe sets ResetTotale and returns True with TID unchanged.
    ''' </summary>
    Public Function Synchronize(ByVal Token As String, ByVal DBNameCloud As String, ByVal DBConnection As OleDbConnection, ByRef TID As Double) As Boolean
        ' Clears any error left from an earlier call, so a failure code read after this pass
        ' belongs to this pass.
        ErrorN.ResetError()

        ' Kept in fields for the whole pass; every SQL helper at the end of this class runs its
        ' command on DB.DBConnection.
        _token = Token
        _dbnamecloud = DBNameCloud
        DB.DBConnection = DBConnection

        ' ApplicaBlocco adds to these lists and counters page by page, so they must start empty
        ' here and only describe this pass.
        ResetTotale = False
        OperazioniSUFile.Clear()
        ListNewData.Clear()
        ListUpdateData.Clear()
        ListDeleteData.Clear()
        ListNewFieldCurrency.Clear()
        ListNewFieldCounter.Clear()
        ContaSYNC_Upload = 0
        ContaSYNC_Download = 0
        ContaSYNC_DownloadNew = 0
        TotaleRigheSYNC = 0

        Try

            If Not DB.CheckDatabase() Then Return False

            'UPLOAD ---------------------------------------
            Dim Tabelle As JArray = DB.ExtractSO_Tables()
            ' Each extraction gives Nothing on failure; returning here stops the pass before
            ' anything is sent or any box row is removed.
            If IsNothing(Tabelle) Then Return False
            Dim Campi As JArray = DB.ExtractSO_Fields()
            If IsNothing(Campi) Then Return False
            Dim Utenti As JArray = DB.ExtractSO_Users()
            If IsNothing(Utenti) Then Return False
            Dim TabelleEliminate As JArray = DB.ExtractDelete_Table()
            If IsNothing(TabelleEliminate) Then Return False
            Dim CampiEliminati As JArray = DB.ExtractDelete_Field()
            If IsNothing(CampiEliminati) Then Return False

            ' lo_cleanbox rows with gguidrif 1 or 2 are the table and field deletions above.
            Dim RigheEliminate As New JArray
            ' dtPulizia is kept whole because every one of its rows, skipped ones included, is
            ' deleted after the upload succeeds.
            Dim dtPulizia As DataTable = DB.GetSQL("SELECT gguid,tablename,gguidrif FROM lo_cleanbox ORDER BY tid")
            If IsNothing(dtPulizia) Then Return False
            For Each r As DataRow In dtPulizia.Rows
                If Trim(r("gguidrif")) = "1" Or Trim(r("gguidrif")) = "2" Then Continue For
                ' The gguid sent is gguidrif, the deleted row's own gguid, not the gguid of the
                ' lo_cleanbox entry.
                RigheEliminate.Add(New JObject From {{"tablename", LCase(r("tablename").ToString)}, {"gguid", Trim(r("gguidrif").ToString)}})
            Next

            ' GROUP BY folds repeated marks for the same row and operation into one, so a row
            ' changed several times is read and sent once.
            Dim dtBox As DataTable = DB.GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation")
            If IsNothing(dtBox) Then Return False
            Dim CampiFile As Dictionary(Of String, CDatabaseNios4.FieldType) = DB.ElencoCampiFileImmagini()
            Dim Righe As New List(Of Dictionary(Of String, Object))
            For Each rBox As DataRow In dtBox.Rows
                Dim NomeTabella As String = LCase(rBox("tablename"))
                ' Only operation 0 on user tables is sent as a row; so_ and lo_ tables travel
                ' through the so_ lists instead. Skipped rows are still removed from lo_syncbox
                ' later.
                If rBox("typeoperation") <> 0 Or Mid(NomeTabella, 1, 3) = "so_" Or Mid(NomeTabella, 1, 3) = "lo_" Then Continue For
                If Not DB.ExistsTable(NomeTabella) Then Continue For

                Dim dtRiga As DataTable = LeggiSQL("SELECT * FROM " & QuoteName(NomeTabella) & " WHERE gguid=?", rBox("gguid"))
                ' A row marked but since removed locally has nothing to send and is passed over.
                If dtRiga.Rows.Count = 0 Then Continue For
                Dim Riga As Dictionary(Of String, Object) = DB.EstraiRiga(dtRiga.Rows(0), NomeTabella, dtRiga, DB.ListTypeFields(NomeTabella))
                ' A row that cannot be extracted aborts the whole pass, so no batch is sent with
                ' rows missing.
                If IsNothing(Riga) Then Return False

                ' Attachments travel with their row: {"gguid": gguidfile, "file": bytes}.
                Dim Allegati As New JArray
                For Each Chiave As String In CampiFile.Keys
                    ' Keys have the form "table|field". For "orders|photo", Len("orders") + 2 = 8,
                    ' so Mid yields "photo".
                    If Not UploadFile Or Not Chiave.StartsWith(NomeTabella & "|") Then Continue For
                    Dim Valore As String = UT.DBNullString(dtRiga.Rows(0)(Mid(Chiave, Len(NomeTabella) + 2)))
                    If Valore = "" Then Continue For
                    ' The field holds JSON metadata rather than the file; its gguidfile names the
                    ' stored content.
                    Dim GGUIDFile As String = Metadati(Valore)("gguidfile").ToString
                    Dim Contenuto As Byte() = DB.RecoverFile(NomeTabella, GGUIDFile)
                    If Not IsNothing(Contenuto) Then Allegati.Add(New JObject From {{"gguid", GGUIDFile}, {"file", Contenuto}})
                Next
                If Allegati.Count > 0 Then Riga.Add("files", Allegati)
                Righe.Add(Riga)
            Next

            ' For 250 rows and NumberRowSync 100, Ceiling(2.5) gives 3 batches. With no rows Max
            ' keeps one batch, so the metadata and deletions are still sent.
            Dim Blocchi As Integer = Math.Max(1, Math.Ceiling(Righe.Count / NumberRowSync))
            Dim dd As Dictionary(Of String, Object) = Nothing
            For Blocco As Integer = 0 To Blocchi - 1
                Dim Valori As New Dictionary(Of String, Object)
                ' Metadata and deletions go only with the first batch; later batches carry rows
                ' alone.
                If Blocco = 0 Then
                    Valori.Add("so_tables", Tabelle)
                    Valori.Add("so_fields", Campi)
                    Valori.Add("so_users", Utenti)
                    Valori.Add("delete_tables", TabelleEliminate)
                    Valori.Add("delete_fields", CampiEliminati)
                    Valori.Add("delete_rows", RigheEliminate)
                End If
                ' Batch 2 of 250 rows skips 200 and takes the remaining 50.
                Dim RigheBlocco As List(Of Dictionary(Of String, Object)) = Righe.Skip(Blocco * NumberRowSync).Take(NumberRowSync).ToList
                Valori.Add("rows", RigheBlocco)

                ' The last batch is sent whole and its answer is the first page of downloads.
                dd = SpedisciBlocco(Valori, TID, Blocco < Blocchi - 1)
                ' dd is overwritten each batch, so after the loop it holds only the last answer,
                ' the first download page.
                If IsNothing(dd) Then Return False
                ' A reset leaves lo_syncbox, lo_cleanbox and TID untouched, so nothing local is
                ' lost before the wipe.
                If ChiedeReset(dd) Then Return True

                ContaSYNC_Upload += RigheBlocco.Count
                RaiseEvent SendStatus(Me, Stato())
            Next

            ' Boxes are cleared only after every batch was accepted; any earlier return leaves
            ' them for the next pass to resend.
            For Each r As DataRow In dtBox.Rows
                EseguiSQL("DELETE FROM lo_syncbox WHERE tablename=? AND gguid=? AND typeoperation=?", r("tablename"), r("gguid"), r("typeoperation"))
            Next
            For Each r As DataRow In dtPulizia.Rows
                ' Deletes by the entry's own gguid, so the table and field deletion entries
                ' skipped above are cleared too.
                EseguiSQL("DELETE FROM lo_cleanbox WHERE gguid=?", r("gguid"))
            Next

            'DOWNLOAD -------------------------------------
            ' The first page's tid and count hold for the pass: later changes sort after them.
            TotaleRigheSYNC = dd("total")
            ' ServerTID is applied to TID only at the end, after every page has been written.
            ServerTID = dd("tid")
            Dim ContaRighe As Single = 0
            Do
                If Not ApplicaBlocco(dd) Then Return False
                Dim RighePagina As Integer = Elenco(dd, "rows").Count
                ContaRighe += RighePagina
                RaiseEvent SendStatus(Me, Stato())

                ' The empty-page test ends the loop when the service serves fewer rows than its
                ' total promised. With total 250 and pages of 100, 100 and 50, it stops after the
                ' third.
                If ContaRighe >= TotaleRigheSYNC Or RighePagina = 0 Then Exit Do
                ' Paging asks again with the old TID and the offset reached, so every page comes
                ' from the same set of changes.
                dd = RiceviBlocco(TID, ContaRighe)
                If IsNothing(dd) Then Return False
                If ChiedeReset(dd) Then Return True
            Loop

            ' Any return before this line leaves TID as it was, so the next pass downloads the
            ' same changes again.
            TID = ServerTID

        Catch ex As Exception
            ' Writes already executed before the exception stay in the database; only TID and the
            ' boxes keep their earlier state.
            ErrorN.ErrorCode = "E27"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Writes one page of the service's answer: tables and fields (created where missing), users,
    ''' rows with their attachments, and deleted rows. Nothing written here enters lo_syncbox.
    ''' </summary>
    Private Function ApplicaBlocco(ByVal dd As Dictionary(Of String, Object)) As Boolean

        ' Elenco gives an empty array for a missing section, so a page without tables skips this
        ' loop.
        For Each T As JObject In Elenco(dd, "so_tables")
            Dim NomeTabella As String = LCase(T("tablename").ToString)
            ' A table is created only when eli is 0 and it is missing locally; a failed creation
            ' abandons the page and the pass.
            If CInt(T("eli")) = 0 AndAlso Not DB.ExistsTable(NomeTabella) Then
                If Not DB.CreateTable(NomeTabella, True) Then Return False
            End If
            ' Removing by tablename first keeps one description per table even if the service
            ' changed its gguid; the gguid lookup then usually finds nothing and ScriviRiga
            ' inserts.
            EseguiSQL("DELETE FROM so_tables WHERE tablename=?", NomeTabella)
            ScriviRiga("so_tables", T, LeggiSQL("SELECT * FROM so_tables WHERE gguid=?", T("gguid").ToString))
        Next

        For Each F As JObject In Elenco(dd, "so_fields")
            Dim NomeTabella As String = LCase(F("tablename").ToString)
            Dim NomeCampo As String = LCase(F("fieldname").ToString)
            Dim Tipo As CDatabaseNios4.FieldType = CInt(F("fieldtype"))
            ' A field is added only to a table that exists, so a field whose table is absent
            ' locally is described in so_fields but not created.
            If CInt(F("eli")) = 0 AndAlso DB.ExistsTable(NomeTabella) AndAlso Not DB.ExistsField(NomeTabella, NomeCampo) Then
                If Not DB.CreateFieldInTable(Tipo, NomeTabella, NomeCampo) Then Return False
                ' New currency and counter fields are recorded as "table|field" for the caller to
                ' act on after the pass.
                If Tipo = CDatabaseNios4.FieldType.Currency Then ListNewFieldCurrency.Add(NomeTabella & "|" & NomeCampo)
                If Tipo = CDatabaseNios4.FieldType.Counter Then ListNewFieldCounter.Add(NomeTabella & "|" & NomeCampo)
            End If
            EseguiSQL("DELETE FROM so_fields WHERE tablename=? AND fieldname=?", NomeTabella, NomeCampo)
            ScriviRiga("so_fields", F, LeggiSQL("SELECT * FROM so_fields WHERE gguid=?", F("gguid").ToString))
        Next

        For Each U As JObject In Elenco(dd, "so_users")
            ScriviRiga("so_users", U, LeggiSQL("SELECT * FROM so_users WHERE gguid=?", U("gguid").ToString))
            ' With DownloadAllUser off, only the user whose id equals IdUser is checked locally.
            If DownloadAllUser OrElse CLng(U("id")) = IdUser Then
                If Not DB.ControllaEsistenzaUtenteLocale(U, U("tid").ToString) Then Return False
            End If
        Next

        ' Read after tables and fields were applied, so fields created on this page are included.
        Dim CampiFile As Dictionary(Of String, CDatabaseNios4.FieldType) = DB.ElencoCampiFileImmagini()
        For Each R As JObject In Elenco(dd, "rows")
            Dim NomeTabella As String = LCase(R("tablename").ToString)
            If Not DB.ExistsTable(NomeTabella) Then Continue For
            Dim GGUID As String = R("gguid").ToString
            ' cvalues arrives as a JSON string; the row's own tid overrides any tid inside it.
            Dim Valori As JObject = JObject.Parse(R("cvalues").ToString)
            Valori("tid") = R("tid")
            ' Locale serves both as the existence test and as the column list ScriviRiga works
            ' from.
            Dim Locale As DataTable = LeggiSQL("SELECT * FROM " & QuoteName(NomeTabella) & " WHERE gguid=?", GGUID)

            For Each Chiave As String In CampiFile.Keys
                If Not Chiave.StartsWith(NomeTabella & "|") Then Continue For
                Dim NomeCampo As String = Mid(Chiave, Len(NomeTabella) + 2)
                ' Appending "" turns a missing or null field into an empty string.
                Dim Valore As String = Valori.Value(Of String)(NomeCampo) & ""
                Dim GGUIDOld As String = ""
                Dim Esito As ConfrontoFile = ConfrontaFile(NomeTabella, NomeCampo, GGUID, Valore, GGUIDOld)
                ' A row new to this database with a non-empty file value has nothing local to
                ' compare, so its file is downloaded.
                If Esito = ConfrontoFile.Nessuna And Locale.Rows.Count = 0 And Valore <> "" Then Esito = ConfrontoFile.ScaricaFile

                If Esito = ConfrontoFile.ScaricaFile Then
                    Dim Meta As Dictionary(Of String, Object) = Metadati(Valore)
                    GGUIDOld = Meta("gguidfile").ToString
                    Dim NomeFile As String = ""
                    If Meta.ContainsKey("filename") Then NomeFile = Meta("filename").ToString
                    Dim TipoFile As CDatabaseNios4.FileType = CDatabaseNios4.FileType.Image
                    If CampiFile(Chiave) = CDatabaseNios4.FieldType.File Then TipoFile = CDatabaseNios4.FileType.File
                    ' Without DownloadFileInSync the download is queued in OperazioniSUFile and
                    ' the row is written without waiting for it.
                    If DownloadFileInSync Then
                        ' Nothing from the download aborts only when an error code other than
                        ' "E000" was set.
                        If IsNothing(DB.DownloadFileAndSave(NomeTabella, GGUIDOld, NomeFile, TipoFile)) And ErrorN.ErrorCode <> "E000" Then Return False
                    Else
                        OperazioniSUFile.Add(New Dictionary(Of String, Object) From {{"operation", "download"}, {"tablename", NomeTabella}, {"gguid", GGUIDOld}, {"filename", NomeFile}, {"type", TipoFile}})
                    End If
                ElseIf Esito = ConfrontoFile.EliminaLocale And GGUIDOld <> "" Then
                    EseguiSQL("DELETE FROM lo_file WHERE gguidrif=?", GGUIDOld)
                    ' Both stored forms of the file are removed; with no SaveFileDirectory set, no
                    ' path is built on disk.
                    For Each Estensione As String In {".filenios4", ".fileunios4"}
                        Dim Percorso As String = DB.SaveFileDirectory & IO.Path.DirectorySeparatorChar & GGUIDOld & Estensione
                        If DB.SaveFileDirectory <> "" AndAlso IO.File.Exists(Percorso) Then IO.File.Delete(Percorso)
                    Next
                End If
            Next

            ' ScriviRiga returns True only when it inserted, which is what separates new rows from
            ' updates in the counters.
            If ScriviRiga(NomeTabella, Valori, Locale) Then
                ListNewData.Add(R)
                ContaSYNC_DownloadNew += 1
            Else
                ListUpdateData.Add(R)
            End If
            ContaSYNC_Download += 1
        Next

        For Each D As JObject In Elenco(dd, "delete_rows")
            Dim NomeTabella As String = LCase(D("tablename").ToString)
            ' Deletions for tables missing locally are still reported in ListDeleteData.
            If DB.ExistsTable(NomeTabella) Then EseguiSQL("DELETE FROM " & QuoteName(NomeTabella) & " WHERE gguid=?", D("gguid").ToString)
            ListDeleteData.Add(D)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Inserts the row (True) or updates it by gguid (False). Locale is the local row, or no row, with
    ''' the table's columns; each value is converted by its field type, or by the column's type for
    ''' columns so_fields does not describe.
    ''' </summary>
    Private Function ScriviRiga(ByVal NomeTabella As String, ByVal Valori As JObject, ByVal Locale As DataTable) As Boolean
        Dim TipiCampi As Dictionary(Of String, CDatabaseNios4.FieldType) = DB.ListTypeFields(NomeTabella)
        Dim Colonne As New List(Of String)
        Dim Parametri As New List(Of Object)
        ' Walks local columns, so JSON keys without a column are ignored and columns missing from
        ' the JSON keep their value.
        For Each C As DataColumn In Locale.Columns
            If Not Valori.ContainsKey(C.ColumnName) Then Continue For
            Dim Tipo As CDatabaseNios4.FieldType = CDatabaseNios4.FieldType.Text
            ' The so_fields type comes first; numeric columns it does not describe become
            ' NumberDecimal, strings stay Text, and any other column type is left out.
            If TipiCampi.ContainsKey(C.ColumnName) Then
                Tipo = TipiCampi(C.ColumnName)
            ElseIf C.DataType Is GetType(Double) Or C.DataType Is GetType(Single) Or C.DataType Is GetType(Integer) Then
                Tipo = CDatabaseNios4.FieldType.NumberDecimal
            ElseIf C.DataType IsNot GetType(String) Then
                Continue For
            End If
            Colonne.Add(QuoteName(C.ColumnName))
            ' PreparaCampoDaSincronizzatore yields an SQL literal; ValoreSQL turns it back into a
            ' parameter so the value is never spliced into the statement.
            Parametri.Add(ValoreSQL(DB.PreparaCampoDaSincronizzatore(Tipo, CType(Valori(C.ColumnName), JValue).Value)))
        Next

        If Locale.Rows.Count = 0 Then
            ' With columns a and b this builds "INSERT INTO t (a,b) VALUES (?,?)", one placeholder
            ' per parameter.
            EseguiSQL("INSERT INTO " & QuoteName(NomeTabella) & " (" & Join(Colonne.ToArray, ",") & ") VALUES (" & Join(Enumerable.Repeat("?", Colonne.Count).ToArray, ",") & ")", Parametri.ToArray)
            Return True
        End If
        ' The gguid goes last because its placeholder is the last one in the WHERE clause.
        Parametri.Add(Valori("gguid").ToString)
        ' Join with "=?," turns a,b into "a=?,b", and the trailing "=?" completes "a=?,b=?".
        EseguiSQL("UPDATE " & QuoteName(NomeTabella) & " SET " & Join(Colonne.ToArray, "=?,") & "=? WHERE gguid=?", Parametri.ToArray)
        Return False
    End Function

    ''' <summary>
    ''' Turns the SQL literal that PreparaCampoDaSincronizzatore gives back into a parameter value.
    ''' </summary>
    Private Function ValoreSQL(ByVal Letterale As String) As Object
        Letterale = Trim(Letterale)
        ' Both the NULL literal and an empty result become DBNull.
        If Letterale = "NULL" Or Letterale = "" Then Return DBNull.Value
        ' Strips the outer quotes and undoubles inner ones: 'O''Brien' becomes O'Brien.
        If Left(Letterale, 1) = "'" Then Return Mid(Letterale, 2, Len(Letterale) - 2).Replace("''", "'")
        ' Val reads the leading number with a dot as separator, so "12.5" gives 12.5 as a Double.
        Return Val(Letterale)
    End Function

    ''' <summary>
    ''' The JSON kept in a file, image or sign field; backslashes are doubled as ConfrontaFile does.
    ''' </summary>
    Private Function Metadati(ByVal Valore As String) As Dictionary(Of String, Object)
        ' Doubling makes each backslash in the stored text read as a literal backslash rather than
        ' a JSON escape.
        Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Replace(Valore, "\", "\\"))
    End Function

    Private Function ChiedeReset(ByVal dd As Dictionary(Of String, Object)) As Boolean
        ' ResetTotale, once set, stays True for the rest of the pass, so later checks keep
        ' reporting the reset.
        If dd.ContainsKey("reset") AndAlso CBool(dd("reset")) Then ResetTotale = True
        Return ResetTotale
    End Function

    Private Function Elenco(ByVal dd As Dictionary(Of String, Object), ByVal Chiave As String) As JArray
        ' A missing section or a value that is not a JArray gives an empty array, so callers can
        ' loop and count without checks.
        If dd.ContainsKey(Chiave) AndAlso TypeOf dd(Chiave) Is JArray Then Return dd(Chiave)
        Return New JArray
    End Function

    Private Function Stato() As JObject
        ' A fresh snapshot of the counters for each SendStatus event.
        Return New JObject From {{"upload", ContaSYNC_Upload}, {"download", ContaSYNC_Download}, {"downloadnew", ContaSYNC_DownloadNew}, {"total", TotaleRigheSYNC}}
    End Function

    Private Function ComandoSQL(ByVal SQL As String, ByVal Valori() As Object) As OleDbCommand
        If UT.LogCreation Then UT.AddListLog("SQL - " & SQL, 1)
        Dim Comando As New OleDbCommand(SQL, DB.DBConnection)
        For Each Valore As Object In Valori
            ' OleDb binds "?" placeholders by position, so the order of Valori must match their
            ' order in the SQL.
            Comando.Parameters.Add(New OleDbParameter("?", Valore))
        Next
        Return Comando
    End Function

    Private Sub EseguiSQL(ByVal SQL As String, ByVal ParamArray Valori() As Object)
        ComandoSQL(SQL, Valori).ExecuteNonQuery()
    End Sub

    Private Function LeggiSQL(ByVal SQL As String, ByVal ParamArray Valori() As Object) As DataTable
        Dim Tabella As New DataTable
        Dim Adattatore As New OleDbDataAdapter(ComandoSQL(SQL, Valori))
        ' Fill runs the parameterised query and returns an empty table when no row matches, which
        ' callers test with Rows.Count.
        Adattatore.Fill(Tabella)
        Return Tabella
    End Function

End Class
