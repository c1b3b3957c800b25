' Stand-in for PlainHelper, the product's shared helper library, which is not part of this
' source. It holds only the members CLI.vb calls. The licence server it would ask is not
' here either, so LicensedHighestCount always refuses.
Imports Microsoft.Win32

Public Module PlainHelper

    ''' <summary>
    ''' The count of licences granted by the licence server. The stand-in always answers 0.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount As Long
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Reads "HIVE\key\...\valuename" (HKLM or HKCU) as a string, "" when the key or value is
    ''' missing. "(Default)" names the key's default value. Use32 reads the 32-bit view.
    ''' </summary>
    Public Function RegistryRW_STR(path As String, Use32 As Boolean) As String
        Dim parts() As String = path.Split("\"c)
        Dim hive As RegistryHive = If(parts(0).ToUpperInvariant() = "HKLM", RegistryHive.LocalMachine, RegistryHive.CurrentUser)
        Dim valueName As String = parts(parts.Length - 1)
        If valueName = "(Default)" Then valueName = ""
        Dim keyPath As String = String.Join("\", parts, 1, parts.Length - 2)
        Using root As RegistryKey = RegistryKey.OpenBaseKey(hive, If(Use32, RegistryView.Registry32, RegistryView.Default))
            Using key As RegistryKey = root.OpenSubKey(keyPath)
                If key Is Nothing Then Return ""
                Dim value As Object = key.GetValue(valueName)
                If value Is Nothing Then Return ""
                Return value.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates a class by its ProgId, on the named server when one is given.
    ''' </summary>
    Public Function CreateCOMObject(ProgId As String, Use32 As Boolean, ServerName As String, Text As String) As Object
        Return CreateObject(ProgId, ServerName)
    End Function

End Module
