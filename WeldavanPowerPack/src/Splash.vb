Partial Public Class Splash
    Inherits System.Windows.Forms.Form

#Region " Private Member "
    ''' <summary>
    ''' Keeps one shared splash window whose label text is replaced on each ShowSplash call. The
    ''' window only stays visible between SplashHold and SplashHide; without a hold, ShowSplash
    ''' shows the window and hides it again at once.
    ''' </summary>
    Private Shared mInstance As Splash
    Private Shared mHold As Boolean = False
#End Region

#Region " Public Methods "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Shared Sub SplashHold()
        mHold = True
    End Sub

    Public Shared Sub SplashHide()
        If Not mInstance Is Nothing Then
            mHold = False
            mInstance.Hide()
        End If
    End Sub

    Public Shared Sub ShowSplash(ByVal txt As String)
        If mInstance Is Nothing Then
            ' Created lazily on first use.
            mInstance = New Splash
        End If
        mInstance.Label1.Text = txt
        mInstance.Show()
        If mHold = False Then
            mInstance.Hide()
        End If
    End Sub

#End Region

End Class
