' A plain stand-in for the BASS audio library's .NET wrapper (Un4seen.Bass), written for this
' project; not the real library. It plays nothing: it keeps a table of streams (one exists only
' for a file that exists on disk), prints "[bass] play <file> at <pos>" when one is played, and
' reports it active for 1500 ms after play (until stopped when it loops), then stopped.

Namespace Un4seen.Bass

    <Flags>
    Public Enum BASSInit
        BASS_DEVICE_3D = 4
    End Enum

    <Flags>
    Public Enum BASSFlag
        BASS_SAMPLE_MONO = 2
        BASS_SAMPLE_LOOP = 4
        BASS_SAMPLE_3D = 8
    End Enum

    Public Enum BASSActive
        BASS_ACTIVE_STOPPED = 0
        BASS_ACTIVE_PLAYING = 1
    End Enum

    Public Class BASS_3DVECTOR
        Public x As Single
        Public y As Single
        Public z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.x = x : Me.y = y : Me.z = z
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", x, y, z)
        End Function
    End Class

    Public NotInheritable Class Bass
        Public Const PLAY_MS As Integer = 1500

        Private Class TStream
            Public File As String
            Public Looping As Boolean
            Public Pos As New BASS_3DVECTOR(0, 0, 0)
            Public PlayStart As DateTime = DateTime.MinValue
        End Class

        Private Shared bInit As Boolean = False
        Private Shared nextHandle As Integer = &H10001
        Private Shared ReadOnly streams As New Dictionary(Of Integer, TStream)

        Private Sub New()
        End Sub

        ' False when already initialised, as the library answers.
        Public Shared Function BASS_Init(device As Integer, freq As Integer, flags As BASSInit, win As IntPtr) As Boolean
            If bInit Then Return False
            bInit = True
            Return True
        End Function

        ' A handle, or 0 when BASS is not initialised or the file does not exist.
        Public Shared Function BASS_StreamCreateFile(file As String, offset As Long, length As Long, flags As BASSFlag) As Integer
            If Not bInit OrElse String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Return 0
            Dim h As Integer = nextHandle
            nextHandle += 1
            streams(h) = New TStream With {.File = file, .Looping = (flags And BASSFlag.BASS_SAMPLE_LOOP) <> 0}
            Return h
        End Function

        Public Shared Function BASS_ChannelSet3DPosition(handle As Integer, pos As BASS_3DVECTOR, orient As BASS_3DVECTOR, vel As BASS_3DVECTOR) As Boolean
            If Not streams.ContainsKey(handle) Then Return False
            If pos IsNot Nothing Then streams(handle).Pos = New BASS_3DVECTOR(pos.x, pos.y, pos.z)
            Return True
        End Function

        Public Shared Function BASS_Set3DPosition(pos As BASS_3DVECTOR, vel As BASS_3DVECTOR, front As BASS_3DVECTOR, top As BASS_3DVECTOR) As Boolean
            Return bInit
        End Function

        Public Shared Sub BASS_Apply3D()
        End Sub

        Public Shared Function BASS_ChannelPlay(handle As Integer, restart As Boolean) As Boolean
            If Not streams.ContainsKey(handle) Then Return False
            Dim s As TStream = streams(handle)
            s.PlayStart = DateTime.Now
            Console.WriteLine("[bass] play " & s.File & " at " & s.Pos.ToString())
            Return True
        End Function

        Public Shared Function BASS_ChannelIsActive(handle As Integer) As BASSActive
            If Not streams.ContainsKey(handle) Then Return BASSActive.BASS_ACTIVE_STOPPED
            Dim s As TStream = streams(handle)
            If s.PlayStart = DateTime.MinValue Then Return BASSActive.BASS_ACTIVE_STOPPED
            If s.Looping OrElse DateTime.Now.Subtract(s.PlayStart).TotalMilliseconds < PLAY_MS Then Return BASSActive.BASS_ACTIVE_PLAYING
            Return BASSActive.BASS_ACTIVE_STOPPED
        End Function

        Public Shared Function BASS_ChannelStop(handle As Integer) As Boolean
            If Not streams.ContainsKey(handle) Then Return False
            streams(handle).PlayStart = DateTime.MinValue
            Return True
        End Function

        Public Shared Function BASS_StreamFree(handle As Integer) As Boolean
            Return streams.Remove(handle)
        End Function
    End Class

End Namespace
