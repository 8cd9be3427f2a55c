' The form is driven on the test's own thread, one test at a time, as the program runs it on one UI thread.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives MP_MainForm as a user would: shows it, lets its messages and timer run, raises the
''' events of its controls, and writes the short WAV files it plays.
''' </summary>
Friend Module FormDriver
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "MusicPlayerTests-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Caption and text of each message box shown during a test, which is closed as a user would.
    ''' </summary>
    Friend ReadOnly Boxes As New List(Of String)

    ''' <summary>
    ''' Shows a new main window, runs the test on it, and closes it as the user would. A message
    ''' box that the test leaves in Boxes fails it.
    ''' </summary>
    Sub WithForm(test As Action(Of MP_MainForm))
        Boxes.Clear()
        Dim form As New MP_MainForm()
        Using closer As New Timer() With {.Interval = 50}
            AddHandler closer.Tick, Sub() CloseBoxes(form)
            closer.Start()
            form.Show()
            Try
                Application.DoEvents()
                test(form)
                Assert.Empty(Boxes)
            Finally
                If Not form.IsDisposed Then form.Close()
            End Try
        End Using
    End Sub

    Private Sub CloseBoxes(main As Form)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot main).ToArray()
            ' Mono draws a message box as a form that keeps its text in this field.
            Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box)
            Boxes.Add(box.Text & ": " & CStr(text))
            box.Close()
        Next
    End Sub

    Sub Pump(milliseconds As Integer)
        WaitFor(Function() False, milliseconds)
    End Sub

    ''' <summary>
    ''' Lets the form run until the condition holds; False when it does not within the time.
    ''' </summary>
    Function WaitFor(condition As Func(Of Boolean), Optional milliseconds As Integer = 5000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes a stereo 16-bit WAV holding a 440 Hz sine of amplitude 0.5.
    ''' </summary>
    Function MakeWav(relativePath As String, seconds As Double) As String
        Dim path = TestPath(relativePath)
        Using writer As New WaveFileWriter(path, New WaveFormat(44100, 16, 2))
            For i = 0 To CInt(44100 * seconds) - 1
                Dim value = CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / 44100))
                writer.WriteSamples({value, value}, 0, 2)
            Next
        End Using
        Return path
    End Function

    Function MakeFile(relativePath As String, text As String) As String
        Dim path = TestPath(relativePath)
        IO.File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>
    ''' The path of a file in this run's temp folder, its folder created.
    ''' </summary>
    Private Function TestPath(relativePath As String) As String
        Dim path = IO.Path.Combine(Folder, relativePath)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Return path
    End Function

    ''' <summary>
    ''' Drops files or folders onto a control, as a file manager does.
    ''' </summary>
    Sub Drop(target As Control, ParamArray paths As String())
        Dim data As New DataObject(DataFormats.FileDrop, paths)
        Raise(target, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>
    ''' Raises a control's event through its protected On... method, as a user's action does.
    ''' </summary>
    Sub Raise(target As Control, method As String, args As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {args})
    End Sub

    Function Field(Of T)(form As MP_MainForm, name As String) As T
        Return CType(GetType(MP_MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    Function Items(form As MP_MainForm) As String()
        Return form.playlist.Items.Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' Seconds played of the loaded track; -1 when none is loaded.
    ''' </summary>
    Function Played(form As MP_MainForm) As Double
        Dim reader = Field(Of AudioFileReader)(form, "reader")
        Return If(reader Is Nothing, -1, reader.CurrentTime.TotalSeconds)
    End Function

    ''' <summary>
    ''' Counts the pixels of the canvas, as the user sees it now, that pass the test, in the rows
    ''' from top up to bottom.
    ''' </summary>
    Function CountPixels(form As MP_MainForm, top As Integer, bottom As Integer, test As Func(Of Color, Boolean)) As Integer
        Dim count = 0
        Using image As New Bitmap(form.canvas.Image)
            For y = top To bottom - 1
                For x = 0 To image.Width - 1
                    If test(image.GetPixel(x, y)) Then count += 1
                Next
            Next
        End Using
        Return count
    End Function
End Module
