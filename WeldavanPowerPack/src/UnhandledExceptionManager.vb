Namespace Global.Weldavan.ExceptionHandling

    ''' <summary>
    ''' Reports exceptions nothing else caught, on the UI thread and on others, with the outer
    ''' message and the first inner one (Util.HandleError).
    ''' </summary>
    Public Class UnhandledExceptionManager
        Private Shared mAdded As Boolean = False
        Private Shared mConsoleApp As Boolean = False

        ''' <summary>
        ''' Hooks the handlers once. A console application writes the report to standard error, a
        ''' Windows Forms one shows it in a message box.
        ''' </summary>
        Public Shared Sub [AddHandler](Optional ByVal consoleApp As Boolean = False)
            mConsoleApp = consoleApp
            If mAdded Then Exit Sub
            mAdded = True
            AddHandler Application.ThreadException, AddressOf OnThreadException
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        End Sub

        Private Shared Sub OnThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
            Report(e.Exception)
        End Sub

        Private Shared Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
            Report(CType(e.ExceptionObject, Exception))
        End Sub

        Private Shared Sub Report(ByVal ex As Exception)
            Dim text As String = Global.Weldavan.PowerPack.Util.HandleError(ex)
            If mConsoleApp Then
                Console.Error.WriteLine(text)
            Else
                MsgBox(text, MsgBoxStyle.Critical, "Weldavan PowerPack")
            End If
        End Sub
    End Class

End Namespace
