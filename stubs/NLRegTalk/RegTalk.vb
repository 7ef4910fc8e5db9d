' Stand-in for the maker's settings library NLRegTalk, which can't be had here. It gives
' AuditorNET the two members OnStart calls and reads each setting as a plain-text string value
' under HKEY_LOCAL_MACHINE\SOFTWARE\NLAuditor (under Mono: the folder in MONO_REGISTRY_PATH).
Imports Microsoft.Win32

Namespace NLRegTalk

    Public Interface IRegTalk
        Function DecryptAndReadRegEntry(ByVal name As String) As String
    End Interface

    Public Class RegTalk
        Implements IRegTalk

        ' A missing key or value reads as "".
        Public Function DecryptAndReadRegEntry(ByVal name As String) As String Implements IRegTalk.DecryptAndReadRegEntry
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\NLAuditor")
                If key Is Nothing Then Return ""
                Return CStr(key.GetValue(name, ""))
            End Using
        End Function
    End Class

End Namespace
