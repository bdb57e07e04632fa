Namespace TEX

    ''' <summary>
    ''' The save options the editor shows when a picture is saved as .tex: one control for each
    ''' value that TEXSaveConfigToken carries.
    ''' </summary>
    Public Class TexSaveConfigWidget
        Inherits PaintDotNet.SaveConfigWidget

        ' The image types in the order that imageType lists them.
        Private ReadOnly saveTypes As TEXSaveConfigToken.TEXSaveType() = {TEXSaveConfigToken.TEXSaveType.bits32, TEXSaveConfigToken.TEXSaveType.bits24, TEXSaveConfigToken.TEXSaveType.bits8}
        Private ReadOnly imageType As New ComboBox With {.Name = "imageType", .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly flags As New NumericUpDown With {.Name = "flags", .Minimum = Integer.MinValue, .Maximum = Integer.MaxValue}
        Private ReadOnly mipmaps As New NumericUpDown With {.Name = "mipmaps", .Minimum = Integer.MinValue, .Maximum = Integer.MaxValue}

        Public Sub New()
            imageType.Items.AddRange(New Object() {"32-bit", "24-bit", "8-bit palette"})
            Dim layout As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True}
            layout.Controls.Add(New Label With {.Text = "Image type", .AutoSize = True})
            layout.Controls.Add(imageType)
            layout.Controls.Add(New Label With {.Text = "Flags", .AutoSize = True})
            layout.Controls.Add(flags)
            layout.Controls.Add(New Label With {.Text = "Mipmaps", .AutoSize = True})
            layout.Controls.Add(mipmaps)
            Controls.Add(layout)
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
        End Sub

        Public Overrides Property Token As PaintDotNet.SaveConfigToken
            Get
                ' Text, not Value: under Mono, Value misses the first edit that the user types.
                Return New TEXSaveConfigToken(saveTypes(imageType.SelectedIndex), CInt(flags.Text), CInt(mipmaps.Text))
            End Get
            Set(ByVal value As PaintDotNet.SaveConfigToken)
                Dim texToken As TEXSaveConfigToken = CType(value, TEXSaveConfigToken)
                imageType.SelectedIndex = Array.IndexOf(saveTypes, texToken.ImageType)
                flags.Value = texToken.Flags
                mipmaps.Value = texToken.Mipmaps
            End Set
        End Property
    End Class

End Namespace
