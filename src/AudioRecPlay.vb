' Wraps the Windows MCI string interface in winmm.dll to record, play, seek and query audio
' through named device aliases. It also provides a shared input level meter, a file-length probe,
' a list of wave input devices and a WAV-to-MP3 conversion that runs an external encoder. Each
' instance sends its commands to its own alias, and only Record or OpenFile opens a device under
' that alias, so play, seek and status calls need one of them first. The level meter and the
' length probe use fixed aliases of their own. MCI replies come back in a 256-character
' space-filled buffer and are read with Val, so a failed query yields 0 or an empty string.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Friend Class AudioRecPlay
    ''' <summary>
    ''' Device alias owned by this instance; every instance-level MCI command is addressed to it.
    ''' </summary>
    Dim MediaName As String
    ''' <summary>
    ''' Shared counter bumped by each constructor, so aliases differ between instances in one
    ''' process.
    ''' </summary>
    Shared InstanceID As Integer
    ''' <summary>
    ''' Records the channel choice of the last StartLevelMeter call.
    ''' </summary>
    Shared LevelMeterStereo As Boolean

    '-------------------------------------------------------------------------------
    ' MCI
    '-------------------------------------------------------------------------------
    Private Declare Function mciSendString Lib "winmm.dll" _
                                   Alias "mciSendStringA" _
                                   (ByVal lpstrCommand As String, _
                                    ByVal lpstrReturnString As String, _
                                    ByVal uReturnLength As Integer, _
                                    ByVal hwndCallback As Integer) As Integer

    ''' <summary>
    ''' GetShortPathName returns the number of characters it wrote, and Left cuts the padded buffer
    ''' to that length. For a path that does not exist the call returns 0, giving an empty string.
    ''' </summary>
    Private Shared Function GetShortPathName_Load(ByVal LongPathName As String) As String
        Const MAX_LEN As Integer = 256
        Dim RetVal As Integer = 0
        Dim ShortPath As String = Space(MAX_LEN)
        RetVal = GetShortPathName(LongPathName, ShortPath, MAX_LEN)
        Return Left(ShortPath, RetVal)
    End Function
    ''' <summary>
    ''' The target of a save may not exist yet, so only its directory is shortened and the original
    ''' file name is appended. For "C:\Sound Files\a.wav" the result is the short form of "C:\Sound
    ''' Files" followed by "\a.wav".
    ''' </summary>
    Private Shared Function GetShortPathName_Save(ByVal LongPathName As String) As String
        Const MAX_LEN As Integer = 256
        Dim Filename As String = Path.GetFileName(LongPathName)
        Dim DirPath As String = Path.GetDirectoryName(Path.GetFullPath(LongPathName))
        Dim RetVal As Integer = 0
        Dim ShortPath As String = Space(MAX_LEN)
        RetVal = GetShortPathName(DirPath, ShortPath, MAX_LEN)
        ShortPath = Left(ShortPath, RetVal)
        Return ShortPath & "\" & Filename
    End Function


    Private Declare Function GetShortPathName Lib "kernel32" _
                                              Alias "GetShortPathNameA" _
                                             (ByVal lpszLongPath As String, _
                                              ByVal lpszShortPath As String, _
                                              ByVal cchBuffer As Integer) As Integer


    '-------------------------------------------------------------------------------
    ' INSTANCING
    '-------------------------------------------------------------------------------
    Friend Sub New()
        ' The counter is incremented before use, so the first instance ends in 1. Process id 4321
        ' and a third instance give "media43213", with no separator between the parts.
        InstanceID += 1
        MediaName = "media" & Process.GetCurrentProcess.Id.ToString & InstanceID.ToString()
    End Sub

    '-------------------------------------------------------------------------------
    ' LEVEL METER
    '-------------------------------------------------------------------------------
    Friend Shared Sub StartLevelMeter(Optional ByVal source As Integer = -1, Optional ByVal stereo As Boolean = False)
        LevelMeterStereo = stereo
        ' Closing first lets a repeated call reopen the alias, which an open device would
        ' otherwise block. The meter opens a new buffer but never records, since the level status
        ' reads the live input.
        mciSendString("close wavelevel", "", 0, 0)
        mciSendString("open new type waveaudio alias wavelevel", "", 0, 0)
        If stereo Then
            ' Alignment is bytes per frame: 2 channels × 2 bytes = 4, and 4 × 22050 = 88200 bytes
            ' per second. Mono gives 2 × 22050 = 44100.
            mciSendString("set wavelevel alignment 4 channels 2 bitspersample 16 samplespersec 22050 bytespersec 88200", "", 0, 0)
        Else
            mciSendString("set wavelevel alignment 2 channels 1 bitspersample 16 samplespersec 22050 bytespersec 44100", "", 0, 0)
        End If
        mciSendString("set wavelevel input " & source.ToString(), "", 0, 0)
    End Sub

    Friend Shared Function GetLevel() As Single
        Dim ReturnString As String
        ReturnString = Space(256)
        mciSendString("status wavelevel level", ReturnString, 256, 0)
        ' Val stops at the first non-numeric character, so padding is ignored. Dividing by 32768
        ' scales a 16-bit peak to about 0..1.
        Return Val(ReturnString) / 32768
    End Function

    Friend Shared Function GetLevelLeft() As Single
        Dim ReturnString As String
        ReturnString = Space(256)
        mciSendString("status wavelevel level", ReturnString, 256, 0)
        ' The reply packs one channel in the low 16 bits and the other in the high 16 bits. A
        ' reply of 1073758208 (hex 40004000) gives 16384 here and 16384 in GetLevelRight, so 0.5
        ' for each.
        Return (CInt(Val(ReturnString)) And 65535) / 32768
    End Function

    Friend Shared Function GetLevelRight() As Single
        Dim ReturnString As String
        ReturnString = Space(256)
        mciSendString("status wavelevel level", ReturnString, 256, 0)
        Return (CInt(Val(ReturnString)) >> 16) / 32768
    End Function

    '-------------------------------------------------------------------------------
    ' FILE
    '-------------------------------------------------------------------------------
    Friend Shared Function GetFileLengthMillisec(ByVal filename As String) As Integer
        Dim Ret As Integer
        Dim ReturnString As String
        filename = GetShortPathName_Load(filename)
        ' Uses its own temporary alias so that no instance device is disturbed. The file is opened
        ' as waveaudio and, if that fails, as mpegvideo. No time format is set, so the length is
        ' in the device's default format. If neither open succeeds the status reply stays blank
        ' and 0 is returned.
        mciSendString("close getfilelength", "", 0, 0)
        Ret = mciSendString("open """ & filename & """ type waveaudio alias getfilelength", "", 0, 0)
        If Ret <> 0 Then
            Ret = mciSendString("open """ & filename & """ type mpegvideo alias getfilelength", "", 0, 0)
        End If
        ReturnString = Space(256)
        mciSendString("status getfilelength length", ReturnString, 256, 0)
        mciSendString("close getfilelength", "", 0, 0)
        Return CInt(Val(ReturnString))
    End Function

    Friend Sub SetFormat(ByVal Stereo As Boolean, ByVal Bits16 As Boolean, ByVal SamplesPerSec As Integer)
        Dim Channels As Integer = If(Stereo, 2, 1)
        Dim BitsPerSample As Integer = If(Bits16, 16, 8)
        ' Alignment is bytes per frame. For stereo, 16-bit, 44100 Hz: 2 channels, alignment 4,
        ' 176400 bytes per second. Because it targets this instance's alias, it only takes effect
        ' after the device is open, as Record does.
        Dim Alignment As Integer = Channels * If(Bits16, 2, 1)
        Dim ss As String = " alignment " & Alignment.ToString()
        ss &= " channels " & Channels.ToString()
        ss &= " bitspersample " & BitsPerSample.ToString()
        ss &= " samplespersec " & SamplesPerSec.ToString()
        ss &= " bytespersec " & (Alignment * SamplesPerSec).ToString()
        mciSendString("set " & MediaName & ss, "", 0, 0)
    End Sub

    '-------------------------------------------------------------------------------
    ' RECORD
    '-------------------------------------------------------------------------------
    Friend Sub Record(ByVal Stereo As Boolean, ByVal Bits16 As Boolean, ByVal SamplesPerSec As Integer, _
                      Optional ByVal source As Integer = -1)
        Dim Attempt As Integer

        ' Closing the alias discards any earlier unsaved recording before a new empty buffer is
        ' opened. The millisecond time format makes position, length and seek values in
        ' milliseconds for this device.
        mciSendString("close " & MediaName, "", 0, 0)
        mciSendString("open new type waveaudio alias " & MediaName, "", 0, 0)
        mciSendString("set " & MediaName & " time format milliseconds", "", 0, 0)
        SetFormat(Stereo, Bits16, SamplesPerSec)
        mciSendString("set " & MediaName & " input " & source.ToString(), "", 0, 0)
        mciSendString("record " & MediaName, "", 0, 0)

        ' Polls up to 20 times at 100 ms, about two seconds, until the mode reads "recording". It
        ' returns either way and blocks the calling thread meanwhile.
        For Attempt = 1 To 20
            Thread.Sleep(100)
            If IsRecording() Then Exit For
        Next
    End Sub

    Friend Sub [Stop]()
        ' The device stays open, so Save or Play can follow.
        mciSendString("stop " & MediaName, "", 0, 0)
    End Sub

    Friend Sub Save(ByVal filename As String)
        ' Save writes the buffer and then closes the alias, so playing the result needs OpenFile.
        filename = GetShortPathName_Save(filename)
        mciSendString("save " & MediaName & " """ & filename & """", "", 0, 0)
        mciSendString("close " & MediaName, "", 0, 0)
    End Sub

    '-------------------------------------------------------------------------------
    ' PLAY
    '-------------------------------------------------------------------------------
    Friend Sub Close()
        mciSendString("close " & MediaName, "", 0, 0)
    End Sub
    Friend Sub OpenFile(ByVal filename As String)
        Dim Ret As Integer
        filename = GetShortPathName_Load(filename)
        ' Uses the same waveaudio-then-mpegvideo fallback as GetFileLengthMillisec. Unlike Record,
        ' it sets no time format.
        mciSendString("close " & MediaName, "", 0, 0)
        Ret = mciSendString("open """ & filename & """ type waveaudio alias " & MediaName, "", 0, 0)
        If Ret = 0 Then Exit Sub
        mciSendString("open """ & filename & """ type mpegvideo alias " & MediaName, "", 0, 0)
    End Sub

    Friend Sub Play(Optional ByVal FromMillisec As Integer = 0, Optional ByVal ToMillisec As Integer = 0)
        Dim ss As String = ""
        ' Zero or negative bounds are left out. Play() runs from the current position to the end,
        ' and Play(1500) runs from 1500 to the end.
        If FromMillisec > 0 Then ss &= " from " & FromMillisec.ToString()
        If ToMillisec > 0 Then ss &= " to " & ToMillisec.ToString()
        mciSendString("play " & MediaName & ss, "", 0, 0)
    End Sub

    Friend Function GetPosition() As Integer
        Dim s As String = Space(256)
        mciSendString("status " & MediaName & " position", s, 256, 0)
        Return CInt(Val(s))
    End Function

    Friend Function GetLength() As Integer
        Dim s As String = Space(256)
        mciSendString("status " & MediaName & " length", s, 256, 0)
        Return CInt(Val(s))
    End Function

    Friend Function GetMode() As String
        Dim s As String = Space(256)
        mciSendString("status " & MediaName & " mode", s, 256, 0)
        ' The reply buffer can hold a null terminator and trailing spaces, and both must go before
        ' the exact string comparisons below. With no open device the result is empty.
        Return s.Replace(vbNullChar, "").Trim()
    End Function
    Friend Function IsPlaying() As Boolean
        Return GetMode() = "playing"
    End Function
    Friend Function IsPaused() As Boolean
        Return GetMode() = "paused"
    End Function
    Friend Function IsStopped() As Boolean
        Return GetMode() = "stopped"
    End Function
    Friend Function IsReady() As Boolean
        ' True for any mode but "not ready", including the empty reply when nothing is open.
        Return GetMode() <> "not ready"
    End Function
    Friend Function IsRecording() As Boolean
        Return GetMode() = "recording"
    End Function

    Friend Sub SetVolume(ByVal volume As Integer)
        mciSendString("setaudio " & MediaName & " volume to " & volume.ToString(), "", 0, 0)
    End Sub
    Public Sub SetBalance(ByVal balance As Integer)
        ' Balance runs 0..1000 and splits between the channels. At 500 both channels get 500, and
        ' at 0 the left gets 1000 and the right 0.
        mciSendString("setaudio " & MediaName & " left volume to " & (1000 - balance).ToString(), "", 0, 0)
        mciSendString("setaudio " & MediaName & " right volume to " & balance.ToString(), "", 0, 0)
    End Sub

    Friend Sub Pause()
        mciSendString("pause " & MediaName, "", 0, 0)
    End Sub
    Friend Sub [Resume]()
        mciSendString("resume " & MediaName, "", 0, 0)
    End Sub

    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread.
    ''' </summary>
    Private WithEvents SeekTimer As New System.Windows.Forms.Timer
    Dim SeekRepetitionLimitedMS As Integer
    ''' <summary>
    ''' Each call stops playback and restarts the timer. During a burst of calls, such as dragging a
    ''' slider, only the last position is sought and played, once the calls pause for one interval.
    ''' </summary>
    Friend Sub SeekAndPlay_RepetitionLimited(ByVal millisec As Integer)
        [Stop]()
        SeekRepetitionLimitedMS = millisec
        SeekTimer.Stop()
        SeekTimer.Start()
        SeekTimer.Interval = 50
    End Sub
    Private Sub SeekTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles SeekTimer.Tick
        ' Stopping first makes each burst trigger exactly one seek and play.
        SeekTimer.Stop()
        Seek(SeekRepetitionLimitedMS)
        Play()
    End Sub

    Friend Sub Seek(ByVal millisec As Integer)
        Dim Length As Integer = GetLength()
        ' A request beyond the end is clamped: with a length of 5000, a request of 7000 seeks to
        ' 5000.
        If millisec > Length Then millisec = Length
        mciSendString("seek " & MediaName & " to " & millisec.ToString(), "", 0, 0)
    End Sub
    Friend Sub SeekToStart()
        mciSendString("seek " & MediaName & " to start", "", 0, 0)
    End Sub
    Friend Sub SeekToEnd()
        mciSendString("seek " & MediaName & " to end", "", 0, 0)
    End Sub


    '-------------------------------------------------------------------------------
    ' WAV TO MP3
    '-------------------------------------------------------------------------------
    Friend Sub WavToMp3(ByVal WavFile As String, _
                        Optional ByVal Bitrate As Integer = 128, _
                        Optional ByVal Stereo As Boolean = True, _
                        Optional ByVal Quality As Integer = 3, _
                        Optional ByVal LowPassFreq As Integer = 0, _
                        Optional ByVal Priority As Integer = 2, _
                        Optional ByVal ProgressCallbackFunction As Action(Of Single) = Nothing)

        Dim Mp3File As String = Path.ChangeExtension(WavFile, ".mp3")
        ' Removes an old output so its size is not read as progress. File.Delete does nothing when
        ' the file is absent.
        IO.File.Delete(Mp3File)

        Dim proc As New Process()
        proc.StartInfo.Arguments = "-b " & Bitrate.ToString() & " "
        If Not Stereo Then proc.StartInfo.Arguments &= " -m m "
        proc.StartInfo.Arguments &= "-q " & Quality.ToString() & " "
        proc.StartInfo.Arguments &= "--priority " & Priority.ToString() & " "
        ' The lowpass option is passed only for 50..50000, so the default 0 leaves it out. Mono
        ' mode is added only when Stereo is False.
        If LowPassFreq >= 50 And LowPassFreq <= 50000 Then proc.StartInfo.Arguments &= "--lowpass " & LowPassFreq.ToString("0") & " "
        proc.StartInfo.Arguments &= """" & WavFile & """ """ & Mp3File & """"
        proc.StartInfo.FileName = Application.StartupPath & "\lame.exe"
        proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

        proc.Start()

        '-----------------------------------------------
        ' progress bar
        '-----------------------------------------------
        Dim n As Integer = GetFileLengthMillisec(WavFile)
        ' Expected output size in bytes is milliseconds × kbit/s ÷ 8, plus 1024 bytes of slack.
        ' For 60000 ms at 128 this gives 960000 + 1024 = 961024. The callback receives the current
        ' MP3 size divided by that figure.
        Dim nMax As Single = n * Bitrate / 8.0F + 1024.0F
        ' Do…Loop While runs at least once and then polls every 100 ms until the encoder exits, so
        ' the caller is blocked for the whole conversion.
        Do
            If ProgressCallbackFunction IsNot Nothing AndAlso nMax > 0 Then
                Dim FileLength As Long
                If File.Exists(Mp3File) Then FileLength = My.Computer.FileSystem.GetFileInfo(Mp3File).Length
                ProgressCallbackFunction(FileLength / nMax)
            End If
            Thread.Sleep(100)
        Loop While Not proc.HasExited
        proc.Dispose()
    End Sub

    '-------------------------------------------------------------------------------
    ' MICROPHONES LIST
    '-------------------------------------------------------------------------------
    Private Declare Function waveInGetNumDevs Lib "winmm.dll" () As Integer

    ''' <summary>
    ''' Sequential ANSI layout matching what waveInGetDevCapsA fills in, with the device name in a
    ''' fixed 32-character field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Structure WAVEINCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved1 As Short
    End Structure

    Private Declare Function waveInGetDevCaps Lib "winmm.dll" Alias "waveInGetDevCapsA" (ByVal DeviceID As Integer, _
        ByRef Caps As WAVEINCAPS, ByVal Size As Integer) As Integer

    Friend Shared Function GetDevNames() As String()
        ' One slot per input device index. With no devices the bounds are 0 To -1, so an empty
        ' array is returned.
        Dim devs(0 To waveInGetNumDevs - 1) As String
        Dim Caps As New WAVEINCAPS
        For Dev As Integer = 0 To waveInGetNumDevs - 1
            waveInGetDevCaps(Dev, Caps, Marshal.SizeOf(Caps))
            devs(Dev) = Caps.szPname.Trim()
        Next
        Return devs
    End Function


End Class
