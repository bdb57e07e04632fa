''' <summary>
''' Checks the TEX file type as the editor reaches it, through its factory. Hand-built TEX bytes are
''' loaded and their rendered pixels compared, documents are saved and their bytes compared with the
''' expected header and data, and saved files are loaded back. TexType, Save and Picture are Friend
''' so that the widget tests reuse them.
''' </summary>
Public Class TEXFileTypeTests

    ' The file type as the host gets it: through the plug-in's factory.
    Friend Shared Function TexType() As FileType
        Return New TEXFileTypeFactory().GetFileTypeInstances().Single()
    End Function

    ' A TEX file: width, height, type, mip count, zero and flags, then the data.
    Private Shared Function Tex(ByVal width As Short, ByVal height As Short, ByVal type As Short, ByVal data As Byte()) As Byte()
        ' The header is five Shorts and one Integer, 2 * 5 + 4 = 14 bytes, so the data starts at
        ' offset 14; the mip count and flags are always written as zero here.
        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            writer.Write(width) : writer.Write(height) : writer.Write(type)
            writer.Write(0S) : writer.Write(0S) : writer.Write(0)
            writer.Write(data)
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Function Load(ByVal bytes As Byte()) As Document
        Return TexType().Load(New MemoryStream(bytes))
    End Function

    Friend Shared Function Save(ByVal doc As Document, ByVal token As SaveConfigToken) As Byte()
        Using stream As New MemoryStream()
            TexType().Save(doc, stream, token, New Surface(doc.Size), Nothing)
            Return stream.ToArray()
        End Using
    End Function

    ' The document's pixels as ARGB, row by row, rendered as the editor does.
    Private Shared Function Argb(ByVal doc As Document) As Integer()
        ' Clearing and then copying the layer leaves exactly the document's pixels, which are read
        ' back through the Bitmap over the pinned surface with x = i Mod width and y = i \ width.
        Using ra As New RenderArgs(New Surface(doc.Size))
            doc.Render(ra, True)
            Return Enumerable.Range(0, doc.Size.Width * doc.Size.Height).Select(Function(i) ra.Bitmap.GetPixel(i Mod doc.Size.Width, i \ doc.Size.Width).ToArgb()).ToArray()
        End Using
    End Function

    Private Shared Function Colors(ByVal width As Integer, ByVal height As Integer) As Color()
        ' Pixel i gets alpha 255 - 7i, red 8i, green 200 - 5i and blue 3i + 1, so every pixel
        ' differs. Red reaches 256 at i = 32, so Color.FromArgb throws past 32 pixels, and 8x4 is
        ' the largest picture that fits.
        Return Enumerable.Range(0, width * height).Select(Function(i) Color.FromArgb(255 - i * 7, i * 8, 200 - i * 5, i * 3 + 1)).ToArray()
    End Function

    Friend Shared Function Picture(ByVal width As Integer, ByVal height As Integer) As Document
        Using bmp As New Bitmap(width, height)
            Dim c As Color() = Colors(width, height)
            For i As Integer = 0 To c.Length - 1
                bmp.SetPixel(i Mod width, i \ width, c(i))
            Next
            Return Document.FromImage(bmp)
        End Using
    End Function

    <Fact>
    Public Sub FactoryHandsOutTheTexFileType()
        Dim fileType As FileType = TexType()
        Assert.Equal("Midtown Madness 2 TEX Files", fileType.Name)
        Assert.Equal(New String() {".tex"}, fileType.Extensions)
        Assert.Equal(FileTypeFlags.SupportsLoading Or FileTypeFlags.SupportsSaving, fileType.Flags)
    End Sub

    <Theory>
    <InlineData(1S)>
    <InlineData(17S)>
    <InlineData(18S)>
    Public Sub LoadsThePixelsOfEachType(ByVal type As Short)
        Dim c As Color() = Colors(3, 2)
        Dim data As New List(Of Byte)
        If type = 1 Then
            ' Palette entries B, G, R, A; pixel i uses entry 40 * i + 1, then one index a pixel.
            For entry As Integer = 0 To 255
                ' Only entries 1, 41, 81, 121, 161 and 201 hold the six colours and the rest are
                ' all zero, so reading the wrong entry shows up as a wrong pixel.
                Dim p As Color = If(entry Mod 40 = 1 AndAlso entry \ 40 < c.Length, c(entry \ 40), Color.Empty)
                data.AddRange({p.B, p.G, p.R, p.A})
            Next
            data.AddRange(Enumerable.Range(0, c.Length).Select(Function(i) CByte(40 * i + 1)))
        Else
            For Each p As Color In c
                data.AddRange({p.R, p.G, p.B})
                If type = 18 Then data.Add(p.A)
            Next
        End If
        Dim doc As Document = Load(Tex(3, 2, type, data.ToArray()))
        Assert.Equal(New Size(3, 2), doc.Size)
        ' Type 17 carries no alpha, so its pixels are expected fully opaque, while types 1 and 18
        ' keep the colours' own alpha.
        Assert.Equal(c.Select(Function(p) If(type = 17, Color.FromArgb(255, p), p).ToArgb()), Argb(doc))
    End Sub

    <Fact>
    Public Sub RefusesMcTexAndCutShortData()
        Dim refused As Exception = Assert.Throws(Of Exception)(Function() Load(Tex(3, 2, 15, New Byte() {})))
        Assert.Equal("MC TEX Images are not supported!", refused.Message)
        ' Type 18 needs 3 * 2 * 4 = 24 bytes, so giving 23 must make the read run off the end.
        Assert.Throws(Of EndOfStreamException)(Function() Load(Tex(3, 2, 18, New Byte(3 * 2 * 4 - 2) {})))
    End Sub

    <Fact>
    Public Sub SavesWithTheDefaultTokenAs32BitAndLoadsBack()
        Dim doc As Document = Picture(3, 2)
        Dim bytes As Byte() = Save(doc, TexType().CreateDefaultSaveConfigToken())
        ' The default token has to write type 18, mip count 0 and flags 0 with R, G, B, A bytes,
        ' which is the same layout that Tex builds.
        Assert.Equal(Tex(3, 2, 18, Colors(3, 2).SelectMany(Function(p) {p.R, p.G, p.B, p.A}).ToArray()), bytes)
        Assert.Equal(Argb(doc), Argb(Load(bytes)))
    End Sub

    <Fact>
    Public Sub Saves24BitWithFlagsAndMipLevels()
        Dim bytes As Byte() = Save(Picture(8, 4), New TEXSaveConfigToken(TEXSaveConfigToken.TEXSaveType.bits24, 5, 2))
        ' Width 8, height 4, type 17 for 24-bit, mip count 2 and the zero Short, followed by flags
        ' 5 as an Integer at offset 10.
        Assert.Equal(New Short() {8, 4, 17, 2, 0}, Enumerable.Range(0, 5).Select(Function(i) BitConverter.ToInt16(bytes, 2 * i)))
        Assert.Equal(5, BitConverter.ToInt32(bytes, 10))
        Assert.Equal(Colors(8, 4).SelectMany(Function(p) {p.R, p.G, p.B}), bytes.Skip(14).Take(8 * 4 * 3))
        ' The pixels, then mip levels of 4x2 and 2x1.
        Assert.Equal(14 + (8 * 4 + 4 * 2 + 2 * 1) * 3, bytes.Length)
    End Sub

    <Fact>
    Public Sub ResizeImageFitsKeepingTheAspectRatioOrNot()
        Using image As New Bitmap(200, 100)
            ' A 200x100 image fitted into 50x50 keeps its 2:1 ratio and becomes 50x25, while
            ' passing False stretches it to the full 50x50.
            Using fitted As Image = TEXFileType.ResizeImage(image, New Size(50, 50)), stretched As Image = TEXFileType.ResizeImage(image, New Size(50, 50), False)
                Assert.Equal(New Size(50, 25), fitted.Size)
                Assert.Equal(New Size(50, 50), stretched.Size)
            End Using
        End Using
    End Sub

End Class
