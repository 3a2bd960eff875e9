''' <summary>
''' Tests for CDatabaseNios4 against a new database made by NuovoDB. Each test builds its own tables
''' and fields, then checks both the public results and the system tables behind them: so_tables and
''' so_fields for the schema, lo_syncbox and lo_cleanbox for tracked changes, and lo_file for
''' attachments. Failures are checked through the Boolean or Nothing that a call returns and the
''' code it leaves in ErrorN. The attachment test uses the CSyncNios4 that owns the database,
''' because its IsZipFile setting decides how DB.SaveFile writes a file to disk.
''' </summary>
Public Class DatabaseTests

    <Fact>
    Public Sub SchemaTablesAndFieldsAreCreatedAndListed()
        Dim DB As CDatabaseNios4 = NuovoDB()

        ' Names are stored in lower case: later checks use customers and city, and ORDERS is
        ' refused once orders exists.
        Assert.True(DB.CreateTable("Customers"))
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.Text, "customers", "City", "City"))
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.NumberInteger, "customers", "age", "Age"))

        ' CheckDatabase creates the lo_ and so_ system tables, but ListTables returns only the
        ' user table.
        For Each Tabella In {"lo_settings", "lo_cleanbox", "lo_syncbox", "lo_cleanfile", "lo_file", "so_tables", "so_fields", "so_users", "customers"}
            Assert.True(DB.ExistsTable(Tabella), Tabella)
        Next
        Assert.True(DB.ExistsField("customers", "city"))
        Assert.Equal({"customers"}, DB.ListTables().Keys)
        Dim Tipi As Dictionary(Of String, CDatabaseNios4.FieldType) = DB.ListTypeFields("customers")
        Assert.Equal(CDatabaseNios4.FieldType.Text, Tipi("city"))
        Assert.Equal(CDatabaseNios4.FieldType.NumberInteger, Tipi("age"))
        ' Keys have the form table|field; the created city field has a positive value, while the
        ' built-in gguid column has 0.
        Assert.True(DB.ListTablesFields("customers")("customers|city") > 0)
        Assert.Equal(0.0, DB.ListTablesFields()("customers|gguid"))
        ' With one user table registered in so_tables, the next index is 2.
        Assert.Equal(2.0F, DB.GetNewIND("so_tables"))
    End Sub

    <Fact>
    Public Sub CreateTableRefusesForbiddenAndExistingNames()
        Dim DB As CDatabaseNios4 = NuovoDB()

        ' A reserved word is refused with E22, while an so_ name is accepted when the second
        ' argument is True.
        Assert.False(DB.CreateTable("select"))
        Assert.Equal("E22", DB.ErrorN.ErrorCode)
        Assert.True(DB.CreateTable("so_mine", True))
        ' The eliminable value of that so_tables row is Integer.MaxValue, stored as a Double.
        Assert.Equal(Of Object)(2147483647.0, DB.GetSQL("SELECT eliminable FROM so_tables WHERE tablename='so_mine'").Rows(0)(0))
        Assert.True(DB.CreateTable("orders"))
        ' The duplicate check ignores case and fails with E23 and the message key
        ' ERRORCREATETABLE2.
        Assert.False(DB.CreateTable("ORDERS"))
        Assert.Equal("E23", DB.ErrorN.ErrorCode)
        Assert.Equal("ERRORCREATETABLE2", DB.ErrorN.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CreateFieldAddsTheColumnsOfItsType()
        Dim DB As CDatabaseNios4 = NuovoDB()
        DB.CreateTable("places")

        ' The extra columns each type adds, as prefixes of the field name: a GeographicLocation
        ' field fN also gets dat_fN, lat_fN and lng_fN, while DateField adds nothing.
        Dim Attesi As New Dictionary(Of CDatabaseNios4.FieldType, String()) From {
            {CDatabaseNios4.FieldType.Image, {"thumb_"}},
            {CDatabaseNios4.FieldType.File, {"file_"}},
            {CDatabaseNios4.FieldType.SubTable, {"gguid_"}},
            {CDatabaseNios4.FieldType.GeographicLocation, {"dat_", "lat_", "lng_"}},
            {CDatabaseNios4.FieldType.DateField, {}}}
        For Each Tipo In Attesi.Keys
            ' The name is built from the enum value, so each type gets its own field.
            Dim Nome As String = "f" & CInt(Tipo)
            Assert.True(DB.CreateField(Tipo, "places", Nome, Nome))
            ' The expected order is the field column first, then its prefixed columns, as
            ' ListFields returns them.
            Assert.Equal(Attesi(Tipo).Select(Function(p) p & Nome).Prepend(Nome), DB.ListFields("places").Where(Function(c) c.EndsWith(Nome)))
        Next
        ' Creating an existing field name again succeeds but leaves a single so_fields row.
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.Image, "places", "f2", "again"))
        Assert.Equal(1, Conta(DB, "SELECT * FROM so_fields WHERE fieldname='f2'"))
        ' NothingType is refused with E043, and NOTUSED is refused by CreateFieldInTable.
        Assert.False(DB.CreateField(CDatabaseNios4.FieldType.NothingType, "places", "x", "x"))
        Assert.Equal("E043", DB.ErrorN.ErrorCode)
        Assert.False(DB.CreateFieldInTable(CDatabaseNios4.FieldType.NOTUSED, "places", "x"))
    End Sub

    <Fact>
    Public Sub RecordsAreCreatedSavedAndReadBack()
        Dim DB As CDatabaseNios4 = NuovoDB()
        DB.CreateTable("customers")
        DB.CreateField(CDatabaseNios4.FieldType.Text, "customers", "city", "City")
        DB.CreateField(CDatabaseNios4.FieldType.DateField, "customers", "since", "Since")
        DB.CreateField(CDatabaseNios4.FieldType.NumberDecimal, "customers", "credit", "Credit")
        ' The vip column exists only in the table, not in so_fields, yet it still reads back as a
        ' Boolean.
        DB.SetSQL("ALTER TABLE customers ADD vip BIT NOT NULL DEFAULT 0")

        Dim Riga As CDatabaseNios4.RowN4 = DB.NewRowN4("customers")
        ' The single quote must survive the round trip through Save.
        Riga("city") = "L'Aquila"
        ' A leap day with a time down to the second has to come back exactly.
        Riga("since") = New DateTime(2024, 2, 29, 13, 5, 9)
        Riga("credit") = 12.5
        Riga("vip") = True
        Assert.True(Riga.Save())
        ' A second, empty row, so GetRowsN4 counts 2.
        DB.NewRowN4("customers").Save()

        Dim Letta As CDatabaseNios4.RowN4 = DB.GetRowN4("customers", Riga("gguid"))
        ' Save fills gguid with a 36-character value.
        Assert.Equal(36, Len(Riga("gguid")))
        Assert.Equal(Of Object)("L'Aquila", Letta("city"))
        Assert.Equal(Of Object)(New DateTime(2024, 2, 29, 13, 5, 9), Letta("since"))
        Assert.Equal(Of Object)(12.5, Letta("credit"))
        Assert.Equal(Of Object)(True, Letta("vip"))
        ' An unknown column reads as Nothing instead of throwing.
        Assert.Null(Letta("missing"))
        Assert.Equal(2, DB.GetRowsN4("customers", "SELECT * FROM customers").Count)
        Assert.Null(DB.GetRowN4("customers", "nobody"))
        ' A failing query makes GetRowsN4 return Nothing with E11.
        Assert.Null(DB.GetRowsN4("customers", "SELECT * FROM nowhere"))
        Assert.Equal("E11", DB.ErrorN.ErrorCode)
    End Sub

    <Fact>
    Public Sub ChangesAreTrackedInSyncboxAndCleanbox()
        Dim DB As CDatabaseNios4 = NuovoDB()
        DB.CreateTable("customers")

        ' The insert and the update of g1 each add an operation 0 row and the delete adds an
        ' operation 1 row. The g2 insert passes True as its third argument and adds none, so the
        ' total is 3.
        Assert.True(DB.SetSQL("INSERT INTO customers (gguid,tid) VALUES ('g1',1)"))
        Assert.True(DB.SetSQL("UPDATE customers SET ind=2 WHERE gguid='g1'"))
        Assert.True(DB.SetSQL("DELETE FROM customers WHERE gguid='g1'"))
        Assert.True(DB.SetSQL("INSERT INTO customers (gguid) VALUES ('g2')", Nothing, True))
        Assert.Equal(2, Conta(DB, "SELECT * FROM lo_syncbox WHERE tablename='customers' AND gguid='g1' AND typeoperation=0"))
        Assert.Equal(1, Conta(DB, "SELECT * FROM lo_syncbox WHERE tablename='customers' AND gguid='g1' AND typeoperation=1"))
        Assert.Equal(3, Conta(DB, "SELECT * FROM lo_syncbox"))

        DB.SetSQL("INSERT INTO customers (gguid) VALUES ('g3')")
        ' Trash keeps the row and sets eli to 1; Delete removes the row and writes its gguid to
        ' lo_cleanbox.
        Assert.True(DB.Trash("g2", "customers"))
        Assert.Equal(Of Object)(1, DB.GetRowN4("customers", "g2")("eli"))
        Assert.True(DB.Delete("g3", "customers"))
        Assert.Null(DB.GetRowN4("customers", "g3"))
        Assert.Equal("g3", Trim(DB.GetSQL("SELECT gguidrif FROM lo_cleanbox WHERE tablename='customers'").Rows(0)(0)))
        DB.SetSQL("INSERT INTO customers (gguid) VALUES ('g4')")
        ' These overloads take the rows from a SELECT and work with or without brackets around the
        ' table name.
        Assert.True(DB.Trash("SELECT gguid FROM customers WHERE gguid='g4'"))
        Assert.Equal(Of Object)(1, DB.GetRowN4("customers", "g4")("eli"))
        Assert.True(DB.Delete("SELECT gguid FROM [customers] WHERE gguid='g4'"))
        Assert.Null(DB.GetRowN4("customers", "g4"))
        Assert.False(DB.SetSQL("UPDATE nowhere SET x=1"))
        Assert.Equal("E7", DB.ErrorN.ErrorCode)
    End Sub

    <Fact>
    Public Sub ExtractsGiveWhatIsMarkedForUpload()
        Dim DB As CDatabaseNios4 = NuovoDB()
        DB.CreateTable("customers")
        DB.CreateTable("orders")
        DB.CreateField(CDatabaseNios4.FieldType.Text, "customers", "city", "City")
        DB.SetSQL("INSERT INTO so_users (gguid,username,id) VALUES ('u1','ann',7)")
        ' A tablename with nothing after the bar marks a removed table; customers|zip marks a
        ' removed field.
        DB.SetSQL("INSERT INTO lo_cleanbox (gguid,tid,tablename,gguidrif) VALUES ('c1',5,'old|','1')")
        DB.SetSQL("INSERT INTO lo_cleanbox (gguid,tid,tablename,gguidrif) VALUES ('c2',6,'customers|zip','2')")
        ' Only marked items are extracted, so orders is left out and each extract holds one entry.
        DB.SaveInSynBox("so_tables", "*customers")
        DB.SaveInSynBox("so_fields", "*customers|city")
        DB.SaveInSynBox("so_users", "*7")

        Assert.Equal("customers", DB.ExtractSO_Tables().Single()("tablename").ToString)
        Assert.Equal("city", DB.ExtractSO_Fields().Single()("fieldname").ToString)
        Assert.Equal("ann", DB.ExtractSO_Users().Single()("username").ToString)
        Assert.Equal("old", DB.ExtractDelete_Table().Single()("tablename").ToString)
        Dim Campo = DB.ExtractDelete_Field().Single()
        Assert.Equal("zip", Campo("fieldname").ToString)
        ' The field deletion keeps the tid 6 of its lo_cleanbox row.
        Assert.Equal(6.0, CDbl(Campo("tid")))
    End Sub

    <Fact>
    Public Sub AttachmentsAreKeptInTheDatabaseOrInTheFolderZippedOrPlain()
        Dim Sync As CSyncNios4 = NuovoSync()
        Dim DB As CDatabaseNios4 = Sync.DB
        Dim Contenuto As Byte() = {1, 2, 3, 4}

        ' True keeps the bytes in the database; False writes them to SaveFileDirectory and fails
        ' with E152PP while that is not set.
        Assert.True(DB.SaveFile(CDatabaseNios4.FileType.File, Contenuto, "customers", "g-db", "a.bin", True))
        Assert.Equal(Contenuto, DB.RecoverFile("customers", "g-db"))

        Assert.False(DB.SaveFile(CDatabaseNios4.FileType.File, Contenuto, "customers", "g-zip", "a.bin", False))
        Assert.Equal("E152PP", DB.ErrorN.ErrorCode)
        DB.SaveFileDirectory = Directory.CreateTempSubdirectory("files").FullName
        Assert.True(DB.SaveFile(CDatabaseNios4.FileType.File, Contenuto, "customers", "g-zip", "a.bin", False))
        ' IsZipFile is set on the Sync, yet it changes how DB.SaveFile writes: zipped files end in
        ' .filenios4 and differ from the raw bytes, plain ones end in .fileunios4.
        Sync.IsZipFile = False
        Assert.True(DB.SaveFile(CDatabaseNios4.FileType.File, Contenuto, "customers", "g-plain", "a.bin", False))

        Assert.True(File.Exists(Path.Combine(DB.SaveFileDirectory, "g-zip.filenios4")))
        Assert.NotEqual(Contenuto, File.ReadAllBytes(Path.Combine(DB.SaveFileDirectory, "g-zip.filenios4")))
        Assert.Equal(Contenuto, File.ReadAllBytes(Path.Combine(DB.SaveFileDirectory, "g-plain.fileunios4")))
        Assert.Equal(Contenuto, DB.RecoverFile("customers", "g-zip"))
        Assert.Equal(Contenuto, DB.RecoverDownloadFile("customers", "g-plain", "a.bin", CDatabaseNios4.FileType.File))
        Assert.Null(DB.RecoverFile("customers", "none"))
        ' One lo_file row for each successful save; the refused save adds none.
        Assert.Equal(3, Conta(DB, "SELECT * FROM lo_file"))
    End Sub

End Class
