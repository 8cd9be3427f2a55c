' A stand-in for the Windows audio output device (NAudio's WaveOutEvent, which plays through
' winmm.dll). It is compiled in off Windows only, in place of the real one. It makes no sound: a
' background thread reads the provider given to Init in real time and drops the samples, so the
' reader's position, the visualizer and the end of a track behave as they do with a device.
Namespace Global.NAudio.Wave
    Public Class WaveOutEvent
        Implements IDisposable

        ' state is guarded by gate; the worker waits on gate between blocks so Pause and Stop wake it.
        Private ReadOnly gate As New Object
        Private state As PlaybackState = PlaybackState.Stopped
        Private source As ISampleProvider
        Private worker As Threading.Thread

        Public Property DesiredLatency As Integer = 300

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        Public Sub Init(waveProvider As ISampleProvider, convertTo16Bit As Boolean)
            source = waveProvider
        End Sub

        ''' <summary>
        ''' Starts reading, or after Pause or Stop reads on from the provider's current position.
        ''' </summary>
        Public Sub Play()
            SyncLock gate
                If state = PlaybackState.Playing Then Return
                state = PlaybackState.Playing
            End SyncLock
            worker = New Threading.Thread(AddressOf PlaybackLoop) With {.IsBackground = True}
            worker.Start()
        End Sub

        Public Sub Pause()
            Halt(PlaybackState.Paused)
        End Sub

        Public Sub [Stop]()
            If Halt(PlaybackState.Stopped) <> PlaybackState.Stopped Then
                RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

        ''' <summary>
        ''' Returns only after the worker has left its last Read, so the caller may dispose the
        ''' provider at once. Gives the state it left.
        ''' </summary>
        Private Function Halt(newState As PlaybackState) As PlaybackState
            Dim previous As PlaybackState
            SyncLock gate
                previous = state
                If previous = PlaybackState.Stopped Then Return previous
                state = newState
                Threading.Monitor.PulseAll(gate)
            End SyncLock
            If worker IsNot Nothing AndAlso worker IsNot Threading.Thread.CurrentThread Then worker.Join()
            Return previous
        End Function

        ''' <summary>
        ''' Reads one block of DesiredLatency milliseconds, then waits that long, until halted or
        ''' until the provider ends, which raises PlaybackStopped as the device does.
        ''' </summary>
        Private Sub PlaybackLoop()
            Dim format = source.WaveFormat
            Dim block(Math.Max(1, format.SampleRate * DesiredLatency \ 1000) * format.Channels - 1) As Single
            Dim ended As Boolean = False
            SyncLock gate
                Do While state = PlaybackState.Playing
                    If source.Read(block, 0, block.Length) = 0 Then
                        state = PlaybackState.Stopped
                        ended = True
                        Exit Do
                    End If
                    Threading.Monitor.Wait(gate, DesiredLatency)
                Loop
            End SyncLock
            If ended Then RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub
    End Class
End Namespace
