Public Class MousePointer

	''' <summary>
	''' Saved cursors, so nested SetPointer calls restore in reverse order; each RestorePointer must
	''' match an earlier SetPointer, or Pop throws on the empty stack.
	''' </summary>
	Private Shared mCursors As New System.Collections.Stack()

	Public Shared Sub SetPointer()
		SetPointer(Cursors.WaitCursor)
	End Sub

	Public Shared Sub SetPointer(ByVal NewCursor As Cursor)
		mCursors.Push(Cursor.Current)
		Cursor.Current = NewCursor
	End Sub

	Public Shared Sub RestorePointer()
		Cursor.Current = CType(mCursors.Pop(), Cursor)
	End Sub
End Class
