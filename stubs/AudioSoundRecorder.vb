' Stand-in for the AudioSoundRecorder component, a commercial Windows component that can't be
' had here. It plays the machine's sound devices: a caller describes them through the public
' lists, and the members that EvneTia calls read and change them.

Namespace AudioSoundRecorder

    Public Enum enumErrorCodes
        ERR_NOERROR = 0
        ERR_INVALID_INDEX = 1
    End Enum

    Public Enum enumInputChannelTypes
        ASRINP_UNDEFINED
        ASRINP_MIC_L
        ASRINP_LINEIN
    End Enum

    Public Enum enumCoreAudioDataFlows
        ASRCAF_PLAYBACK
        ASRCAF_CAPTURE
    End Enum

    <Flags>
    Public Enum enumCoreAudioDeviceStates
        ASRCAD_ACTIVE = 1
        ASRCAD_UNPLUGGED = 2
    End Enum

    Public Enum enumCoreAudioDeviceNames
        ASRCADN_NAME
        ASRCADN_DESCRIPTION
        ASRCADN_SOUNDCARD
    End Enum

    Public Enum enumCoreAudioRoles
        ASRCAR_CONSOLE
        ASRCAR_MULTIMEDIA
        ASRCAR_COMMUNICATIONS
    End Enum

    Public Enum enumVolumeScales
        ASRVS_LINEAR
    End Enum

    Public Class InputChannel
        Public Name As String = ""
        Public Type As enumInputChannelTypes
        Public Volume As Integer
    End Class

    Public Class InputDevice
        Public Name As String = ""
        Public ReadOnly Channels As New List(Of InputChannel)
    End Class

    Public Class CoreAudioEndpoint
        Public Flow As enumCoreAudioDataFlows
        Public State As enumCoreAudioDeviceStates = enumCoreAudioDeviceStates.ASRCAD_ACTIVE
        Public Name As String = ""
        Public Description As String = ""
        Public SoundCard As String = ""
        Public MasterVolume As Single
    End Class

    ''' <summary>
    ''' The Core Audio endpoints. Enum takes the endpoints in a state; the other members work on
    ''' that enumeration, by index among its endpoints of one flow.
    ''' </summary>
    Public Class CoreAudioDevices
        Public ReadOnly Endpoints As New List(Of CoreAudioEndpoint)
        Public ReadOnly Defaults As New Dictionary(Of (enumCoreAudioDataFlows, enumCoreAudioRoles), CoreAudioEndpoint)
        Private enumerated As New List(Of CoreAudioEndpoint)

        Public Function [Enum](ByVal state As enumCoreAudioDeviceStates) As enumErrorCodes
            enumerated = Endpoints.Where(Function(e) (e.State And state) <> 0).ToList()
            Return enumErrorCodes.ERR_NOERROR
        End Function

        Private Function Listed(ByVal flow As enumCoreAudioDataFlows) As List(Of CoreAudioEndpoint)
            Return enumerated.Where(Function(e) e.Flow = flow).ToList()
        End Function

        Private Function Item(ByVal flow As enumCoreAudioDataFlows, ByVal index As Integer) As CoreAudioEndpoint
            Dim list As List(Of CoreAudioEndpoint) = Listed(flow)
            Return If(index >= 0 AndAlso index < list.Count, list(index), Nothing)
        End Function

        Public Function CountGet(ByVal flow As enumCoreAudioDataFlows, ByRef count As Integer) As enumErrorCodes
            count = Listed(flow).Count
            Return enumErrorCodes.ERR_NOERROR
        End Function

        Public Function DescGet(ByVal flow As enumCoreAudioDataFlows, ByVal index As Integer, ByVal nameType As enumCoreAudioDeviceNames) As String
            Dim endpoint As CoreAudioEndpoint = Item(flow, index)
            If endpoint Is Nothing Then Return ""
            Select Case nameType
                Case enumCoreAudioDeviceNames.ASRCADN_DESCRIPTION
                    Return endpoint.Description
                Case enumCoreAudioDeviceNames.ASRCADN_SOUNDCARD
                    Return endpoint.SoundCard
                Case Else
                    Return endpoint.Name
            End Select
        End Function

        Public Function DefaultGet(ByVal flow As enumCoreAudioDataFlows, ByVal role As enumCoreAudioRoles, ByRef index As Integer) As enumErrorCodes
            Dim endpoint As CoreAudioEndpoint = Nothing
            Defaults.TryGetValue((flow, role), endpoint)
            index = Listed(flow).IndexOf(endpoint)
            Return enumErrorCodes.ERR_NOERROR
        End Function

        Public Function DefaultSet(ByVal flow As enumCoreAudioDataFlows, ByVal role As enumCoreAudioRoles, ByVal index As Integer) As enumErrorCodes
            Dim endpoint As CoreAudioEndpoint = Item(flow, index)
            If endpoint Is Nothing Then Return enumErrorCodes.ERR_INVALID_INDEX
            Defaults((flow, role)) = endpoint
            Return enumErrorCodes.ERR_NOERROR
        End Function

        Public Function MasterVolumeSet(ByVal flow As enumCoreAudioDataFlows, ByVal index As Integer, ByVal scale As enumVolumeScales, ByVal volume As Single) As enumErrorCodes
            Dim endpoint As CoreAudioEndpoint = Item(flow, index)
            If endpoint Is Nothing Then Return enumErrorCodes.ERR_INVALID_INDEX
            endpoint.MasterVolume = volume
            Return enumErrorCodes.ERR_NOERROR
        End Function
    End Class

    ''' <summary>
    ''' The legacy output and input devices, by index, and the Core Audio endpoints.
    ''' </summary>
    Public Class AudioSoundRecorder
        Public ReadOnly OutputDevices As New List(Of String)
        Public ReadOnly InputDevices As New List(Of InputDevice)
        Public ReadOnly Property CoreAudioDevices As New CoreAudioDevices

        Public Function GetOutputDevicesCount() As Integer
            Return OutputDevices.Count
        End Function

        Public Function GetOutputDeviceDesc(ByVal index As Integer) As String
            Return OutputDevices(index)
        End Function

        Public Function GetInputDevicesCount() As Integer
            Return InputDevices.Count
        End Function

        Public Function GetInputDeviceDesc(ByVal index As Integer) As String
            Return InputDevices(index).Name
        End Function

        Public Function GetInputDeviceChannelsCount(ByVal index As Integer) As Integer
            Return InputDevices(index).Channels.Count
        End Function

        Public Function GetInputDeviceChannelDesc(ByVal index As Integer, ByVal channel As Integer) As String
            Return InputDevices(index).Channels(channel).Name
        End Function

        Public Function GetInputDeviceChannelType(ByVal index As Integer, ByVal channel As Integer) As enumInputChannelTypes
            Return InputDevices(index).Channels(channel).Type
        End Function

        Public Function SetInputDeviceChannelVolume(ByVal index As Integer, ByVal channel As Integer, ByVal volume As Integer) As enumErrorCodes
            InputDevices(index).Channels(channel).Volume = volume
            Return enumErrorCodes.ERR_NOERROR
        End Function
    End Class

End Namespace
