' Provides login and role checks on top of the .NET IPrincipal and IIdentity interfaces. Login on
' either principal class loads an identity through ActivePortal.Fetch, whose DataPortal_Fetch
' reads the user row and role rows with one two-statement command. The principal is then installed
' as the current thread principal and, when possible, as the domain default. The Ex pair differs
' in the identity type it requests and in its role query, which joins Roles to Users through
' UserRoles. Role checks are exact string matches against the names loaded at login.
Option Strict On
Option Explicit On
Imports System
Imports System.Collections
Imports System.Security.Principal
Imports System.Threading
Imports Microsoft.VisualBasic

Namespace Security

    <Serializable()> _
    Public Class ActiveBusinessPrincipal
		Implements IPrincipal

        Private mIdentity As ActiveBusinessIdentity

        Public ReadOnly Property Identity() As IIdentity Implements IPrincipal.Identity

            Get

                Return mIdentity

            End Get

        End Property

        Public Function IsInRole(ByVal Role As String) As Boolean Implements IPrincipal.IsInRole

            Return mIdentity.IsInRole(Role)

        End Function

        ''' <summary>
        ''' The constructor does all the work, and the new instance reaches callers only through
        ''' Thread.CurrentPrincipal. A wrong password does not throw: no user row is found, the name
        ''' stays empty, and the principal is still installed with an unauthenticated identity.
        ''' </summary>
        Public Shared Sub Login(ByVal Username As String, ByVal Password As String)

            Dim ActiveSession As New ActiveBusinessPrincipal(Username, Password)

        End Sub

        Private Sub New(ByVal Username As String, ByVal Password As String)

            Dim CurrentDomain As AppDomain
            CurrentDomain = Thread.GetDomain()

            ' Set the declarative default first since we can't tell 
            '  what state the Thread Principal's in right now
            CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.UnauthenticatedPrincipal)

            ' Save the existing Thread Principal
            Dim PriorPrincipal As IPrincipal = Thread.CurrentPrincipal

            ' Create the Business Identity object before this principal is set, so a failed
            '  load leaves the Thread Principal as it was
            mIdentity = ActiveBusinessIdentity.LoadIdentity(Username, Password)

            ' The thread principal is set first, so this login takes effect even if the domain
            ' default below cannot be changed.
            Thread.CurrentPrincipal = Me
            ' AppDomain.SetThreadPrincipal throws once a default principal has already been set
            ' for the domain; the empty Catch lets a repeat login keep just the thread-level
            ' setting.
            Try
                ' The domain default is attempted only when the prior principal is not one of
                ' these, because an earlier login would already have tried to set it.
                If Not TypeOf PriorPrincipal Is ActiveBusinessPrincipal Then

                    CurrentDomain.SetThreadPrincipal(Me)

                End If
            Catch

            End Try

        End Sub

    End Class

    <Serializable()> _
    Public Class ActiveBusinessPrincipalEx
		Implements IPrincipal

        Private mIdentity As ActiveBusinessIdentityEx

        Public ReadOnly Property Identity() As IIdentity Implements IPrincipal.Identity

            Get

                Return mIdentity

            End Get

        End Property

        Public Function IsInRole(ByVal Role As String) As Boolean Implements IPrincipal.IsInRole

            Return mIdentity.IsInRole(Role)

        End Function

        ''' <summary>
        ''' Follows the same flow as ActiveBusinessPrincipal.Login, but with the identity that reads
        ''' roles through the UserRoles join.
        ''' </summary>
        Public Shared Sub Login(ByVal Username As String, ByVal Password As String)

            Dim ActiveSession As New ActiveBusinessPrincipalEx(Username, Password)

        End Sub

        Private Sub New(ByVal Username As String, ByVal Password As String)

            Dim CurrentDomain As AppDomain
            CurrentDomain = Thread.GetDomain()

            ' Set the declarative default first since we can't tell 
            '  what state the Thread Principal's in right now
            CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.UnauthenticatedPrincipal)

            ' Save the existing Thread Principal
            Dim PriorPrincipal As IPrincipal = Thread.CurrentPrincipal

            ' Create the Business Identity object before this principal is set, so a failed
            '  load leaves the Thread Principal as it was
            mIdentity = ActiveBusinessIdentityEx.LoadIdentityEx(Username, Password)

            Thread.CurrentPrincipal = Me
            Try
                If Not TypeOf PriorPrincipal Is ActiveBusinessPrincipal Then

                    CurrentDomain.SetThreadPrincipal(Me)

                End If
            Catch

            End Try

        End Sub

    End Class

    <Serializable()> _
    Public Class ActiveBusinessIdentity
		Inherits ActiveReadOnlyBase
		Implements IIdentity

        Protected mUsername As String
        ''' <summary>
        ''' Holds the role names filled by DataPortal_Fetch; the field is Protected so the Ex
        ''' subclass can fill it as well.
        ''' </summary>
        Protected mRoles As New ArrayList

        Public ReadOnly Property IsAuthenticated() As Boolean Implements IIdentity.IsAuthenticated

            Get

                ' Len treats Nothing as zero, so an identity whose fetch found no user is
                ' unauthenticated.
                Return (Len(mUsername) > 0)

            End Get

        End Property

        Public ReadOnly Property AuthenticationType() As String Implements IIdentity.AuthenticationType

            Get

                Return "CSLA"

            End Get

        End Property

        Public ReadOnly Property Name() As String Implements IIdentity.Name

            Get

                Return mUsername

            End Get

        End Property

        Friend Function IsInRole(ByVal Role As String) As Boolean

            ' ArrayList.Contains compares with String.Equals, so a role name must match exactly,
            ' including case.
            Return mRoles.Contains(Role)

        End Function

        Friend Shared Function LoadIdentity(ByVal UserName As String, ByVal Password As String) As ActiveBusinessIdentity

            Dim Criteria As New Criteria(GetType(ActiveBusinessIdentity), UserName, Password)
            ' Passes the target type and the credentials to ActivePortal.Fetch and casts the
            ' returned object to this class.
            Return CType(ActivePortal.Fetch(Criteria), ActiveBusinessIdentity)

        End Function

		Protected Sub New()

            ' Require use of factory methods

        End Sub

        <Serializable()> _
        Protected Class Criteria
            Inherits CriteriaBase

            Public Username As String
            Public Password As String

			Public Sub New(ByVal Type As Type, ByVal Username As String, ByVal Password As String)
                MyBase.New(Type)
                Me.Username = Username
                Me.Password = Password
            End Sub
		End Class

        ''' <summary>
        ''' Runs one command with two statements. The first returns a row only when both username
        ''' and password match, and the second lists that user's roles. Roles are read only when the
        ''' first result had a row; otherwise the name is set empty and the role list stays cleared.
        ''' </summary>
        Protected Overrides Sub DataPortal_Fetch(ByVal Criteria As Object)

            Dim SelectCmd As String
            Dim Crit As Criteria = CType(Criteria, Criteria)

            ' Cleared first so that a repeated fetch on the same object does not keep earlier
            ' roles.
            mRoles.Clear()

            Dim Connection As New SqlClient.SqlConnection(DB("Security"))

            Connection.Open()

            Try

                Dim Cmd As System.Data.SqlClient.SqlCommand = Connection.CreateCommand

                Try

                    ' SelectCmd starts as Nothing, and VB string concatenation treats that as
                    ' empty.
                    SelectCmd = SelectCmd & "select Username "
                    SelectCmd = SelectCmd & "from Users "
                    SelectCmd = SelectCmd & "where (Username = @Username) and "
                    SelectCmd = SelectCmd & "(Password = @Password) "
                    SelectCmd = SelectCmd & ";"
                    SelectCmd = SelectCmd & "select Role "
                    SelectCmd = SelectCmd & "from Roles "
                    SelectCmd = SelectCmd & "where (Username = @Username) "

                    Cmd.CommandText = SelectCmd
                    ' Credentials that are Nothing are sent as empty strings.
                    Cmd.Parameters.AddWithValue("@Username", If(Crit.Username, ""))
                    Cmd.Parameters.AddWithValue("@Password", If(Crit.Password, ""))

                    Dim Tables As New Data.SafeDataReader(Cmd.ExecuteReader)

                    Try

                        If Tables.Read Then

                            ' The stored name is the one supplied by the caller, not the value
                            ' read from the row.
                            mUsername = Crit.Username

                            If Tables.NextResult Then

                                Do While Tables.Read()

                                    mRoles.Add(Tables.GetString("Role"))

                                Loop

                            End If

                        Else
                            mUsername = ""
                        End If

                    Finally
                        ' The nested Finally blocks close the reader, dispose the command and
                        ' close the connection in that order, even when a read throws.
                        Tables.Close()
                    End Try

                Finally
                    Cmd.Dispose()
                End Try

            Finally
                Connection.Close()
            End Try

        End Sub

    End Class

    <Serializable()> _
    Public Class ActiveBusinessIdentityEx
		Inherits ActiveBusinessIdentity

		Private Sub New()

            ' Require use of factory methods

        End Sub

        Friend Shared Function LoadIdentityEx(ByVal UserName As String, ByVal Password As String) As ActiveBusinessIdentityEx

            Dim Criteria As New Criteria(GetType(ActiveBusinessIdentityEx), UserName, Password)
            ' Same as LoadIdentity, except the Criteria names ActiveBusinessIdentityEx as the
            ' type.
            Return CType(ActivePortal.Fetch(Criteria), ActiveBusinessIdentityEx)

        End Function

        ''' <summary>
        ''' Same two-statement flow as the base class, but role names come from the RoleName column
        ''' through the Users, UserRoles and Roles join. The first statement returns all user
        ''' columns, though only whether a row exists is checked.
        ''' </summary>
        Protected Overrides Sub DataPortal_Fetch(ByVal Criteria As Object)

            Dim SelectCmd As String
            Dim Crit As Criteria = CType(Criteria, Criteria)

            mRoles.Clear()

            Dim Connection As New SqlClient.SqlConnection(DB("Security"))

            Connection.Open()

            Try

                Dim Cmd As System.Data.SqlClient.SqlCommand = Connection.CreateCommand

                Try

                    SelectCmd = SelectCmd & "select U.* "
                    SelectCmd = SelectCmd & "from Users U "
                    SelectCmd = SelectCmd & "where (U.Username = @Username) and "
                    SelectCmd = SelectCmd & "(U.Password = @Password) "
                    SelectCmd = SelectCmd & ";"
                    SelectCmd = SelectCmd & "select R.RoleName "
                    SelectCmd = SelectCmd & "from Roles R "
                    SelectCmd = SelectCmd & "inner join UserRoles UR "
                    SelectCmd = SelectCmd & "on (R.ID = UR.RoleID) "
                    SelectCmd = SelectCmd & "inner join Users U "
                    SelectCmd = SelectCmd & "on (U.ID = UR.UserID) "
                    SelectCmd = SelectCmd & "where (U.Username = @Username) "

                    Cmd.CommandText = SelectCmd
                    Cmd.Parameters.AddWithValue("@Username", If(Crit.Username, ""))
                    Cmd.Parameters.AddWithValue("@Password", If(Crit.Password, ""))

                    Dim Tables As New Data.SafeDataReader(Cmd.ExecuteReader)

                    Try

                        If Tables.Read Then

                            mUsername = Crit.Username

                            If Tables.NextResult Then

                                Do While Tables.Read()

                                    mRoles.Add(Tables.GetString("RoleName"))

                                Loop

                            End If

                        Else
                            mUsername = ""
                        End If

                    Finally
                        Tables.Close()
                    End Try

                Finally
                    Cmd.Dispose()
                End Try

            Finally
                Connection.Close()
            End Try

        End Sub

    End Class

End Namespace
