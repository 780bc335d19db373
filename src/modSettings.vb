''' <summary>
''' Saves the text of RichTextBox and Label controls anywhere under a control tree to a text file,
''' and later restores it by control name. SaveSettings and LoadSettings open the file into the
''' shared FileNo, walk the tree into myHashes, then write or read name/value line pairs and close
''' the file. LoadControls depends on BuildHashTable having run first, since it finds each control
''' only through myHashes. A read or write error closes the file and is raised again as a new
''' exception with the same message.
''' </summary>
Module modSettings
    ''' <summary>
    ''' File number shared by every helper below; -1 means no file is open, which is also what FOpen
    ''' returns on failure.
    ''' </summary>
    Private FileNo As Integer = -1
    Dim myHashes As Hashtable

    Public Sub BuildHashTable(ByVal myControl As Control, Optional ByVal isInit As Boolean = True)
        ' Only the outermost call clears the table, so names from an earlier tree don't linger;
        ' recursive calls pass False and add to the same table.
        If isInit Then
            If myHashes Is Nothing Then
                myHashes = New Hashtable(myControl.Controls.Count)
            End If
            myHashes.Clear()
        End If

        If myControl Is Nothing Then Exit Sub
        If myControl.Controls Is Nothing Then Exit Sub

        If myControl.Controls.Count > 0 Then
            Dim i As Integer
            For i = 0 To myControl.Controls.Count - 1
                ' A name that repeats, such as the empty name of unnamed controls, keeps the last
                ' control, which is the one whose value SaveControls writes last.
                myHashes(myControl.Controls.Item(i).Name) = myControl.Controls(i)
                BuildHashTable(myControl.Controls(i), False)

            Next
        End If
    End Sub

    ''' <summary>
    ''' An empty value leaves the control unchanged. GetType.ToString matches exact type names, so
    ''' subclasses of RichTextBox or Label are skipped, and any error while setting Text is ignored.
    ''' </summary>
    Public Sub SetProperty(ByVal myObject As Object, ByVal Prop As String)
        If myObject Is Nothing Then Exit Sub
        Try
            Select Case Prop
                Case ""
                Case Else
                    Select Case myObject.GetType.ToString
                        Case "System.Windows.Forms.RichTextBox"
                            myObject.Text = Prop
                        Case "System.Windows.Forms.Label"
                            myObject.Text = Prop
                    End Select
            End Select
        Catch Ex As Exception
        End Try

    End Sub

    Public Sub LoadControls(ByVal me1 As Control)
        Dim myName As String
        Dim myProp As String
        Dim myControl As Control
        ' A name with no entry in myHashes yields Nothing, which SetProperty ignores, so that
        ' value line is read and dropped.
        Do While Not EOF(FileNo)
            Try
                myName = LInput(FileNo)
                myControl = myHashes(myName)
                ' %25 is decoded last: literal text "%0A" is saved as "%250A", which holds no
                ' "%0A" to decode, then "%25" becomes "%", giving back "%0A".
                myProp = LInput(FileNo).Replace("%0D", vbCr).Replace("%0A", vbLf).Replace("%25", "%")
                SetProperty(myControl, myProp)
            Catch Ex As Exception
                ' Frees the file number before the error leaves, since LoadSettings' FClose is
                ' then skipped.
                FClose(FileNo)
                Throw New Exception(Ex.Message)
            End Try
        Loop
    End Sub

    Public Sub SaveControls(ByVal me1 As Control)
        Dim Ctl As Object
        If me1 Is Nothing Then Exit Sub
        If me1.Controls Is Nothing Then Exit Sub

        If me1.Controls.Count > 0 Then
            Dim i As Integer
            For i = 0 To me1.Controls.Count - 1
                Ctl = me1.Controls.Item(i)
                Try
                    Select Case Ctl.GetType.ToString
                        Case "System.Windows.Forms.RichTextBox"
                            RSet(Ctl.name, Ctl.text)
                        Case "System.Windows.Forms.Label"
                            RSet(Ctl.name, Ctl.text)
                    End Select
                Catch Ex As Exception
                    ' A failed write must not pass for a saved file; close it, as LoadControls does.
                    FClose(FileNo)
                    Throw New Exception(Ex.Message)
                End Try
                ' Each control is written before its children, so the file lists the tree
                ' parent-first.
                SaveControls(me1.Controls(i))
            Next
        End If
    End Sub

    Public Sub SaveSettings(ByVal Cntl As Control, ByVal File As String)
        ' Output mode creates the file or empties an existing one.
        FileNo = FOpen(File, OpenMode.Output)
        If FileNo = -1 Then
            Throw New Exception("File - " & File & " cannot be opened for writing!")
        End If
        BuildHashTable(Cntl)
        SaveControls(Cntl)
        FClose(FileNo)
    End Sub

    Public Sub LoadSettings(ByVal Cntl As Control, ByVal File As String)
        FileNo = FOpen(File, OpenMode.Input)
        If FileNo = -1 Then
            Throw New Exception("File - " & File & " cannot be opened for reading!")
        End If
        BuildHashTable(Cntl)

        LoadControls(Cntl)
        FClose(FileNo)
    End Sub

    Private Sub RSet(ByVal Key As String, ByVal Value As String)
        ' Each key and each value takes one line, in the order LoadControls reads them back; line
        ' breaks in a value are written as %0D and %0A, and % as %25.
        Print(FileNo, Key & vbCrLf)
        Print(FileNo, Value.Replace("%", "%25").Replace(vbCr, "%0D").Replace(vbLf, "%0A") & vbCrLf)
    End Sub

    Function FOpen(ByVal [File] As String, Optional ByVal Mode As OpenMode = OpenMode.Input) As Integer
        ' FreeFile gives the next unused file number; if opening fails that number is closed again
        ' and -1 is returned.
        Dim FileNo As Integer = FreeFile()
        Try
            FileOpen(FileNo, [File], Mode, OpenAccess.Default, OpenShare.Default, -1)
        Catch Ex As Exception
            Try
                FileClose(FileNo)
            Catch Ex1 As Exception
                'For safety
            End Try
            FileNo = -1
        End Try
        Return FileNo
    End Function

    ''' <summary>
    ''' Returns 0 on success and -1 if closing fails.
    ''' </summary>
    Function FClose(ByVal FILE As Integer) As Integer
        Try
            FileClose(FILE)
        Catch Ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The original read error is replaced by an exception carrying only STR.
    ''' </summary>
    Function LInput(ByVal FILE As Integer, Optional ByVal STR As String = "Error - Cannot read another line from file ") As String
        Try
            Return LineInput(FILE)
        Catch Ex As Exception
            Throw New Exception(STR)
        End Try
    End Function

End Module
