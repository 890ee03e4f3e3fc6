Imports System.Data.SqlClient

#If Not Remoting Then
''' <summary>
''' Finds the lowest unused code of the form prefix plus zero-padded number among the existing
''' values of one column.
''' </summary>
Public Class ActiveNextCode
  Inherits ActiveReadOnlyBase

#Region " Properties "

  Protected mCode As String = ""

  Public ReadOnly Property Code() As String
    Get
      Return mCode
    End Get
  End Property

#End Region

#Region " Public methods "

  ''' <summary>
  ''' Length is the total code length including the prefix; for example, prefix "AB" with Length 5
  ''' yields codes AB001, AB002, and so on.
  ''' </summary>
  Public Shared Function NextCode(ByVal DataBaseName As String, ByVal Table As String, ByVal Field As String, ByVal Prefix As String, ByVal Length As Integer) As ActiveNextCode
    Return CType(ActivePortal.Fetch(New Criteria(DataBaseName, Table, Field, Prefix, Length)), ActiveNextCode)
  End Function

#End Region

#Region " Portal methods "

  <Serializable()> _
  Public Class Criteria

    Public DatabaseName As String = ""
    Public Table As String = ""
    Public Field As String = ""
    Public Prefix As String = ""
    Public Length As Integer = -1

    Public Sub New(ByVal DatabaseName As String, ByVal Table As String, ByVal Field As String, ByVal Prefix As String, ByVal Length As Integer)
      Me.DatabaseName = DatabaseName
      Me.Table = Table
      Me.Field = Field
      Me.Prefix = Prefix
      Me.Length = Length
    End Sub

  End Class

  Protected Overrides Sub DataPortal_Fetch(ByVal Criteria As Object)
    Dim Crit As Criteria = CType(Criteria, Criteria)
    Dim Success As Boolean = False

    ' Distinct values in ascending order, limited to those starting with Prefix when one is given;
    ' an empty Prefix scans the whole column.
    Dim Sql As String = "select distinct(" & Crit.Field
    Sql &= ") from " & Crit.Table
    If Crit.Prefix <> "" Then
      Sql &= " where " & Crit.Field & " like "
      Sql &= "@Prefix "
    End If
    Sql &= " order by  " & Crit.Field

    Dim cn As New SqlConnection(DB(Crit.DatabaseName))
    cn.Open()
    Try
      Dim Cnt As Integer = 0
      While Cnt < 10 And Not Success
        Dim tr As SqlTransaction
        ' The transaction only reads; no row is written here, so this method does not store the
        ' code it returns.
        tr = cn.BeginTransaction(IsolationLevel.Serializable)
        Try
          Dim command As SqlCommand = cn.CreateCommand
          Try
            command.Transaction = tr

            command.CommandText = Sql
            ' The appended % makes LIKE match any value that begins with the prefix.
            If Crit.Prefix <> "" Then command.Parameters.AddWithValue("@Prefix", Crit.Prefix & "%")
            Dim dr As New CSLA.Data.SafeDataReader(command.ExecuteReader)
            Try
              Dim Code As String
              Dim [Mod] As Boolean = False
              Dim NextNo As Integer = 1
              Dim Len As Integer
              Dim SNext As String = ""
              ' Width of the numeric part. Length must be at least the prefix length, since StrDup
              ' raises an error for a negative count.
              Len = Crit.Length - Microsoft.VisualBasic.Len(Crit.Prefix)
              Code = ""
              ' The expected first code, for example "AB" & Format(1, "000") = "AB001"; zero
              ' padding keeps string order equal to numeric order while numbers fit the width.
              SNext = Crit.Prefix & Format(NextNo, StrDup(Len, "0"))
              ' Walks the sorted codes, advancing the expected code while they match, and treats
              ' the first mismatch as a gap. With AB001, AB002, AB004, the expected AB003 differs
              ' from AB004, so AB003 is returned.
              While dr.Read And Not [Mod]
                Code = dr.GetString(Crit.Field)
                ' Blank values and codes of another length are skipped so they do not count as a gap.
                If Code.Trim <> "" AndAlso Code.Length = Crit.Length Then
                  If SNext <> Code Then
                    mCode = SNext
                    [Mod] = True
                  Else
                    NextNo = NextNo + 1
                    SNext = Crit.Prefix & Format(NextNo, StrDup(Len, "0"))
                  End If
                End If
              End While
              ' No gap was found. With no rows NextNo is still 1, so AB001 is returned. With only
              ' AB001 and AB002, NextNo is 3 and AB003 differs from the last code read, so AB003
              ' is used.
              If Not [Mod] Then
                If NextNo = 1 Then
                  mCode = SNext
                ElseIf SNext <> Code Then
                  mCode = SNext
                  [Mod] = True
                End If
              End If
            Finally
              dr.Close()
            End Try
          Finally
            command.Dispose()
          End Try

          tr.Commit()
          Success = True
        Catch ex As Exception
          tr.Rollback()
        End Try
        Cnt = Cnt + 1
      End While
    Finally
      cn.Close()
    End Try

    If Not Success Then
      Throw New Exception("Cannot get next code for " & Crit.Table)
    End If

  End Sub

#End Region

End Class
#End If
