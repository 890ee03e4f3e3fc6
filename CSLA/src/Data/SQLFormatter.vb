Namespace Data
	''' <summary>
	''' Turns values into SQL literal text for statements built by concatenation. Every result ends
	''' with ", " when AddComma is set, or with a single space otherwise, so calls can be chained
	''' into column lists. Strings are quoted with single quotes doubled. An empty SmartDate,
	''' Guid.Empty, or a lookup equal to its blank key becomes NULL. The Ex variants return
	''' comparison fragments, " = value" or " IS NULL", for WHERE clauses.
	''' </summary>
	Public Class SQLFormatter
		Public Shared NullKey As String
		Public Shared NullKeyGUID As Guid

		Private Sub New()

		End Sub

		Public Shared Function FmtString(ByVal Value As String, Optional ByVal AddComma As Boolean = False) As String
			' Example: O'Neil gives 'O''Neil' followed by a space.
			Return "'" & Value.Replace("'", "''") & "'" & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtInt32(ByVal Value As Int32, Optional ByVal AddComma As Boolean = False) As String
			Return Value.ToString & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtInt16(ByVal Value As Int16, Optional ByVal AddComma As Boolean = False) As String
			Return Value.ToString & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtInt64(ByVal Value As Int64, Optional ByVal AddComma As Boolean = False) As String
			Return Value.ToString & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtDouble(ByVal Value As Double, Optional ByVal AddComma As Boolean = False) As String
			' A culture decimal comma becomes a dot, so 1,5 gives "1.5 ".
			Return Replace(Value.ToString, ",", ".") & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtDecimal(ByVal Value As Decimal, Optional ByVal AddComma As Boolean = False) As String
			Return Replace(Value.ToString, ",", ".") & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtFloat(ByVal Value As Single, Optional ByVal AddComma As Boolean = False) As String
			Return Replace(Value.ToString, ",", ".") & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtSmartDate(ByVal Value As SmartDate, Optional ByVal AddComma As Boolean = False) As String
			If Value.IsEmpty Then
				Return "NULL" & CStr(IIf(AddComma, ", ", " "))
			End If
			' Month/day/year with no zero padding; the time part is dropped.
			Return "'" & Month(Value.Date) & "/" & Microsoft.VisualBasic.Day(Value.Date) & "/" & Microsoft.VisualBasic.Year(Value.Date) & "'" & CStr(IIf(AddComma, ", ", " "))

		End Function

		Public Shared Function FmtGUID(ByVal Value As System.Guid, Optional ByVal AddComma As Boolean = False) As String
			If Value.Equals(Guid.Empty) Then
				Return "NULL" & CStr(IIf(AddComma, ", ", " "))
			Else
				Return "'" & Value.ToString() & "'" & CStr(IIf(AddComma, ", ", " "))
			End If
		End Function

		Public Shared Function FmtBoolean(ByVal Value As Boolean, Optional ByVal AddComma As Boolean = False) As String
			' Booleans become 1 or 0.
			Return CStr(IIf(Value = True, "1", "0")) & CStr(IIf(AddComma, ", ", " "))
		End Function

		Public Shared Function FmtLookup(ByVal Value As String, ByVal BlankKey As String, Optional ByVal AddComma As Boolean = False) As String
			If Value.Equals(BlankKey) Then
				Return "NULL" & CStr(IIf(AddComma, ", ", " "))
			Else
				Return "'" & Value.ToString().Replace("'", "''") & "'" & CStr(IIf(AddComma, ", ", " "))
			End If
		End Function

		Public Shared Function FmtLookup(ByVal Value As Int32, ByVal BlankKey As String, Optional ByVal AddComma As Boolean = False) As String
			' The number is compared as text, so a Value of 0 with BlankKey "0" gives NULL.
			If Value.ToString.Equals(BlankKey) Then
				Return "NULL" & CStr(IIf(AddComma, ", ", " "))
			Else
				Return Value.ToString() & CStr(IIf(AddComma, ", ", " "))
			End If
		End Function

		Public Shared Function FmtLookupEx(ByVal Value As String, ByVal BlankKey As String, Optional ByVal AddComma As Boolean = False) As String
			If Value.Equals(BlankKey) Then
				Return " IS NULL" & CStr(IIf(AddComma, ", ", " "))
			Else
				' Example: "Code" & FmtLookupEx("A", "") gives "Code = 'A' ".
				Return " = '" & Value.ToString().Replace("'", "''") & "'" & CStr(IIf(AddComma, ", ", " "))
			End If
		End Function

		Public Shared Function FmtLookupEx(ByVal Value As Int32, ByVal BlankKey As String, Optional ByVal AddComma As Boolean = False) As String
			If Value.ToString.Equals(BlankKey) Then
				Return " IS NULL" & CStr(IIf(AddComma, ", ", " "))
			Else
				Return " = " & Value.ToString() & CStr(IIf(AddComma, ", ", " "))
			End If
		End Function

	End Class
End Namespace
