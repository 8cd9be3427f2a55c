Imports NAudio.Dsp
Imports NAudio.Wave

''' <summary>
''' A sample provider that passes audio through while capturing even amounts
''' of data to generate the FFT and Waveform.
''' </summary>
Public Class VisualizerSampleProvider
	Implements ISampleProvider


	' --- Internal values ----------------------------------------------------
	Private ReadOnly source As ISampleProvider

	Private ReadOnly sampleRateValue As Integer
	Private ReadOnly channelCount As Integer
	Private ReadOnly syncObj As New Object

	' FFT ring buffer and completion flag are protected by syncObj.
	Private Const FftLengthValue As Integer = 1024
	Private ReadOnly fftBuild(FftLengthValue - 1) As Complex
	Private ReadOnly fftSnapshot(FftLengthValue - 1) As Complex
	Private fftPos As Integer = 0
	Private fftReadyValue As Boolean = False

	' Waveform ring buffers and the short-term running peak are protected by syncObj.
	Private Const WaveCapacity As Integer = 4096
	Private ReadOnly waveSamples(WaveCapacity - 1) As Single
	Private ReadOnly waveSamplesLeft(WaveCapacity - 1) As Single
	Private ReadOnly waveSamplesRight(WaveCapacity - 1) As Single
	Private waveWrite As Integer = 0
	Private peakValue As Single = 0.0F

	' --- Constructor --------------------------------------------------------
	''' <summary>
	''' Intercepts audio through a sample provider, calculating the audio waveform and FFT.
	''' </summary>
	Public Sub New(src As ISampleProvider)
		source = src
		sampleRateValue = src.WaveFormat.SampleRate
		' At least one channel, so the Read loop's Step is never 0 and the mono average never
		' divides by zero.
		channelCount = Math.Max(1, src.WaveFormat.Channels)
	End Sub

	' --- Control values and properties --------------------------------------
	Public ReadOnly Property SampleRate As Integer
		Get
			Return sampleRateValue
		End Get
	End Property

	Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
		Get
			Return source.WaveFormat
		End Get
	End Property

	Public ReadOnly Property FftLength As Integer
		Get
			Return FftLengthValue
		End Get
	End Property

	' --- Sample provider implementation ------------------------------------
	''' <summary>
	''' Read data from the source sample provider, copying it to the array and recording it
	''' for wave and fft
	''' </summary>
	Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
		' "count" can be different lengths with no apparent pattern
		' Amount of data read in sample provider will be less or equal to count
		' Use the actual returned samples to avoid issues
		Dim samplesRead As Integer = source.Read(buffer, offset, count)

		Dim sampleAbsPeak As Single = 0.0F
		For i As Integer = 0 To samplesRead - 1 Step channelCount

			' Get the averaged mono sample for the wave
			Dim mono As Single = 0
			' A trailing partial frame, where samplesRead is not a multiple of channelCount,
			' averages only the samples actually present.
			Dim n As Integer = Math.Min(channelCount, samplesRead - i)
			For j As Integer = 0 To n - 1
				mono += buffer(offset + i + j)
			Next
			mono /= n ' Avoid clipping

			' Get left and right samples for stereo capable devices
			Dim left = buffer(offset + i)
			' Mono input copies left into right, so the left and right buffers match and the peak
			' uses one channel.
			Dim right = If(n >= 2, buffer(offset + i + 1), left)
			' Only the first two channels feed the peak meter.
			Dim chPeak = Math.Max(Math.Abs(left), Math.Abs(right))
			If (chPeak > sampleAbsPeak) Then
				sampleAbsPeak = chPeak
			End If

			SyncLock syncObj

				'WAVE display: just store samples. Rendering will handle resampling.
				waveSamples(waveWrite) = mono
				waveSamplesLeft(waveWrite) = left
				waveSamplesRight(waveWrite) = right
				' After wrapping, waveWrite points at the oldest sample, which is where the
				' snapshot functions start reading.
				waveWrite = (waveWrite + 1) Mod WaveCapacity

				' Use Hamming window function for periodic function perhaps best suited as less main lobe width
				fftBuild(fftPos).X = CSng(mono * FastFourierTransform.HammingWindow(fftPos, FftLengthValue))
				fftBuild(fftPos).Y = 0
				fftPos += 1

				If fftPos >= FftLengthValue Then
					' Readers only ever see a complete block, while fftBuild keeps filling.
					Array.Copy(fftBuild, fftSnapshot, FftLengthValue)
					fftPos = 0
					fftReadyValue = True
				End If

			End SyncLock
		Next

		' Decay is applied once per Read call rather than per sample, so its speed depends on
		' buffer size. A peak of 1.0 followed by silence gives 0.9, then 0.81.
		SyncLock syncObj
			' Small decay so control meters interpolate sensibly
			peakValue = Math.Max(sampleAbsPeak, peakValue * 0.9F)
		End SyncLock

		Return samplesRead
	End Function


	''' <summary>
	''' Take a snapshot of the Fast Fourier Transform, used when desired by caller
	''' and after a full block has been captured.
	''' </summary>
	Public Function GetFftSnapshot() As Complex()
		SyncLock syncObj
			' This stays empty until the first 1024 frames arrive. The snapshot holds windowed
			' samples, not a transform.
			If Not fftReadyValue Then Return Array.Empty(Of Complex)()
			Dim copy(FftLengthValue - 1) As Complex
			Array.Copy(fftSnapshot, copy, FftLengthValue)
			Return copy
		End SyncLock
	End Function


	''' <summary>
	''' Take a snapshot of the contents of the wave buffer when desired by caller
	''' </summary>
	Public Function GetWaveformSnapshot() As Single()
		SyncLock syncObj
			Dim wave(WaveCapacity - 1) As Single
			For i As Integer = 0 To WaveCapacity - 1
				' Orders the samples from oldest to newest.
				wave(i) = waveSamples((waveWrite + i) Mod WaveCapacity)
			Next
			Return wave
		End SyncLock
	End Function


	''' <summary>
	''' Take a snapshot of the left-channel waveform when desired by caller.
	''' </summary>
	Public Function GetWaveformSnapshotLeft() As Single()
		SyncLock syncObj
			Dim wave(WaveCapacity - 1) As Single
			For i As Integer = 0 To WaveCapacity - 1
				wave(i) = waveSamplesLeft((waveWrite + i) Mod WaveCapacity)
			Next
			Return wave
		End SyncLock
	End Function


	''' <summary>
	''' Take a snapshot of the right-channel waveform when desired by caller.
	''' </summary>
	Public Function GetWaveformSnapshotRight() As Single()
		SyncLock syncObj
			Dim wave(WaveCapacity - 1) As Single
			For i As Integer = 0 To WaveCapacity - 1
				wave(i) = waveSamplesRight((waveWrite + i) Mod WaveCapacity)
			Next
			Return wave
		End SyncLock
	End Function


	''' <summary>
	''' Get the current audio peak (max absolute sample observed).
	''' This value is derived from the same sample data used to render the waveform.
	''' </summary>
	Public Function GetPeak() As Single
		SyncLock syncObj
			' Only the returned value is clamped. The stored peak can exceed 1.
			Return Math.Min(1.0F, peakValue)
		End SyncLock
	End Function
End Class
