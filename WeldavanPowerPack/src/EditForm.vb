Imports CSLA
Imports ActiveControlBinder
Imports Observer

Public Class EditForm
	Implements Observer.IObserver

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	' THE BINDER MANAGER CONTROLS
	Protected mBinderManager As BinderManager

	''' <summary>
	''' The business object being edited; SetModel registers this form as its observer, and Dispose
	''' unregisters it.
	''' </summary>
	Protected mModel As IEditableBusinessObject

#Region " BusinessObject Helper Functions "

	''' <summary>
	''' Moves the observer registration from the old model to the new one; a Nothing Component
	''' throws on Register, the message box reports it, and mModel is left Nothing with the old
	''' model already unregistered.
	''' </summary>
	Protected Overridable Sub SetModel(ByVal Component As IEditableBusinessObject)
		Try
			If Not (mModel Is Nothing) Then
				mModel.Unregister(Me)
			End If

			mModel = Component
			mModel.Register(Me)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Protected Overridable Sub BeginEdit()
		If mModel Is Nothing Then Return
		' Child models are skipped here and in every other helper, so a form bound to a child
		' never begins, applies, cancels or saves edits itself.
		If mModel.IsChild Then Return

		Try

			' The restore is repeated in the catch, so the cursor stack stays balanced whether or
			' not BeginEdit throws.
			MousePointer.SetPointer()

			mModel.BeginEdit()

			MousePointer.RestorePointer()

		Catch ex As Exception
			MousePointer.RestorePointer()
			MsgBox(ex.GetBaseException.Message, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Protected Overridable Sub ApplyEdit()
		If mModel Is Nothing Then Return
		If mModel.IsChild Then Return

		Try

			MousePointer.SetPointer()

			mModel.ApplyEdit()

			MousePointer.RestorePointer()

		Catch ex As Exception
			MousePointer.RestorePointer()
			MsgBox(ex.GetBaseException.Message, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Protected Overridable Function ApplyEditSave() As Boolean
		'' GOOD HELPER FUNCTION USED FOR 
		'' SAVING SHOULD NORMALLY BE BOUND TO A SAVE
		'' BUTTON ON THE FORM OR A RIGHT-MOUSE SAVE
		''	BUTTON
		If mModel Is Nothing Then Return False
		If mModel.IsChild Then Return False

		' ApplyEdit pushes and pops its own cursor and handles its own errors, so only this Try's
		' push needs the single restore below or in a catch.
		Try
			MousePointer.SetPointer()

			' ''UPDATE THE BINDINGS
			ApplyEdit()

			' ''PERFORM THE REST OF THE SECTION
			CType(mModel, ActiveBusinessBase).Save()

			'' RESET THE CONTROLS
			ResetControls()

		Catch ex As ValidationException
			'VALIDATION EXCEPTION
			MousePointer.RestorePointer()
			' Validation failures add the model's broken-rules text under the message, after a
			' blank line.
			MsgBox(ex.GetBaseException.Message + vbCrLf + vbCrLf + mModel.GetAllBrokenRulesString, MsgBoxStyle.Exclamation)
			Return False
		Catch ex As Exception
			'GENERIC EXCEPTION
			MousePointer.RestorePointer()
			MsgBox(ex.GetBaseException.Message, MsgBoxStyle.Exclamation)
			Return False
		End Try

		' Reached only when ApplyEdit, Save and ResetControls all returned normally.
		MousePointer.RestorePointer()

		' ''SUCCESSFUL
		Return True
	End Function

	Protected Overridable Sub CancelEdit()
		If mModel Is Nothing Then Return
		If mModel.IsChild Then Return

		Try

			MousePointer.SetPointer()

			mModel.CancelEdit()

			MousePointer.RestorePointer()

		Catch ex As Exception
			MousePointer.RestorePointer()
			MsgBox(ex.GetBaseException.Message, MsgBoxStyle.Exclamation)
		End Try
	End Sub

	Protected Overridable Sub DataBind()
		'' BIND THE DATA OBJECT TO THE CONTROLS
		If mModel Is Nothing Then Exit Sub

		' The window title becomes the model's ToString text.
		Me.Text = mModel.ToString
	End Sub

	''' <summary>
	''' Default handler for the form closing in the even that
	''' the boss has not been saved.
	''' </summary>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)

		If mModel Is Nothing Then MyBase.OnClosing(e) : Return
		If mModel.IsChild Then MyBase.OnClosing(e) : Return

		' A clean model is cancelled without a prompt; for a dirty one, Yes keeps the form open
		' when ApplyEditSave returns False, and No discards the edits.
		If Not mModel.IsDirty Then
			Me.CancelEdit()
		Else
			Me.Select()  ''FIND THE CORRECT FORM
			'Ask the question to save the dataentrydetail record
			If MsgBox("Do you want to save?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
				''  WE CANCEL THE EVENT IF THE SAVE FAILED
				e.Cancel = (ApplyEditSave() = False)
			Else
				Me.CancelEdit()
			End If
		End If
		' The e.Cancel set above is passed on, and the base raises Closing to any handlers.
		MyBase.OnClosing(e)
	End Sub

	''' <summary>
	''' Overridable hook run by ApplyEditSave after a successful Save; it does nothing here.
	''' </summary>
	Protected Overridable Sub ResetControls()

	End Sub
#End Region

#Region " IObserver "
	''' <summary>
	''' Called by the registered model; every event is ignored unless a subclass overrides this.
	''' </summary>
	Public Overridable Sub Notification(ByVal Evt As Observer.EventBase) Implements Observer.IObserver.Notification

	End Sub
#End Region
End Class
