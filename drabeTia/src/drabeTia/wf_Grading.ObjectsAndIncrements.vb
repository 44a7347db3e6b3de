' Handles the grading form's object pickers and its increments list. Hovering a picker's label or
' image shows a preview picture and selects the stored Rhino object, leaving it calls
' ClearPreview, and clicking it sets _OutputFlag and hides the form. The increments list view
' mirrors pGradingSystems: each row carries its item's Guid in Tag, and add, edit and delete keep
' the rows, that collection and the files under _Grading.LibraryPath in step. Edits go through a
' dialog whose FormClosed event writes the file and updates the list. The shared _IsUpdating flag
' mutes the list's handlers while code itself changes rows, checks or widths.
Imports drabeTia
Imports [lib].net
Imports [lib].rhino.net

Namespace drabeTia
Partial Friend Class wf_Grading
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Saved width per list column, indexed by column index, so it needs an entry for every column;
    ''' each change is written back to My.Settings as a string collection.
    ''' </summary>
    Private _lvIncrements_ColumnsWidth As List(Of Integer)
    ''' <summary>
    ''' Name of the column last clicked for sorting, mirrored into My.Settings.
    ''' </summary>
    Private _lvIncrements_SortColumn As String
    ''' <summary>
    ''' Sort order returned by the library sort helper after the last column click, stored in
    ''' My.Settings as its enum name.
    ''' </summary>
    Private _lvIncrements_SortOrder As System.Windows.Forms.SortOrder
    ''' <summary>
    ''' Last mouse position over lvIncrements in the list's own coordinates; it stays empty until
    ''' the mouse first moves there, and it is used to tell whether a click or check change happened
    ''' on a checkbox.
    ''' </summary>
    Private _MouseLocation As System.Drawing.Point
    ''' <summary>
    ''' Owner window passed to the folder dialog and to the edit dialogs.
    ''' </summary>
    Private _Win32Handle As [lib].net.lib_Forms.IntPrtToIWin32Window
    ''' <summary>
    ''' Set while code changes the list itself, so ItemChecked, ColumnWidthChanged and
    ''' SelectedIndexChanged ignore those changes; the refresh click sets it before it clears the
    ''' rows and starts the background load.
    ''' </summary>
    Private _IsUpdating As Boolean

    Private Sub Objects_Bottom_MouseHover(sender As Object, e As System.EventArgs) _
        Handles pbObjects_Bottom.MouseHover, lbObjects_Bottom.MouseHover

        Try
            ' Clearing first removes the image, the selection and the drawn objects left by the
            ' last hovered picker.
            ClearPreview()

            ' Logarithmic grading gets its own bottom picture, and every other grading type gets
            ' the length variant.
            If _Grading.Type = obj_GradingIO.eGradingType.Logarithmic Then
                pbPreview.Image = My.Resources.wf_Grading_Bottom
            Else
                pbPreview.Image = My.Resources.wf_Grading_BottomLength
            End If

            ' Find gives Nothing when the stored id no longer matches a document object, so
            ' nothing is selected then.
            Dim iRhObj As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.Find(_Grading.Bottom)
            If iRhObj IsNot Nothing Then
                iRhObj.Select(True)
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Objects_Bottom_MouseHover")
        End Try
    End Sub

    Private Sub Objects_Ball_Click(sender As Object, e As System.EventArgs) _
        Handles pbObjects_Ball.Click, lbObjects_Ball.Click

        ' The flag names the pick the caller should run; the form is only hidden, so the same
        ' instance and its fields stay available for that pick.
        _OutputFlag = "Ball_Select"
        Me.Hide()
    End Sub

    Private Sub Objects_Ball_MouseHover(sender As Object, e As System.EventArgs) _
        Handles pbObjects_Ball.MouseHover, lbObjects_Ball.MouseHover

        Try
            ClearPreview()

            pbPreview.Image = My.Resources.wf_Grading_Ball

            Dim iRhObj As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.Find(_Grading.Ball)
            If iRhObj IsNot Nothing Then
                iRhObj.Select(True)
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Objects_Ball_MouseHover")
        End Try
    End Sub

    Private Sub Objects_ObjsToGrade_Click(sender As Object, e As System.EventArgs) _
        Handles pbObjects_ObjsToGrade.Click, lbObjects_ObjsToGrade.Click

        _OutputFlag = "ObjsToGrade_Select"
        Me.Hide()
    End Sub

    Private Sub Objects_ObjsToGrade_MouseHover(sender As Object, e As System.EventArgs) _
        Handles pbObjects_ObjsToGrade.MouseHover, lbObjects_ObjsToGrade.MouseHover

        Try
            ClearPreview()

            pbPreview.Image = My.Resources.wf_Grading_ObjsToGrade

            ' Every stored object still present in the document is selected, and the view is
            ' redrawn only once, after the loop, not for each object.
            If _Grading.ObjsToGrade.Count > 0 Then
                For i As Integer = 0 To _Grading.ObjsToGrade.Count - 1
                    Dim iRhObj As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.Find(Grading.ObjsToGrade(i))
                    If iRhObj IsNot Nothing Then
                        iRhObj.Select(True)
                    End If
                Next
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Objects_ObjsToGrade_MouseHover")
        End Try
    End Sub

    Private Sub Objects_MouseLeave(sender As Object, e As System.EventArgs) _
        Handles lbObjects_Origin.MouseLeave, pbObjects_Origin.MouseLeave,
        lbObjects_CopyVector.MouseLeave, pbObjects_CopyVector.MouseLeave,
        lbObjects_Ball.MouseLeave, pbObjects_Ball.MouseLeave,
        lbObjects_Bottom.MouseLeave, pbObjects_Bottom.MouseLeave,
        lbObjects_ObjsToGrade.MouseLeave, pbObjects_ObjsToGrade.MouseLeave

        ' Shared by the leave events of all five pickers, Origin and CopyVector included, so each
        ' hover's preview is undone when the pointer moves off.
        ClearPreview()
    End Sub

    ''' <summary>
    ''' Puts the form and the Rhino view back to the idle state: default picture, no extra drawn
    ''' objects, no selected objects, then a redraw; any error is logged and not raised.
    ''' </summary>
    Private Sub ClearPreview()
        Try
            pbPreview.Image = My.Resources.wf_Grading_Default
            MyPlugin.Display.OnCmdDrawObjs.Clear()

            Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "ClearPreview")
        End Try
    End Sub

    Private Sub Dimensions_Numeric_ValueChanged(sender As Object, e As System.EventArgs) _
        Handles numDimensions_Length.ValueChanged, numDimensions_Width.ValueChanged, numDimensions_Height.ValueChanged

        ' Each change of a dimension value runs Menu_CheckData again.
        Menu_CheckData()
    End Sub

    Private Sub Dimensions_Numeric_GotFocus(sender As Object, e As System.EventArgs) _
        Handles numDimensions_Length.GotFocus, numDimensions_Width.GotFocus, numDimensions_Height.GotFocus

        Try
            ' Selecting the whole text on focus lets typing replace the old value instead of
            ' adding to it; Select() comes first so the control has focus when the text range is
            ' set.
            Dim iCntrl As NumericUpDown = sender
            iCntrl.Select()
            iCntrl.Select(0, iCntrl.Text.Length)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Dimensions_Numeric_GotFocus")
        End Try
    End Sub

    Private Sub Range_Numeric_ValueChanged(sender As Object, e As System.EventArgs) _
        Handles numRange_StartSize.ValueChanged, numRange_EndSize.ValueChanged,
        numRange_Step.ValueChanged, numRange_ReferenceSize.ValueChanged

        Menu_CheckData()
    End Sub

    Private Sub Range_Numeric_GotFocus(sender As Object, e As System.EventArgs) _
        Handles numRange_StartSize.GotFocus, numRange_EndSize.GotFocus,
        numRange_Step.GotFocus, numRange_ReferenceSize.GotFocus

        Try
            Dim iCntrl As NumericUpDown = sender
            iCntrl.Select()
            iCntrl.Select(0, iCntrl.Text.Length)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Range_Numeric_GotFocus")
        End Try
    End Sub

    Private Sub lvIncrements_ColumnClick(sender As Object, e As System.Windows.Forms.ColumnClickEventArgs) _
        Handles lvIncrements.ColumnClick
        Try
            Me._lvIncrements_SortColumn = Me.lvIncrements.Columns(e.Column).Name
            My.Settings.wf_Grading_lvIncrements_SortColumn = Me._lvIncrements_SortColumn
            ' The library helper sorts the rows by the clicked column and returns the order now in
            ' force; both column name and order are saved so they persist.
            Me._lvIncrements_SortOrder = [lib].net.lib_Forms.ListView_SortByColumn(Me.lvIncrements, e.Column, False, Nothing)
            My.Settings.wf_Grading_lvIncrements_SortOrder = Me._lvIncrements_SortOrder.ToString
            tsIncrements_UpdateStates()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvIncrements_ColumnClick")
        End Try
    End Sub

    Private Sub lvIncrements_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) _
        Handles lvIncrements.ColumnWidthChanged

        Try
            ' Skipped while code is laying out the list, so widths set by code never overwrite the
            ' widths the user saved.
            If _IsUpdating Then Return
            ' A negative index has no entry to store, so it is ignored.
            If e.ColumnIndex >= 0 Then
                Me._lvIncrements_ColumnsWidth(e.ColumnIndex) = Me.lvIncrements.Columns(e.ColumnIndex).Width
                My.Settings.wf_Grading_lvIncrements_ColumnsWidth = [lib].net.lib_Convert.ToStringCollection(Me._lvIncrements_ColumnsWidth)
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvIncrements_ColumnWidthChanged")
        End Try
    End Sub

    Private Sub lvIncrements_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles lvIncrements.KeyDown
        Try
            ' Keys go through PerformClick, so each toolbar handler still runs its own Enabled
            ' check and its own error handling.
            If e.KeyCode = System.Windows.Forms.Keys.Insert Then
                Me.tsIncrements_Add.PerformClick()
            ElseIf e.KeyCode = System.Windows.Forms.Keys.F2 Then
                Me.tsIncrements_Edit.PerformClick()
            ElseIf e.KeyCode = System.Windows.Forms.Keys.F5 Then
                Me.tsIncrements_Refresh.PerformClick()
            ElseIf e.KeyCode = System.Windows.Forms.Keys.Delete Then
                Me.tsIncrements_Delete.PerformClick()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvIncrements_KeyDown")
        End Try
    End Sub

    Private Sub lvIncrements_SelectedIndexChanged(sender As Object, e As System.EventArgs) _
        Handles lvIncrements.SelectedIndexChanged

        Try
            If _IsUpdating Then Return
            tsIncrements_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvIncrements_SelectedIndexChanged")
        End Try
    End Sub

    Private Sub lvIncrements_DoubleClick(sender As Object, e As System.EventArgs) _
        Handles lvIncrements.DoubleClick

        Try
            ' A double-click that lands on a checkbox only toggles the check and does not open the
            ' editor.
            If Not [lib].net.lib_Forms.Listview_IsOnCheckBox(_MouseLocation) Then
                Me.tsIncrements_Edit.PerformClick()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvIncrements_DoubleClick")
        End Try
    End Sub

    Private Sub lvIncrements_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) _
        Handles lvIncrements.MouseMove

        ' Kept for ItemChecked and DoubleClick, whose event arguments carry no mouse position.
        _MouseLocation = e.Location
    End Sub

    Private Sub lvIncrements_ItemChecked(sender As Object, e As System.Windows.Forms.ItemCheckedEventArgs) _
        Handles lvIncrements.ItemChecked

        ' Check changes made by code, and those raised before the mouse has ever moved over the
        ' list, are left as they are.
        If Not _IsUpdating AndAlso Not _MouseLocation.IsEmpty() Then
            If e IsNot Nothing Then
                If e.Item IsNot Nothing Then
                    Try
                        ' A check change not made on a checkbox, such as the one a double-click on
                        ' the row text causes, is undone; _IsUpdating stops the reversing
                        ' assignment from running this handler again.
                        If Not [lib].net.lib_Forms.Listview_IsOnCheckBox(_MouseLocation) Then
                            _IsUpdating = True
                            e.Item.Checked = (Not e.Item.Checked)
                            _IsUpdating = False

                        ElseIf TypeOf e.Item.Tag Is Guid Then
                            Dim gId As Guid = e.Item.Tag
                            ' Only a row whose Guid is still found in pGradingSystems may keep its
                            ' new state; otherwise the change is reversed at the Else further
                            ' down.
                            Dim iIndex As Integer = pGradingSystems.IndexOf(gId)
                            If iIndex >= 0 Then
                                _IsUpdating = True
                                ' Every other row is unchecked, so at most one row is checked at
                                ' any time; unchecking the only checked row leaves none checked.
                                For i As Integer = 0 To lvIncrements.Items.Count - 1
                                    If e.Item.Index <> i AndAlso lvIncrements.Items(i).Checked Then
                                        lvIncrements.Items(i).Checked = False
                                    End If
                                Next
                                _IsUpdating = False
                                ' Menu_CheckData runs after the flag is cleared, because the new
                                ' check state may change what it finds.
                                Menu_CheckData()
                            Else
                                _IsUpdating = True
                                e.Item.Checked = (Not e.Item.Checked)
                                _IsUpdating = False
                            End If
                        Else
                            _IsUpdating = True
                            e.Item.Checked = (Not e.Item.Checked)
                            _IsUpdating = False
                        End If

                    Catch ex As Exception
                        MyPlugin.LogEvent(ex.Message, "lvIncrements_ItemChecked")
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub tsIncrements_Browse_Click(sender As System.Object, e As System.EventArgs) Handles tsIncrements_Browse.Click
        Try
            Dim iDialog As System.Windows.Forms.FolderBrowserDialog
            iDialog = New System.Windows.Forms.FolderBrowserDialog()
            iDialog.Description = MyPlugin.d.Get("Select increments library")
            Dim iPath As System.IO.DirectoryInfo = Nothing
            ' The dialog opens at the current library folder only when LibraryPath parses as a
            ' directory; otherwise it opens at its own default.
            If [lib].net.lib_Parse.DirectoryInfoTryParse(_Grading.LibraryPath, iPath) Then
                iDialog.SelectedPath = iPath.FullName
            End If

            If iDialog.ShowDialog(_Win32Handle) = System.Windows.Forms.DialogResult.OK Then
                _Grading.LibraryPath = iDialog.SelectedPath
                ' Refresh is enabled before PerformClick, since the refresh handler returns at
                ' once while its button is disabled.
                Me.tsIncrements_Refresh.Enabled = True
                Me.tsIncrements_Refresh.PerformClick()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsIncrements_Browse_Click")
            Windows.Forms.MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub tsIncrements_Refresh_Click(sender As Object, e As System.EventArgs) Handles tsIncrements_Refresh.Click
        Try
            ' Also guards the F5 key and the call from Browse, which bypass the disabled button.
            If Not Me.tsIncrements_Refresh.Enabled Then Exit Sub
            ' RunWorkerAsync throws InvalidOperationException while a load is running, so a second
            ' request is dropped instead.
            If bwLoadIncrements.IsBusy Then Exit Sub

            _IsUpdating = True
            Me.lvIncrements.Items.Clear()
            ' The whole tab control is disabled so nothing can be edited while the worker fills
            ' the emptied list.
            Me.tcMain.Enabled = False
            Me.bwLoadIncrements.RunWorkerAsync()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsIncrements_Refresh_Click")
            System.Windows.Forms.MessageBox.Show(Me, ex.Message & System.Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub tsIncrements_Add_Constant_Click(sender As Object, e As System.EventArgs) _
        Handles tsIncrements_Add.ButtonClick, tsIncrements_Add_Constant.Click

        Try
            If Not Me.tsIncrements_Add.Enabled Then Exit Sub

            ' Remove selected
            ' if not she tsIncrements_Add_ButtonClick() will not work as expected
            Me.lvIncrements.SelectedItems.Clear()

            ' The editor opens at the cursor; nothing is saved unless the dialog closes with OK,
            ' which IncrementsEdit_FormClosed handles.
            ConstantIncrements_Add(System.Windows.Forms.Cursor.Position)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsIncrements_Add_Constant_Click")
            System.Windows.Forms.MessageBox.Show(Me, ex.Message & System.Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub tsIncrements_Add_Variable_Click(sender As Object, e As System.EventArgs) Handles tsIncrements_Add_Variable.Click
        Try
            If Not Me.tsIncrements_Add.Enabled Then Exit Sub

            ' Remove selected
            ' if not she tsIncrements_Add_ButtonClick() will not work as expected
            Me.lvIncrements.SelectedItems.Clear()

            VariableIncrements_Add(System.Windows.Forms.Cursor.Position)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsIncrements_Add_Variable_Click")
            System.Windows.Forms.MessageBox.Show(Me, ex.Message & System.Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub tsIncrements_Edit_Click(sender As Object, e As System.EventArgs) Handles tsIncrements_Edit.Click
        Try
            If Not Me.tsIncrements_Edit.Enabled Then Exit Sub

            ' Editing needs exactly one selected row; with none or several, nothing happens.
            If Me.lvIncrements.SelectedItems.Count = 1 Then
                ' The row Tag is taken as the item Guid, which IndexOf then looks up in
                ' pGradingSystems.
                Dim iId As Guid = Me.lvIncrements.SelectedItems(0).Tag
                Dim iIndex As Integer = pGradingSystems.IndexOf(iId)
                If iIndex >= 0 Then
                    ' The editor opens one and a half font heights below the cursor so it does not
                    ' hide the clicked row; with the cursor at Y 200 and a font height of 13, Y
                    ' becomes 219.5, which CInt rounds to 220.
                    Dim iPoint As Point = New Point(System.Windows.Forms.Cursor.Position.X,
                                                    CInt(System.Windows.Forms.Cursor.Position.Y + Me.lvIncrements.Font.Height * 1.5))

                    ' Items of any type other than Constant or Variable open no editor.
                    If pGradingSystems(iIndex).Type = obj_GradingSystemItem.eType.Constant Then
                        ConstantIncrements_Edit(pGradingSystems.Item(iIndex), iPoint)

                    ElseIf pGradingSystems(iIndex).Type = obj_GradingSystemItem.eType.Variable Then
                        VariableIncrements_Edit(pGradingSystems.Item(iIndex), iPoint)

                    End If
                End If
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsIncrements_Edit_Click")
            System.Windows.Forms.MessageBox.Show(Me, ex.Message & System.Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub tsIncrements_Delete_Click(sender As Object, e As System.EventArgs) Handles tsIncrements_Delete.Click
        Try
            ' The GoTo still reaches ExitSub, so toolbar states are updated and the list gets
            ' focus when the button is disabled.
            If Not Me.tsIncrements_Delete.Enabled Then GoTo ExitSub

            If Me.lvIncrements.SelectedItems.Count > 0 Then
                ' Only Yes deletes; No and Cancel both skip to Menu_CheckData.
                If System.Windows.Forms.MessageBox.Show(Me, String.Format(MyPlugin.d.Get("Do you want to delete {0} items?"), Me.lvIncrements.SelectedItems.Count),
                                                        Rhino.RhinoApp.Name,
                                                        System.Windows.Forms.MessageBoxButtons.YesNoCancel,
                                                        System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then

                    Dim iErrors As Integer = 0
                    ' Rows to remove are gathered and removed after the loop, because removing
                    ' them inside it would change SelectedItems while the loop indexes into it.
                    Dim iRemoveItems As New List(Of System.Windows.Forms.ListViewItem)
                    For i As Integer = 0 To Me.lvIncrements.SelectedItems.Count - 1
                        ' Rows whose Tag is not a Guid are skipped without counting as errors.
                        If TypeOf (Me.lvIncrements.SelectedItems.Item(i).Tag) Is System.Guid Then
                            Dim iId As Guid = Me.lvIncrements.SelectedItems(i).Tag
                            Dim iIndex As Integer = pGradingSystems.IndexOf(iId)
                            If iIndex >= 0 Then
                                Dim iItem As obj_GradingSystemItem = pGradingSystems(iIndex)

                                ' An item with no file, or whose file is already gone, counts as
                                ' an error and keeps both its row and its collection entry.
                                If iItem.FilePath Is Nothing OrElse Not iItem.FilePath.Exists Then
                                    iErrors += 1
                                    Continue For 'skip
                                End If

                                ' A failed delete is not raised here; the Refresh and Exists check
                                ' that follows decides whether the file is gone.
                                Try
                                    iItem.FilePath.Delete()
                                Catch ex As Exception
                                End Try

                                ' Refresh re-reads the file state, since FileInfo otherwise keeps
                                ' the Exists value it read earlier.
                                iItem.FilePath.Refresh()
                                If iItem.FilePath.Exists Then
                                    iErrors += 1
                                    Continue For 'skip
                                Else
                                    ' The collection entry and the row are removed only once the
                                    ' file is really gone from disk.
                                    pGradingSystems.RemoveAt(iIndex)
                                    iRemoveItems.Add(Me.lvIncrements.SelectedItems(i))
                                End If
                            Else
                                ' cannot find it in list
                                iErrors += 1
                            End If
                        End If
                    Next
                    For i As Integer = 0 To iRemoveItems.Count - 1
                        Me.lvIncrements.Items.Remove(iRemoveItems(i))
                    Next

                    ' One message sums up every failure; for example, if 3 of 5 selected items
                    ' fail, the user is asked once about 5 and told once about 3.
                    If iErrors > 0 Then
                        System.Windows.Forms.MessageBox.Show(Me, String.Format(MyPlugin.d.Get("Unable to delete {0} items."), iErrors),
                                                                 Rhino.RhinoApp.Name,
                                                                 System.Windows.Forms.MessageBoxButtons.OK,
                                                                 System.Windows.Forms.MessageBoxIcon.Warning)
                    End If
                End If
                ' Runs after any answer to the question, once at least one row was selected.
                Menu_CheckData()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsIncrements_Delete_Click")
            System.Windows.Forms.MessageBox.Show(Me, ex.Message & System.Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try
' Reached after both success and handled errors, so the toolbar and list focus are always
' restored.
ExitSub:

        tsIncrements_UpdateStates()
        Me.lvIncrements.Focus()
    End Sub

    Private Sub ConstantIncrements_Edit(ByVal item As obj_GradingSystemItem, ByVal ivMenuPosition As Point)
        Try
            ' The dialog gets the item, the whole collection and the position; its result is
            ' handled in IncrementsEdit_FormClosed, which also removes this handler.
            Dim iDialog As New wf_ConstantIncrements_Edit(item, pGradingSystems, ivMenuPosition)
            AddHandler iDialog.FormClosed, AddressOf IncrementsEdit_FormClosed
            lib_Forms.ShowPickDialog(iDialog, Me, _Win32Handle)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "ConstantIncrements_Edit")
            Windows.Forms.MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ConstantIncrements_Add(ByVal ivMenuPosition As Point)
        Try
            ' A new item is named after the collection size; with 4 items it becomes the
            ' translated "item #" followed by 5, in the translated Default group.
            Dim iGradingSystem As New obj_GradingSystemItem(True)
            iGradingSystem.Type = obj_GradingSystemItem.eType.Constant
            ' Names come from the count and so can repeat after deletions; the file name is taken
            ' from Name, so a repeated name points at the same file.
            iGradingSystem.Name = MyPlugin.d.Get("item #") & CStr(pGradingSystems.Count + 1)
            iGradingSystem.Group = MyPlugin.d.Get("Default")

            ' The new item is only handed to the editor; it enters pGradingSystems and the list
            ' only if the dialog closes with OK.
            ConstantIncrements_Edit(iGradingSystem, ivMenuPosition)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "ConstantIncrements_Add")
            Windows.Forms.MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VariableIncrements_Edit(ByVal item As obj_GradingSystemItem, ByVal ivMenuPosition As Point)
        Try
            Dim iDialog As New wf_VariableIncrements_Edit(item, pGradingSystems, ivMenuPosition)
            AddHandler iDialog.FormClosed, AddressOf IncrementsEdit_FormClosed
            lib_Forms.ShowPickDialog(iDialog, Me, _Win32Handle)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "VariableIncrements_Edit")
            Windows.Forms.MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VariableIncrements_Add(ByVal ivMenuPosition As Point)
        Try
            ' Same steps as ConstantIncrements_Add, but typed Variable, so tsIncrements_Edit later
            ' opens the variable editor for it.
            Dim iGradingSystem As New obj_GradingSystemItem(True)
            iGradingSystem.Type = obj_GradingSystemItem.eType.Variable
            iGradingSystem.Name = MyPlugin.d.Get("item #") & CStr(pGradingSystems.Count + 1)
            iGradingSystem.Group = MyPlugin.d.Get("Default")

            VariableIncrements_Edit(iGradingSystem, ivMenuPosition)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "VariableIncrements_Add")
            Windows.Forms.MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the close of either edit dialog: it copies the edited and original items out,
    ''' unhooks and disposes the dialog, and on OK writes the file, reloads it and updates the list
    ''' and pGradingSystems.
    ''' </summary>
    Private Sub IncrementsEdit_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        Try
            Dim iDialogResult As System.Windows.Forms.DialogResult
            Dim iItem As obj_GradingSystemItem
            Dim iItem_Original As obj_GradingSystemItem

            If TypeOf sender Is wf_ConstantIncrements_Edit Then
                Dim iCast As wf_ConstantIncrements_Edit = CType(sender, wf_ConstantIncrements_Edit)
                iDialogResult = iCast.DialogResult
                ' Both items are copied through the constructor before Dispose, so later steps do
                ' not use objects from the disposed dialog.
                iItem = New obj_GradingSystemItem(iCast.GradingSystem)
                iItem_Original = New obj_GradingSystemItem(iCast.GradingSystem_Original)
                RemoveHandler iCast.FormClosed, AddressOf IncrementsEdit_FormClosed
                iCast.Dispose()

            ElseIf TypeOf sender Is wf_VariableIncrements_Edit Then
                Dim iCast As wf_VariableIncrements_Edit = CType(sender, wf_VariableIncrements_Edit)
                iDialogResult = iCast.DialogResult
                iItem = New obj_GradingSystemItem(iCast.GradingSystem)
                iItem_Original = New obj_GradingSystemItem(iCast.GradingSystem_Original)
                RemoveHandler iCast.FormClosed, AddressOf IncrementsEdit_FormClosed
                iCast.Dispose()

            Else
                ' Any other sender throws, which the Catch below logs and shows.
                Throw New Exception("3520ede0-e0dc-40ad-b640-840b509de1bf")

            End If

            If iDialogResult = System.Windows.Forms.DialogResult.OK Then
                Dim iNewFile As IO.FileInfo
                ' The file name is the library folder, a backslash, the item name and
                ' FileExtension; an item named Gravel in folder D:\Lib becomes D:\Lib\Gravel plus
                ' the extension.
                iNewFile = New IO.FileInfo(Me._Grading.LibraryPath & "\" & iItem.Name & obj_GradingSystemItem.FileExtension)

                ' The entry is written to a temporary file first, so the old file stays until the
                ' new data is on disk.
                Dim iTempFile As New IO.FileInfo(iNewFile.FullName & ".tmp")
                Dim iStr As String
                ' WriteTextFile returns a non-blank string on failure, which is raised as the
                ' error message.
                iStr = [lib].net.lib_FileIO.WriteTextFile(iItem.ToXML(6), iTempFile.FullName())
                If Not String.IsNullOrWhiteSpace(iStr) Then
                    Throw New Exception(iStr)
                End If

                ' When DeleteFile reports False for the target path, the temporary file is removed
                ' and the method jumps to ExitSub, leaving the list and the collection as they
                ' were.
                If Not DeleteFile(iNewFile) Then
                    iTempFile.Delete()
                    GoTo ExitSub
                End If
                ' The temporary file takes the final name only after the target path has been
                ' cleared.
                iTempFile.MoveTo(iNewFile.FullName)

                ' The old file is removed last, because a changed name gives a different file.
                If iItem_Original.FilePath IsNot Nothing AndAlso iItem_Original.FilePath.Exists AndAlso
                   Not String.Equals(iItem_Original.FilePath.FullName, iNewFile.FullName, StringComparison.OrdinalIgnoreCase) Then
                    ' When the name changes only in letter case, the paths compare equal, so the
                    ' file just written is not deleted.
                    DeleteFile(iItem_Original.FilePath)
                End If

                ' The item is read back from the new file, so the list and collection show what is
                ' actually on disk.
                Dim iItem_New As obj_GradingSystemItem = obj_GradingSystemItem.ParseFile(iNewFile)
                If iItem_New Is Nothing Then
                    Throw New Exception("db61fc02-235d-47be-8a77-0e327d2f7d76; obj_GradingSystemItem.ParseFile = False")
                End If

                Dim iLvItem As ListViewItem = GetListViewItem(iItem_New)
                If iLvItem IsNot Nothing Then
                    _IsUpdating = True

                    ' A selected row means an edit, since both add handlers clear the selection
                    ' before the editor opens; that row is replaced in place and its collection
                    ' entry is updated by Id.
                    If Me.lvIncrements.SelectedItems.Count > 0 Then
                        Me.lvIncrements.Items(Me.lvIncrements.SelectedItems(0).Index) = iLvItem
                        iLvItem.EnsureVisible()
                        iLvItem.Selected = True

                        Dim iIndex As Integer = pGradingSystems.IndexOf(iItem_New.Id)
                        If iIndex >= 0 Then
                            pGradingSystems.UpdateAt(iIndex, iItem_New)
                        End If

                    Else
                        Me.lvIncrements.Items.Add(iLvItem)
                        iLvItem.EnsureVisible()
                        iLvItem.Selected = True
                        pGradingSystems.Add(iItem_New)

                    End If

                    _IsUpdating = False
                End If

                ' Menu_CheckData runs after any OK, even when GetListViewItem gave no row and the
                ' list was left unchanged.
                Menu_CheckData()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "IncrementsEdit_FormClosed")
            Windows.Forms.MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
ExitSub:
        ' Runs after success, after Cancel, after the DeleteFile jump and after handled errors.
        tsIncrements_UpdateStates()
        Me.lvIncrements.Focus()
    End Sub

End Class
End Namespace
