Imports System.IO
Imports AudioSoundRecorder
Imports EvneTia.EvneTia

''' <summary>
''' Does the recorder program's part: describes the devices of a device-list file to the
''' AudioSoundRecorder component, then routes the sound for each mode on the command line.
''' Usage: Example.exe DEVICE-FILE MODE [MODE ...], with modes SystemSound,
''' SystemSoundAndMicrophone, Microphone and DeviceSound.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Builds a recorder from a device-list file of pipe-separated lines whose first field names
    ''' the kind: output, input or endpoint. Other kinds are skipped, and a line with too few fields
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public Function LoadRecorder(ByVal deviceFile As String) As AudioSoundRecorder.AudioSoundRecorder
        Dim recorder As New AudioSoundRecorder.AudioSoundRecorder
        For Each line As String In File.ReadAllLines(deviceFile)
            ' Blankness is tested on the trimmed line, but the # is tested on the raw line.
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim fields() As String = line.Split("|"c).Select(Function(field) field.Trim()).ToArray()
            Select Case fields(0)
                Case "output"
                    recorder.OutputDevices.Add(fields(1))
                Case "input"
                    ' Input lines with the same device name share one InputDevice, so two lines
                    ' naming Mic give one device with two channels in file order.
                    Dim device As InputDevice = recorder.InputDevices.FirstOrDefault(Function(d) d.Name = fields(1))
                    If device Is Nothing Then
                        device = New InputDevice With {.Name = fields(1)}
                        recorder.InputDevices.Add(device)
                    End If
                    ' The fourth field gains the ASRINP_ prefix, so LINEIN becomes ASRINP_LINEIN;
                    ' an unknown name makes Enum.Parse throw.
                    device.Channels.Add(New InputChannel With {.Name = fields(2), .Type = [Enum].Parse(GetType(enumInputChannelTypes), "ASRINP_" & fields(3))})
                Case "endpoint"
                    ' Flow is not set, so every endpoint from the file keeps the field default
                    ' ASRCAF_PLAYBACK.
                    Dim endpoint As New CoreAudioEndpoint With {.Name = fields(1), .Description = fields(2), .SoundCard = fields(3)}
                    recorder.CoreAudioDevices.Endpoints.Add(endpoint)
                    ' A fifth field of default makes this endpoint the playback default for each
                    ' role; a later such line replaces it.
                    If fields.Length > 4 AndAlso fields(4) = "default" Then
                        For Each role As enumCoreAudioRoles In [Enum].GetValues(GetType(enumCoreAudioRoles))
                            recorder.CoreAudioDevices.Defaults((enumCoreAudioDataFlows.ASRCAF_PLAYBACK, role)) = endpoint
                        Next
                    End If
            End Select
        Next
        ' The recorder lists the active endpoints for its own device lists.
        recorder.CoreAudioDevices.Enum(enumCoreAudioDeviceStates.ASRCAD_ACTIVE)
        Return recorder
    End Function

    Private Sub PrintState()
        Console.WriteLine("  default output: " & CoreAudio.DefaultDevice.getDefaultPlaybackDevice())
        Console.WriteLine("  helpers running: " & Process.GetProcessesByName(CoreAudio.ZenvitorAudioRepeater).Length)
    End Sub

    ''' <summary>
    ''' Returns 2 when the file or every mode is missing and 0 after the run; a bad file or mode
    ''' name throws instead.
    ''' </summary>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example.exe DEVICE-FILE MODE [MODE ...]")
            Return 2
        End If

        Dim audio As New CoreAudio(LoadRecorder(args(0)), Path.GetFullPath("EvneTia.log"))
        Console.Write(audio.PlaybackDevice.ToString())
        Console.Write(audio.RecordingDevice.ToString())

        For Each mode As String In args.Skip(1)
            ' Modes run in command-line order on the one CoreAudio object, and their names must
            ' match RecordFrom members exactly, case included.
            Dim result As Boolean = audio.Start([Enum].Parse(GetType(RecordFrom), mode))
            Console.WriteLine("Start(" & mode & "): " & result & ", LastError: " & CoreAudio.AudioRepeater.LastError)
            PrintState()
        Next

        audio.Stop()
        Console.WriteLine("Stop")
        PrintState()
        Return 0
    End Function

End Module
