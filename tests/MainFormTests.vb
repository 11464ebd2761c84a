Imports System.Threading

Public Class MainFormTests
    Inherits AudioTest

    <Fact> Sub ListsDevicesAndRecordsWhatItCanPlay()
        Using form As New MainForm()
            form.Show()
            Assert.Equal(AudioRecPlay.GetDevNames(), form.Devices.Items.Cast(Of String)())
            ' Device 0 and the default 44100 Hz, 16-bit mono settings come from the constructor,
            ' so about 300 ms is recorded, checked loosely, then played from the start.
            form.RecordButton.PerformClick()
            Thread.Sleep(300)
            form.StopButton.PerformClick()
            Assert.InRange(form.Audio.GetLength(), 300, 1000)
            form.StartButton.PerformClick()
            form.PlayButton.PerformClick()
            Assert.True(form.Audio.IsPlaying())
        End Using
    End Sub
End Class
