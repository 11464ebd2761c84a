Imports System.IO
Imports System.Threading

''' <summary>
''' Inheriting AudioTest makes its shared constructor create the input files and WINMM_INPUT before
''' any AudioRecPlay call.
''' </summary>
Public Class AudioRecPlayTests
    Inherits AudioTest

    <Fact> Sub FileLengthOfWavAndOfMissingFile()
        ' A missing file gives a length of 0 rather than an exception.
        Assert.Equal(1500, AudioRecPlay.GetFileLengthMillisec(MakeWav(Path.Combine(Folder, "len.wav"), 1500, 8000, 100)))
        Assert.Equal(0, AudioRecPlay.GetFileLengthMillisec(Path.Combine(Folder, "missing.wav")))
    End Sub

    <Fact> Sub PlayPauseResumeToTheEnd()
        Dim a As New AudioRecPlay()
        a.OpenFile(MakeWav(Path.Combine(Folder, "play.wav"), 1000, 8000, 100))
        a.Play()
        Thread.Sleep(300)
        ' The wide range allows for timing jitter after the 300 ms sleep.
        Assert.InRange(a.GetPosition(), 200, 600)
        a.Pause()
        Dim held As Integer = a.GetPosition()
        Thread.Sleep(200)
        Assert.True(a.IsPaused())
        Assert.Equal(held, a.GetPosition())
        a.Resume()
        Assert.True(a.IsPlaying())
        ' WaitUntil pumps the timers until playback ends, after which the position rests at the
        ' full 1000 ms.
        Assert.True(WaitUntil(Function() a.IsStopped()))
        Assert.Equal(1000, a.GetPosition())
        a.Close()
    End Sub

    <Fact> Sub SeekClampsAndRepeatedSeekAndPlayPlaysFromTheLast()
        Dim a As New AudioRecPlay()
        a.OpenFile(MakeWav(Path.Combine(Folder, "seek.wav"), 1000, 8000, 100))
        ' A seek past the end clamps to the length.
        a.Seek(5000)
        Assert.Equal(a.GetLength(), a.GetPosition())
        a.SeekToStart()
        Assert.Equal(0, a.GetPosition())
        a.SeekToEnd()
        Assert.Equal(1000, a.GetPosition())
        a.SeekAndPlay_RepetitionLimited(100)
        a.SeekAndPlay_RepetitionLimited(200)
        ' Three seeks in a row: only the last, at 700, plays, so the position lands between 700
        ' and 900.
        a.SeekAndPlay_RepetitionLimited(700)
        Assert.True(WaitUntil(Function() a.IsPlaying()))
        Assert.InRange(a.GetPosition(), 700, 900)
        a.Close()
    End Sub

    <Fact> Sub VolumeAndBalanceScaleWhatIsPlayed()
        Dim output As String = Path.Combine(Folder, "speaker.wav")
        File.Delete(output)
        ' The played samples are written to this WAV, which is read back after Close.
        Environment.SetEnvironmentVariable("WINMM_OUTPUT", output)
        Dim a As New AudioRecPlay()
        a.OpenFile(MakeWav(Path.Combine(Folder, "loud.wav"), 1000, 8000, 8000, 8000))
        a.SetVolume(500)
        a.SetBalance(0)
        ' Plays the first 200 ms: 200 ms at 8 samples per ms on 2 channels gives 3200 samples.
        a.Play(0, 200)
        Assert.True(WaitUntil(Function() a.IsStopped()))
        a.Close()
        Environment.SetEnvironmentVariable("WINMM_OUTPUT", Nothing)
        Dim channels, bits, rate As Integer
        Dim samples() As Integer = ReadWav(output, channels, bits, rate)
        Assert.Equal(200 * 8 * 2, samples.Length)
        For i As Integer = 0 To samples.Length - 1 Step 2
            ' Volume 500 of 1000 halves the 8000 peak to 4000 on the left, and balance 0 silences
            ' the right.
            Assert.Equal(4000, Math.Abs(samples(i)))
            Assert.Equal(0, samples(i + 1))
        Next
    End Sub

    <Fact> Sub RecordInAnotherFormatThenSave()
        Dim a As New AudioRecPlay()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Mono, 8-bit, 11025 Hz from device 0, which is voice.wav.
        a.Record(False, False, 11025, 0)
        Assert.True(a.IsRecording())
        Thread.Sleep(500)
        a.Stop()
        Dim elapsed As Long = sw.ElapsedMilliseconds
        Dim saved As String = Path.Combine(Folder, "recorded.wav")
        a.Save(saved)
        Dim channels, bits, rate As Integer
        Dim samples() As Integer = ReadWav(saved, channels, bits, rate)
        Assert.Equal({1, 8, 11025}, {channels, bits, rate})
        ' The recorded duration must lie between the 500 ms sleep and the wall-clock time until
        ' Stop.
        Assert.InRange(samples.Length * 1000L \ 11025, 500, elapsed)
        ' voice.wav mixed down to mono peaks at 10240, which is 40 in 8 bits.
        Assert.All(samples, Sub(v) Assert.Equal(40, Math.Abs(v)))
        ' A plain file name is saved in the current folder.
        File.Delete(Path.Combine(Folder, "plain.wav"))
        ' A relative name resolves against the current directory.
        Directory.SetCurrentDirectory(Folder)
        a.Record(False, False, 11025, 0)
        a.Stop()
        a.Save("plain.wav")
        Assert.True(File.Exists(Path.Combine(Folder, "plain.wav")))
    End Sub

    <Fact> Sub LevelMeterMonoAndStereo()
        AudioRecPlay.StartLevelMeter(0, False)
        ' Mono gives 10240 / 32768 = 0.3125; stereo gives 0.5 on the left and 0.125 on the right.
        Assert.Equal(10240 / 32768, AudioRecPlay.GetLevel(), 4)
        AudioRecPlay.StartLevelMeter(0, True)
        Assert.Equal(16384 / 32768, AudioRecPlay.GetLevelLeft(), 4)
        Assert.Equal(4096 / 32768, AudioRecPlay.GetLevelRight(), 4)
    End Sub

    <Fact> Sub DevNamesAreTheInputFiles()
        ' The device names are the WINMM_INPUT files, in order.
        Assert.Equal({"voice.wav", "tone.wav"}, AudioRecPlay.GetDevNames())
    End Sub

    <Fact> Sub WavToMp3ThenPlayTheMp3()
        Dim wav As String = MakeWav(Path.Combine(Folder, "song.wav"), 1000, 22050, 8000, 8000)
        Dim progress As New List(Of Single)
        Dim a As New AudioRecPlay()
        a.WavToMp3(wav, ProgressCallbackFunction:=Sub(p) progress.Add(p))
        Assert.NotEmpty(progress)
        Dim mp3 As String = Path.ChangeExtension(wav, ".mp3")
        ' The MP3 is allowed a wider range than the exact 1000 ms of its WAV.
        Assert.InRange(AudioRecPlay.GetFileLengthMillisec(mp3), 900, 1200)
        a.OpenFile(mp3)
        a.Play()
        Assert.True(a.IsPlaying())
        a.Close()
    End Sub
End Class
