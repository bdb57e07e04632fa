''' <summary>
''' Checks that the save options control shows the default token as 32-bit with flags and mipmaps at
''' 0, and that values typed into it reach the saved file. The token read back is passed to the TEX
''' save, and the header and length are checked.
''' </summary>
Public Class TexSaveConfigWidgetTests

    <Fact>
    Public Sub ShowsTheTokenAndGivesBackWhatIsSet()
        Dim fileType As FileType = TEXFileTypeTests.TexType()
        Using widget As SaveConfigWidget = fileType.CreateSaveConfigWidget()
            widget.Token = fileType.CreateDefaultSaveConfigToken()
            Dim imageType As ComboBox = CType(widget.Controls.Find("imageType", True).Single(), ComboBox)
            Dim flags As NumericUpDown = CType(widget.Controls.Find("flags", True).Single(), NumericUpDown)
            Dim mipmaps As NumericUpDown = CType(widget.Controls.Find("mipmaps", True).Single(), NumericUpDown)
            Assert.Equal("32-bit", imageType.SelectedItem)
            Assert.Equal(0D, flags.Value)
            Assert.Equal(0D, mipmaps.Value)

            imageType.SelectedItem = "24-bit"
            ' Text is set rather than Value, as a user's typing would be, which is what the Token
            ' getter reads.
            flags.Text = "5"
            mipmaps.Text = "2"
            Dim bytes As Byte() = TEXFileTypeTests.Save(TEXFileTypeTests.Picture(8, 4), widget.Token)
            ' Offsets 4 and 6 hold the type and the mip count: 17 for 24-bit and the 2 that was
            ' typed in.
            Assert.Equal(New Short() {17, 2}, {BitConverter.ToInt16(bytes, 4), BitConverter.ToInt16(bytes, 6)})
            Assert.Equal(5, BitConverter.ToInt32(bytes, 10))
            Assert.Equal(14 + (8 * 4 + 4 * 2 + 2 * 1) * 3, bytes.Length)
        End Using
    End Sub

End Class
