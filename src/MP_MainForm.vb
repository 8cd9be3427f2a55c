' Runs a WinForms music player: paths from the open dialog or drag and drop are expanded, filtered
' by extension and appended to the parallel files list and playlist box. LoadAndPlay builds one
' AudioFileReader, VisualizerSampleProvider and WaveOutEvent chain at a time, and
' StopAndDisposeAudio tears that shared state down before each load and on remove, clear and
' close. The device's PlaybackStopped event is posted back to the UI thread, where it loops or
' advances through the playlist. A UI timer updates the time label and seek bar, then redraws a
' spectrum, stereo waveform and peak meter into a fresh bitmap.
Option Strict On
Option Explicit On

Imports NAudio.Dsp
Imports NAudio.Wave

Public Class MP_MainForm

    ''' <summary>
    ''' Nothing whenever no track is loaded; btnPlay_Click uses that to choose between loading an
    ''' entry and resuming this device.
    ''' </summary>
    Private outputDevice As WaveOutEvent
    Private reader As AudioFileReader
    ''' <summary>
    ''' Wraps reader and feeds outputDevice; the drawing code reads its peak, FFT and waveform
    ''' snapshots, and Nothing here makes each panel show its waiting text.
    ''' </summary>
    Private visualizer As VisualizerSampleProvider

    ''' <summary>
    ''' Path of the loaded entry, or empty when nothing is loaded; AddFilesToPlaylist auto-plays
    ''' only while it is empty, and GetCurrentPlaylistIndex looks it up to step next and previous.
    ''' </summary>
    Private currentFile As String = String.Empty
    ''' <summary>
    ''' Full paths kept index for index with playlist.Items, which hold only display text; every
    ''' add, remove and move changes both lists at the same index.
    ''' </summary>
    Private ReadOnly files As New List(Of String)()
    ''' <summary>
    ''' True from MouseDown to MouseUp on the seek bar, so the timer stops moving the thumb and the
    ''' label shows the dragged time.
    ''' </summary>
    Private isSeeking As Boolean = False

    ''' <summary>
    ''' Frames drawn since lastFpsTime; once a second has passed the count moves to currentFps and
    ''' restarts, so the shown FPS is the last full window.
    ''' </summary>
    Private fpsCounter As Integer = 0
    Private lastFpsTime As DateTime = DateTime.Now
    Private currentFps As Integer = 0

    Private Sub MP_MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Music Player Ver 0.4b"
        ' DrawVisualizer matches the selected item's text, and any text other than its two
        ' single-panel modes falls through to the combined layout.
        Me.cmbView.SelectedIndex = 2
        ' LoadAndPlay divides this by 100, so each new track starts at volume 0.7.
        Me.trackVolume.Value = 70
        Me.lblVolNum.Text = CStr(Me.trackVolume.Value)

        Me.openDialog.Filter = "メディアファイル|*.mp3;*.wav;*.wma;*.aac;*.m4a;*.flac;*.aiff;*.aif;*.mp4|すべてのファイル|*.*"
        Me.openDialog.Multiselect = True
        Me.openDialog.CheckFileExists = True
        Me.openDialog.FileName = String.Empty

        ' The form and the list share one handler pair, so files dropped anywhere on the window
        ' reach AddFilesToPlaylist.
        Me.AllowDrop = True
        Me.playlist.AllowDrop = True
        Me.playlist.SelectionMode = SelectionMode.One
        Me.playlist.HorizontalScrollbar = True
        AddHandler Me.playlist.DragEnter, AddressOf Playlist_DragEnter
        AddHandler Me.playlist.DragDrop, AddressOf Playlist_DragDrop
        AddHandler Me.DragEnter, AddressOf Playlist_DragEnter
        AddHandler Me.DragDrop, AddressOf Playlist_DragDrop
    End Sub

    Private Sub OpenFilesFromDialog(sender As Object, e As EventArgs)
        If Me.openDialog.ShowDialog(Me) = DialogResult.OK Then
            AddFilesToPlaylist(Me.openDialog.FileNames, False)
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both buttons, so Open and Add both append to the playlist rather than
    ''' replacing it.
    ''' </summary>
    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click, btnAdd.Click
        OpenFilesFromDialog(sender, e)
    End Sub

    ''' <summary>
    ''' Folders are expanded recursively and each existing file with a supported extension is
    ''' appended in input order; a path already in the list is added again. If anything was added
    ''' and nothing is loaded, the first new entry is selected and played. Example: with 3 entries
    ''' and nothing loaded, dropping a folder holding two mp3 files adds indexes 3 and 4 and starts
    ''' index 3.
    ''' </summary>
    Private Sub AddFilesToPlaylist(fileNames As IEnumerable(Of String), Optional playWhenIdle As Boolean = False)
        If fileNames Is Nothing Then Return

        Dim candidates As New List(Of String)()
        For Each rawPath In fileNames
            If String.IsNullOrWhiteSpace(rawPath) Then Continue For

            If IO.File.Exists(rawPath) Then
                candidates.Add(rawPath)
            ElseIf IO.Directory.Exists(rawPath) Then
                ' GetFiles fails as a whole when any subfolder cannot be read, so such a folder
                ' contributes no paths at all.
                Try
                    candidates.AddRange(IO.Directory.GetFiles(rawPath, "*.*", IO.SearchOption.AllDirectories))
                Catch
                End Try
            End If
        Next

        Dim firstAddedIndex As Integer = -1
        Dim addedCount As Integer = 0

        For Each path In candidates
            Try
                ' Checked again because the folder listings were taken earlier; the Try around
                ' each path keeps one bad entry from stopping the rest.
                If Not IO.File.Exists(path) Then Continue For
                If Not IsSupportedAudioFile(path) Then Continue For

                If firstAddedIndex < 0 Then
                    ' The new entry's index equals the count before it is added.
                    firstAddedIndex = Me.files.Count
                End If

                Me.files.Add(path)
                Me.playlist.Items.Add("♪ " & IO.Path.GetFileName(path))
                addedCount += 1
            Catch
            End Try
        Next

        If firstAddedIndex >= 0 AndAlso String.IsNullOrEmpty(Me.currentFile) Then
            Me.playlist.SelectedIndex = firstAddedIndex
            LoadAndPlay(Me.files(firstAddedIndex))
        End If
    End Sub

    ''' <summary>
    ''' Only the last extension counts, case-insensitively: song.MP3 passes and song.mp3.bak does
    ''' not. The set matches the media pattern of the dialog filter.
    ''' </summary>
    Private Function IsSupportedAudioFile(fileName As String) As Boolean
        Dim ext = IO.Path.GetExtension(fileName).ToLowerInvariant()
        Dim supported As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
          ".mp3", ".wav", ".wma", ".aac", ".m4a", ".flac", ".aiff", ".aif", ".mp4"
        }
        Return supported.Contains(ext)
    End Function

    ''' <summary>
    ''' Only file drops get the Copy effect; anything else gets None, and no DragDrop event follows.
    ''' </summary>
    Private Sub Playlist_DragEnter(sender As Object, e As DragEventArgs)
        If Not e.Data Is Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub Playlist_DragDrop(sender As Object, e As DragEventArgs)
        If Not e.Data Is Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' TryCast gives Nothing when the data is not a string array, and AddFilesToPlaylist
            ' returns at once on Nothing.
            Dim dropped = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            AddFilesToPlaylist(dropped, False)
        End If
    End Sub

    ''' <summary>
    ''' Without a device it loads the selected entry, or the first one if none is selected; with a
    ''' device it resumes, which after btnStop plays from the start because Stop keeps the device
    ''' and rewinds the reader.
    ''' </summary>
    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        If outputDevice Is Nothing Then
            If Me.playlist.SelectedIndex >= 0 Then
                LoadAndPlay(Me.files(Me.playlist.SelectedIndex))
            ElseIf Me.files.Count > 0 Then
                Me.playlist.SelectedIndex = 0
                LoadAndPlay(Me.files(0))
            End If
        Else
            outputDevice.Play()
        End If
    End Sub

    Private Sub btnPause_Click(sender As Object, e As EventArgs) Handles btnPause.Click
        If Not outputDevice Is Nothing Then
            outputDevice.Pause()
        End If
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        If Not outputDevice Is Nothing Then
            outputDevice.Stop()
        End If

        If Not reader Is Nothing Then
            ' Rewinding here also means the stopped-event check, which runs later through
            ' BeginInvoke, sees a position near 0 and neither loops nor advances.
            reader.Position = 0
        End If
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        PlayPreviousIfPossible()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        PlayNextIfPossible()
    End Sub

    Private Sub playlist_DoubleClick(sender As Object, e As EventArgs) Handles playlist.DoubleClick
        ' Guards against an empty list or a selection beyond files.
        If Me.playlist.SelectedIndex >= 0 AndAlso Me.playlist.SelectedIndex < Me.files.Count Then
            LoadAndPlay(Me.files(Me.playlist.SelectedIndex))
        End If
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Dim index As Integer = Me.playlist.SelectedIndex
        If index < 0 Then Return

        ' Compared by exact path string, so removing either copy of a duplicated path stops
        ' playback. Removing any other entry leaves it playing, and later steps find the loaded
        ' track by path, following the shifted indexes.
        Dim removingCurrent As Boolean = (Me.files(index) = Me.currentFile)

        Me.files.RemoveAt(index)
        Me.playlist.Items.RemoveAt(index)

        If removingCurrent Then
            StopAndDisposeAudio()
            Me.currentFile = String.Empty
            Me.lblFile.Text = "ファイル未選択"
        End If
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        StopAndDisposeAudio()
        Me.files.Clear()
        Me.playlist.Items.Clear()
        Me.currentFile = String.Empty
        Me.lblFile.Text = "ファイル未選択"
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        MovePlaylistItem(-1)
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        MovePlaylistItem(1)
    End Sub

    ''' <summary>
    ''' Moves the selected entry one step by removing it and reinserting it at the new index in both
    ''' lists, then reselecting it. Example: index 2 with delta -1 is removed and inserted at 1. No
    ''' selection, or a move past either end, does nothing; a playing entry keeps playing because it
    ''' is tracked by path.
    ''' </summary>
    Private Sub MovePlaylistItem(delta As Integer)
        Dim oldIndex As Integer = Me.playlist.SelectedIndex
        Dim newIndex As Integer = oldIndex + delta

        If oldIndex < 0 OrElse newIndex < 0 OrElse newIndex >= Me.files.Count Then Return

        Dim pathValue = Me.files(oldIndex)
        Dim listValue = Me.playlist.Items(oldIndex)

        Me.files.RemoveAt(oldIndex)
        Me.playlist.Items.RemoveAt(oldIndex)

        Me.files.Insert(newIndex, pathValue)
        Me.playlist.Items.Insert(newIndex, listValue)
        Me.playlist.SelectedIndex = newIndex
    End Sub

    Private Sub trackVolume_Scroll(sender As Object, e As EventArgs) Handles trackVolume.Scroll
        If Not reader Is Nothing Then
            ' Divides the bar value by 100, so 70 gives 0.7; with nothing loaded only the label
            ' changes and LoadAndPlay applies the value later.
            reader.Volume = trackVolume.Value / 100.0F
        End If
        Me.lblVolNum.Text = CStr(Me.trackVolume.Value)
    End Sub

    Private Sub trackSeek_MouseDown(sender As Object, e As MouseEventArgs) Handles trackSeek.MouseDown
        isSeeking = True
    End Sub

    Private Sub trackSeek_MouseUp(sender As Object, e As MouseEventArgs) Handles trackSeek.MouseUp
        ' Seeking before the flag clears lets the next tick place the thumb from the new position
        ' instead of snapping it back.
        SeekFromTrackBar()
        isSeeking = False
    End Sub

    Private Sub trackSeek_Scroll(sender As Object, e As EventArgs) Handles trackSeek.Scroll
        ' While dragging only the label follows the thumb; the audio position changes on MouseUp.
        If isSeeking Then
            UpdateTimeLabel()
        End If
    End Sub

    ''' <summary>
    ''' Tears down any previous chain, then builds reader, visualizer and device in that order,
    ''' since the device plays the visualizer that wraps the reader. It then records the file as
    ''' current, syncs the list selection by case-insensitive path match and starts playback.
    ''' </summary>
    Private Sub LoadAndPlay(fileName As String)
        Try
            StopAndDisposeAudio()

            reader = New AudioFileReader(fileName)
            reader.Volume = trackVolume.Value / 100.0F
            visualizer = New VisualizerSampleProvider(reader)

            outputDevice = New WaveOutEvent() With {.DesiredLatency = 80}
            ' StopAndDisposeAudio removes this handler before stopping the device, so only a
            ' device that ends on its own reaches OnPlaybackStopped.
            AddHandler outputDevice.PlaybackStopped, AddressOf OnPlaybackStopped
            outputDevice.Init(visualizer, False)

            Me.currentFile = fileName
            Me.lblFile.Text = IO.Path.GetFileName(fileName)

            Dim index As Integer = Me.files.FindIndex(Function(f) String.Equals(f, fileName, StringComparison.OrdinalIgnoreCase))
            ' Set only when different, so a selection the caller already made is left alone.
            If index >= 0 AndAlso Me.playlist.SelectedIndex <> index Then
                Me.playlist.SelectedIndex = index
            End If

            outputDevice.Play()
        Catch ex As Exception
            ' A failed load leaves nothing loaded, so Play opens the entry again instead of using a
            ' device that Init did not finish, and next and previous follow the failed entry.
            StopAndDisposeAudio()
            Me.currentFile = String.Empty
            Me.lblFile.Text = "ファイル未選択"
            MessageBox.Show(Me, "再生できませんでした。" & Environment.NewLine & ex.Message, "エラー",
      MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The event can be raised off the UI thread, so the decision is posted with BeginInvoke and
    ''' reads the form fields there. Playback counts as finished only when the reader is within 4096
    ''' of its Length. Example: Length 1,000,000 and Position 996,000 counts as the end; 500,000
    ''' does not.
    ''' </summary>
    Private Sub OnPlaybackStopped(sender As Object, e As StoppedEventArgs)
        ' BeginInvoke needs a live window handle, so a disposed form is skipped.
        If Me.IsDisposed Then Return

        Me.BeginInvoke(CType(
            Sub()
                Dim reachedEnd As Boolean =
                Not reader Is Nothing AndAlso reader.Position >= reader.Length - 4096

                If Not reachedEnd Then Return

                ' Looping rewinds and replays the same device; otherwise the next entry plays, and
                ' at the last entry nothing further happens.
                If chkLoop.Checked Then
                    reader.Position = 0
                    If Not outputDevice Is Nothing Then outputDevice.Play()
                Else
                    PlayNextIfPossible()
                End If
            End Sub, System.Action))
    End Sub

    ''' <summary>
    ''' Prefers the loaded file's position, found by case-insensitive path with the first match
    ''' winning, so next and previous follow the playing track even after the selection moves or the
    ''' list is reordered. Falls back to the list selection when nothing is loaded or the path is
    ''' not found.
    ''' </summary>
    Private Function GetCurrentPlaylistIndex() As Integer
        If Not String.IsNullOrEmpty(Me.currentFile) Then
            Dim currentIndex As Integer = Me.files.FindIndex(
      Function(f) String.Equals(f, Me.currentFile, StringComparison.OrdinalIgnoreCase))
            If currentIndex >= 0 Then Return currentIndex
        End If

        Return Me.playlist.SelectedIndex
    End Function

    Private Sub PlayNextIfPossible()
        Dim index As Integer = GetCurrentPlaylistIndex()

        ' With 5 entries, index 4 fails the index < 4 test, so the last entry does not advance.
        If index >= 0 AndAlso index < Me.files.Count - 1 Then
            Me.playlist.SelectedIndex = index + 1
            LoadAndPlay(Me.files(Me.playlist.SelectedIndex))
        End If
    End Sub

    Private Sub PlayPreviousIfPossible()
        Dim index As Integer = GetCurrentPlaylistIndex()

        ' At the first entry it rewinds the loaded track instead of loading; with nothing loaded
        ' it does nothing.
        If index > 0 Then
            Me.playlist.SelectedIndex = index - 1
            LoadAndPlay(Me.files(Me.playlist.SelectedIndex))
        ElseIf index = 0 AndAlso Not reader Is Nothing Then
            reader.Position = 0
        End If
    End Sub

    Private Sub SeekFromTrackBar()
        If Not reader Is Nothing Then
            If reader.TotalTime.TotalSeconds > 0 Then
                ' Integer division with / yields a Double here: thumb 250 of maximum 1000 on a 200
                ' second track seeks to 50 seconds.
                Dim ratio = trackSeek.Value / trackSeek.Maximum
                reader.CurrentTime = TimeSpan.FromSeconds(reader.TotalTime.TotalSeconds * ratio)
            End If
        End If
    End Sub

    Private Sub timerUi_Tick(sender As Object, e As EventArgs) Handles timerUi.Tick
        UpdateTimeLabel()
        DrawVisualizer()
    End Sub

    Private Sub UpdateTimeLabel()
        If reader Is Nothing Then
            lblTime.Text = "00:00 / 00:00"
            Return
        End If

        ' Example: 30 s into a 120 s track with Maximum 1000 puts the thumb at 250, clamped into
        ' 0..Maximum.
        If Not isSeeking AndAlso reader.TotalTime.TotalSeconds > 0 Then
            Dim ratio = reader.CurrentTime.TotalSeconds / reader.TotalTime.TotalSeconds
            trackSeek.Value = CInt(Math.Max(0, Math.Min(trackSeek.Maximum, ratio * trackSeek.Maximum)))
        End If

        Dim current As TimeSpan
        If isSeeking Then
            ' During a drag the time shown comes from the thumb, not from the reader, which has
            ' not moved yet.
            current = TimeSpan.FromSeconds(reader.TotalTime.TotalSeconds * trackSeek.Value / trackSeek.Maximum)
        Else
            current = reader.CurrentTime
        End If

        Dim total = reader.TotalTime
        lblTime.Text = FormatTime(current) & " / " & FormatTime(total)
    End Sub

    Private Function FormatTime(t As TimeSpan) As String
        ' Minutes are whole total minutes and do not wrap at 60, so 75 minutes 5 seconds prints
        ' 75:05.
        Return String.Format("{0:00}:{1:00}", CInt(Math.Floor(t.TotalMinutes)), t.Seconds)
    End Function

    ''' <summary>
    ''' Draws each frame into a new bitmap, assigns it to the canvas and disposes the previous one
    ''' only after the swap, so the control never holds a disposed image. Example for the combined
    ''' layout at height 300: the spectrum gets 165 rows, the waveform starts at 169 with 101 rows,
    ''' and the meter strip sits at 276 with 18 rows.
    ''' </summary>
    Private Sub DrawVisualizer()
        ' A Bitmap cannot be created with zero width or height, for example while the window is
        ' minimized.
        If canvas.Width <= 0 OrElse canvas.Height <= 0 Then Return

        Dim oldImage = canvas.Image
        Dim bmp As New Bitmap(canvas.Width, canvas.Height)

        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.Black)

            Dim viewMode As String = If(cmbView.SelectedItem Is Nothing, "両方", cmbView.SelectedItem.ToString())
            Dim peak As Single = If(visualizer Is Nothing, 0.0F, visualizer.GetPeak())

            If viewMode = "スペクトラム" Then
                DrawSpectrum(g, New Rectangle(0, 0, bmp.Width, bmp.Height - 30))
                DrawPeakMeter(g, New Rectangle(0, bmp.Height - 24, bmp.Width, 18), peak)
            ElseIf viewMode = "波形" Then
                DrawWaveform(g, New Rectangle(0, 0, bmp.Width, bmp.Height - 30))
                DrawPeakMeter(g, New Rectangle(0, bmp.Height - 24, bmp.Width, 18), peak)
            Else
                Dim specHeight As Integer = CInt((bmp.Height - 34) * 0.62)
                DrawSpectrum(g, New Rectangle(0, 0, bmp.Width, specHeight))
                DrawWaveform(g, New Rectangle(0, specHeight + 4, bmp.Width, bmp.Height - specHeight - 34))
                DrawPeakMeter(g, New Rectangle(0, bmp.Height - 24, bmp.Width, 18), peak)
            End If

            fpsCounter += 1
            If (DateTime.Now - lastFpsTime).TotalSeconds >= 1.0 Then
                currentFps = fpsCounter
                fpsCounter = 0
                lastFpsTime = DateTime.Now
            End If

            Using br As New SolidBrush(Color.FromArgb(220, Color.White))
                g.DrawString("FPS " & currentFps.ToString(), Me.Font, br, bmp.Width - 70, 6)
            End Using
        End Using

        canvas.Image = bmp

        If Not oldImage Is Nothing Then
            oldImage.Dispose()
        End If
    End Sub

    Private Sub DrawSpectrum(g As Graphics, rect As Rectangle)
        Using gridPen As New Pen(Color.FromArgb(90, Color.White))
            g.DrawRectangle(gridPen, rect.X + 40, rect.Y + 8, rect.Width - 50, rect.Height - 34)
        End Using

        Dim fft = If(visualizer Is Nothing, Array.Empty(Of Complex)(), visualizer.GetFftSnapshot())
        If fft.Length = 0 Then
            DrawCentered(g, "スペクトラム待機中", rect)
            Return
        End If

        ' Forward transform in place; the exponent is log2 of the snapshot length, so a 2048
        ' sample snapshot gives 11.
        FastFourierTransform.FFT(True, CInt(Math.Log(fft.Length, 2)), fft)

        Dim spectrumLeft As Integer = rect.X + 48
        Dim spectrumTop As Integer = rect.Y + 10
        Dim spectrumWidth As Integer = Math.Max(10, rect.Width - 64)
        Dim spectrumHeight As Integer = Math.Max(10, rect.Height - 40)
        ' One bar per 8 pixels, clamped to 32..96: a 500 pixel plot gives 62 bars.
        Dim barCount As Integer = Math.Min(96, Math.Max(32, spectrumWidth \ 8))
        Dim minDb As Double = -100.0
        Dim maxDb As Double = 0.0
        Dim maxFreq As Integer = Math.Min(20000, If(visualizer Is Nothing, 44100, visualizer.SampleRate) \ 2)
        Dim minFreq As Double = 20.0

        DrawDbGrid(g, spectrumLeft, spectrumTop, spectrumWidth, spectrumHeight)
        DrawHzLabels(g, spectrumLeft, spectrumTop, spectrumWidth, spectrumHeight, maxFreq)

        For i = 0 To barCount - 1
            Dim startRatio = i / barCount
            Dim endRatio = (i + 1) / barCount
            ' Bars are spaced logarithmically from 20 Hz to maxFreq: with maxFreq 20000 the middle
            ' bar starts at 20 × 1000^0.5, about 632 Hz.
            Dim startFreq = minFreq * Math.Pow(maxFreq / minFreq, startRatio)
            Dim endFreq = minFreq * Math.Pow(maxFreq / minFreq, endRatio)
            ' A bin index is freq × length / sample rate, so 632 Hz with 2048 points at 44100 Hz
            ' gives bin 29. Starting at 1 skips the DC bin, each bar covers at least two bins, and
            ' the end stays below half the length.
            Dim startBin = CInt(Math.Max(1, Math.Floor(startFreq * fft.Length / visualizer.SampleRate)))
            Dim endBin = Math.Min(CInt(Math.Max(startBin + 1, Math.Floor(endFreq * fft.Length / visualizer.SampleRate))), fft.Length \ 2 - 1)

            Dim peakMagnitude As Double = 0.0
            For fftIndex = startBin To endBin
                Dim magnitude = Math.Sqrt(fft(fftIndex).X * fft(fftIndex).X + fft(fftIndex).Y * fft(fftIndex).Y)
                If magnitude > peakMagnitude Then peakMagnitude = magnitude
            Next

            ' Each bar shows its loudest bin in decibels plus 32. Example: magnitude 0.01 gives
            ' -40 + 32 = -8 dB, and the 1e-6 floor gives -88 for silence.
            Dim db = 20.0 * Math.Log10(Math.Max(0.000001, peakMagnitude)) + 32.0
            db = Math.Max(minDb, Math.Min(maxDb, db))

            ' Maps -100..0 dB linearly to 0..full height, so -50 dB fills half the plot.
            Dim barHeight = CInt(((db - minDb) / (maxDb - minDb)) * spectrumHeight)
            Dim barX = spectrumLeft + CInt((i * spectrumWidth) / barCount)
            Dim barWidth = Math.Max(2, CInt(spectrumWidth / barCount) - 2)
            Dim barY = spectrumTop + spectrumHeight - barHeight

            Using rectBrush As New Drawing2D.LinearGradientBrush(
        New Rectangle(barX, spectrumTop, barWidth, spectrumHeight),
        Color.Lime, Color.OrangeRed, Drawing2D.LinearGradientMode.Vertical)
                g.FillRectangle(rectBrush, barX, barY, barWidth, barHeight)
            End Using
        Next
    End Sub

    Private Sub DrawDbGrid(g As Graphics, left As Integer, top As Integer, width As Integer, height As Integer)
        ' Uses the same 0 to -100 dB scale as the bars, so the -40 line sits 40% of the way down.
        Dim levels = New Integer() {0, -20, -40, -60, -80, -100}
        For Each lv In levels
            Dim y = top + CInt(((0 - lv) / 100.0) * height)
            Using gridPen As New Pen(Color.FromArgb(70, Color.White))
                g.DrawLine(gridPen, left, y, left + width, y)
            End Using
            Using label As New SolidBrush(Color.White)
                g.DrawString(lv.ToString() & "dB", Me.Font, label, 4, y - 8)
            End Using
        Next
    End Sub

    Private Sub DrawHzLabels(g As Graphics, left As Integer, top As Integer, width As Integer, height As Integer, maxFreq As Integer)
        Dim freqs = New Integer() {50, 100, 200, 500, 1000, 2000, 5000, 10000, 20000}
        For Each freq In freqs
            If freq > maxFreq Then Continue For
            ' Uses the bars' log mapping, ln(f/20) / ln(maxFreq/20): with maxFreq 20000, 1000 Hz
            ' lands at about 0.566 of the width.
            Dim x = left + CInt(Math.Log(freq / 20.0) / Math.Log(maxFreq / 20.0) * width)
            Using gridPen As New Pen(Color.FromArgb(55, Color.White))
                g.DrawLine(gridPen, x, top, x, top + height)
            End Using
            ' Integer division labels 1000 as 1k and 20000 as 20k.
            Dim text = If(freq >= 1000, (freq \ 1000).ToString() & "k", freq.ToString()) & "Hz"
            Using br As New SolidBrush(Color.White)
                g.DrawString(text, Me.Font, br, x - 15, top + height + 5)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Splits the area into two stacked channel boxes 8 pixels apart, each with a centre line and
    ''' nine ticks at eighths of the width. Either snapshot shorter than two samples shows waiting
    ''' text instead, which also keeps DrawWaveformChannel from scaling over a single sample.
    ''' </summary>
    Private Sub DrawWaveform(g As Graphics, rect As Rectangle)
        Dim left As Integer = rect.X + 48
        Dim top As Integer = rect.Y + 10
        Dim width As Integer = Math.Max(10, rect.Width - 64)
        Dim height As Integer = Math.Max(10, rect.Height - 26)
        Dim channelGap As Integer = 8
        Dim channelHeight As Integer = Math.Max(10, (height - channelGap) \ 2)
        Dim leftTop As Integer = top
        Dim rightTop As Integer = top + channelHeight + channelGap

        Using frame As New Pen(Color.FromArgb(90, Color.White))
            g.DrawRectangle(frame, left, leftTop, width, channelHeight)
            g.DrawRectangle(frame, left, rightTop, width, channelHeight)
            g.DrawLine(frame, left, leftTop + channelHeight \ 2, left + width, leftTop + channelHeight \ 2)
            g.DrawLine(frame, left, rightTop + channelHeight \ 2, left + width, rightTop + channelHeight \ 2)
        End Using

        For i = 0 To 8
            Dim positionX As Integer = left + CInt(i * width / 8.0)
            Using timePen As New Pen(Color.FromArgb(45, Color.White))
                g.DrawLine(timePen, positionX, leftTop, positionX, leftTop + channelHeight)
                g.DrawLine(timePen, positionX, rightTop, positionX, rightTop + channelHeight)
            End Using
        Next

        Using label As New SolidBrush(Color.White)
            g.DrawString("L", Me.Font, label, 18, leftTop + 2)
            g.DrawString("R", Me.Font, label, 18, rightTop + 2)
            g.DrawString("波形 / 時間軸", Me.Font, label, 4, top + height + 4)
            g.DrawString("-0.1s", Me.Font, label, left + width - 45, top + height + 4)
            g.DrawString("now", Me.Font, label, left + width - 26, leftTop + channelHeight \ 2 - 18)
        End Using

        Dim leftWave As Single() = If(visualizer Is Nothing, Array.Empty(Of Single)(), visualizer.GetWaveformSnapshotLeft())
        Dim rightWave As Single() = If(visualizer Is Nothing, Array.Empty(Of Single)(), visualizer.GetWaveformSnapshotRight())
        If leftWave.Length < 2 OrElse rightWave.Length < 2 Then
            DrawCentered(g, "波形待機中", rect)
            Return
        End If

        DrawWaveformChannel(g, leftWave, left, leftTop, width, channelHeight, Color.DeepSkyBlue)
        DrawWaveformChannel(g, rightWave, left, rightTop, width, channelHeight, Color.LightGreen)
    End Sub

    ''' <summary>
    ''' Picks the nearest sample per pixel: with 101 pixels and 2048 samples, x 50 maps to 1023.5,
    ''' which CInt rounds to even, giving 1024. Full scale reaches 45% of the box height from
    ''' centre. The RMS of the whole snapshot is drawn as a pair of lines about the centre; a
    ''' full-scale sine (RMS about 0.707) puts them about 0.32 of the height away.
    ''' </summary>
    Private Sub DrawWaveformChannel(g As Graphics, samples As Single(), left As Integer, top As Integer, width As Integer, height As Integer, waveColor As Color)
        Dim pts(width - 1) As PointF
        For x = 0 To width - 1
            Dim srcIndex = CInt((x / (width - 1)) * (samples.Length - 1))
            Dim v = Math.Max(-1.0F, Math.Min(1.0F, samples(srcIndex)))
            pts(x) = New PointF(left + x, top + height / 2.0F - v * height * 0.45F)
        Next

        Using wavePen As New Pen(waveColor, 2)
            g.DrawLines(wavePen, pts)
        End Using

        Dim rms As Double = 0
        For Each s In samples
            rms += s * s
        Next
        rms = Math.Sqrt(rms / samples.Length)

        Dim rmsTop = top + height / 2.0F - CSng(rms * height * 0.45F)
        Dim rmsBottom = top + height / 2.0F + CSng(rms * height * 0.45F)
        Using rmsPen As New Pen(Color.Yellow, 1.5F)
            g.DrawLine(rmsPen, left, rmsTop, left + width, rmsTop)
            g.DrawLine(rmsPen, left, rmsBottom, left + width, rmsBottom)
        End Using
        Using rmsText As New SolidBrush(Color.Yellow)
            g.DrawString("RMS", Me.Font, rmsText, left + 6, rmsTop - 18)
        End Using
    End Sub

    Private Sub DrawPeakMeter(g As Graphics, rect As Rectangle, peak As Single)
        Using backBrush As New SolidBrush(Color.FromArgb(35, Color.White))
            g.FillRectangle(backBrush, rect)
        End Using

        ' The fill is capped at the full strip but the text is not, so a peak of 1.2 fills the
        ' strip and reads PEAK 120%. The gradient spans the whole strip, so colour shows absolute
        ' level.
        Dim peakWidth = CInt(rect.Width * Math.Min(1.0F, peak))
        If peakWidth > 0 Then
            Using meterBrush As New Drawing2D.LinearGradientBrush(rect, Color.Lime, Color.Red, Drawing2D.LinearGradientMode.Horizontal)
                g.FillRectangle(meterBrush, rect.X, rect.Y, peakWidth, rect.Height)
            End Using
        End If

        Using peakText As New SolidBrush(Color.White)
            g.DrawString("PEAK " & CInt(peak * 100).ToString() & "%", Me.Font, peakText, rect.X + 6, rect.Y + 1)
        End Using
    End Sub

    Private Sub DrawCentered(g As Graphics, text As String, rect As Rectangle)
        Using gray As New SolidBrush(Color.Gray)
            Dim size = g.MeasureString(text, Me.Font)
            ' Centres the text by its measured size within rect.
            g.DrawString(text, Me.Font, gray, rect.X + (rect.Width - size.Width) / 2, rect.Y + (rect.Height - size.Height) / 2)
        End Using
    End Sub

    ''' <summary>
    ''' The handler comes off before Stop so tearing down never triggers auto-advance; the device is
    ''' disposed before the reader it pulls from. Each part is checked for Nothing, so a call with
    ''' nothing loaded does nothing.
    ''' </summary>
    Private Sub StopAndDisposeAudio()
        If Not outputDevice Is Nothing Then
            RemoveHandler outputDevice.PlaybackStopped, AddressOf OnPlaybackStopped
            outputDevice.Stop()
            outputDevice.Dispose()
            outputDevice = Nothing
        End If

        If Not reader Is Nothing Then
            reader.Dispose()
            reader = Nothing
        End If

        visualizer = Nothing
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        StopAndDisposeAudio()
        ' Releases the last frame bitmap, since DrawVisualizer disposes a frame only when it
        ' replaces it.
        If Not canvas.Image Is Nothing Then
            canvas.Image.Dispose()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
