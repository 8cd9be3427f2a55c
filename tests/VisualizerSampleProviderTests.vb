''' <summary>
''' VisualizerSampleProvider as a library class (job 19): what it passes on and what it captures.
''' </summary>
Public Class VisualizerSampleProviderTests

    ''' <summary>
    ''' A visualizer over float samples of the given channel count.
    ''' </summary>
    Private Shared Function Over(channels As Integer, samples As Single()) As VisualizerSampleProvider
        ' Four bytes go to each float. BlockCopy puts the samples' raw bits into the stream, and
        ' the IEEE float format reads them back as the same values.
        Dim bytes(samples.Length * 4 - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        Dim format = WaveFormat.CreateIeeeFloatWaveFormat(44100, channels)
        Return New VisualizerSampleProvider(New RawSourceWaveStream(New IO.MemoryStream(bytes), format).ToSampleProvider())
    End Function

    <Fact>
    Public Sub PassesSamplesThroughUnchanged()
        Dim visualizer = Over(2, {0.1F, -0.2F, 0.3F, -0.4F})
        ' A six-slot buffer read at offset 2 shows that the samples land there unchanged and the
        ' two slots before them stay zero.
        Dim buffer(5) As Single
        Assert.Equal(4, visualizer.Read(buffer, 2, 4))
        Assert.Equal({0F, 0F, 0.1F, -0.2F, 0.3F, -0.4F}, buffer)
    End Sub

    <Fact>
    Public Sub GivesAWindowedMonoBlockOnlyOnceAFullBlockHasArrived()
        ' Left 0.2 and right 0.6 average to 0.4.
        Dim visualizer = Over(2, Enumerable.Range(0, 2048).Select(Function(i) If(i Mod 2 = 0, 0.2F, 0.6F)).ToArray())
        Dim buffer(2047) As Single
        ' 2046 stereo samples make 1023 frames, one short of the 1024-frame block, so there is no
        ' FFT snapshot yet; the next two samples complete it.
        visualizer.Read(buffer, 0, 2046)
        Assert.Empty(visualizer.GetFftSnapshot())
        visualizer.Read(buffer, 0, 2)
        Dim block = visualizer.GetFftSnapshot()
        Assert.Equal(1024, block.Length)
        For Each i In {0, 300, 512}
            ' Each point holds the mono average times the Hamming weight at its index, with a zero
            ' imaginary part.
            Assert.Equal(0.4 * FastFourierTransform.HammingWindow(i, 1024), block(i).X, 5)
            Assert.Equal(0F, block(i).Y)
        Next
    End Sub

    <Fact>
    Public Sub WaveformSnapshotsRunOldestToNewestOnceTheRingWraps()
        ' Frame i holds left i and right 2i, so mono is 1.5i.
        Dim frames = 4096 + 10
        Dim visualizer = Over(2, Enumerable.Range(0, frames * 2).Select(Function(i) CSng(If(i Mod 2 = 0, i \ 2, (i \ 2) * 2))).ToArray())
        Dim buffer(frames * 2 - 1) As Single
        ' 4106 frames pass through a 4096-frame ring, so the ten oldest are overwritten. The
        ' snapshot starts at frame 10 (left 10, right 20, mono 15) and ends at frame 4105 (left
        ' 4105, right 8210, mono 6157.5).
        visualizer.Read(buffer, 0, buffer.Length)
        Dim left = visualizer.GetWaveformSnapshotLeft()
        Assert.Equal({10.0F, 4105.0F}, {left(0), left(4095)})
        Assert.Equal({20.0F, 8210.0F}, {visualizer.GetWaveformSnapshotRight()(0), visualizer.GetWaveformSnapshotRight()(4095)})
        Assert.Equal({15.0F, 6157.5F}, {visualizer.GetWaveformSnapshot()(0), visualizer.GetWaveformSnapshot()(4095)})
    End Sub

    <Fact>
    Public Sub MonoInputFillsLeftAndRightAlike()
        Dim visualizer = Over(1, {0.5F, -0.7F})
        Dim buffer(1) As Single
        visualizer.Read(buffer, 0, 2)
        ' The two samples fill the last slots of the 4096-slot ring, and a mono source copies each
        ' into both channels; the peak is the larger magnitude, 0.7.
        Assert.Equal({0.5F, -0.7F}, visualizer.GetWaveformSnapshotLeft().Skip(4094))
        Assert.Equal(visualizer.GetWaveformSnapshotLeft(), visualizer.GetWaveformSnapshotRight())
        Assert.Equal(0.7F, visualizer.GetPeak())
    End Sub

    <Fact>
    Public Sub PeakDecaysByATenthEachReadAndReadsAtMostOne()
        Dim visualizer = Over(1, {0.5F, 0F, 0F, 2.0F})
        Dim buffer(0) As Single
        Dim peaks As New List(Of Double)
        For i = 1 To 4
            ' Reading one sample at a time gives 0.5, then 0.5 × 0.9 = 0.45, then 0.45 × 0.9 =
            ' 0.405, then the sample 2.0, held to 1.0.
            visualizer.Read(buffer, 0, 1)
            peaks.Add(Math.Round(visualizer.GetPeak(), 5))
        Next
        Assert.Equal({0.5, 0.45, 0.405, 1.0}, peaks)
    End Sub
End Class
