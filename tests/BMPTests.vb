''' <summary>
''' One test per job of ../shared/JOBS.md, each on a bitmap built here from bytes. Module BMP keeps
''' one file's state in module fields, so all tests stay in this one class and never run in
''' parallel.
''' </summary>
Public Class BMPTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test writes into its own
    ''' fresh temporary folder, and Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("BMPViewFileDossier").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes every file that WriteFile put in the folder.
        Directory.Delete(folder, True)
    End Sub

    ' Each value as a little-endian field of the given byte width.
    Private Shared Function Le(width As Integer, ParamArray values As Long()) As Byte()
        ' BitConverter.GetBytes gives eight bytes in host order, so on a little-endian machine
        ' Take keeps the low bytes. For example, Le(2, 1, 24) yields 01 00 18 00. Higher bytes are
        ' dropped without notice.
        Return values.SelectMany(Function(v) BitConverter.GetBytes(v).Take(width)).ToArray()
    End Function

    ''' <summary>
    ''' Concatenates the parts in argument order, so each fixture is laid out exactly as its parts
    ''' are listed.
    ''' </summary>
    Private Shared Function Bytes(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function

    Private Shared Function Ascii(text As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(text)
    End Function

    Private Shared Function Zeros(count As Integer) As Byte()
        ' VB array bounds are inclusive, so count - 1 gives count bytes, and Zeros(0) gives an
        ' empty array.
        Return New Byte(count - 1) {}
    End Function

    ' Entry i is (blue, green, red) = (base + i, base + 2i, base + 3i), as in ../shared/samples.py;
    ' entrySize 4 adds the reserved byte, 3 leaves it out.
    Private Shared Function Palette(count As Integer, base As Integer, entrySize As Integer) As Byte()
        ' Mod 256 wraps each value before CByte, which would otherwise overflow. For example,
        ' Palette(3, 10, 4) gives 10,10,10,0 then 11,12,13,0 then 12,14,16,0, which is 12 bytes.
        Return Enumerable.Range(0, count).SelectMany(Function(i) New Byte() {CByte((base + i) Mod 256), CByte((base + 2 * i) Mod 256), CByte((base + 3 * i) Mod 256), 0}.Take(entrySize)).ToArray()
    End Function

    ''' <summary>
    ''' Prepends the 14-byte file header: "BM", the file size, a zero reserved field and the offset
    ''' of the pixel bits.
    ''' </summary>
    Private Shared Function Bm(bitsOffset As Integer, ParamArray body As Byte()()) As Byte()
        Dim rest As Byte() = Bytes(body)
        ' The size counts the header itself. For W40 the body is 40 + 12 + 8 = 60 bytes, so the
        ' size is 74.
        Return Bytes(Ascii("BM"), Le(4, 14 + rest.Length, 0, bitsOffset), rest)
    End Function

    ''' <summary>
    ''' Size, width and height take 4 bytes each, planes and bits take 2 each, and the six trailing
    ''' fields take 4 each, for 40 bytes. Passing a larger size lets the V4, V5 and OS/2 tests
    ''' append more fields behind the same start.
    ''' </summary>
    Private Shared Function Info40(width As Integer, height As Integer, bits As Integer, Optional compression As Integer = 0, Optional used As Integer = 0, Optional important As Integer = 0, Optional size As Integer = 40) As Byte()
        Return Bytes(Le(4, size, width, height), Le(2, 1, bits), Le(4, compression, 0, 2835, 2835, used, important))
    End Function

    Private Shared Function Core12(width As Integer, height As Integer, bits As Integer) As Byte()
        ' 4 bytes of size plus four 2-byte fields gives the 12 bytes that the size field claims.
        Return Bytes(Le(4, 12), Le(2, width, height, 1, bits))
    End Function

    ' A mono image, then a 16-color one, each behind its own "CI" file header with hotspot (8, 8).
    Private Shared Function ColorIcon(base1 As Integer, base2 As Integer) As Byte()
        ' Each "CI" header is 14 bytes, so the first image takes 14 + 12 + 6 = 32 bytes. The
        ' second header starts at 32, and its palette starts at 32 + 26 = 58.
        Return Bytes(Ascii("CI"), Le(4, 0), Le(2, 8, 8), Le(4, 0), Core12(16, 32, 1), Palette(2, base1, 3),
                     Ascii("CI"), Le(4, 0), Le(2, 8, 8), Le(4, 0), Core12(16, 16, 4), Palette(16, base2, 3), Zeros(64))
    End Function

    Private Shared Function BitmapArrayHeader(offsetToNext As Integer) As Byte()
        ' Makes a 14-byte header whose second 4-byte field is the absolute position of the next
        ' array header. A value of 0 ends the chain.
        Return Bytes(Ascii("BA"), Le(4, 40, offsetToNext), Le(2, 640, 480))
    End Function

    ''' <summary>
    ''' The bits offset is 66 = 14 + 40 + 12. Only three 4-byte palette entries follow, although an
    ''' 8-bit image could hold 256.
    ''' </summary>
    Private Shared ReadOnly W40 As Byte() = Bm(66, Info40(4, 2, 8, used:=3, important:=2), Palette(3, 10, 4), Zeros(8))
    ''' <summary>
    ''' The bits offset is 32 = 14 + 12 + 2 × 3.
    ''' </summary>
    Private Shared ReadOnly Core As Byte() = Bm(32, Core12(8, 8, 1), Palette(2, 200, 3), Zeros(32))
    ''' <summary>
    ''' After "CI", the four 4-byte fields are the file size, both hotspots, the bits offset and a
    ''' header size of 20 at byte 14.
    ''' </summary>
    Private Shared ReadOnly CiBad As Byte() = Bytes(Ascii("CI"), Le(4, 0, 0, 0, 20), Zeros(40))

    Private Function WriteFile(name As String, ParamArray parts As Byte()()) As String
        Dim filePath As String = Path.Combine(folder, name)
        File.WriteAllBytes(filePath, Bytes(parts))
        Return filePath
    End Function

    Private Function View(name As String, ParamArray parts As Byte()()) As String
        ' Returns the dossier text exactly as GetBMPSignature builds it, with no trailing line
        ' added.
        Return GetBMPSignature(WriteFile(name, parts))
    End Function

    Private Shared Function RunMain(ParamArray args As String()) As String
        Dim saved As TextWriter = Console.Out
        ' NewLine is fixed to CRLF so that the vbCrLf in the expectations matches on any operating
        ' system.
        Using writer As New StringWriter() With {.NewLine = vbCrLf}
            Console.SetOut(writer)
            Try
                Program.Main(args)
            Finally
                ' Restoring the console in Finally keeps a throwing Main from leaving later tests
                ' writing into a disposed writer.
                Console.SetOut(saved)
            End Try
            ' The text is read before Using disposes the writer.
            Return writer.ToString()
        End Using
    End Function

    <Fact>
    Public Sub WindowsBitmapListsHeadersAndUsedColors()
        Dim listing As String = View("w40.bmp", W40)
        Assert.StartsWith("Windows Bitmap" & vbCrLf & vbCrLf & "File Size        : 74" & vbCrLf & "Bits Offset      : 66 (&H42)" & vbCrLf & "Header Size      : 40 (BITMAPINFOHEADER)" & vbCrLf & "Bitmap Size      : 4 x 2", listing)
        Assert.Contains("Color Palette    : 256" & vbCrLf & "Colors Used      : 3" & vbCrLf & "Colors Important : 2" & vbCrLf & "Compression      : none", listing)
        ' The palette starts at 14 + 40 = 54, and only the three entries held by Colors Used are
        ' listed.
        Assert.EndsWith("Color Offset     : 54 (&H36)" & vbCrLf & " 10   10   10" & vbCrLf & " 11   12   13" & vbCrLf & " 12   14   16" & vbCrLf, listing)
    End Sub

    <Fact>
    Public Sub CoreHeaderListsThreeByteEntries()
        Dim listing As String = View("core.bmp", Core)
        Assert.Contains("Header Size      : 12 (BITMAPCOREHEADER or OS21XBITMAPHEADER)" & vbCrLf & "Bitmap Size      : 8 x 8", listing)
        ' With a 12-byte header the palette starts at 26, and each entry is 3 bytes.
        Assert.EndsWith("Color Offset     : 26 (&H1A)" & vbCrLf & "200  200  200" & vbCrLf & "201  202  203" & vbCrLf, listing)
    End Sub

    <Fact>
    Public Sub V4AndV5HeadersListMasksEndpointsAndGamma()
        ' Five masks or values, nine endpoints and three gammas take 17 × 4 = 68 bytes, so 40 + 68
        ' = 108 for V4. The 16 extra bytes in V5 bring it to 124.
        Dim v4Tail As Byte() = Bytes(Le(4, &HFF0000, &HFF00, &HFF, &HFF000000L, &H73524742), Le(4, 1, 2, 3, 4, 5, 6, 7, 8, 9), Le(4, 7, 8, 9))
        Dim v4 As String = View("v4.bmp", Bm(122, Info40(3, 3, 24, size:=108), v4Tail, Zeros(36)))
        Dim v5 As String = View("v5.bmp", Bm(138, Info40(3, 3, 24, size:=124), v4Tail, Le(4, 4, 0, 0, 0), Zeros(36)))
        For Each listing As String In {v4, v5}
            Assert.Contains("Red Mask         : 16711680", listing)
            Assert.Contains("Blue Endpoint Z  : 9", listing)
        Next
        ' 24-bit images have no palette, so the listing ends at the color offset, which equals 14
        ' + 108.
        Assert.EndsWith("Gamma Blue       : 9" & vbCrLf & vbCrLf & "Color Offset     : 122 (&H7A)" & vbCrLf, v4)
        Assert.Contains("Gamma Blue       : 9" & vbCrLf & "Intent           : 4", v5)
        Assert.EndsWith("Color Offset     : 138 (&H8A)" & vbCrLf, v5)
    End Sub

    <Fact>
    Public Sub Os2HeaderListsItsFieldsAndPalette()
        ' The fields come to 12 + 4 + 24 + 8 + 16 = 64 bytes. The last one is the identifier,
        ' 305419896.
        Dim header = Function(bits As Integer, used As Integer) Bytes(Le(4, 64, 5, 6), Le(2, 1, bits), Le(4, 0, 0, 0, 0, used, 0), Le(2, 0, 0, 0, 0), Le(4, 0, 0, 0, &H12345678))
        ' The bits offset is 142 = 14 + 64 + 16 × 4.
        Dim listing As String = View("os2.bmp", Bm(142, header(4, 0), Palette(16, 50, 4), Zeros(32)))
        Assert.Contains("Header Size      : 64 (OS22XBITMAPHEADER)" & vbCrLf & "Bitmap Size      : 5 x 6", listing)
        Assert.Contains("Identifier       : 305419896" & vbCrLf & vbCrLf & "Color Offset     : 78 (&H4E)" & vbCrLf & " 50   50   50" & vbCrLf, listing)
        ' The last entry, i = 15, is 50 + 15, 50 + 30 and 50 + 45.
        Assert.EndsWith(" 65   80   95" & vbCrLf, listing)
        ' A 256-color header with Colors Used 2 lists only those 2 entries.
        Dim os2Used As String = View("os2used.bmp", Bm(86, header(8, 2), Palette(2, 50, 4), Zeros(40)))
        ' 86 = 14 + 64 + 2 × 4, and the listing stops after two entries, not 256.
        Assert.EndsWith("Color Offset     : 78 (&H4E)" & vbCrLf & " 50   50   50" & vbCrLf & " 51   52   53" & vbCrLf, os2Used)
    End Sub

    <Fact>
    Public Sub CompressionNamesAndMasksMoveThePalette()
        ' Compression 2 is the 4-bit RLE case. 118 = 14 + 40 + 64.
        Dim rle4 As String = View("w4bit.bmp", Bm(118, Info40(2, 2, 4, compression:=2), Palette(16, 20, 4), Zeros(8)))
        Assert.Contains("Compression      : RLE 4-bit", rle4)
        Assert.Contains("Color Offset     : 54 (&H36)" & vbCrLf & " 20   20   20" & vbCrLf, rle4)
        Assert.EndsWith(" 35   50   65" & vbCrLf, rle4)
        ' The three 4-byte masks fill bytes 54 to 65, so the palette start moves to 66 and no
        ' entries remain before the bits.
        Dim bitfields As String = View("w16bf.bmp", Bm(66, Info40(2, 2, 16, compression:=3), Le(4, &HF800, &H7E0, &H1F), Zeros(8)))
        Assert.Contains("Compression      : Bitfields", bitfields)
        Assert.EndsWith("Color Offset     : 66 (&H42)" & vbCrLf, bitfields)
    End Sub

    <Fact>
    Public Sub ColorIconListsBothImages()
        Dim listing As String = View("ci.ico", ColorIcon(0, 100))
        ' The file size reads 0 because the "CI" header writes 0 there.
        Assert.StartsWith("OS/2 Color Icon" & vbCrLf & vbCrLf & "File Size        : 0" & vbCrLf & "X HotSpot        : 8 (&H8)" & vbCrLf & "Y HotSpot        : 8 (&H8)" & vbCrLf & "Bits Offset      : 0 (&H0)" & vbCrLf & "Header Size      : 12", listing)
        ' One bit per pixel is shown as Mono. The blank line and the next "File Size" mark where
        ' the second image's header begins.
        Assert.Contains("Bitmap Size      : 16 x 32" & vbCrLf & "Planes           : 1" & vbCrLf & "Color Palette    : Mono" & vbCrLf & vbCrLf & "Color Offset     : 26 (&H1A)" & vbCrLf & "  0    0    0" & vbCrLf & "  1    2    3" & vbCrLf & vbCrLf & "File Size", listing)
        Assert.Contains("Bitmap Size      : 16 x 16" & vbCrLf & "Planes           : 1" & vbCrLf & "Color Palette    : 16" & vbCrLf & vbCrLf & "Color Offset     : 58 (&H3A)" & vbCrLf & "100  100  100" & vbCrLf, listing)
        Assert.EndsWith("115  130  145" & vbCrLf, listing)
    End Sub

    <Fact>
    Public Sub BitmapArrayListsEachEntryAtItsOwnOffset()
        ' Each entry is 14 + 40 + 8 + 32 = 94 bytes.
        Dim entry1 As Byte() = Bm(0, Info40(8, 8, 1), Palette(2, 1, 4), Zeros(32))
        Dim entry2 As Byte() = Bm(0, Info40(8, 8, 1), Palette(2, 99, 4), Zeros(32))
        ' The second array header starts at 14 + 94 = 108.
        Dim listing As String = View("ba.bmp", BitmapArrayHeader(108), entry1, BitmapArrayHeader(0), entry2)
        Assert.StartsWith("OS/2 Bitmap Array" & vbCrLf & vbCrLf & "Windows Bitmap" & vbCrLf & vbCrLf, listing)
        ' 14 bytes of array header plus 14 of file header plus 40 gives 68.
        Assert.Contains("Color Offset     : 68 (&H44)" & vbCrLf & "  1    1    1" & vbCrLf & "  2    3    4" & vbCrLf & "Windows Bitmap" & vbCrLf, listing)
        ' The second entry's file header starts at 108 + 14 = 122, so its palette is at 122 + 54 =
        ' 176.
        Assert.EndsWith("Color Offset     : 176 (&HB0)" & vbCrLf & " 99   99   99" & vbCrLf & "100  101  102" & vbCrLf, listing)
        ' A link back to its own header ends the walk as a link of 0 does.
        Assert.Equal(listing, View("loop.bmp", BitmapArrayHeader(108), entry1, BitmapArrayHeader(108), entry2))
        ' A nested array at 14 as the first entry, then the outer array's second header at 122.
        Dim nested As String = View("nested.bmp", BitmapArrayHeader(122), BitmapArrayHeader(0), entry1, BitmapArrayHeader(0), entry2)
        ' The entry sits at 28 behind two array headers, so its palette is at 28 + 54 = 82. It
        ' ends at 122, where the outer chain continues.
        Assert.Contains("Color Offset     : 82 (&H52)" & vbCrLf & "  1    1    1" & vbCrLf, nested)
        Assert.EndsWith("Color Offset     : 190 (&HBE)" & vbCrLf & " 99   99   99" & vbCrLf & "100  101  102" & vbCrLf, nested)

        ' The icon starts at 108 + 14 = 122, putting its palettes at 122 + 26 = 148 and 122 + 58 =
        ' 180.
        Dim withIcon As String = View("ba2.bmp", BitmapArrayHeader(108), entry1, BitmapArrayHeader(0), ColorIcon(0, 100))
        Assert.Contains("  2    3    4" & vbCrLf & "OS/2 Color Icon" & vbCrLf, withIcon)
        Assert.Contains("Color Offset     : 148 (&H94)" & vbCrLf & "  0    0    0" & vbCrLf, withIcon)
        Assert.Contains("Color Offset     : 180 (&HB4)" & vbCrLf & "100  100  100" & vbCrLf, withIcon)
    End Sub

    <Fact>
    Public Sub PointerAndIconTypesAreNamedBySignature()
        ' These signatures produce only the type name and a blank line, whatever follows them.
        Assert.Equal("OS/2 Pointer" & vbCrLf & vbCrLf, View("pt.ptr", Ascii("PT"), Zeros(30)))
        Assert.Equal("OS/2 Color Pointer" & vbCrLf & vbCrLf, View("cp.ptr", Ascii("CP"), Zeros(30)))
        Assert.Equal("OS/2 Icon" & vbCrLf & vbCrLf, View("ic.ico", Ascii("IC"), Zeros(30)))
    End Sub

    <Fact>
    Public Sub RefusedFilesSayWhy()
        ' An unknown signature yields this text alone, without a trailing line break.
        Assert.Equal("No Bitmap!", View("not.txt", Ascii("hello world")))
        Assert.Equal("OS/2 Color Icon" & vbCrLf & vbCrLf & "Invalid Header Size! (20)", View("cibad.ico", CiBad))
        ' The 40-byte header is cut short after 6 bytes.
        Assert.Equal("Windows Bitmap" & vbCrLf & vbCrLf & "no Bitmap!", View("short.bmp", Ascii("BM"), Le(4, 30, 0, 0, 40), Zeros(6)))
    End Sub

    <Fact>
    Public Sub StartListsEachFileAsWhenNamedAlone()
        ' Main handles the files in argument order, and a refused file does not stop the ones
        ' after it.
        Dim output As String = RunMain(WriteFile("cibad.ico", CiBad), WriteFile("ci.ico", ColorIcon(0, 100)), WriteFile("w40.bmp", W40), WriteFile("core.bmp", Core))
        Assert.StartsWith("OS/2 Color Icon" & vbCrLf & vbCrLf & "Invalid Header Size! (20)" & vbCrLf & "OS/2 Color Icon" & vbCrLf, output)
        Assert.Contains("Color Offset     : 58 (&H3A)" & vbCrLf & "100  100  100" & vbCrLf, output)
        Assert.Contains("Colors Used      : 3", output)
        ' WriteLine adds its own line break after each dossier, so the output ends in two.
        Assert.EndsWith("Color Offset     : 26 (&H1A)" & vbCrLf & "200  200  200" & vbCrLf & "201  202  203" & vbCrLf & vbCrLf, output)
        ' With no arguments the loop runs zero times, and only the usage line is printed.
        Assert.Equal("Usage: BMPViewFileDossier FILE..." & vbCrLf, RunMain())
    End Sub
End Class
