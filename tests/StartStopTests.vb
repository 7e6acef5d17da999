Imports System.IO
Imports EvneTia.EvneTia
Imports Xunit

''' <summary>
''' Each test builds its CoreAudio in the constructor, and RecorderTest's Dispose afterwards ends
''' the helpers and resets the shared state.
''' </summary>
Public Class StartStopTests
    Inherits RecorderTest

    Private ReadOnly audio As CoreAudio

    Public Sub New()
        audio = New CoreAudio(Recorder, LogFile)
    End Sub

    <Fact>
    Public Sub StartSystemSoundRepeatsTheVirtualCardToTheRealOutput()
        Assert.True(audio.Start(RecordFrom.SystemSound))

        ' Every playback role must point at endpoint index 1 after the start, and back at 0 after
        ' Microphone or Stop.
        Assert.Equal({1, 1, 1}, DefaultOutputs())
        ' HelperCount polls for up to a second because the process count may lag behind the call.
        Assert.Equal(1, HelperCount(1))
        Assert.Contains("Args_SystemSound => ZenvitorAudioRepeater.dll /Input:""Line 1 (Zenvitor_AudioDevice)"" /Output:""Speakers (Realtek High Definiti""", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub StartSystemSoundAndMicrophoneAlsoRepeatsTheMicrophoneToTheVirtualCard()
        Assert.True(audio.Start(RecordFrom.SystemSoundAndMicrophone))

        Assert.Equal(2, HelperCount(2))
        ' Both names are cut to 31 characters, as the microphone's Realtek name shows.
        Assert.Contains("Args_Microphone => ZenvitorAudioRepeater.dll /Input:""Microphone (Realtek High Defini"" /Output:""Line 1 (Zenvitor_AudioDevice)""", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub StartAgainWithTheSameSettingsKeepsTheRunningHelper()
        audio.Start(RecordFrom.SystemSound)
        ' Single throws unless exactly one helper runs, so this line also checks the count.
        Dim first As Integer = Process.GetProcessesByName(CoreAudio.ZenvitorAudioRepeater).Single().Id

        Assert.True(audio.Start(RecordFrom.SystemSound))

        Assert.Equal(first, Process.GetProcessesByName(CoreAudio.ZenvitorAudioRepeater).Single().Id)
    End Sub

    <Fact>
    Public Sub StartMicrophoneKeepsTheRealOutputAndEndsTheHelpers()
        audio.Start(RecordFrom.SystemSound)

        Assert.True(audio.Start(RecordFrom.Microphone))

        Assert.Equal({0, 0, 0}, DefaultOutputs())
        Assert.Equal(0, HelperCount(0))
    End Sub

    <Fact>
    Public Sub StopRestoresTheRealOutputAndEndsTheHelpers()
        audio.Start(RecordFrom.SystemSoundAndMicrophone)

        audio.Stop()

        Assert.Equal({0, 0, 0}, DefaultOutputs())
        Assert.Equal(0, HelperCount(0))
    End Sub

    <Fact>
    Public Sub StartFailsAndRestoresTheRealOutputWhenTheHelperIsNotFound()
        ' From the temp folder the helper is not found; the expected result is a failed start with
        ' every default back on index 0.
        Environment.CurrentDirectory = Path.GetTempPath()

        Assert.False(audio.Start(RecordFrom.SystemSound))

        Assert.Equal({0, 0, 0}, DefaultOutputs())
    End Sub

    <Fact>
    Public Sub TheDefaultOutputComesFromTheEndPointHelperWhenCoreAudioHasNoName()
        ' The example program runs from this folder, where the endpoint helper stand-in lies.
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim devices As String = Path.GetTempFileName()
        ' Removing the default markers leaves the Core Audio defaults empty, and the expected
        ' default name is the second line of the controller file.
        File.WriteAllText(devices, File.ReadAllText(Path.Combine(folder, "devices.txt")).Replace("| default", ""))
        File.WriteAllLines(Path.Combine(folder, "ZenvitorEndPointController.txt"), {"Line 1 (Zenvitor_AudioDevice)", "Headphones (USB Audio)"})
        Try
            ' The temp working directory makes the example's EvneTia.log land in the temp folder,
            ' which the Finally block deletes.
            Dim start As New ProcessStartInfo(Path.Combine(folder, "Example.exe"), """" & devices & """ DeviceSound") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetTempPath()}
            Using example As Process = Process.Start(start)
                ' Reading the redirected output to its end before WaitForExit keeps a full pipe
                ' from blocking the child process.
                Dim output As String = example.StandardOutput.ReadToEnd()
                example.WaitForExit()

                Assert.Contains("DefaultPlaybackDevice_Name: Headphones (USB Audio)", output)
            End Using
        Finally
            File.Delete(devices)
            File.Delete(Path.Combine(folder, "ZenvitorEndPointController.txt"))
            File.Delete(Path.Combine(Path.GetTempPath(), "EvneTia.log"))
        End Try
    End Sub

End Class
