Imports System.Reflection
Imports System.Threading
Imports Project1

''' <summary>
''' Opens SearchForm as the program does, in a working folder that plays Jw_cad's part, and
''' answers the program's modal message boxes, noting their texts.
''' </summary>
Friend Class FormDriver
    ''' <summary>
    ''' Each driver gets its own folder, because the Guid in "N" format is 32 hex digits with no
    ''' dashes, so tests never share history files or output.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "jms-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Holds the text of each modal dialog in the order the timer answered it.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Every modal dialog is closed with this result, so a test sets it before calling Run.
    ''' </summary>
    Public Answer As DialogResult = DialogResult.OK

    ''' <summary>
    ''' The given lines are written after the fixed header of jwc_temp.txt.
    ''' </summary>
    Public Sub New(ParamArray dataLines As String())
        Directory.CreateDirectory(Folder)
        ' These two lines become the ComboBox1 history, as StartFillsTheFormFromBothHistoryFiles
        ' expects.
        File.WriteAllText(Path.Combine(Folder, "jms.dat"), "ABC" & vbCrLf & "XYZ" & vbCrLf)
        ' Holds the distance, then the three check box flags (1 = checked), then the ComboBox2
        ' history.
        File.WriteAllText(Path.Combine(Folder, "jms_2.dat"), "10" & vbCrLf & "1" & vbCrLf & "0" & vbCrLf & "0" & vbCrLf & "DEF" & vbCrLf)
        ' Group 0 is drawn at scale 100 and group 1 at scale 50; the header group is 0.
        Dim header As String() = {"hs 100 50 100 100 100 100 100 100 100 100 100 100 100 100 100 100", "lg0", "hp1 0 0 12 34", "#"}
        ' Each header and data line ends with CRLF, the last one included.
        File.WriteAllText(Path.Combine(Folder, "jwc_temp.txt"), String.Join(vbCrLf, header.Concat(dataLines)) & vbCrLf)
    End Sub

    ''' <summary>Opens the form, lets the test set it up, then presses the given button.</summary>
    Public Sub Run(prepare As Action(Of SearchForm), Optional press As Func(Of SearchForm, Button) = Nothing)
        Dim failure As Exception = Nothing
        ' WinForms needs an STA thread with its own message loop. Exceptions are caught inside the
        ' thread and rethrown after Join, because an exception left unhandled on a worker thread
        ' would not fail the test.
        Dim worker As New Thread(
            Sub()
                Try
                    ' The form's files are named without a folder, so relative names must resolve
                    ' into Folder.
                    Directory.SetCurrentDirectory(Folder)
                    Dim form As New SearchForm()
                    ' A Forms timer ticks on this thread's message loop. A modal message box pumps
                    ' that loop, so AnswerDialogs runs while PerformClick is blocked inside the
                    ' box.
                    Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
                    AddHandler timer.Tick, Sub() AnswerDialogs(form)
                    timer.Start()
                    form.Show()
                    ' Show has already run the form's Load, so prepare sees the values loaded from
                    ' the files and can override them.
                    prepare(form)
                    If press Is Nothing Then press = Function(f) f.Command1
                    press(form).PerformClick()
                    ' The timer is stopped before Dispose so no tick reaches a disposed form.
                    timer.Stop()
                    form.Dispose()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        worker.Join()
        If failure IsNot Nothing Then Throw New Exception("the form failed", failure)
    End Sub

    Private Sub AnswerDialogs(form As SearchForm)
        ' The list is copied first, because closing a dialog changes OpenForms during the loop.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If dialog IsNot form AndAlso dialog.Modal Then
                ' Every modal dialog other than the form is expected to carry a private instance
                ' field named msgbox_text.
                Dim textField As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messages.Add(CStr(textField.GetValue(dialog)))
                ' Setting DialogResult on a modal form closes it and becomes the value its
                ' ShowDialog returns.
                dialog.DialogResult = Answer
            End If
        Next
    End Sub

    Public Function ReadFile(name As String) As String
        Dim fileName As String = Path.Combine(Folder, name)
        ' Nothing marks a file the program never wrote, which the tests assert with Assert.Null.
        If Not File.Exists(fileName) Then Return Nothing
        Return File.ReadAllText(fileName)
    End Function
End Class
