''' <summary>
''' One test for each job of the main window, through the form as the program starts it.
''' </summary>
Public Class MainFormTests

    <Fact>
    Public Sub StartShowsTitleViewVolumeAndWaitingTexts()
        WithForm(
            Sub(form)
                Assert.Equal("Music Player Ver 0.4b", form.Text)
                Assert.Equal(2, form.cmbView.SelectedIndex)
                Assert.Equal(70, form.trackVolume.Value)
                Assert.Equal("70", form.lblVolNum.Text)
                Assert.Equal("ファイル未選択", form.lblFile.Text)
                Assert.True(WaitFor(Function() form.canvas.Image IsNot Nothing))
                Assert.Equal("00:00 / 00:00", form.lblTime.Text)
            End Sub)
    End Sub
End Class
