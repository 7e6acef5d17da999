' Defines enumerations for choosing video or audio recording, which sound sources to capture, and
' what kind of audio device is involved.
Option Strict Off
Option Explicit On

Imports Rect = System.Drawing.Rectangle
Imports Point = System.Drawing.Point
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Public Enum RecordType
    Video
    Audio
End Enum

Public Enum RecordFrom
    SystemSound
    DeviceSound
    BothSystemAndDevice
    ''' <summary>
    ''' These aliases share underlying values, so Microphone equals DeviceSound.
    ''' </summary>
    Microphone = DeviceSound
    SystemSoundAndMicrophone = BothSystemAndDevice
End Enum

Public Enum DeviceType
    Playback_Speakers
    Playback_SpeakersDefault
    Playback_ZenvitorDevice
    Recording_Microphone
    Recording_ZenvitorDevice
    Unknown
End Enum
