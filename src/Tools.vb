Imports System.IO
Imports System.Text

Public Module Tools

    ''' <summary>
    ''' The log file's path, set by the CoreAudio constructor; "" writes no log.
    ''' </summary>
    Public fileLog As String = ""

    ''' <summary>
    ''' Appends a time-stamped line to fileLog. It never throws.
    ''' </summary>
    Public Sub Log(ByVal message As String)
        Try
            If fileLog <> "" Then
                File.AppendAllText(fileLog, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & message & vbNewLine)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetOSDisplayString() As String
        Return Environment.OSVersion.VersionString & If(Environment.Is64BitOperatingSystem, " (64-bit)", " (32-bit)")
    End Function

    ''' <summary>
    ''' Cuts a name to at most 31 bytes in the system's default encoding, as the legacy wave API
    ''' spells device names, without splitting a character.
    ''' </summary>
    Public Function TrimByByte(ByVal name As String) As String
        Dim length As Integer = name.Length
        Do While Encoding.Default.GetByteCount(name.Substring(0, length)) > 31
            length -= 1
            If length > 0 AndAlso Char.IsHighSurrogate(name(length - 1)) Then length -= 1
        Loop
        Return name.Substring(0, length)
    End Function

    Public Function Get31String(ByVal name As String) As String
        Return Left(name, 31)
    End Function

    Public Function RemoveAllNonAlphanumeric(ByVal text As String) As String
        Return New String(text.Where(AddressOf Char.IsLetterOrDigit).ToArray())
    End Function

End Module
