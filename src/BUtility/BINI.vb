' Reads and writes single keys of Windows .ini files through the kernel32 private-profile
' functions, turning a zero return into an exception whose message tells a missing file apart from
' a bad section, key or denied access.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace BUtility
''' <summary>
''' Class per la gesione dei file .ini
''' </summary>
Public Class BINI

    ' Declare external API functions  
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" _
    (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) _
    As Integer

    ' The four strings are input only: LPTStr keeps the Auto character set and drops the copy back.
    Private Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" _
    (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, _
    <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, _
    <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, _
    <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) _
    As Integer

    Public Shared Function Leggi( _
        ByVal Filename As String, _
        ByVal Section As String, _
        ByVal Key As String) As String
        Dim ret As Integer
        ' A 255-character buffer that the call fills in place; the return is the count of
        ' characters copied, so longer values come back truncated.
        Dim str As New String(" "c, 255)
        Dim tipoErr As String
        ret = GetPrivateProfileString(Section, Key, "", str, str.Length, Filename)
        ' Because the default is an empty string, a key holding an empty value also returns 0 and
        ' raises the same exception as a missing key.
        If ret = 0 Then
            If Not File.Exists(Filename) Then
                tipoErr = "Impossibile trovare il file " & Filename
            Else
                tipoErr = "Impossibile eseguire l'operazione: la sezione o la chiave sono errate " & _
                    "oppure l'accesso al file non è consentito"
            End If
            Throw New Exception(tipoErr)
        End If
        ' Cuts off the unused padding, e.g. a value of abc gives ret 3 and returns abc.
        Return str.Substring(0, ret)
    End Function

    Public Shared Sub Scrivi( _
        ByVal Filename As String, _
        ByVal Section As String, _
        ByVal Key As String, _
        ByVal Value As String)
        ' Passing Nothing as Value removes the key, and Nothing as Key removes the whole section,
        ' as the Windows call defines.
        Dim ret As Integer = WritePrivateProfileString(Section, Key, Value, Filename)
        Dim tipoErr As String
        If ret = 0 Then
            If Not File.Exists(Filename) Then
                tipoErr = "Impossibile trovare il file " & Filename
            Else
                tipoErr = "Impossibile eseguire l'operazione: accesso al file non consentito"
            End If
            Throw New Exception(tipoErr)
        End If
    End Sub

End Class
End Namespace
