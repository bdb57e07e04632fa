Namespace TEX

    ''' <summary>
    ''' The editor finds the plug-in's file types through this class.
    ''' </summary>
    Public Class TEXFileTypeFactory
        Implements PaintDotNet.IFileTypeFactory

        Public Function GetFileTypeInstances() As PaintDotNet.FileType() Implements PaintDotNet.IFileTypeFactory.GetFileTypeInstances
            Return New PaintDotNet.FileType() {New TEXFileType()}
        End Function
    End Class

End Namespace
