' Switches the Windows default playback output between a real device and a virtual device, and
' runs external repeater helper processes that copy audio between recording and playback
' endpoints. The CoreAudio constructor stores the shared AudioSoundRecorder instance and lists
' devices through the nested Playback and Recording classes. It then pairs the virtual playback
' device with the line-in channel of the virtual recording device on the same sound card. Start
' picks the default output through DefaultDevice, then launches or reuses helpers through
' AudioRepeater; Stop restores the real output and kills the helpers. Windows versions before 6
' use the registry and wave-out lists, and later versions use the library's endpoint API. The
' shared ASR and isXP values must be set by the constructor before any nested class is used.
Imports System.IO
Imports System.Text

Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Diagnostics
Imports WaveLib.AudioMixer

Public Class CoreAudio

    ''' <summary>
    ''' Executable name passed to Shell for each helper. It is also the name given to
    ''' Process.GetProcessesByName when helpers are counted or killed.
    ''' </summary>
    Public Const ZenvitorAudioRepeater As String = "ZenvitorAudioRepeater.dll"
    ''' <summary>
    ''' Marker substring that flags a device as virtual. It is matched with Contains, so any device
    ''' whose name includes it counts as virtual and is left out of the real default-device results.
    ''' </summary>
    Public Const ZenvitorAudioDevice As String = "Zenvitor_AudioDevice"

    ''' <summary>
    ''' Shared, so the nested classes and DefaultDevice can branch on it. True for OS major versions
    ''' below 6, which use the registry and wave-out paths instead of endpoint roles.
    ''' </summary>
    Public Shared Property isXP As Boolean = False

    Public ReadOnly Property Version() As String
        Get
            Return "20130109"
        End Get
    End Property

    ''' <summary>
    ''' Filled by the constructor. Start and Stop pass it to DefaultDevice, which reads its default
    ''' and virtual IDs and names.
    ''' </summary>
    Public Property PlaybackDevice As Playback = Nothing
    Public Property RecordingDevice As Recording = Nothing
    ''' <summary>
    ''' Repeater settings (rate, bits, channels, buffers, priority) that AudioRepeater.Start turns
    ''' into helper command-line switches. Callers may change them between Start calls.
    ''' </summary>
    Public Property AudioRepeaterArgs As AudioRepeaterArgs = Nothing

    ''' <summary>
    ''' Shared library instance used by Playback, Recording and DefaultDevice. It is Nothing until a
    ''' CoreAudio is constructed, so constructing the nested classes first makes every ASR call fail
    ''' inside their Try blocks.
    ''' </summary>
    Public Shared Property ASR() As AudioSoundRecorder.AudioSoundRecorder = Nothing

    Public Sub New(ByVal AudioSoundRecorder As AudioSoundRecorder.AudioSoundRecorder, Optional LogFile As String = "", Optional Debug As Boolean = False)
        Try

            ' Must run before the Playback and Recording constructors, because both, and
            ' getDefaultPlaybackDevice, choose their enumeration path from this flag.
            isXP = (Environment.OSVersion.Version.Major < 6)

            ' Set before the first Log call so every later message goes to the caller's log file.
            Tools.fileLog = LogFile

            Log("===============================================================")
            Log("New EvneTia")
            Log("Operating system: " & Tools.GetOSDisplayString)

            ' Init

            ASR = AudioSoundRecorder

            AudioRepeaterArgs = New AudioRepeaterArgs

            ' Params

            PlaybackDevice = New Playback
            ' Both constructors read the shared ASR assigned just above. Playback also asks
            ' DefaultDevice for the current real default while it lists devices.
            RecordingDevice = New Recording

            ' Finds the first recording/playback pair where both sound-card names contain the
            ' marker, the two names are equal, and the recording channel is line-in. For example,
            ' recording "Line In (X Card)" has SoundCard "X Card" and pairs only with a playback
            ' entry whose SoundCard is also "X Card".
            For Each recd As RecordingDeviceInfo In RecordingDevice.Devices

                For Each playd As PlaybackDeviceInfo In PlaybackDevice.Devices

                    If recd.SoundCard.Contains(ZenvitorAudioDevice) AndAlso playd.SoundCard.Contains(ZenvitorAudioDevice) AndAlso recd.SoundCard = playd.SoundCard AndAlso recd.ChannelType = Global.AudioSoundRecorder.enumInputChannelTypes.ASRINP_LINEIN Then

                        ' The first qualifying pair wins. Later matches are ignored once
                        ' HasVirtualPlaybackDevice is set.
                        If PlaybackDevice.HasVirtualPlaybackDevice = False Then

                            PlaybackDevice.VirtualPlaybackDevice_Name = playd.FullName
                            PlaybackDevice.VirtualPlaybackDevice_ID = playd.ID
                            PlaybackDevice.HasVirtualPlaybackDevice = True

                            RecordingDevice.VirtualRecordingDevice_ID = recd.ID
                            RecordingDevice.VirtualRecordingDevice_Name = recd.FullName
                            RecordingDevice.VirtualRecordingDevice_Channel_ID = recd.ChannelID
                            RecordingDevice.VirtualRecordingDevice_Channel_Name = recd.ChannelName

                            ' Exit For only leaves the playback loop. The check after the inner
                            ' loop stops the outer recording loop as well.
                            Exit For
                        End If
                    End If

                Next

                If PlaybackDevice.HasVirtualPlaybackDevice Then
                    Exit For
                End If
            Next

            ' The device summaries are logged only when both constructors returned. Any exception
            ' is logged and swallowed, leaving the object partly filled.
            Log(PlaybackDevice.ToString)
            Log(RecordingDevice.ToString)

            Log("===============================================================")

        Catch ex As Exception
            Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Makes the virtual output the default for the system-sound modes, or the real output for
    ''' Microphone. Then it asks AudioRepeater to start helpers. It returns False on any failure,
    ''' and in that case it first restores the real default so sound is not left routed to the
    ''' virtual device.
    ''' </summary>
    Public Function Start(ByVal RecordFrom As RecordFrom) As Boolean
        Try
            ' 1. Swap to VirtualPlaybackDevice
            ' 2. Call AudioRepeater

            Log("[CoreAudio] Start")
            Log("[CoreAudio] [Start] Record from=>" & RecordFrom.ToString())

            Dim result As Boolean = False

            ' DeviceSound is the same mode as Microphone, so it makes the real output the
            ' default. AudioRepeater.Start then only kills the helpers.
            Select Case RecordFrom
                Case Global.EvneTia.EvneTia.RecordFrom.SystemSound
                    result = DefaultDevice.toVirtualPlaybackDevice(PlaybackDevice)
                Case Global.EvneTia.EvneTia.RecordFrom.SystemSoundAndMicrophone
                    result = DefaultDevice.toVirtualPlaybackDevice(PlaybackDevice)
                Case Global.EvneTia.EvneTia.RecordFrom.Microphone
                    result = DefaultDevice.toRealPlaybackDevice(PlaybackDevice)
            End Select

            ' This value, not the result of the default-device switch above, is what Start
            ' returns.
            result = AudioRepeater.Start(RecordFrom, AudioRepeaterArgs, RecordingDevice, PlaybackDevice)

            If Not result Then
                ' First recover to default device, then report error
                DefaultDevice.toRealPlaybackDevice(PlaybackDevice)
            End If

            Return result
        Catch ex As Exception
            Log(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores the real default output first and then kills every helper. Failures are logged, not
    ''' thrown.
    ''' </summary>
    Public Sub [Stop]()
        Try
            ' 1. Swap to RealPlaybackDevice
            ' 2. Stop AudioRepeater

            Log("[CoreAudio] Stop")

            DefaultDevice.toRealPlaybackDevice(PlaybackDevice)

            AudioRepeater.killProcess()
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the playback device list plus the real default and the virtual device chosen by the
    ''' outer constructor. Index-based IDs match the library's enumeration order at construction
    ''' time.
    ''' </summary>
    Public Class Playback
        Public Property Devices As PlaybackDeviceInfo()
        ''' <summary>
        ''' Stays -1 when no listed non-virtual device matches the default name, for example when
        ''' there are no devices at all.
        ''' </summary>
        Public Property DefaultPlaybackDevice_ID As Integer = -1
        Public Property DefaultPlaybackDevice_Name As String = ""
        ''' <summary>
        ''' Stays -1 with an empty name until the CoreAudio constructor finds a virtual pair.
        ''' toVirtualPlaybackDevice then passes -1 to DefaultSet.
        ''' </summary>
        Public Property VirtualPlaybackDevice_ID As Integer = -1
        Public Property VirtualPlaybackDevice_Name As String = ""
        Public Property HasPlaybackDevice As Boolean = False
        Public Property HasVirtualPlaybackDevice As Boolean = False

        ''' <summary>
        ''' Returns the wave-out device descriptions in library index order, trimmed by
        ''' Tools.TrimByByte. It returns an empty list when the count is zero or less.
        ''' </summary>
        Public Shared Function getAllDevices() As ArrayList
            Dim lstDevices As New ArrayList

            Dim count As Integer = ASR.GetOutputDevicesCount()
            If (count > 0) Then
                For index As Integer = 0 To count - 1
                    lstDevices.Add(Tools.TrimByByte(ASR.GetOutputDeviceDesc(index)))
                Next
            End If

            Return lstDevices
        End Function

        ''' <summary>
        ''' Replaces an endpoint's name parts with a wave-out entry of the same shape. For "Speakers
        ''' (HD Out)", parentheses become bars and the edge bars are trimmed, giving "Speakers |HD
        ''' Out", which splits into "Speakers" and "HD Out". It accepts the entry when both part
        ''' lengths equal the current description and sound-card lengths and the entry's
        ''' alphanumerics contain the sound card's alphanumerics. VB copies the ByRef arguments back
        ''' to the caller's properties.
        ''' </summary>
        Private Sub correctDeviceName(ByVal fromDevices As ArrayList, ByRef fullName As String, ByRef soundCard As String, ByRef description As String)
            Try
                ' An exact match needs no correction, and the caller's values are kept as they
                ' are.
                If fromDevices.Contains(fullName) Then Return

                For Each device As String In fromDevices
                    If device = fullName Then Return

                    Dim tdevice As String = device.Replace("(", "|").Replace(")", "|").Trim("|".ToCharArray())

                    If tdevice.Contains("|") Then
                        Dim splits() As String = tdevice.Split("|".ToCharArray())
                        If splits.Length >= 2 Then
                            Dim tdescription As String = splits(0).Trim()
                            Dim tsoundCard As String = splits(1).Trim()

                            If tdescription.Length = description.Length AndAlso tsoundCard.Length = soundCard.Length Then
                                Dim soundCardAlphanumerics As String = Tools.RemoveAllNonAlphanumeric(soundCard)
                                Dim deviceAlphanumerics As String = Tools.RemoveAllNonAlphanumeric(tdevice)
                                If deviceAlphanumerics.Contains(soundCardAlphanumerics) Then
                                    fullName = device
                                    soundCard = tsoundCard
                                    description = tdescription

                                    Return
                                End If
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns deviceName unchanged if the list contains it. Otherwise it returns the first
        ''' list entry of equal length, or "" when none exists. For example, "Speakers" against
        ''' {"Line Out", "Headset"} returns "Line Out", because both names have 8 characters.
        ''' </summary>
        Public Shared Function getCorrectNameFromAllDevices(devices As ArrayList, deviceName As String) As String
            Try
                If Not devices.Contains(deviceName) Then
                    Dim _name As String = deviceName
                    For Each itm As String In devices
                        If itm.Length = _name.Length Then
                            _name = itm
                            Exit For
                        End If
                    Next

                    If _name = deviceName Then deviceName = "" Else deviceName = _name
                End If

            Catch ex As Exception
            End Try

            Return deviceName
        End Function

        ''' <summary>
        ''' Fetches the current real default name first, so each listed device can be compared with
        ''' it and marked as the default.
        ''' </summary>
        Public Sub New()
            Try
                DefaultPlaybackDevice_Name = DefaultDevice.getDefaultPlaybackDevice()

                ' Pre-6 path: the wave-out description is used as name, description and sound card
                ' alike. The virtual device gets no volume change here, and the constructor
                ' returns early without the endpoint path.
                If isXP Then
                    Dim count As Integer = ASR.GetOutputDevicesCount()
                    If count > 0 Then
                        For index As Integer = 0 To count - 1
                            ReDim Preserve Devices(index)
                            Devices(index) = New PlaybackDeviceInfo
                            With Devices(index)
                                .ID = index

                                '设备没有描述，所以需要构造FullName
                                .FullName = Tools.TrimByByte(ASR.GetOutputDeviceDesc(index))
                                .Description = .FullName
                                .SoundCard = .FullName

                                If .SoundCard.Contains(ZenvitorAudioDevice) Then
                                    .DeviceType = DeviceType.Playback_ZenvitorDevice
                                Else
                                    ' Any non-virtual device sets HasPlaybackDevice. When no
                                    ' default name was found, the first non-virtual device is
                                    ' adopted as the default.
                                    HasPlaybackDevice = True
                                    If DefaultPlaybackDevice_Name <> "" Then
                                        If (.FullName = DefaultPlaybackDevice_Name) Then
                                            DefaultPlaybackDevice_ID = index
                                            .DeviceType = DeviceType.Playback_SpeakersDefault
                                        End If
                                    Else
                                        DefaultPlaybackDevice_Name = .FullName
                                        DefaultPlaybackDevice_ID = index
                                        .DeviceType = DeviceType.Playback_SpeakersDefault
                                    End If
                                End If
                            End With
                        Next
                    Else
                        HasPlaybackDevice = False
                    End If

                    Return
                End If

                ' The wave-out names are read once so correctDeviceName can align each endpoint
                ' name with them. The default name from getDefaultPlaybackDevice is aligned the
                ' same way, so the two can be compared with "=".
                Dim alldevices As ArrayList = getAllDevices()

                Dim asrcount As Integer = 0
                ' Enum fills the library's list of active endpoints. It must run before CountGet
                ' and DescGet, which read that list by data flow and index.
                ASR.CoreAudioDevices.Enum(AudioSoundRecorder.enumCoreAudioDeviceStates.ASRCAD_ACTIVE)
                ASR.CoreAudioDevices.CountGet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, asrcount)

                If asrcount > 0 Then
                    For index As Integer = 0 To asrcount - 1
                        ReDim Preserve Devices(index)
                        Devices(index) = New PlaybackDeviceInfo
                        With Devices(index)
                            .ID = index

                            .FullName = Tools.TrimByByte(ASR.CoreAudioDevices.DescGet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, index, AudioSoundRecorder.enumCoreAudioDeviceNames.ASRCADN_NAME))
                            .Description = Tools.TrimByByte(ASR.CoreAudioDevices.DescGet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, index, AudioSoundRecorder.enumCoreAudioDeviceNames.ASRCADN_DESCRIPTION))
                            ' Unlike FullName and Description, the sound-card text is not passed
                            ' through TrimByByte.
                            .SoundCard = (ASR.CoreAudioDevices.DescGet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, index, AudioSoundRecorder.enumCoreAudioDeviceNames.ASRCADN_SOUNDCARD))

                            ' Runs before the marker test and the default comparison, so both see
                            ' the corrected name.
                            correctDeviceName(alldevices, .FullName, .SoundCard, .Description)

                            If .SoundCard.Contains(ZenvitorAudioDevice) OrElse .FullName.Contains(ZenvitorAudioDevice) Then
                                .DeviceType = DeviceType.Playback_ZenvitorDevice

                                ' Sets the virtual playback endpoint's master volume to 100 on the
                                ' linear scale, so audio sent to it reaches the recording side at
                                ' full level.
                                ASR.CoreAudioDevices.MasterVolumeSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, index, AudioSoundRecorder.enumVolumeScales.ASRVS_LINEAR, 100.0F)
                            Else
                                HasPlaybackDevice = True
                                ' When a default name exists, only the device whose corrected
                                ' FullName equals it is marked. Every other device keeps its
                                ' initial DeviceType.
                                If DefaultPlaybackDevice_Name <> "" Then
                                    If (.FullName = DefaultPlaybackDevice_Name) Then
                                        DefaultPlaybackDevice_ID = index
                                        .DeviceType = DeviceType.Playback_SpeakersDefault
                                    End If
                                Else
                                    DefaultPlaybackDevice_Name = .FullName
                                    DefaultPlaybackDevice_ID = index
                                    .DeviceType = DeviceType.Playback_SpeakersDefault
                                End If
                            End If
                        End With
                    Next
                Else
                    HasPlaybackDevice = False
                    HasVirtualPlaybackDevice = False
                End If

            Catch ex As Exception
                Log(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Returns "" when construction listed no devices. On the pre-6 path only ID, name and type
        ''' are printed, because description and sound card there equal the full name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                If Devices Is Nothing Then
                    Return ""
                Else
                    Dim strInfo As New StringBuilder
                    strInfo.Append("#### Playback ###" & vbNewLine)
                    ' The newline is concatenated into the argument before formatting, so each
                    ' field ends its own line.
                    strInfo.Append(String.Format("  HasPlaybackDevice: {0}", HasPlaybackDevice & vbNewLine))
                    strInfo.Append(String.Format("  HasVirtualPlaybackDevice: {0}", HasVirtualPlaybackDevice & vbNewLine))
                    strInfo.Append(String.Format("  DefaultPlaybackDevice_ID: {0}", DefaultPlaybackDevice_ID & vbNewLine))
                    strInfo.Append(String.Format("  DefaultPlaybackDevice_Name: {0}", DefaultPlaybackDevice_Name & vbNewLine))
                    strInfo.Append(String.Format("  VirtualPlaybackDevice_ID: {0}", VirtualPlaybackDevice_ID & vbNewLine))
                    strInfo.Append(String.Format("  VirtualPlaybackDevice_Name: {0}", VirtualPlaybackDevice_Name & vbNewLine))
                    strInfo.Append(vbNewLine)

                    For Each device As PlaybackDeviceInfo In Devices
                        If CoreAudio.isXP Then
                            strInfo.Append(String.Format("  Device ID: {0}, {1}, {2}", device.ID, device.FullName, device.DeviceType.ToString()))
                        Else
                            strInfo.Append(String.Format("  Device ID: {0}, {1} [{2}, {3}] - {4}", device.ID, device.FullName, device.Description, device.SoundCard, device.DeviceType.ToString()))
                        End If
                        strInfo.Append(vbNewLine)
                    Next

                    Return strInfo.ToString()
                End If
            Catch ex As Exception
                Log(ex.ToString)
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Holds one entry for each input channel of each recording device, plus the first microphone
    ''' channel found and the virtual line-in channel chosen by the outer constructor.
    ''' </summary>
    Public Class Recording
        Public Property Devices As RecordingDeviceInfo()

        Public Property VirtualRecordingDevice_Name As String = ""
        ''' <summary>
        ''' Defaults to 0, which is also a valid device index. The playback side's
        ''' HasVirtualPlaybackDevice tells whether a pair was actually chosen.
        ''' </summary>
        Public Property VirtualRecordingDevice_ID As Integer = 0
        Public Property VirtualRecordingDevice_Channel_ID As Integer = 0
        Public Property VirtualRecordingDevice_Channel_Name As String = ""

        Public Property HasMicrophone As Boolean = False
        Public Property MicrophoneID As Integer = 0
        Public Property MicrophoneName As String = ""
        Public Property MicrophoneChannelID As Integer = 0
        Public Property MicrophoneChannelName As String = ""

        Public Property HasVirtualRecordingDevice As Boolean = False
        Public Property HasRecordingDevice As Boolean = False

        ''' <summary>
        ''' Flattens devices and channels into one array. With two devices having 3 and 2 channels,
        ''' Devices gets 5 entries, whose ID values are 0,0,0,1,1 and whose ChannelID values are
        ''' 0,1,2,0,1. The running index counts entries across devices, not devices.
        ''' </summary>
        Public Sub New()
            Try
                Dim index As Integer = 0
                Dim deviceCount As Integer = ASR.GetInputDevicesCount()
                If deviceCount > 0 Then
                    For deviceIndex As Integer = 0 To deviceCount - 1

                        Dim channelCount As Integer = ASR.GetInputDeviceChannelsCount(deviceIndex)
                        If channelCount > 0 Then
                            For channelIndex As Integer = 0 To channelCount - 1
                                ReDim Preserve Devices(index)
                                Devices(index) = New RecordingDeviceInfo
                                With Devices(index)
                                    .ID = deviceIndex
                                    .FullName = Tools.TrimByByte(ASR.GetInputDeviceDesc(deviceIndex))

                                    ' A device with an empty description keeps empty description
                                    ' and sound card, and is counted as neither a virtual nor a
                                    ' real recording device. Its channels are still listed.
                                    If .FullName <> "" Then
                                        .Description = .FullName
                                        .SoundCard = .FullName

                                        Try

                                            '\系统\录音(HD Audio Mic Out)

                                            If .FullName.Contains("(") AndAlso .FullName.Contains(")") Then
                                                ' Uses the last parenthesis pair. For "Line In (X
                                                ' Card)", start is the index after "(" and length
                                                ' runs to ")", giving SoundCard "X Card" and
                                                ' Description "Line In". A ")" that comes before the
                                                ' last "(" gives a negative length, and the inner
                                                ' Catch logs the error and keeps the full-name
                                                ' defaults.
                                                Dim soundCardStart As Integer = .FullName.LastIndexOf("(") + 1
                                                Dim soundCardLength As Integer = (.FullName.LastIndexOf(")") - soundCardStart)

                                                .SoundCard = .FullName.Substring(soundCardStart, soundCardLength).Trim
                                                .Description = .FullName.Replace(String.Format("({0})", .SoundCard), "").Trim()
                                            End If

                                        Catch ex As Exception
                                            Log(ex.ToString)
                                        End Try

                                        ' A device is marked virtual on each of its channels. Only
                                        ' entries from real devices set HasRecordingDevice.
                                        If .SoundCard.Contains(ZenvitorAudioDevice) Then
                                            .DeviceType = DeviceType.Recording_ZenvitorDevice
                                            HasVirtualRecordingDevice = True
                                        Else
                                            HasRecordingDevice = True
                                        End If
                                    End If

                                    .ChannelID = channelIndex
                                    .ChannelName = Tools.TrimByByte(ASR.GetInputDeviceChannelDesc(deviceIndex, channelIndex))
                                    .ChannelType = ASR.GetInputDeviceChannelType(deviceIndex, channelIndex)

                                    ' The channel type decides the role. A left microphone channel
                                    ' can become the microphone source, and a line-in channel on
                                    ' the virtual card is the loop input paired by the outer
                                    ' constructor.
                                    Select Case .ChannelType
                                        Case AudioSoundRecorder.enumInputChannelTypes.ASRINP_MIC_L ' Microphone
                                            ' Only the first left-microphone channel found is
                                            ' recorded and raised to volume 100. Later microphone
                                            ' channels keep their default DeviceType and volume.
                                            If Not HasMicrophone Then
                                                HasMicrophone = True
                                                MicrophoneID = deviceIndex
                                                MicrophoneName = .FullName
                                                MicrophoneChannelID = channelIndex
                                                MicrophoneChannelName = .ChannelName
                                                .DeviceType = DeviceType.Recording_Microphone
                                                ' set microphone device volume 100
                                                ASR.SetInputDeviceChannelVolume(deviceIndex, channelIndex, 100)
                                            End If
                                        Case AudioSoundRecorder.enumInputChannelTypes.ASRINP_LINEIN ' Virtual Recording Device
                                            ' Line-in channels on non-virtual cards are left at
                                            ' their current volume.
                                            If .SoundCard.Contains(ZenvitorAudioDevice) Then
                                                ' we should init the channel volume as 100
                                                ASR.SetInputDeviceChannelVolume(deviceIndex, channelIndex, 100)
                                            End If
                                    End Select

                                    index = index + 1
                                End With
                            Next
                        End If
                    Next
                Else
                    HasMicrophone = False
                    HasVirtualRecordingDevice = False
                    HasRecordingDevice = False
                End If


            Catch ex As Exception
                Log(ex.ToString)
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Try
                If Devices Is Nothing Then
                    Return ""
                Else
                    Dim strInfo As New StringBuilder

                    strInfo.Append("#### Recording ###" & vbNewLine)
                    strInfo.Append(String.Format("  VirtualRecordingDevice_ID: {0}", VirtualRecordingDevice_ID & vbNewLine))
                    strInfo.Append(String.Format("  VirtualRecordingDevice_Name: {0}", VirtualRecordingDevice_Name & vbNewLine))
                    strInfo.Append(String.Format("  VirtualRecordingDevice_Channel_ID: {0}", VirtualRecordingDevice_Channel_ID & vbNewLine))
                    strInfo.Append(String.Format("  VirtualRecordingDevice_Channel_Name: {0}", VirtualRecordingDevice_Channel_Name & vbNewLine))

                    strInfo.Append(String.Format("  HasMicrophone: {0}", HasMicrophone & vbNewLine))
                    strInfo.Append(String.Format("  MicrophoneID: {0}", MicrophoneID & vbNewLine))
                    strInfo.Append(String.Format("  MicrophoneName: {0}", MicrophoneName & vbNewLine))
                    strInfo.Append(String.Format("  MicrophoneChannelID: {0}", MicrophoneChannelID & vbNewLine))
                    strInfo.Append(String.Format("  MicrophoneChannelName: {0}", MicrophoneChannelName & vbNewLine))

                    strInfo.Append(vbNewLine)

                    For Each device As RecordingDeviceInfo In Devices
                        If CoreAudio.isXP Then
                            strInfo.Append(String.Format("  Device ID: {0}, {1} | Channel ID: {2}, {3}, {4} | {5}", device.ID, device.FullName, device.ChannelID, device.ChannelName, device.ChannelType.ToString(), device.DeviceType.ToString()))
                        Else
                            strInfo.Append(String.Format("  Device ID: {0}, {1}, {2} [{6}, {7}] | Channel ID: {3}, {4}, {5}", device.ID, device.FullName, device.DeviceType.ToString(), device.ChannelID, device.ChannelName, device.ChannelType.ToString(), device.Description, device.SoundCard))
                        End If
                        strInfo.Append(vbNewLine)
                    Next

                    Return strInfo.ToString()
                End If
            Catch ex As Exception
                Log(ex.ToString)
                Return ""
            End Try
        End Function
    End Class


    ''' <summary>
    ''' Starts, checks and kills the external helper processes. Shared state keeps the last command
    ''' line, so repeated Start calls with the same settings can reuse the helpers already running.
    ''' </summary>
    Public Class AudioRepeater
        ''' <summary>
        ''' Command line or lines last launched. It is compared on the next Start to decide whether
        ''' the helpers must be restarted.
        ''' </summary>
        Private Shared lastArgs As String = ""

        ''' <summary>
        ''' Text of the last error dialog detected after a start. It is cleared on success and left
        ''' unchanged when the helpers are not running at all.
        ''' </summary>
        Public Shared Property LastError As String = ""

        ''' <summary>
        ''' Looks for a top-level window with the given dialog class and the caption "Error", then
        ''' reads the text of one of its controls. If the text starts with "Invalid", "Bad" or "No",
        ''' it kills the helpers and returns the text. Otherwise it returns "". An exception returns
        ''' the exception text, which Start treats as an error.
        ''' </summary>
        Private Shared Function checkStartSuccessfully() As String
            Try
                Dim className As String, caption As String
                Dim errorHwnd As Integer
                Dim hwnd As IntPtr
                Dim msg As String

                className = "#32770"
                caption = "Error"

                errorHwnd = API.FindWindow(className, caption)

                If errorHwnd > 0 Then
                    hwnd = API.GetDlgItem(errorHwnd, &HFFFF)

                    If hwnd.ToInt32() > 0 Then
                        msg = API.GetMessageBoxTextAPI(hwnd)

                        If msg.StartsWith("Invalid") Or msg.StartsWith("Bad") Or msg.StartsWith("No") Then
                            killProcess()
                            Return msg
                        Else
                            Return ""
                        End If
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If

            Catch ex As Exception
                Return ex.ToString
            End Try
        End Function

        ''' <summary>
        ''' Returns True when at least one process with the helper name exists. On an exception it
        ''' also returns True, so Start goes on to the error-dialog check.
        ''' </summary>
        Private Shared Function checkIsRunning() As Boolean
            Try
                Dim plist As Process() = Process.GetProcessesByName(ZenvitorAudioRepeater)
                For Each p As Process In plist
                    Return True
                Next

                Return False

            Catch ex As Exception
                Log(ex.ToString)
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Kills every process with the helper name without waiting for it to exit. An exception
        ''' stops the loop, is logged, and leaves any remaining helpers running.
        ''' </summary>
        Public Shared Sub killProcess()
            Try
                Dim plist As Process() = Process.GetProcessesByName(ZenvitorAudioRepeater)
                For Each p As Process In plist
                    p.Kill()
                Next

            Catch ex As Exception
                Log(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Builds one command line per direction and launches helpers only for the two system-sound
        ''' modes. It then reports success only when a helper is running and no error dialog is
        ''' found.
        ''' </summary>
        Public Shared Function Start(ByVal RecordFrom As RecordFrom, ByVal Args As AudioRepeaterArgs, ByVal RecordingDevice As Recording, ByVal PlaybackDevice As Playback) As Boolean
            Try

                ' DeviceSound runs no helpers. Clearing lastArgs makes the next system-sound Start
                ' relaunch them even if its settings are unchanged.
                If RecordFrom = Global.EvneTia.EvneTia.RecordFrom.DeviceSound Then
                    lastArgs = ""

                    killProcess()

                    Return True
                End If

                ' Each enum value maps to the text the helper expects for /ChanCfg. An unmapped
                ' value falls back to "Stereo", and an unmapped priority falls back to "Normal".
                Dim strChannels As String = "Stereo"
                Select Case Args.Channels
                    Case AudioRepeaterArgs.Channel.SevenOneHomeTheater
                        strChannels = "7.1 home theater"
                    Case AudioRepeaterArgs.Channel.Mono
                        strChannels = "Mono"
                    Case AudioRepeaterArgs.Channel.Stereo
                        strChannels = "Stereo"
                    Case AudioRepeaterArgs.Channel.Surround
                        strChannels = "Surround"
                    Case AudioRepeaterArgs.Channel.FiveOneSurround
                        strChannels = "5.1 surround"
                End Select

                Dim strPriority As String = "Normal"
                Select Case Args.PriorityLevel
                    Case AudioRepeaterArgs.Priority.High
                        strPriority = "High"
                    Case AudioRepeaterArgs.Priority.Normal
                        strPriority = "Normal"
                    Case AudioRepeaterArgs.Priority.Realtime
                        strPriority = "Realtime"
                End Select

                ' Each name goes through Tools.Get31String and has its double quotes removed,
                ' because an embedded quote would end the quoted /Input or /Output value early.
                Dim strRecordingDeviceVirtual As String = Replace(Tools.Get31String(RecordingDevice.VirtualRecordingDevice_Name), """", "")
                Dim strPlaybackDeviceDefault As String = Replace(Tools.Get31String(PlaybackDevice.DefaultPlaybackDevice_Name), """", "")
                Dim strRecordingDeviceMicrophone As String = Replace(Tools.Get31String(RecordingDevice.MicrophoneName), """", "")
                Dim strPlaybackDeviceVirtual As String = Replace(Tools.Get31String(PlaybackDevice.VirtualPlaybackDevice_Name), """", "")

                ' The system-sound helper reads the virtual recording device and plays into the
                ' real default output. The microphone helper reads the microphone and plays into
                ' the virtual playback device.
                Dim _args_SystemSound As String = ZenvitorAudioRepeater & " /Input:""" & strRecordingDeviceVirtual & """ /Output:""" & strPlaybackDeviceDefault & """ /SamplingRate:" & Args.SamplingRate & " /BitsPerSample:" & Args.BitsPerSample & " /ChanCfg:""" & strChannels & """ /BufferMs:" & Args.BufferMs & " /Buffers:" & Args.Buffers & " /Priority:" & strPriority & " /AutoStart"
                Dim _args_Microphone As String = ZenvitorAudioRepeater & " /Input:""" & strRecordingDeviceMicrophone & """ /Output:""" & strPlaybackDeviceVirtual & """ /SamplingRate:" & Args.SamplingRate & " /BitsPerSample:" & Args.BitsPerSample & " /ChanCfg:""" & strChannels & """ /BufferMs:" & Args.BufferMs & " /Buffers:" & Args.Buffers & " /Priority:" & strPriority & " /AutoStart"


                ' Only these two modes launch helpers. Any other value, Microphone included, goes
                ' straight to the running check with whatever helpers already exist.
                Select Case RecordFrom
                    Case Global.EvneTia.EvneTia.RecordFrom.SystemSound
                        Dim runningHelpers() As Process = Process.GetProcessesByName(ZenvitorAudioRepeater)

                        ' Reuses the running helper only when the command line is unchanged and
                        ' exactly one helper exists. For example, a changed sampling rate, or zero
                        ' or two running helpers, causes a kill and a relaunch.
                        If _args_SystemSound <> lastArgs Or runningHelpers.Length <> 1 Then
                            killProcess()

                            Log("[AudioRepeater] [Start] Args_SystemSound => " & _args_SystemSound)
                            Dim proId As Integer = Shell(_args_SystemSound, AppWinStyle.Hide)

                            Log("[AudioRepeater] [Start] proID => " & proId.ToString)

                            lastArgs = _args_SystemSound
                        End If

                    Case Global.EvneTia.EvneTia.RecordFrom.SystemSoundAndMicrophone
                        Dim runningHelpers() As Process = Process.GetProcessesByName(ZenvitorAudioRepeater)

                        ' The two command lines are concatenated into one cache key, and exactly
                        ' two helpers are expected. Any difference relaunches both.
                        If _args_SystemSound & _args_Microphone <> lastArgs Or runningHelpers.Length <> 2 Then
                            killProcess()

                            Log("[AudioRepeater] [Start] Args_SystemSound => " & _args_SystemSound)
                            Log("[AudioRepeater] [Start] Args_Microphone => " & _args_Microphone)
                            Dim proId1 As Integer = Shell(_args_SystemSound, AppWinStyle.Hide)
                            Dim proId2 As Integer = Shell(_args_Microphone, AppWinStyle.Hide)

                            Log("[AudioRepeater] [Start] proID1 =>" & proId1.ToString)
                            Log("[AudioRepeater] [Start] proID2 => " & proId2.ToString)

                            lastArgs = _args_SystemSound & _args_Microphone
                        End If
                End Select

                ' Runs immediately after Shell returns, so a helper that exits or shows its error
                ' dialog later is not caught by this check.
                Dim isRunning As Boolean = checkIsRunning()

                Log("[AudioRepeater] [Start] Running => " & isRunning.ToString)

                If isRunning Then

                    Dim errMsg As String = checkStartSuccessfully()

                    If errMsg = "" Then
                        Log("[AudioRepeater] [Start] Success => True")
                    Else
                        Log("[AudioRepeater] [Start] Success => " & errMsg)
                    End If

                    If errMsg = "" Then
                        LastError = ""

                        Return True
                    Else
                        LastError = errMsg

                        Return False
                    End If
                End If

                ' No helper process found, so Start fails and LastError keeps its previous value.
                Return False
            Catch ex As Exception
                Log("[AudioRepeater] " & ex.ToString)

                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Reads and sets the real default playback device. It uses the Sound Mapper registry values on
    ''' pre-6 systems and endpoint roles through ASR on later ones.
    ''' </summary>
    Public Class DefaultDevice
        Const xpRegisterKeySoundMapper As String = "HKEY_CURRENT_USER\Software\Microsoft\Multimedia\Sound Mapper"
        Const xpRegisterKeyNamePlayback As String = "Playback"
        Const xpRegisterKeyNamePreferredOnly As String = "PreferredOnly"

        ''' <summary>
        ''' Shared buffer for the endpoint helper's output. It is replaced on every call of
        ''' getWin7DefaultDeviceUseEndPointController and filled by OutputDataHandler.
        ''' </summary>
        Private Shared outputLines As ArrayList = Nothing

        ''' <summary>
        ''' Returns the WaveLib playback mixer's default device as text, or "" when the mixer lists
        ''' no devices.
        ''' </summary>
        Private Shared Function getXPDefaultDeviceUseWaveLib() As String
            Log("[DefaultDevice] [getDefaultPlaybackDevice] Use WaveLib")
            Dim mixer As New Mixer(MixerType.Playback)
            Dim cnt As Integer = mixer.Devices.Count
            If (cnt > 0) Then
                Dim id As Integer = mixer.DeviceIdDefault
                Return mixer.Devices(id).ToString
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Runs the endpoint helper from the startup folder with hidden window and redirected
        ''' output. It returns the name from the first "Audio Device" line that does not contain the
        ''' marker, or "" when the helper or its runtime file is missing or no such line appears.
        ''' </summary>
        Private Shared Function getWin7DefaultDeviceUseEndPointController() As String

            Log("[DefaultDevice] [getDefaultPlaybackDevice] Use EndPointController")

            Dim EndPointControllerName As String = String.Format("{0}\ZenvitorEndPointController.exe", Application.StartupPath)

            Dim msvcr100dName As String = String.Format("{0}\msvcr100d.dll", Application.StartupPath)

            ' Falls back to the same helper name with a .dll extension in the startup folder when
            ' the .exe is absent.
            If Not File.Exists(EndPointControllerName) Then
                EndPointControllerName = String.Format("{0}\ZenvitorEndPointController.dll", Application.StartupPath)
            End If

            If File.Exists(EndPointControllerName) AndAlso File.Exists(msvcr100dName) Then

                Using p As New Process

                    With p
                        With .StartInfo
                            .FileName = EndPointControllerName
                            .UseShellExecute = False
                            .RedirectStandardOutput = True
                            .RedirectStandardError = True
                            .CreateNoWindow = True
                            .WorkingDirectory = Application.StartupPath
                        End With

                        ' create a new ArrayList object that will hold the output 
                        outputLines = ArrayList.Synchronized(New ArrayList)
                        ' Standard output and standard error go into the same synchronised list, and
                        ' lines from the two streams may interleave.
                        AddHandler .OutputDataReceived, AddressOf OutputDataHandler
                        AddHandler .ErrorDataReceived, AddressOf OutputDataHandler

                        .Start()

                        ' Begin asynchronous read operations on redirected streams.
                        .BeginOutputReadLine()
                        .BeginErrorReadLine()

                        ' Waiting without a timeout also waits for the asynchronous readers to
                        ' finish, so outputLines is complete before it is parsed. A helper that
                        ' never exits blocks this call.
                        .WaitForExit()

                        If Not outputLines Is Nothing AndAlso outputLines.Count > 0 Then
                            For Each line As String In outputLines
                                ' Takes the third colon-separated field. For "Audio Device 1: x:
                                ' Speakers (HD Out)", splits(2) trimmed is "Speakers (HD Out)". A
                                ' name that itself contains ":" is cut at that colon.
                                If line.StartsWith("Audio Device") Then
                                    Dim splits As String() = line.Split(":".ToCharArray())
                                    If splits.Length >= 3 Then
                                        Dim dname As String = splits(2).Trim
                                        If Not dname.Contains(ZenvitorAudioDevice) Then
                                            Log("[getWin7DefaultDeviceUseEndPointController] return content => " & dname)

                                            Return dname
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            Return ""
                        End If
                    End With
                End Using


            End If

            Return ""

        End Function

        ''' <summary>
        ''' Called on reader threads for both streams. Empty lines are dropped, and any exception is
        ''' swallowed so one bad line cannot stop the reading.
        ''' </summary>
        Private Shared Sub OutputDataHandler(ByVal sendingProcess As Object, ByVal outLine As DataReceivedEventArgs)
            Try
                If Not String.IsNullOrEmpty(outLine.Data) Then
                    Dim line As String = outLine.Data.Trim()
                    outputLines.Add(line)

                    Log("[getWin7DefaultDeviceUseEndPointController]->[OutputDataHandler] => " & line)
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns the real default playback name in the same form Playback lists it, or "" on
        ''' failure or when the default is the virtual device. On the endpoint path the name comes
        ''' back through getCorrectNameFromAllDevices, and the final marker filter is not applied to
        ''' it.
        ''' </summary>
        Public Shared Function getDefaultPlaybackDevice() As String
            Try
                Dim defaultDeviceName As String = ""

                If isXP Then
                    Try
                        ' The key is opened only to test that it exists, and closed at once; the
                        ' value is read by its full path.
                        Dim xpRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Multimedia\Sound Mapper")
                        ' When the key exists but its Playback value is empty, the name is taken
                        ' from the WaveLib mixer instead.
                        If (Not xpRegKey Is Nothing) Then
                            xpRegKey.Close()
                            defaultDeviceName = My.Computer.Registry.GetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePlayback, "")
                            If defaultDeviceName = "" Then
                                defaultDeviceName = getXPDefaultDeviceUseWaveLib()
                            End If
                        Else
                            ' https://code.google.com/p/naudio/issues/detail?can=4&start=200&num=100&q=Sound%20Mapper&colspec=ID%20Status%20Owner%20Summary%20Stars&groupby=&sort=&id=161
                            Log("[DefaultDevice] [getDefaultPlaybackDevice] Create [HKEY_CURRENT_USER\Software\Microsoft\Multimedia\Sound Mapper]")
                            ' Creates the missing key and seeds Playback with the mixer's default
                            ' and PreferredOnly with 1. The later switches then find the values
                            ' they overwrite.
                            Registry.CurrentUser.CreateSubKey("Software\Microsoft\Multimedia\Sound Mapper")

                            Log("[DefaultDevice] [getDefaultPlaybackDevice] Use WaveLib")
                            defaultDeviceName = getXPDefaultDeviceUseWaveLib()

                            My.Computer.Registry.SetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePlayback, defaultDeviceName, RegistryValueKind.String)
                            My.Computer.Registry.SetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePreferredOnly, 1, RegistryValueKind.DWord)
                        End If

                    Catch ex As Exception
                        Log("[DefaultDevice] [getDefaultPlaybackDevice] " & ex.ToString)

                        Log("[DefaultDevice] [getDefaultPlaybackDevice] Use WaveLib")
                        defaultDeviceName = getXPDefaultDeviceUseWaveLib()
                    End Try

                Else

                    Dim defaultIndex As Integer
                    Dim defaultDeviceFullName As String

                    ' 1 MMDeviceEnumerator.GetDefaultAudioEndpoint ( eRender,  eMultimedia, &defaultDevice)
                    Call ASR.CoreAudioDevices.DefaultGet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_MULTIMEDIA, defaultIndex)

                    ' The index comes from the multimedia-role default. Its name is then
                    ' reconciled with the wave-out list, so it compares equal to the names
                    ' Playback stored.
                    defaultDeviceFullName = ASR.CoreAudioDevices.DescGet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, defaultIndex, AudioSoundRecorder.enumCoreAudioDeviceNames.ASRCADN_NAME).Trim()

                    If defaultDeviceFullName <> "" Then
                        defaultDeviceName = Tools.TrimByByte(defaultDeviceFullName)

                        Dim devices As ArrayList = Playback.getAllDevices()

                        Dim sameDevice As String = Playback.getCorrectNameFromAllDevices(devices, defaultDeviceName)

                        Return sameDevice

                    Else
                        ' An empty endpoint name falls back to parsing the endpoint helper's
                        ' output.
                        defaultDeviceName = getWin7DefaultDeviceUseEndPointController()
                    End If

                End If


                If Not defaultDeviceName.Contains(ZenvitorAudioDevice) Then
                    Return defaultDeviceName
                Else
                    Return ""
                End If

            Catch ex As Exception
                Log("[DefaultDevice] [getDefaultPlaybackDevice] " & ex.ToString)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Makes the virtual device the default unless the current default name already equals its
        ''' stored name. It returns False only when an exception escapes, such as a failing
        ''' DefaultSet.
        ''' </summary>
        Public Shared Function toVirtualPlaybackDevice(ByVal PlaybackDevice As Playback) As Boolean
            Try
                Log("[DefaultDevice] [toVirtualPlaybackDevice]")

                Dim currentDefaultDevice As String = getDefaultPlaybackDevice()

                Log("[DefaultDevice] [toVirtualPlaybackDevice]  currentDefaultDevice: " & currentDefaultDevice)
                Log("[DefaultDevice] [toVirtualPlaybackDevice] virtualPlaybackDevice: " & PlaybackDevice.VirtualPlaybackDevice_Name)

                If currentDefaultDevice <> PlaybackDevice.VirtualPlaybackDevice_Name Then

                    If isXP Then
                        Try
                            ' The marker text, not the device's full name, is written as the
                            ' preferred playback device. Registry errors are logged and the method
                            ' still returns True.
                            My.Computer.Registry.SetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePlayback, ZenvitorAudioDevice, RegistryValueKind.String)
                            My.Computer.Registry.SetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePreferredOnly, 1, RegistryValueKind.DWord)
                        Catch ex As Exception
                            Log("[DefaultDevice] [getDefaultPlaybackDevice] " & ex.ToString)
                        End Try
                    Else
                        With ASR.CoreAudioDevices
                            ' All three roles are set, so console, communications and multimedia
                            ' output all go to the virtual device.
                            .DefaultSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_CONSOLE, PlaybackDevice.VirtualPlaybackDevice_ID)
                            .DefaultSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_COMMUNICATIONS, PlaybackDevice.VirtualPlaybackDevice_ID)
                            .DefaultSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_MULTIMEDIA, PlaybackDevice.VirtualPlaybackDevice_ID)
                        End With
                    End If
                End If

                Return True

            Catch ex As Exception
                Log("[DefaultDevice] [getDefaultPlaybackDevice] " & ex.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Restores the default recorded when Playback was built, skipping the change when the
        ''' names already match. It always returns True; exceptions are only logged.
        ''' </summary>
        Public Shared Function toRealPlaybackDevice(ByVal PlaybackDevice As Playback) As Boolean
            Log("[DefaultDevice] [toRealPlaybackDevice]")

            Try
                Dim currentDefaultDevice As String = getDefaultPlaybackDevice()

                Log("[DefaultDevice] [toRealPlaybackDevice]  currentDefaultDevice: " & currentDefaultDevice)
                Log("[DefaultDevice] [toRealPlaybackDevice] defaultPlaybackDevice: " & PlaybackDevice.DefaultPlaybackDevice_Name)

                ' On systems where the current default name is reconciled with the wave-out list,
                ' this comparison uses the same name form that Playback stored.
                If currentDefaultDevice <> PlaybackDevice.DefaultPlaybackDevice_Name Then
                    If isXP Then
                        My.Computer.Registry.SetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePlayback, PlaybackDevice.DefaultPlaybackDevice_Name, RegistryValueKind.String)
                        My.Computer.Registry.SetValue(xpRegisterKeySoundMapper, xpRegisterKeyNamePreferredOnly, 1, RegistryValueKind.DWord)
                    Else
                        With ASR.CoreAudioDevices
                            .DefaultSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_CONSOLE, PlaybackDevice.DefaultPlaybackDevice_ID)
                            .DefaultSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_COMMUNICATIONS, PlaybackDevice.DefaultPlaybackDevice_ID)
                            .DefaultSet(AudioSoundRecorder.enumCoreAudioDataFlows.ASRCAF_PLAYBACK, AudioSoundRecorder.enumCoreAudioRoles.ASRCAR_MULTIMEDIA, PlaybackDevice.DefaultPlaybackDevice_ID)
                        End With
                    End If
                End If
            Catch ex As Exception
                Log("[DefaultDevice] [toRealPlaybackDevice] " & ex.ToString)
            End Try

            Return True
        End Function

    End Class

End Class
