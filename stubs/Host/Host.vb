' Stand-in for the PaintDotNet editor, which can't be had here: Host.exe INPUT OUTPUT finds the
' plug-ins' file types, opens INPUT and saves it to OUTPUT as the editor would.
Module Host

    ' The file types of every IFileTypeFactory in the DLLs in the host's folder, its plug-in folder.
    Private Function FindFileTypes() As List(Of FileType)
        ' Paint.NET looks for file type plug-ins in the FileTypes folder under its install folder.
        ' This stub instead loads every DLL beside Host.exe, so the plug-in DLL has to be copied
        ' there.
        Dim found As New List(Of FileType)
        For Each dll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            For Each type As Type In Reflection.Assembly.LoadFrom(dll).GetTypes()
                If GetType(IFileTypeFactory).IsAssignableFrom(type) AndAlso type.IsClass AndAlso Not type.IsAbstract Then
                    found.AddRange(CType(Activator.CreateInstance(type), IFileTypeFactory).GetFileTypeInstances())
                End If
            Next
        Next
        Return found
    End Function

    Private Function ForPath(ByVal fileTypes As List(Of FileType), ByVal path As String, ByVal flag As FileTypeFlags) As FileType
        Dim extension As String = IO.Path.GetExtension(path).ToLowerInvariant()
        Return fileTypes.FirstOrDefault(Function(t) t.Extensions.Contains(extension) AndAlso t.Flags.HasFlag(flag))
    End Function

    ' Shows the file type's save options with the default token, and gives back what is set after OK.
    Private Function AskToken(ByVal fileType As FileType) As SaveConfigToken
        Dim token As SaveConfigToken = fileType.CreateDefaultSaveConfigToken()
        Dim widget As SaveConfigWidget = fileType.CreateSaveConfigWidget()
        If widget Is Nothing Then Return token
        widget.Token = token
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Using dialog As New Form With {.Text = fileType.Name, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .AcceptButton = ok}
            Dim layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}
            layout.Controls.AddRange(New Control() {widget, ok})
            dialog.Controls.Add(layout)
            If dialog.ShowDialog() <> DialogResult.OK Then Throw New OperationCanceledException("Save cancelled.")
            Return widget.Token
        End Using
    End Function

    <STAThread>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: Host.exe INPUT OUTPUT")
            Return 2
        End If
        Try
            Dim fileTypes As List(Of FileType) = FindFileTypes()
            Dim doc As Document
            Dim opener As FileType = ForPath(fileTypes, args(0), FileTypeFlags.SupportsLoading)
            If opener Is Nothing Then
                Using image As Image = Image.FromFile(args(0))
                    doc = Document.FromImage(image)
                End Using
            Else
                Using input As Stream = File.OpenRead(args(0))
                    doc = opener.Load(input)
                End Using
            End If
            Dim saver As FileType = ForPath(fileTypes, args(1), FileTypeFlags.SupportsSaving)
            If saver Is Nothing Then
                Using ra As New RenderArgs(New Surface(doc.Size))
                    doc.Render(ra, True)
                    ra.Bitmap.Save(args(1), If(IO.Path.GetExtension(args(1)).ToLowerInvariant() = ".bmp", Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png))
                End Using
            Else
                Dim token As SaveConfigToken = AskToken(saver)
                Using output As Stream = File.Create(args(1))
                    saver.Save(doc, output, token, New Surface(doc.Size), Nothing)
                End Using
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
