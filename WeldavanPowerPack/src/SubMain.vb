Imports System.Windows.Forms
Imports Infragistics.Shared
Imports Infragistics.Win
Imports QBUtilities
Imports CustomerPricing

''' <summary>
''' Starts the add-on. It refuses to run a second copy of the same executable and requires either a
''' registered licence or a successful registration dialog. It then loads settings and lookup lists
''' and runs a message loop with no main form. QuickBooks connection events are wired to handlers
''' that disable menus when the session ends and let the user retry failed connections.
''' </summary>
Module SubMain
    Public frm As New frmRegistration
    Public frm1 As New frmHidden
    ''' <summary>
    ''' Taken from a control on the registration form, so frm must be declared and created before
    ''' this field.
    ''' </summary>
    Public lock As Axnslock17vb6.AxActiveLock = frm.ActiveLock1

#Region "Methods"
    <STAThread()> _
    Public Sub Main()
        Dim proc As Process = Process.GetCurrentProcess()
        Dim p As Process

        For Each p In Process.GetProcessesByName(proc.ProcessName)

            ' Another process with the same name and executable path counts as a running instance,
            ' so this one exits.
            If (p.MainModule.FileName = proc.MainModule.FileName And p.Id <> proc.Id) Then
                Application.Exit()
                Exit Sub
            End If

        Next

        If lock.RegisteredUser Then
            LoadApplication()
            ' Run without a form keeps the loop alive until Application.Exit is called, not when a
            ' window closes.
            Application.Run()
            Exit Sub
        Else
            If frm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                ' The tray form was built with its icon showing; disposing it takes the icon away.
                frm1.Dispose()
                Application.Exit()
                Exit Sub
            Else
                LoadApplication()
                Application.Run()
                Exit Sub
            End If
        End If

    End Sub
#End Region

#Region "Events"
    Private Sub QBConnectionStatus_Changed(ByVal Status As QBUtil.QBConnectionStatusEnum)
        If Status = QBUtil.QBConnectionStatusEnum.ENDED Then
            frm1.DisableMenus()
        End If
    End Sub

    Private Sub QBErrorConnecting(ByRef Retry As Boolean, ByVal Message As String)
        ' The exact text RunFix first offers the fix dialog; the message box below is shown either
        ' way, and its answer sets Retry.
        If Message = "RunFix" Then
            Dim fix As New DialogFix
            If fix.ShowDialog() = Windows.Forms.DialogResult.OK Then
                QBUtilities.QBReboot.RunFix()
            End If
        End If
        If MsgBox(Message, MsgBoxStyle.RetryCancel, "Brilatec PowerPack") = MsgBoxResult.Retry Then
            Retry = True
        Else
            Retry = False
        End If
    End Sub
#End Region

#Region "Private Methods"

    Private Sub LoadApplication()
        'Handling UnhandledExceptions
        Weldavan.ExceptionHandling.UnhandledExceptionManager.AddHandler(False)

        'Loadind Settings
        AddHandler QBUtil.QBConnectionStatusChanged, AddressOf QBConnectionStatus_Changed
        AddHandler QBUtil.QBErrorConnectingEvent, AddressOf QBErrorConnecting

        frm1.DisableMenus()
        Try
            ASM = AppSettingsManager.GetManager
        Catch ex As System.Exception
            MsgBox("Cannot load settings", MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "Brilatec PowerPack")
            ' No message loop runs yet, so Application.Exit alone would not stop the program.
            frm1.Dispose()
            Application.Exit()
            End
        End Try

        Try
            ' While this flag is set, RefreshLists returns immediately, so it is cleared before
            ' that call.
            Refreshing = True
            QBUtil.OpenConnectionBeginSession(QBFC4Lib.ENConnectionType.ctLocalQBDLaunchUI, QBFC4Lib.ENOpenMode.omMultiUser)
            QBVersionSupported = QBUtil.VersionSupported()
            QBUtil.EndSessionCloseConnection()
            Refreshing = False
            Call RefreshLists()
            frm1.EnableMenus()
        Catch ex As Exception
            MsgBox(HandleError(ex))
        Finally
            ' Refreshing is set above before the session opens, so a failure there is cleared here,
            ' and a session left open by a failed version check is ended.
            Refreshing = False
            QBUtil.EndSessionCloseConnection()
        End Try
        frm1.Show()
    End Sub
#End Region

End Module
