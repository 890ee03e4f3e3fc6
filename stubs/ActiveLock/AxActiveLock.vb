' Stands in for the ActiveLock licensing control (Axnslock17vb6.AxActiveLock): a managed control
' that needs no COM. The licence check stays in force: no key is made or accepted, so
' RegisteredUser stays False and Register always reports failure.

''' <summary>
''' Answers without a window handle. The trial dates are kept under the per-user key that VB's
''' SaveSetting uses, HKCU\Software\VB and VBA Program Settings\SoftwareName\RegistryPath.
''' </summary>
Public Class AxActiveLock
    Inherits System.Windows.Forms.Control
    Implements System.ComponentModel.ISupportInitialize

    Private Const APPNAME As String = "WeldavanPowerPack"
    Private Const SECTION As String = "Registration"
    Private Const DATEFORMAT As String = "s"

    ' Read once per process: the first run on this machine and the start before this one.
    Private Shared mFirstRun As Date
    Private Shared mLastRun As Date
    Private Shared mStarted As Boolean = False

    Public Event Registration(ByVal sender As Object, ByVal e As __ActiveLock_RegistrationEvent)

    Public Sub New()
        MyBase.New()
        ' The licence control is not seen at run time.
        Me.Visible = False
    End Sub

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub

    ''' <summary>
    ''' The design-time state of the original control is not available; it is accepted and ignored.
    ''' </summary>
    Public Property OcxState() As System.Windows.Forms.AxHost.State
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Windows.Forms.AxHost.State)
        End Set
    End Property

    Public ReadOnly Property SoftwareName() As String
        Get
            Return APPNAME
        End Get
    End Property

    Public ReadOnly Property RegistryPath() As String
        Get
            Return SECTION
        End Get
    End Property

    ''' <summary>
    ''' The code the user sends to obtain a key, taken from the machine name.
    ''' </summary>
    Public ReadOnly Property SoftwareCode() As String
        Get
            Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Environment.MachineName)), 0, 8)
        End Get
    End Property

    Public ReadOnly Property RegisteredUser() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Whole days since the first run on this machine.
    ''' </summary>
    Public ReadOnly Property UsedDays() As Integer
        Get
            Start()
            Return CInt(Date.Today.Subtract(mFirstRun.Date).TotalDays)
        End Get
    End Property

    ''' <summary>
    ''' The start before this one (this start on the first run). A later date than now means the
    ''' clock was set back.
    ''' </summary>
    Public ReadOnly Property LastRunDate() As Date
        Get
            Start()
            Return mLastRun
        End Get
    End Property

    ''' <summary>
    ''' No key is accepted: the Registration event always reports failure.
    ''' </summary>
    Public Sub Register(ByVal LiberationKey As String)
        RaiseEvent Registration(Me, New __ActiveLock_RegistrationEvent(False))
    End Sub

    ''' <summary>
    ''' Records this start once per process. The stored last run only moves forward, so a clock set
    ''' back is still seen on later starts.
    ''' </summary>
    Private Shared Sub Start()
        If mStarted Then Exit Sub
        Dim started As Date = Date.Now
        mFirstRun = ReadDate("FirstRunDate", started)
        mLastRun = ReadDate("LastRunDate", started)
        SaveSetting(APPNAME, SECTION, "FirstRunDate", mFirstRun.ToString(DATEFORMAT))
        If started >= mLastRun Then
            SaveSetting(APPNAME, SECTION, "LastRunDate", started.ToString(DATEFORMAT))
        End If
        mStarted = True
    End Sub

    Private Shared Function ReadDate(ByVal key As String, ByVal [default] As Date) As Date
        Dim text As String = GetSetting(APPNAME, SECTION, key, "")
        If text = "" Then Return [default]
        Return Date.Parse(text, System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
