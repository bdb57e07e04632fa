' Reads and writes .tex textures as a Paint.NET FileType plugin. Loading passes the stream to
' ConvertFromFileToBitmap, which parses a 14-byte header and decodes 8-bit palette, 24-bit or
' 32-bit pixels into a Bitmap that OnLoad turns into a Document. Saving renders the document and
' writes the same header. For 8-bit it then writes a palette and indices; otherwise it writes raw
' RGB or RGBA pixels plus mip levels scaled by ResizeImage. All of this goes into a memory buffer
' that is copied to the output at the end. The save options come from a TEXSaveConfigToken, and
' this class supplies both its defaults and its editing widget.
Imports PaintDotNet
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace TEX

    Public Class TEXFileType
        Inherits FileType

        Private fflags As Integer
        Private fmips As Short

        Public Sub New()
            ' Registers the display name, support for both loading and saving, and the single .tex
            ' extension with the host.
            MyBase.New("Midtown Madness 2 TEX Files", FileTypeFlags.SupportsSaving Or FileTypeFlags.SupportsLoading, New String() {".tex"})
        End Sub

        ''' <summary>
        ''' Returns an Object holding a Bitmap, which OnLoad casts back. Type codes other than 1,
        ''' 14, 15, 16, 17 and 18 match no branch and return a bitmap of the header's size with no
        ''' pixels written.
        ''' </summary>
        Public Function ConvertFromFileToBitmap(input As System.IO.Stream) As Object
            Dim img As New Bitmap(1, 1)
            Dim blue, green, red, alpha As Byte
            Dim teximg As System.IO.BinaryReader = New System.IO.BinaryReader(input)
            Try
                ' The header is read little-endian: width, height, type code, mip count and a
                ' reserved field as 16-bit values, then 32-bit flags, 14 bytes in total. Only
                ' width, height and type are used below.
                Dim fwidth As UShort = teximg.ReadUInt16
                Dim fheight As UShort = teximg.ReadUInt16
                Dim ftype As UShort = teximg.ReadUInt16
                Dim mipCount As UShort = teximg.ReadUInt16
                Dim reserved As UShort = teximg.ReadUInt16
                Dim flags As UInteger = teximg.ReadUInt32
                Dim imgPalette As New List(Of System.Drawing.Color)
                ' This is the byte count expected after the header. Types 1 and 14 hold a
                ' 1024-byte palette (256 entries of 4 bytes) plus one index byte per pixel, so
                ' 64x32 needs 1024 + 2048 = 3072. Type 17 needs 3 bytes per pixel (6144 for 64x32)
                ' and type 18 needs 4. Other types leave it at 0 and pass the check.
                Dim dataBytes As Long = 0
                If (ftype = 1) Or (ftype = 14) Then
                    dataBytes = 1024L + CLng(fwidth) * CLng(fheight)
                ElseIf ftype = 17 Then
                    dataBytes = CLng(fwidth) * CLng(fheight) * 3L
                ElseIf ftype = 18 Then
                    dataBytes = CLng(fwidth) * CLng(fheight) * 4L
                End If
                ' On a seekable stream a short file fails here, before the bitmap is allocated. A
                ' non-seekable stream fails instead at the first ReadByte past the end, which also
                ' throws EndOfStreamException.
                If input.CanSeek AndAlso dataBytes > input.Length - input.Position Then
                    Throw New EndOfStreamException("Unexpected end of TEX image data.")
                End If
                ' A zero width or height makes the Bitmap constructor throw ArgumentException.
                img = New Bitmap(fwidth, fheight)
                If (ftype = 1) Or (ftype = 14) Then
                    'READING THE PALATTE
                    For i As Integer = 1 To 256
                        ' Palette entries are stored blue, green, red, alpha, the same order
                        ' OnSave writes them.
                        blue = teximg.ReadByte
                        green = teximg.ReadByte
                        red = teximg.ReadByte
                        alpha = teximg.ReadByte
                        imgPalette.Add(Color.FromArgb(alpha, red, green, blue))
                    Next
                    For y As Integer = 0 To (fheight - 1)
                        For x As Integer = 0 To (fwidth - 1)
                            ' Each index byte is 0 to 255 and the palette always has 256 entries,
                            ' so the lookup stays in range. Rows are stored top to bottom, each
                            ' left to right.
                            img.SetPixel(x, y, imgPalette(teximg.ReadByte))
                        Next
                    Next
                ElseIf (ftype = 15) Or (ftype = 16) Then
                    ' dataBytes stays 0 for these codes, so they pass the length check and are
                    ' rejected here.
                    Throw New Exception("MC TEX Images are not supported!")
                ElseIf ftype = 17 Then
                    For y As Integer = 0 To (fheight - 1)
                        For x As Integer = 0 To (fwidth - 1)
                            Dim r24, g24, b24 As Byte
                            ' 24-bit pixels carry no alpha byte and load fully opaque. Their bytes
                            ' are in red, green, blue order, unlike the palette.
                            Dim a24 As Byte = 255
                            r24 = teximg.ReadByte
                            g24 = teximg.ReadByte
                            b24 = teximg.ReadByte
                            img.SetPixel(x, y, Color.FromArgb(a24, r24, g24, b24))
                        Next
                    Next
                ElseIf ftype = 18 Then
                    For y As Integer = 0 To (fheight - 1)
                        For x As Integer = 0 To (fwidth - 1)
                            Dim r32, g32, b32, a32 As Byte
                            r32 = teximg.ReadByte
                            g32 = teximg.ReadByte
                            b32 = teximg.ReadByte
                            a32 = teximg.ReadByte
                            img.SetPixel(x, y, Color.FromArgb(a32, r32, g32, b32))
                        Next
                    Next
                End If
            Finally
                ' Disposing the reader also closes the input stream it wraps. Any mip data after
                ' the top level is never read.
                If teximg IsNot Nothing Then
                    teximg.Dispose()
                End If
            End Try
            Return img
        End Function

        Protected Overrides Function OnCreateDefaultSaveConfigToken() As SaveConfigToken
            ' The default save settings are 32-bit pixels, flags 0 and no mip levels.
            Return New TEXSaveConfigToken(TEXSaveConfigToken.TEXSaveType.bits32, 0, 0)
        End Function

        ''' <summary>
        ''' Scales an image into a new Bitmap with bicubic filtering. The caller owns the result and
        ''' disposes it.
        ''' </summary>
        Public Shared Function ResizeImage(image As Image, size As Size, Optional preserveAspectRatio As Boolean = True) As Image
            Dim newWidth As Integer
            Dim newHeight As Integer
            If preserveAspectRatio Then
                Dim originalWidth As Integer = image.Width
                Dim originalHeight As Integer = image.Height
                Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
                Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
                ' With the aspect ratio kept, the smaller scale factor wins, so the result fits
                ' inside size. For example, 200x100 into 50x50 gives factors 0.25 and 0.5, so 0.25
                ' is used and the result is 50x25.
                Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
                newWidth = CInt(originalWidth * percent)
                newHeight = CInt(originalHeight * percent)
            Else
                newWidth = size.Width
                newHeight = size.Height
            End If
            Dim newImage As Image = New Bitmap(newWidth, newHeight)
            Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
                graphicsHandle.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
            End Using
            Return newImage
        End Function

        ''' <summary>
        ''' The whole file is built in a MemoryStream and written to output only at the end, so an
        ''' exception part-way leaves output untouched.
        ''' </summary>
        Protected Overrides Sub OnSave(ByVal input As Document, ByVal output As Stream, ByVal token As SaveConfigToken, ByVal scratchSurface As Surface, ByVal callback As ProgressEventHandler)
            Dim bitmapByte As Byte() = Nothing
            Dim saveToken As TEXSaveConfigToken = CType(token, TEXSaveConfigToken)
            ' The flattened document is rendered into a temporary surface. Clone gives this method
            ' its own Bitmap to convert and dispose.
            Using ra As RenderArgs = New RenderArgs(New Surface(input.Size))
                input.Render(ra, True)
                Dim bmp As System.Drawing.Bitmap = CType(ra.Bitmap.Clone(), Bitmap)
                Using texStream As MemoryStream = New MemoryStream()
                    Using writer As BinaryWriter = New BinaryWriter(texStream)
                        If output Is Nothing Then
                            Throw New Exception("Output stream has been unexpectedly closed : TexException.EC")
                        End If
                        ' Convert.ToInt16 throws OverflowException for a side over 32767, though
                        ' loading reads these fields as unsigned.
                        writer.Write(Convert.ToInt16(bmp.Width))
                        writer.Write(Convert.ToInt16(bmp.Height))
                        ' These type codes are the ones ConvertFromFileToBitmap decodes: 17 for
                        ' 24-bit, 18 for 32-bit and 1 for 8-bit.
                        If saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits24 Then
                            writer.Write(Convert.ToInt16(17))
                        ElseIf saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits32 Then
                            writer.Write(Convert.ToInt16(18))
                        ElseIf saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits8 Then
                            writer.Write(Convert.ToInt16(1))
                        End If
                        ' This is the mip count field that loading skips. An 8-bit file has no mip
                        ' data after its pixels, so its count is 0. The zero after it fills the
                        ' slot the header reader skips next.
                        writer.Write(Convert.ToInt16(If(saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits8, 0, saveToken.Mipmaps)))
                        writer.Write(Convert.ToInt16(0))
                        ' Flags is an Integer, so four bytes are written, matching the 32-bit
                        ' flags field the reader expects.
                        writer.Write(saveToken.Flags)
                        If saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits8 Then
                            Dim bmpTmp As System.Drawing.Bitmap = bmp
                            ' GDI+ converts the rendered image to 8 bits per pixel and chooses its
                            ' own palette. The 32-bit copy is disposed once bmp points at the
                            ' indexed one.
                            bmp = bmp.Clone(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.PixelFormat.Format8bppIndexed)
                            bmpTmp.Dispose()
                            ' The palette is captured while bmp is still indexed, because bmp is
                            ' replaced by a 32-bit copy below and the pixel lookup still needs
                            ' these entries.
                            Dim bmpPal As ColorPalette = bmp.Palette
                            Dim i, xbmpPal, total256Colors As Integer
                            Dim x, y, colorIndex As Integer
                            For i = 0 To bmpPal.Entries.Count() - 1
                                writer.Write(bmp.Palette.Entries(i).B)
                                writer.Write(bmp.Palette.Entries(i).G)
                                writer.Write(bmp.Palette.Entries(i).R)
                                writer.Write(bmp.Palette.Entries(i).A)
                            Next
                            'Pad the palette up to 256 colors
                            total256Colors = 256 - bmpPal.Entries.Count()
                            ' The padding repeats entries from the start of the palette until the
                            ' block holds 256 entries. For example, 200 entries get entries 0 to
                            ' 55 written again, and 100 entries go round twice, then 0 to 55.
                            For xbmpPal = 0 To total256Colors - 1
                                writer.Write(bmp.Palette.Entries(xbmpPal Mod bmpPal.Entries.Count()).B)
                                writer.Write(bmp.Palette.Entries(xbmpPal Mod bmpPal.Entries.Count()).G)
                                writer.Write(bmp.Palette.Entries(xbmpPal Mod bmpPal.Entries.Count()).R)
                                writer.Write(bmp.Palette.Entries(xbmpPal Mod bmpPal.Entries.Count()).A)
                            Next
                            ' Converting back to 32-bit ARGB lets GetPixel return palette colours,
                            ' which are then mapped back to their indices.
                            bmpTmp = bmp.Clone(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                            bmp.Dispose()
                            bmp = bmpTmp
                            For y = 0 To bmp.Height - 1
                                For x = 0 To bmp.Width - 1
                                    ' Array.IndexOf matches the pixel against the palette by Color
                                    ' equality and returns the first match. A result of -1 (no
                                    ' match) is clamped to 0, and indices past 255 are clamped to
                                    ' 255 because only one byte is written per pixel.
                                    colorIndex = Array.IndexOf(bmpPal.Entries, bmp.GetPixel(x, y))
                                    If colorIndex > 255 Then
                                        colorIndex = 255
                                    End If
                                    If colorIndex < 0 Then
                                        colorIndex = 0
                                    End If
                                    writer.Write(Convert.ToByte(colorIndex))
                                Next
                            Next
                        Else
                            Dim x, y As Integer
                            Dim bmpPixelColor As Color
                            For y = 0 To bmp.Height - 1
                                For x = 0 To bmp.Width - 1
                                    ' Pixels are written red, green, blue, and then alpha for
                                    ' 32-bit only, the same order the reader uses for types 17 and
                                    ' 18.
                                    bmpPixelColor = bmp.GetPixel(x, y)
                                    writer.Write(bmpPixelColor.R)
                                    writer.Write(bmpPixelColor.G)
                                    writer.Write(bmpPixelColor.B)
                                    If saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits32 Then
                                        writer.Write(bmpPixelColor.A)
                                    End If
                                Next
                            Next
                            ' Mip levels are written only in this branch. An 8-bit file has no mip
                            ' data after its pixels, and its header gives a mip count of 0.
                            Dim mips As Integer
                            Dim bmpMipWidth As Integer = bmp.Width
                            Dim bmpMipHeight As Integer = bmp.Height
                            If saveToken.Mipmaps > 0 Then
                                For mips = 0 To saveToken.Mipmaps - 1
                                    ' Each level halves the previous size with CInt, which rounds
                                    ' half to even. For example, 64x32 with 3 mips gives 32x16,
                                    ' 16x8 and 8x4, and a side of 5 becomes 2. A side of 1 becomes
                                    ' 0, which the Bitmap constructor rejects, so Mipmaps must not
                                    ' exceed the number of halvings the size allows.
                                    bmpMipWidth = CInt(bmpMipWidth / 2)
                                    bmpMipHeight = CInt(bmpMipHeight / 2)
                                    ' Every level is scaled from the full-size bmp rather than
                                    ' from the previous level. The aspect ratio is not preserved,
                                    ' so the halved sizes are used exactly.
                                    Dim bmpMip As Bitmap = CType(ResizeImage(bmp, New Size(bmpMipWidth, bmpMipHeight), False), Bitmap)
                                    Dim nx, ny As Integer
                                    Dim bmpPixelMipColor As Color
                                    For ny = 0 To bmpMip.Height - 1
                                        For nx = 0 To bmpMip.Width - 1
                                            bmpPixelMipColor = bmpMip.GetPixel(nx, ny)
                                            writer.Write(bmpPixelMipColor.R)
                                            writer.Write(bmpPixelMipColor.G)
                                            writer.Write(bmpPixelMipColor.B)
                                            If saveToken.ImageType = TEXSaveConfigToken.TEXSaveType.bits32 Then
                                                writer.Write(bmpPixelMipColor.A)
                                            End If
                                        Next
                                    Next
                                    bmpMip.Dispose()
                                Next
                            End If
                        End If
                    End Using
                    ' ToArray still returns the buffered bytes after disposing the writer has
                    ' closed texStream.
                    texStream.Flush()
                    bitmapByte = texStream.ToArray()
                End Using
                bmp.Dispose()
            End Using
            ' The file reaches output in one write, after the working bitmaps have been disposed.
            output.Write(bitmapByte, 0, bitmapByte.Length)
        End Sub

        Public Overrides Function CreateSaveConfigWidget() As SaveConfigWidget
            ' Returns the widget the host shows for editing these save options.
            Return New TexSaveConfigWidget()
        End Function

        ''' <summary>
        ''' The decoded bitmap is disposed when the Using block ends, after Document.FromImage has
        ''' returned.
        ''' </summary>
        Protected Overrides Function OnLoad(ByVal input As Stream) As Document
            Using img As Image = CType(ConvertFromFileToBitmap(input), Image)
                Return Document.FromImage(img)
            End Using
        End Function
    End Class
End Namespace
