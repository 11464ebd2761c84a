Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes and reads the short 16-bit PCM WAV files of the tests. Its shared constructor makes the two
''' input devices that the winmm stand-in reads from WINMM_INPUT when it loads, so every test class
''' that calls AudioRecPlay inherits it.
''' </summary>
Public MustInherit Class AudioTest
    Protected Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "valletra-tests")

    Shared Sub New()
        Directory.CreateDirectory(Folder)
        ' Louder on the left: the mono mix-down peaks at (16384 + 4096) / 2 = 10240.
        MakeWav(Path.Combine(Folder, "voice.wav"), 1000, 8000, 16384, 4096)
        MakeWav(Path.Combine(Folder, "tone.wav"), 1000, 8000, 1000)
        Environment.SetEnvironmentVariable("WINMM_INPUT", Path.Combine(Folder, "voice.wav") & ":" & Path.Combine(Folder, "tone.wav"))
    End Sub

    ''' <summary>A square wave with one peak per channel.</summary>
    Protected Shared Function MakeWav(ByVal filename As String, ByVal millisec As Integer, ByVal rate As Integer, ByVal ParamArray peaks() As Short) As String
        Dim size As Integer = (millisec * rate \ 1000) * peaks.Length * 2
        Using w As New BinaryWriter(File.Create(filename))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + size) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(peaks.Length)) : w.Write(rate)
            w.Write(rate * peaks.Length * 2) : w.Write(CShort(peaks.Length * 2)) : w.Write(CShort(16))
            w.Write("data".ToCharArray()) : w.Write(size)
            For i As Integer = 0 To millisec * rate \ 1000 - 1
                For Each p As Short In peaks
                    w.Write(If(i Mod 2 = 0, p, -p))
                Next
            Next
        End Using
        Return filename
    End Function

    ''' <summary>The samples of a WAV that the stand-in wrote (44-byte header), and its format.</summary>
    Protected Shared Function ReadWav(ByVal filename As String, ByRef channels As Integer, ByRef bits As Integer, ByRef rate As Integer) As Integer()
        Dim b() As Byte = File.ReadAllBytes(filename)
        channels = BitConverter.ToInt16(b, 22) : rate = BitConverter.ToInt32(b, 24) : bits = BitConverter.ToInt16(b, 34)
        Dim samples(BitConverter.ToInt32(b, 40) \ (bits \ 8) - 1) As Integer
        For i As Integer = 0 To samples.Length - 1
            samples(i) = If(bits = 16, BitConverter.ToInt16(b, 44 + 2 * i), b(44 + i) - 128)
        Next
        Return samples
    End Function

    ''' <summary>Runs the WinForms timers until the condition holds, for at most 3 seconds.</summary>
    Protected Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If sw.ElapsedMilliseconds > 3000 Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Class
