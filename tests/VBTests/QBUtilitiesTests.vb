' Checks the QuickBooks repair helper against installations written into
' HKLM\Software\Intuit\QuickBooks. It confirms that one entry is listed per version subkey and
' that RunFix runs reboot.bat from the newest installation's folder. The key is deleted before and
' after each use, so tests start from a known registry.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports QBUtilities
Imports Xunit

Public Class QBUtilitiesTests
    Private Const InstallKey As String = "Software\Intuit\QuickBooks"

    ''' <summary>Closes the "cannot find" message box that QBGetCurrentInstallations shows.</summary>
    Private Shared Function WithMessageBoxClosed(Of T)(ByVal action As Func(Of T)) As T
        ' Each tick closes every open form, so the message shown during the call does not stall
        ' the test.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
                                        Application.OpenForms(i).Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            Return action()
        Finally
            closer.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub RunFixRunsRebootOfNewestInstallation()
        Dim root As String = Path.Combine(Path.GetTempPath(), "qbfix" & Guid.NewGuid().ToString("N"))
        Registry.LocalMachine.DeleteSubKeyTree(InstallKey, False)
        Try
            For Each version As String In {"18.0", "19.0"}
                Dim folder As String = Path.Combine(root, version)
                Directory.CreateDirectory(folder)
                ' reboot.bat is written as a shell script that creates a file named ran in its own
                ' folder. That file shows which installation's script was run.
                File.WriteAllText(Path.Combine(folder, "reboot.bat"), "#!/bin/sh" & vbLf & "touch """ & folder & "/ran""" & vbLf)
                ' chmod makes the script executable on the host system.
                Process.Start("chmod", "+x """ & Path.Combine(folder, "reboot.bat") & """").WaitForExit()
                Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(InstallKey & "\" & version)
                    ' Path points at QBW32.EXE inside the folder, with reboot.bat beside it.
                    key.SetValue("Path", folder & "\QBW32.EXE")
                    key.SetValue("Product", "QuickBooks " & version)
                End Using
            Next

            Dim found As ArrayList = QBReboot.QBGetCurrentInstallations()
            Assert.Equal(2, found.Count)

            QBReboot.RunFix()
            ' Only the 19.0 installation, the newer one, runs its script.
            Assert.True(File.Exists(Path.Combine(root, "19.0", "ran")))
            Assert.False(File.Exists(Path.Combine(root, "18.0", "ran")))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(InstallKey, False)
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub NoInstallationKeyGivesEmptyList()
        Registry.LocalMachine.DeleteSubKeyTree(InstallKey, False)
        Dim found As ArrayList = WithMessageBoxClosed(Function() QBReboot.QBGetCurrentInstallations())
        ' With no installation key at all, the result is an empty list rather than an error.
        Assert.Empty(found)
    End Sub
End Class
