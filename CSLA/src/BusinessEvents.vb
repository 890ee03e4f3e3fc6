Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Names of the events business objects raise about their own state.
''' </summary>
Public NotInheritable Class BusinessEvents
  Public Const IsDirty As String = "IsDirty"
  Public Const IsValid As String = "IsValid"
End Class

''' <summary>
''' Writes an object's serialized form to the debug output, as hex bytes when Binary is set and
''' otherwise as its size; a failure is written instead of thrown.
''' </summary>
Public NotInheritable Class SerializedState

  Public Shared Sub Dump(ByVal Obj As Object, ByVal Header As String, ByVal Binary As Boolean)
    Try
      Dim Buffer As New IO.MemoryStream
      Dim Formatter As New BinaryFormatter
      Formatter.Serialize(Buffer, Obj)
      If Binary Then
        Debug.WriteLine(Header & ": " & BitConverter.ToString(Buffer.ToArray()))
      Else
        Debug.WriteLine(Header & ": " & Buffer.Length & " bytes")
      End If
    Catch ex As Exception
      Debug.WriteLine(Header & ": " & ex.Message)
    End Try
  End Sub

End Class

''' <summary>
''' Rule handlers for BrokenRules.AddRule.
''' </summary>
Public NotInheritable Class ActiveRules

  ''' <summary>
  ''' Broken (False) while the target's property named in the arguments is Nothing or "".
  ''' </summary>
  Public Shared Function Required(ByVal Target As Object, ByVal e As BrokenRules.RuleArgs) As Boolean
    Dim Value As Object = CallByName(Target, e.PropertyName, CallType.Get)
    Return Not Value Is Nothing AndAlso Value.ToString <> ""
  End Function

End Class
