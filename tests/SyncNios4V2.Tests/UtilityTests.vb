Imports System.Drawing

Public Class UtilityTests

    <Fact>
    Public Sub LogCollectsEntriesAndErrorsAndSavesThemInItsFolder()
        Dim Sync As New CSyncNios4
        Dim UT As CUtilityNios4 = Sync.UT
        Dim Cartella As String = Directory.CreateTempSubdirectory("log").FullName

        ' An empty folder leaves logging off.
        UT.ActiveLog("")
        Assert.False(UT.LogCreation)
        UT.ActiveLog(Cartella)
        UT.AddListLog("START", 0)
        ' Level 1 indents the entry, giving two spaces before the text.
        UT.AddListLog("step", 1)
        UT.AddWarningLog("careful")
        ' The message set on Sync.ErrorN shows up in UT's log, so the two share the same error
        ' state.
        Sync.ErrorN.ErrorMessage = "broken"
        UT.SaveLog()

        Dim Righe As String() = File.ReadAllLines(Directory.GetFiles(Cartella, "LogSyncNios4_*.txt").Single())
        Assert.Equal("START", Righe(1))
        Assert.EndsWith("  step", Righe(3))
        Assert.EndsWith("!!WARNING!! careful", Righe(4))
        Assert.EndsWith("!!ERROR!! broken", Righe(5))
        ' After DeactiveLog, new entries are dropped and ListLog stays empty.
        UT.DeactiveLog()
        UT.AddErrorLog("dropped")
        Assert.Empty(UT.ListLog)
    End Sub

    <Fact>
    Public Sub TidsAndValuesConvert()
        Dim UT As New CUtilityNios4
        Dim Data As New DateTime(2024, 3, 5, 7, 8, 9)

        ' Date and time packed as yyyyMMddHHmmss: 2024-03-05 07:08:09 gives 20240305070809, and
        ' NTID returns the 14 digits of this form.
        Assert.Equal(20240305070809.0, UT.TidToNum(Data))
        Assert.Equal(Data, UT.NumToTid(20240305070809.0))
        Assert.Equal(14, UT.NTID().ToString.Length)
        ' Single quotes are doubled for SQL text.
        Assert.Equal("it''s", UT.CONVAP("it's"))
        ' Only the string 1 counts as true, not true; True converts to 1, and any nonzero number
        ' converts to True.
        Assert.True(UT.CONVBO("1"))
        Assert.False(UT.CONVBO("true"))
        Assert.Equal(1, UT.CONVBO(True))
        Assert.True(UT.CONVBO(2))
        ' The decimal separator is always a dot.
        Assert.Equal("3.5", UT.CONVI(3.5))
        Assert.Equal("0", UT.DBNullNumber(DBNull.Value))
        Assert.Equal("1", UT.DBNullNumber(True))
        Assert.Equal("", UT.DBNullString(DBNull.Value))
        Assert.Null(UT.DBNull(DBNull.Value))
        Assert.Equal(0.0F, UT.CheckValueDBNULL(DBNull.Value))
        Assert.Equal("", UT.CheckStringDBNULL(DBNull.Value))
        ' A null becomes empty text for String and DateTime columns and 0 for Double columns, but
        ' stays DBNull for Long.
        Assert.Equal(Of Object)("", UT.ConvertDBNull(New DataColumn("a", GetType(String)), DBNull.Value))
        Assert.Equal(Of Object)(0, UT.ConvertDBNull(New DataColumn("a", GetType(Double)), DBNull.Value))
        Assert.Equal(Of Object)("", UT.ConvertDBNull(New DataColumn("a", GetType(DateTime)), DBNull.Value))
        Assert.Equal(Of Object)(DBNull.Value, UT.ConvertDBNull(New DataColumn("a", GetType(Long)), DBNull.Value))
    End Sub

    <Fact>
    Public Sub ImagesAreScaledIntoTheTargetAndTyped()
        Dim UT As New CUtilityNios4
        Using Sorgente As New Bitmap(400, 200)
            Using Grafica As Graphics = Graphics.FromImage(Sorgente)
                Grafica.Clear(Color.Red)
            End Using

            ' The 400x200 image fits into 100x100 at 100x50 and is centered, so y 10 lies in the
            ' transparent band and y 50 is red.
            Using Scalata As Bitmap = UT.ScaleImage(Sorgente, 100, 100)
                Assert.Equal(New Size(100, 100), Scalata.Size)
                Assert.Equal(0, Scalata.GetPixel(50, 10).A)
                Assert.Equal(Color.Red.ToArgb, Scalata.GetPixel(50, 50).ToArgb)
                Assert.Equal(Imaging.ImageFormat.Png, UT.TypeImage(Scalata))
            End Using
            ' With True the band is white instead of transparent.
            Using Bianca As Bitmap = UT.ScaleImage(Sorgente, 100, 100, True)
                Assert.Equal(Color.White.ToArgb, Bianca.GetPixel(50, 10).ToArgb)
            End Using

            Dim Stream As New MemoryStream
            Sorgente.Save(Stream, Imaging.ImageFormat.Gif)
            Assert.Equal(Imaging.ImageFormat.Gif, UT.TypeImage(Image.FromStream(Stream)))
        End Using
    End Sub

    <Fact>
    Public Sub ForbiddenNamesAndCharacters()
        Dim UT As New CUtilityNios4

        ' Refused: spaces, a leading digit, an accented letter, hyphens, question marks, the so_,
        ' lo_ and thumb_ prefixes in any case, SQL words and reserved column names.
        For Each Nome In {"my table", "1abc", "città", "a-b", "a?b", "so_x", "LO_x", "thumb_a", "Select", "gguid", "id", "password"}
            Assert.True(UT.ISForbiddenName(Nome), Nome)
        Next
        ' Letters followed by digits and underscores are allowed.
        For Each Nome In {"customers", "city2", "orders_2024"}
            Assert.False(UT.ISForbiddenName(Nome), Nome)
        Next
        ' A space is a forbidden character; an underscore is not.
        Assert.True(UT.ISForbiddenChar("a b"))
        Assert.False(UT.ISForbiddenChar("ab_c"))
    End Sub

End Class
