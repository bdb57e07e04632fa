' Stand-in for the PaintDotNet editor's plug-in API, which can't be had here: a one-layer
' document, the pixel surface it renders into, and a Bitmap over that surface.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace PaintDotNet

    ' Width x height ARGB pixels, row by row.
    Public Class Surface
        Friend ReadOnly Size As Size
        Friend ReadOnly Pixels As Integer()

        Public Sub New(ByVal size As Size)
            Me.Size = size
            Pixels = New Integer(size.Width * size.Height - 1) {}
        End Sub
    End Class

    Public Class RenderArgs
        Implements IDisposable

        Private ReadOnly pin As GCHandle
        Public ReadOnly Property Surface As Surface
        Public ReadOnly Property Bitmap As Bitmap

        Public Sub New(ByVal surface As Surface)
            Me.Surface = surface
            pin = GCHandle.Alloc(surface.Pixels, GCHandleType.Pinned)
            Bitmap = New Bitmap(surface.Size.Width, surface.Size.Height, surface.Size.Width * 4, PixelFormat.Format32bppArgb, pin.AddrOfPinnedObject())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Bitmap.Dispose()
            pin.Free()
        End Sub
    End Class

    Public Class Document
        ' The document's own copy of the pixels: the image it came from may be disposed.
        Private ReadOnly layer As Surface

        Private Sub New(ByVal layer As Surface)
            Me.layer = layer
        End Sub

        Public ReadOnly Property Size As Size
            Get
                Return layer.Size
            End Get
        End Property

        Public Shared Function FromImage(ByVal image As Image) As Document
            Dim bmp As Bitmap = CType(image, Bitmap)
            Dim layer As New Surface(bmp.Size)
            For y As Integer = 0 To bmp.Height - 1
                For x As Integer = 0 To bmp.Width - 1
                    layer.Pixels(y * bmp.Width + x) = bmp.GetPixel(x, y).ToArgb()
                Next
            Next
            Return New Document(layer)
        End Function

        ' The one layer covers the whole surface, and its pixels replace what lies under them.
        Public Sub Render(ByVal args As RenderArgs, ByVal clearBackground As Boolean)
            If clearBackground Then
                Array.Clear(args.Surface.Pixels, 0, args.Surface.Pixels.Length)
            End If
            Array.Copy(layer.Pixels, args.Surface.Pixels, layer.Pixels.Length)
        End Sub
    End Class

End Namespace
