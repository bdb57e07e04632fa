' Stand-in for the PaintDotNet editor's plug-in API, which can't be had here: the file type
' base class, its flags, its factory and its save options.
Imports System.IO

Namespace PaintDotNet

    <Flags()> _
    Public Enum FileTypeFlags
        SupportsLoading = 1
        SupportsSaving = 2
    End Enum

    Public Delegate Sub ProgressEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    Public Interface IFileTypeFactory
        Function GetFileTypeInstances() As FileType()
    End Interface

    Public MustInherit Class FileType
        Public ReadOnly Property Name As String
        Public ReadOnly Property Flags As FileTypeFlags
        Public ReadOnly Property Extensions As String()

        Protected Sub New(ByVal name As String, ByVal flags As FileTypeFlags, ByVal extensions As String())
            Me.Name = name
            Me.Flags = flags
            Me.Extensions = extensions
        End Sub

        Public Function Load(ByVal input As Stream) As Document
            Return OnLoad(input)
        End Function

        Public Sub Save(ByVal input As Document, ByVal output As Stream, ByVal token As SaveConfigToken, ByVal scratchSurface As Surface, ByVal callback As ProgressEventHandler)
            OnSave(input, output, token, scratchSurface, callback)
        End Sub

        Public Function CreateDefaultSaveConfigToken() As SaveConfigToken
            Return OnCreateDefaultSaveConfigToken()
        End Function

        ' A file type with no save options shows no control.
        Public Overridable Function CreateSaveConfigWidget() As SaveConfigWidget
            Return Nothing
        End Function

        Protected MustOverride Function OnLoad(ByVal input As Stream) As Document
        Protected MustOverride Sub OnSave(ByVal input As Document, ByVal output As Stream, ByVal token As SaveConfigToken, ByVal scratchSurface As Surface, ByVal callback As ProgressEventHandler)
        Protected MustOverride Function OnCreateDefaultSaveConfigToken() As SaveConfigToken
    End Class

    <Serializable()> _
    Public MustInherit Class SaveConfigToken
        Implements ICloneable

        Public MustOverride Function Clone() As Object Implements ICloneable.Clone

        Public Overridable Sub Validate()
        End Sub
    End Class

    ' The host sets Token before it shows the control and reads it back after OK.
    Public Class SaveConfigWidget
        Inherits System.Windows.Forms.UserControl

        Public Overridable Property Token As SaveConfigToken
    End Class

End Namespace
