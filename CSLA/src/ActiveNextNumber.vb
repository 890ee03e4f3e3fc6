Imports System.Data.SqlClient

#If Not Remoting Then
''' <summary>
''' Hands out the value currently stored in a counter column and leaves the column one higher for
''' the next caller.
''' </summary>
<Serializable()> _
Public Class ActiveNextNumber
  Inherits ActiveReadOnlyBase

#Region " Properties "

  ''' <summary>
  ''' The value read before the increment, which is the number returned to the caller.
  ''' </summary>
  Private mID As Integer
  Public ReadOnly Property ID() As Integer
    Get
      Return mID
    End Get
  End Property

#End Region

#Region " Public methods "

  ''' <summary>
  ''' Goes through ActivePortal, whose fetch fills ID from DataPortal_Fetch.
  ''' </summary>
  Public Shared Function NewNumber(ByVal DataBaseName As String, ByVal TableName As String, ByVal FieldName As String) As ActiveNextNumber
    Return CType(ActivePortal.Fetch(New Criteria(DataBaseName, TableName, FieldName)), ActiveNextNumber)
  End Function

#End Region

#Region " Portal methods "

  <Serializable()> _
  Public Class Criteria

    Public DatabaseName As String = ""
    Public TableName As String = ""
    Public FieldName As String

    Public Sub New(ByVal DatabaseName As String, ByVal TableName As String, ByVal FieldName As String)
      Me.DatabaseName = DatabaseName
      Me.TableName = TableName
      Me.FieldName = FieldName
    End Sub

  End Class

  Protected Sub New()
  End Sub

  Protected Overrides Sub DataPortal_Fetch(ByVal Criteria As Object)
    Dim Crit As Criteria = CType(Criteria, Criteria)
    Dim Success As Boolean = False
    Dim cn As New SqlConnection(DB(Crit.DatabaseName))
    cn.Open()
    Try
      Dim sql As String
      Dim Cnt As Integer = 0
      While Cnt < 10 And Not Success
        Dim tr As SqlTransaction
        ' Read and update share one Serializable transaction, so other transactions cannot change
        ' the value between the read and the update.
        tr = cn.BeginTransaction(IsolationLevel.Serializable)
        Try
          Dim command As SqlCommand = cn.CreateCommand
          Try
            command.Connection = cn
            command.Transaction = tr
            sql = "select " & Crit.FieldName
            sql &= " from " & Crit.TableName
            command.CommandText = sql
            Dim dr As New CSLA.Data.SafeDataReader(command.ExecuteReader)
            Try
              ' Only the first row is read. An empty table gives no row, so GetInt32 throws and
              ' the transaction rolls back.
              dr.Read()
              mID = dr.GetInt32(Crit.FieldName)
            Finally
              dr.Close()
            End Try
          Finally
            command.Dispose()
          End Try
          ' The update has no where clause, so every row gets the new value; for example, a stored
          ' 41 returns ID 41 and leaves 42.
          sql = "update " & Crit.TableName & " set "
          sql &= Crit.FieldName & " = " & CStr(mID + 1)
          command.CommandText = sql
          command.ExecuteNonQuery()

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
      Throw New Exception("Cannot get next number for " & Crit.FieldName)
    End If

  End Sub

#End Region

End Class
#End If
