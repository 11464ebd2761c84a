Imports System.IO
Imports System.Threading

Public Class AudioRecPlayTests
    Inherits AudioTest

    <Fact> Sub FileLengthOfWavAndOfMissingFile()
        Assert.Equal(1500, AudioRecPlay.GetFileLengthMillisec(MakeWav(Path.Combine(Folder, "len.wav"), 1500, 8000, 100)))
        Assert.Equal(0, AudioRecPlay.GetFileLengthMillisec(Path.Combine(Folder, "missing.wav")))
    End Sub

    <Fact> Sub PlayPauseResumeToTheEnd()
        Dim a As New AudioRecPlay()
        a.OpenFile(MakeWav(Path.Combine(Folder, "play.wav"), 1000, 8000, 100))
        a.Play()
        Thread.Sleep(300)
        Assert.InRange(a.GetPosition(), 200, 600)
        a.Pause()
        Dim held As Integer = a.GetPosition()
        Thread.Sleep(200)
        Assert.True(a.IsPaused())
        Assert.Equal(held, a.GetPosition())
        a.Resume()
        Assert.True(a.IsPlaying())
        Assert.True(WaitUntil(Function() a.IsStopped()))
        Assert.Equal(1000, a.GetPosition())
        a.Close()
    End Sub

    <Fact> Sub SeekClampsAndRepeatedSeekAndPlayPlaysFromTheLast()
        Dim a As New AudioRecPlay()
        a.OpenFile(MakeWav(Path.Combine(Folder, "seek.wav"), 1000, 8000, 100))
        a.Seek(5000)
        Assert.Equal(a.GetLength(), a.GetPosition())
        a.SeekToStart()
        Assert.Equal(0, a.GetPosition())
        a.SeekToEnd()
        Assert.Equal(1000, a.GetPosition())
        a.SeekAndPlay_RepetitionLimited(100)
        a.SeekAndPlay_RepetitionLimited(200)
        a.SeekAndPlay_RepetitionLimited(700)
        Assert.True(WaitUntil(Function() a.IsPlaying()))
        Assert.InRange(a.GetPosition(), 700, 900)
        a.Close()
    End Sub

    <Fact> Sub VolumeAndBalanceScaleWhatIsPlayed()
        Dim output As String = Path.Combine(Folder, "speaker.wav")
        File.Delete(output)
        Environment.SetEnvironmentVariable("WINMM_OUTPUT", output)
        Dim a As New AudioRecPlay()
        a.OpenFile(MakeWav(Path.Combine(Folder, "loud.wav"), 1000, 8000, 8000, 8000))
        a.SetVolume(500)
        a.SetBalance(0)
        a.Play(0, 200)
        Assert.True(WaitUntil(Function() a.IsStopped()))
        a.Close()
        Environment.SetEnvironmentVariable("WINMM_OUTPUT", Nothing)
        Dim channels, bits, rate As Integer
        Dim samples() As Integer = ReadWav(output, channels, bits, rate)
        Assert.Equal(200 * 8 * 2, samples.Length)
        For i As Integer = 0 To samples.Length - 1 Step 2
            Assert.Equal(4000, Math.Abs(samples(i)))
            Assert.Equal(0, samples(i + 1))
        Next
    End Sub
End Class
