Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Shared helpers for replacing a control's data binding and turning an exception into display
''' text.
''' </summary>
Module Util
#Region " Binding "
    Public Sub BindField(ByVal control As Control, ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String)
        Try
            Dim i As Integer
            Dim b As Binding
            ' Walks backwards so that removing a binding does not shift the index of bindings not
            ' yet visited.
            For i = control.DataBindings.Count - 1 To 0 Step -1
                b = control.DataBindings.Item(i)
                If b.PropertyName = propertyName Then
                    control.DataBindings.Remove(b)
                End If
            Next
            ' Any earlier binding for this property was removed above, since Windows Forms rejects
            ' two bindings on one property. A combo with nothing selected writes "" to the property,
            ' and "" shows as no selection (a combo is cleared first: under Mono it keeps its old
            ' selection when the new value matches no entry).
            If TypeOf control Is ComboBox Then CType(control, ComboBox).SelectedIndex = -1
            b = control.DataBindings.Add(propertyName, dataSource, dataMember, False, DataSourceUpdateMode.OnValidation, "")
            b.DataSourceNullValue = ""
        Catch ex As Exception
            MsgBox("Error binding: " & ex.Message & vbCrLf & _
                   "Control Name: " & control.Name & vbCrLf & _
                   "Property Name: " & propertyName & vbCrLf & _
                   "Data Member: " & dataMember)
        End Try
    End Sub
#End Region

#Region " HandleError "
    Public Function HandleError(ByVal ex As System.Exception) As String
        Dim sb As New StringBuilder
        sb.Append(ex.Message)
        ' Only the first inner exception is included: an error wrapping A, which wraps B, yields
        ' the outer message, a line break, then A's message.
        If Not ex.InnerException Is Nothing Then
            sb.Append(vbCrLf)
            sb.Append(ex.InnerException.Message)
        End If
        Return sb.ToString()

    End Function
#End Region

End Module
