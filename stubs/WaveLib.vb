' Stand-in for WaveLib's AudioMixer, the Windows mixer that EvneTia asks for the default device
' on XP. A caller sets its device names and default id.

Namespace WaveLib.AudioMixer

    Public Enum MixerType
        Recording
    End Enum

    Public Class Mixer
        Public Shared ReadOnly Property Devices As New List(Of String)
        Public Shared Property DeviceIdDefault As Integer

        Public Sub New(ByVal type As MixerType)
        End Sub
    End Class

End Namespace
