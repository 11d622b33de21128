' Hosts VBUCTemplate on a form: Program [picture file] [scaling].
Module Program

    <STAThread()>
    Sub Main(ByVal args As String())
        Dim form As New Form With {.Text = "VBUCTemplate", .ClientSize = New Size(640, 480)}
        Dim viewer As New VBUCTemplate With {.Dock = DockStyle.Fill}
        form.Controls.Add(viewer)

        ' A missing file falls back to the open dialog.
        If args.Length > 0 Then viewer.LoadFile(args(0)) Else viewer.LoadFile()
        ' Invariant culture parses 1.5 the same in any locale; Scaling then clamps it.
        If args.Length > 1 Then viewer.Scaling = Double.Parse(args(1), CultureInfo.InvariantCulture)

        Application.Run(form)
    End Sub

End Module
