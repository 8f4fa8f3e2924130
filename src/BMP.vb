''' <summary>
''' Keeps one open file's state in module-level fields, so only one file is viewed at a time.
''' GetBMPSignature must run first, because it opens reader and allocates RGB.
''' </summary>
Module BMP
    ''' <summary>
    ''' Holds the one open file for every method here, and each method reads from it wherever the
    ''' previous step left it. GetBMPSignature replaces it when a new file is opened, and
    ''' ColorIconView and ArrayView rely on its position after each GetBMPHeader call.
    ''' </summary>
    Private reader As IO.BinaryReader

    Dim BitmapFileHeader As BITMAP_FILEHEADER
    Dim BitmapInfoHeader As BITMAP_INFOHEADER
    Dim Os2BmpFileHeader As _Os2BmpFileHeader
    Dim Os2BmpArrayHeader As _Os2BmpArrayHeader
    Dim BitmapType As Integer
    ''' <summary>
    ''' Records which header layout GetBMPHeader parsed last: 0 is the 40-byte info header, 1 the
    ''' 12-byte core header, 2 the 108-byte header, 3 the 124-byte header and 4 the 64-byte OS/2 2.x
    ''' header. It picks both the display branch and whether palette entries are 3 or 4 bytes.
    ''' </summary>
    Dim BMPtype As Integer
    ''' <summary>
    ''' Sets the number of palette entries implied by the bit depth (2, 16 or 256). It stays 0 for
    ''' 16-, 24- and 32-bit images, and a value of 0 means no palette is listed.
    ''' </summary>
    Dim ColorCount As Integer
    ''' <summary>
    ''' Gives the absolute stream position of the palette. For color icons, the value from the first
    ''' image is carried into the second GetBMPHeader call to place the second palette.
    ''' </summary>
    Dim ColorOffset As Integer
    Dim ExColors As Integer
    ''' <summary>
    ''' Stores the palette as rows 0, 1 and 2 for blue, green and red, with one column per entry.
    ''' GetBMPSignature reallocates it for each file, and each image listed overwrites the entries
    ''' of the one before.
    ''' </summary>
    Dim RGB(,) As Integer
    ''' <summary>
    ''' Is set to True whenever GetBMPHeader returns an error text instead of a listing.
    ''' ColorIconView checks it before reading a second image.
    ''' </summary>
    Dim isError As Boolean

    ''' <summary>
    ''' Holds the width and height as 16-bit values. With the 4-byte size field read before it, the
    ''' header takes 12 bytes.
    ''' </summary>
    Private Structure BITMAP_COREHEADER
        Public Width As UInt16
        Public Height As UInt16
        Public Planes As Int16
        Public BitCount As Int16
    End Structure

    Private Structure BITMAP_FILEHEADER
        Public Signature As String
        Public Size As UInt32
        Public Reserved As UInt32
        Public BitsOffset As UInt32
    End Structure

    Private Structure BITMAP_INFOHEADER
        Public HeaderSize As UInt32
        Public Width As Int32
        Public Height As Int32
        Public Planes As UInt16
        Public BitCount As UInt16
        Public Compression As UInt32
        Public SizeImage As UInt32
        Public PelsPerMeterX As Int32
        Public PelsPerMeterY As Int32
        Public ClrUsed As UInt32
        Public ClrImportant As UInt32
    End Structure

    ''' <summary>
    ''' GetBMPHeader fills only the masks, color space type, endpoints and gamma here. The fields
    ''' that match the 40-byte part stay in BitmapInfoHeader, and 40 bytes plus 17 four-byte fields
    ''' gives 108.
    ''' </summary>
    Private Structure BITMAPV4HEADER
        Public bV4Size As UInt32             'bV4Size                32 bits
        Public bV4Width As Int32         'bV4Width               32 bits
        Public bV4Height As Int32        'bV4Height              32 bits
        Public bV4Planes As UInt16           'bV4Planes              16 bits
        Public bV4BitCount As UInt16         'bV4BitCount            16 bits
        Public bV4V4Compression As UInt32        'bV4V4Compression       32 bits
        Public bV4SizeImage As UInt32        'bV4SizeImage           32 bits
        Public bV4XPelsPerMeter As Int32     'bV4XPelsPerMeter       32 bits
        Public bV4YPelsPerMeter As Int32     'bV4YPelsPerMeter       32 bits
        Public bV4ClrUsed As UInt32          'bV4ClrUsed             32 bits
        Public bV4ClrImportant As UInt32     'bV4ClrImportant        32 bits
        Public bV4RedMask As UInt32          'bV4RedMask             32 bits
        Public bV4GreenMask As UInt32        'bV4GreenMask           32 bits
        Public bV4BlueMask As UInt32         'bV4BlueMask            32 bits
        Public bV4AlphaMask As UInt32        'bV4AlphaMask           32 bits
        Public bV4CSType As UInt32           'bV4CSType              32 bits
        Public bV4RedX As Int32          'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4RedY As Int32          'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4RedZ As Int32          'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GreenX As Int32        'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GreenY As Int32        'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GreenZ As Int32        'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4BlueX As Int32         'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4BlueY As Int32         'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4BlueZ As Int32         'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GammaRed As UInt32         'bV4GammaRed            32 bits
        Public bV4GammaGreen As UInt32       'bV4GammaGreen          32 bits
        Public bV4GammaBlue As UInt32        'bV4GammaBlue           32 bits
    End Structure

    ''' <summary>
    ''' Only the four bV5 fields are filled for a 124-byte header, which is the 108 bytes plus 16.
    ''' The V4 part of such a header goes into Bitmap_V4Header.
    ''' </summary>
    Private Structure BITMAPV5HEADER
        Public bV4Size As UInt32             'bV4Size                32 bits
        Public bV4Width As Int32         'bV4Width               32 bits
        Public bV4Height As Int32        'bV4Height              32 bits
        Public bV4Planes As UInt16           'bV4Planes              16 bits
        Public bV4BitCount As UInt16         'bV4BitCount            16 bits
        Public bV4V4Compression As UInt32        'bV4V4Compression       32 bits
        Public bV4SizeImage As UInt32        'bV4SizeImage           32 bits
        Public bV4XPelsPerMeter As Int32     'bV4XPelsPerMeter       32 bits
        Public bV4YPelsPerMeter As Int32     'bV4YPelsPerMeter       32 bits
        Public bV4ClrUsed As UInt32          'bV4ClrUsed             32 bits
        Public bV4ClrImportant As UInt32     'bV4ClrImportant        32 bits
        Public bV4RedMask As UInt32          'bV4RedMask             32 bits
        Public bV4GreenMask As UInt32        'bV4GreenMask           32 bits
        Public bV4BlueMask As UInt32         'bV4BlueMask            32 bits
        Public bV4AlphaMask As UInt32        'bV4AlphaMask           32 bits
        Public bV4CSType As UInt32           'bV4CSType              32 bits
        Public bV4RedX As Int32          'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4RedY As Int32          'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4RedZ As Int32          'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GreenX As Int32        'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GreenY As Int32        'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GreenZ As Int32        'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4BlueX As Int32         'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4BlueY As Int32         'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4BlueZ As Int32         'CiexyzTRIPLE bV4Endpoints               36 bytes
        Public bV4GammaRed As UInt32         'bV4GammaRed            32 bits
        Public bV4GammaGreen As UInt32       'bV4GammaGreen          32 bits
        Public bV4GammaBlue As UInt32        'bV4GammaBlue           32 bits

        Public bV5Intent As UInt32
        Public bV5ProfileData As UInt32
        Public bV5ProfileSize As UInt32
        Public bV5Reserved As UInt32

    End Structure

    ''' <summary>
    ''' Its fields add up to 64 bytes: 16 for size, width, height, planes and bit count, 24 for the
    ''' six 32-bit counts, 8 for the four 16-bit fields and 16 for the last four.
    ''' </summary>
    Private Structure Os22xBitmapHeader
        Public HeaderSize As UInt32
        Public Width As UInt32
        Public Height As UInt32
        Public Planes As UInt16
        Public BitCount As UInt16
        Public Compression As UInt32
        Public ImageDataSize As UInt32
        Public XResolution As UInt32
        Public YResolution As UInt32
        Public ColorsUsed As UInt32
        Public ColorsImportant As UInt32
        Public Units As UInt16
        Public Reserved As UInt16
        Public Recording As UInt16
        Public Rendering As UInt16
        Public Size1 As UInt32
        Public Size2 As UInt32
        Public ColorEncoding As UInt32
        Public Identifier As UInt32
    End Structure
    ''' <summary>
    ''' Only BitmapInfoHeader and Os2_2xBitmapHeader are cleared at the start of each read. These
    ''' three keep values from earlier reads and are shown only when BMPtype selects their layout.
    ''' </summary>
    Dim BitmapCoreHeader As BITMAP_COREHEADER
    Dim Bitmap_V4Header As BITMAPV4HEADER
    Dim Bitmap_V5Header As BITMAPV5HEADER
    Dim Os2_2xBitmapHeader As Os22xBitmapHeader

    ''' <summary>
    ''' Takes 14 bytes on disk. Type is never read into it, because ArrayView starts after the
    ''' 2-byte type, so the other four fields take the next 12 bytes.
    ''' </summary>
    Private Structure _Os2BmpArrayHeader
        Public Type As UInt16
        Public Size As UInt32
        Public OffsetToNext As UInt32
        Public ScreenWidth As UInt16
        Public ScreenHeight As UInt16
    End Structure

    ''' <summary>
    ''' Takes 14 bytes with its type. The 12 bytes after the type line up with the Windows file
    ''' header, so both branches of GetBMPHeader read the header size at the same place.
    ''' </summary>
    Private Structure _Os2BmpFileHeader
        Public FileType As UInt16
        Public FileSize As UInt32
        Public XHotSpot As UInt16
        Public YHotSpot As UInt16
        Public BitmapOffset As UInt32
    End Structure

    ''' <summary>
    ''' Fields are in file order, so the four ReadByte calls fill blue, green, red and then the
    ''' unused byte.
    ''' </summary>
    Private Structure TagRGBQUAD
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure

    ''' <summary>
    ''' Used for palettes of 12-byte core headers, whose entries are 3 bytes.
    ''' </summary>
    Private Structure TagRGBTRIPLE
        Public rgbtBlue As Byte
        Public rgbtGreen As Byte
        Public rgbtRed As Byte
    End Structure

    Dim Os2BmpFileHeader2 As _Os2BmpFileHeader
    Dim Os2_2xBitmapHeader2 As Os22xBitmapHeader

    ''' <summary>
    ''' Walks a chain of OS/2 array headers and returns one text block for every image reached. The
    ''' reader must sit just after a "BA" type: position 2 for a top-level call, or just past the
    ''' nested type when called recursively.
    ''' </summary>
    Public Function ArrayView(ByVal FilePath As String) As String

        Dim output As String = ""

        Do
            ' The 2 bytes of the "BA" type were already consumed, so headerStart is where this
            ' array header begins. Links and offsets are measured from it.
            Dim headerStart As Long = reader.BaseStream.Position - 2
            Os2BmpArrayHeader.Size = reader.ReadUInt32
            Os2BmpArrayHeader.OffsetToNext = reader.ReadUInt32
            Os2BmpArrayHeader.ScreenWidth = reader.ReadUInt16
            Os2BmpArrayHeader.ScreenHeight = reader.ReadUInt16

            ' The 12 bytes read above end the 14-byte array header, so these 2 bytes are the type
            ' of the image stored inside it, at headerStart + 14.
            Dim _type(1) As Byte
            reader.Read(_type, 0, 2)
            Dim sig As String = System.Text.Encoding.Default.GetString(_type)

            If sig = "BM" Then
                output = output & "Windows Bitmap" & vbCrLf & vbCrLf
                ' Passes 14 + headerStart so that the palette position becomes absolute. For
                ' example, an array header at 0 with a 40-byte info header gives ColorOffset = 14
                ' + 40 + 14 = 68.
                output = output & BitmapView(FilePath, (14 + headerStart))
            ElseIf sig = "BA" Then
                output = output & "OS/2 Bitmap Array" & vbCrLf & vbCrLf
                Try
                    ' Throws InsufficientExecutionStackException when too little stack is left.
                    ' Deeply nested arrays then end with "no Bitmap!" instead of overflowing the
                    ' stack.
                    System.Runtime.CompilerServices.RuntimeHelpers.EnsureSufficientExecutionStack()
                    ' The nested walk starts right after the nested "BA" type. It shares reader
                    ' and the module-level Os2BmpArrayHeader, so this header is put back after it
                    ' and the walk goes on from its own link.
                    Dim outerHeader As _Os2BmpArrayHeader = Os2BmpArrayHeader
                    output = output & ArrayView(FilePath)                            'Recurse!!
                    Os2BmpArrayHeader = outerHeader
                Catch ex As InsufficientExecutionStackException
                    output = output & "no Bitmap!"
                End Try
            ElseIf sig = "CI" Then
                output = output & "OS/2 Color Icon" & vbCrLf & vbCrLf
                ' The color icon's file header starts after the 14-byte array header at headerStart,
                ' and the palette offset includes that.
                output = output & ColorIconView(FilePath, (14 + headerStart)) & vbCrLf
            ElseIf sig = "CP" Then
                ' These three types are only named, and no header of theirs is read.
                output = output & "OS/2 Color Pointer" & vbCrLf & vbCrLf
            ElseIf sig = "IC" Then
                output = output & "OS/2 Icon" & vbCrLf & vbCrLf
            ElseIf sig = "PT" Then
                output = output & "OS/2 Pointer" & vbCrLf & vbCrLf
            Else
                output = output & "no Bitmap!"
            End If

            ' Keeps the walk moving forward through the file. A link of 0, or one pointing back to
            ' this header or an earlier one, ends the loop, so a cyclic chain cannot repeat
            ' forever.
            If Os2BmpArrayHeader.OffsetToNext <= headerStart Then Exit Do

            ' Adding 2 skips the next header's "BA" type, which gives the position ArrayView
            ' expects at the top of the loop.
            reader.BaseStream.Position = Os2BmpArrayHeader.OffsetToNext + 2

        Loop Until Os2BmpArrayHeader.OffsetToNext = 0

        Return output

    End Function

    ''' <summary>
    ''' The reader must be just after a "BM" type. The offset is only added to the computed palette
    ''' position and does not move the reader.
    ''' </summary>
    Public Function BitmapView(ByVal FilePath As String, ByVal offset As Integer) As String
        ColorCount = 0
        Return GetBMPHeader(0, offset)
    End Function

    ''' <summary>
    ''' Lists the two images stored back to back in a color icon. Clearing ColorOffset makes the
    ''' first GetBMPHeader call treat its image as the first one.
    ''' </summary>
    Public Function ColorIconView(ByVal FilePath As String, ByVal offset As Integer) As String
        ColorOffset = 0
        Dim output As String = GetBMPHeader(1, offset)
        If Not isError Then
            ' After the first listing, the reader is at the end of its palette, or at the end of
            ' its header if there was no palette. Skipping 2 bytes passes the second image's type
            ' field.
            reader.BaseStream.Position += 2
            ' Offset 0 is correct here because ColorOffset already holds the absolute position of
            ' the first palette. The second palette is computed from that value.
            output = output & vbCrLf & GetBMPHeader(1, 0)

        End If
        Return output
    End Function

    ''' <summary>
    ''' Reads the 12 bytes after the type, then a header whose size field picks the layout, then the
    ''' palette. It returns a formatted listing, or an error text with isError set. isOS2 0 means a
    ''' Windows file header and 1 means an OS/2 file header.
    ''' </summary>
    Public Function GetBMPHeader(ByVal isOS2 As Integer, ByVal offset As Integer) As String
        Dim output As String
        Dim err_message As String
        Dim header As String

        Dim header_size As UInt32 = 0

        Dim RGBName As String
        Dim RGBQ As TagRGBQUAD = New TagRGBQUAD
        Dim RGBT As TagRGBTRIPLE = New TagRGBTRIPLE
        ' RGBSize is the byte count that the color icon formula adds for the first palette. It
        ' stays 8 (two 4-byte entries) unless a 12-byte header sets it to 6 (two 3-byte entries).
        Dim RGBSize As Integer = 8

        ' Each header read starts cleared, so no field or error of an earlier file or image shows
        ' in this listing.
        isError = False
        BitmapInfoHeader = New BITMAP_INFOHEADER
        Os2_2xBitmapHeader = New Os22xBitmapHeader

        Try

            If isOS2 = 0 Then
                BitmapFileHeader.Size = reader.ReadUInt32
                BitmapFileHeader.Reserved = reader.ReadUInt32
                BitmapFileHeader.BitsOffset = reader.ReadUInt32


                BitmapInfoHeader.HeaderSize = reader.ReadUInt32
                header_size = BitmapInfoHeader.HeaderSize
            ElseIf isOS2 = 1 Then
                ' The OS/2 fields take 4 + 2 + 2 + 4 bytes, the same 12 bytes as the Windows
                ' fields, so the header size is read at the same place.
                Os2BmpFileHeader.FileSize = reader.ReadUInt32
                Os2BmpFileHeader.XHotSpot = reader.ReadUInt16
                Os2BmpFileHeader.YHotSpot = reader.ReadUInt16
                Os2BmpFileHeader.BitmapOffset = reader.ReadUInt32

                Os2_2xBitmapHeader.HeaderSize = reader.ReadUInt32
                header_size = Os2_2xBitmapHeader.HeaderSize
            End If

            ' Only sizes 12, 40, 64, 108 and 124 are parsed. Any other value returns at once with
            ' the size in the message, and the listing code below is not reached.
            Select Case header_size
                Case 12

                    BitmapCoreHeader.Width = reader.ReadUInt16
                    BitmapCoreHeader.Height = reader.ReadUInt16
                    BitmapCoreHeader.Planes = reader.ReadInt16
                    BitmapCoreHeader.BitCount = reader.ReadInt16

                    BMPtype = 1
                    RGBSize = 6
                Case 40, 108, 124
                    BitmapInfoHeader.Width = reader.ReadInt32
                    BitmapInfoHeader.Height = reader.ReadInt32
                    BitmapInfoHeader.Planes = reader.ReadUInt16
                    BitmapInfoHeader.BitCount = reader.ReadUInt16
                    BitmapInfoHeader.Compression = reader.ReadUInt32
                    BitmapInfoHeader.SizeImage = reader.ReadUInt32
                    BitmapInfoHeader.PelsPerMeterX = reader.ReadInt32
                    BitmapInfoHeader.PelsPerMeterY = reader.ReadInt32
                    BitmapInfoHeader.ClrUsed = reader.ReadUInt32
                    BitmapInfoHeader.ClrImportant = reader.ReadUInt32
                    BMPtype = 0

                    ' A 124-byte header takes this block and also the next one, so BMPtype ends as
                    ' 3 after passing through 2.
                    If BitmapInfoHeader.HeaderSize = 108 Or BitmapInfoHeader.HeaderSize = 124 Then
                        Bitmap_V4Header.bV4RedMask = reader.ReadUInt32
                        Bitmap_V4Header.bV4GreenMask = reader.ReadUInt32
                        Bitmap_V4Header.bV4BlueMask = reader.ReadUInt32
                        Bitmap_V4Header.bV4AlphaMask = reader.ReadUInt32
                        Bitmap_V4Header.bV4CSType = reader.ReadUInt32

                        Bitmap_V4Header.bV4RedX = reader.ReadInt32
                        Bitmap_V4Header.bV4RedY = reader.ReadInt32
                        Bitmap_V4Header.bV4RedZ = reader.ReadInt32
                        Bitmap_V4Header.bV4GreenX = reader.ReadInt32
                        Bitmap_V4Header.bV4GreenY = reader.ReadInt32
                        Bitmap_V4Header.bV4GreenZ = reader.ReadInt32
                        Bitmap_V4Header.bV4BlueX = reader.ReadInt32
                        Bitmap_V4Header.bV4BlueY = reader.ReadInt32
                        Bitmap_V4Header.bV4BlueZ = reader.ReadInt32

                        Bitmap_V4Header.bV4GammaRed = reader.ReadUInt32
                        Bitmap_V4Header.bV4GammaGreen = reader.ReadUInt32
                        Bitmap_V4Header.bV4GammaBlue = reader.ReadUInt32

                        BMPtype = 2

                    End If

                    If BitmapInfoHeader.HeaderSize = 124 Then
                        Bitmap_V5Header.bV5Intent = reader.ReadUInt32
                        Bitmap_V5Header.bV5ProfileData = reader.ReadUInt32
                        Bitmap_V5Header.bV5ProfileSize = reader.ReadUInt32
                        Bitmap_V5Header.bV5Reserved = reader.ReadUInt32
                        BMPtype = 3
                    End If

                Case 64
                    Os2_2xBitmapHeader.Width = reader.ReadUInt32
                    Os2_2xBitmapHeader.Height = reader.ReadUInt32
                    Os2_2xBitmapHeader.Planes = reader.ReadUInt16
                    Os2_2xBitmapHeader.BitCount = reader.ReadUInt16
                    Os2_2xBitmapHeader.Compression = reader.ReadUInt32
                    Os2_2xBitmapHeader.ImageDataSize = reader.ReadUInt32
                    Os2_2xBitmapHeader.XResolution = reader.ReadUInt32
                    Os2_2xBitmapHeader.YResolution = reader.ReadUInt32
                    Os2_2xBitmapHeader.ColorsUsed = reader.ReadUInt32
                    Os2_2xBitmapHeader.ColorsImportant = reader.ReadUInt32
                    Os2_2xBitmapHeader.Units = reader.ReadUInt16
                    Os2_2xBitmapHeader.Reserved = reader.ReadUInt16
                    Os2_2xBitmapHeader.Recording = reader.ReadUInt16
                    Os2_2xBitmapHeader.Rendering = reader.ReadUInt16
                    Os2_2xBitmapHeader.Size1 = reader.ReadUInt32
                    Os2_2xBitmapHeader.Size2 = reader.ReadUInt32
                    Os2_2xBitmapHeader.ColorEncoding = reader.ReadUInt32
                    Os2_2xBitmapHeader.Identifier = reader.ReadUInt32
                    BMPtype = 4
                Case Else
                    err_message = "Invalid Header Size! (" & header_size.ToString & ")"
                    isError = True
                    Return err_message
            End Select
        Catch
            err_message = "no Bitmap!"
            If isOS2 = 1 Then err_message = "no Color Icon!"
            isError = True
            Return err_message
        End Try

        output = ""
        If isOS2 = 0 Then
            output = "File Size        : " & BitmapFileHeader.Size.ToString
            output = output & vbCrLf & "Bits Offset      : " & BitmapFileHeader.BitsOffset.ToString & " (&H" & Hex(BitmapFileHeader.BitsOffset) & ")"
            output = output & vbCrLf & "Header Size      : " & BitmapInfoHeader.HeaderSize.ToString
        ElseIf isOS2 = 1 Then
            output = "File Size        : " & Os2BmpFileHeader.FileSize.ToString
            output = output & vbCrLf & "X HotSpot        : " & Os2BmpFileHeader.XHotSpot.ToString & " (&H" & Hex(Os2BmpFileHeader.XHotSpot) & ")"
            output = output & vbCrLf & "Y HotSpot        : " & Os2BmpFileHeader.YHotSpot.ToString & " (&H" & Hex(Os2BmpFileHeader.YHotSpot) & ")"
            output = output & vbCrLf & "Bits Offset      : " & Os2BmpFileHeader.BitmapOffset.ToString & " (&H" & Hex(Os2BmpFileHeader.BitmapOffset) & ")"
            output = output & vbCrLf & "Header Size      : " & Os2_2xBitmapHeader.HeaderSize.ToString
        End If

        ' Names the layout from the same header_size. This runs only for sizes that the parsing
        ' step accepted.
        Select Case header_size
            Case 12
                header = "BITMAPCOREHEADER or OS21XBITMAPHEADER"
            Case 40
                header = "BITMAPINFOHEADER"
            Case 56
                header = "BITMAPV3INFOHEADER"
            Case 64
                header = "OS22XBITMAPHEADER"
            Case 108
                header = "BITMAPV4HEADER"
            Case 124
                header = "BITMAPV5HEADER"
            Case Else
                err_message = "Invalid Header Size!"
                isError = True
                Return err_message
        End Select
        output = output & " (" & header & ")"

        ' Cleared again here so that a palette count left by an earlier image is never used for
        ' this one.
        ColorCount = 0
        If BMPtype = 0 Or BMPtype = 2 Or BMPtype = 3 Then
            output = output & vbCrLf & "Bitmap Size      : " & BitmapInfoHeader.Width.ToString & " x " & BitmapInfoHeader.Height.ToString

            output = output & vbCrLf & "Planes           : " & BitmapInfoHeader.Planes.ToString

            ' Only 1-, 4- and 8-bit depths imply a palette. For any unlisted depth, a nonzero
            ' colors-used field supplies the count instead.
            Select Case BitmapInfoHeader.BitCount
                Case 1
                    RGBName = "Mono"
                    ColorCount = 2
                Case 4
                    RGBName = "16"
                    ColorCount = 16
                Case 8
                    RGBName = "256"
                    ColorCount = 256
                Case 16
                    RGBName = "16-bit"
                Case 24
                    RGBName = "24-bit"
                Case 32
                    RGBName = "32-bit"
                Case Else
                    RGBName = "BitCount (" & BitmapInfoHeader.BitCount.ToString & ")"
                    If BitmapInfoHeader.ClrUsed > 0 Then ColorCount = BitmapInfoHeader.ClrUsed
            End Select

            output = output & vbCrLf & "Color Palette    : " & RGBName

            If BitmapInfoHeader.ClrUsed > 0 Then
                output = output & vbCrLf & "Colors Used      : " & BitmapInfoHeader.ClrUsed.ToString
            End If

            ' Reuses RGBName as scratch text. A value of 0 is shown as "all", and any other value
            ' is shown as its number.
            RGBName = "all"
            If BitmapInfoHeader.ClrImportant > 0 Then
                RGBName = BitmapInfoHeader.ClrImportant.ToString
            End If
            output = output & vbCrLf & "Colors Important : " & RGBName

            ' Codes 0 to 6 are given names here.
            Select Case BitmapInfoHeader.Compression
                Case 0
                    RGBName = "none"
                Case 1
                    RGBName = "RLE 8-bit"
                Case 2
                    RGBName = "RLE 4-bit"
                Case 3
                    RGBName = "Bitfields"
                Case 4
                    RGBName = "RLE 24-bit"
                Case 5
                    RGBName = "BI_PNG"
                Case 6
                    RGBName = "RGBA Bitfields"
            End Select

            output = output & vbCrLf & "Compression      : " & RGBName

            output = output & vbCrLf & "Image Size       : " & BitmapInfoHeader.SizeImage.ToString
            ' These fields hold resolution in pixels per meter as stored in the file, not pixel
            ' counts.
            output = output & vbCrLf & "Horizontal Pixels: " & BitmapInfoHeader.PelsPerMeterX.ToString
            output = output & vbCrLf & "Vertical Pixels  : " & BitmapInfoHeader.PelsPerMeterY.ToString

            If BMPtype = 2 Or BMPtype = 3 Then
                output = output & vbCrLf & "Red Mask         : " & Bitmap_V4Header.bV4RedMask.ToString
                output = output & vbCrLf & "Green Mask       : " & Bitmap_V4Header.bV4GreenMask.ToString
                output = output & vbCrLf & "Blue Mask        : " & Bitmap_V4Header.bV4BlueMask.ToString
                output = output & vbCrLf & "Alpha Mask       : " & Bitmap_V4Header.bV4AlphaMask.ToString
                output = output & vbCrLf & "Color Space Type : " & Bitmap_V4Header.bV4CSType.ToString
                output = output & vbCrLf & "Red Endpoint X   : " & Bitmap_V4Header.bV4RedX.ToString
                output = output & vbCrLf & "Red Endpoint Y   : " & Bitmap_V4Header.bV4RedY.ToString
                output = output & vbCrLf & "Red Endpoint Z   : " & Bitmap_V4Header.bV4RedZ.ToString
                output = output & vbCrLf & "Green Endpoint X : " & Bitmap_V4Header.bV4GreenX.ToString
                output = output & vbCrLf & "Green Endpoint Y : " & Bitmap_V4Header.bV4GreenY.ToString
                output = output & vbCrLf & "Green Endpoint Z : " & Bitmap_V4Header.bV4GreenZ.ToString
                output = output & vbCrLf & "Blue Endpoint X  : " & Bitmap_V4Header.bV4BlueX.ToString
                output = output & vbCrLf & "Blue Endpoint Y  : " & Bitmap_V4Header.bV4BlueY.ToString
                output = output & vbCrLf & "Blue Endpoint Z  : " & Bitmap_V4Header.bV4BlueZ.ToString
                output = output & vbCrLf & "Gamma Red        : " & Bitmap_V4Header.bV4GammaRed.ToString
                output = output & vbCrLf & "Gamma Green      : " & Bitmap_V4Header.bV4GammaGreen.ToString
                output = output & vbCrLf & "Gamma Blue       : " & Bitmap_V4Header.bV4GammaBlue.ToString
            End If

            If BMPtype = 3 Then
                output = output & vbCrLf & "Intent           : " & Bitmap_V5Header.bV5Intent.ToString
                output = output & vbCrLf & "Profile Data     : " & Bitmap_V5Header.bV5ProfileData.ToString
                output = output & vbCrLf & "Profile Size     : " & Bitmap_V5Header.bV5ProfileSize.ToString
            End If

        ElseIf BMPtype = 1 Then
            ' A 12-byte core header has no compression or color-count fields, so only size, planes
            ' and palette type are listed.
            output = output & vbCrLf & "Bitmap Size      : " & BitmapCoreHeader.Width.ToString & " x " & BitmapCoreHeader.Height.ToString
            output = output & vbCrLf & "Planes           : " & BitmapCoreHeader.Planes.ToString

            RGBName = "unknown"
            Select Case BitmapCoreHeader.BitCount
                Case 1
                    RGBName = "Mono"
                    ColorCount = 2
                Case 4
                    RGBName = "16"
                    ColorCount = 16
                Case 8
                    RGBName = "256"
                    ColorCount = 256
                Case 16
                    RGBName = "16-bit"
                Case 24
                    RGBName = "24-bit"
                Case 32
                    RGBName = "32-bit"
            End Select

            output = output & vbCrLf & "Color Palette    : " & RGBName
        ElseIf BMPtype = 4 Then         'OS2_2.x BITMAPHEADER
            output = output & vbCrLf & "Bitmap Size      : " & Os2_2xBitmapHeader.Width.ToString & " x " & Os2_2xBitmapHeader.Height.ToString
            output = output & vbCrLf & "Planes           : " & Os2_2xBitmapHeader.Planes.ToString

            ' Uses the same depth-to-count mapping as the Windows branch. An unlisted depth shows
            ' "unknown" and leaves ColorCount at 0.
            RGBName = "unknown"
            Select Case Os2_2xBitmapHeader.BitCount
                Case 1
                    RGBName = "Mono"
                    ColorCount = 2
                Case 4
                    RGBName = "16"
                    ColorCount = 16
                Case 8
                    RGBName = "256"
                    ColorCount = 256
                Case 16
                    RGBName = "16-bit"
                Case 24
                    RGBName = "24-bit"
                Case 32
                    RGBName = "32-bit"
            End Select

            output = output & vbCrLf & "Color Palette    : " & RGBName
            output = output & vbCrLf & "Compression      : " & Os2_2xBitmapHeader.Compression.ToString()
            output = output & vbCrLf & "Image Data Size  : " & Os2_2xBitmapHeader.ImageDataSize.ToString()
            output = output & vbCrLf & "X Resolution     : " & Os2_2xBitmapHeader.XResolution.ToString()
            output = output & vbCrLf & "Y Resolution     : " & Os2_2xBitmapHeader.YResolution.ToString()
            output = output & vbCrLf & "Colors Used      : " & Os2_2xBitmapHeader.ColorsUsed.ToString()
            output = output & vbCrLf & "Colors Important : " & Os2_2xBitmapHeader.ColorsImportant.ToString()
            output = output & vbCrLf & "Units            : " & Os2_2xBitmapHeader.Units.ToString()
            output = output & vbCrLf & "Reserved         : " & Os2_2xBitmapHeader.Reserved.ToString()
            output = output & vbCrLf & "Recording        : " & Os2_2xBitmapHeader.Recording.ToString()
            output = output & vbCrLf & "Rendering        : " & Os2_2xBitmapHeader.Rendering.ToString()
            output = output & vbCrLf & "Size1            : " & Os2_2xBitmapHeader.Size1.ToString()
            output = output & vbCrLf & "Size2            : " & Os2_2xBitmapHeader.Size2.ToString()
            output = output & vbCrLf & "ColorEncoding    : " & Os2_2xBitmapHeader.ColorEncoding.ToString()
            output = output & vbCrLf & "Identifier       : " & Os2_2xBitmapHeader.Identifier.ToString()
        End If

        If isOS2 = 0 Then
            ' Adds the 14 bytes of the file header, including the 2-byte type, to the header
            ' length. A standalone file with a 40-byte header has its palette at 54, or at 66 with
            ' compression 3.
            ColorOffset = 14 + BitmapInfoHeader.HeaderSize + offset
            ' Compression 3 puts three 4-byte color masks after a 40-byte header, which moves the
            ' palette by 12. V4 and V5 headers hold the masks themselves.
            If BitmapInfoHeader.Compression = 3 And BitmapInfoHeader.HeaderSize = 40 Then
                ColorOffset = ColorOffset + 12
            End If
        ElseIf isOS2 = 1 Then           'ColorIcon

            ' A value of 0 marks the first image of a color icon. Example: a 12-byte header at
            ' offset 0 puts the first palette at 14 + 12 + 0 = 26.
            If ColorOffset <= 0 Then
                ColorOffset = 14 + Os2_2xBitmapHeader.HeaderSize + offset
            Else
                ' Adds the next 14-byte file header and this image's header to the end of the
                ' first palette. Continuing the example, two 3-byte entries end at 32, and 14 + 12
                ' + 26 + 0 + 6 = 58 is where the second palette starts.
                ColorOffset = 14 + Os2_2xBitmapHeader.HeaderSize + ColorOffset + offset + RGBSize
            End If

            ' Adds the same 12 bytes for compression 3 as the Windows branch, but here without
            ' checking the header size.
            If Os2_2xBitmapHeader.Compression = 3 Then
                ColorOffset = ColorOffset + 12
            End If
        End If

        output = output & vbCrLf & vbCrLf & "Color Offset     : " & ColorOffset.ToString & " (&H" & Hex(ColorOffset) & ")" & vbCrLf

        'BGRA Array
        If ColorCount > 0 Then
            ' Jumps to the absolute palette position. After the loop, the reader is left at the
            ' end of the palette, which is where ColorIconView expects the next image.
            reader.BaseStream.Position = ColorOffset
            ' Starts from the bit-depth count.
            ExColors = ColorCount
            ' A nonzero colors-used field overrides the count implied by the bit depth. It is
            ' taken from the header layout that was read, whatever the file type.
            If BMPtype <> 4 Then
                If BitmapInfoHeader.ClrUsed > 0 Then ExColors = BitmapInfoHeader.ClrUsed
            Else
                If Os2_2xBitmapHeader.ColorsUsed > 0 Then ExColors = Os2_2xBitmapHeader.ColorsUsed
            End If

            ' Capped so that indexes i - 1 stay within the 257 columns that GetBMPSignature
            ' allocates for RGB. A larger colors-used value lists only the first 256 entries.
            If ExColors > 256 Then ExColors = 256

            Dim i As Integer
            For i = 1 To ExColors
                ' Core-header palettes store 3 bytes per entry, and every other layout stores 4,
                ' so the step through the file depends on BMPtype.
                If BMPtype = 1 Then
                    RGBT.rgbtBlue = reader.ReadByte()
                    RGBT.rgbtGreen = reader.ReadByte()
                    RGBT.rgbtRed = reader.ReadByte()

                    ' Pads each byte to three characters so that the columns line up. For example,
                    ' 7 becomes "  7", and a row reads blue, green and red.
                    RGBName = Space(3 - Len(RGBT.rgbtBlue.ToString)) & RGBT.rgbtBlue.ToString
                    RGBName = RGBName & "  " & Space(3 - Len(RGBT.rgbtGreen.ToString)) & RGBT.rgbtGreen.ToString
                    RGBName = RGBName & "  " & Space(3 - Len(RGBT.rgbtRed.ToString)) & RGBT.rgbtRed.ToString
                    RGB(0, i - 1) = RGBT.rgbtBlue
                    RGB(1, i - 1) = RGBT.rgbtGreen
                    RGB(2, i - 1) = RGBT.rgbtRed
                Else
                    RGBQ.rgbBlue = reader.ReadByte()
                    RGBQ.rgbGreen = reader.ReadByte()
                    RGBQ.rgbRed = reader.ReadByte()
                    RGBQ.rgbReserved = reader.ReadByte()

                    RGBName = Space(3 - Len(RGBQ.rgbBlue.ToString)) & RGBQ.rgbBlue.ToString
                    RGBName = RGBName & "  " & Space(3 - Len(RGBQ.rgbGreen.ToString)) & RGBQ.rgbGreen.ToString
                    RGBName = RGBName & "  " & Space(3 - Len(RGBQ.rgbRed.ToString)) & RGBQ.rgbRed.ToString
                    RGB(0, i - 1) = RGBQ.rgbBlue
                    RGB(1, i - 1) = RGBQ.rgbGreen
                    RGB(2, i - 1) = RGBQ.rgbRed
                End If
                ' Each palette entry adds one line to the listing, in file order.
                output = output & RGBName & vbCrLf
            Next
        End If

        Return output

    End Function

    ''' <summary>
    ''' Entry point for a new file. It opens the file, reads the 2-byte type, resets the palette
    ''' store and sends the reader to the matching view, whose text is returned with a type title.
    ''' </summary>
    Public Function GetBMPSignature(filePath As String) As String
        ' FileShare.Read lets other programs keep reading the file. File.Open throws if the file
        ' cannot be opened, and nothing here catches it. The previous file's reader, and its stream
        ' with it, is closed first.
        If reader IsNot Nothing Then reader.Close()
        reader = New IO.BinaryReader(System.IO.File.Open(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))

        Dim _type As String
        ' Turns the first two bytes into text with the system default encoding and compares them
        ' with two-letter type codes. A file shorter than two bytes matches none of them and gets
        ' "No Bitmap!".
        _type = System.Text.Encoding.Default.GetString(reader.ReadBytes(2))
        ' Sets the position every view expects: just after the type, where the header fields
        ' begin.
        reader.BaseStream.Position = 2
        ' Allocates 3 rows by 257 columns and discards the palette of the previous file.
        ReDim RGB(2, 256)

        If _type = "BM" Then
            Return "Windows Bitmap" & vbCrLf & vbCrLf & BitmapView(filePath, 0)
        ElseIf _type = "BA" Then
            ' At position 2, ArrayView computes headerStart as 0, so the first array header is
            ' taken to start at the beginning of the file.
            Return "OS/2 Bitmap Array" & vbCrLf & vbCrLf & ArrayView(filePath)
        ElseIf _type = "CI" Then
            Return "OS/2 Color Icon" & vbCrLf & vbCrLf & ColorIconView(filePath, 0)
        ElseIf _type = "CP" Then
            ' These three types are only named, and no header of theirs is read.
            Return "OS/2 Color Pointer" & vbCrLf & vbCrLf
        ElseIf _type = "IC" Then
            Return "OS/2 Icon" & vbCrLf & vbCrLf
        ElseIf _type = "PT" Then
            Return "OS/2 Pointer" & vbCrLf & vbCrLf
        Else
            Return "No Bitmap!"
        End If
    End Function

End Module
