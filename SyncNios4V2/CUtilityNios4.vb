' Utility routines for the synchronizer: an in-memory log that mirrors many entries to the console
' and is written to a text file on demand, plus helpers that turn database values, booleans,
' numbers and timestamps into the forms used elsewhere, an image scaler, and checks on field
' names. The nested error holder feeds the log: assigning an error message calls AddErrorLog on
' the owning utility, which records it only after ActiveLog has enabled logging. ListLog is shared
' state: ActiveLog clears it, the Add methods append to it, and SaveLog writes all of it without
' clearing it.
Imports System
Imports System.IO
Imports System.Data
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class CUtilityNios4
    Public NT As CSyncNios4

    ''' <summary>
    ''' Holds the last error message and code; the message setter also sends the text to the owning
    ''' utility's error log when UT has been set.
    ''' </summary>
    Public Class CErrorN
        Public UT As CUtilityNios4 = Nothing
        Private _ErrorMessage As String = ""
        Public Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
            Set(value As String)
                _ErrorMessage = value
                ' UT is only set when the holder is assigned through the outer ErrorN property, so
                ' messages set on a holder that was never assigned there are kept but not logged.
                If Not IsNothing(UT) Then
                    UT.AddErrorLog(_ErrorMessage)
                End If

            End Set
        End Property

        Private _ErrorCode As String = ""
        Public Property ErrorCode As String
            Get
                Return _ErrorCode
            End Get
            Set(value As String)
                ' Unlike the message, setting the code writes nothing to the log.
                _ErrorCode = value

            End Set
        End Property

        ''' <summary>
        ''' Writes the backing fields directly, so a reset adds nothing to the log; going through
        ''' the message setter with "" would add nothing either, because AddErrorLog skips empty
        ''' text.
        ''' </summary>
        Public Sub ResetError()
            _ErrorMessage = ""
            _ErrorCode = ""
        End Sub
    End Class

    ''' <summary>
    ''' This initial holder has UT = Nothing, because field initialisers do not pass through the
    ''' ErrorN setter.
    ''' </summary>
    Private _ErrorN As New CErrorN

    Public Property ErrorN As CErrorN
        Get
            Return _ErrorN
        End Get
        Set(value As CErrorN)
            _ErrorN = value
            ' Links the new holder back to this utility, so its messages reach AddErrorLog.
            _ErrorN.UT = Me
        End Set
    End Property


#Region "LOG"


    ''' <summary>
    ''' Filled in the constructor with accented letters mapped to plain letters and punctuation
    ''' mapped to ""; ISForbiddenChar reads its keys.
    ''' </summary>
    Dim RimpiazzaCaratteri As New Dictionary(Of String, String)

    ''' <summary>
    ''' Entries in order of addition; SaveLog writes them one per line and never clears the list, so
    ''' each saved file holds everything since the last ActiveLog or DeactiveLog.
    ''' </summary>
    Public ListLog As New List(Of String)
    Private _LogCreation As Boolean = False

    Public Property LogCreation() As Boolean
        Get
            Return _LogCreation
        End Get
        Set(value As Boolean)
            _LogCreation = value
        End Set
    End Property

    ''' <summary>
    ''' Turns off error and warning logging, drops every collected entry, and forgets the folder
    ''' that the parameterless SaveLog writes into.
    ''' </summary>
    Public Sub DeactiveLog()
        LogCreation = False
        ListLog.Clear()
        PercorsoLog = ""
    End Sub

    Private PercorsoLog As String = ""

    ''' <summary>
    ''' Enables logging into an existing folder; an empty or missing folder prints an error to the
    ''' console and leaves LogCreation and ListLog unchanged.
    ''' </summary>
    Public Sub ActiveLog(DirectoryLog As String)
        Try
            If (DirectoryLog = "") Then
                Console.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString & "  !!ERROR!! The folder does not exist")
                Exit Sub
            End If
            If (Not IO.Directory.Exists(DirectoryLog)) Then
                Console.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString & "  !!ERROR!! The folder does not exist")
                Exit Sub
            End If
            PercorsoLog = DirectoryLog
            ' Entries gathered before activation, including those from AddListLog, are discarded
            ' here.
            ListLog.Clear()
            Console.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString & "  Log Synchronizer Enabled")
            LogCreation = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The separator goes to both the console and the list, so it appears in the saved file as
    ''' well.
    ''' </summary>
    Private Sub AggiungiSeparatoreLog()
        Console.WriteLine("===========================================================================")
        ListLog.Add("===========================================================================")
    End Sub

    ''' <summary>
    ''' Writes the whole list to the given path, overwriting any existing file, after appending a
    ''' closing separator; errors are ignored.
    ''' </summary>
    Public Sub SaveLog(filepath As String)
        Try
            AggiungiSeparatoreLog()
            System.IO.File.WriteAllLines(filepath, ListLog.ToArray)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SaveLog()
        Try
            AggiungiSeparatoreLog()
            ' The file name carries the 14-digit stamp from TidToNum, so saves in different
            ' seconds produce separate files, while two saves in the same second write to the same
            ' file. Each call also appends another separator to the list.
            System.IO.File.WriteAllLines(PercorsoLog + IO.Path.DirectorySeparatorChar + "LogSyncNios4_" + TidToNum(Now).ToString + ".txt", ListLog.ToArray)
        Catch ex As Exception

        End Try
    End Sub

#Region "Add Log"

    Public Sub AddErrorLog(value As String)
        If value = "" Then Exit Sub
        ' Errors and warnings are recorded only while LogCreation is True, and unlike AddListLog
        ' they are not echoed to the console.
        If LogCreation = False Then Exit Sub
        ListLog.Add(Now.ToShortDateString + " " + Now.ToLongTimeString & "  !!ERROR!! " & value)
    End Sub

    Public Sub AddWarningLog(value As String)
        If value = "" Then Exit Sub
        If LogCreation = False Then Exit Sub
        ListLog.Add(Now.ToShortDateString + " " + Now.ToLongTimeString & "  !!WARNING!! " & value)
    End Sub

    ''' <summary>
    ''' Type 0 adds the text without a timestamp, framed by separators; any other value adds a
    ''' timestamped line and also prints it. Neither branch checks LogCreation, so these entries are
    ''' collected even while logging is off.
    ''' </summary>
    Public Sub AddListLog(Value As String, Type As Integer)
        If Type = 0 Then
            AggiungiSeparatoreLog()
            ListLog.Add(Value)
            AggiungiSeparatoreLog()
        Else
            Console.WriteLine(Now.ToShortDateString + " " + Now.ToLongTimeString & "  " + Value)
            ListLog.Add(Now.ToShortDateString + " " + Now.ToLongTimeString & "  " + Value)
        End If
    End Sub

#End Region
#End Region

    Sub New()


        MyBase.New()
        ' Dictionary.Add throws on a key that is already present, so adding an entry below that
        ' already exists would make the constructor fail.
        RimpiazzaCaratteri.Add("Š", "S")
        RimpiazzaCaratteri.Add("š", "s")
        RimpiazzaCaratteri.Add("Ž", "Z")
        RimpiazzaCaratteri.Add("ž", "z")
        RimpiazzaCaratteri.Add("À", "A")
        RimpiazzaCaratteri.Add("Á", "A")
        RimpiazzaCaratteri.Add("Â", "A")
        RimpiazzaCaratteri.Add("Ã", "A")
        RimpiazzaCaratteri.Add("Ä", "A")
        RimpiazzaCaratteri.Add("Å", "A")
        RimpiazzaCaratteri.Add("Æ", "A")
        RimpiazzaCaratteri.Add("Ç", "C")
        RimpiazzaCaratteri.Add("È", "E")
        RimpiazzaCaratteri.Add("É", "E")
        RimpiazzaCaratteri.Add("Ê", "E")
        RimpiazzaCaratteri.Add("Ë", "E")
        RimpiazzaCaratteri.Add("Ì", "I")
        RimpiazzaCaratteri.Add("Í", "I")
        RimpiazzaCaratteri.Add("Î", "I")
        RimpiazzaCaratteri.Add("Ï", "I")
        RimpiazzaCaratteri.Add("Ñ", "N")
        RimpiazzaCaratteri.Add("Ò", "O")
        RimpiazzaCaratteri.Add("Ó", "O")
        RimpiazzaCaratteri.Add("Ô", "O")
        RimpiazzaCaratteri.Add("Õ", "O")
        RimpiazzaCaratteri.Add("Ö", "O")
        RimpiazzaCaratteri.Add("Ø", "O")
        RimpiazzaCaratteri.Add("Ù", "U")
        RimpiazzaCaratteri.Add("Ú", "U")
        RimpiazzaCaratteri.Add("Û", "U")
        RimpiazzaCaratteri.Add("Ü", "U")
        RimpiazzaCaratteri.Add("Ý", "Y")
        RimpiazzaCaratteri.Add("Þ", "B")
        RimpiazzaCaratteri.Add("ß", "Ss")
        RimpiazzaCaratteri.Add("à", "a")
        RimpiazzaCaratteri.Add("á", "a")
        RimpiazzaCaratteri.Add("â", "a")
        RimpiazzaCaratteri.Add("ã", "a")
        RimpiazzaCaratteri.Add("ä", "a")
        RimpiazzaCaratteri.Add("å", "a")
        RimpiazzaCaratteri.Add("æ", "a")
        RimpiazzaCaratteri.Add("ç", "c")
        RimpiazzaCaratteri.Add("è", "e")
        RimpiazzaCaratteri.Add("é", "e")
        RimpiazzaCaratteri.Add("ê", "e")
        RimpiazzaCaratteri.Add("ë", "e")
        RimpiazzaCaratteri.Add("ì", "i")
        RimpiazzaCaratteri.Add("í", "i")
        RimpiazzaCaratteri.Add("î", "i")
        RimpiazzaCaratteri.Add("ï", "i")
        RimpiazzaCaratteri.Add("ð", "o")
        RimpiazzaCaratteri.Add("ñ", "n")
        RimpiazzaCaratteri.Add("ò", "o")
        RimpiazzaCaratteri.Add("ó", "o")
        RimpiazzaCaratteri.Add("ô", "o")
        RimpiazzaCaratteri.Add("õ", "o")
        RimpiazzaCaratteri.Add("ö", "o")
        RimpiazzaCaratteri.Add("ø", "o")
        RimpiazzaCaratteri.Add("ù", "u")
        RimpiazzaCaratteri.Add("ú", "u")
        RimpiazzaCaratteri.Add("û", "u")
        RimpiazzaCaratteri.Add("ü", "u")
        RimpiazzaCaratteri.Add("ý", "y")
        RimpiazzaCaratteri.Add("þ", "b")
        RimpiazzaCaratteri.Add("ÿ", "y")
        ' From here on, punctuation and symbols map to "". The underscore and parentheses are not
        ' keys, so ISForbiddenChar lets them through.
        RimpiazzaCaratteri.Add("!", "")
        RimpiazzaCaratteri.Add("""", "")
        RimpiazzaCaratteri.Add("#", "")
        RimpiazzaCaratteri.Add("$", "")
        RimpiazzaCaratteri.Add("%", "")
        RimpiazzaCaratteri.Add("&", "")
        RimpiazzaCaratteri.Add("'", "")
        RimpiazzaCaratteri.Add("*", "")
        RimpiazzaCaratteri.Add("+", "")
        RimpiazzaCaratteri.Add(",", "")
        RimpiazzaCaratteri.Add("-", "")
        RimpiazzaCaratteri.Add(".", "")
        RimpiazzaCaratteri.Add("/", "")
        RimpiazzaCaratteri.Add(":", "")
        RimpiazzaCaratteri.Add(";", "")
        RimpiazzaCaratteri.Add("<", "")
        RimpiazzaCaratteri.Add("=", "")
        RimpiazzaCaratteri.Add(">", "")
        RimpiazzaCaratteri.Add("?", "")
        RimpiazzaCaratteri.Add("@", "")
        RimpiazzaCaratteri.Add("[", "")
        RimpiazzaCaratteri.Add("\", "")
        RimpiazzaCaratteri.Add("]", "")
        RimpiazzaCaratteri.Add("^", "")
        RimpiazzaCaratteri.Add("`", "")
        RimpiazzaCaratteri.Add("{", "")
        RimpiazzaCaratteri.Add("|", "")
        RimpiazzaCaratteri.Add("}", "")
        RimpiazzaCaratteri.Add("~", "")
        RimpiazzaCaratteri.Add("¡", "")
        RimpiazzaCaratteri.Add("¢", "")
        RimpiazzaCaratteri.Add("£", "")
        RimpiazzaCaratteri.Add("¤", "")
        RimpiazzaCaratteri.Add("¥", "")
        RimpiazzaCaratteri.Add("¦", "")
        RimpiazzaCaratteri.Add("§", "")
        RimpiazzaCaratteri.Add("¨", "")
        RimpiazzaCaratteri.Add("©", "")
        RimpiazzaCaratteri.Add("ª", "")
        RimpiazzaCaratteri.Add("«", "")
        RimpiazzaCaratteri.Add("¬", "")
        RimpiazzaCaratteri.Add("®", "")
        RimpiazzaCaratteri.Add("¯", "")
        RimpiazzaCaratteri.Add("°", "")
        RimpiazzaCaratteri.Add("±", "")
        RimpiazzaCaratteri.Add("²", "")
        RimpiazzaCaratteri.Add("³", "")
        RimpiazzaCaratteri.Add("´", "")
        RimpiazzaCaratteri.Add("µ", "")
        RimpiazzaCaratteri.Add("¶", "")
        RimpiazzaCaratteri.Add("·", "")
        RimpiazzaCaratteri.Add("¸", "")
        RimpiazzaCaratteri.Add("¹", "")
        RimpiazzaCaratteri.Add("º", "")
        RimpiazzaCaratteri.Add("»", "")
        RimpiazzaCaratteri.Add("¼", "")
        RimpiazzaCaratteri.Add("½", "")
        RimpiazzaCaratteri.Add("¾", "")
        RimpiazzaCaratteri.Add("¿", "")
        RimpiazzaCaratteri.Add("Ð", "D")
        RimpiazzaCaratteri.Add("×", "x")
        RimpiazzaCaratteri.Add("÷", "")
    End Sub

    ''' <summary>
    ''' Returns text: DBNull becomes "0", True becomes "1" and False becomes "0", and any other
    ''' value is passed through VB's implicit conversion to String.
    ''' </summary>
    Function DBNullNumber(Value As Object) As String
        If IsDBNull(Value) Then
            Return 0
        Else
            If TypeOf (Value) Is Boolean Then
                If Value = True Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return Value
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps DBNull to Nothing and returns every other value unchanged.
    ''' </summary>
    Function DBNull(Value As Object) As Object
        If IsDBNull(Value) Then
            Return Nothing
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Maps DBNull to "" and converts every other value to String implicitly.
    ''' </summary>
    Function DBNullString(Value As Object) As String
        If IsDBNull(Value) Then
            Return ""
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Picks a default by the column's .NET type name, so a DBNull becomes a value that fits that
    ''' column's type.
    ''' </summary>
    Function ConvertDBNull(Column As DataColumn, Value As Object) As Object
        Select Case Column.DataType.ToString
            Case "System.String"
                If IsDBNull(Value) Then
                    Return ""
                Else
                    Return Value
                End If
            Case "System.Double", "System.Int32", "System.Single"
                If IsDBNull(Value) Then
                    Return 0
                Else
                    Return Value
                End If
            ' Boolean values are returned as given, DBNull included.
            Case "System.Boolean"
                Return Value
            ' A null date becomes the empty string, not a DateTime, so callers receive a String in
            ' that case.
            Case "System.DateTime"
                If IsDBNull(Value) Then
                    Return ""
                Else
                    Return Value
                End If
            Case "System.Byte[]"
                If IsDBNull(Value) Then
                    Return Nothing
                Else
                    Return Value
                End If
            ' Any other type, for example Int64 or Decimal, is returned unchanged, DBNull
            ' included.
            Case Else
                Return Value
        End Select
    End Function

#Region "Convert"
    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a quoted SQL literal: it's becomes
    ''' it''s.
    ''' </summary>
    Function CONVAP(value As String) As String
        CONVAP = Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Any non-zero integer counts as True, so 2 and -1 both give True.
    ''' </summary>
    Function CONVBO(value As Integer) As Boolean
        If value = 0 Then
            CONVBO = False
        Else
            CONVBO = True
        End If
    End Function

    ''' <summary>
    ''' Only the exact text "1" is True; "true", "01" or " 1" all give False.
    ''' </summary>
    Function CONVBO(value As String) As Boolean
        If value = "1" Then
            CONVBO = True
        Else
            CONVBO = False
        End If
    End Function

    ''' <summary>
    ''' Turns a Boolean into 1 or 0, the reverse of the two overloads above.
    ''' </summary>
    Function CONVBO(value As Boolean) As Integer
        If value = True Then
            CONVBO = 1
        Else
            CONVBO = 0
        End If
    End Function

    ''' <summary>
    ''' Double.ToString follows the current culture, so in a culture with a comma decimal separator
    ''' 3.5 prints as "3,5"; the replace turns it into "3.5".
    ''' </summary>
    Function CONVI(value As Double) As String
        CONVI = Replace(value.ToString, ",", ".")
    End Function
#End Region

#Region "Time to Number"
    ''' <summary>
    ''' Reverses TidToNum by reading the digits in fixed positions: four for the year, then two each
    ''' for month, day, hour, minute and second.
    ''' </summary>
    Function NumToTid(NumberDate As Double) As DateTime
        Dim str As String
        ' The implicit conversion gives all 14 digits, because a value of that size is below the
        ' 15 significant digits that Double.ToString keeps.
        str = NumberDate
        Dim Year As String = Left(str, 4)
        Dim Month As String = Mid(str, 5, 2)
        Dim Day As String = Mid(str, 7, 2)
        Dim Hour As String = Mid(str, 9, 2)
        Dim Minute As String = Mid(str, 11, 2)
        Dim Second As String = Mid(str, 13, 2)
        Try
            ' A value with too few digits leaves some parts empty, and an empty part or an
            ' out-of-range field makes the constructor throw; the catch then returns the current
            ' local time.
            Return New DateTime(Year, Month, Day, Hour, Minute, Second)
        Catch ex As Exception
            Return Now
        End Try
    End Function

    ''' <summary>
    ''' Builds a number whose digits spell the local time as yyyyMMddHHmmss. For example, a time of
    ''' 9:05:07 supplies 090507 as the last six digits.
    ''' </summary>
    Function TidToNum(ByRef Data As DateTime) As Double


        ' Data is ByRef, so a caller passing an unset DateTime gets its own variable overwritten
        ' with Now.
        If Data = Nothing Then Data = Now
        Dim Year As String = Format(DateAndTime.Year(Data), "0000")
        Dim Month As String = Format(DateAndTime.Month(Data), "00")
        Dim Day As String = Format(Data, "dd")
        Dim Hour As String = Format(DateAndTime.Hour(Data), "00")
        Dim Minute As String = Format(DateAndTime.Minute(Data), "00")
        Dim Second As String = Format(DateAndTime.Second(Data), "00")
        ' Every part is zero-padded, so the joined string always has 14 digits; it is converted
        ' implicitly to Double, which holds integers of that size exactly.
        Return Year & Month & Day & Hour & Minute & Second

    End Function

    ''' <summary>
    ''' Same 14-digit layout as TidToNum, but taken from the current UTC time. Its values can be
    ''' compared to TidToNum values only after allowing for the local offset.
    ''' </summary>
    Function NTID() As Double

        Dim myTimeZone As TimeZone = TimeZone.CurrentTimeZone
        ' A result equal to DateTime.MinValue falls back to local Now.
        Dim universalTime As DateTime = myTimeZone.ToUniversalTime(Now)
        If universalTime = Nothing Then
            universalTime = Now
        End If
        Dim Year As String = Format(DateAndTime.Year(universalTime), "0000")
        Dim Month As String = Format(DateAndTime.Month(universalTime), "00")
        Dim Day As String = Format(universalTime, "dd")
        Dim Hour As String = Format(DateAndTime.Hour(universalTime), "00")
        Dim Minute As String = Format(DateAndTime.Minute(universalTime), "00")
        Dim Second As String = Format(DateAndTime.Second(universalTime), "00")
        Return Year & Month & Day & Hour & Minute & Second
    End Function
#End Region

    ''' <summary>
    ''' Non-null values are converted to Single, so a Double with more than about seven significant
    ''' digits loses precision.
    ''' </summary>
    Function CheckValueDBNULL(value As Object) As Single
        If IsDBNull(value) = True Then
            Return 0
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Same rule as DBNullString: DBNull becomes "" and any other value is converted to String.
    ''' </summary>
    Function CheckStringDBNULL(value As Object) As String
        If IsDBNull(value) = True Then
            Return ""
        Else
            Return value
        End If
    End Function


#Region "#Image"

    ''' <summary>
    ''' Fits the whole source inside a TargetWidth x TargetHeight canvas, keeping its aspect ratio
    ''' and centring it, with bands on the sides or on the top and bottom. The caller owns the
    ''' returned bitmap; only the Graphics object is disposed here.
    ''' </summary>
    Public Function ScaleImage(StartImage As Image, TargetHeight As Integer, TargetWidth As Integer, Optional WhiteBackground As Boolean = False) As Bitmap

        Dim finalImage As Image

        ' Without the white option, the bands are the new bitmap's pixels, which are never cleared
        ' here.
        If Not WhiteBackground Then
            finalImage = New Bitmap(TargetWidth, TargetHeight, Imaging.PixelFormat.Format32bppArgb)

        Else
            finalImage = New Bitmap(TargetWidth, TargetHeight)
        End If


        ' Both ratios are width divided by height; the "/" operator gives floating-point results,
        ' so the comparisons below are not integer divisions.
        Dim sourceRate As Double = StartImage.Width / StartImage.Height
        Dim destinationRate = finalImage.Width / finalImage.Height
        Dim offsetX = 0
        Dim offsetY = 0
        Dim offsetWidth As Integer = finalImage.Width
        Dim offsetHeight As Integer = finalImage.Height


        If destinationRate = sourceRate Then
            'Immagini uguali, non faccio nulla


        ElseIf destinationRate > sourceRate Then
            ' The destination is relatively wider, so the image takes the full height. Source
            ' 200x400 (ratio 0.5) on a 300x300 canvas: width = floor(0.5*300) = 150, x offset =
            ' floor((300-150)/2) = 75.
            offsetWidth = Math.Floor(sourceRate * offsetHeight)
            offsetX = Math.Floor(((finalImage.Width - offsetWidth) / 2))

        Else '( destinationRate < sourceRate )

            ' The destination is relatively taller, so the image takes the full width. Source
            ' 400x200 (ratio 2) on a 300x300 canvas: height = floor(300/2) = 150, y offset = 75.
            offsetHeight = Math.Floor((1 / sourceRate) * offsetWidth)

            offsetY = Math.Floor(((finalImage.Height - offsetHeight) / 2))
        End If

        Using Grafica As Graphics = Graphics.FromImage(finalImage)
            With Grafica

                ' The canvas is cleared before drawing, so the bands come out white and only the
                ' image area is painted over.
                If WhiteBackground Then

                    .Clear(Color.White)

                End If

                .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                .CompositingMode = Drawing2D.CompositingMode.SourceOver
                .DrawImage(StartImage, offsetX, offsetY, offsetWidth, offsetHeight)

            End With

        End Using

        Return finalImage
    End Function

    ''' <summary>
    ''' Detects the stored format by comparing RawFormat, and falls back to JPEG for any unlisted
    ''' format.
    ''' </summary>
    Function TypeImage(Immagine As Image) As System.Drawing.Imaging.ImageFormat
        If Imaging.ImageFormat.Jpeg.Equals(Immagine.RawFormat) Then
            Return Imaging.ImageFormat.Jpeg
        End If
        If System.Drawing.Imaging.ImageFormat.Gif.Equals(Immagine.RawFormat) Then
            Return Imaging.ImageFormat.Gif
        End If
        If System.Drawing.Imaging.ImageFormat.Tiff.Equals(Immagine.RawFormat) Then
            Return Imaging.ImageFormat.Tiff
        End If
        If System.Drawing.Imaging.ImageFormat.Png.Equals(Immagine.RawFormat) Then
            Return Imaging.ImageFormat.Png
        End If
        If System.Drawing.Imaging.ImageFormat.Bmp.Equals(Immagine.RawFormat) Then
            Return Imaging.ImageFormat.Bmp
        End If
        ' In-memory bitmaps, such as those ScaleImage creates, have no file format: 32bpp ARGB
        ' gets PNG so the alpha channel survives, and any other pixel format gets JPEG.
        If System.Drawing.Imaging.ImageFormat.MemoryBmp.Equals(Immagine.RawFormat) Then

            If Immagine.PixelFormat = Imaging.PixelFormat.Format32bppArgb Then
                Return Imaging.ImageFormat.Png
            Else
                Return Imaging.ImageFormat.Jpeg

            End If


        End If
        'default
        Return Imaging.ImageFormat.Jpeg

    End Function

#End Region

    ''' <summary>
    ''' Returns True when a proposed field name is unsuitable: it has a character rejected by
    ''' ISForbiddenChar, or its lowercase form equals or starts with one of the reserved words and
    ''' prefixes below. An empty string passes every check and returns False.
    ''' </summary>
    Function ISForbiddenName(Value As String) As Boolean
        Dim Valore As String = Value
        ' Spaces anywhere, leading ones included, are already rejected at this point.
        If ISForbiddenChar(Valore) = True Then
            Return True
        Else
            Valore = Trim(Valore)
        End If

        Dim PrimoCarattere As String = Mid(Valore, 1, 1)
        ' Only the first character is checked, so "a1" is allowed while "1a" is not.
        If IsNumeric(PrimoCarattere) = True Then Return True
        If LCase(Valore) = "uta" Then Return True
        ' Prefix tests are case-insensitive: "Acc_Total" matches "acc_", but "account" does not.
        If Mid(LCase(Valore), 1, 6) = "gguid_" Then Return True
        If Mid(LCase(Valore), 1, 4) = "acc_" Then Return True
        If Mid(LCase(Valore), 1, 3) = "so_" Then Return True
        If Mid(LCase(Valore), 1, 3) = "lo_" Then Return True
        If Mid(LCase(Valore), 1, 4) = "dat_" Then Return True
        If Mid(LCase(Valore), 1, 4) = "lat_" Then Return True
        If Mid(LCase(Valore), 1, 4) = "lng_" Then Return True
        If Mid(LCase(Valore), 1, 6) = "thumb_" Then Return True
        If Mid(LCase(Valore), 1, 5) = "file_" Then Return True
        ' Any name starting with "xx" is rejected, for example "xxl".
        If Mid(LCase(Valore), 1, 2) = "xx" Then Return True
        If LCase(Valore) = "ida" Then Return True
        ' Exact-match tests reject only the whole word: "Id" is rejected, but "idx" is allowed.
        If LCase(Valore) = "id" Then Return True
        If LCase(Valore) = "webid" Then Return True
        If LCase(Valore) = "nn" Then Return True
        If LCase(Valore) = "cc" Then Return True
        If LCase(Valore) = "dd" Then Return True
        If LCase(Valore) = "qq" Then Return True
        If LCase(Valore) = "dsc" Then Return True
        If LCase(Valore) = "dsp" Then Return True
        If LCase(Valore) = "dsq1" Then Return True
        If LCase(Valore) = "dsq2" Then Return True
        If LCase(Valore) = "ind" Then Return True
        If LCase(Valore) = "indcolonna" Then Return True
        If LCase(Valore) = "arc" Then Return True
        If LCase(Valore) = "eli" Then Return True
        If LCase(Valore) = "gguid" Then Return True
        If LCase(Valore) = "tid" Then Return True
        If LCase(Valore) = "gguidp" Then Return True
        If LCase(Valore) = "ut" Then Return True
        If LCase(Valore) = "select" Then Return True
        If LCase(Valore) = "note" Then Return True
        If LCase(Valore) = "gguid" Then Return True
        If LCase(Valore) = "gguidp" Then Return True
        If LCase(Valore) = "tid" Then Return True
        If LCase(Valore) = "arc" Then Return True
        If LCase(Valore) = "ind" Then Return True
        If LCase(Valore) = "memo" Then Return True
        If LCase(Valore) = "password" Then Return True

        ' SQL keywords, including common type and clause words, are rejected so the name can be
        ' used unquoted in statements.
        If LCase(Valore) = "from" Then Return True
        If LCase(Valore) = "where" Then Return True
        If LCase(Valore) = "join" Then Return True
        If LCase(Valore) = "insert" Then Return True
        If LCase(Valore) = "create" Then Return True
        If LCase(Valore) = "table" Then Return True
        If LCase(Valore) = "field" Then Return True

        If LCase(Valore) = "desc" Then Return True
        If LCase(Valore) = "order" Then Return True
        If LCase(Valore) = "by" Then Return True
        If LCase(Valore) = "descent" Then Return True
        If LCase(Valore) = "right" Then Return True
        If LCase(Valore) = "left" Then Return True
        If LCase(Valore) = "key" Then Return True
        If LCase(Valore) = "unique" Then Return True
        If LCase(Valore) = "fulltext" Then Return True
        If LCase(Valore) = "index" Then Return True
        If LCase(Valore) = "float" Then Return True
        If LCase(Valore) = "double" Then Return True
        If LCase(Valore) = "single" Then Return True
        If LCase(Valore) = "memo" Then Return True
        If LCase(Valore) = "text" Then Return True
        If LCase(Valore) = "database" Then Return True
        If LCase(Valore) = "right" Then Return True
        If LCase(Valore) = "left" Then Return True
        If LCase(Valore) = "trigger" Then Return True
        If LCase(Valore) = "group" Then Return True
        If LCase(Valore) = "parameters" Then Return True

        If LCase(Valore) = "icon" Then Return True
        If LCase(Valore) = "panel" Then Return True
        If LCase(Valore) = "procedure" Then Return True
        If LCase(Valore) = "file" Then Return True

        ' Anything not matched above is accepted, for example "customer_name".
        Return False
    End Function

    ''' <summary>
    ''' Returns True for a leading digit, any space, or any key of RimpiazzaCaratteri, including
    ''' accented letters.
    ''' </summary>
    Function ISForbiddenChar(Value As String) As Boolean
        ' Checks the first character, then looks for a space, then scans every dictionary key; the
        ' loop does not stop early, but the result only depends on whether any check matched.
        Dim Forbidden As Boolean = False

        Dim FirstChar As String = Mid(Value, 1, 1)
        If IsNumeric(FirstChar) Then Return True
        If InStr(Value, " ") > 0 Then
            Forbidden = True
        End If
        ' Each key is a single character, so InStr finds any occurrence of it, for example "é" in
        ' "caffé" or "-" in "a-b".
        For Each item In RimpiazzaCaratteri.Keys
            If InStr(Value, item) > 0 Then
                Forbidden = True
            End If
        Next

        Return Forbidden
    End Function

End Class
