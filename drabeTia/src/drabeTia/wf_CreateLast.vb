' A dialog for editing a working copy of an obj_CreateLast: a size, a foot side, a layer option, a
' last object, other objects and a list of parts. When the user asks for an object pick, the form
' sets _OutputFlag to a keyword and hides instead of closing. On each Shown the flag is cleared
' and Menu_ShowData pushes the working copy into the controls. Menu_CheckData runs the other way:
' it copies control values and list rows back into the copy, marks missing or clashing input, and
' enables OK only when nothing failed. _IsUpdating stops the two from triggering each other
' through control change events.
Imports System.ComponentModel
Imports Rhino.DocObjects
Imports [lib].net
Imports [lib].rhino.net

Namespace drabeTia
Friend Class wf_CreateLast

#Region "Form members"
    ''' <summary>
    ''' Working copy that the controls read from and write into; the caller gets it back through
    ''' CreateLast.
    ''' </summary>
    Private _CreateLast As obj_CreateLast
    Private _CreateLast_Original As obj_CreateLast
    ''' <summary>
    ''' Keyword telling the caller why the form went away: "Last_Select", "Objects_Select",
    ''' "PartObjects_Select", or the text of DialogResult.OK. It is Nothing while the form is in
    ''' use.
    ''' </summary>
    Private _OutputFlag As String = Nothing

    ''' <summary>
    ''' One width per lvParts column, loaded from settings and saved back to them.
    ''' </summary>
    Private _lvParts_ColumnsWidth As List(Of Integer)
    Private _lvParts_SortColumn As String
    Private _lvParts_SortOrder As SortOrder = SortOrder.None
    Private _Win32Handle As lib_Forms.IntPrtToIWin32Window
    Private _IconSize As Size
    Private _ToolStripIconSize As Size
    ''' <summary>
    ''' Starts True so that change events raised while the constructor sets control values skip
    ''' Menu_CheckData and the width saving. Menu_ShowData sets it to False once the controls hold
    ''' the data.
    ''' </summary>
    Private _IsUpdating As Boolean = True
#End Region

#Region "Form properties"
    Friend ReadOnly Property CreateLast() As obj_CreateLast
        Get
            Return _CreateLast
        End Get
    End Property
    Friend ReadOnly Property OutputFlag() As String
        Get
            Return _OutputFlag
        End Get
    End Property
#End Region

#Region "Form initialization"
    ''' <summary>
    ''' Edits are made on a private copy of the argument. A Nothing argument raises an exception
    ''' that the Catch below turns into a log entry and a warning box, and the form is still built
    ''' with _CreateLast left Nothing.
    ''' </summary>
    Friend Sub New(ivCreateLast As obj_CreateLast)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SuspendLayout()

        Try
            Dim iMsg As String
            If (ivCreateLast Is Nothing) Then
                iMsg = String.Format("Argument '{0}'=Nothing", NameOf(ivCreateLast))
                Throw New Exception(iMsg)
            End If

            _CreateLast = New obj_CreateLast(ivCreateLast)
            _CreateLast_Original = New obj_CreateLast(ivCreateLast)

            ' Restores the saved location, which Me_FormClosing stores relative to Rhino's main
            ' window.
            Me.Location = lib_Forms.FormToScreen(Rhino.RhinoApp.MainWindowHandle(), My.Settings.wf_CreateLast_Location, Me.Size)
            With Declares.MyPlugin

                ' Localize form
                ' Form
                Me.Text = .d.Get("Create last")
                btOK.Text = .d.Get("OK")
                btCancel.Text = .d.Get("Cancel")
                ' The designer sizes of the two picture boxes set the icon sizes that
                ' Menu_CheckData and the tool strip use later.
                Me._IconSize = pbObjects_Last.Size
                Me._ToolStripIconSize = pbToolStrip.Size

                ' TabPages
                tpLast.Text = .d.Get("Last")

                ' ToolTabPartText
                gbObjects.Text = .d.Get("Objects")
                lbObjects_Last.Text = .d.Get("Last object")
                lbObjects_Objects.Text = .d.Get("Other last objects")

                ' ToolTabLastInfo
                gbLastInfo.Text = .d.Get("Last info")
                lbLastInfo_Size.Text = .d.Get("Size")
                ' The size box allows 1 to 99 in steps of 1, showing one decimal; Menu_ShowData
                ' relies on this Minimum.
                numLastInfo_Size.DecimalPlaces = 1
                numLastInfo_Size.Increment = 1
                numLastInfo_Size.Minimum = 1
                numLastInfo_Size.Maximum = 99
                lbLastInfo_Foot.Text = .d.Get("Foot")
                Dim itemstring As String()
                itemstring = [Enum].GetNames(GetType(eFootSide))
                ' The loop starts at 1, so the first name of eFootSide is never offered. Each item
                ' keeps the English name for parsing and the translated text for display.
                For i = 1 To itemstring.Length - 1
                    Dim oItem As New obj_LocalizeString(itemstring(i), .d.Get(itemstring(i)))
                    cbLastInfo_Foot.Items.Add(oItem)
                Next

                ' ToolTabOptions
                gbOptions.Text = .d.Get("Options")
                cbOptions_ChangeLayers.Text = .d.Get("Change layers")

                ' ToolTabPartText
                tpParts.Text = .d.Get("Parts")

                ' ToolStrip
                tsParts.ImageScalingSize = _ToolStripIconSize
                tsParts_Add.Text = .d.Get("Add")
                tsParts_Add.Image = IconFactory.GetIcon(My.Resources.flatastic1_add_svg, "flatastic1_add_svg", _ToolStripIconSize, IconFactory.eIconVariant.Normal)
                tsParts_Edit.Text = .d.Get("Edit")
                tsParts_Edit.Image = IconFactory.GetIcon(My.Resources.office1_edit_svg, "office1_edit_svg", _ToolStripIconSize, IconFactory.eIconVariant.Normal)
                tsParts_Delete.Text = .d.Get("Delete")
                tsParts_Delete.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ToolStripIconSize, IconFactory.eIconVariant.Normal)

                ' ListView
                chParts_Name.Text = .d.Get("Name")
                chParts_Objects.Text = .d.Get("Objects")

                ' Saved widths are padded with 60 for each column that has no stored value, so the
                ' list has one entry per column and lvParts_ColumnWidthChanged can index it
                ' directly. Example: two columns and one saved width of 120 give widths 120 and
                ' 60.
                Me._lvParts_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_CreateLast_lvParts_ColumnsWidth)
                If (Me._lvParts_ColumnsWidth Is Nothing) Then Me._lvParts_ColumnsWidth = New List(Of Integer)
                For i As Integer = 0 To Me.lvParts.Columns.Count - 1
                    If (Me._lvParts_ColumnsWidth.Count - 1 < i) Then Me._lvParts_ColumnsWidth.Add(60)
                    Me.lvParts.Columns(i).Width = Me._lvParts_ColumnsWidth(i)
                Next

                ' Sorting
                Me._lvParts_SortColumn = My.Settings.wf_CreateLast_lvParts_SortColumn
                ' A blank setting keeps None, and an unparsable one is set back to None. A saved
                ' sort is applied only if its column key is still found among the columns.
                If (Not String.IsNullOrWhiteSpace(My.Settings.wf_CreateLast_lvParts_SortOrder)) AndAlso
                    (Not [Enum].TryParse(My.Settings.wf_CreateLast_lvParts_SortOrder, Me._lvParts_SortOrder)) Then
                    Me._lvParts_SortOrder = SortOrder.None
                End If
                If (Not Me._lvParts_SortOrder = SortOrder.None) Then
                    Dim index As Integer = Me.lvParts.Columns.IndexOfKey(Me._lvParts_SortColumn)
                    If (index >= 0) Then
                        lib_Forms.ListView_Sort(Me.lvParts, index, Me._lvParts_SortOrder, False, Nothing)
                    End If
                End If
            End With

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, ".ctor")
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Me.ResumeLayout()

    End Sub
    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            Me._Win32Handle = New lib_Forms.IntPrtToIWin32Window(Me.Handle)
            ' Clears the result left over from the previous hide, so a pick round trip does not
            ' look like a finished dialog.
            Me.DialogResult = DialogResult.None

            ' With a flag, the form is returning from a pick, so the flag is cleared. The data is
            ' shown again either way, so a part just picked gets its row: the check rebuilds Parts
            ' from the rows.
            Me._OutputFlag = Nothing
            Me.Menu_ShowData()

        Catch ex As Exception
        End Try
    End Sub
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Stores the position relative to Rhino's main window, the reverse of the conversion
            ' in the constructor.
            My.Settings.wf_CreateLast_Location = lib_Forms.ScreenToForm(Rhino.RhinoApp.MainWindowHandle(), Me.Location)
            My.Settings.Save()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Me_FormClosing")
        End Try
    End Sub
    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles MyBase.HelpRequested
        Me.RequestHelp()
    End Sub
    ''' <summary>
    ''' Cancelling the event stops the default help-cursor mode, so the title-bar button takes the
    ''' same help path as F1.
    ''' </summary>
    Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles MyBase.HelpButtonClicked
        e.Cancel = True
        Me.RequestHelp()
    End Sub
    ''' <summary>
    ''' Help is looked up by the plug-in's last command together with this form's type.
    ''' </summary>
    Private Sub RequestHelp()
        Dim iCommand As String = Declares.MyPlugin.LastCommand
        md_Plugin.OnHelp(iCommand, Me.GetType())
    End Sub
#End Region

#Region "Menu"
    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' The form closes only if a fresh check passes. The flag is set to the text "OK" so the caller
    ''' can tell it apart from the pick keywords.
    ''' </summary>
    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        If (Me.Menu_CheckData()) Then
            Me._OutputFlag = DialogResult.OK.ToString
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Copies the working object into the controls with _IsUpdating set, so control events skip
    ''' Menu_CheckData until every value is in place; a single check then runs at the end to refresh
    ''' markers and OK. A size below the box minimum is raised to it first, because assigning a
    ''' Value out of range throws. An unknown foot value falls back to the first combo item.
    ''' </summary>
    Private Sub Menu_ShowData()
        Try
            Me._IsUpdating = True
            If Me._CreateLast.Size < numLastInfo_Size.Minimum Then _CreateLast.Size = numLastInfo_Size.Minimum
            numLastInfo_Size.Value = _CreateLast.Size

            Dim iIndex As Integer = obj_LocalizeString.IndexOf(cbLastInfo_Foot, _CreateLast.Foot.ToString)
            If (iIndex < 0) Then iIndex = 0
            cbLastInfo_Foot.SelectedIndex = iIndex

            cbOptions_ChangeLayers.Checked = _CreateLast.ChangeLayers

            lvParts.Items.Clear()
            Dim iItem As ListViewItem
            ' Any part for which GetListViewItem returns Nothing gets no row. Because
            ' Menu_CheckData rebuilds Parts from the rows, such a part also drops out of the
            ' object.
            For i = 0 To _CreateLast.Parts.Count - 1
                iItem = GetListViewItem(_CreateLast.Parts(i))
                If iItem IsNot Nothing Then lvParts.Items.Add(iItem)
            Next
            Me.tsParts_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Menu_ShowData")
        End Try
        Me._IsUpdating = False
        Me.Menu_CheckData()
    End Sub
    ''' <summary>
    ''' Counts problems in iCounter: a missing last object, missing other objects, a failed size
    ''' read, an existing layer with the same name, an invalid object, or any exception. OK is
    ''' enabled only when the count is zero. While running, it writes size, foot, layer option and
    ''' parts back into _CreateLast, so control edits reach the object only through here. It returns
    ''' False without touching anything while another update is in progress.
    ''' </summary>
    Private Function Menu_CheckData() As Boolean
        If Me._IsUpdating Then Return False

        Dim iCounter As Integer = 0
        Try
            Me._IsUpdating = True
            If _CreateLast.Last = Guid.Empty Then
                pbObjects_Last.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, IconFactory.eIconVariant.Normal)
                Tip.SetToolTip(lbObjects_Last, MyPlugin.d.Get("Objects missing."))
                Tip.SetToolTip(pbObjects_Last, MyPlugin.d.Get("Objects missing."))
                iCounter += 1
            Else
                pbObjects_Last.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, IconFactory.eIconVariant.Normal)
                Tip.SetToolTip(lbObjects_Last, "")
                Tip.SetToolTip(pbObjects_Last, "")
            End If
            ' Other objects can be picked only once a last object exists.
            pnObjects_Objects.Enabled = iCounter = 0

            If (_CreateLast.Objects Is Nothing) OrElse (_CreateLast.Objects.Count = 0) Then
                iCounter += 1
                Tip.SetToolTip(lbObjects_Objects, MyPlugin.d.Get("Objects missing."))
                Tip.SetToolTip(pbObjects_Objects, MyPlugin.d.Get("Objects missing."))
                pbObjects_Objects.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, IconFactory.eIconVariant.Normal)
            Else
                Tip.SetToolTip(lbObjects_Objects, "")
                Tip.SetToolTip(pbObjects_Objects, "")
                pbObjects_Objects.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, IconFactory.eIconVariant.Normal)
            End If
            ' Parts are editable only when both the last object and other objects are set, since
            ' only then is iCounter still zero.
            tpParts.Enabled = iCounter = 0

            ' The decimal Value is converted to text and parsed into Size.
            If Double.TryParse(numLastInfo_Size.Value, Me._CreateLast.Size) = False Then iCounter += 1
            ' The English name stored in the selected item is parsed back to the enum, ignoring
            ' case.
            Dim iName As String = (CType(cbLastInfo_Foot.SelectedItem, obj_LocalizeString)).English
            [Enum].TryParse(iName, True, Me._CreateLast.Foot)
            Me._CreateLast.ChangeLayers = cbOptions_ChangeLayers.Checked

            ' The name is the size passed through lib_Utils.FormatNumber with one decimal, a
            ' space, and the first letter of the foot name; a foot whose name starts with R adds "
            ' R". A layer with that full path in the active document counts as a clash.
            Dim iLayerName As String = lib_Utils.FormatNumber(_CreateLast.Size, 1, False, True) & " " & _CreateLast.Foot.ToString.Substring(0, 1)
            If (Rhino.RhinoDoc.ActiveDoc.Layers.FindByFullPath(iLayerName, -1) >= 0) Then
                lbLastInfo_Size.ForeColor = Color.Red
                lbLastInfo_Foot.ForeColor = Color.Red
                Tip.SetToolTip(lbLastInfo_Size, MyPlugin.d.Get("The last exists."))
                Tip.SetToolTip(lbLastInfo_Foot, MyPlugin.d.Get("The last exists."))
                iCounter += 1
            Else
                lbLastInfo_Size.ForeColor = SystemColors.ControlText
                lbLastInfo_Foot.ForeColor = SystemColors.ControlText
                Tip.SetToolTip(lbLastInfo_Size, "")
                Tip.SetToolTip(lbLastInfo_Foot, "")
            End If

            ' Parts is rebuilt from the list rows on every check, so adding or deleting a row
            ' changes the object only when this runs. Rows whose Tag is not an obj_LastPartItem
            ' are skipped.
            _CreateLast.Parts.Clear()
            For i As Integer = 0 To Me.lvParts.Items.Count - 1
                If (Not TypeOf (Me.lvParts.Items(i).Tag) Is obj_LastPartItem) Then Continue For

                Me._CreateLast.Parts.Add(CType(Me.lvParts.Items(i).Tag, obj_LastPartItem))
            Next


            If Not _CreateLast.IsValid Then iCounter += 1

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Menu_CheckData")
            iCounter += 1
        End Try
        Me._IsUpdating = False

        Me.btOK.Enabled = iCounter = 0
        Return iCounter = 0
    End Function

#Region "Parts"
    ''' <summary>
    ''' Builds one row with the name and the object count, and puts the part itself in Tag for
    ''' Menu_CheckData to read back. It returns Nothing for a Nothing part or when building fails,
    ''' for example when item.Objects is Nothing, because execution falls through to Finally_Exit.
    ''' </summary>
    Private Function GetListViewItem(item As obj_LastPartItem) As ListViewItem
        Try
            If item Is Nothing Then GoTo Finally_Exit
            Dim rc As New ListViewItem(item.Name) With {
                .Font = New Font(Me.Font, FontStyle.Regular),
                .Tag = item
            }
            rc.SubItems.Add(item.Objects.Count.ToString)

            Return rc

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "GetListViewItem")

        End Try
Finally_Exit:
        Return Nothing
    End Function
    ''' <summary>
    ''' Edit needs exactly one selected row and Delete needs at least one. The status text shows
    ''' selected rows against total rows.
    ''' </summary>
    Private Sub tsParts_UpdateStates()
        Try
            Dim iListViewItemCount As Integer
            For Each item As ListViewItem In Me.lvParts.Items
                If item.Selected Then iListViewItemCount += 1
            Next

            tsParts_Add.Enabled = True
            tsParts_Edit.Enabled = Me.lvParts.SelectedItems.Count = 1
            tsParts_Delete.Enabled = Me.lvParts.SelectedItems.Count >= 1

            ssParts_Info.Text = String.Format(MyPlugin.d.Get("Selected items: {0}/{1}"), iListViewItemCount, Me.lvParts.Items.Count.ToString)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsParts_UpdateStates")

        End Try
    End Sub
    ''' <summary>
    ''' Hides instead of closing, which keeps the form and its working copy alive while the caller
    ''' handles the pick named by the flag. Me_Shown then clears the flag and shows the data again.
    ''' </summary>
    Private Sub Objects_Last_Click(sender As Object, e As EventArgs) Handles pbObjects_Last.Click, lbObjects_Last.Click
        Me.DialogResult = DialogResult.None
        _OutputFlag = "Last_Select"
        Me.Hide()
    End Sub
    Private Sub Objects_Last_MouseHover(sender As Object, e As EventArgs) Handles pbObjects_Last.MouseHover, lbObjects_Last.MouseHover
        Try
            ClearPreview()

            ' Previews the last object by selecting it in the active document. Objects.Find gives
            ' Nothing for an id that is not in the document, and then nothing is selected.
            Dim iRhinoObject As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.Find(Me._CreateLast.Last)
            If (iRhinoObject IsNot Nothing) Then
                iRhinoObject.Select(True)
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Objects_Last_MouseHover")
        End Try
    End Sub
    Private Sub Objects_Objects_Click(sender As Object, e As EventArgs) Handles pbObjects_Objects.Click, lbObjects_Objects.Click
        Me.DialogResult = DialogResult.None
        _OutputFlag = "Objects_Select"
        Me.Hide()
    End Sub
    Private Sub Objects_Objects_MouseHover(sender As Object, e As EventArgs) Handles pbObjects_Objects.MouseHover, lbObjects_Objects.MouseHover
        Try
            ClearPreview()

            Dim iRhinoObject As Rhino.DocObjects.RhinoObject
            ' Selects every other object still found in the document, then redraws once after the
            ' loop.
            If Me._CreateLast.Objects.Count > 0 Then
                For i As Integer = 0 To Me._CreateLast.Objects.Count - 1
                    iRhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.Find(Me._CreateLast.Objects(i))
                    If (iRhinoObject IsNot Nothing) Then iRhinoObject.Select(True)
                Next

                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Objects_Objects_MouseHover")
        End Try
    End Sub
    Private Sub Objects_MouseLeave(sender As Object, e As EventArgs) Handles pbObjects_Last.MouseLeave, lbObjects_Last.MouseLeave, pbObjects_Objects.MouseLeave, lbObjects_Objects.MouseLeave
        ClearPreview()
    End Sub
    ''' <summary>
    ''' Removes any preview by clearing the plug-in's draw list, deselecting everything and
    ''' redrawing. Each hover calls this first, so previews never pile up.
    ''' </summary>
    Private Sub ClearPreview()
        Try
            MyPlugin.Display.OnCmdDrawObjs.Clear()
            Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "ClearPreview")
        End Try
    End Sub
    ''' <summary>
    ''' Each control edit re-runs the check, which also writes the new value into _CreateLast.
    ''' During Menu_ShowData the _IsUpdating guard makes these calls return at once.
    ''' </summary>
    Private Sub LastData_Numeric_ValueChanged(sender As Object, e As EventArgs) Handles numLastInfo_Size.ValueChanged
        Me.Menu_CheckData()
    End Sub
    Private Sub LastData_ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbLastInfo_Foot.SelectedIndexChanged
        Me.Menu_CheckData()
    End Sub
    Private Sub Options_ComboBox_CheckedChanged(sender As Object, e As EventArgs) Handles cbOptions_ChangeLayers.CheckedChanged
        Me.Menu_CheckData()
    End Sub
#End Region

#End Region

#Region "lvParts"
    Private Sub lvParts_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvParts.ColumnClick
        Try
            ' The sort column is stored by name so the constructor can find it again with
            ' IndexOfKey. The new order comes from lib_Forms.ListView_SortByColumn and is saved as
            ' text.
            Me._lvParts_SortColumn = Me.lvParts.Columns(e.Column).Name
            My.Settings.wf_CreateLast_lvParts_SortColumn = Me._lvParts_SortColumn

            Me._lvParts_SortOrder = lib_Forms.ListView_SortByColumn(Me.lvParts, e.Column, False, Nothing)
            My.Settings.wf_CreateLast_lvParts_SortOrder = Me._lvParts_SortOrder.ToString

            Me.tsParts_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvParts_ColumnClick")
        End Try
    End Sub
    Private Sub lvParts_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvParts.ColumnWidthChanged
        Try
            ' Ignored while _IsUpdating is set, which also covers width changes made in the
            ' constructor, since the flag starts True.
            If Me._IsUpdating Then Exit Sub

            If (e.ColumnIndex >= 0) Then
                Me._lvParts_ColumnsWidth(e.ColumnIndex) = Me.lvParts.Columns(e.ColumnIndex).Width
                My.Settings.wf_CreateLast_lvParts_ColumnsWidth = lib_Convert.ToStringCollection(Me._lvParts_ColumnsWidth)
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvParts_ColumnWidthChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Keys are mapped to the tool strip buttons, so the Enabled checks in their handlers still
    ''' apply.
    ''' </summary>
    Private Sub lvParts_KeyDown(sender As Object, e As KeyEventArgs) Handles lvParts.KeyDown
        Try
            If e.KeyCode = Keys.Insert Then
                Me.tsParts_Add.PerformClick()

            ElseIf e.KeyCode = Keys.F2 Then
                Me.tsParts_Edit.PerformClick()

            ElseIf e.KeyCode = Keys.F5 Then
            ElseIf e.KeyCode = Keys.Delete Then
                Me.tsParts_Delete.PerformClick()

            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvParts_KeyDown")
        End Try
    End Sub
    Private Sub lvParts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvParts.SelectedIndexChanged
        Try
            ' Ignored during updates, so rows cleared or added by Menu_ShowData do not start
            ' preview handling.
            If Me._IsUpdating Then Exit Sub
            ClearPreview()
            If (Me.lvParts.SelectedItems.Count > 0) Then
                For i As Integer = 0 To Me.lvParts.SelectedItems.Count - 1

                Next
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If
            Me.tsParts_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvParts_SelectedIndexChanged")
        End Try
    End Sub
    Private Sub lvParts_DoubleClick(sender As Object, e As EventArgs) Handles lvParts.DoubleClick
        Me.tsParts_Edit.PerformClick()
    End Sub
    Private Sub tsParts_Add_Click(sender As Object, e As EventArgs) Handles tsParts_Add.Click
        Try
            If Not Me.tsParts_Add.Enabled Then Exit Try
            ' The objects for a new part are picked outside the form, like the other picks.
            _OutputFlag = "PartObjects_Select"
            Me.Hide()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsParts_Add_Click")
        End Try
    End Sub
    Private Sub tsParts_Edit_Click(sender As Object, e As EventArgs) Handles tsParts_Edit.Click
        Try
            If Not Me.tsParts_Edit.Enabled Then Exit Try
            If Me.lvParts.SelectedItems.Count <> 1 Then Exit Try

            System.Diagnostics.Debugger.Break()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsParts_Edit_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Selected rows are first copied to a separate list, because removing them directly would
    ''' change SelectedItems while it is being indexed. The check afterwards rebuilds Parts without
    ''' the removed rows and updates OK.
    ''' </summary>
    Private Sub tsParts_Delete_Click(sender As Object, e As EventArgs) Handles tsParts_Delete.Click
        Try
            If Not Me.tsParts_Delete.Enabled Then Exit Try
            If Me.lvParts.SelectedItems.Count <= 0 Then Exit Try

            Dim iToDeleteList As New List(Of ListViewItem)
            For i = 0 To Me.lvParts.SelectedItems.Count - 1
                iToDeleteList.Add(Me.lvParts.SelectedItems(i))
            Next
            For i As Integer = 0 To iToDeleteList.Count - 1
                Me.lvParts.Items.Remove(iToDeleteList(i))
            Next

            Me.Menu_CheckData()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "tsParts_Delete_Click")
        End Try

        Me.tsParts_UpdateStates()
        Me.lvParts.Focus()
    End Sub
    Private Sub Part_Edit(item As obj_CreateLast, ivMenuPosition As Point)

    End Sub
#End Region

End Class
End Namespace
