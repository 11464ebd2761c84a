Imports System.IO

''' <summary>
''' The main window: records from an input device with a level meter, saves and opens WAV files,
''' plays WAV and MP3 files and converts the current WAV file to MP3.
''' </summary>
Friend Class MainForm
    Inherits Form

    ''' <summary>
    ''' Friend so the tests can drive the form's audio directly; every handler below forwards to
    ''' this one instance, so recording, the opened file and playback all share its state.
    ''' </summary>
    Friend Audio As New AudioRecPlay()
    Private Meter As New VuMeter()
    ' The last WAV file saved or opened, which To MP3 converts.
    Private WavFile As String = ""

    ''' <summary>
    ''' The selected index is the device number passed to Record and StartLevelMeter, and the items
    ''' come in GetDevNames order, so index and name stay aligned.
    ''' </summary>
    Friend WithEvents Devices As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private WithEvents StereoBox As New CheckBox With {.Text = "Stereo", .AutoSize = True}
    Private Bits16Box As New CheckBox With {.Text = "16-bit", .AutoSize = True, .Checked = True}
    ''' <summary>
    ''' Holds boxed Integers, which RecordButton_Click reads back with CInt.
    ''' </summary>
    Private Rates As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
    Friend WithEvents RecordButton As New Button With {.Text = "Record"}
    Friend WithEvents StopButton As New Button With {.Text = "Stop"}
    Private WithEvents SaveButton As New Button With {.Text = "Save..."}
    Private WithEvents OpenButton As New Button With {.Text = "Open..."}
    Friend WithEvents PlayButton As New Button With {.Text = "Play/Pause"}
    Friend WithEvents StartButton As New Button With {.Text = "|<"}
    Private WithEvents EndButton As New Button With {.Text = ">|"}
    Private WithEvents Mp3Button As New Button With {.Text = "To MP3"}
    Private Progress As New ProgressBar
    ''' <summary>
    ''' Ticker resets its Maximum and Value every tick, so both are in milliseconds of the current
    ''' audio.
    ''' </summary>
    Private WithEvents Position As New TrackBar With {.Width = 600, .TickStyle = TickStyle.None}
    ''' <summary>
    ''' Runs from 0 to 1000 and starts at full volume.
    ''' </summary>
    Private WithEvents Volume As New TrackBar With {.Maximum = 1000, .Value = 1000, .TickStyle = TickStyle.None}
    ''' <summary>
    ''' Also 0 to 1000, starting at the midpoint 500.
    ''' </summary>
    Private WithEvents Balance As New TrackBar With {.Maximum = 1000, .Value = 500, .TickStyle = TickStyle.None}
    Private StatusLabel As New Label With {.AutoSize = True}
    ''' <summary>
    ''' Only MonoMeter or the two stereo meters are shown at once; RestartLevelMeter swaps them.
    ''' </summary>
    Private MonoMeter As New PictureBox With {.Size = New Size(300, 20)}
    Private LeftMeter As New PictureBox With {.Size = New Size(300, 20), .Visible = False}
    Private RightMeter As New PictureBox With {.Size = New Size(300, 20), .Visible = False}
    ''' <summary>
    ''' Polls position, length and levels ten times a second.
    ''' </summary>
    Private WithEvents Ticker As New Timer With {.Interval = 100}

    ''' <summary>
    ''' WinForms and the file dialogs need a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Friend Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm())
    End Sub

    Friend Sub New()
        Text = "ValleTra"
        Size = New Size(720, 320)
        Rates.Items.AddRange(New Object() {11025, 22050, 44100})
        ' Index 2 selects 44100, so Rates always has a value for Record.
        Rates.SelectedIndex = 2
        Devices.Items.AddRange(AudioRecPlay.GetDevNames())
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        panel.Controls.AddRange(New Control() {Devices, StereoBox, Bits16Box, Rates, RecordButton, StopButton, SaveButton, _
            OpenButton, PlayButton, StartButton, EndButton, Mp3Button, Progress, Position, _
            New Label With {.Text = "Volume", .AutoSize = True}, Volume, New Label With {.Text = "Balance", .AutoSize = True}, Balance, _
            StatusLabel, MonoMeter, LeftMeter, RightMeter})
        panel.SetFlowBreak(SaveButton, True)
        panel.SetFlowBreak(Position, True)
        panel.SetFlowBreak(Balance, True)
        Controls.Add(panel)
        ' Selecting an index raises SelectedIndexChanged, which starts the level meter on device
        ' 0; with no devices the index stays -1 and the meter is not started here.
        If Devices.Items.Count > 0 Then Devices.SelectedIndex = 0
        ' Started last, once every control it updates exists.
        Ticker.Start()
    End Sub

    ''' <summary>
    ''' Runs on a device change or a stereo toggle, restarting the meter with the current device and
    ''' channel count and showing the boxes that Ticker_Tick draws into.
    ''' </summary>
    Private Sub RestartLevelMeter() Handles Devices.SelectedIndexChanged, StereoBox.CheckedChanged
        AudioRecPlay.StartLevelMeter(Devices.SelectedIndex, StereoBox.Checked)
        MonoMeter.Visible = Not StereoBox.Checked
        LeftMeter.Visible = StereoBox.Checked
        RightMeter.Visible = StereoBox.Checked
    End Sub

    Private Sub RecordButton_Click() Handles RecordButton.Click
        ' Takes every recording setting from the controls at the moment of the click.
        Audio.Record(StereoBox.Checked, Bits16Box.Checked, CInt(Rates.SelectedItem), Devices.SelectedIndex)
    End Sub

    Private Sub StopButton_Click() Handles StopButton.Click
        Audio.Stop()
    End Sub

    Private Sub SaveButton_Click() Handles SaveButton.Click
        Using dlg As New SaveFileDialog With {.Filter = "WAV|*.wav"}
            ' A cancelled dialog leaves WavFile as it was.
            If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
            Audio.Save(dlg.FileName)
            WavFile = dlg.FileName
        End Using
    End Sub

    Private Sub OpenButton_Click() Handles OpenButton.Click
        Using dlg As New OpenFileDialog With {.Filter = "WAV, MP3|*.wav;*.mp3"}
            If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
            ' OpenFile takes either format.
            Audio.OpenFile(dlg.FileName)
            ' WavToMp3 writes beside its input with the .mp3 extension, so an MP3 is not its input.
            If Path.GetExtension(dlg.FileName).ToLower() = ".wav" Then WavFile = dlg.FileName
        End Using
    End Sub

    Private Sub PlayButton_Click() Handles PlayButton.Click
        ' Checking IsPaused before falling through to Play lets a paused file resume instead.
        If Audio.IsPlaying() Then
            Audio.Pause()
        ElseIf Audio.IsPaused() Then
            Audio.Resume()
        Else
            Audio.Play()
        End If
    End Sub

    Private Sub StartButton_Click() Handles StartButton.Click
        Audio.SeekToStart()
    End Sub

    Private Sub EndButton_Click() Handles EndButton.Click
        Audio.SeekToEnd()
    End Sub

    Private Sub Position_Scroll() Handles Position.Scroll
        ' Scroll fires repeatedly while dragging; the tests show that quick successive calls end
        ' with playback from the last position.
        Audio.SeekAndPlay_RepetitionLimited(Position.Value)
    End Sub

    Private Sub Volume_Scroll() Handles Volume.Scroll
        Audio.SetVolume(Volume.Value)
    End Sub

    Private Sub Balance_Scroll() Handles Balance.Scroll
        Audio.SetBalance(Balance.Value)
    End Sub

    Private Sub Mp3Button_Click() Handles Mp3Button.Click
        ' Nothing to convert until a WAV has been saved or opened.
        If WavFile = "" Then Exit Sub
        Audio.WavToMp3(WavFile, ProgressCallbackFunction:=Sub(p)
                                                              ' WavToMp3 returns only when done, so the message
                                                              ' loop does not run meanwhile and Refresh repaints
                                                              ' the bar at once; p is clamped at 1 and scaled to
                                                              ' percent, so 0.37 gives 37 and 1.2 gives 100.
                                                              Progress.Value = CInt(Math.Min(p, 1) * 100)
                                                              Progress.Refresh()
                                                          End Sub)
    End Sub

    Private Sub Ticker_Tick() Handles Ticker.Tick
        Dim Length As Integer = Audio.GetLength()
        Dim Pos As Integer = Audio.GetPosition()
        ' Maximum is set before Value, and Value is clamped to it, because TrackBar rejects a
        ' Value above Maximum: a length of 1000 with a position of 1020 gives 1000.
        Position.Maximum = Length
        Position.Value = Math.Min(Pos, Length)
        StatusLabel.Text = Audio.GetMode() & "  " & Pos.ToString() & " / " & Length.ToString() & " ms"
        ' Draws only the meters that RestartLevelMeter made visible, each filling from the left.
        If StereoBox.Checked Then
            Meter.DrawLevel(LeftMeter, AudioRecPlay.GetLevelLeft(), Drawing2D.LinearGradientMode.Horizontal, 0)
            Meter.DrawLevel(RightMeter, AudioRecPlay.GetLevelRight(), Drawing2D.LinearGradientMode.Horizontal, 0)
        Else
            Meter.DrawLevel(MonoMeter, AudioRecPlay.GetLevel(), Drawing2D.LinearGradientMode.Horizontal, 0)
        End If
    End Sub

    Private Sub MainForm_FormClosed() Handles Me.FormClosed
        ' Releases the audio device when the window goes.
        Audio.Close()
    End Sub

End Class
