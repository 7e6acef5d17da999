''' <summary>
''' Settings of the audio-repeater helper's command line.
''' </summary>
Public Class AudioRepeaterArgs

    ''' <summary>
    ''' Members are numbered 0 to 4 in declaration order.
    ''' </summary>
    Public Enum Channel
        Mono
        Stereo
        Surround
        FiveOneSurround
        SevenOneHomeTheater
    End Enum

    Public Enum Priority
        Normal
        High
        Realtime
    End Enum

    ''' <summary>
    ''' Defaults describe 16-bit stereo at 44100 Hz with eight 500 ms buffers at normal priority; no
    ''' setter checks a range.
    ''' </summary>
    Public Property SamplingRate As Integer = 44100
    Public Property BitsPerSample As Integer = 16
    Public Property BufferMs As Integer = 500
    Public Property Buffers As Integer = 8
    Public Property Channels As Channel = Channel.Stereo
    Public Property PriorityLevel As Priority = Priority.Normal

End Class
