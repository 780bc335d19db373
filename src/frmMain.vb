''' <summary>
''' Builds a small window in code, a label and a one-line rich text box, and keeps their text
''' between runs in Settings.txt beside the executable. Load restores the file through LoadSettings,
''' and FormClosing writes it back through SaveSettings. An exception from either is shown in a
''' message box instead of stopping the form.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend WithEvents lblText As New Label
    Friend WithEvents rtbText As New RichTextBox
    Private SettingsFile As String = IO.Path.Combine(Application.StartupPath, "Settings.txt")

    Public Sub New()
        lblText.AutoSize = True
        lblText.Location = New Drawing.Point(12, 15)
        lblText.Name = "lblText"
        lblText.Text = "Text:"
        ' One line only: the settings file keeps each value on a single line.
        rtbText.Multiline = False
        rtbText.Location = New Drawing.Point(60, 12)
        rtbText.Name = "rtbText"
        rtbText.Size = New Drawing.Size(300, 22)
        ClientSize = New Drawing.Size(372, 46)
        Controls.Add(rtbText)
        Controls.Add(lblText)
        Name = "frmMain"
        Text = "NoFoolingDecrypter"
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' LoadSettings throws when the file is missing, so on a first run loading is skipped
        ' without a message.
        If Not IO.File.Exists(SettingsFile) Then Exit Sub
        Try
            LoadSettings(Me, SettingsFile)
        Catch Ex As Exception
            MessageBox.Show(Ex.Message)
        End Try
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            SaveSettings(Me, SettingsFile)
        Catch Ex As Exception
            MessageBox.Show(Ex.Message)
        End Try
    End Sub
End Class
