Imports System.Collections.Concurrent
Imports System.IO
Imports Xunit

Public Class Mp3PlayerTests
    Inherits StandInTest

    ''' <summary>
    ''' Writes 80 frames of MPEG 1 Layer III at 128 kbit/s and 44100 Hz, stereo: about two seconds.
    ''' </summary>
    Private Shared Function WriteMp3() As String
        Dim file As String = Path.Combine(Path.GetTempPath(), "vario-test.mp3")
        ' Each frame is 417 bytes, about 144 x 128000 / 44100. The header FF FB 90 gives version 3
        ' (MPEG 1), layer 1 (Layer III), bit-rate index 9 (128) and frequency index 0 (44100), and
        ' the zero fourth byte gives two channels. The server then computes 80 x 417 x 8 \ 128000
        ' = 2 seconds.
        Dim frame(416) As Byte
        frame(0) = &HFF
        frame(1) = &HFB
        frame(2) = &H90
        Using s As New FileStream(file, FileMode.Create)
            For i As Integer = 1 To 80
                s.Write(frame, 0, frame.Length)
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub PlayerServerAnswersTheCommandsAndEndsWithThePlayer()
        Dim file As String = WriteMp3()
        Dim seen As New ConcurrentQueue(Of String)
        Dim player As New Mp3PlayerEx()
        AddHandler player.OnInfoAvailable, Sub(info) seen.Enqueue(String.Format("info {0}s {1}kbit/s {2}ch {3}Hz", info.nDuration, info.nBitrate, info.nChannels, info.nFrequency))
        AddHandler player.OnStateChanged, Sub(state) seen.Enqueue(state.ToString())
        AddHandler player.OnVolumeChanged, Sub(volume) seen.Enqueue("volume " & volume)
        AddHandler player.OnPlayerError, Sub(err) seen.Enqueue(err.ToString())
        AddHandler player.OnTimeCode, Sub(secs, ms) seen.Enqueue(String.Format("time {0} {1}", secs, ms))
        ' Volume 100 is the first report, and it arrives before any command is given.
        Assert.True(WaitFor(Function() seen.Contains("volume 100")))

        ' With nothing loaded a pause answers nothing; a paused player sends no time codes.
        player.Pause()
        player.Play(file)
        Assert.True(WaitFor(Function() seen.Contains("time 1 1000")))
        player.Pause()
        Threading.Thread.Sleep(1500)
        player.Resume()
        Assert.True(WaitFor(Function() seen.Contains("Stopped")))
        player.SeekToTime(99)
        ' Playback reaches time 2, the end of the 2-second file, and stops, which resets the
        ' position. The seek to 99 is clamped to 2 and answered with time 2 2000, the ninth entry.
        Assert.True(WaitFor(Function() seen.Count = 9))
        player.Play(file)
        ' A Stop right after Play still yields info, then Playing, then Stopped.
        player.Stop()
        player.Volume = 40
        player.Play(file & ".missing")
        Assert.True(WaitFor(Function() seen.Contains("CannotStartPlayback")))

        Dim played As String = "info 2s 128kbit/s 2ch 44100Hz"
        Assert.Equal(New String() {"volume 100", played, "Playing", "time 1 1000", "Paused", "Playing", "time 2 2000", "Stopped", "time 2 2000",
                                   played, "Playing", "Stopped", "volume 40", "CannotStartPlayback"}, seen.ToArray())

        ' The server's window is gone once the player is disposed.
        Dim server As String = player.Hwnd.ToInt64() & " 0"
        ' The server's window text is its command line, the player's handle followed by 0, which
        ' FindWindow looks up.
        Assert.NotEqual(IntPtr.Zero, Mp3PlayerEx.FindWindow("Dialog", server))
        player.Dispose()
        Assert.True(WaitFor(Function() Mp3PlayerEx.FindWindow("Dialog", server) = IntPtr.Zero))
        ' So is that of a player that a Using block disposes.
        Using other As New Mp3PlayerEx()
            server = other.Hwnd.ToInt64() & " 0"
        End Using
        Assert.True(WaitFor(Function() Mp3PlayerEx.FindWindow("Dialog", server) = IntPtr.Zero))
    End Sub

End Class
