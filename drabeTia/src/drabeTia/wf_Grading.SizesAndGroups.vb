' Code for the grading form's sizes list and groups list, plus a file-delete helper and a
' background load of grading systems. The worker reads grading systems from the library folder; on
' completion the UI thread re-enables the tabs, clears _IsUpdating and calls Menu_ShowData. Keys,
' double clicks and toolbar buttons in both lists all go through the toolbar click handlers. Those
' handlers open modal editors, write the result back into the list and then call Menu_CheckData.
' The shared _IsUpdating flag mutes the list handlers while code changes items. _MouseLocation,
' updated by MouseMove, tells real checkbox clicks apart from other check changes.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports gartatro.Core
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI

Namespace drabeTia
Partial Friend Class wf_Grading
	Inherits Form

#Region "Others"

	''' <summary>
	''' Returns True when the file is gone, whether it was deleted or never existed. Returns False
	''' for Nothing, for Abort or Ignore, and on any other exception. A failed Delete, such as a locked
	''' file, shows the same prompt as a file that is still there. Retry tries again.
	''' </summary>
	Private Function DeleteFile(ivFileInf As IO.FileInfo) As Boolean

		Try
			If ivFileInf Is Nothing Then Exit Function
			' Refresh first so Exists reports the disk state instead of a cached value.
			ivFileInf.Refresh()
' Retry from the dialog jumps back here and tries the delete again.
try_again:
			If ivFileInf.Exists = True Then
				' A failed delete is swallowed on purpose; the Exists check below decides the
				' outcome.
				Try
					ivFileInf.Delete()
				Catch
				End Try
				' Refresh again so the following check sees whether the delete actually removed
				' the file.
				ivFileInf.Refresh()
			End If
			If ivFileInf.Exists = True Then
				Dim mLoResult As DialogResult = MessageBox.Show(Me, String.Format(MyPlugin.d.Get("Unable to delete the file '{0}'."), ivFileInf.FullName), MyPlugin.d.Get("Error"), MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning)
				If mLoResult = DialogResult.Retry Then
					GoTo try_again
				End If
				' Abort and Ignore both leave through here, so the function returns its default
				' False.
				Exit Function
			End If
			Return True

		Catch ex As Exception
			Return False
		End Try
	End Function

#End Region

#Region "Background Worker"

	''' <summary>
	''' Runs on the worker thread and touches no controls. pGradingSystems is replaced only when
	''' LibraryPath parses as a directory. Any exception is swallowed, so pGradingSystems then keeps
	''' its previous value.
	''' </summary>
	Private Sub bwLoadIncrements_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwLoadIncrements.DoWork

		Try
			Dim mLoDirInf As IO.DirectoryInfo = Nothing
			If [lib].net.lib_Parse.DirectoryInfoTryParse(_Grading.LibraryPath, mLoDirInf) = True Then
				pGradingSystems = [lib].rhino.net.obj_GradingSystemList.ParseDirectory(mLoDirInf, True, MyPlugin.d)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Runs back on the UI thread after DoWork has finished, so it is safe to enable controls and
	''' rebuild the display from pGradingSystems here.
	''' </summary>
	Private Sub bwLoadIncrements_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwLoadIncrements.RunWorkerCompleted

		tcMain.Enabled = True
		_IsUpdating = False
		Menu_ShowData()
	End Sub

#End Region

#Region "Listview"

#Region "Sizes"

#Region "ListView"

	''' <summary>
	''' Skipped while _IsUpdating, so code that sizes columns does not overwrite the saved widths.
	''' The whole width array is saved each time, not just the changed column.
	''' </summary>
	Private Sub lvSizes_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvSizes.ColumnWidthChanged

		Try
			If _IsUpdating = True Then Exit Sub
			If e.ColumnIndex >= 0 Then
				_lvSizes_ColumnsWidth(e.ColumnIndex) = lvSizes.Columns(e.ColumnIndex).Width
				My.Settings.wf_Grading_lvSizes_ColumnsWidth = [lib].net.lib_Convert.ToStringCollection(_lvSizes_ColumnsWidth)
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvSizes_ColumnWidthChanged")
		End Try
	End Sub

	''' <summary>
	''' Shortcuts call PerformClick, so the same Enabled guards and error handling apply as for a
	''' mouse click on the toolbar.
	''' </summary>
	Private Sub lvSizes_KeyDown(sender As Object, e As KeyEventArgs) Handles lvSizes.KeyDown

		Try

			If e.KeyCode = Keys.Insert Then
				tsSizes_Add.PerformClick()
			ElseIf e.KeyCode = Keys.F2 Then
				tsSizes_Edit.PerformClick()
			ElseIf e.KeyCode = Keys.F5 Then
			ElseIf e.KeyCode = Keys.Delete Then
				tsSizes_Delete.PerformClick()
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvSizes_KeyDown")
		End Try
	End Sub

	Private Sub lvSizes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvSizes.SelectedIndexChanged

		Try
			If _IsUpdating = True Then Exit Sub

			tsSizes_UpdateStates()

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvSizes_SelectedIndexChanged")
		End Try
	End Sub

	''' <summary>
	''' A double click on a checkbox only toggles the check (handled in ItemChecked) and does not
	''' open the editor.
	''' </summary>
	Private Sub lvSizes_DoubleClick(sender As Object, e As EventArgs) Handles lvSizes.DoubleClick

		Try
			If [lib].net.lib_Forms.Listview_IsOnCheckBox(_MouseLocation) = True Then Exit Sub
			tsSizes_Edit.PerformClick()

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvSizes_DoubleClick")
		End Try
	End Sub

	''' <summary>
	''' This is the only place _MouseLocation is set; DoubleClick and ItemChecked use it for
	''' hit-testing the checkbox.
	''' </summary>
	Private Sub lvSizes_MouseMove(sender As Object, e As MouseEventArgs) Handles lvSizes.MouseMove

		_MouseLocation = e.Location
	End Sub

	Private Sub lvSizes_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lvSizes.ItemChecked

		' An empty _MouseLocation means the mouse has not moved over the list yet, so the check
		' change did not come from a pointer click and is ignored.
		If _IsUpdating = True OrElse _MouseLocation.IsEmpty = True OrElse e Is Nothing OrElse e.Item Is Nothing Then Exit Sub
		Try
			'Kontrola, zda jsem klikl na správnou stranu (checkbox), jinak opraví ten správný check.
			If [lib].net.lib_Forms.Listview_IsOnCheckBox(_MouseLocation) = True Then
				'Kontrola, pokud  nechci zaškrtnout referenci
				If TypeOf e.Item.Tag Is [lib].rhino.net.obj_SizeItem Then
					' The reference size may never be checked. Both sizes are formatted to two
					' decimals and compared as strings, so tiny floating differences still count
					' as a match. A match undoes the check inside _IsUpdating so this handler does
					' not run again.
					If [lib].net.lib_Utils.FormatNumber(CType(e.Item.Tag, [lib].rhino.net.obj_SizeItem).Size, 2, False, True) = [lib].net.lib_Utils.FormatNumber(_Grading.Range.Reference, 2, False, True) Then
						_IsUpdating = True
						e.Item.Checked = False
						_IsUpdating = False
					Else
						Menu_CheckData()
					End If
				End If
			Else
				' The click landed outside the checkbox, for example on the row text, so the
				' toggle is reversed; _IsUpdating stops this from re-entering.
				_IsUpdating = True
				e.Item.Checked = Not e.Item.Checked
				_IsUpdating = False
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvSizes_ItemChecked")
		End Try
	End Sub

#End Region

#Region "ToolStrip"

	Private Sub tsSizes_Add_Click(sender As Object, e As EventArgs) Handles tsSizes_Add.Click

		Try
			If tsSizes_Add.Enabled = False Then Exit Sub
			' Clearing the selection makes Size_Edit append the new row instead of replacing a
			' selected one.
			lvSizes.SelectedItems.Clear()
			Size_Add(Cursor.Position)

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "tsSizes_Add_Click")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try
	End Sub

	Private Sub tsSizes_Edit_Click(sender As Object, e As EventArgs) Handles tsSizes_Edit.Click

		Try
			If tsSizes_Edit.Enabled = False Then Exit Sub

			' Only a single selected row holding an obj_SizeItem can be edited; anything else is
			' silently ignored.
			If lvSizes.SelectedItems.Count = 1 AndAlso TypeOf lvSizes.SelectedItems(0).Tag Is [lib].rhino.net.obj_SizeItem Then
				Dim mLoItem As [lib].rhino.net.obj_SizeItem = lvSizes.SelectedItems(0).Tag

				' Places the editor just below the cursor. For example, cursor Y 400 and font
				' height 16 give Y 424.
				Dim mLoMenuPos As New Point(Cursor.Position.X, CInt(Cursor.Position.Y + lvSizes.Font.Height * 1.5))
				Size_Edit(mLoItem, mLoMenuPos)
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "tsSizes_Edit_Click")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try
	End Sub

	Private Sub tsSizes_Delete_Click(sender As Object, e As EventArgs) Handles tsSizes_Delete.Click

		Try
			If tsSizes_Delete.Enabled = False Then GoTo Exit_Sub
			If lvSizes.SelectedItems.Count > 0 Then
				' The selected items are copied first, because removing rows changes SelectedItems
				' while the loop would still be reading it.
				Dim mLoList As New List(Of ListViewItem)
				For i As Integer = 0 To lvSizes.SelectedItems.Count - 1
					mLoList.Add(lvSizes.SelectedItems(i))
				Next

				For i As Integer = 0 To mLoList.Count - 1
					lvSizes.Items.Remove(mLoList(i))
				Next

				Menu_CheckData()
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "tsSizes_Delete_Click")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try

' Reached both from the disabled guard and after the normal path, so button states and focus are
' refreshed either way.
Exit_Sub:
		tsSizes_UpdateStates()
		lvSizes.Focus()
	End Sub

#End Region

	''' <summary>
	''' Opens the size editor modally with the list of existing sizes. On OK the returned size
	''' becomes a new ListViewItem. It replaces the first selected row, or is appended when nothing
	''' is selected. The form is disposed outside the Try, so it is also disposed when an error was
	''' shown.
	''' </summary>
	Private Sub Size_Edit(item As [lib].rhino.net.obj_SizeItem, ivMenuPosition As Point)

		Dim mLoForm As wf_Grading_Size_Edit = Nothing
		Try

			mLoForm = New wf_Grading_Size_Edit(item, _Grading.Sizes, ivMenuPosition)
			mLoForm.ShowDialog(_Win32Handle)

			If mLoForm.DialogResult = DialogResult.OK Then
				Dim mLoSizeItem As [lib].rhino.net.obj_SizeItem = mLoForm.SizeItem
				Dim mLoListItem As ListViewItem = GetListViewItem(mLoSizeItem)

				If mLoListItem IsNot Nothing Then
					' Muting the handlers stops selection and check events from firing while a row
					' is swapped or added.
					_IsUpdating = True
					If lvSizes.SelectedItems.Count > 0 Then
						lvSizes.Items(lvSizes.SelectedItems(0).Index) = mLoListItem
						mLoListItem.EnsureVisible() : mLoListItem.Selected = True
					Else
						lvSizes.Items.Add(mLoListItem)
						mLoListItem.EnsureVisible() : mLoListItem.Selected = True
					End If
					_IsUpdating = False
				End If
				Menu_CheckData()
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "Size_Edit")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try

		If mLoForm IsNot Nothing Then mLoForm.Dispose()
		tsSizes_UpdateStates()
		lvSizes.Focus()
	End Sub

	''' <summary>
	''' Builds a proposed size and then hands it to Size_Edit. With no sizes yet, the default item
	''' is used as is. Otherwise the new value is the last size plus the range step; for example,
	''' last 40 and step 2 give 42.
	''' </summary>
	Private Sub Size_Add(ivMenuPosition As Point)

		Try
			Dim mLoItem As New [lib].rhino.net.obj_SizeItem(True)

			'Pokud existuj rozpady, tak vezmi ten poslední a hodnotu zvětši o krok.
			If _Grading.Sizes.Count > 0 Then
				' Uses the last entry of _Grading.Sizes, not the last row of the list view.
				Dim mLoPrevItem As [lib].rhino.net.obj_SizeItem = _Grading.Sizes(_Grading.Sizes.Count - 1)
				mLoItem.Size = mLoPrevItem.Size + _Grading.Range.Step

				'Zkusí najít vybraný přírůstek
				'- pokud najde, tak zjistí finální hodnotu
				'- pokud nenajde, tak si nějak poradí...
				Dim mLoIndex As Integer = pGradingSystems.IndexOf(_Grading.Increments)
				' When no grading system matches _Grading.Increments, the item keeps only its
				' stepped Size.
				If mLoIndex >= 0 Then
					'Pokud existuje soubor s přírůstky,
					'tak zjištění hodnoty přírůstku

					Dim mLoGradingSystemItem As [lib].rhino.net.obj_GradingSystemItem = pGradingSystems.Item(mLoIndex)
					Dim mLoGradingRange As New [lib].rhino.net.obj_GradingRange(_Grading.Range)
					' Ending the range at the new size makes the computed list reach that size, so
					' it can be looked up below.
					mLoGradingRange.End = mLoItem.Size

					Dim mLoSizes As [lib].rhino.net.obj_SizeList = Nothing
					' Grading systems of type Grading compute from their Sizes; every other type
					' computes from their Increments.
					If mLoGradingSystemItem.Type = [lib].rhino.net.obj_GradingSystemItem.eType.Grading Then
						mLoSizes = [lib].rhino.net.lib_Grading.Grading_Compute(mLoGradingRange, _Grading.Dimensions, mLoGradingSystemItem.Sizes, MyPlugin.ToleranceMillimeters)

					Else
						mLoSizes = [lib].rhino.net.lib_Grading.Grading_Compute(mLoGradingRange, _Grading.Dimensions, mLoGradingSystemItem.Increments, MyPlugin.ToleranceMillimeters)
					End If

					If mLoSizes IsNot Nothing Then
						' Lookup matches to two decimals. When it is found, the item is rebuilt
						' from the computed entry. When it is not found, the stepped Size item
						' stays.
						Dim mLoFindIndex As Integer = mLoSizes.IndexOf(mLoItem.Size, 2)
						If mLoFindIndex >= 0 Then mLoItem = New [lib].rhino.net.obj_SizeItem(mLoSizes(mLoFindIndex))
						' The computed list is only needed for this lookup and is disposed right
						' after.
						mLoSizes.Dispose()
					End If
				End If
			End If

			Size_Edit(mLoItem, ivMenuPosition)

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "Size_Add")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try
	End Sub

#End Region

#Region "Groups"

#Region "ListView"

	Private Sub lvGroups_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvGroups.ColumnClick

		Try
			' Column name and sort order are both saved so the same sort can be restored later.
			' The order is whatever ListView_SortByColumn returns after sorting.
			_lvGroups_SortColumn = lvGroups.Columns(e.Column).Name

			My.Settings.wf_Grading_lvGroups_SortColumn = _lvGroups_SortColumn

			_lvGroups_SortOrder = [lib].net.lib_Forms.ListView_SortByColumn(lvGroups, e.Column, False, Nothing)
			My.Settings.wf_Grading_lvGroups_SortOrder = _lvGroups_SortOrder.ToString
			tsGroups_UpdateStates()

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvGroups_ColumnClick")
		End Try
	End Sub

	Private Sub lvGroups_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvGroups.ColumnWidthChanged

		Try
			If _IsUpdating = True Then Exit Sub
			If e.ColumnIndex >= 0 Then
				_lvGroups_ColumnsWidth(e.ColumnIndex) = lvGroups.Columns(e.ColumnIndex).Width
				My.Settings.wf_Grading_lvGroups_ColumnsWidth = [lib].net.lib_Convert.ToStringCollection(_lvGroups_ColumnsWidth)
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvGroups_ColumnWidthChanged")
		End Try
	End Sub

	Private Sub lvGroups_KeyDown(sender As Object, e As KeyEventArgs) Handles lvGroups.KeyDown

		Try

			If e.KeyCode = Keys.Insert Then
				tsGroups_Add.PerformClick()
			ElseIf e.KeyCode = Keys.F2 Then
				tsGroups_Edit.PerformClick()
			ElseIf e.KeyCode = Keys.F5 Then
			ElseIf e.KeyCode = Keys.Delete Then
				tsGroups_Delete.PerformClick()
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvGroups_KeyDown")
		End Try
	End Sub

	''' <summary>
	''' Rebuilds the viewport preview from scratch for the current selection. Each selected group
	''' adds a plane at its origin, parallel to world XY, to the draw list. It also selects the
	''' group's Rhino objects by id; ids with no object in the active document are skipped. Redraw
	''' happens once after the loop, and only when something is selected.
	''' </summary>
	Private Sub lvGroups_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvGroups.SelectedIndexChanged

		Try
			If _IsUpdating = True Then Exit Sub

			ClearPreview()

			If lvGroups.SelectedItems.Count > 0 Then
				For i As Integer = 0 To lvGroups.SelectedItems.Count - 1
					If TypeOf lvGroups.SelectedItems(i).Tag Is [lib].rhino.net.obj_GradingGroupItem Then
						Dim mLoItem As [lib].rhino.net.obj_GradingGroupItem = lvGroups.SelectedItems(i).Tag

						'Zobrazení rovin v každém okně
						Dim plane As New Rhino.Geometry.Plane(mLoItem.Origin, Vector3d.XAxis, Vector3d.YAxis)
						Dim item As New obj_DisplayObjectItem(True) With {.[Object] = plane}
						MyPlugin.Display.OnCmdDrawObjs.Add(item)


						For j As Integer = 0 To mLoItem.Objects.Count - 1
							Dim mLoRhinoObject As RhinoObject = RhinoDoc.ActiveDoc.Objects.Find(mLoItem.Objects(j))
							If mLoRhinoObject IsNot Nothing Then mLoRhinoObject.Select(True)
						Next
					End If
				Next
				RhinoDoc.ActiveDoc.Views.Redraw()
			End If
			tsGroups_UpdateStates()

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "lvGroups_SelectedIndexChanged")
		End Try
	End Sub

	''' <summary>
	''' Unlike the sizes list, there is no checkbox test here, so any double click opens the editor.
	''' </summary>
	Private Sub lvGroups_DoubleClick(sender As Object, e As EventArgs) Handles lvGroups.DoubleClick

		tsGroups_Edit.PerformClick()
	End Sub

#End Region

#Region "ToolStrip"

	Private Sub tsGroups_Add_Click(sender As Object, e As EventArgs) Handles tsGroups_Add.Click

		Try
			If tsGroups_Add.Enabled = False Then Exit Sub

			' Records the requested action in _OutputFlag and hides the form so the user can pick
			' objects in Rhino.
			_OutputFlag = "GroupObjs_Select"
			Hide()

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "tsGroups_Add_Click")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try
	End Sub

	Private Sub tsGroups_Edit_Click(sender As Object, e As EventArgs) Handles tsGroups_Edit.Click

		Try
			If tsGroups_Edit.Enabled = False Then Exit Sub

			' As with sizes, only a single selected obj_GradingGroupItem can be edited.
			If lvGroups.SelectedItems.Count = 1 AndAlso TypeOf lvGroups.SelectedItems(0).Tag Is [lib].rhino.net.obj_GradingGroupItem Then
				Dim mLoItem As [lib].rhino.net.obj_GradingGroupItem = lvGroups.SelectedItems(0).Tag

				Dim mLoMenuPos As New Point(Cursor.Position.X, CInt(Cursor.Position.Y + lvGroups.Font.Height * 1.5))
				Group_Edit(mLoItem, mLoMenuPos)
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "tsGroups_Edit_Click")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try
	End Sub

	Private Sub tsGroups_Delete_Click(sender As Object, e As EventArgs) Handles tsGroups_Delete.Click

		Try
			If tsGroups_Delete.Enabled = False Then GoTo Exit_Sub

			If lvGroups.SelectedItems.Count > 0 Then
				Dim mLoList As New List(Of ListViewItem)
				For i As Integer = 0 To lvGroups.SelectedItems.Count - 1
					mLoList.Add(lvGroups.SelectedItems(i))
				Next

				For i As Integer = 0 To mLoList.Count - 1
					lvGroups.Items.Remove(mLoList(i))
				Next

				Menu_CheckData()
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "tsGroups_Delete_Click")
			MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try

Exit_Sub:
		tsGroups_UpdateStates()
		lvGroups.Focus()
	End Sub

#End Region

	''' <summary>
	''' Works like Size_Edit but without _IsUpdating around the row swap, so lvGroups selection
	''' handlers still run and redraw the preview. Errors here are only logged, with no message box.
	''' </summary>
	Private Sub Group_Edit(item As [lib].rhino.net.obj_GradingGroupItem, ivMenuPosition As Point)

		Dim mLoForm As wf_Grading_Group_Edit = Nothing
		Try

			mLoForm = New wf_Grading_Group_Edit(item, ivMenuPosition)
			mLoForm.ShowDialog(_Win32Handle)

			If mLoForm.DialogResult = DialogResult.OK Then
				Dim mLoGroupItem As [lib].rhino.net.obj_GradingGroupItem = mLoForm.Group
				Dim mLoListItem As ListViewItem = GetListViewItem(mLoGroupItem)

				If mLoListItem IsNot Nothing Then
					If lvGroups.SelectedItems.Count > 0 Then
						lvGroups.Items(lvGroups.SelectedItems(0).Index) = mLoListItem
						mLoListItem.EnsureVisible() : mLoListItem.Selected = True
					Else
						lvGroups.Items.Add(mLoListItem)
						mLoListItem.EnsureVisible() : mLoListItem.Selected = True
					End If
				End If
				Menu_CheckData()
			End If

		Catch ex As Exception
			MyPlugin.LogEvent(ex.Message, "Group_Edit")
		End Try

		If mLoForm IsNot Nothing Then mLoForm.Dispose()
		lvGroups.Focus()
	End Sub

#End Region

#End Region

End Class
End Namespace
