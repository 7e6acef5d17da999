Imports System.IO
Imports AudioSoundRecorder
Imports EvneTia.EvneTia
Imports Microsoft.Win32

''' <summary>
''' CoreAudio keeps shared state (ASR, isXP, the repeater's last arguments), so tests run one at a
''' time (xunit.runner.json). Each test starts from the sample machine of example/devices.txt,
''' described to the recorder component as the example program does, and ends the helpers that
''' it started.
''' </summary>
Public MustInherit Class RecorderTest
    Implements IDisposable

    Protected Const SoundMapper As String = "Software\Microsoft\Multimedia\Sound Mapper"
    Protected ReadOnly LogFile As String = Path.GetTempFileName()
    Protected ReadOnly Recorder As AudioSoundRecorder.AudioSoundRecorder = Example.Program.LoadRecorder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.txt"))

    Public Sub New()
        ResetMachine()
    End Sub

    ''' <summary>
    ''' Back to the test folder and the newer-Windows path, with no Sound Mapper key.
    ''' </summary>
    Private Shared Sub ResetMachine()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        CoreAudio.isXP = False
        Registry.CurrentUser.DeleteSubKeyTree(SoundMapper, False)
    End Sub

    ''' <summary>
    ''' How many helpers run, once that count has settled on the expected one or a second has passed.
    ''' </summary>
    Protected Shared Function HelperCount(ByVal expected As Integer) As Integer
        Dim count As Integer
        For attempt As Integer = 1 To 50
            count = Process.GetProcessesByName(CoreAudio.ZenvitorAudioRepeater).Length
            If count = expected Then Exit For
            Threading.Thread.Sleep(20)
        Next
        Return count
    End Function

    ''' <summary>
    ''' The index of the default playback endpoint for each role.
    ''' </summary>
    Protected Function DefaultOutputs() As Integer()
        Return [Enum].GetValues(GetType(enumCoreAudioRoles)).Cast(Of enumCoreAudioRoles).Select(
            Function(role)
                Dim index As Integer
                Recorder.CoreAudioDevices.DefaultGet(enumCoreAudioDataFlows.ASRCAF_PLAYBACK, role, index)
                Return index
            End Function).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        CoreAudio.AudioRepeater.killProcess()
        ResetMachine()
        File.Delete(LogFile)
    End Sub

End Class
