Imports System.Text

''' <summary>
''' user32 calls that AudioRepeater uses to read the helper's error dialog.
''' </summary>
Public Module API

    ''' <summary>
    ''' Returns the window handle as an Integer, the type GetDlgItem takes for its dialog.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function GetDlgItem Lib "user32" (ByVal hDlg As Integer, ByVal nIDDlgItem As Integer) As IntPtr
    Private Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As IntPtr) As Integer
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer

    ''' <summary>
    ''' Sizes the buffer one past the ANSI text length for the terminating null that GetWindowText
    ''' writes, so passing its capacity as cch lets the whole text through; a window with no text
    ''' gives an empty string.
    ''' </summary>
    Public Function GetMessageBoxTextAPI(ByVal hwnd As IntPtr) As String
        Dim text As New StringBuilder(GetWindowTextLength(hwnd) + 1)
        GetWindowText(hwnd, text, text.Capacity)
        Return text.ToString()
    End Function

End Module
