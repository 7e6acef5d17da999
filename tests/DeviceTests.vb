Imports System.IO
Imports AudioSoundRecorder
Imports EvneTia.EvneTia
Imports Microsoft.Win32
Imports WaveLib.AudioMixer
Imports Xunit

''' <summary>
''' Each test gets a fresh Recorder from RecorderTest, since xUnit builds a new instance per test,
''' but the Mixer dictionaries are shared and are not reset between tests.
''' </summary>
Public Class DeviceTests
    Inherits RecorderTest

    <Fact>
    Public Sub NewListsTheDevicesAndPairsTheVirtualCard()
        ' A line-in of another virtual card, listed first, must not be paired.
        Dim other As New InputDevice With {.Name = "Line 2 (Zenvitor_AudioDevice #2)"}
        other.Channels.Add(New InputChannel With {.Name = "Line In", .Type = enumInputChannelTypes.ASRINP_LINEIN})
        ' Inserting at index 0 shifts every sample input device up by one, which is why the
        ' expected MicrophoneID is 1 and the paired device is 2.
        Recorder.InputDevices.Insert(0, other)

        Dim audio As New CoreAudio(Recorder, LogFile)

        With audio.PlaybackDevice
            Assert.Equal({DeviceType.Playback_SpeakersDefault, DeviceType.Playback_ZenvitorDevice}, .Devices.Select(Function(d) d.DeviceType).ToArray())
            ' The expected name is exactly 31 characters, the length of the legacy spelling.
            Assert.Equal("Speakers (Realtek High Definiti", .DefaultPlaybackDevice_Name)
            Assert.Equal(1, .VirtualPlaybackDevice_ID)
        End With
        With audio.RecordingDevice
            Assert.Equal(1, .MicrophoneID)
            Assert.Equal(DeviceType.Recording_Microphone, .Devices(1).DeviceType)
            Assert.Equal(2, .VirtualRecordingDevice_ID)
            Assert.Equal("Line In", .VirtualRecordingDevice_Channel_Name)
        End With
        ' These expectations require start-up to set the virtual playback endpoint's master volume
        ' to 100, and the first channel of every input device, the inserted one too, to 100.
        Assert.Equal(100.0F, Recorder.CoreAudioDevices.Endpoints(1).MasterVolume)
        Assert.All(Recorder.InputDevices, Sub(device) Assert.Equal(100, device.Channels(0).Volume))
        Assert.Contains("VirtualRecordingDevice_Name: Line 1 (Zenvitor_AudioDevice)", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub GetDefaultPlaybackDeviceGivesTheCoreAudioDefaultInItsLegacySpelling()
        CoreAudio.ASR = Recorder

        Assert.Equal("Speakers (Realtek High Definiti", CoreAudio.DefaultDevice.getDefaultPlaybackDevice())
    End Sub

    <Fact>
    Public Sub GetDefaultPlaybackDeviceOnXPReadsTheSoundMapperOrElseTheMixer()
        CoreAudio.isXP = True
        ' The Playback list holds two names, and default id 1 picks the second, Speakers (B).
        Mixer.DevicesOf(MixerType.Playback).Clear()
        Mixer.DevicesOf(MixerType.Playback).AddRange({"Speakers (A)", "Speakers (B)"})
        Mixer.DeviceIdDefaultOf(MixerType.Playback) = 1
        Mixer.DevicesOf(MixerType.Recording).Clear()
        Mixer.DevicesOf(MixerType.Recording).AddRange({"Microphone (A)", "Line In (B)"})

        ' The key is missing: the mixer's default is taken and written to the key.
        Assert.Equal("Speakers (B)", CoreAudio.DefaultDevice.getDefaultPlaybackDevice())
        Assert.Equal("Speakers (B)", Registry.CurrentUser.OpenSubKey(SoundMapper).GetValue("Playback"))

        ' Once the key exists its value wins, even for a name the mixer does not list.
        Registry.CurrentUser.CreateSubKey(SoundMapper).SetValue("Playback", "Headphones (C)")
        Assert.Equal("Headphones (C)", CoreAudio.DefaultDevice.getDefaultPlaybackDevice())
    End Sub

    <Fact>
    Public Sub PlaybackAndRecordingOnXPListTheLegacyDevices()
        CoreAudio.ASR = Recorder
        CoreAudio.isXP = True
        ' The key names the first output device in its 31-character spelling, and the test expects
        ' that device to be typed as the default speakers.
        Registry.CurrentUser.CreateSubKey(SoundMapper).SetValue("Playback", "Speakers (Realtek High Definiti")

        Dim playback As New CoreAudio.Playback
        Dim recording As New CoreAudio.Recording

        Assert.Equal(Recorder.OutputDevices, playback.Devices.Select(Function(d) d.Description))
        Assert.Equal({DeviceType.Playback_SpeakersDefault, DeviceType.Playback_ZenvitorDevice}, playback.Devices.Select(Function(d) d.DeviceType).ToArray())
        Assert.Contains("Device ID: 1, Line 1 (Zenvitor_AudioDevice) | Channel ID: 0, Line In, ASRINP_LINEIN | Recording_ZenvitorDevice", recording.ToString())
    End Sub

    <Fact>
    Public Sub CoreAudioNamesAreCorrectedToTheLegacySpellingOfEqualLength()
        Dim devices As New ArrayList({"Line (Y)", "Speakers (Z)"})
        ' Speakers (X) and Speakers (Z) are both 12 characters, while Headset (X) is 11 and
        ' matches neither entry, so the expected results are the legacy name and an empty string.
        Assert.Equal("Speakers (Z)", CoreAudio.Playback.getCorrectNameFromAllDevices(devices, "Speakers (X)"))
        Assert.Equal("", CoreAudio.Playback.getCorrectNameFromAllDevices(devices, "Headset (X)"))

        Dim machine As New AudioSoundRecorder.AudioSoundRecorder
        machine.OutputDevices.AddRange({"Speakers (USB-Audio)", "Headset (Other)"})
        machine.CoreAudioDevices.Endpoints.Add(New CoreAudioEndpoint With {.Name = "Speakers (USB Audio)", .Description = "Speakers", .SoundCard = "USB Audio"})
        machine.CoreAudioDevices.Endpoints.Add(New CoreAudioEndpoint With {.Name = "Headset (BT)", .Description = "Headset", .SoundCard = "BT"})
        ' Enum must run after the endpoints are added, because the indexed members of
        ' CoreAudioDevices see only the enumerated list.
        machine.CoreAudioDevices.Enum(enumCoreAudioDeviceStates.ASRCAD_ACTIVE)
        CoreAudio.ASR = machine

        Dim playback As New CoreAudio.Playback

        ' Speakers (USB Audio) and Speakers (USB-Audio) are both 20 characters, so the legacy
        ' spelling and its sound card are expected. Headset (BT), 12 characters against 15 for
        ' Headset (Other), keeps its Core Audio name and card.
        Assert.Equal({"Speakers (USB-Audio)", "Headset (BT)"}, playback.Devices.Select(Function(d) d.FullName))
        Assert.Equal({"USB-Audio", "BT"}, playback.Devices.Select(Function(d) d.SoundCard))
    End Sub

End Class
