Imports System
Imports Microsoft.Win32.Registry
Imports Microsoft.Win32.RegistryKey
Imports System.IO
Public Class QBReboot
#Region "Structs"
    ''' <summary>
    ''' One entry per version subkey: Path holds the folder of the registry "Path" value,
    ''' ProductName the "Product" value, ProductVersion the subkey name read as a number.
    ''' </summary>
    Public Structure QBInstallationInfo
        Dim Path As String
        Dim ProductName As String
        Dim ProductVersion As Single
    End Structure
#End Region
#Region "Function Calls"
    Public Shared Function QBGetCurrentInstallations() As ArrayList
        Dim al As New ArrayList
        Dim rk As Microsoft.Win32.RegistryKey
        ' Each subkey under this key is taken as one installed version.
        rk = LocalMachine.OpenSubKey("Software\Intuit\QuickBooks")
        ' With no key or no subkeys, the user is told and an empty list comes back.
        If rk Is Nothing OrElse rk.GetSubKeyNames.Length = 0 Then
            MsgBox("Cannot find a QuickBooks installation on your computer")
            Return al
        End If
        Dim subKeyNames() As String
        Dim strKey As String
        Dim element As QBInstallationInfo
        subKeyNames = rk.GetSubKeyNames
        For Each strKey In subKeyNames
            Dim info() As String
            info = GetKeyWithInfo(rk.OpenSubKey(strKey))

            If IsNumeric(strKey) AndAlso (info(0) <> "" Or info(1) <> "") Then
                element = New QBInstallationInfo
                ' Cuts the stored path after its last backslash, so "C:\App\bin\app.exe" becomes
                ' "C:\App\bin\".
                element.Path = info(0).Substring(0, info(0).LastIndexOf("\") + 1)
                element.ProductName = info(1)
                ' The subkey name is the version, so "19.0" gives 19.0; a non-numeric name is
                ' skipped above.
                element.ProductVersion = CType(strKey, Single)
                al.Add(element)
            End If
        Next
        Return al
    End Function
    Private Shared Function GetInstallationInfo(ByVal Key As Microsoft.Win32.RegistryKey) As String()
        ' Three slots; only 0 (Path) and 1 (Product) are filled, and a missing value leaves its
        ' slot Nothing.
        Dim info(2) As String
        If Key.GetValueNames.Length > 0 Then
            Dim Value As String
            Dim valueNames() As String = Key.GetValueNames
            For Each Value In valueNames
                If Value = "Path" Then
                    info(0) = Key.GetValue(Value)
                End If
                If Value = "Product" Then
                    info(1) = Key.GetValue(Value)
                End If
            Next
        End If
        Return info
    End Function
    Private Shared Function GetKeyWithInfo(ByVal Key As Microsoft.Win32.RegistryKey) As String()
        Dim info() As String = GetInstallationInfo(Key)
        Dim buffer(2) As String
        If info(0) <> "" Or info(0) <> "" Then Return info
        'If we get to this point we need to iterate through the subkeys.
        If Key.GetSubKeyNames.Length > 0 Then
            Dim subKeyNames() As String = Key.GetSubKeyNames
            For Each strKey As String In subKeyNames
                ' Returns inside the loop, so only the first subkey at each level is searched.
                Return GetKeyWithInfo(Key.OpenSubKey(strKey))
            Next
        Else
            Return buffer
        End If
        Return Nothing
    End Function
    Public Shared Sub RunFix()
        Dim maxVersion As Single
        Dim toFix As QBInstallationInfo
        For Each element As QBInstallationInfo In QBGetCurrentInstallations()
            ' The highest version wins, so versions 19.5 then 19.8 leave toFix at 19.8.
            If maxVersion < element.ProductVersion Then
                maxVersion = element.ProductVersion
                toFix = element
            End If
        Next
        ' With no installations, toFix keeps an empty Path and the check uses the bare script
        ' name.
        If File.Exists(toFix.Path & "reboot.bat") = True Then
            Dim p As System.Diagnostics.Process
            p = New System.Diagnostics.Process
            p.StartInfo.FileName = toFix.Path & "reboot.bat"
            p.Start()
            ' Blocks the caller until the script exits.
            p.WaitForExit()
            p.Dispose()
        End If
    End Sub
#End Region
End Class
