' Lets the user edit an insert-helicoid screw task: which post (device) to use, the work plane,
' the safe level and an ordered list of tool groups. The constructor builds the working task and
' device list, and every Shown event either loads the task into the controls (Menu_ShowData) or
' resumes after the form was hidden for a viewport pick. Menu_CheckData runs the other way: it
' writes the controls back into ScrewTask and enables OK only when no errors remain. To pick in
' the viewport, the form sets OutputFlag and InputObject, hides, and relies on the caller to show
' it again. The tool group child dialog sends its picks and results back through
' ToolGroup_Deactivate and ToolGroup_FormClosed. The _IsUpdating flag keeps control events from
' re-entering the checks.
Imports System.ComponentModel

Namespace drabeTia
Friend Class wf_ScrewTask

    ''' <summary>
    ''' Working task that Menu_CheckData updates from the controls; the caller reads the edited task
    ''' from here after the dialog closes with OK.
    ''' </summary>
    Friend ReadOnly Property ScrewTask As obj_InsertHelicoids

    ''' <summary>
    ''' Set to "Pick_WorkPlane" or to a flag from the tool group dialog just before Hide, telling
    ''' the caller which pick to run; Me_Shown clears it on the next showing.
    ''' </summary>
    Friend ReadOnly Property OutputFlag As String = Nothing
    ''' <summary>
    ''' For tool group picks, a two-item list holding the tool group and the child dialog's own
    ''' InputObject; on return, Me_Shown pushes item 0 back into the child dialog.
    ''' </summary>
    Friend ReadOnly Property InputObject As Object

    ''' <summary>
    ''' Built from the input task with the same constructor as ScrewTask; ScrewTask is the instance
    ''' the form edits.
    ''' </summary>
    Private _ScrewDeviceTask_Original As obj_InsertHelicoids
    ''' <summary>
    ''' Child dialog that exists only while a tool group is being added or edited, including while
    ''' this form is hidden for a pick; ToolGroup_FormClosed disposes it and sets it to Nothing.
    ''' When it is not Nothing, Me_Shown treats a return from a pick as belonging to the child.
    ''' </summary>
    Private _Dialog_ToolGroup As wf_ScrewTask_ToolGroup
    ''' <summary>
    ''' Its index order matches the cbDevice_Post items, because the constructor adds one combo item
    ''' per device in list order.
    ''' </summary>
    Private _ScrewDevices As obj_ScrewDeviceList
    ''' <summary>
    ''' Recreated on every Shown event and passed to ShowPickDialog as the owner window of the child
    ''' dialog.
    ''' </summary>
    Private _Win32Handle As [lib].net.lib_Forms.IntPrtToIWin32Window
    ''' <summary>
    ''' Taken from the designer picture box and toolbar sizes so that generated icons fit those
    ''' controls.
    ''' </summary>
    Private _IconSize As Size
    Private _ToolStripIconSize As Size
    ''' <summary>
    ''' One font shared by all list view items; GetListViewItem creates it on first use and
    ''' Me_Disposed releases it.
    ''' </summary>
    Private _ItemFont As Font
    ''' <summary>
    ''' Starts as True so that events raised while the constructor fills the controls (ValueChanged,
    ''' SelectedIndexChanged) do not run Menu_CheckData before Menu_ShowData has loaded the task.
    ''' </summary>
    Private _IsUpdating As Boolean = True

    ''' <summary>
    ''' A failure here, including a Nothing argument, is logged and shown in a message box rather
    ''' than rethrown, so the form is still created with whatever setup was done before the error.
    ''' </summary>
    Friend Sub New(ivRobotScrewTask As obj_InsertHelicoids, ivScrewDevices As obj_ScrewDeviceList)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SuspendLayout()
        Try

            ' Checks
            If ivRobotScrewTask Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivRobotScrewTask)))
            If ivScrewDevices Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivScrewDevices)))

            ' Set properties
            _ScrewTask = New obj_InsertHelicoids(ivRobotScrewTask)
            _ScrewDeviceTask_Original = New obj_InsertHelicoids(ivRobotScrewTask)
            _ScrewDevices = New obj_ScrewDeviceList(ivScrewDevices)

            ' Set the location of the form
            Me.Location = [lib].net.lib_Forms.FormToScreen(Rhino.RhinoApp.MainWindowHandle(), My.Settings.wf_ScrewTask_Location, Me.Size)

            ' Translations
            With Declares.MyPlugin
                Me.Text = .d.Get("Screw task")
                btOK.Text = .d.Get("OK")
                btCancel.Text = .d.Get("Cancel")

                ' Icon size
                _IconSize = pbWorkPlane_WorkPlane.Size
                _ToolStripIconSize = pbToolStrip.Size

                ' tpSetup
                tpSetup.Text = .d.Get("Setup")
                ' gbDevice
                gbDevice.Text = .d.Get("Device")
                ' - lbDevice_Post
                lbDevice_Post.Text = .d.Get("Post")
                ' Each combo item holds the raw device name, its translation and the device Id as
                ' Tag. Menu_ShowData finds the post by that tag, and Menu_CheckData copies Tag
                ' back into PostId.
                cbDevice_Post.Items.Clear()
                For i As Integer = 0 To _ScrewDevices.Count - 1
                    Dim _String As New [lib].net.obj_LocalizeString(_ScrewDevices(i).Name, .d.Get(_ScrewDevices(i).Name), _ScrewDevices(i).Id)
                    cbDevice_Post.Items.Add(_String)
                Next
                ' gbWorkPlane
                gbWorkPlane.Text = .d.Get("Work plane")
                ' - lbWorkPlane_WorkPlane
                lbWorkPlane_WorkPlane.Text = .d.Get("Work plane")
                ' - lbWorkPlane_SafeLevel
                lbWorkPlane_SafeLevel.Text = .d.Get("Safe level")
                ' Decimal places come from the plugin tolerance, the same precision used for the
                ' work plane tooltip. The range is opened to Decimal's full span so any safe
                ' level, including a negative one, is accepted.
                numWorkPlane_SafeLevel.DecimalPlaces = [lib].net.lib_Math.DoubleResolution(.ToleranceMillimeters())
                numWorkPlane_SafeLevel.Minimum = Decimal.MinValue
                numWorkPlane_SafeLevel.Maximum = Decimal.MaxValue

                ' tpScrewDevice_ToolGroups
                tpToolGroups.Text = .d.Get("Tool groups")
                ' tsToolGroups
                tsToolGroups.ImageScalingSize = _ToolStripIconSize
                ' - btToolGroups_Add
                tsToolGroups_Add.Text = .d.Get("Add")
                tsToolGroups_Add.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_add_svg, "flatastic1_add_svg", _ToolStripIconSize, [lib].net.IconFactory.eIconVariant.Normal)
                ' - tsToolGroups_Edit
                tsToolGroups_Edit.Text = .d.Get("Edit")
                tsToolGroups_Edit.Image = [lib].net.IconFactory.GetIcon(My.Resources.office1_edit_svg, "office1_edit_svg", _ToolStripIconSize, [lib].net.IconFactory.eIconVariant.Normal)
                ' - tsToolGroups_Delete
                tsToolGroups_Delete.Text = .d.Get("Delete")
                tsToolGroups_Delete.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ToolStripIconSize, [lib].net.IconFactory.eIconVariant.Normal)
                ' - tsToolGroups_MoveUp
                tsToolGroups_MoveUp.Text = .d.Get("Move up")
                tsToolGroups_MoveUp.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic8_Navigate_up_svg, "flatastic8_Navigate_up_svg", _ToolStripIconSize, [lib].net.IconFactory.eIconVariant.Normal)
                ' - tsToolGroups_MoveDown
                tsToolGroups_MoveDown.Text = .d.Get("Move down")
                tsToolGroups_MoveDown.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic8_Navigate_down_svg, "flatastic8_Navigate_down_svg", _ToolStripIconSize, [lib].net.IconFactory.eIconVariant.Normal)
                ' lvToolGroups
                chToolGroups_ScrewName.Text = .d.Get("Screw name")
                chToolGroups_Tool.Text = .d.Get("Tool")
                chToolGroups_ScrewFeeder.Text = .d.Get("Screw feeder")
                chToolGroups_Positions.Text = .d.Get("Positions")
            End With

            ' Columns width
            Dim _widths As List(Of Integer) = [lib].net.lib_Convert.ToIntegerList(My.Settings.wf_ScrewTask_lvToolGroups_ColumnsWidth)
            If _widths Is Nothing Then _widths = New List(Of Integer)
            For i As Integer = 0 To lvToolGroups.Columns.Count - 1
                If _widths.Count - 1 < i Then _widths.Add(60)
                lvToolGroups.Columns(i).Width = _widths(i)
            Next

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, ".ctor")
            System.Windows.Forms.MessageBox.Show(ex.Message & System.Environment.NewLine &
                                                 ex.StackTrace, Declares.MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Runs on every showing, including each return after Hide for a pick. Which of the three
    ''' branches below runs depends on OutputFlag and on whether the child dialog is still alive.
    ''' </summary>
    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try

            ' Reset the dialog result
            Me.DialogResult = DialogResult.None

            ' Set the handle
            _Win32Handle = New [lib].net.lib_Forms.IntPrtToIWin32Window(Me.Handle)

            ' Input data
            If String.IsNullOrWhiteSpace(_OutputFlag) Then

                ' Show data
                _InputObject = Nothing
                _OutputFlag = Nothing
                Menu_ShowData()

            Else

                ' Check if the dialog is ok
                If _InputObject IsNot Nothing AndAlso _Dialog_ToolGroup IsNot Nothing Then
                    ' Check flag
                    If TypeOf _InputObject Is List(Of Object) Then
                        Dim _Data As List(Of Object) = DirectCast(_InputObject, List(Of Object))
                        ' Only the exact two-item shape is accepted. Any other shape leaves the
                        ' child's current tool group unchanged, but the child is still shown
                        ' again.
                        If _Data.Count = 2 AndAlso TypeOf _Data(0) Is obj_ScrewTaskToolGroupItem Then
                            Dim _ToolGroup As obj_ScrewTaskToolGroupItem = DirectCast(_Data(0), obj_ScrewTaskToolGroupItem)
                            _Dialog_ToolGroup.ToolGroup = _ToolGroup
                        End If
                    End If

                    ' Reset output flag
                    _InputObject = Nothing
                    _OutputFlag = Nothing

                    ' Show the dialog
                    [lib].net.lib_Forms.ShowPickDialog(_Dialog_ToolGroup, Me, _Win32Handle, AddressOf ToolGroup_Deactivate)

                Else

                    ' Reset output flag
                    _InputObject = Nothing
                    ' A work plane pick is returning. The re-check redraws the plane icon and
                    ' tooltip from whatever ScrewTask now holds and re-enables the tool group
                    ' area.
                    _OutputFlag = Nothing

                    ' Check data
                    Menu_CheckData()

                End If

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(Me_Shown))
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every real close, whether OK or Cancel, but not on Hide for a pick, so settings are
    ''' saved once per dialog session.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try

            ' Save the location of the form
            My.Settings.wf_ScrewTask_Location = [lib].net.lib_Forms.ScreenToForm(Rhino.RhinoApp.MainWindowHandle(), Me.Location)

            ' Save the width of the listview
            Dim _widths As New List(Of Integer)
            For i As Integer = 0 To lvToolGroups.Columns.Count - 1
                _widths.Add(lvToolGroups.Columns(i).Width)
            Next
            ' Stored as a string collection; the constructor reads it back with ToIntegerList.
            My.Settings.wf_ScrewTask_lvToolGroups_ColumnsWidth = [lib].net.lib_Convert.ToStringCollection(_widths)

            ' Save settings
            My.Settings.Save()

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(Me_FormClosing))
        End Try
    End Sub

    Private Sub Me_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Releases the shared item font created in GetListViewItem.
        If _ItemFont IsNot Nothing Then _ItemFont.Dispose()
        _ItemFont = Nothing
    End Sub

    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        RequestHelp()
    End Sub

    Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        ' Cancelling stops WinForms from entering its question-mark help cursor mode, so the
        ' plugin help opens straight away.
        e.Cancel = True
        RequestHelp()
    End Sub

    Private Sub RequestHelp()
        ' Help is chosen from the plugin's last command together with this form's type.
        md_Plugin.OnHelp(Declares.MyPlugin.LastCommand, Me.GetType)
    End Sub

    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        ' Cancel tool
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        ' Check data
        If Menu_CheckData() Then
            ' Exit plug in
            Me.DialogResult = DialogResult.OK
            ' Only closes when Menu_CheckData finds no errors; otherwise OK stays disabled.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Copies ScrewTask into the controls. _IsUpdating is set so that the control events raised
    ''' here do not write a half-loaded state back, and the final Menu_CheckData sets the button and
    ''' icon states.
    ''' </summary>
    Private Sub Menu_ShowData()
        ' Show data
        Try

            _IsUpdating = True

            ' Post
            Dim _PostIndex As Integer = [lib].net.obj_LocalizeString.IndexOfTag(cbDevice_Post, _ScrewTask.PostId.ToString)
            If _PostIndex < 0 Then _PostIndex = 0
            cbDevice_Post.SelectedIndex = _PostIndex

            ' Work plane -> safe level
            numWorkPlane_SafeLevel.Value = _ScrewTask.SafeLevel

            ' "Tool groups"
            lvToolGroups.Items.Clear()
            ' Each tool group becomes a list item whose Tag is the group itself. Menu_CheckData
            ' later rebuilds ToolGroups from these tags, so the list order becomes the task order.
            For i As Integer = 0 To _ScrewTask.ToolGroups.Count - 1
                ' Get the listview item
                Dim _ToolGroupItem As ListViewItem = GetListViewItem(_ScrewTask.ToolGroups(i))
                ' Add the item
                If _ToolGroupItem IsNot Nothing Then lvToolGroups.Items.Add(_ToolGroupItem)
            Next

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))
        End Try
        ' Reset after the Try block so that an exception while loading cannot leave the guard on
        ' and block every later check.
        _IsUpdating = False
        Menu_CheckData()
    End Sub

    ''' <summary>
    ''' Writes the controls into ScrewTask, updates icons, tooltips and enabled states, and returns
    ''' True only with zero errors. It returns False at once while another load or check is running.
    ''' </summary>
    Private Function Menu_CheckData() As Boolean

        If _IsUpdating Then Return False

        ' Check data
        Dim _ErrorCount As Integer = 0
        Try

            ' Guards against re-entry from control events raised while the check changes enabled
            ' states.
            _IsUpdating = True

            ' Post
            Dim _Device As [lib].net.obj_LocalizeString = CType(cbDevice_Post.SelectedItem, [lib].net.obj_LocalizeString)
            _ScrewTask.PostId = _Device.Tag

            ' Work plane
            If _ScrewTask.WorkPlane = Rhino.Geometry.Plane.Unset Then

                ' Show icons
                pbWorkPlane_WorkPlane.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, [lib].net.IconFactory.eIconVariant.Normal)

                ' Set the tool tip
                Tip.SetToolTip(lbWorkPlane_WorkPlane, Declares.MyPlugin.d.Get("Invalid plane."))
                Tip.SetToolTip(pbWorkPlane_WorkPlane, Declares.MyPlugin.d.Get("Invalid plane."))

                ' Error
                _ErrorCount += 1

            Else

                ' Show icons
                pbWorkPlane_WorkPlane.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, [lib].net.IconFactory.eIconVariant.Normal)

                ' Same precision rule as the safe level field, so the tooltip numbers match its
                ' decimals.
                Dim _precision As Integer = [lib].net.lib_Math.DoubleResolution(Declares.MyPlugin.ToleranceMillimeters)

                ' Set the tool tip
                Dim _workPlaneToolTip As String =
                    Declares.MyPlugin.d.Get("Origin") & ": " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.Origin.X, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.Origin.Y, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.Origin.Z, _precision, False, True) & Environment.NewLine &
                    Declares.MyPlugin.d.Get("XAxis") & ": " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.XAxis.X, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.XAxis.Y, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.XAxis.Z, _precision, False, True) & Environment.NewLine &
                    Declares.MyPlugin.d.Get("YAxis") & ": " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.YAxis.X, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.YAxis.Y, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.YAxis.Z, _precision, False, True) & Environment.NewLine &
                    Declares.MyPlugin.d.Get("ZAxis") & ": " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.ZAxis.X, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.ZAxis.Y, _precision, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewTask.WorkPlane.ZAxis.Z, _precision, False, True)
                Tip.SetToolTip(lbWorkPlane_WorkPlane, _workPlaneToolTip)
                Tip.SetToolTip(pbWorkPlane_WorkPlane, _workPlaneToolTip)

            End If

            ' Set safe level
            _ScrewTask.SafeLevel = numWorkPlane_SafeLevel.Value

            ' Tool groups
            tscToolGroup.Enabled = _ErrorCount = 0
            _ScrewTask.ToolGroups.Clear()
            If tscToolGroup.Enabled Then
                ' Add tool groups
                For i As Integer = 0 To lvToolGroups.Items.Count - 1
                    If lvToolGroups.Items(i) IsNot Nothing AndAlso lvToolGroups.Items(i).Tag IsNot Nothing Then
                        Dim _toolGrp As obj_ScrewTaskToolGroupItem = CType(lvToolGroups.Items(i).Tag, obj_ScrewTaskToolGroupItem)
                        ' A new group is built from each item's Tag in list order, so drag, move
                        ' up and move down all change the task order.
                        _ScrewTask.ToolGroups.Add(New obj_ScrewTaskToolGroupItem(_toolGrp))
                    End If
                Next
                ' Update states
                tsToolGroups_UpdateStates()
            End If

            ' Block the device post and work plane
            gbDevice.Enabled = _ScrewTask.ToolGroups.Count = 0

            ' Check _ScrewTask (its output file is asked for after this window)
            If Not _ScrewTask.IsValid(0, False) OrElse
               _ScrewTask.ToolGroups.Count = 0 Then
                _ErrorCount += 1
            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(Menu_CheckData))
            _ErrorCount += 1
        End Try
        ' Reset outside the Try block so that a failed check does not block later checks.
        _IsUpdating = False

        ' Enable/disable the OK button
        btOK.Enabled = _ErrorCount = 0

        Return _ErrorCount = 0

    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing item or on failure; both callers skip Nothing.
    ''' </summary>
    Private Function GetListViewItem(item As obj_ScrewTaskToolGroupItem) As ListViewItem
        Try

            If item Is Nothing Then Return Nothing

            ' Created once from the form's font in regular style and reused for every item.
            If _ItemFont Is Nothing Then _ItemFont = New Font(Font, FontStyle.Regular)

            ' Screw name
            Dim _item As ListViewItem = New ListViewItem(item.Tool.ScrewName) With
                                            {
                                                .Font = _ItemFont,
                                                .Tag = item
                                            }
            ' Tool
            _item.SubItems.Add(item.Tool.Tool)
            ' Screw feeder
            _item.SubItems.Add(item.Tool.ScrewFeeder)
            ' Positions
            _item.SubItems.Add(item.ScrewPositions.Count)

            Return _item

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(GetListViewItem))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Edit and Delete need exactly one selected item. Move up is disabled on the first row and
    ''' move down on the last. Example: with three items and index 2 selected, MoveUp is on and
    ''' MoveDown is off.
    ''' </summary>
    Private Sub tsToolGroups_UpdateStates()
        Try

            tsToolGroups_Add.Enabled = True

            tsToolGroups_Edit.Enabled = lvToolGroups.SelectedItems.Count = 1

            tsToolGroups_Delete.Enabled = lvToolGroups.SelectedItems.Count = 1

            tsToolGroups_MoveUp.Enabled = lvToolGroups.SelectedItems.Count = 1 AndAlso lvToolGroups.SelectedItems(0).Index > 0

            tsToolGroups_MoveDown.Enabled = lvToolGroups.SelectedItems.Count = 1 AndAlso lvToolGroups.SelectedItems(0).Index < lvToolGroups.Items.Count - 1

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(tsToolGroups_UpdateStates))
        End Try
    End Sub

#Region " Device "

    Private Sub cbDevice_Post_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbDevice_Post.SelectedIndexChanged
        Try

            ' Check
            If _IsUpdating Then Exit Sub

            ' Check
            Menu_CheckData()

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(cbDevice_Post_SelectedIndexChanged))
        End Try
    End Sub

#End Region

#Region " Work plane "

    ''' <summary>
    ''' Sets the flag and hides the form; Me_Shown re-checks the data once the caller shows the form
    ''' again.
    ''' </summary>
    Private Sub WorkPlane_WorkPlane_Click(sender As Object, e As EventArgs) Handles pbWorkPlane_WorkPlane.Click, lbWorkPlane_WorkPlane.Click
        ' Hidden for the pick in the viewport: dialog_ScrewTask picks the plane and shows the form
        ' again, and Me_Shown then re-checks the data.
        Me.DialogResult = DialogResult.None
        _OutputFlag = "Pick_WorkPlane"
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Draws the task's work plane in the viewport through the plugin's shared display list while
    ''' the pointer rests on the plane icon or label. Clearing first keeps only one plane shown, and
    ''' MouseLeave removes it again.
    ''' </summary>
    Private Sub WorkPlane_WorkPlane_MouseHover(sender As Object, e As EventArgs) Handles pbWorkPlane_WorkPlane.MouseHover, lbWorkPlane_WorkPlane.MouseHover
        Try

            ' Erase before any output
            Declares.MyPlugin.Display.OnCmdDrawObjs.Clear()

            ' Show the work plane over the active view port
            If _ScrewTask.WorkPlane.IsValid Then
                Dim _DisplayObjectItem As New obj_DisplayObjectItem(True) With {
                    .Object = _ScrewTask.WorkPlane
                }
                Declares.MyPlugin.Display.OnCmdDrawObjs.Add(_DisplayObjectItem)
                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(WorkPlane_WorkPlane_MouseHover))
        End Try
    End Sub

    Private Sub WorkPlane_WorkPlane_MouseLeave(sender As Object, e As EventArgs) Handles pbWorkPlane_WorkPlane.MouseLeave, lbWorkPlane_WorkPlane.MouseLeave
        Try

            ' Erase before any output
            Declares.MyPlugin.Display.OnCmdDrawObjs.Clear()
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(WorkPlane_WorkPlane_MouseLeave))
        End Try
    End Sub

    Private Sub WorkPlane_SafeLevel_ValueChanged(sender As Object, e As EventArgs) Handles numWorkPlane_SafeLevel.ValueChanged
        ' Each change writes the new safe level into ScrewTask; during Menu_ShowData the
        ' _IsUpdating guard makes this return early.
        Menu_CheckData()
    End Sub

    Private Sub WorkPlane_SafeLevel_GotFocus(sender As Object, e As EventArgs) Handles numWorkPlane_SafeLevel.GotFocus
        Try
            Dim _num As NumericUpDown = CType(sender, NumericUpDown)
            _num.Select()
            ' Selecting all text on focus means typing replaces the value instead of inserting
            ' into it.
            _num.Select(0, _num.Text.Length)
        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(WorkPlane_SafeLevel_GotFocus))
        End Try
    End Sub

#End Region

#Region " Drag and drop "

    Private Sub lvToolGroups_DragEnter(sender As Object, e As DragEventArgs) Handles lvToolGroups.DragEnter
        ' Only moves are offered, which fits reordering within this same list.
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub lvToolGroups_DragDrop(sender As Object, e As DragEventArgs) Handles lvToolGroups.DragDrop
        ' Drag and drop
        [lib].net.lib_Forms.DragDrop_DragDrop(sender, e)
        ' Update the data
        Menu_CheckData()
    End Sub

    Private Sub lvToolGroups_DragOver(sender As Object, e As DragEventArgs) Handles lvToolGroups.DragOver
        ' Drag over
        [lib].net.lib_Forms.DragDrop_DragOver(sender, e)
    End Sub

    Private Sub lvToolGroups_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles lvToolGroups.ItemDrag
        ' Set the drag item
        DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

#End Region

#Region " ToolGroups "

    Private Sub lvToolGroups_KeyDown(sender As Object, e As KeyEventArgs) Handles lvToolGroups.KeyDown
        Try

            ' Keys are routed through the toolbar buttons so that their Enabled checks also apply
            ' to keyboard use.
            If e.KeyCode = Keys.Insert Then
                tsToolGroups_Add.PerformClick()
            ElseIf e.KeyCode = Keys.F2 Then
                tsToolGroups_Edit.PerformClick()
            ElseIf e.KeyCode = Keys.Delete Then
                tsToolGroups_Delete.PerformClick()
            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(lvToolGroups_KeyDown))
        End Try
    End Sub

    Private Sub lvToolGroups_DoubleClick(sender As Object, e As EventArgs) Handles lvToolGroups.DoubleClick
        tsToolGroups_Edit.PerformClick()
    End Sub

    Private Sub lvToolGroup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvToolGroups.SelectedIndexChanged
        Try

            ' Check
            If _IsUpdating Then Exit Sub

            ' Update states
            tsToolGroups_UpdateStates()

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(lvToolGroup_SelectedIndexChanged))
        End Try
    End Sub

#Region " Commands "

    Private Sub tsToolGroups_Add_Click(sender As Object, e As EventArgs) Handles tsToolGroups_Add.Click
        Try

            ' The same guard covers clicks that come from keys or double-clicks through
            ' PerformClick.
            If Not tsToolGroups_Add.Enabled Then Exit Sub

            ' Get the item of the listview
            lvToolGroups.SelectedItems.Clear()

            ' Add a new tool group
            ToolGroup_Add(Cursor.Position)

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(tsToolGroups_Add_Click))
        End Try
    End Sub

    Private Sub tsToolGroups_Edit_Click(sender As Object, e As EventArgs) Handles tsToolGroups_Edit.Click
        Try

            If Not tsToolGroups_Edit.Enabled Then Exit Sub

            ' Check if a group is selected
            If lvToolGroups.SelectedItems.Count = 1 Then

                Dim _toolGrp As obj_ScrewTaskToolGroupItem = CType(lvToolGroups.SelectedItems(0).Tag, obj_ScrewTaskToolGroupItem)
                ' The child dialog opens about one and a half text lines below the cursor.
                ' Example: a font height of 16 puts it 24 pixels lower.
                Dim _point As New Point(Cursor.Position.X, CInt(Cursor.Position.Y + lvToolGroups.Font.Height * 1.5))
                ToolGroup_Edit(_toolGrp, _point)

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(tsToolGroups_Edit_Click))
        End Try
    End Sub

    Private Sub tsToolGroups_Delete_Click(sender As Object, e As EventArgs) Handles tsToolGroups_Delete.Click
        Try

            If Not tsToolGroups_Delete.Enabled Then Exit Sub

            ' Check selected items
            If lvToolGroups.SelectedItems.Count > 0 Then

                ' Delete selected items
                [lib].net.lib_Forms.ListView_ItemDelete(lvToolGroups)
                ' Rebuilds ToolGroups without the deleted item; an empty list unlocks the device
                ' group again.
                Menu_CheckData()

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(tsToolGroups_Delete_Click))
        End Try
    End Sub

    Private Sub tsToolGroups_MoveUp_Click(sender As Object, e As EventArgs) Handles tsToolGroups_MoveUp.Click
        Try

            If Not tsToolGroups_MoveUp.Enabled Then Exit Sub

            ' Check selected items
            If lvToolGroups.SelectedItems.Count > 0 AndAlso
               lvToolGroups.SelectedItems(0).Index > 0 Then

                ' Move up the selected items
                [lib].net.lib_Forms.ListView_ItemMoveUp(lvToolGroups)
                ' Rebuilds ToolGroups in the new order.
                Menu_CheckData()

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(tsToolGroups_MoveUp_Click))
        End Try
    End Sub

    Private Sub tsToolGroups_MoveDown_Click(sender As Object, e As EventArgs) Handles tsToolGroups_MoveDown.Click
        Try

            If Not tsToolGroups_MoveDown.Enabled Then Exit Sub

            ' Check selected items
            If lvToolGroups.SelectedItems.Count > 0 AndAlso
               lvToolGroups.SelectedItems(0).Index < lvToolGroups.Items.Count - 1 Then

                ' Move down the selected items
                [lib].net.lib_Forms.ListView_ItemMoveDown(lvToolGroups)
                ' Rebuilds ToolGroups in the new order.
                Menu_CheckData()

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(tsToolGroups_MoveDown_Click))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Opens the child dialog for one tool group using the current post's device and the work
    ''' plane. Nothing opens when PostId is not found in the device list. A child that already
    ''' exists keeps the item it was created with.
    ''' </summary>
    Private Sub ToolGroup_Edit(ivItem As obj_ScrewTaskToolGroupItem, ivMenuPosition As Point)
        ' Edit tool group
        Try

            ' Get the index of the post
            Dim _PostIndex As Integer = _ScrewDevices.IndexOf(_ScrewTask.PostId)
            If _PostIndex >= 0 Then

                ' Check object
                If _Dialog_ToolGroup Is Nothing Then
                    _Dialog_ToolGroup = New wf_ScrewTask_ToolGroup(ivItem, _ScrewDevices(_PostIndex), _ScrewTask.WorkPlane, ivMenuPosition)
                End If

                ' Add events handlers
                AddHandler _Dialog_ToolGroup.FormClosed, AddressOf ToolGroup_FormClosed
                AddHandler _Dialog_ToolGroup.Deactivate, AddressOf ToolGroup_Deactivate

                ' Run the dialog
                [lib].net.lib_Forms.ShowPickDialog(_Dialog_ToolGroup, Me, _Win32Handle, AddressOf ToolGroup_Deactivate)

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(ToolGroup_Edit))
        End Try
        ' Focus is returned to the list once the call returns.
        lvToolGroups.Focus()
    End Sub

    ''' <summary>
    ''' A new group starts from the template saved in settings by ToolGroup_FormClosed. If that
    ''' template cannot be parsed, a new item uses the first tool of the current post. Positions are
    ''' cleared so that only tool settings carry over from the template.
    ''' </summary>
    Private Sub ToolGroup_Add(ivMenuPosition As Point)
        ' Add tool group
        Try

            ' Get item
            Dim _ToolGroupItem As obj_ScrewTaskToolGroupItem = Nothing
            If Not obj_ScrewTaskToolGroupItem.ParseXML(My.Settings.obj_ScrewTaskToolGroupItem, _ToolGroupItem) Then

                ' Get the index of the post
                Dim _PostIndex As Integer = _ScrewDevices.IndexOf(_ScrewTask.PostId)
                If _PostIndex >= 0 Then
                    ' New
                    _ToolGroupItem = New obj_ScrewTaskToolGroupItem(True) With {
                        .Tool = _ScrewDevices(_PostIndex).Tools(0)
                    }
                End If

            End If

            ' Clear the positions
            _ToolGroupItem.ScrewPositions.Clear()

            ' Edit
            ToolGroup_Edit(_ToolGroupItem, ivMenuPosition)

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(ToolGroup_Add))
        End Try
    End Sub

    ''' <summary>
    ''' When the child loses activation because it asked for a top pick or a head or thread
    ''' measurement, the flag and a two-item list of group and child input are copied here and this
    ''' form hides so the caller can run the pick. Deactivations with any other flag change nothing.
    ''' </summary>
    Private Sub ToolGroup_Deactivate(sender As Object, e As EventArgs)
        Try

            If _Dialog_ToolGroup.OutputFlag = "Pick_Top" Then

                ' Set output flag
                _OutputFlag = _Dialog_ToolGroup.OutputFlag
                _InputObject = New List(Of Object) From {_Dialog_ToolGroup.ToolGroup, _Dialog_ToolGroup.InputObject}

                ' Hide this form
                Me.Hide()

            ElseIf _Dialog_ToolGroup.OutputFlag = "Measure_Head" Then

                ' Set output flag
                _OutputFlag = _Dialog_ToolGroup.OutputFlag
                _InputObject = New List(Of Object) From {_Dialog_ToolGroup.ToolGroup, _Dialog_ToolGroup.InputObject}

                ' Hide this form
                Me.Hide()

            ElseIf _Dialog_ToolGroup.OutputFlag = "Measure_Thread" Then

                ' Set output flag
                _OutputFlag = _Dialog_ToolGroup.OutputFlag
                _InputObject = New List(Of Object) From {_Dialog_ToolGroup.ToolGroup, _Dialog_ToolGroup.InputObject}

                ' Hide this form
                Me.Hide()

            End If

        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(ToolGroup_Deactivate))
        End Try
    End Sub

    ''' <summary>
    ''' On OK, replaces the selected item or appends a new one, then re-checks the data. Whatever
    ''' the result, the child is disposed and the field cleared so the next Add or Edit creates a
    ''' new dialog.
    ''' </summary>
    Private Sub ToolGroup_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try

            ' Check the result
            If _Dialog_ToolGroup.DialogResult = DialogResult.OK Then

                ' Add the item
                Dim _ToolGroupItem As ListViewItem = GetListViewItem(_Dialog_ToolGroup.ToolGroup)
                If _ToolGroupItem IsNot Nothing Then
                    If lvToolGroups.SelectedItems.Count > 0 Then
                        ' Replacing at the selected index keeps the group in its place in the
                        ' order.
                        lvToolGroups.Items(lvToolGroups.SelectedItems(0).Index) = _ToolGroupItem
                        _ToolGroupItem.Selected = True
                        lvToolGroups.SelectedItems(0).EnsureVisible()
                        lvToolGroups.SelectedItems(0).Selected = True
                    Else
                        lvToolGroups.Items.Add(_ToolGroupItem)
                        _ToolGroupItem.EnsureVisible()
                        _ToolGroupItem.Selected = True
                        ' Save the default item
                        My.Settings.obj_ScrewTaskToolGroupItem = _Dialog_ToolGroup.ToolGroup.ToXML(Declares.MyPlugin.ToleranceMillimetersResolution())
                    End If
                End If
                ' Check form
                Menu_CheckData()

            End If

            ' Dispose the object
            _Dialog_ToolGroup.Dispose()
            _Dialog_ToolGroup = Nothing
        Catch ex As Exception
            ' Log
            Declares.MyPlugin.LogEvent(ex.Message, NameOf(ToolGroup_FormClosed))
        End Try
        lvToolGroups.Focus()
    End Sub

#End Region

End Class
End Namespace
