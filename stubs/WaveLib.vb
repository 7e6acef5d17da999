' Stand-in for WaveLib's AudioMixer, the Windows mixer that EvneTia asks for the default device
' on XP. A caller sets the device names and default id of each mixer type.

Namespace WaveLib.AudioMixer

    Public Enum MixerType
        Recording
        Playback
    End Enum

    Public Class Mixer
        Public Shared ReadOnly Property DevicesOf As New Dictionary(Of MixerType, List(Of String)) From {{MixerType.Recording, New List(Of String)}, {MixerType.Playback, New List(Of String)}}
        Public Shared ReadOnly Property DeviceIdDefaultOf As New Dictionary(Of MixerType, Integer) From {{MixerType.Recording, 0}, {MixerType.Playback, 0}}

        Private ReadOnly type As MixerType

        Public Sub New(ByVal type As MixerType)
            Me.type = type
        End Sub

        Public ReadOnly Property Devices As List(Of String)
            Get
                Return DevicesOf(type)
            End Get
        End Property

        Public ReadOnly Property DeviceIdDefault As Integer
            Get
                Return DeviceIdDefaultOf(type)
            End Get
        End Property
    End Class

End Namespace
