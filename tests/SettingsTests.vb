''' <summary>
''' Xunit facts that pin down how SaveSettings and LoadSettings behave. The file holds a control
''' name and its text on alternating lines, for rich text boxes and labels, including those inside
''' containers. Failures surface as plain exceptions with fixed messages.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SaveAndLoadFollowTheRules()
        Dim File As String = IO.Path.GetTempFileName()
        Dim frm As New Form
        Dim pnl As New Panel With {.Name = "pnl"}
        Dim rtb As New RichTextBox With {.Name = "rtb", .Text = "secret"}
        Dim lbl As New Label With {.Name = "lbl", .Text = "caption"}
        pnl.Controls.Add(rtb)
        pnl.Controls.Add(lbl)
        frm.Controls.Add(pnl)
        frm.Controls.Add(New TextBox With {.Name = "txt", .Text = "skipped"})
        ' Controls made at run time often have no name, so names repeat.
        frm.Controls.Add(New Panel)
        frm.Controls.Add(New Panel)

        SaveSettings(frm, File)
        ' Only the nested rich text box and label are written, in the order they were added; the
        ' text box and the unnamed panels give no lines.
        Assert.Equal({"rtb", "secret", "lbl", "caption"}, IO.File.ReadAllLines(File))

        ' The unknown pair is skipped, and the empty value leaves the rich text box at secret.
        IO.File.WriteAllLines(File, {"unknown", "x", "rtb", "", "lbl", "new caption"})
        LoadSettings(frm, File)
        Assert.Equal("secret", rtb.Text)
        Assert.Equal("new caption", lbl.Text)

        ' Whatever keeps this value on one line must also keep the literal %0A apart from a real
        ' line break.
        rtb.Text = "two" & vbLf & "lines, 100%0A"
        SaveSettings(frm, File)
        rtb.Text = "other"
        LoadSettings(frm, File)
        Assert.Equal("two" & vbLf & "lines, 100%0A", rtb.Text)
        IO.File.Delete(File)
    End Sub

    <Fact>
    Public Sub ErrorsAreReported()
        Dim frm As New Form
        Dim Missing As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim Ex As Exception = Assert.Throws(Of Exception)(Sub() LoadSettings(frm, Missing))
        Assert.Equal("File - " & Missing & " cannot be opened for reading!", Ex.Message)
        Ex = Assert.Throws(Of Exception)(Sub() SaveSettings(frm, IO.Path.Combine(Missing, "Settings.txt")))
        Assert.EndsWith(" cannot be opened for writing!", Ex.Message)

        Dim File As String = IO.Path.GetTempFileName()
        frm.Controls.Add(New Label With {.Name = "lbl"})
        ' A name with no value line after it triggers the read error.
        IO.File.WriteAllLines(File, {"lbl"})
        Ex = Assert.Throws(Of Exception)(Sub() LoadSettings(frm, File))
        Assert.Equal("Error - Cannot read another line from file ", Ex.Message)
        ' The file was closed, so it can be opened again.
        SaveSettings(frm, File)
        IO.File.Delete(File)
    End Sub

    <Fact>
    Public Sub MainWindowTextComesBack()
        Dim File As String = IO.Path.GetTempFileName()
        ' The form is never shown, so Load doesn't run and only the explicit LoadSettings call
        ' fills the new instance.
        Dim frm As New frmMain
        frm.rtbText.Text = "typed"
        frm.lblText.Text = "Caption:"
        SaveSettings(frm, File)

        frm = New frmMain
        LoadSettings(frm, File)
        Assert.Equal("typed", frm.rtbText.Text)
        Assert.Equal("Caption:", frm.lblText.Text)
        IO.File.Delete(File)
    End Sub
End Class
