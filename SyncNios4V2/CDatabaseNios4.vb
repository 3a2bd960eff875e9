Imports System.IO
Imports System.Drawing
Imports Ionic.Zip
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


''' <summary>
''' Wraps one OLE DB connection, kept in _CN, and builds every SQL statement as concatenated text.
''' Reads go through GetSQL, which fills a DataTable, and writes go through SetSQL, which runs the
''' statement and then, unless told to skip, passes the text to SaveSQLInSync so the affected table
''' and gguid are queued in lo_syncbox. Most methods first call SettaConnessione, which adopts a
''' connection passed in or falls back to the stored one. Most methods catch exceptions and report
''' them through ErrorN, returning False or Nothing instead of throwing.
''' </summary>
Public Class CDatabaseNios4
    Public UT As New CUtilityNios4

    Public NT As CSyncNios4
    ''' <summary>
    ''' Error state for the whole object. Most methods reset it on entry and fill ErrorCode and
    ''' ErrorMessage on failure, so a caller must read it right after a False or Nothing result,
    ''' before the next call clears it. Rows built by GetRowsN4, GetRowN4 and NewRowN4 are given
    ''' this same instance, so an error raised by a row and one raised by the database overwrite
    ''' each other.
    ''' </summary>
    Public ErrorN As New CUtilityNios4.CErrorN
    ''' <summary>
    ''' Holds one DataRow together with the table it belongs to and the CDatabaseNios4 that produced
    ''' it, so a caller can read or change fields by name and write the row back with Save. The
    ''' factory methods in this class fill all four members. A row built by hand needs DB, Riga and
    ''' Tablename set before Save can work.
    ''' </summary>
    Public Class RowN4
        ''' <summary>
        ''' Save refuses to run while this is empty. The factories copy it from their TableName
        ''' argument, not from the SQL, so it must name the table the row really came from.
        ''' </summary>
        Public Tablename As String = ""
        Public ErrorN As New CUtilityNios4.CErrorN
        ''' <summary>
        ''' Save calls methods on this object without checking it, so Nothing here ends in the E4
        ''' branch of Save.
        ''' </summary>
        Public DB As CDatabaseNios4 = Nothing
        Friend Riga As DataRow = Nothing

        ''' <summary>
        ''' Default indexer: row("name") reads or writes a column. A column the table lacks reads as
        ''' Nothing and ignores writes, so a misspelt name fails silently. A database NULL reads
        ''' back as DBNull.Value, not as Nothing.
        ''' </summary>
        Default Public Property Value(ByVal FieldName As String) As Object
            Get
                ErrorN.ResetError()
                Try
                    ' A row with no DataRow behind it reads every field as Nothing, the same
                    ' result as an unknown column.
                    If IsNothing(Riga) Then Return Nothing
                    If Riga.Table.Columns.Contains(FieldName) Then
                        Return Riga(FieldName)
                    End If
                Catch ex As Exception
                    ErrorN.ErrorMessage = ex.Message
                    Return Nothing
                End Try
                Return Nothing
            End Get
            Set(ByVal value As Object)
                ErrorN.ResetError()
                Try
                    If Not IsNothing(Riga) Then
                        If Riga.Table.Columns.Contains(FieldName) Then
                            ' The DataRow converts the value to the column's type. A value it
                            ' cannot convert throws, and the catch below reports it as E3 without
                            ' changing the row.
                            Riga(FieldName) = value
                        End If
                    End If
                Catch ex As Exception
                    ErrorN.ErrorCode = "E3"
                    ErrorN.ErrorMessage = ex.Message
                End Try
            End Set
        End Property


        ''' <summary>
        ''' Writes the wrapped row back through SaveDataRow, which inserts it first when its gguid
        ''' is empty or a six-character placeholder and then updates every column. A connection
        ''' passed here is handed to SettaConnessione, so it also becomes the owning object's stored
        ''' connection for every later call.
        ''' </summary>
        Public Function Save(Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
            ErrorN.ResetError()

            Try

                ' This goes through the owner, so a failure sets the owner's ErrorN. For rows from
                ' the factories that is the same object as this row's ErrorN.
                If Not DB.SettaConnessione(DBConnection) Then Return False

                If Tablename = "" Then Return False

                ' Nothing is passed as the connection, so SaveDataRow uses the connection that
                ' SettaConnessione has just adopted or kept.
                If Not DB.SaveDataRow(Tablename, Riga, Nothing) Then Return False


                Return True

            Catch ex As Exception
                ErrorN.ErrorCode = "E4"
                ErrorN.ErrorMessage = ex.Message
                Return False
            End Try

        End Function


    End Class

    ''' <summary>
    ''' Folder used when files are kept on disk instead of in lo_file. SaveFile adds a trailing
    ''' separator when the text has none, while RecoverFile always inserts one between this value
    ''' and the file name.
    ''' </summary>
    Public SaveFileDirectory As String = ""
    ''' <summary>
    ''' DownloadFileAndSave passes this to SaveFile as the choice between the lo_file table and the
    ''' disk. RecoverFile reads it only to decide whether a missing or empty SaveFileDirectory
    ''' counts as an error (E152PP) or just as "no file".
    ''' </summary>
    Public SaveFileInDB As Boolean = True


    ''' <summary>
    ''' Chosen by TipoDB from the connection's provider string. It decides how SetSQL rewrites
    ''' column types and how NDATASQL writes date literals.
    ''' </summary>
    Enum DatabaseType
        NothingType = -1
        Access = 1
        SQLServer = 2
    End Enum

    ''' <summary>
    ''' Image makes SaveFile accept a System.Drawing.Image and encode it to bytes, while File
    ''' expects a byte array. The integer value is written to lo_file.[type].
    ''' </summary>
    Enum FileType
        NothingType = 0
        Image = 1
        File = 2
    End Enum

    ''' <summary>
    ''' Starts as Access until a connection is adopted. SetSQL reads this field directly, while the
    ''' other methods read it through DBType.
    ''' </summary>
    Dim _dbtype As DatabaseType = DatabaseType.Access

    Public Property DBType As DatabaseType
        Get
            Return _dbtype
        End Get
        Set(value As DatabaseType)
            _dbtype = value
        End Set
    End Property


    ''' <summary>
    ''' The integer values are what so_fields.fieldtype stores, and ListTypeFields casts them
    ''' straight back with CInt. The numbering has gaps (no 7, 8, 13, 16 or 19), and
    ''' ElencoCampiFileImmagini queries the literal values 2, 28 and 30 (Image, File, Sign), so
    ''' existing numbers must not be renumbered.
    ''' </summary>
    Public Enum FieldType
        NothingType = -1
        Text = 0
        Note = 1
        Image = 2
        Percentage = 3
        Check = 4
        Currency = 5
        Color = 6
        DateField = 18
        NumberInteger = 9
        NumberDecimal = 10
        Separator = 11
        List = 12
        Email = 14
        Counter = 15
        NumberIntegerBIG = 17
        SubTable = 20
        DocumentState = 21
        Tree = 22

        NOTUSED = 23
        GeographicLocation = 24
        Link = 25
        Phone = 26
        StateList = 27
        File = 28

        Distributor = 29
        Sign = 30
        CheckList = 31

        UsersList = 32
        Button = 33
        Html = 34
    End Enum


    ''' <summary>
    ''' Records a removed record in lo_cleanbox: a fresh random gguid for the entry, tid from
    ''' UT.NTID, arc 0, empty ut and uta, the source table in tablename and the removed record's key
    ''' in gguidrif. Delete calls this before it runs its DELETE, so each removal leaves this entry
    ''' behind.
    ''' </summary>
    Public Function AddCleanBox(ByVal GGUID As String, ByVal tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return False

        Dim StringaSQL As String

        Try

            StringaSQL = "INSERT INTO lo_cleanbox("
            StringaSQL = StringaSQL & "gguid,"
            StringaSQL = StringaSQL & "tid,"
            StringaSQL = StringaSQL & "arc,"
            StringaSQL = StringaSQL & "ut,"
            StringaSQL = StringaSQL & "uta,"
            StringaSQL = StringaSQL & "tablename,"
            StringaSQL = StringaSQL & "gguidrif,"
            ' Drops the trailing comma from the column list and closes it, so
            ' "…tablename,gguidrif," becomes "…tablename,gguidrif)". The same trick closes the
            ' VALUES list further down.
            StringaSQL = Mid(StringaSQL, 1, Len(StringaSQL) - 1) & ")"
            StringaSQL = StringaSQL & " VALUES('" & Guid.NewGuid.ToString & "',"
            StringaSQL = StringaSQL & UT.NTID & ","
            StringaSQL = StringaSQL & "0,"
            StringaSQL = StringaSQL & "'',"
            StringaSQL = StringaSQL & "'',"
            StringaSQL = StringaSQL & "'" & tablename & "',"
            StringaSQL = StringaSQL & "'" & GGUID & "',"
            StringaSQL = Mid(StringaSQL, 1, Len(StringaSQL) - 1) & ")"
            ' SkipSync is False, but SaveSQLInSync drops statements on lo_cleanbox by name, so
            ' this insert never reaches lo_syncbox.
            If Not SetSQL(StringaSQL, DBConnection, False) Then Return False

            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Soft-deletes every row that the given SELECT returns, by calling the key-based Trash for
    ''' each gguid. The target table is the name GetSQL reads from the first FROM in the query. When
    ''' the result has no gguid column or no table name could be read, the method does nothing and
    ''' still returns True. It stops at the first failure, and rows already trashed stay trashed.
    ''' </summary>
    Public Function Trash(ByVal SQLString As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return False

        Try

            Dim dt As DataTable = GetSQL(SQLString, DBConnection)
            If IsNothing(dt) Then Return False

            ' Quietly succeeding here means a SELECT that leaves out gguid, or has no FROM that
            ' GetSQL's pattern can read, marks nothing.
            If Not dt.Columns.Contains("gguid") Then Return True
            If dt.TableName = "" Then Return True

            For Each r As DataRow In dt.Rows

                If Not Trash(r("gguid"), dt.TableName, DBConnection) Then Return False

            Next

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Soft delete: sets eli to 1 and stamps tid with UT.NTID, leaving the row in the table. As an
    ''' UPDATE it passes through SaveSQLInSync, which queues the table and gguid in lo_syncbox with
    ''' typeoperation 0, the same kind as any edit.
    ''' </summary>
    Public Function Trash(ByVal GGUID As String, ByVal tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return False

        Try

            ' SetSQL gets no connection here and so runs on _CN, which SettaConnessione has just
            ' replaced if a connection was passed in.
            If Not SetSQL("UPDATE " & tablename & " set eli=1,tid=" & UT.NTID.ToString & " WHERE gguid='" & GGUID & "'") Then Return False

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hard-deletes every row the given SELECT returns, one gguid at a time through the key-based
    ''' Delete, so each removal is also recorded in lo_cleanbox. It follows the same rules as the
    ''' query form of Trash: no gguid column or no table name means True with nothing done, and the
    ''' first failure stops the loop.
    ''' </summary>
    Public Function Delete(ByVal SQLString As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return False

        Try

            Dim dt As DataTable = GetSQL(SQLString, DBConnection)
            If IsNothing(dt) Then Return False

            If Not dt.Columns.Contains("gguid") Then Return True
            If dt.TableName = "" Then Return True

            For Each r As DataRow In dt.Rows

                If Not Delete(r("gguid"), dt.TableName, DBConnection) Then Return False

            Next

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Hard delete in two steps: first a lo_cleanbox entry, then the DELETE. If the lo_cleanbox
    ''' insert fails, nothing is deleted. If the DELETE fails, the lo_cleanbox entry stays behind.
    ''' The DELETE text contains "delete" and a quoted gguid, so SaveSQLInSync queues it in
    ''' lo_syncbox with typeoperation 1.
    ''' </summary>
    Public Function Delete(ByVal GGUID As String, ByVal tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return False

        Try

            If Not AddCleanBox(GGUID, tablename, DBConnection) Then Return False

            If Not SetSQL("DELETE FROM " & tablename & " WHERE gguid='" & GGUID & "'") Then Return False

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Runs any SELECT and wraps each result row in a RowN4 that shares this object's ErrorN.
    ''' Nothing means either no connection or a query failure, and ErrorN tells which. An empty
    ''' result gives an empty list, not Nothing.
    ''' </summary>
    Public Function GetRowsN4(ByVal TableName As String, ByVal SQL As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As List(Of RowN4)
        Try
            If Not SettaConnessione(DBConnection) Then Return Nothing

            ' GetSQL gets no connection here. SettaConnessione has already stored any connection
            ' passed in, so the query runs on it anyway.
            Dim table As DataTable = GetSQL(SQL)
            If IsNothing(table) Then Return Nothing

            Dim ELEMENTS As New List(Of RowN4)

            For Each Riga As DataRow In table.Rows

                Dim Row As New RowN4
                Row.ErrorN = ErrorN
                Row.DB = Me
                Row.Riga = Riga
                ' utc and tidc are set only in memory. SaveDataRow leaves both columns out of its
                ' UPDATE, so Save does not write these values back for an existing row.
                If Row.Riga.Table.Columns.Contains("utc") Then Row.Riga("utc") = ""
                If Row.Riga.Table.Columns.Contains("tidc") Then Row.Riga("tidc") = UT.NTID()
                ' The name comes from the argument, not from the SQL. A query on one table paired
                ' with another table's name makes Save write to the wrong table.
                Row.Tablename = TableName

                ELEMENTS.Add(Row)
            Next

            Return ELEMENTS

        Catch ex As Exception
            ErrorN.ErrorCode = "E1B"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches one record by key and wraps it like GetRowsN4. If more than one row matched, only
    ''' the first is used. "Not found" and "error" both return Nothing. GetSQL resets ErrorN, so
    ''' after a Nothing with no new error recorded the key simply does not exist.
    ''' </summary>
    Public Function GetRowN4(ByVal TableName As String, ByVal GGUID As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As RowN4
        Try
            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim table As DataTable = GetSQL("SELECT * FROM " & TableName & " WHERE gguid='" & GGUID & "'")
            If IsNothing(table) Then Return Nothing
            If table.Rows.Count = 0 Then Return Nothing

            Dim Row As New RowN4
            Row.ErrorN = ErrorN
            Row.DB = Me
            Row.Riga = table.Rows(0)
            If Row.Riga.Table.Columns.Contains("utc") Then Row.Riga("utc") = ""
            If Row.Riga.Table.Columns.Contains("tidc") Then Row.Riga("tidc") = UT.NTID()
            Row.Tablename = TableName

            Return Row

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    Public Function NewRowN4(ByVal TableName As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As RowN4
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            ' The filter on the literal gguid 'X' is there only so the adapter loads the table's
            ' columns, types and key, normally with no rows. The new row is then appended to this
            ' schema-only table.
            Dim table As DataTable = GetSQL("SELECT * FROM " & TableName & " WHERE gguid='X'")
            If IsNothing(table) Then Return Nothing

            Dim Row As New RowN4
            Row.ErrorN = ErrorN
            Row.DB = Me
            ' EmptyDataRow fills each column with a type default, and gguid gets a six-character
            ' placeholder. SaveDataRow recognises that placeholder on Save and inserts the record
            ' under a full GUID.
            Row.Riga = EmptyDataRow(table, DBConnection)
            If Row.Riga.Table.Columns.Contains("utc") Then Row.Riga("utc") = ""
            If Row.Riga.Table.Columns.Contains("tidc") Then Row.Riga("tidc") = UT.NTID()
            Row.Tablename = TableName


            Return Row

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks a starting value from the column's .NET type name. A string column called gguid gets
    ''' the first six characters of a new GUID with the dashes removed, so "3f2a9c1e-…" gives
    ''' "3f2a9c". That length of six is exactly what SaveDataRow treats as "not yet inserted". Types
    ''' not listed here, such as Decimal or Int64, fall through to Nothing. The function has no
    ''' declared return type, so it returns Object.
    ''' </summary>
    Public Function DefaultValueDataColumn(ByVal Column As DataColumn)


        Select Case Column.DataType.ToString

            Case "System.String"
                If Column.ColumnName = "gguid" Then Return Mid(Replace(Guid.NewGuid.ToString, "-", ""), 1, 6)

                Return ""
            Case "System.Double", "System.Int32", "System.Single"
                Return 0
            Case "System.Boolean"
                ' A Boolean column named NN starts as True. Every other Boolean starts as False.
                If Column.ColumnName = "NN" Then Return True
                Return False
            Case "System.DateTime"
                Return DBNull.Value
            Case "System.Byte[]"
                Return DBNull.Value


        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new row with DefaultValueDataColumn's values in every column and adds it to the
    ''' table, so its RowState is Added and Row.Table still points at this table, which SaveDataRow
    ''' needs. If a default breaks a constraint loaded by AddWithKey, the Add throws and the method
    ''' returns Nothing with E2.
    ''' </summary>
    Public Function EmptyDataRow(ByVal Table As DataTable, Optional DBConnection As OleDb.OleDbConnection = Nothing) As DataRow
        ErrorN.ResetError()

        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim R As DataRow = Table.NewRow

            For Each C As DataColumn In Table.Columns
                R(C.ColumnName) = DefaultValueDataColumn(C)
            Next
            Table.Rows.Add(R)

            Return R

        Catch ex As Exception
            ErrorN.ErrorCode = "E2"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes a DataRow to the table named by TableName, in two phases. A record that is not yet
    ''' stored (gguid empty, or exactly six characters) is first inserted as a stub under a new
    ''' GUID. Then every eligible column is written through one or more UPDATE statements keyed on
    ''' gguid. tid and ut are refreshed in the DataRow on every save. Byte[] columns are never
    ''' written here.
    ''' </summary>
    Public Function SaveDataRow(ByVal TableName As String, ByVal Row As DataRow, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False

            Dim Table As DataTable = Row.Table
            ' Any gguid of exactly six characters counts as new, so a real stored key of that
            ' length would be inserted again instead of updated. Or evaluates both sides, so both
            ' tests run on the same value.
            If Row("gguid") = "" Or Len(Row("gguid")) = 6 Then
                Dim GGUID2 As String = Guid.NewGuid.ToString
                ' The stub carries only gguid, utc and tidc. Every other column gets its table
                ' default until the UPDATE below fills it. SetSQL queues the insert in lo_syncbox
                ' as typeoperation 0.
                If Not SetSQL("INSERT INTO " & TableName & "(gguid,utc,tidc) VALUES ('" & GGUID2 & "'," & "''," & UT.NTID() & ")") Then Return False
                ' The new key goes back into the DataRow, so the WHERE clauses below target the
                ' stub and the caller's row ends up with its stored key.
                Row("gguid") = GGUID2
            End If

            ' Both columns must exist in the row. If either is missing the assignment throws and
            ' the save ends with E5, after any stub insert has already run.
            Row("tid") = UT.NTID
            Row("ut") = ""

            Dim SQLUPD As String = "UPDATE " & TableName & " SET "
            Dim Modificati As Boolean = False
            For Each C As DataColumn In Table.Columns

                ' gguid is the key used in the WHERE clause, and utc and tidc are set only by the
                ' stub insert, so these are never updated. NN and CC are skipped by name as well.
                If C.ColumnName <> "gguid" And C.ColumnName <> "NN" And C.ColumnName <> "CC" And C.ColumnName <> "utc" And C.ColumnName <> "tidc" Then

                    Select Case C.DataType.ToString

                        Case "System.String"

                            ' The DBNull is replaced inside the caller's DataRow itself, so after
                            ' Save the row shows "" where it held NULL.
                            If IsDBNull(Row(C.ColumnName)) Then Row(C.ColumnName) = ""

                            ' Embedded quotes are doubled, so O'Neil is written as 'O''Neil'. The
                            ' brackets let column names that clash with SQL keywords through.
                            SQLUPD = SQLUPD & " [" & C.ColumnName & "]='" & Replace(Row(C.ColumnName), "'", "''") & "',"
                            Modificati = True
                        Case "System.Double", "System.Int32", "System.Single"

                            If IsDBNull(Row(C.ColumnName)) Then Row(C.ColumnName) = 0

                            ' Under a culture with a decimal comma, 3.5 prints as "3,5", and the
                            ' comma is turned into a dot so the literal stays valid SQL. Only
                            ' Double, Int32 and Single columns take this branch.
                            SQLUPD = SQLUPD & " [" & C.ColumnName & "]=" & Replace(Row(C.ColumnName).ToString, ",", ".") & ","
                            Modificati = True

                        Case "System.Boolean"

                            If IsDBNull(Row(C.ColumnName)) Then Row(C.ColumnName) = False

                            SQLUPD = SQLUPD & " [" & C.ColumnName & "]=" & UT.CONVBO(Row(C.ColumnName)) & ","
                            Modificati = True

                        Case "System.DateTime"

                            If Not IsDBNull(Row(C.ColumnName)) Then
                                ' A date becomes a provider-specific literal through NDATASQL. A
                                ' NULL date is written as SQL NULL instead.
                                SQLUPD = SQLUPD & " [" & C.ColumnName & "]=" & NDATASQL(Row(C.ColumnName)) & ","
                            Else
                                SQLUPD = SQLUPD & " [" & C.ColumnName & "]=NULL,"
                            End If
                            Modificati = True

                        ' Binary columns are left out on purpose. Files and images are stored
                        ' through SaveFile, in lo_file or on disk, not through this update.
                        Case "System.Byte[]"

                    End Select

                    ' Keeps each statement near 1000 characters. Once the text passes that length
                    ' and holds at least one assignment, the trailing comma is cut, the WHERE is
                    ' added and the chunk is run, and a new UPDATE begins with the next column.
                    ' For example, if the text reaches 1020 characters after the 25th column,
                    ' those 25 are sent and the 26th starts a new statement. Each chunk is a
                    ' separate statement with its own lo_syncbox entry, and a failing chunk leaves
                    ' earlier chunks applied.
                    If Len(SQLUPD) > 1000 And Modificati Then
                        SQLUPD = Mid(SQLUPD, 1, Len(SQLUPD) - 1) & " WHERE gguid='" & Row("gguid") & "'"
                        If Not SetSQL(SQLUPD) Then Return False

                        SQLUPD = "UPDATE " & TableName & " SET "
                        Modificati = False

                    End If




                End If

            Next

            ' Sends whatever is left after the last chunk. If the last chunk ended exactly at the
            ' final column, Modificati is False and no empty UPDATE is sent.
            If Modificati Then
                SQLUPD = Mid(SQLUPD, 1, Len(SQLUPD) - 1) & " WHERE gguid='" & Row("gguid") & "'"
                If Not SetSQL(SQLUPD) Then Return False
            End If


            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E5"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' The one connection all commands run on. Only SettaConnessione assigns it. This class never
    ''' opens or closes it, so SetSQL needs it already open, as OleDbCommand.ExecuteNonQuery does.
    ''' </summary>
    Private _CN As System.Data.OleDb.OleDbConnection = Nothing

    ''' <summary>
    ''' Assigning goes through SettaConnessione, so setting Nothing keeps the current connection
    ''' instead of clearing it, and setting a new one also re-detects DBType.
    ''' </summary>
    Public Property DBConnection As OleDb.OleDbConnection
        Get
            Return _CN
        End Get
        Set(value As OleDb.OleDbConnection)
            SettaConnessione(value)
        End Set
    End Property


    ''' <summary>
    ''' Maps the provider string to a DatabaseType: the Jet 4.0 provider means Access, and an empty
    ''' provider means SQLServer. Any other provider string leaves NothingType, and then SetSQL does
    ''' no type rewriting and NDATASQL returns an empty string.
    ''' </summary>
    Private Sub TipoDB()
        DBType = DatabaseType.NothingType

        If _CN.Provider = "Microsoft.Jet.OLEDB.4.0" Then DBType = DatabaseType.Access
        If _CN.Provider = "" Then DBType = DatabaseType.SQLServer

    End Sub

    ''' <summary>
    ''' Creates each bookkeeping table that does not yet exist: lo_settings, lo_cleanbox,
    ''' lo_syncbox, lo_cleanfile, lo_file, so_tables, so_fields and so_users. Each one except
    ''' lo_syncbox also gets an index on gguid. Existing tables are left exactly as they are, with
    ''' no columns added, so the method can run on every start. It stops at the first failure, and
    ''' tables created before that point stay.
    ''' </summary>
    Public Function CheckDatabase(Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False

            If Not ExistsTable("lo_settings", Nothing) Then
                ' The DDL is written in Access types. SetSQL rewrites DOUBLE and TEXT when the
                ' connection is SQL Server. CREATE statements contain none of the keywords
                ' SaveSQLInSync looks for, so they leave no lo_syncbox entry.
                If Not SetSQL("CREATE TABLE lo_settings(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,[param] TEXT NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '')", Nothing, False) Then Return False
                If Not CreateIndex("nindex_lo_settings", "lo_settings", "gguid", Nothing) Then Return False
            End If

            If Not ExistsTable("lo_cleanbox", Nothing) Then
                If Not SetSQL("CREATE TABLE lo_cleanbox(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,uta VARCHAR(255) NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '',arc INTEGER NOT NULL DEFAULT 0,tablename TEXT NOT NULL DEFAULT '',gguidrif CHAR(40) NOT NULL DEFAULT '')", Nothing, False) Then Return False
                If Not CreateIndex("nindex_lo_cleanbox", "lo_cleanbox", "gguid", Nothing) Then Return False
            End If

            If Not ExistsTable("lo_syncbox", Nothing) Then
                ' lo_syncbox has no key or index, so the same table and gguid can be queued many
                ' times. The Extract methods collapse repeats with GROUP BY.
                If Not SetSQL("CREATE TABLE lo_syncbox(tablename TEXT NOT NULL DEFAULT '',gguid TEXT NOT NULL DEFAULT '', typeoperation INTEGER NOT NULL DEFAULT 0)", Nothing, False) Then Return False
            End If


            If Not ExistsTable("lo_cleanfile", Nothing) Then
                If Not SetSQL("CREATE TABLE lo_cleanfile(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,uta VARCHAR(255) NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '',arc INTEGER NOT NULL DEFAULT 0,tablename TEXT NOT NULL DEFAULT '',gguidrif CHAR(40) NOT NULL DEFAULT '',type INTEGER NOT NULL DEFAULT 0)", Nothing, False) Then Return False
                If Not CreateIndex("nindex_lo_cleanfile", "lo_cleanfile", "gguid", Nothing) Then Return False
            End If


            If Not ExistsTable("lo_file", Nothing) Then

                ' [file] holds the file bytes and becomes VARBINARY(MAX) on SQL Server.
                ' RecoverFile skips rows whose [file] is NULL and goes on to look on disk.
                If Not SetSQL("CREATE TABLE lo_file(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,uta VARCHAR(255) NOT NULL DEFAULT '',ut VARCHAR(255) NOT NULL DEFAULT '',arc INTEGER NOT NULL DEFAULT 0,tablename TEXT NOT NULL DEFAULT '',gguidrif CHAR(40) NOT NULL DEFAULT '',[type] INTEGER NOT NULL DEFAULT 0,[file] OLEOBJECT,filename TEXT NOT NULL DEFAULT '')", Nothing) Then Return False
                If Not CreateIndex("nindex_lo_file", "lo_file", "gguid", Nothing) Then Return False
            End If

            If Not ExistsTable("so_tables", Nothing) Then
                If Not SetSQL("CREATE TABLE so_tables (gguid VARCHAR(40) Not NULL Default '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '' , displayable DOUBLE NOT NULL DEFAULT 0,eliminable DOUBLE NOT NULL DEFAULT 0,editable DOUBLE NOT NULL DEFAULT 0 , tablename TEXT NOT NULL DEFAULT '',syncyes DOUBLE NOT NULL DEFAULT 0,syncsel DOUBLE NOT NULL DEFAULT 0,[param] TEXT NOT NULL DEFAULT '',expressions TEXT NOT NULL DEFAULT '',tablelabel TEXT NOT NULL DEFAULT '',newlabel TEXT NOT NULL DEFAULT '', ind INTEGER NOT NULL DEFAULT 0,lgroup TEXT NOT NULL DEFAULT '')", Nothing) Then Return False
                If Not CreateIndex("nindex_so_tables", "so_tables", "gguid", Nothing) Then Return False
            End If

            If Not ExistsTable("so_fields", Nothing) Then
                If Not SetSQL("CREATE TABLE so_fields(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '' , displayable DOUBLE NOT NULL DEFAULT 0,eliminable DOUBLE NOT NULL DEFAULT 0,editable DOUBLE NOT NULL DEFAULT 0 , tablename TEXT NOT NULL DEFAULT '', fieldname TEXT NOT NULL DEFAULT '', fieldlabel TEXT NOT NULL DEFAULT '', fieldtype INTEGER NOT NULL DEFAULT 0, viewcolumn INTEGER NOT NULL DEFAULT 0, columnwidth DOUBLE NOT NULL DEFAULT 0, obligatory INTEGER NOT NULL DEFAULT 0, [param] TEXT NOT NULL DEFAULT '', ofsystem INTEGER NOT NULL DEFAULT 0, expression TEXT NOT NULL DEFAULT '', style TEXT NOT NULL DEFAULT '', panel TEXT NOT NULL DEFAULT '', panelindex INTEGER NOT NULL DEFAULT 0, fieldlabel2 TEXT NOT NULL DEFAULT '', ind INTEGER NOT NULL DEFAULT 0, columnindex INTEGER NOT NULL DEFAULT 0)", Nothing) Then Return False

                If Not CreateIndex("nindex_so_fields", "so_fields", "gguid", Nothing) Then Return False
            End If

            If Not ExistsTable("so_users", Nothing) Then
                If Not SetSQL("CREATE TABLE so_users(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '' , [username] TEXT NOT NULL DEFAULT '', [password_hash] TEXT NOT NULL DEFAULT '', [param] TEXT NOT NULL DEFAULT '', categories DOUBLE NOT NULL DEFAULT 0,[admin] INTEGER NOT NULL DEFAULT 0,id INTEGER NOT NULL DEFAULT 0, ind INTEGER NOT NULL DEFAULT 0)", Nothing) Then Return False

                If Not CreateIndex("nindex_so_users", "so_users", "gguid", Nothing) Then Return False
            End If

            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E6"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Picks the connection for the current call. A non-Nothing argument replaces _CN and re-runs
    ''' TipoDB. Nothing keeps the stored connection. If both are Nothing, the method fails with only
    ''' ErrorMessage set and no ErrorCode. Because the argument is stored, any connection passed to
    ''' any method stays in use for all later calls.
    ''' </summary>
    Private Function SettaConnessione(ByVal DBConnection As OleDb.OleDbConnection) As Boolean
        If IsNothing(DBConnection) And IsNothing(_CN) Then

            ErrorN.ErrorMessage = "Manca la connessione al database"
            Return False

        End If

        If Not IsNothing(DBConnection) Then
            _CN = DBConnection
            ' The provider is checked again on every switch, so moving between an Access and a SQL
            ' Server connection also changes how SQL is rewritten and how dates are formatted.
            TipoDB()
        End If

        Return True


    End Function


    ''' <summary>
    ''' Reads an executed statement's text to find its table and record key, then queues the change
    ''' in lo_syncbox through SaveInSynBox: typeoperation 0 for INSERT and UPDATE, 1 for DELETE. The
    ''' bookkeeping tables are never queued. Any exception is swallowed, so a statement the parser
    ''' cannot follow is simply not queued and the original write still stands.
    ''' </summary>
    Public Sub SaveSQLInSync(ByVal StringaSQL As String)

        Try

            ' Only the exact spellings shown are lowercased, so "GGUID" becomes "gguid" but
            ' "Update" or "Insert Into" stay as they are and are not recognised further down.
            StringaSQL = Replace(StringaSQL, "GGUID", "gguid")

            StringaSQL = Replace(StringaSQL, "UPDATE", "update")
            StringaSQL = Replace(StringaSQL, "DELETE", "delete")
            StringaSQL = Replace(StringaSQL, "INSERT INTO", "insert into")
            StringaSQL = Replace(StringaSQL, "VALUES", "values")


            Dim Tablename As String = ""
            Dim GGUID As String = ""
            Dim Tipo As Integer = -1

            Dim Letto As Boolean = False

            ' The checks run in order and the first keyword found decides the kind of statement. A
            ' string with none of them leaves Tablename empty, and nothing is queued.
            If InStr(StringaSQL, "insert into") > 0 Then

                Tipo = 0
                ' The first non-empty token after "into" is the table, cut at any "(": both
                ' "insert into t1(gguid,tid)" and "insert into t1 (gguid)" give "t1".
                Dim spli As String() = Split(StringaSQL, " ")

                For Each linea In spli

                    If Letto And linea <> "" Then

                        Dim dd As String() = Split(linea, "(")
                        Tablename = Trim(dd(0))
                        Exit For
                    End If

                    If linea = "into" Then Letto = True

                Next

                If Tablename <> "" Then

                    Dim campi As String = ""
                    Dim valori As String = ""
                    Dim gguidmodo As Boolean = False
                    Dim valoremodo As Boolean = False

                    Dim POSGUID As Integer
                    ' Scans each character. The first "(" starts collecting the column list, any
                    ' later "(" starts collecting values, and ")" stops collecting. For "insert
                    ' into t(gguid,tid) values('ab',5)", campi becomes "gguid,tid" and valori
                    ' becomes "'ab',5", so gguid is at position 0 and the key is "ab".
                    For Each ch As String In StringaSQL

                        If ch = "(" Then
                            If campi = "" Then
                                gguidmodo = True
                            Else
                                valoremodo = True
                            End If
                        End If

                        If ch = ")" Then
                            gguidmodo = False
                            valoremodo = False

                        End If


                        If gguidmodo And ch <> "(" And ch <> ")" Then campi = campi & ch
                        If valoremodo And ch <> "(" And ch <> ")" Then valori = valori & ch

                    Next

                    POSGUID = -1

                    If campi <> "" And valori <> "" Then

                        Dim vv As String() = Split(campi, ",")
                        For X = 0 To vv.Count - 1
                            ' The match ignores case but needs the bare name: a bracketed
                            ' "[gguid]", or a name with a leading space after the comma, is not
                            ' found, and then no key is recorded.
                            If LCase(vv(X)) = "gguid" Then
                                POSGUID = X
                                Exit For
                            End If
                        Next

                        If POSGUID <> -1 Then
                            vv = Split(valori, ",")
                            ' The value at the same position as the gguid column, with its quotes
                            ' removed, becomes the queued key.
                            GGUID = Replace(vv(POSGUID), "'", "")
                        End If


                    End If

                End If

            ElseIf InStr(StringaSQL, "update") > 0 Then
                Tipo = 0
                Dim spli As String() = Split(StringaSQL, " ")

                For Each linea In spli

                    If Letto And linea <> "" Then
                        ' For UPDATE the table is simply the first non-empty token after "update".
                        Tablename = linea
                        Exit For
                    End If

                    If linea = "update" Then Letto = True

                Next


                If Tablename <> "" Then

                    ' Finds gguid, optionally in brackets, then "=", then a quoted run of letters,
                    ' digits and hyphens. The search starts at index 3 of the text. The key is
                    ' then taken from the whole match, split on "=" with quotes stripped: " WHERE
                    ' gguid='abc-1'" gives "abc-1". An UPDATE with no quoted gguid in it, such as
                    ' the column fills in CreateFieldInTable, yields an empty key and is not
                    ' queued.
                    Dim regex As New System.Text.RegularExpressions.Regex("\b\[?gguid\]?\s*=\s*['""""""]([a-zA-Z0-9\-]+)['""""]")
                    Dim mat As System.Text.RegularExpressions.Match = regex.Match(StringaSQL, 3)
                    If mat.Success Then
                        Dim s As String = mat.Value

                        Dim dd As String() = Split(s, "=")
                        GGUID = Replace(dd(1), "'", "")

                    End If

                End If


            ElseIf InStr(StringaSQL, "delete") > 0 Then
                Tipo = 1
                Dim spli As String() = Split(StringaSQL, " ")

                For Each linea In spli

                    ' For DELETE the word "from" is skipped, so "delete from t where …" gives "t".
                    If Letto And linea <> "" And LCase(linea) <> "from" Then
                        Tablename = linea
                        Exit For
                    End If

                    If linea = "delete" Then Letto = True

                Next


                If Tablename <> "" Then

                    Dim regex As New System.Text.RegularExpressions.Regex("\b\[?gguid\]?\s*=\s*['""""""]([a-zA-Z0-9\-]+)['""""]")
                    Dim mat As System.Text.RegularExpressions.Match = regex.Match(StringaSQL, 3)
                    If mat.Success Then
                        Dim s As String = mat.Value

                        Dim dd As String() = Split(s, "=")
                        GGUID = Replace(dd(1), "'", "")

                    End If


                End If

            End If

            ' Changes to these bookkeeping tables are never queued by SaveSQLInSync. The
            ' comparison is exact, so a different letter case of the same name would be queued.
            Dim Ok As Boolean = True
            If Tablename = "lo_file" Then Ok = False
            If Tablename = "lo_syncbox" Then Ok = False
            If Tablename = "lo_cleanbox" Then Ok = False
            If Tablename = "lo_cleanfile" Then Ok = False
            If Tablename = "lo_settings" Then Ok = False
            If Tablename = "so_tables" Then Ok = False
            If Tablename = "so_fields" Then Ok = False
            If Tablename = "so_users" Then Ok = False

            If Ok Then
                ' SaveInSynBox itself drops the entry when the table or the key is empty, so an
                ' unparsed statement still adds nothing.
                SaveInSynBox(Tablename, GGUID, Tipo)
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Appends one row to lo_syncbox with the table, the key and the operation type, where
    ''' SaveSQLInSync passes 0 for insert or update and 1 for delete. It runs directly on _CN
    ''' without SettaConnessione, so a connection must already be stored. Every error, including a
    ''' missing lo_syncbox table, is swallowed and ErrorN is left untouched.
    ''' </summary>
    Public Sub SaveInSynBox(ByVal Tablename As String, ByVal GGUID As String, Optional Type As Integer = 0)

        Try

            If Tablename = "" Or GGUID = "" Then Exit Sub

            Dim SQL As String = "INSERT INTO lo_syncbox(tablename,gguid,typeoperation) VALUES ("
            SQL = SQL & "'" & Replace(Tablename, "'", "''") & "',"
            SQL = SQL & "'" & GGUID & "',"
            SQL = SQL & Type.ToString

            SQL = SQL & ")"

            ' Running the insert directly instead of through SetSQL keeps it from being parsed and
            ' queued again, and keeps ErrorN as the caller's statement left it.
            Dim command As OleDbCommand = _CN.CreateCommand
            command.CommandText = SQL
            command.ExecuteNonQuery()
            command.Dispose()

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Runs a statement that returns no rows. On SQL Server it first turns Access type names into
    ''' SQL Server ones. It then executes, and afterwards passes the final text to SaveSQLInSync
    ''' unless SkipSync is True. An exception skips the sync step, so failed statements are never
    ''' queued.
    ''' </summary>
    Public Function SetSQL(ByVal SQLString As String, Optional DBConnection As OleDb.OleDbConnection = Nothing, Optional ByVal SkipSync As Boolean = False) As Boolean
        ErrorN.ResetError()


        Try

            If Not SettaConnessione(DBConnection) Then Return False

            If _dbtype = DatabaseType.SQLServer Then
                ' Plain text replacement over the whole statement, so a leading space is needed:
                ' "tid DOUBLE NOT NULL" becomes "tid FLOAT NOT NULL", and "[file] OLEOBJECT"
                ' becomes "[file] VARBINARY(MAX)".
                SQLString = Replace(SQLString, " DOUBLE", " FLOAT")
                SQLString = Replace(SQLString, " SINGLE", " FLOAT")
                SQLString = Replace(SQLString, " MEMO", " NVARCHAR(MAX)")
                SQLString = Replace(SQLString, " TEXT", " NVARCHAR(MAX)")

                SQLString = Replace(SQLString, " OLEOBJECT", " VARBINARY(MAX)")

                ' Access-style "DELETE * FROM t" becomes "DELETE  FROM t", which SQL Server
                ' accepts.
                SQLString = Replace(SQLString, "DELETE *", "DELETE ")

            End If
            If UT.LogCreation Then UT.AddListLog("SETSQL - " & SQLString, 1)
            Dim command As OleDbCommand = _CN.CreateCommand
            command.CommandText = SQLString

            command.ExecuteNonQuery()
            command.Dispose()

            If Not SkipSync Then
                ' The rewritten text is what gets parsed, so on SQL Server the lo_syncbox entry
                ' reflects the statement as it actually ran.
                SaveSQLInSync(SQLString)
            End If

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E7"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fetches a file's bytes through NT.DownloadFile, stores them with SaveFile (in lo_file or on
    ''' disk, by SaveFileInDB) and returns the same bytes. A failed save returns Nothing even though
    ''' the download itself succeeded.
    ''' </summary>
    Public Function DownloadFileAndSave(ByVal TableName As String, ByVal GGUIDRif As String, ByVal FileName As String, ByVal FileType As FileType, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Byte()

        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return Nothing

        Dim FileBytes() As Byte = NT.DownloadFile(TableName, GGUIDRif, False, "")

        If IsNothing(FileBytes) And ErrorN.ErrorCode <> "E000" Then Return Nothing

        If Not IsNothing(FileBytes) Then
            ' No connection is passed, so SaveFile works on the connection adopted above.
            If Not SaveFile(FileType, FileBytes, TableName, GGUIDRif, FileName, SaveFileInDB) Then Return Nothing
        End If

        Return FileBytes
    End Function


    ''' <summary>
    ''' Reads back a stored file by delegating to RecoverFile with the same table and key.
    ''' </summary>
    Public Function RecoverDownloadFile(ByVal TableName As String, ByVal GGUIDRif As String, ByVal FileName As String, ByVal FileType As FileType, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Byte()
        ErrorN.ResetError()

        If Not SettaConnessione(DBConnection) Then Return Nothing

        Return RecoverFile(TableName, GGUIDRif, DBConnection)
    End Function
    ''' <summary>
    ''' Looks for a stored file in a fixed order. First it checks lo_file rows for this gguidrif and
    ''' table and returns the first non-NULL [file]. Then, only if SaveFileDirectory names an
    ''' existing folder, it checks for the zipped "&lt;key&gt;.filenios4" and then the plain
    ''' "&lt;key&gt;.fileunios4". Nothing means no file was found, and ErrorN tells whether that was
    ''' an error. The key is trimmed before use.
    ''' </summary>
    Public Function RecoverFile(ByVal TableName As String, ByVal GGUIDRif As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Byte()

        ErrorN.ResetError()
        If Not SettaConnessione(DBConnection) Then Return Nothing
        Dim GGUIDRifX As String = Trim(GGUIDRif)

        Try

            Dim td As DataTable = GetSQL("SELECT [file] FROM lo_file WHERE gguidrif='" & GGUIDRifX & "' and tablename='" & TableName & "'")
            For Each r As DataRow In td.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                If Not IsDBNull(r("file")) Then Return CType(r("file"), Byte())

            Next

            ' With no folder set, the result is Nothing. It is reported as E152PP only when files
            ' are meant to live on disk. When SaveFileInDB is True, the missing folder just means
            ' the file was not in the database.
            If SaveFileDirectory = "" Then
                If Not SaveFileInDB Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                End If
                Return Nothing
            End If
            If Not System.IO.Directory.Exists(SaveFileDirectory) Then
                If Not SaveFileInDB Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                End If
                Return Nothing
            End If

            ' The zipped copy takes precedence when both kinds of copy exist. SaveFile deletes
            ' both before writing, so normally only one is present.
            If File.Exists(SaveFileDirectory & IO.Path.DirectorySeparatorChar & GGUIDRifX & ".filenios4") Then


                Dim mso As New MemoryStream()
                Using z As ZipFile = ZipFile.Read(SaveFileDirectory & IO.Path.DirectorySeparatorChar & GGUIDRifX & ".filenios4")
                    z.Password = "<ZIP_PASSWORD>"
                    ' Only the first entry is read. SaveFile writes exactly one entry per archive,
                    ' named after the key.
                    z.Entries(0).Extract(mso)
                End Using
                Return mso.ToArray


            End If

            If File.Exists(SaveFileDirectory & IO.Path.DirectorySeparatorChar & GGUIDRifX & ".fileunios4") Then
                Return File.ReadAllBytes(SaveFileDirectory & IO.Path.DirectorySeparatorChar & GGUIDRifX & ".fileunios4")
            End If

            Return Nothing

        Catch ex As Exception
            ErrorN.ErrorCode = "E8"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Picks the encoder SaveFile uses to turn an Image into bytes, keeping the original format
    ''' when it is JPEG, GIF, TIFF, PNG or BMP. An in-memory bitmap with no file format becomes PNG
    ''' when it is 32bpp ARGB, which keeps the alpha channel, and JPEG otherwise. Any other raw
    ''' format, such as an icon, becomes JPEG.
    ''' </summary>
    Private Function TipoImmagine(ByVal Immagine As Image) As System.Drawing.Imaging.ImageFormat

        If System.Drawing.Imaging.ImageFormat.Jpeg.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Jpeg
        If System.Drawing.Imaging.ImageFormat.Gif.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Gif
        If System.Drawing.Imaging.ImageFormat.Tiff.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Tiff
        If System.Drawing.Imaging.ImageFormat.Png.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Png
        If System.Drawing.Imaging.ImageFormat.Bmp.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Bmp
        If System.Drawing.Imaging.ImageFormat.MemoryBmp.Equals(Immagine.RawFormat) Then

            If Immagine.PixelFormat = Imaging.PixelFormat.Format32bppArgb Then Return System.Drawing.Imaging.ImageFormat.Png
            Return System.Drawing.Imaging.ImageFormat.Jpeg

        Else
            Return System.Drawing.Imaging.ImageFormat.Jpeg
        End If


    End Function

    ''' <summary>
    ''' Replaces the file attached to a record. It removes every lo_file row with this gguidrif,
    ''' inserts a new metadata row with a new gguid, tid, table, type and file name, then calls the
    ''' other SaveFile overload to write the bytes, into that row's [file] or to disk. In disk mode
    ''' the metadata row stays in lo_file with a NULL [file]. A Nothing file returns True and
    ''' changes nothing.
    ''' </summary>
    Public Function SaveFile(ByVal Type As FileType, ByVal File As Object, ByVal TableName As String, ByVal GGUIDRif As String, ByVal FileName As String, ByVal SaveInDB As Boolean, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False

            If IsNothing(File) Then Return True

            ' The DELETE filters on gguidrif alone, so a row with the same key under another
            ' tablename is removed as well. lo_file is on SaveSQLInSync's exclusion list, so
            ' neither this nor the insert below is queued.
            If Not SetSQL("DELETE FROM lo_file WHERE gguidrif='" & GGUIDRif & "'") Then Return False
            Dim gguid2 As String = Guid.NewGuid.ToString


            Dim StringaSQL As String
            StringaSQL = "INSERT INTO lo_file("
            StringaSQL = StringaSQL & "gguid,"
            StringaSQL = StringaSQL & "tid,"
            StringaSQL = StringaSQL & "arc,"
            StringaSQL = StringaSQL & "ut,"
            StringaSQL = StringaSQL & "uta,"
            StringaSQL = StringaSQL & "tablename,"
            StringaSQL = StringaSQL & "gguidrif,"
            StringaSQL = StringaSQL & "[type],"
            StringaSQL = StringaSQL & "filename,"
            StringaSQL = Mid(StringaSQL, 1, Len(StringaSQL) - 1) & ")"
            StringaSQL = StringaSQL & " VALUES('" & gguid2 & "',"
            StringaSQL = StringaSQL & UT.NTID() & ","
            StringaSQL = StringaSQL & "0,"
            StringaSQL = StringaSQL & "'',"
            StringaSQL = StringaSQL & "'',"
            StringaSQL = StringaSQL & "'" & TableName & "',"
            StringaSQL = StringaSQL & "'" & GGUIDRif & "',"
            StringaSQL = StringaSQL & CInt(Type) & ","
            StringaSQL = StringaSQL & "'" & UT.CONVAP(FileName) & "',"
            StringaSQL = Mid(StringaSQL, 1, Len(StringaSQL) - 1) & ")"
            If Not SetSQL(StringaSQL) Then Return False

            ' The @f marker is bound as a parameter by the overload below, so the bytes never pass
            ' through SQL text.
            If Not SaveFile("UPDATE lo_file SET [file]=@f WHERE gguid='" & gguid2 & "'", Type, File, TableName, GGUIDRif, SaveInDB, DBConnection) Then Return False

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E9"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function

    Public Function SaveFile(ByVal SQLString As String, ByVal Type As FileType, ByVal File As Object, ByVal tablename As String, ByVal gguidrif As String, ByVal SaveInDB As Boolean, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False
            If SaveInDB Then

                If Type = FileType.Image Then

                    ' OLE DB parameters are positional, and the SQL Server provider needs "?" as
                    ' the marker, while Access accepts the @f name as a parameter.
                    If DBType = DatabaseType.SQLServer Then SQLString = Replace(SQLString, "@f", "?")

                    Dim command As System.Data.OleDb.OleDbCommand = New OleDb.OleDbCommand(SQLString, _CN)

                    Dim byteImg As Byte()

                    ' An image may come as ready bytes or as a System.Drawing.Image. The latter is
                    ' encoded in the format TipoImmagine picks.
                    If TypeOf (File) Is Byte() Then
                        byteImg = CType(File, Byte())
                    Else
                        Dim ms As New MemoryStream()

                        Dim im As Image = CType(File, Image)
                        im.Save(ms, TipoImmagine(im))
                        byteImg = ms.ToArray
                    End If

                    Dim pa As OleDbParameter = New OleDbParameter("@f", SqlDbType.Image)
                    pa.Value = byteImg
                    command.Parameters.Add(pa)
                    command.ExecuteNonQuery()

                Else
                    If DBType = DatabaseType.SQLServer Then SQLString = Replace(SQLString, "@f", "?")

                    Dim command As System.Data.OleDb.OleDbCommand = New OleDb.OleDbCommand(SQLString, _CN)

                    Dim pa As OleDbParameter = New OleDbParameter("@f", SqlDbType.Image)
                    ' Non-image content is bound as given, so it is expected to already be a byte
                    ' array.
                    pa.Value = File
                    command.Parameters.Add(pa)
                    command.ExecuteNonQuery()

                End If


            Else

                ' Disk mode fails with E152PP before writing anything when the folder is unset or
                ' missing.
                If SaveFileDirectory = "" Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                    Return False
                End If
                If Not System.IO.Directory.Exists(SaveFileDirectory) Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                    Return False
                End If

                Dim SaveBytes() As Byte

                ' Bytes are stored unchanged, and Image objects are encoded only when Type is
                ' Image. Any other object is cast to Byte(), which throws for non-byte content and
                ' ends in E10.
                If Not TypeOf (File) Is Byte() Then
                    If Type = FileType.Image Then
                        Dim ms As New MemoryStream()

                        Dim im As Image = CType(File, Image)
                        im.Save(ms, TipoImmagine(im))
                        SaveBytes = ms.ToArray
                    Else
                        SaveBytes = CType(File, Byte())
                    End If
                Else
                    SaveBytes = CType(File, Byte())
                End If

                Dim FilePath As String = Trim(SaveFileDirectory)
                ' Adds a separator only when one is missing, so "C:\files" becomes "C:\files\" and
                ' "C:\files\" stays as it is.
                If Mid(FilePath, Len(FilePath), 1) <> IO.Path.DirectorySeparatorChar Then FilePath = FilePath & IO.Path.DirectorySeparatorChar

                ' Both earlier copies are removed first, so RecoverFile, which prefers the zipped
                ' copy, cannot return a stale zip after a raw file has been written. Failures
                ' while deleting are ignored.
                Try

                    If System.IO.File.Exists(FilePath & gguidrif & ".filenios4") Then
                        System.IO.File.Delete(FilePath & gguidrif & ".filenios4")
                    End If

                    If System.IO.File.Exists(FilePath & gguidrif & ".fileunios4") Then
                        System.IO.File.Delete(FilePath & gguidrif & ".fileunios4")
                    End If

                Catch ex As Exception

                End Try

                If NT.IsZipFile Then
                    Using z1 = New ZipFile()
                        z1.Password = "<ZIP_PASSWORD>"
                        z1.AddEntry(gguidrif, SaveBytes)
                        z1.Save(FilePath & gguidrif & ".filenios4")


                    End Using
                Else
                    System.IO.File.WriteAllBytes(FilePath & gguidrif & ".fileunios4", SaveBytes)
                End If

            End If


            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E10"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Runs a SELECT into a new DataTable. AddWithKey also loads primary key information, which
    ''' EmptyDataRow's Rows.Add then enforces. The table is named after the first word following
    ''' FROM, found without regard to case and with an optional opening bracket, so "SELECT * FROM
    ''' [so_fields] WHERE …" names it "so_fields". Text with no FROM leaves the name empty, and
    ''' Trash and Delete take that as "nothing to do".
    ''' </summary>
    Public Function GetSQL(ByVal SQLString As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As DataTable
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing
            If UT.LogCreation Then UT.AddListLog("GETSQL - " & SQLString, 1)
            Dim Tabella As DataTable = New DataTable()

            Dim cmd As OleDbCommand
            If Not IsNothing(DBConnection) Then
                cmd = New OleDbCommand(SQLString, DBConnection)
            Else
                cmd = New OleDbCommand(SQLString, _CN)
            End If
            cmd.CommandType = System.Data.CommandType.Text

            Dim tAdapter As OleDbDataAdapter = New OleDb.OleDbDataAdapter(cmd)
            tAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            ' DbDataAdapter.Fill opens a closed connection for the fill and closes it again
            ' afterwards. An already open connection is left open.
            tAdapter.Fill(Tabella)
            Tabella.TableName = System.Text.RegularExpressions.Regex.Match(SQLString, "(?i)\bfrom\s+\[?(\w+)").Groups(1).Value

            Return Tabella


        Catch ex As Exception
            ErrorN.ErrorCode = "E11"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Lists the lo_cleanbox entries whose gguidrif is '1', oldest tid first. Each one becomes an
    ''' object with tid, tablename and fieldname, the last two taken from a "table|field" value
    ''' stored in the tablename column. A missing lo_cleanbox table gives an empty array. A value
    ''' without "|" makes spli(1) throw, and the whole call then returns Nothing with E12.
    ''' </summary>
    Public Function ExtractDelete_Table(Optional DBConnection As OleDb.OleDbConnection = Nothing) As JArray
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim struct As New JArray

            If Not ExistsTable("lo_cleanbox") Then Return struct

            ' ORDER BY keeps the output in tid order, so whoever reads the array sees the removals
            ' in the order of their tid values.
            Dim Tabella As DataTable = GetSQL("SELECT * FROM lo_cleanbox WHERE gguidrif = '1' ORDER BY TID", DBConnection)

            For Each rw As DataRow In Tabella.Rows

                Dim T As New JObject
                Dim spli As String() = Split(rw("tablename"), "|")
                'tid,tablename,fieldname

                T.Add("tid", CDbl(rw("tid")))
                T.Add("tablename", spli(0))
                T.Add("fieldname", spli(1))



                If UT.LogCreation Then UT.AddListLog("DELETE (" & rw("tablename") & ") - " & Newtonsoft.Json.JsonConvert.SerializeObject(T), 1)

                struct.Add(T)

            Next


            Return struct

        Catch ex As Exception
            ErrorN.ErrorCode = "E12"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as ExtractDelete_Table but for the entries whose gguidrif is '2', reported as E13. The
    ''' same "table|field" format is required, and a value without "|" fails the whole call.
    ''' </summary>
    Public Function ExtractDelete_Field(Optional DBConnection As OleDb.OleDbConnection = Nothing) As JArray
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim struct As New JArray

            If Not ExistsTable("lo_cleanbox") Then Return struct

            Dim Tabella As DataTable = GetSQL("SELECT * FROM lo_cleanbox WHERE gguidrif = '2' ORDER BY TID", DBConnection)

            For Each rw As DataRow In Tabella.Rows

                Dim T As New JObject
                Dim spli As String() = Split(rw("tablename"), "|")
                'tid,tablename,fieldname

                T.Add("tid", CDbl(rw("tid")))
                T.Add("tablename", spli(0))
                T.Add("fieldname", spli(1))

                If UT.LogCreation Then UT.AddListLog("DELETE (" & rw("tablename") & ") - " & Newtonsoft.Json.JsonConvert.SerializeObject(T), 1)

                struct.Add(T)

            Next


            Return struct

        Catch ex As Exception
            ErrorN.ErrorCode = "E13"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns one DataRow into the upload dictionary. Fixed keys come first (gguid, tid, arc, ut,
    ''' uta from the row, then client 0, the table name and command "insert"), followed by
    ''' "cvalues", a JSON string of the column values. Columns listed in Campi are converted by
    ''' field type: dates pass through UT.TidToNum, or become 0 when NULL, and every other listed
    ''' type passes through UT.ConvertDBNull. Unlisted columns keep their raw value, except binary
    ''' ones, which are left out. The row must have the five fixed columns, otherwise the lookup
    ''' throws and the result is Nothing with E278A.
    ''' </summary>
    Friend Function EstraiRiga(ByVal Riga As DataRow, ByVal NomeTabella As String, ByVal Tabella As DataTable, ByVal Campi As Dictionary(Of String, FieldType), Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, Object)
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim DIC As New Dictionary(Of String, Object)

            DIC.Add("gguid", Riga("gguid"))

            DIC.Add("tid", Riga("tid"))

            DIC.Add("arc", Riga("arc"))
            DIC.Add("ut", Riga("ut"))
            DIC.Add("uta", Riga("uta"))

            ' client and command are constants, so every row is labelled "insert", whether or not
            ' the record already exists.
            DIC.Add("client", 0)
            DIC.Add("tablename", NomeTabella)
            DIC.Add("command", "insert")

            Dim D As New Dictionary(Of String, Object)

            For Each C As DataColumn In Tabella.Columns

                If Campi.ContainsKey(C.ColumnName) Then

                    Select Case Campi(C.ColumnName)

                        Case FieldType.DateField

                            If Not IsDBNull(Riga(C.ColumnName)) Then

                                D.Add(C.ColumnName, UT.TidToNum(Riga(C.ColumnName)))
                            Else
                                D.Add(C.ColumnName, 0)
                            End If

                        Case Else

                            D.Add(C.ColumnName, UT.ConvertDBNull(C, Riga(C.ColumnName)))

                    End Select
                Else
                    If C.DataType.ToString <> "System.Byte[]" Then


                        D.Add(C.ColumnName, Riga(C.ColumnName))
                    End If
                End If

            Next

            ' The values are serialized to text on their own, so when the whole dictionary is
            ' serialized, cvalues appears as an escaped JSON string inside it, not as a nested
            ' object.
            DIC.Add("cvalues", Newtonsoft.Json.JsonConvert.SerializeObject(D))

            If UT.LogCreation Then UT.AddListLog("UPLOAD - " & Newtonsoft.Json.JsonConvert.SerializeObject(DIC), 1)

            Return DIC

        Catch ex As Exception
            ErrorN.ErrorCode = "E278A"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Collects the so_users records queued in lo_syncbox as inserts or updates and returns each as
    ''' a JSON object holding every column after UT.ConvertDBNull. GROUP BY over the three columns
    ''' collapses repeated queue rows for the same key. A queued key that starts with "*" refers to
    ''' a user id, not a gguid. One key can match several users, and each of them is added.
    ''' </summary>
    Public Function ExtractSO_Users(Optional DBConnection As OleDb.OleDbConnection = Nothing) As JArray

        ErrorN.ResetError()

        Try

            Dim tSYNCBOX As DataTable = GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='so_users'")

            Dim GGUIDs As New List(Of String)
            For Each rx As DataRow In tSYNCBOX.Rows
                GGUIDs.Add(rx("gguid"))
            Next

            Dim struct As New JArray

            For Each GGUID In GGUIDs

                Dim Tabella As DataTable
                ' "*42" becomes the query "where id=42". Any other key is looked up as a gguid.
                If Mid(GGUID, 1, 1) = "*" Then
                    Tabella = GetSQL("SELECT * FROM so_users where id=" & Mid(GGUID, 2))
                Else
                    Tabella = GetSQL("SELECT * FROM so_users where gguid='" & GGUID & "'")
                End If

                For Each rw As DataRow In Tabella.Rows

                    Dim T As New JObject

                    For Each C As DataColumn In Tabella.Columns

                        T.Add(C.ColumnName, New Newtonsoft.Json.Linq.JValue(UT.ConvertDBNull(C, rw(C.ColumnName))))

                    Next

                    If UT.LogCreation Then UT.AddListLog("USER (" & GGUID & ") - " & Newtonsoft.Json.JsonConvert.SerializeObject(T), 1)

                    struct.Add(T)

                Next

            Next

            Return struct

        Catch ex As Exception
            ErrorN.ErrorCode = "E14C"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Same pattern as ExtractSO_Users for so_fields. A key starting with "*" holds "table|field",
    ''' so "*orders|total" selects the row with tablename 'orders' and fieldname 'total'. Such a key
    ''' without "|" throws, and the call returns Nothing with E14B.
    ''' </summary>
    Public Function ExtractSO_Fields(Optional DBConnection As OleDb.OleDbConnection = Nothing) As JArray

        ErrorN.ResetError()


        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim tSYNCBOX As DataTable = GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='so_fields'")

            Dim GGUIDs As New List(Of String)
            For Each rx As DataRow In tSYNCBOX.Rows
                GGUIDs.Add(rx("gguid"))
            Next

            Dim struct As New JArray

            For Each GGUID In GGUIDs

                Dim Tabella As DataTable

                If Mid(GGUID, 1, 1) = "*" Then
                    Dim FIELDNAME As String() = Split(Mid(GGUID, 2), "|")
                    Tabella = GetSQL("SELECT * FROM so_fields where tablename='" & FIELDNAME(0) & "' and fieldname='" & FIELDNAME(1) & "'")
                Else
                    Tabella = GetSQL("SELECT * FROM so_fields where gguid='" & GGUID & "'")
                End If

                For Each rw As DataRow In Tabella.Rows

                    Dim T As New JObject

                    For Each C As DataColumn In Tabella.Columns

                        T.Add(C.ColumnName, New Newtonsoft.Json.Linq.JValue(UT.ConvertDBNull(C, rw(C.ColumnName))))

                    Next

                    If UT.LogCreation Then UT.AddListLog("FIELD (" & GGUID & ") - " & Newtonsoft.Json.JsonConvert.SerializeObject(T), 1)

                    struct.Add(T)

                Next

            Next

            Return struct

        Catch ex As Exception
            ErrorN.ErrorCode = "E14B"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same pattern for so_tables. A "*" key holds the table name itself, so "*orders" selects the
    ''' row with tablename 'orders'.
    ''' </summary>
    Public Function ExtractSO_Tables(Optional DBConnection As OleDb.OleDbConnection = Nothing) As JArray

        ErrorN.ResetError()


        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim tSYNCBOX As DataTable = GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='so_tables'")


            Dim GGUIDs As New List(Of String)
            For Each rx As DataRow In tSYNCBOX.Rows
                GGUIDs.Add(rx("gguid"))
            Next

            Dim struct As New JArray

            For Each GGUID In GGUIDs

                Dim Tabella As DataTable

                If Mid(GGUID, 1, 1) = "*" Then
                    Tabella = GetSQL("SELECT * FROM so_tables where tablename='" & Mid(GGUID, 2) & "'")
                Else
                    Tabella = GetSQL("SELECT * FROM so_tables where gguid='" & GGUID & "'")
                End If

                For Each rw As DataRow In Tabella.Rows

                    Dim T As New JObject

                    For Each C As DataColumn In Tabella.Columns

                        T.Add(C.ColumnName, New Newtonsoft.Json.Linq.JValue(UT.ConvertDBNull(C, rw(C.ColumnName))))

                    Next

                    If UT.LogCreation Then UT.AddListLog("TABLE (" & GGUID & ") - " & Newtonsoft.Json.JsonConvert.SerializeObject(T), 1)

                    struct.Add(T)

                Next

            Next

            Return struct

        Catch ex As Exception
            ErrorN.ErrorCode = "E14"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the tables that both exist physically and are registered in so_tables, keyed by
    ''' their lowercased name, with the so_tables tid as the value. Physical tables whose name
    ''' starts with "~" are ignored. Tables missing from either side are left out. If so_tables
    ''' lists a name twice, the first row read wins.
    ''' </summary>
    Public Function ListTables(Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim TablesList As New List(Of String)

            Dim tables As DataTable = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

            For i As Integer = 0 To tables.Rows.Count - 1
                If Mid(tables.Rows(i)("TABLE_NAME").ToString, 1, 1) = "~" Then Continue For
                TablesList.Add(LCase(tables.Rows(i)("TABLE_NAME").ToString))
            Next

            Dim TableNios4 As DataTable = GetSQL("SELECT tablename,tid FROM so_tables ORDER BY tablename")
            Dim Result As New Dictionary(Of String, Double)
            For Each r As DataRow In TableNios4.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                If TablesList.Contains(LCase(r("tablename"))) And Not Result.ContainsKey(LCase(r("tablename"))) Then Result.Add(LCase(r("tablename")), CDbl(r("tid")))

            Next

            Return Result

        Catch ex As Exception
            ErrorN.ErrorCode = "E15"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds "table|column" keys, all lowercased, mapped to a tid. Fields registered in so_fields
    ''' keep their tid, even when the column no longer exists physically. Physical columns not
    ''' registered get 0. For example, with so_fields holding orders|total at tid 5 and physical
    ''' columns gguid and total, the result is {"orders|total":5, "orders|gguid":0}.
    ''' </summary>
    Public Function ListTablesFields(ByVal Tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try


            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim FieldsList As New List(Of String)

            Dim FieldssNios4 As New Dictionary(Of String, Double)

            Dim tabellaserver As DataTable = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, Tablename, Nothing})

            For i As Integer = 0 To tabellaserver.Rows.Count - 1

                FieldsList.Add(LCase(Tablename & "|" & tabellaserver.Rows(i)("COLUMN_NAME").ToString))

            Next

            Dim FieldsNios4 As DataTable = GetSQL("SELECT tablename,tid,fieldname FROM so_fields WHERE tablename='" & Tablename & "'")

            For Each r As DataRow In FieldsNios4.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                If Not FieldssNios4.ContainsKey(LCase(r("tablename") & "|" & r("fieldname"))) Then FieldssNios4.Add(LCase(r("tablename") & "|" & r("fieldname")), CDbl(r("tid")))
            Next

            For Each s As String In FieldsList
                If Not FieldssNios4.ContainsKey(s) Then FieldssNios4.Add(s, 0)
            Next

            Return FieldssNios4

        Catch ex As Exception
            ErrorN.ErrorCode = "E16"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Merges the per-table maps, keeping the first value for any key. Each inner call runs on the
    ''' stored connection. If one inner call returns Nothing, reading its keys throws, and the whole
    ''' merge returns Nothing with E17.
    ''' </summary>
    Public Function ListTablesFields(ByVal Tablenames As List(Of String), Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim FieldssNios4 As New Dictionary(Of String, Double)

            For Each T As String In Tablenames

                Dim FNios4 As Dictionary(Of String, Double) = ListTablesFields(T)
                Dim keys As New List(Of String)(FNios4.Keys)
                For Each CM As String In keys
                    If Not FieldssNios4.ContainsKey(CM) Then FieldssNios4.Add(CM, FNios4(CM))
                Next


            Next

            Return FieldssNios4

        Catch ex As Exception
            ErrorN.ErrorCode = "E17"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The same merge over every table that ListTables reports as both physical and registered.
    ''' </summary>
    Public Function ListTablesFields(Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, Double)
        If Not SettaConnessione(DBConnection) Then Return Nothing
        Dim TABLES As Dictionary(Of String, Double) = ListTables(DBConnection)

        Dim Tablenames As New List(Of String)(TABLES.Keys)

        Return ListTablesFields(Tablenames, DBConnection)

    End Function


    ''' <summary>
    ''' Maps each gguid in the table to its tid as a Double. A repeated gguid makes Add throw, so
    ''' the result is Nothing with E18, not a partial map.
    ''' </summary>
    Public Function GGUIDLists(ByVal Tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, Double)
        Dim Result As New Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim table As DataTable = GetSQL("SELECT gguid,tid FROM " & Tablename, DBConnection)

            For Each r As DataRow In table.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                Result.Add(r("gguid"), CDbl(r("tid")))
            Next


        Catch ex As Exception
            ErrorN.ErrorCode = "E18"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Maps lowercased field names to their FieldType, using only so_fields rows not soft-deleted
    ''' (eli=0). A name is kept only when it appears in the list ListFields returns, and the first
    ''' row in fieldname order wins. A stored integer outside the enum is still cast and kept.
    ''' </summary>
    Public Function ListTypeFields(ByVal Tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, FieldType)
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return Nothing

            Dim fieldlist As List(Of String) = ListFields(Tablename, DBConnection)

            Dim Result As New Dictionary(Of String, FieldType)

            Dim table As DataTable = GetSQL("SELECT fieldname,fieldtype FROM so_fields WHERE tablename='" & Tablename & "' AND eli=0 ORDER BY fieldname", DBConnection)

            For Each r As DataRow In table.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                Dim CN As String = LCase(r("fieldname"))
                If fieldlist.Contains(CN) And Not Result.ContainsKey(CN) Then Result.Add(CN, CInt(r("fieldtype")))
            Next


            Return Result

        Catch ex As Exception
            ErrorN.ErrorCode = "E19"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the physical column names of a table as the provider reports them, with no change of
    ''' case. This method has no Try, so a schema error reaches the caller as an exception and
    ''' ErrorN is not touched.
    ''' </summary>
    Public Function ListFields(ByVal TableName As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As List(Of String)

        If Not SettaConnessione(DBConnection) Then Return Nothing

        Dim Result As New List(Of String)

        Dim dtColumns As DataTable = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, TableName, Nothing})

        For i As Integer = 0 To dtColumns.Rows.Count - 1
            Result.Add(dtColumns.Rows(i)("COLUMN_NAME").ToString)
        Next

        Return Result

    End Function
    ''' <summary>
    ''' Creates an index with the table and column names lowercased. The index name is used as
    ''' given. The statement contains none of the keywords SaveSQLInSync looks for, so nothing is
    ''' queued.
    ''' </summary>
    Public Function CreateIndex(ByVal IndexName As String, ByVal TableName As String, ByVal FieldName As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean

        ErrorN.ResetError()

        Try

            If Not SettaConnessione(DBConnection) Then Return False

            If Not SetSQL("CREATE INDEX " & IndexName & " ON " & LCase(TableName) & " (" & LCase(FieldName) & ")", DBConnection) Then Return False

        Catch ex As Exception
            ErrorN.ErrorCode = "E20"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Adds the physical column for one field type, plus any companion columns. Text-like types
    ''' become a MEMO column defaulting to ''. Decimal-like types become DOUBLE, and Check, Color
    ''' and NumberInteger become INTEGER, all defaulting to 0. DateField becomes a nullable
    ''' DATETIME. Separator and Button create no column and succeed. Empty names succeed without
    ''' doing anything. Any other type, such as NOTUSED, fails with only a message set.
    ''' </summary>
    Public Function CreateFieldInTable(ByVal FieldType As FieldType, ByVal Tablename As String, ByVal Fieldname As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean

        ErrorN.ResetError()

        Try

            If Not SettaConnessione(DBConnection) Then Return False

            Dim tablenameN_ As String = LCase(Tablename)
            Dim fieldnameN_ As String = LCase(Fieldname)
            If tablenameN_ = "" Or fieldnameN_ = "" Then Return True


            Dim scriptCampoInTabella As String = ""
            Dim scriptAggiornaCampoInTabella As String = ""

            Select Case FieldType

                Case FieldType.Separator, FieldType.Button

                    Return True

                Case FieldType.Text, FieldType.Note, FieldType.Image, FieldType.List, FieldType.Email, FieldType.Counter, FieldType.SubTable, FieldType.DocumentState, FieldType.Tree, FieldType.GeographicLocation, FieldType.Link, FieldType.Phone, FieldType.StateList, FieldType.File, FieldType.Distributor, FieldType.Sign, FieldType.CheckList, FieldType.UsersList, FieldType.Html

                    scriptCampoInTabella = "ALTER TABLE " & tablenameN_ & " ADD [" & fieldnameN_ & "] MEMO NOT NULL DEFAULT ''"
                    ' Besides the column default, an UPDATE sets the value explicitly in every
                    ' existing row. It names no gguid, so SaveSQLInSync finds no key and queues
                    ' nothing.
                    scriptAggiornaCampoInTabella = "UPDATE " & tablenameN_ & " SET [" & fieldnameN_ & "]=''"

                Case FieldType.Percentage, FieldType.Currency, FieldType.NumberDecimal, FieldType.NumberIntegerBIG

                    scriptCampoInTabella = "ALTER TABLE " & tablenameN_ & " ADD [" & fieldnameN_ & "] DOUBLE NOT NULL DEFAULT 0"
                    scriptAggiornaCampoInTabella = "UPDATE " & tablenameN_ & " SET [" & fieldnameN_ & "]=0"

                Case FieldType.DateField

                    scriptCampoInTabella = "ALTER TABLE " & tablenameN_ & " ADD [" & fieldnameN_ & "] DATETIME"
                    scriptAggiornaCampoInTabella = ""

                Case FieldType.Check, FieldType.Color, FieldType.NumberInteger

                    scriptCampoInTabella = "ALTER TABLE " & tablenameN_ & " ADD [" & fieldnameN_ & "] INTEGER NOT NULL DEFAULT 0"

                    scriptAggiornaCampoInTabella = "UPDATE " & tablenameN_ & " SET [" & fieldnameN_ & "]=0"

                Case Else

                    ErrorN.ErrorMessage = "Tipo campo " & FieldType.ToString & " non gestito (CreaCampoInTabella)"
                    Return False
            End Select


            If Not SetSQL(scriptCampoInTabella, DBConnection) Then Return False

            If scriptAggiornaCampoInTabella <> "" Then
                If Not SetSQL(scriptAggiornaCampoInTabella, DBConnection) Then Return False
            End If

            ' Companion columns follow the main one: thumb_ (binary) for Image and Sign, file_ for
            ' File, gguid_ for SubTable and Tree, and dat_ for DocumentState and
            ' GeographicLocation. GeographicLocation also gets numeric lat_ and lng_. A failure
            ' part way leaves the columns already added in place.
            If FieldType = FieldType.Image Or FieldType = FieldType.Sign Then
                If Not SetSQL("ALTER TABLE " & tablenameN_ & " ADD thumb_" & fieldnameN_ & " OLEOBJECT", DBConnection) Then Return False
            End If

            If FieldType = FieldType.File Then
                If Not SetSQL("ALTER TABLE " & tablenameN_ & " ADD file_" & fieldnameN_ & " MEMO NOT NULL DEFAULT ''", DBConnection) Then Return False
            End If

            If FieldType = FieldType.SubTable Or FieldType = FieldType.Tree Then
                If Not SetSQL("ALTER TABLE " & tablenameN_ & " ADD gguid_" & fieldnameN_ & " MEMO NOT NULL DEFAULT ''", DBConnection) Then Return False
                If Not SetSQL("UPDATE " & tablenameN_ & " SET gguid_" & fieldnameN_ & "=''", DBConnection) Then Return False
            End If

            If FieldType = FieldType.DocumentState Or FieldType = FieldType.GeographicLocation Then
                If Not SetSQL("ALTER TABLE " & tablenameN_ & " ADD dat_" & fieldnameN_ & " MEMO NOT NULL DEFAULT ''", DBConnection) Then Return False
                If Not SetSQL("UPDATE " & tablenameN_ & " SET dat_" & fieldnameN_ & "=''", DBConnection) Then Return False
            End If

            If FieldType = FieldType.GeographicLocation Then
                If Not SetSQL("ALTER TABLE " & tablenameN_ & " ADD lat_" & fieldnameN_ & " DOUBLE NOT NULL DEFAULT 0", DBConnection) Then Return False
                If Not SetSQL("UPDATE " & tablenameN_ & " SET lat_" & fieldnameN_ & "=0", DBConnection) Then Return False

                If Not SetSQL("ALTER TABLE " & tablenameN_ & " ADD lng_" & fieldnameN_ & " DOUBLE NOT NULL DEFAULT 0", DBConnection) Then Return False
                If Not SetSQL("UPDATE " & tablenameN_ & " SET lng_" & fieldnameN_ & "=0", DBConnection) Then Return False

            End If

            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E21"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts or updates the so_localusers row for a user given as JSON. The table and its columns
    ''' are ensured first, and the user's "param" text is parsed for is_user and is_admin, which
    ''' fill optionsbase and optionsadmin. The lookup is by username. When none matches, a full row
    ''' is inserted with tid 0, usercloud 1, color -1 and tidc from UT.NTID. When one matches, its
    ''' values are refreshed. A missing JSON key or a non-numeric value throws and ends with E279.
    ''' </summary>
    Friend Function ControllaEsistenzaUtenteLocale(ByVal Utente As Newtonsoft.Json.Linq.JObject, ByVal TIDUtente As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False
            If Not crea_so_localusers(DBConnection) Then Return False

            Dim Dic = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Utente("param").ToString)

            ' Quotes in the user name are doubled so the lookup text stays a valid string literal.
            Dim DTU As DataTable = GetSQL("SELECT gguid FROM so_localusers where [username]='" & Replace(Utente("username").ToString, "'", "''") & "'", DBConnection)

            Dim SQL As String = ""
            If DTU.Rows.Count = 0 Then

                SQL = "INSERT INTO so_localusers("
                SQL = SQL & "gguid,"
                SQL = SQL & "tid,"
                SQL = SQL & "eli,"
                SQL = SQL & "arc,"
                SQL = SQL & "ut,"
                SQL = SQL & "uta,"
                SQL = SQL & "exp,"
                SQL = SQL & "gguidp,"
                SQL = SQL & "ind,"
                SQL = SQL & "[username],"
                SQL = SQL & "optionsbase,"
                SQL = SQL & "optionsadmin,"
                SQL = SQL & "[param],"
                SQL = SQL & "usermail,"
                SQL = SQL & "color,"
                SQL = SQL & "id,"
                SQL = SQL & "tap,"
                SQL = SQL & "dsp,"
                SQL = SQL & "dsc,"
                SQL = SQL & "dsq1,"
                SQL = SQL & "dsq2,"
                SQL = SQL & "utc,"
                SQL = SQL & "tidc,"
                SQL = SQL & "password_hash,"
                SQL = SQL & "usercloud,"
                SQL = SQL & "[admin],"
                SQL = SQL & "[categories],"

                SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"

                SQL = SQL & " VALUES('" & UT.CONVAP(Utente("gguid").ToString) & "',"
                SQL = SQL & "0,"
                SQL = SQL & "0,"
                SQL = SQL & "0,"
                SQL = SQL & "'',"
                SQL = SQL & "'',"
                SQL = SQL & "'',"
                SQL = SQL & "'',"
                SQL = SQL & "0,"
                SQL = SQL & "'" & UT.CONVAP(Utente("username").ToString) & "',"
                ' NumeroSQL turns JSON booleans into True or False and numbers into
                ' invariant-culture digits, so a culture with a decimal comma cannot break the
                ' literal.
                SQL = SQL & NumeroSQL(Dic("is_user")) & ","
                SQL = SQL & NumeroSQL(Dic("is_admin")) & ","
                SQL = SQL & "'" & UT.CONVAP(Utente("param").ToString) & "',"
                SQL = SQL & "'" & UT.CONVAP(Utente("username").ToString) & "',"
                SQL = SQL & "-1,"
                SQL = SQL & NumeroSQL(Utente("id")) & ","
                SQL = SQL & "'',"
                SQL = SQL & "'',"
                SQL = SQL & "'',"
                SQL = SQL & "0,"

                SQL = SQL & "0,"
                SQL = SQL & "'',"
                SQL = SQL & UT.NTID & ","
                SQL = SQL & "'" & UT.CONVAP(Utente("password_hash").ToString) & "',"
                SQL = SQL & "1,"
                SQL = SQL & NumeroSQL(Utente("admin")) & ","
                SQL = SQL & NumeroSQL(Utente("categories")) & ","
                SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"


                If Not SetSQL(SQL, DBConnection) Then Return False
            Else

                ' The row is found by username but updated by the gguid carried in Utente, so a
                ' local row with the same username under another gguid is not changed.
                SQL = "UPDATE so_localusers SET TID=" & NumeroSQL(Utente("tid")) & ","
                SQL = SQL & "eli=" & NumeroSQL(Utente("eli")) & ","
                SQL = SQL & "id=" & NumeroSQL(Utente("id")) & ","
                SQL = SQL & "ut='',"
                SQL = SQL & "[username]='" & UT.CONVAP(Utente("username").ToString) & "',"
                SQL = SQL & "password_hash='" & UT.CONVAP(Utente("password_hash").ToString) & "',"
                SQL = SQL & "[admin]=" & NumeroSQL(Utente("admin")) & ","
                SQL = SQL & "optionsadmin=" & NumeroSQL(Dic("is_admin")) & ","
                SQL = SQL & "optionsbase=" & NumeroSQL(Dic("is_user")) & ","
                SQL = SQL & "[categories]=" & NumeroSQL(Utente("categories")) & " WHERE gguid='" & UT.CONVAP(Utente("gguid").ToString) & "'"

                If Not SetSQL(SQL, DBConnection) Then Return False
            End If


        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Makes an SQL numeric literal from a JSON or plain value. The value is first turned into
    ''' invariant text. "true" or "false" comes back as "True" or "False". Anything else is parsed
    ''' as a decimal, so "1.5E3" becomes "1500" and "2.50" stays "2.50". Empty or non-numeric text
    ''' throws FormatException, which the calling method's Try turns into its own error code.
    ''' </summary>
    Private Function NumeroSQL(ByVal Valore As Object) As String
        If TypeOf Valore Is JValue Then Valore = CType(Valore, JValue).Value
        Dim s As String = Convert.ToString(Valore, Globalization.CultureInfo.InvariantCulture)
        Dim b As Boolean
        If Boolean.TryParse(s, b) Then Return b.ToString
        Return Decimal.Parse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Makes sure so_localusers exists with every user column. CreateTable runs only when the table
    ''' is missing, because it fails with E23 on an existing table, and it skips the forbidden-name
    ''' check. Each CreateField call returns True at once when its column already exists, so running
    ''' this again adds only what is missing.
    ''' </summary>
    Friend Function crea_so_localusers(Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False

            If Not ExistsTable("so_localusers", DBConnection) Then

                If Not CreateTable("so_localusers", True, DBConnection) Then Return False

            End If


            If Not CreateField(FieldType.Text, "so_localusers", "username", "UserName", DBConnection) Then Return False
            If Not CreateField(FieldType.Check, "so_localusers", "optionsbase", "Base option", DBConnection) Then Return False
            If Not CreateField(FieldType.Check, "so_localusers", "optionsadmin", "Admin option", DBConnection) Then Return False
            If Not CreateField(FieldType.Text, "so_localusers", "usermail", "E-Mail", DBConnection) Then Return False
            If Not CreateField(FieldType.Text, "so_localusers", "param", "Parameter", DBConnection) Then Return False
            If Not CreateField(FieldType.Color, "so_localusers", "color", "User Color", DBConnection) Then Return False
            If Not CreateField(FieldType.NumberIntegerBIG, "so_localusers", "id", "id", DBConnection) Then Return False
            If Not CreateField(FieldType.Text, "so_localusers", "password_hash", "Password", DBConnection) Then Return False
            If Not CreateField(FieldType.Check, "so_localusers", "usercloud", "UtenteCloud", DBConnection) Then Return False
            If Not CreateField(FieldType.Check, "so_localusers", "admin", "Admin", DBConnection) Then Return False
            If Not CreateField(FieldType.NumberIntegerBIG, "so_localusers", "categories", "Categories", DBConnection) Then Return False


        Catch ex As Exception
            ErrorN.ErrorCode = "E019B"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Case-insensitive check for a column in a table's schema. It answers True when there is no
    ''' connection or when the schema lookup throws, so CreateField then skips creating the column
    ''' instead of attempting it.
    ''' </summary>
    Public Function ExistsField(ByVal Tablename As String, ByVal Fieldname As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try
            If Not SettaConnessione(DBConnection) Then Return True
            Dim dtColumns As DataTable = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, Tablename, Nothing})
            For i As Integer = 0 To dtColumns.Rows.Count - 1
                If UCase(dtColumns.Rows(i)("COLUMN_NAME").ToString) = UCase(Fieldname) Then Return True

            Next
        Catch ex As Exception
            ErrorN.ErrorCode = "E019B"
            ErrorN.ErrorMessage = ex.Message
            Return True
        End Try


        Return False

    End Function
    ''' <summary>
    ''' Case-insensitive check over objects of type TABLE only, so views and system objects never
    ''' match. It answers False both for "absent" and for errors, and ErrorN tells them apart.
    ''' </summary>
    Public Function ExistsTable(ByVal Tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If Not SettaConnessione(DBConnection) Then Return False
            Dim tabellaserver As DataTable = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For i As Integer = 0 To tabellaserver.Rows.Count - 1
                If UCase(tabellaserver.Rows(i)("TABLE_NAME").ToString) = UCase(Tablename) Then Return True
            Next

            Return False

        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds a field to a table and registers it in so_fields. It validates the arguments, then
    ''' returns True at once if the column already exists, without touching so_fields. Otherwise it
    ''' creates the column or columns, inserts a so_fields stub under a new GUID, and fills the stub
    ''' with one UPDATE of defaults: editable, displayable, width 200, the type's style and param
    ''' JSON, and the label in both label columns. so_fields is excluded from sync, so neither write
    ''' is queued.
    ''' </summary>
    Public Function CreateField(ByVal FieldType As FieldType, ByVal Tablename As String, ByVal FieldName As String, ByVal FieldLabel As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean

        ErrorN.ResetError()

        Try

            If Not SettaConnessione(DBConnection) Then Return False
            If FieldName = "" Or Tablename = "" Or FieldType = FieldType.NothingType Then
                ErrorN.ErrorCode = "E043"
                ErrorN.ErrorMessage = "WRONGFIELD"
                Return False
            End If
            Dim fieldnameN_ As String = LCase(FieldName)
            Dim tablenameN_ As String = LCase(Tablename)

            If Not ExistsField(tablenameN_, fieldnameN_, DBConnection) Then

                If Not CreateFieldInTable(FieldType, tablenameN_, fieldnameN_, DBConnection) Then Return False
            Else
                Return True
            End If

            'Aggiorna il record di SO_fields

            Dim newGGUID_ As String = Guid.NewGuid.ToString

            If Not SetSQL("INSERT INTO so_fields (GGUID) VALUES ('" & newGGUID_ & "')", DBConnection) Then Return False

            Dim DictionaryStyle As New Dictionary(Of String, Object)
            Dim DictionaryParam As New Dictionary(Of String, Object)
            Dim DictionaryEspression As New Dictionary(Of String, Object)

            ' Only DateField and SubTable get extra defaults. The dictionaries are new, so each
            ' ContainsKey test is always False here.
            Select Case FieldType

                Case FieldType.DateField
                    If Not DictionaryStyle.ContainsKey("dtype") Then DictionaryStyle.Add("dtype", "dataora")

                Case FieldType.SubTable

                    If Not DictionaryParam.ContainsKey("ntab") Then DictionaryParam.Add("ntab", "")
                    If Not DictionaryParam.ContainsKey("ABBI") Then DictionaryParam.Add("ABBI", New List(Of Dictionary(Of String, String)))
                    If Not DictionaryParam.ContainsKey("cond") Then DictionaryParam.Add("cond", "")
                    If Not DictionaryParam.ContainsKey("txt") Then DictionaryParam.Add("txt", 1)

                    If Not DictionaryParam.ContainsKey("subtab") Then
                        Dim HI As New Dictionary(Of String, Object)
                        HI.Add("ABBI", New List(Of Dictionary(Of String, String)))
                        HI.Add("ntab", "")
                        HI.Add("cond", "")
                        Dim NL As New List(Of Object)
                        NL.Add(HI)
                        DictionaryParam.Add("subtab", NL)
                    End If

            End Select


            Dim BigScriptSO_Fields As String = ""

            BigScriptSO_Fields = "UPDATE so_fields SET tid=" & UT.NTID() & ","
            BigScriptSO_Fields = BigScriptSO_Fields & "eli=0,"
            BigScriptSO_Fields = BigScriptSO_Fields & "arc=0,"
            BigScriptSO_Fields = BigScriptSO_Fields & "ut='',"
            BigScriptSO_Fields = BigScriptSO_Fields & "eliminable=1,"
            BigScriptSO_Fields = BigScriptSO_Fields & "editable=1,"
            BigScriptSO_Fields = BigScriptSO_Fields & "displayable=1,"

            BigScriptSO_Fields = BigScriptSO_Fields & "obligatory=0,"
            BigScriptSO_Fields = BigScriptSO_Fields & "viewcolumn=1,"
            BigScriptSO_Fields = BigScriptSO_Fields & "ind=0,"
            BigScriptSO_Fields = BigScriptSO_Fields & "columnindex=0,"

            BigScriptSO_Fields = BigScriptSO_Fields & "fieldtype=" & CInt(FieldType) & ","
            BigScriptSO_Fields = BigScriptSO_Fields & "columnwidth=200,"
            BigScriptSO_Fields = BigScriptSO_Fields & "ofsystem=0,"
            BigScriptSO_Fields = BigScriptSO_Fields & "panel='',"
            BigScriptSO_Fields = BigScriptSO_Fields & "panelindex=0,"

            BigScriptSO_Fields = BigScriptSO_Fields & "tablename='" & tablenameN_ & "',"
            BigScriptSO_Fields = BigScriptSO_Fields & "fieldname='" & fieldnameN_ & "',"

            ' Every style gets L = 0, so a DateField style serializes as {"dtype":"dataora","L":0}
            ' and any other type's as {"L":0}.
            DictionaryStyle("L") = 0
            ' The JSON goes into a quoted SQL string, so single quotes inside it are doubled
            ' first.
            BigScriptSO_Fields = BigScriptSO_Fields & "style='" & Replace(Newtonsoft.Json.JsonConvert.SerializeObject(DictionaryStyle), "'", "''") & "',"
            BigScriptSO_Fields = BigScriptSO_Fields & "[param]='" & Replace(Newtonsoft.Json.JsonConvert.SerializeObject(DictionaryParam), "'", "''") & "',"
            BigScriptSO_Fields = BigScriptSO_Fields & "expression='" & Replace(Newtonsoft.Json.JsonConvert.SerializeObject(DictionaryEspression), "'", "''") & "',"
            BigScriptSO_Fields = BigScriptSO_Fields & "fieldlabel='" & UT.CONVAP(FieldLabel) & "',"
            BigScriptSO_Fields = BigScriptSO_Fields & "fieldlabel2='" & UT.CONVAP(FieldLabel) & "'"
            BigScriptSO_Fields = BigScriptSO_Fields & " WHERE gguid='" & newGGUID_ & "'"

            If Not SetSQL(BigScriptSO_Fields, DBConnection) Then Return False

            Return True

        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a user table with the standard columns (gguid key, tid, eli, arc, ut, uta, exp,
    ''' gguidp, ind, tap, dsp, dsc, dsq1, dsq2, utc, tidc) and indexes on gguid and gguidp, then
    ''' registers it in so_tables. The name is lowercased with "-" turned into "_", so "My-Table"
    ''' becomes "my_table". It fails with E23 if that table already exists. A failure part way
    ''' leaves the steps already done in place.
    ''' </summary>
    Public Function CreateTable(ByVal Tablename As String, Optional ByPassControl As Boolean = False, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()

        Try

            If Not SettaConnessione(DBConnection) Then Return False

            Dim TablenameN_ As String = LCase(Tablename)
            TablenameN_ = Replace(TablenameN_, "-", "_")

            If Not ByPassControl Then
                If UT.ISForbiddenName(TablenameN_) Then
                    ErrorN.ErrorCode = "E22"
                    ErrorN.ErrorMessage = "ERRORCREATETABLE1"
                    Return False
                End If
            End If

            If ExistsTable(TablenameN_, DBConnection) Then
                ErrorN.ErrorCode = "E23"
                ErrorN.ErrorMessage = "ERRORCREATETABLE2"
                Return False
            End If

            Dim SCRIPTSQL As String = ""
            ' Clears leftover registrations with eli=0 for the same name before creating it again.
            ' Entries already soft-deleted (eli other than 0) are kept.
            If Not SetSQL("DELETE From so_tables WHERE eli=0 AND tablename='" & TablenameN_ & "'", DBConnection) Then Return False
            If Not SetSQL("DELETE From so_fields WHERE eli=0 AND tablename='" & TablenameN_ & "'", DBConnection) Then Return False

            SCRIPTSQL = "CREATE TABLE " & LCase(TablenameN_) & " (gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0,eli INTEGER NOT NULL DEFAULT 0,arc INTEGER NOT NULL DEFAULT 0,ut VARCHAR(255) NOT NULL DEFAULT '',uta VARCHAR(255) NOT NULL DEFAULT '',exp TEXT NOT NULL DEFAULT '',gguidp VARCHAR(40) NOT NULL DEFAULT '', ind INTEGER NOT NULL DEFAULT 0,tap TEXT NOT NULL DEFAULT '',dsp TEXT NOT NULL DEFAULT '',dsc TEXT NOT NULL DEFAULT '', dsq1 SINGLE NOT NULL DEFAULT 0, dsq2 SINGLE NOT NULL DEFAULT 0,utc VARCHAR(255) NOT NULL DEFAULT '', tidc DOUBLE NOT NULL DEFAULT 0)"
            If Not SetSQL(SCRIPTSQL, DBConnection) Then Return False

            If Not CreateIndex("nindex_" & LCase(TablenameN_), LCase(TablenameN_), "gguid", DBConnection) Then Return False
            If Not CreateIndex("nindex2_" & LCase(TablenameN_), LCase(TablenameN_), "gguidp", DBConnection) Then Return False


            'AGGIUNTA DELLA TABELLA IN "SO_TABLES"


            Dim newGGUID_ As String = Guid.NewGuid.ToString

            If Not SetSQL("INSERT INTO so_tables (GGUID,lgroup) VALUES ('" & newGGUID_ & "','')", DBConnection) Then Return False

            Dim NS As Double = 1
            ' Names starting with so_ or lo_ store Integer.MaxValue (2147483647) instead of 1 in
            ' the five flag columns below. Both are written as plain numbers into DOUBLE columns.
            If LCase(Mid(TablenameN_, 1, 3)) = "so_" Or LCase(Mid(TablenameN_, 1, 3)) = "lo_" Then NS = Integer.MaxValue
            SCRIPTSQL = "UPDATE so_tables SET tid=" & UT.NTID() & ","
            SCRIPTSQL = SCRIPTSQL & "eli=0,"
            SCRIPTSQL = SCRIPTSQL & "arc=0,"
            ' Evaluated while the statement is built, after the stub insert. The stub's ind is
            ' still 0, so with no other rows the new table gets ind 1.
            SCRIPTSQL = SCRIPTSQL & "ind=" & GetNewIND("so_tables", DBConnection) & ","
            SCRIPTSQL = SCRIPTSQL & "ut='',"
            SCRIPTSQL = SCRIPTSQL & "eliminable=" & NS.ToString & ","
            SCRIPTSQL = SCRIPTSQL & "editable=" & NS.ToString & ","
            SCRIPTSQL = SCRIPTSQL & "displayable=" & NS.ToString & ","
            SCRIPTSQL = SCRIPTSQL & "syncsel=" & NS.ToString & ","
            SCRIPTSQL = SCRIPTSQL & "syncyes=" & NS.ToString & ","
            SCRIPTSQL = SCRIPTSQL & "lgroup='general',"

            SCRIPTSQL = SCRIPTSQL & "tablename='" & LCase(TablenameN_) & "',"


            Dim DictionaryParam As New Dictionary(Of String, Object)
            DictionaryParam.Add("TTYPE", 0)
            ' The param column always starts as {"TTYPE":0}.
            SCRIPTSQL = SCRIPTSQL & "[param]='" & UT.CONVAP(Newtonsoft.Json.JsonConvert.SerializeObject(DictionaryParam)) & "',"

            SCRIPTSQL = SCRIPTSQL & "expressions='',"
            SCRIPTSQL = SCRIPTSQL & "newlabel='" & UT.CONVAP("New " & TablenameN_) & "',"
            SCRIPTSQL = SCRIPTSQL & "tablelabel='" & UT.CONVAP(TablenameN_) & "'"
            SCRIPTSQL = SCRIPTSQL & " WHERE gguid='" & newGGUID_ & "'"

            If Not SetSQL(SCRIPTSQL, DBConnection) Then Return False


        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns one more than the largest ind in the table, so values 1, 2 and 7 give 8. An empty
    ''' table, or a NULL in the top row, gives 1. This method has no Try, so a failed query throws
    ''' when it reads the rows.
    ''' </summary>
    Public Function GetNewIND(ByVal Tablename As String, Optional DBConnection As OleDb.OleDbConnection = Nothing) As Single

        If Not SettaConnessione(DBConnection) Then Return 0

        Dim tab As DataTable = GetSQL("Select ind FROM " & Tablename & " order by ind desc", DBConnection)
        If tab.Rows.Count = 0 Then Return 1
        If IsDBNull(tab.Rows(0)("ind")) Then Return 1

        Return tab.Rows(0)("ind") + 1

    End Function
    ''' <summary>
    ''' Maps "table|field", lowercased, to the type of every live (eli=0) Image, File or Sign field,
    ''' which are the values 2, 28 and 30 in the query. A pair listed twice in so_fields makes Add
    ''' throw, and with no Try here the exception reaches the caller.
    ''' </summary>
    Friend Function ElencoCampiFileImmagini(Optional DBConnection As OleDb.OleDbConnection = Nothing) As Dictionary(Of String, FieldType)
        If Not SettaConnessione(DBConnection) Then Return Nothing

        Dim CampiInImmagine As New Dictionary(Of String, FieldType)

        Dim Tabella As DataTable = GetSQL("SELECT tablename,fieldname,fieldtype FROM so_fields WHERE (fieldtype = 2 or fieldtype =28 or fieldtype =30) and eli=0", DBConnection)

        For Each r As DataRow In Tabella.Rows
            If r.RowState = DataRowState.Deleted Then Continue For
            CampiInImmagine.Add(LCase(r("tablename") & "|" & r("fieldname")), CInt(r("fieldtype")))
        Next

        Return CampiInImmagine

    End Function

    ''' <summary>
    ''' Lists the tables that own at least one live Image, File or Sign field. A table appears once
    ''' for each such field, so names can repeat.
    ''' </summary>
    Friend Function ElencoTabelleFileImmagini(Optional DBConnection As OleDb.OleDbConnection = Nothing) As List(Of String)
        If Not SettaConnessione(DBConnection) Then Return Nothing

        Dim TabelleInImmagine As New List(Of String)

        Dim Tabella As DataTable = GetSQL("SELECT tablename FROM so_fields WHERE (fieldtype = 2 or fieldtype =28 or fieldtype =30) and eli=0", DBConnection)

        For Each r As DataRow In Tabella.Rows
            If r.RowState = DataRowState.Deleted Then Continue For
            TabelleInImmagine.Add(LCase(r("tablename")))
        Next

        Return TabelleInImmagine

    End Function

    ''' <summary>
    ''' Turns a value received from the synchronizer into an SQL literal for its field type. Nothing
    ''' becomes NULL for dates and '' for everything else. Text-like types are quoted with single
    ''' quotes doubled. Numeric types and Check become "0" when the value is not numeric, with any
    ''' comma turned into a dot. Types handled by no branch return an empty string.
    ''' </summary>
    Friend Function PreparaCampoDaSincronizzatore(ByVal TipoCampo As FieldType, ByVal Valore As Object, Optional DBConnection As OleDb.OleDbConnection = Nothing) As String

        If Not SettaConnessione(DBConnection) Then Return Nothing

        If IsNothing(Valore) Then

            If TipoCampo = FieldType.DateField Then Return "NULL"
            Return "''"

        Else

            Select Case TipoCampo

                Case FieldType.Text, FieldType.Note, FieldType.Image, FieldType.Separator, FieldType.List, FieldType.Email, FieldType.Counter, FieldType.SubTable, FieldType.DocumentState, FieldType.Tree, FieldType.GeographicLocation, FieldType.Link, FieldType.Phone, FieldType.StateList, FieldType.File, FieldType.Distributor, FieldType.Sign, FieldType.CheckList, FieldType.UsersList, FieldType.Button, FieldType.Html

                    Return "'" & Replace(Valore.ToString, "'", "''") & "'"

                Case FieldType.Percentage, FieldType.Currency, FieldType.Color, FieldType.NumberInteger, FieldType.NumberDecimal, FieldType.NumberIntegerBIG

                    If Not IsNumeric(Valore) Then Return "0"
                    Return Replace(Valore.ToString, ",", ".")

                Case FieldType.Check

                    If Not IsNumeric(Valore) Then Return "0"
                    Return Replace(Valore.ToString, ",", ".")

                Case FieldType.DateField

                    Try

                        If Not IsNumeric(Valore) Then Return "NULL"
                        ' Zero, an empty string or a pair of quotes all mean "no date" and become
                        ' NULL.
                        If Valore = 0 Then Return "NULL"

                        If Valore.ToString = "" Then Return "NULL"
                        If Valore.ToString = "''" Then Return "NULL"
                        ' The digits are read by position: 1 to 4 are the year, 5 to 6 the month,
                        ' 7 to 8 the day, then two each for hour, minute and second. Val gives 0
                        ' for missing parts, so an eight-digit value means midnight. An impossible
                        ' value, such as month 00, makes the DateTime constructor throw, and the
                        ' result is NULL.
                        Dim SP As String = Valore.ToString
                        Dim anno As Integer = Val(Mid(SP, 1, 4))
                        Dim mese As Integer = Val(Mid(SP, 5, 2))
                        Dim giorno As Integer = Val(Mid(SP, 7, 2))

                        Dim ora As Integer = Val(Mid(SP, 9, 2))
                        Dim minuti As Integer = Val(Mid(SP, 11, 2))
                        Dim secondi As Integer = Val(Mid(SP, 13, 2))
                        Return NDATASQL(New DateTime(anno, mese, giorno, ora, minuti, secondi))
                    Catch ex As Exception
                        ' The bad value is written to the console and the field is stored as NULL,
                        ' so a malformed date does not stop the rest of the statement.
                        Console.WriteLine(ex.Message & " -> " & Valore)
                        Return "NULL"
                    End Try


            End Select

            Return ""

        End If


    End Function
    ''' <summary>
    ''' Formats a DateTime as a quoted date literal for the detected database. Access gets
    ''' "yyyy-MM-dd HH:mm:ss" with a space on each side of the quotes. SQL Server gets "yyyyMMdd
    ''' HH:mm:ss", with the time parts zero-padded. When DBType is neither, the result is an empty
    ''' string.
    ''' </summary>
    Public Function NDATASQL(ByVal Data As DateTime) As String

        If DBType = DatabaseType.Access Then Return " '" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "' "
        If DBType = DatabaseType.SQLServer Then Return " '" & Format(Data, "yyyyMMdd ") & Format(Data.Hour, "00") & ":" & Format(Data.Minute, "00") & ":" & Format(Data.Second, "00") & "'"

        Return ""

    End Function


End Class
