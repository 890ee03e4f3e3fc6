Imports System.Windows.Forms

Imports Infragistics.Win.UltraWinGrid

''' <summary>
''' Moves focus into an UltraGrid, either onto its first data row or, when the grid is empty, onto a
''' template add-row shown at the top.
''' </summary>
Module UltraGridHelper
    Public Sub activateFirstCell(ByVal Grid As UltraGrid, Optional ByVal blnEnterEditMode As Boolean = True)
        Dim col As UltraGridColumn

        If Grid.Rows.Count > 0 Then
            Grid.Rows(0).Activate()
            ' Takes the first column visible in band 0 within the active column scroll region, so
            ' hidden columns are skipped.
            col = Grid.DisplayLayout.Bands(0).GetFirstVisibleCol(Grid.GetActiveColScrollRegion(False), False)
            Grid.Rows(0).Cells(col).Activate()
            If blnEnterEditMode Then
                ' Puts the active cell into edit mode; otherwise the cell is only selected.
                Grid.PerformAction(UltraGridAction.EnterEditMode, False, False)
            Else
                Grid.ActiveCell.Selected = True
            End If
        Else
            ' With no rows, only a fixed or template add-row on top is used; any other AllowAddNew
            ' setting leaves the grid untouched.
            If Grid.DisplayLayout.Override.AllowAddNew = AllowAddNew.FixedAddRowOnTop OrElse Grid.DisplayLayout.Override.AllowAddNew = AllowAddNew.TemplateOnTop Then
                If Not Grid.Rows.TemplateAddRow Is Nothing Then
                    col = Grid.DisplayLayout.Bands(0).GetFirstVisibleCol(Grid.GetActiveColScrollRegion(False), False)
                    Grid.Rows.TemplateAddRow.Cells(col).Activate()
                    Grid.ActiveRow.Cells(Grid.DisplayLayout.Bands(0).GetFirstVisibleCol(Grid.GetActiveColScrollRegion(False), False)).Activate()
                    If blnEnterEditMode Then
                        Grid.PerformAction(UltraGridAction.EnterEditMode, False, False)
                    Else
                        Grid.ActiveCell.Selected = True
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub activateFirstRow(ByVal Grid As UltraGrid)
        ' Any exception raised during activation is caught and discarded here.
        Try
            If Grid.Rows.Count > 0 Then
                Grid.Rows(0).Activate()
            Else
                If Not Grid.Rows.TemplateAddRow Is Nothing Then
                    Grid.Rows.TemplateAddRow.Activate()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Module
