''' <summary>
''' Plain records of one playback device and of one recording device-and-channel pair. Their strings
''' start as empty rather than Nothing, and the device type starts as Playback_Speakers for playback
''' and Unknown for recording.
''' </summary>
Public Class PlaybackDeviceInfo
    Public Property ID As Integer
    Public Property FullName As String = ""
    Public Property Description As String = ""
    Public Property SoundCard As String = ""
    Public Property DeviceType As DeviceType = DeviceType.Playback_Speakers
End Class

''' <summary>
''' One entry per device and channel pair.
''' </summary>
Public Class RecordingDeviceInfo
    Public Property ID As Integer
    Public Property FullName As String = ""
    Public Property Description As String = ""
    Public Property SoundCard As String = ""
    Public Property DeviceType As DeviceType = DeviceType.Unknown
    Public Property ChannelID As Integer
    Public Property ChannelName As String = ""
    Public Property ChannelType As AudioSoundRecorder.enumInputChannelTypes
End Class
