''' <summary>
''' One test for each job of the main window (shared/JOBS.md), through the form as the program
''' starts it, with the rules each job rests on.
''' </summary>
Public Class MainFormTests

    <Fact>
    Public Sub StartShowsTitleViewVolumeAndWaitingTexts()
        WithForm(
            Sub(form)
                Assert.Equal("Music Player Ver 0.4b", form.Text)
                Assert.Equal("両方", form.cmbView.SelectedItem)
                Assert.Equal(70, form.trackVolume.Value)
                Assert.Equal("70", form.lblVolNum.Text)
                Assert.Equal("ファイル未選択", form.lblFile.Text)
                ' The canvas has no image at first, so WaitFor keeps pumping messages until the
                ' form has set one; CountPixels and the time label both need it.
                Assert.True(WaitFor(Function() form.canvas.Image IsNot Nothing))
                Assert.Equal("00:00 / 00:00", form.lblTime.Text)
                ' The waiting texts are drawn in gray.
                Assert.True(CountPixels(form, 0, form.canvas.Height, Function(c) c.ToArgb() = Color.Gray.ToArgb()) > 0)
            End Sub)
    End Sub

    <Fact>
    Public Sub DialogFilesAreAppendedAndTheFirstPlaysOnlyWhenNothingIsLoaded()
        WithForm(
            Sub(form)
                Assert.True(form.openDialog.Multiselect)
                Assert.Contains("*.wav", form.openDialog.Filter)
                ' What the dialog's OK hands on: its FileNames, to the same method as a drop.
                Dim add = GetType(MP_MainForm).GetMethod("AddFilesToPlaylist", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' With nothing loaded yet, the first of the added files is selected and loaded, so
                ' a.wav takes index 0 and the label.
                add.Invoke(form, {New String() {MakeWav("a.wav", 1), MakeWav("b.wav", 1)}, False})
                Assert.Equal({"♪ a.wav", "♪ b.wav"}, Items(form))
                Assert.Equal(0, form.playlist.SelectedIndex)
                Assert.Equal("a.wav", form.lblFile.Text)
                ' A second batch arrives while a.wav is loaded, so it is only appended: c.wav
                ' lands at index 2, and neither the selection nor the label changes.
                add.Invoke(form, {New String() {MakeWav("c.wav", 1)}, False})
                Assert.Equal("♪ c.wav", form.playlist.Items(2))
                Assert.Equal(0, form.playlist.SelectedIndex)
                Assert.Equal("a.wav", form.lblFile.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub DropAddsSupportedFilesAndSearchesFoldersRecursively()
        WithForm(
            Sub(form)
                ' The drag carries an empty file list and allows Copy, so the assertion checks
                ' that the playlist accepts a file drag before any files are known.
                Dim enter As New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
                Raise(form.playlist, "OnDragEnter", enter)
                Assert.Equal(DragDropEffects.Copy, enter.Effect)

                Dim one = MakeWav("drop/one.wav", 1)
                MakeWav("drop/album/disc/two.wav", 1)
                MakeFile("drop/album/notes.txt", "not audio")
                ' The drop mixes a file, a folder whose only audio lies two levels down beside a
                ' text file, and a path that does not exist; only the two WAVs may reach the list,
                ' in that order.
                Drop(form.playlist, one, IO.Path.Combine(IO.Path.GetDirectoryName(one), "album"),
                     IO.Path.Combine(IO.Path.GetDirectoryName(one), "missing.wav"))
                Assert.Equal({"♪ one.wav", "♪ two.wav"}, Items(form))
                Assert.Equal("one.wav", form.lblFile.Text)
                ' Dropping onto an idle player loads and starts the first new entry, so its
                ' position must begin to move.
                Assert.True(WaitFor(Function() Played(form) > 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub PlayStartsTheFirstEntryOrTheSelectedOneWhenNothingIsLoaded()
        WithForm(
            Sub(form)
                ' The drop loads a.wav at index 0, so the Remove that follows takes the playing
                ' entry and leaves b, c and d.
                Drop(form, MakeWav("a.wav", 1), MakeWav("b.wav", 1), MakeWav("c.wav", 1), MakeWav("d.wav", 1))
                form.btnRemove.PerformClick()
                form.playlist.SelectedIndex = -1
                ' With no selection and nothing loaded, Play takes the first entry, b.wav, and
                ' selects it.
                form.btnPlay.PerformClick()
                Assert.Equal("b.wav", form.lblFile.Text)
                Assert.Equal(0, form.playlist.SelectedIndex)
                ' This Remove takes b.wav, which is selected and playing; with c and d left,
                ' selecting index 1 makes Play load d.wav rather than the first entry.
                form.btnRemove.PerformClick()
                form.playlist.SelectedIndex = 1
                form.btnPlay.PerformClick()
                Assert.Equal("d.wav", form.lblFile.Text)
                Assert.True(WaitFor(Function() Played(form) > 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub PauseHoldsThePositionAndPlayResumes()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2))
                Assert.True(WaitFor(Function() Played(form) > 0.2))
                form.btnPause.PerformClick()
                ' The position is read once, just after Pause returns; the equality 300 ms later
                ' fails if any sample is read while paused.
                Dim held = Played(form)
                Pump(300)
                Assert.Equal(held, Played(form))
                form.btnPlay.PerformClick()
                Assert.True(WaitFor(Function() Played(form) > held))
            End Sub)
    End Sub

    <Fact>
    Public Sub StopRewindsSoPlayStartsAgainFromTheBeginning()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2))
                Assert.True(WaitFor(Function() Played(form) > 0.3))
                ' After Stop the reader stays loaded at zero and the label keeps the file name;
                ' Played would give -1 if the reader had been released.
                form.btnStop.PerformClick()
                Pump(300)
                Assert.Equal(0, Played(form))
                Assert.Equal("a.wav", form.lblFile.Text)
                form.btnPlay.PerformClick()
                Assert.True(WaitFor(Function() Played(form) > 0))
                ' Staying under 0.3 s, the point reached before Stop, shows that the second Play
                ' began from the start rather than resuming.
                Assert.True(Played(form) < 0.3)
            End Sub)
    End Sub

    <Fact>
    Public Sub PreviousAndNextFollowThePlayingTrack()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2), MakeWav("b.wav", 2), MakeWav("c.wav", 2))
                form.btnNext.PerformClick()
                Assert.Equal("b.wav", form.lblFile.Text)
                ' Next goes on from the track being heard, not from the selection.
                form.playlist.SelectedIndex = 0
                form.btnNext.PerformClick()
                Assert.Equal("c.wav", form.lblFile.Text)
                Assert.True(WaitFor(Function() Played(form) > 0.3))
                ' At the last entry Next leaves c.wav playing and does not rewind it, so the
                ' position stays past 0.3 s.
                form.btnNext.PerformClick()
                Assert.Equal("c.wav", form.lblFile.Text)
                Assert.True(Played(form) > 0.3)
                ' Two steps back from c.wav reach a.wav.
                form.btnPrev.PerformClick()
                form.btnPrev.PerformClick()
                Assert.Equal("a.wav", form.lblFile.Text)
                Assert.True(WaitFor(Function() Played(form) > 0.3))
                ' At the first entry Prev keeps a.wav, but the position falls under 0.3 s, so the
                ' track starts over.
                form.btnPrev.PerformClick()
                Assert.Equal("a.wav", form.lblFile.Text)
                Assert.True(Played(form) < 0.3)
            End Sub)
    End Sub

    <Fact>
    Public Sub DoubleClickPlaysTheEntry()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 1), MakeWav("b.wav", 1))
                form.playlist.SelectedIndex = 1
                ' The double click plays the selected entry, index 1, not the one already loaded.
                Raise(form.playlist, "OnDoubleClick", EventArgs.Empty)
                Assert.Equal("b.wav", form.lblFile.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub RemoveStopsOnlyWhenTheEntryIsPlaying()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2), MakeWav("b.wav", 2))
                form.playlist.SelectedIndex = 1
                ' b.wav is selected but a.wav is the one playing, so a.wav goes on playing after
                ' the removal.
                form.btnRemove.PerformClick()
                Assert.Equal({"♪ a.wav"}, Items(form))
                Assert.True(WaitFor(Function() Played(form) > 0.2))
                form.playlist.SelectedIndex = 0
                ' Removing the playing entry empties the list and stops playback; the file label
                ' resets at once and the time label once the form updates.
                form.btnRemove.PerformClick()
                Assert.Empty(Items(form))
                Assert.Equal("ファイル未選択", form.lblFile.Text)
                Assert.True(WaitFor(Function() form.lblTime.Text = "00:00 / 00:00"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClearStopsAndEmptiesThePlaylist()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 1), MakeWav("b.wav", 1))
                form.btnClear.PerformClick()
                Assert.Empty(Items(form))
                Assert.Equal("ファイル未選択", form.lblFile.Text)
                ' With an empty list Play loads nothing, and Played reports -1 because the form
                ' holds no reader.
                form.btnPlay.PerformClick()
                Assert.Equal(-1, Played(form))
            End Sub)
    End Sub

    <Fact>
    Public Sub UpAndDownMoveTheEntryAndIgnoreMovesOffTheEnds()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2), MakeWav("b.wav", 2), MakeWav("c.wav", 2))
                ' a.wav starts at index 0: two Downs carry it to the end, the third is ignored,
                ' and the selection follows it to 2.
                form.btnDown.PerformClick()
                form.btnDown.PerformClick()
                form.btnDown.PerformClick()
                Assert.Equal({"♪ b.wav", "♪ c.wav", "♪ a.wav"}, Items(form))
                Assert.Equal(2, form.playlist.SelectedIndex)
                form.playlist.SelectedIndex = 1
                ' c.wav at index 1 reaches the top on the first Up; the second Up would move it
                ' off the start, so it changes nothing.
                form.btnUp.PerformClick()
                form.btnUp.PerformClick()
                Assert.Equal({"♪ c.wav", "♪ b.wav", "♪ a.wav"}, Items(form))
                Assert.Equal(0, form.playlist.SelectedIndex)
                ' The paths moved with the names: before the playing a.wav now comes b.wav.
                form.btnPrev.PerformClick()
                Assert.Equal("b.wav", form.lblFile.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub VolumeSetsTheLevelAndANewTrackKeepsIt()
        WithForm(
            Sub(form)
                ' The lambda reads the field on each call, so it reaches whichever visualizer the
                ' form holds after a track change.
                Dim peak = Function() Field(Of VisualizerSampleProvider)(form, "visualizer").GetPeak()
                ' Long enough that only the slider, not the next track, can change the level.
                Drop(form, MakeWav("a.wav", 8), MakeWav("b.wav", 1))
                ' A sine of 0.5 at volume 70 peaks at 0.35.
                Assert.True(WaitFor(Function() Math.Abs(peak() - 0.35) < 0.01))
                form.trackVolume.Value = 20
                ' Setting Value does not raise the scroll event, so OnScroll is raised by hand as
                ' a drag of the slider would; a sine of 0.5 at volume 20 peaks at 0.5 × 0.20 =
                ' 0.1.
                Raise(form.trackVolume, "OnScroll", EventArgs.Empty)
                Assert.Equal("20", form.lblVolNum.Text)
                Assert.True(WaitFor(Function() Math.Abs(peak() - 0.1) < 0.01))
                form.btnNext.PerformClick()
                ' Next loads b.wav; waiting for a nonzero peak lets its samples reach the
                ' visualizer before the level is compared, and that level must still be 0.1, not
                ' 0.35.
                Assert.True(WaitFor(Function() peak() > 0))
                Assert.Equal(0.1, peak(), 2)
            End Sub)
    End Sub

    <Fact>
    Public Sub SeekBarShowsTheTargetWhileDraggedAndSeeksOnRelease()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 4))
                ' Pausing keeps playback from moving the position while the drag is checked.
                form.btnPause.PerformClick()
                ' Mouse down starts the drag. The scroll to 500 must then show the target, 00:02
                ' of the 4-second track, in the time label, and the seek to 2 s is checked only
                ' after mouse up.
                Raise(form.trackSeek, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                form.trackSeek.Value = 500
                Raise(form.trackSeek, "OnScroll", EventArgs.Empty)
                Assert.Equal("00:02 / 00:04", form.lblTime.Text)
                Raise(form.trackSeek, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                Assert.Equal(2.0, Played(form), 2)
            End Sub)
    End Sub

    <Fact>
    Public Sub TimeLabelAndSeekBarFollowPlayback()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2))
                ' One second into a 2-second track, the label reads 00:01 / 00:02 and the seek bar
                ' must stand at 450 or more.
                Assert.True(WaitFor(Function() form.lblTime.Text = "00:01 / 00:02"))
                Assert.InRange(form.trackSeek.Value, 450, 1000)
            End Sub)
    End Sub

    <Fact>
    Public Sub EndOfTrackPlaysTheNextEntryOrLoops()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("first.wav", 0.6), MakeWav("second.wav", 0.6))
                ' When first.wav ends, the next entry starts with no user action.
                Assert.True(WaitFor(Function() form.lblFile.Text = "second.wav"))
                form.chkLoop.Checked = True
                ' With loop on, second.wav must get past 0.4 s and then fall back under 0.2 s,
                ' which is the restart at its end; the label shows it stayed on the same file.
                Assert.True(WaitFor(Function() Played(form) > 0.4))
                Assert.True(WaitFor(Function() Played(form) < 0.2))
                Assert.Equal("second.wav", form.lblFile.Text)
                form.chkLoop.Checked = False
                ' After the last entry playback ends where the track does.
                Assert.True(WaitFor(Function() Played(form) >= 0.6))
                ' Waiting 300 ms more checks that nothing follows: the label keeps second.wav and
                ' the position rests at the track's 0.6 s length.
                Pump(300)
                Assert.Equal("second.wav", form.lblFile.Text)
                Assert.Equal(0.6, Played(form), 2)
            End Sub)
    End Sub

    <Fact>
    Public Sub EachViewDrawsItsPartsOfTheVisualizer()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 3))
                Assert.True(WaitFor(Function() Played(form) > 0.2))
                Dim drawn As New List(Of String)
                ' The three views, taken by index, are expected to draw bars, then the wave, then
                ' both, with the meter in each.
                For view = 0 To 2
                    form.cmbView.SelectedIndex = view
                    ' The pause gives the form time to redraw the canvas in the new view before
                    ' its pixels are counted.
                    Pump(100)
                    ' Spectrum bars and the peak meter are green to red; the left waveform is sky blue.
                    Dim green = Function(c As Color) c.B = 0 AndAlso c.G > c.R + 60
                    ' The bottom 30 rows are counted apart as the meter's strip; everything above
                    ' is searched for bars and the waveform.
                    Dim bottom = form.canvas.Height - 30
                    Dim bars = CountPixels(form, 0, bottom, green)
                    Dim wave = CountPixels(form, 0, bottom, Function(c) c.ToArgb() = Color.DeepSkyBlue.ToArgb())
                    Dim meter = CountPixels(form, bottom, form.canvas.Height, green)
                    drawn.Add(form.cmbView.Text & If(bars > 0, " bars", "") & If(wave > 0, " wave", "") & If(meter > 0, " meter", ""))
                Next
                Assert.Equal({"スペクトラム bars meter", "波形 wave meter", "両方 bars wave meter"}, drawn)
            End Sub)
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeOpenedShowsTheErrorBoxAndTheProgramGoesOn()
        WithForm(
            Sub(form)
                ' The file has a .wav name but holds text, so loading it fails; FormDriver's timer
                ' closes the message box and records its caption and text in Boxes.
                Drop(form, MakeFile("broken.wav", "not a wave file"))
                Assert.True(WaitFor(Function() Boxes.Count > 0))
                Assert.StartsWith("エラー: 再生できませんでした。", Boxes.Single())
                ' Clearing Boxes marks this box as expected; otherwise WithForm would fail the
                ' test on it.
                Boxes.Clear()
                Assert.Equal("ファイル未選択", form.lblFile.Text)
                ' A good file dropped afterwards still loads and plays, so the failure left the
                ' player usable.
                Drop(form, MakeWav("a.wav", 1))
                Assert.Equal("a.wav", form.lblFile.Text)
                Assert.True(WaitFor(Function() Played(form) > 0))
                ' A failed load leaves nothing loaded, so next goes on from the failed entry.
                form.playlist.SelectedIndex = 0
                Raise(form.playlist, "OnDoubleClick", EventArgs.Empty)
                Assert.True(WaitFor(Function() Boxes.Count > 0))
                Boxes.Clear()
                Assert.Equal("ファイル未選択", form.lblFile.Text)
                ' The failed file is still at index 0, so Next goes on to a.wav at index 1.
                form.btnNext.PerformClick()
                Assert.Equal("a.wav", form.lblFile.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsTheAudio()
        WithForm(
            Sub(form)
                Drop(form, MakeWav("a.wav", 2))
                Dim visualizer = Field(Of VisualizerSampleProvider)(form, "visualizer")
                Assert.True(WaitFor(Function() visualizer.GetPeak() > 0))
                ' After Form.Close, the waveform copied at once must not change over the next 300
                ' ms, so no samples are read once the window is gone.
                form.Close()
                Dim wave = visualizer.GetWaveformSnapshot()
                Pump(300)
                Assert.Equal(wave, visualizer.GetWaveformSnapshot())
            End Sub)
    End Sub
End Class
