Imports QBFC4Lib

Public Module QBUtil

    Public Event QBErrorConnectingEvent(ByRef Retry As Boolean, ByVal Message As String)
    Public Event QBConnectionStatusChanged(ByVal Status As QBConnectionStatusEnum)

    ''' <summary>
    ''' Shared session state. SessionBegun guards the calls that need a live session,
    ''' qbSessionManager is the open session, and msgSetRequest is the single message set that
    ''' BeginNewQBRequest clears and GetQBResponse sends. Both objects must exist before those
    ''' calls.
    ''' </summary>
    Public SessionBegun As Boolean
    Public qbSessionManager As QBSessionManager
    Public msgSetRequest As IMsgSetRequest

    Public Enum QBConnectionStatusEnum
        Connected
        Disconnected
        ENDED = Disconnected
    End Enum

    Public QBConnectionStatus As QBConnectionStatusEnum

    ''' <summary>
    ''' Single place to change QBConnectionStatus, so the field and the
    ''' QBConnectionStatusChanged event stay in step. The field is set before handlers run, so
    ''' they can read the new value.
    ''' </summary>
    Private Function OnQBConnectionStatusChanged(ByVal Status As QBConnectionStatusEnum)
        QBConnectionStatus = Status
        RaiseEvent QBConnectionStatusChanged(Status)
    End Function

    Public Const AppName As String = "Weldavan PowerPack"

    ''' <summary>
    ''' Returns the highest qbXML version the open session reports, compared numerically, or 0.0
    ''' when no session has begun. For example, versions "1.0", "2.0" and "4.0" give 4.0.
    ''' </summary>
    Public Function VersionSupported() As Double
        If SessionBegun = False Then Return 0.0
        Dim Versions() As String = qbSessionManager.QBXMLVersionsForSession
        Dim idx As Byte
        Dim MaxVersion As Double
        For idx = LBound(Versions) To UBound(Versions)
            If Convert.ToDouble(Versions(idx), Globalization.CultureInfo.InvariantCulture) > MaxVersion Then
                MaxVersion = Convert.ToDouble(Versions(idx), Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return MaxVersion
    End Function

    ''' <summary>
    ''' Whole numbers print without a decimal point, so a string without one, such as "5" or
    ''' "10", gets ".0" before splitting. A value of 4.1 gives "4" here and "1" from
    ''' GetMinorVersion.
    ''' </summary>
    Public Function GetMajorVersion(ByVal Version As Double) As String
        Dim s As String = Version.ToString(Globalization.CultureInfo.InvariantCulture)
        If s.IndexOf(".") < 0 Then s &= ".0"
        Dim Parts() As String = s.Split(".")
        Return Parts(0)
    End Function

    Public Function GetMinorVersion(ByVal Version As Double) As String
        Dim s As String = Version.ToString(Globalization.CultureInfo.InvariantCulture)
        If s.IndexOf(".") < 0 Then s &= ".0"
        Dim Parts() As String = s.Split(".")
        Return Parts(1)
    End Function

    Public Function GetQBFileLocation()
        Return AppSettingsManager.GetManager.GetValue("QBFileLocation")
    End Function

    ''' <summary>
    ''' Swaps the stored QBFileLocation value for filepath and saves at once, so
    ''' GetQBFileLocation and the data-file path derived from it see the new location.
    ''' </summary>
    Public Function SaveQBFileLocation(ByVal filepath As String)
        AppSettingsManager.GetManager.Replace("QBFileLocation", AppSettingsManager.GetManager.GetValue("QBFileLocation"), filepath)
        AppSettingsManager.GetManager.Save()
    End Function

    Private mQBFileLocation As String

    ''' <summary>
    ''' Opens the connection under AppName and begins a session on the company QuickBooks has open,
    ''' unless one has begun already. The message set uses the highest qbXML version the session
    ''' supports (at most 4.0), and a changed company file path is saved as QBFileLocation. On
    ''' failure the partial session is dropped and QBErrorConnectingEvent lets its handler ask for
    ''' a retry; its Message is "RunFix" when the connection itself could not be opened, else the
    ''' exception's text. Without a retry the status becomes ENDED and an ApplicationException
    ''' carries the exception's text.
    ''' </summary>
    Public Sub OpenConnectionBeginSession(ByVal ConnectionType As ENConnectionType, ByVal OpenMode As ENOpenMode)
        If SessionBegun Then Exit Sub
        Dim Retry As Boolean
        Dim Connected As Boolean
        Do
            Try
                Connected = False
                If qbSessionManager Is Nothing Then qbSessionManager = New QBSessionManager
                qbSessionManager.OpenConnection2("", AppName, ConnectionType)
                Connected = True
                qbSessionManager.BeginSession("", OpenMode)
                SessionBegun = True
                Dim Version As Double = Math.Min(VersionSupported(), 4.0)
                msgSetRequest = qbSessionManager.CreateMsgSetRequest("US", CShort(GetMajorVersion(Version)), CShort(GetMinorVersion(Version)))
                Dim FilePath As String = qbSessionManager.GetCurrentCompanyFileName()
                If FilePath <> GetQBFileLocation() Then SaveQBFileLocation(FilePath)
                OnQBConnectionStatusChanged(QBConnectionStatusEnum.Connected)
                Exit Sub
            Catch ex As Exception
                Try
                    If SessionBegun Then qbSessionManager.EndSession()
                    qbSessionManager.CloseConnection()
                Catch
                End Try
                SessionBegun = False
                qbSessionManager = Nothing
                Retry = False
                RaiseEvent QBErrorConnectingEvent(Retry, IIf(Connected, ex.Message, "RunFix"))
                If Not Retry Then
                    OnQBConnectionStatusChanged(QBConnectionStatusEnum.ENDED)
                    Throw New ApplicationException(ex.Message, ex)
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Ends the session before closing the connection. SessionBegun is cleared and the manager
    ''' dropped only after both calls succeed. Any failure is rethrown as an
    ''' ApplicationException carrying Err.Number in decimal and hex plus Err.Description.
    ''' </summary>
    Public Sub EndSessionCloseConnection()
        Try
            If SessionBegun = True Then
                qbSessionManager.EndSession()
                qbSessionManager.CloseConnection()
                SessionBegun = False
                qbSessionManager = Nothing
            End If
        Catch ex As System.Exception
            Throw New ApplicationException(Err.Number & " (" & Hex(Err.Number) & ") " & vbCrLf & vbCrLf & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before queuing requests for a new round trip; otherwise requests from the
    ''' previous call would be sent again. roeRollback tells the package to roll back the
    ''' message set when a request in it fails.
    ''' </summary>
    Public Sub BeginNewQBRequest()
        msgSetRequest.ClearRequests()
        msgSetRequest.Attributes.OnError = ENRqOnError.roeRollback
    End Sub

    ''' <summary>
    ''' Sends every queued request and returns the response at index. It returns Nothing for an
    ''' empty reply, a missing response, or one lacking Type, Detail or Detail.Type. Any status
    ''' code other than "0" or "1" raises an ApplicationException with the status message.
    ''' </summary>
    Public Function GetQBResponse(Optional ByVal index As Integer = 0) As IResponse

        Dim qbResponse As IMsgSetResponse = qbSessionManager.DoRequests(msgSetRequest)
        If qbResponse Is Nothing OrElse qbResponse.ResponseList Is Nothing OrElse qbResponse.ResponseList.Count <= 0 Then Return Nothing

        Dim Response As IResponse
        With qbResponse.ResponseList
            Response = .GetAt(index)
        End With

        If Not Response Is Nothing Then
            If Not Response.StatusCode = "0" AndAlso _
               Not Response.StatusCode = "1" Then
                Throw New ApplicationException("StatusCode = " & Response.StatusCode & vbCrLf & vbCrLf & Response.StatusMessage)
            End If
        Else
            Return Nothing
        End If

        If Response Is Nothing Or Response.Type Is Nothing OrElse Response.Detail Is Nothing OrElse Response.Detail.Type Is Nothing Then
            Return Nothing
        End If
        Return Response

    End Function

    ''' <summary>
    ''' The GetSafe functions turn an absent optional field into a fixed fallback instead of a
    ''' null reference: "" for strings and IDs, -1 for integers, False for booleans, DateTime's
    ''' default value for dates, and 0 for prices and percents.
    ''' </summary>
    Public Function GetSafeString(ByVal obj As IQBStringType) As String
        If Not obj Is Nothing Then
            Return obj.GetValue
        Else
            Return ""
        End If
    End Function

    Public Function GetSafeInteger(ByVal obj As IQBIntType) As Integer
        If Not obj Is Nothing Then
            Return obj.GetValue
        Else
            Return -1
        End If
    End Function

    Public Function GetSafeBoolean(ByVal obj As IQBBoolType) As Boolean
        If Not obj Is Nothing Then
            Return obj.GetValue
        Else
            Return False
        End If
    End Function

    Public Function GetSafeDate(ByVal obj As IQBDateType) As DateTime
        If Not obj Is Nothing Then
            Return obj.GetValue
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSafeID(ByVal obj As IQBIDType) As String
        If Not obj Is Nothing Then
            Return obj.GetValue
        Else
            Return ""
        End If
    End Function

    Public Function GetSafeDouble(ByVal obj As IQBPriceType) As Double
        If Not obj Is Nothing Then
            Return obj.GetValue
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' CType rounds to the nearest integer and sends halves to the even neighbour, so 12.5
    ''' becomes 12 and 13.5 becomes 14.
    ''' </summary>
    Public Function GetSafePercent(ByVal obj As IQBPercentType) As Integer
        If Not obj Is Nothing Then
            Return CType(obj.GetValue, Integer)
        Else
            Return 0
        End If
    End Function

End Module
