' Edits one grading in a dialog. The constructor builds a working copy of the passed grading in
' _Grading, plus a second copy in _Grading_Last. It then localizes every caption through
' MyPlugin.d.Get, reshapes the layout to suit the grading type, and restores list column widths
' and sort settings from My.Settings. When the form is shown, Menu_ShowData pushes the grading's
' values into the controls while _IsUpdating is set, fills the increments, sizes and groups lists,
' and finishes with Menu_CheckData. OK and Cancel store the result as a DialogResult name in
' _OutputFlag before closing, and FormClosing saves the window location only when that flag reads
' OK.
Imports System.ComponentModel
Imports System.IO
Imports drabeTia.md_Plugin
Imports [lib].net
Imports [lib].net.IconFactory
Imports [lib].net.lib_Forms
Imports [lib].net.lib_Parse
Imports [lib].rhino.net
Imports Rhino
Imports Rhino.Commands

Namespace drabeTia
    Partial Friend Class wf_Grading
        Inherits Form


        ''' <summary>
        ''' The argument is not edited in place: a new obj_Grading is built from it, so changes stay
        ''' in _Grading until the caller reads them back.
        ''' </summary>
        Public Sub New(ivGrading As obj_Grading)

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.SuspendLayout()

            ' Any exception during setup is logged and shown here rather than thrown to the
            ' caller, so the form is still created with whatever was configured before the
            ' failure, and ResumeLayout below still runs.
            Try

                ' A Nothing grading raises an exception that goes straight to the handler below,
                ' leaving _Grading unset; Menu_ShowData later fails on it and only logs the error.
                If (ivGrading Is Nothing) Then Throw New ArgumentException("ivGrading = Nothing")
                _Grading = New obj_Grading(ivGrading)
                ' A second object is built from the working copy, not from the argument, so both
                ' start from the same values.
                _Grading_Last = New obj_Grading(_Grading)

                ' This is the toolstrip placeholder height in hundredths and scales the 25-pixel
                ' row removed for the ball type further down: a 32-pixel placeholder gives 0.32,
                ' so 25 * 0.32 = 8 pixels.
                Dim lScaleFactor_Height_Row As Single = pbToolStrip.Height / 100

                ' The saved location is relative to the Rhino main window. FormToScreen turns it
                ' back into screen coordinates, the inverse of the ScreenToForm call in
                ' Me_FormClosing.
                Me.Location = FormToScreen(RhinoApp.MainWindowHandle(), My.Settings.wf_Grading_Location, Me.Size)

                'Objects

                If (_Grading.Type = obj_GradingIO.eGradingType.BoundaryBox) Then

                    Me.Text = MyPlugin.d.Get("Grading") & " [" & MyPlugin.d.Get("Boundary box") & "]"

                ElseIf (_Grading.Type = obj_GradingIO.eGradingType.LengthWidthHeight) Then

                    ' Any type other than BoundaryBox or LengthWidthHeight falls to the Else
                    ' branch and is titled as the length-and-ball grading.
                    Me.Text = MyPlugin.d.Get("Grading") & " [" & MyPlugin.d.Get("Length, width and height") & "]"

                Else

                    Me.Text = MyPlugin.d.Get("Grading") & " [" & MyPlugin.d.Get("Length and ball") & "]"

                End If

                btCancel.Text = MyPlugin.d.Get("Cancel")
                btOK.Text = MyPlugin.d.Get("OK")
                ' Both icon sizes come from the designer sizes of two picture boxes, so resizing
                ' those placeholders resizes every toolstrip image set below.
                _IconSize = pbObjects_Origin.Size
                _ToolStripIconSize = pbToolStrip.Size
                tpObjects.Text = MyPlugin.d.Get("Objects")
                gbObjects.Text = MyPlugin.d.Get("Objects")
                lbObjects_Origin.Text = MyPlugin.d.Get("Origin")
                lbObjects_CopyVector.Text = MyPlugin.d.Get("Copy vector")
                lbObjects_Ball.Text = MyPlugin.d.Get("Ball curve")

                ' Or evaluates both comparisons; the box and length-width-height types share the
                ' plain bottom-curve caption, and only the ball type names it a length curve.
                If (_Grading.Type = obj_GradingIO.eGradingType.BoundaryBox Or _Grading.Type = obj_GradingIO.eGradingType.LengthWidthHeight) Then

                    lbObjects_Bottom.Text = MyPlugin.d.Get("Bottom curve")

                Else

                    lbObjects_Bottom.Text = MyPlugin.d.Get("Bottom length curve")

                End If

                lbObjects_ObjsToGrade.Text = MyPlugin.d.Get("Objects to grade")

                'Dimensions

                If (_Grading.Type = obj_GradingIO.eGradingType.BoundaryBox) Then

                    ' The boundary box type needs neither the bottom nor the ball row. The
                    ' objects-to-grade panel takes the bottom row's place, and the group box
                    ' shrinks and the Dimensions box moves up by two 25-pixel rows.
                    pnObjects_Bottom.Visible = False
                    pnObjects_Ball.Visible = False
                    pnObjects_ObjsToGrade.Location = pnObjects_Bottom.Location
                    gbObjects.Size = New Size(gbObjects.Size.Width, gbObjects.Size.Height - 50)
                    gbDimensions.Location = New Point(gbDimensions.Location.X, gbDimensions.Location.Y - 50)

                ElseIf (_Grading.Type = obj_GradingIO.eGradingType.LengthWidthHeight) Then

                    ' Length, width and height needs the bottom curve but no ball, so only one
                    ' 25-pixel row is removed and the objects-to-grade panel moves into the ball
                    ' row's slot.
                    pnObjects_Ball.Visible = False
                    pnObjects_ObjsToGrade.Location = pnObjects_Ball.Location
                    gbObjects.Size = New Size(gbObjects.Size.Width, gbObjects.Size.Height - 25)
                    gbDimensions.Location = New Point(gbDimensions.Location.X, gbDimensions.Location.Y - 25)

                End If

                gbDimensions.Text = MyPlugin.d.Get("Dimensions")
                ' The Dimensions box is disabled, so its values are shown for reading only and
                ' cannot be typed in.
                gbDimensions.Enabled = False

                If (_Grading.Type = obj_GradingIO.eGradingType.BoundaryBox) Then

                    ' The same three boxes are relabelled per type: axis names for the boundary
                    ' box, physical names for length, width and height, and for the ball type the
                    ' width box shows the ball.
                    lbDimensions_Length.Text = MyPlugin.d.Get("X")
                    lbDimensions_Width.Text = MyPlugin.d.Get("Y")
                    lbDimensions_Height.Text = MyPlugin.d.Get("Z")

                ElseIf (_Grading.Type = obj_GradingIO.eGradingType.LengthWidthHeight) Then

                    lbDimensions_Length.Text = MyPlugin.d.Get("Length")
                    lbDimensions_Width.Text = MyPlugin.d.Get("Width")
                    lbDimensions_Height.Text = MyPlugin.d.Get("Height")

                Else

                    lbDimensions_Length.Text = MyPlugin.d.Get("Length")
                    lbDimensions_Width.Text = MyPlugin.d.Get("Ball")
                    ' The ball type uses only two dimension rows. Height is hidden and the box
                    ' shrinks by the scaled row height computed at the start, not by a fixed 25
                    ' pixels.
                    pnDimensions_Height.Visible = False
                    gbDimensions.Size = New Size(gbDimensions.Size.Width, gbDimensions.Size.Height - Convert.ToUInt32(25 * lScaleFactor_Height_Row))

                End If

                ' Decimal places follow the plugin's millimetre tolerance resolution. Minimum 0
                ' and Maximum Decimal.MaxValue leave the upper end unbounded.
                numDimensions_Length.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution()
                numDimensions_Length.Increment = 1
                numDimensions_Length.Minimum = 0
                numDimensions_Length.Maximum = Decimal.MaxValue

                numDimensions_Width.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution()
                numDimensions_Width.Increment = 1
                numDimensions_Width.Minimum = 0
                numDimensions_Width.Maximum = Decimal.MaxValue

                numDimensions_Height.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution()
                numDimensions_Height.Increment = 1
                numDimensions_Height.Minimum = 0
                numDimensions_Height.Maximum = Decimal.MaxValue

                'Range

                gbRange.Text = MyPlugin.d.Get("Range")
                ' Values that Menu_ShowData writes into these boxes must respect the minimums set
                ' here, because NumericUpDown throws ArgumentOutOfRangeException for a Value
                ' outside Minimum..Maximum.
                lbRange_ReferenceSize.Text = MyPlugin.d.Get("Reference size")
                numRange_ReferenceSize.DecimalPlaces = 2
                numRange_ReferenceSize.Increment = 1
                numRange_ReferenceSize.Minimum = 1
                numRange_ReferenceSize.Maximum = Decimal.MaxValue
                lbRange_Step.Text = MyPlugin.d.Get("Grading step")
                numRange_Step.DecimalPlaces = 2
                numRange_Step.Increment = 1
                ' Step and start size may go down to the plugin tolerance, while reference and end
                ' size below have a floor of 1; all four range boxes always show two decimals.
                numRange_Step.Minimum = MyPlugin.ToleranceMillimeters()
                numRange_Step.Maximum = Decimal.MaxValue
                lbRange_StartSize.Text = MyPlugin.d.Get("Start size")
                numRange_StartSize.DecimalPlaces = 2
                numRange_StartSize.Increment = 1
                numRange_StartSize.Minimum = MyPlugin.ToleranceMillimeters()
                numRange_StartSize.Maximum = Decimal.MaxValue
                lbRange_EndSize.Text = MyPlugin.d.Get("End size")
                numRange_EndSize.DecimalPlaces = 2
                numRange_EndSize.Increment = 1
                numRange_EndSize.Minimum = 1
                numRange_EndSize.Maximum = Decimal.MaxValue
                'ENDRange

                'Increments

                tpIncrements.Text = MyPlugin.d.Get("Increments")

                'Increments Toolstrip

                tsIncrements.ImageScalingSize = _ToolStripIconSize
                tsIncrements_Browse.Text = MyPlugin.d.Get("Browse")
                ' GetIcon receives the resource, a name string and the toolstrip size; the Add,
                ' Edit and Delete icons below reuse the same resources in all three toolstrips.
                tsIncrements_Browse.Image = GetIcon(My.Resources.flatastic8_File_explorer_svg, "flatastic8_File_explorer_svg", _ToolStripIconSize, Nothing)
                tsIncrements_Refresh.Text = MyPlugin.d.Get("Refresh")
                tsIncrements_Refresh.Image = GetIcon(My.Resources.office5_refresh_svg, "office5_refresh_svg", _ToolStripIconSize, Nothing)
                tsIncrements_Add.Text = MyPlugin.d.Get("Add")
                tsIncrements_Add.Image = GetIcon(My.Resources.flatastic1_add_svg, "flatastic1_add_svg", _ToolStripIconSize, Nothing)
                tsIncrements_Add_Constant.Text = MyPlugin.d.Get("Constant")
                tsIncrements_Add_Variable.Text = MyPlugin.d.Get("Variable")
                tsIncrements_Edit.Text = MyPlugin.d.Get("Edit")
                tsIncrements_Edit.Image = GetIcon(My.Resources.office1_edit_svg, "office1_edit_svg", _ToolStripIconSize, Nothing)
                tsIncrements_Delete.Text = MyPlugin.d.Get("Delete")
                tsIncrements_Delete.Image = GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ToolStripIconSize, Nothing)
                'ENDIncrements Toolstrip

                'Increments Listview

                chIncrements_Name.Text = MyPlugin.d.Get("Name")
                chIncrements_Type.Text = MyPlugin.d.Get("Type")
                chIncrements_Increments.Text = MyPlugin.d.Get("Increments")
                ' Saved widths are parsed from a settings string. A Nothing result becomes an
                ' empty list, and the loop pads any missing entries with 60, so with two saved
                ' widths and three columns the third column gets 60. Extra saved widths are
                ' ignored.
                _lvIncrements_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_Grading_lvIncrements_ColumnsWidth)

                If (_lvIncrements_ColumnsWidth Is Nothing) Then _lvIncrements_ColumnsWidth = New List(Of Integer)
                For i = 0 To lvIncrements.Columns.Count - 1
                    If (_lvIncrements_ColumnsWidth.Count - 1 < i) Then _lvIncrements_ColumnsWidth.Add(60)
                    lvIncrements.Columns(i).Width = _lvIncrements_ColumnsWidth(i)
                Next

                _lvIncrements_SortColumn = My.Settings.wf_Grading_lvIncrements_SortColumn
                ' A blank setting leaves the field as it was. An unparsable one sets it to
                ' Nothing, which for SortOrder is None.
                If (Not String.IsNullOrWhiteSpace(My.Settings.wf_Grading_lvIncrements_SortOrder) AndAlso Not [Enum].TryParse(My.Settings.wf_Grading_lvIncrements_SortOrder, _lvIncrements_SortOrder)) Then _lvIncrements_SortOrder = Nothing

                Dim lIndex As Integer
                ' Comparing with Nothing tests against SortOrder.None, so sorting is restored only
                ' for Ascending or Descending and only when the saved key still names a column;
                ' IndexOfKey returns -1 otherwise.
                If (_lvIncrements_SortOrder <> Nothing) Then
                    lIndex = lvIncrements.Columns.IndexOfKey(_lvIncrements_SortColumn)
                    If (lIndex >= 0) Then ListView_Sort(lvIncrements, lIndex, _lvIncrements_SortOrder, False, Nothing)
                End If

                'ENDIncrements Listview

                'ENDIncrements

                'Sizes

                tpSizes.Text = MyPlugin.d.Get("Sizes")

                'Sizes Toolstrip

                tsSizes.ImageScalingSize = _ToolStripIconSize
                tsSizes_Add.Text = MyPlugin.d.Get("Add")
                tsSizes_Add.Image = GetIcon(My.Resources.flatastic1_add_svg, "flatastic1_add_svg", _ToolStripIconSize, Nothing)
                tsSizes_Edit.Text = MyPlugin.d.Get("Edit")
                tsSizes_Edit.Image = GetIcon(My.Resources.office1_edit_svg, "office1_edit_svg", _ToolStripIconSize, Nothing)
                tsSizes_Delete.Text = MyPlugin.d.Get("Delete")
                tsSizes_Delete.Image = GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ToolStripIconSize, Nothing)
                'ENDSizes Toolstrip

                'Sizes Listview

                chSizes_Size.Text = MyPlugin.d.Get("Size")
                chSizes_Dimensions.Text = MyPlugin.d.Get("Dimensions")
                _lvSizes_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_Grading_lvSizes_ColumnsWidth)

                If (_lvSizes_ColumnsWidth Is Nothing) Then _lvSizes_ColumnsWidth = New List(Of Integer)
                For i = 0 To lvSizes.Columns.Count - 1
                    If (_lvSizes_ColumnsWidth.Count - 1 < i) Then _lvSizes_ColumnsWidth.Add(60)
                    lvSizes.Columns(i).Width = _lvSizes_ColumnsWidth(i)
                Next

                ' The sizes list keeps no saved sort: it is always sorted ascending on its first
                ' column.
                ListView_Sort(lvSizes, 0, SortOrder.Ascending, False, Nothing)

                'ENDSizes Listview

                'ENDSizes

                'Grading

                tpGroups.Text = MyPlugin.d.Get("Groups")

                'Grading Toolstrip

                tsGroups.ImageScalingSize = _ToolStripIconSize
                tsGroups_Add.Text = MyPlugin.d.Get("Add")
                tsGroups_Add.Image = GetIcon(My.Resources.flatastic1_add_svg, "flatastic1_add_svg", _ToolStripIconSize, Nothing)
                tsGroups_Edit.Text = MyPlugin.d.Get("Edit")
                tsGroups_Edit.Image = GetIcon(My.Resources.office1_edit_svg, "office1_edit_svg", _ToolStripIconSize, Nothing)
                tsGroups_Delete.Text = MyPlugin.d.Get("Delete")
                tsGroups_Delete.Image = GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ToolStripIconSize, Nothing)
                'ENDGrading Toolstrip

                'Grading Listview

                chGroups_Name.Text = MyPlugin.d.Get("Name")
                chGroups_ScaleType.Text = MyPlugin.d.Get("Scale type")
                chGroups_CustomScale.Text = MyPlugin.d.Get("Custom scale")
                _lvGroups_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_Grading_lvGroups_ColumnsWidth)

                If (_lvGroups_ColumnsWidth Is Nothing) Then _lvGroups_ColumnsWidth = New List(Of Integer)
                For i = 0 To lvGroups.Columns.Count - 1
                    If (_lvGroups_ColumnsWidth.Count - 1 < i) Then _lvGroups_ColumnsWidth.Add(60)
                    lvGroups.Columns(i).Width = _lvGroups_ColumnsWidth(i)
                Next

                ' Groups restore their sort exactly as increments do, with their own settings
                ' keys; lIndex is reused from the increments block.
                _lvGroups_SortColumn = My.Settings.wf_Grading_lvGroups_SortColumn
                If (Not String.IsNullOrWhiteSpace(My.Settings.wf_Grading_lvGroups_SortOrder) AndAlso Not [Enum].TryParse(My.Settings.wf_Grading_lvGroups_SortOrder, _lvGroups_SortOrder)) Then _lvGroups_SortOrder = Nothing

                If (_lvGroups_SortOrder <> Nothing) Then
                    lIndex = lvGroups.Columns.IndexOfKey(_lvGroups_SortColumn)
                    If (lIndex >= 0) Then ListView_Sort(lvGroups, lIndex, _lvGroups_SortOrder, False, Nothing)
                End If

                'ENDGrading Listview

                'ENDGrading

                pbPreview.Image = My.Resources.wf_Grading_Default

            Catch ex As Exception

                ' The message box shows the stack trace as well as the message, while the log
                ' receives only the message tagged with ".ctor".
                MyPlugin.LogEvent(ex.Message, ".ctor")
                MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)

            End Try

            ' This pairs with the SuspendLayout call before the Try, so the many size and location
            ' changes above are laid out in one pass.
            Me.ResumeLayout()

        End Sub


        '       -----------------------------------------------------------------

        Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        End Sub

        ''' <summary>
        ''' Data loading waits until Shown rather than running in the constructor, so the window
        ''' handle exists when it is wrapped as an IWin32Window.
        ''' </summary>
        Private Sub Me_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

            Try

                _Win32Handle = New IntPrtToIWin32Window(Handle)
                ' Resetting the flag here means closing by the title bar or Escape counts as
                ' Cancel unless btOK_Click sets OK.
                _OutputFlag = DialogResult.Cancel.ToString
                Menu_ShowData()

            Catch ex As Exception

                MyPlugin.LogEvent(ex.Message, "Me_Shown")

            End Try

        End Sub

        Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

            Try

                ' Only an OK close saves the window position, stored relative to the Rhino main
                ' window for the constructor to restore.
                If (_OutputFlag = DialogResult.OK.ToString) Then

                    My.Settings.wf_Grading_Location = ScreenToForm(RhinoApp.MainWindowHandle(), MyBase.Location)

                End If

            Catch ex As Exception

                MyPlugin.LogEvent(ex.Message, "Me_FormClosing")

            End Try

        End Sub

        Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested

            RequestHelp()

        End Sub

        Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles MyBase.HelpButtonClicked

            ' Cancelling the event keeps the form from entering the standard help-cursor mode, so
            ' the title-bar help button opens the same help as F1.
            e.Cancel = True
            RequestHelp()

        End Sub

        Private Sub RequestHelp()

            ' Help is looked up from the plugin's last command together with this form's type.
            md_Plugin.OnHelp(MyPlugin.LastCommand, Me.GetType)

        End Sub

        '       -----------------------------------------------------------------

        Private Sub tcMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tcMain.SelectedIndexChanged

            ' Changing tabs resets the preview and drops the selection in all three lists, so no
            ' earlier selection carries over to the new tab.
            ClearPreview()

            lvIncrements.SelectedItems.Clear()
            lvSizes.SelectedItems.Clear()
            lvGroups.SelectedItems.Clear()

        End Sub


        '       -----------------------------------------------------------------

        Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click

            ' _OutputFlag holds a DialogResult name as a string, and Me_FormClosing compares it
            ' against DialogResult.OK.ToString.
            _OutputFlag = DialogResult.Cancel.ToString
            MyBase.Close()

        End Sub

        Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click

            _OutputFlag = DialogResult.OK.ToString
            MyBase.Close()

        End Sub

        '       -----------------------------------------------------------------

        Private Sub Menu_ShowData()

            Try

                ' The flag stays set while controls are filled and is cleared after the Try block,
                ' even if filling fails, just before Menu_CheckData runs.
                _IsUpdating = True

                'Dimensions

                DecimalTryParse(_Grading.Dimensions.Length, numDimensions_Length.Value)
                DecimalTryParse(_Grading.Dimensions.Width, numDimensions_Width.Value)
                DecimalTryParse(_Grading.Dimensions.Height, numDimensions_Height.Value)
                ' Reference and end size are written into boxes with a minimum of 1, and step and
                ' start into boxes bounded below by the tolerance.
                DecimalTryParse(_Grading.Range.Reference, numRange_ReferenceSize.Value)
                DecimalTryParse(_Grading.Range.Step, numRange_Step.Value)
                DecimalTryParse(_Grading.Range.Start, numRange_StartSize.Value)
                DecimalTryParse(_Grading.Range.End, numRange_EndSize.Value)

                'ENDDimensions

                'Increments

                lvIncrements.Groups.Clear()
                ' Groups are cleared together with items, so grouping from an earlier fill is not
                ' left behind.
                lvIncrements.Items.Clear()

                ' The library is loaded automatically only when no grading systems are held and
                ' LibraryPath parses to a folder that exists. A missing or unparsable path falls
                ' through and leaves the list empty.
                If (pGradingSystems Is Nothing) Then

                    Dim lDirectoryInfo As DirectoryInfo = Nothing

                    DirectoryInfoTryParse(_Grading.LibraryPath, lDirectoryInfo)
                    If (lDirectoryInfo IsNot Nothing AndAlso lDirectoryInfo.Exists) Then

                        ' The refresh button's click handler does the loading, and this method
                        ' returns at once instead of filling the lists itself.
                        tsIncrements_Refresh.PerformClick()
                        Return

                    End If

                End If

                If (pGradingSystems IsNot Nothing) Then

                    For i = 0 To pGradingSystems.Count - 1

                        ' GetListViewItem is overloaded for grading systems, sizes and groups; a
                        ' Nothing result is skipped, so the lists can hold fewer rows than the
                        ' source collections.
                        Dim lListViewItem As ListViewItem = GetListViewItem(pGradingSystems(i))
                        If (lListViewItem IsNot Nothing) Then lvIncrements.Items.Add(lListViewItem)

                    Next

                End If

                ' Toolstrip states are recomputed after each list is refilled, because the refill
                ' clears the items the buttons act on.
                tsIncrements_UpdateStates()

                'ENDIncrements

                'Sizes

                lvSizes.Items.Clear()

                ' Sizes are listed in collection order; the ascending sort set in the constructor
                ' then orders them by the first column.
                For i = 0 To _Grading.Sizes.Count - 1

                    Dim lListViewItem As ListViewItem = GetListViewItem(_Grading.Sizes(i))
                    If (lListViewItem IsNot Nothing) Then lvSizes.Items.Add(lListViewItem)

                Next

                tsSizes_UpdateStates()

                'ENDSizes

                Menu_ShowData_Groups()

            Catch ex As Exception

                MyPlugin.LogEvent(ex.Message, "Menu_ShowData")

            End Try

            ' Both lines sit after the Try block, so they run whether filling succeeded or was
            ' logged as a failure.
            _IsUpdating = False
            Menu_CheckData()

        End Sub

        ''' <summary>
        ''' Friend access lets other code in the assembly rebuild only the groups list without
        ''' refilling dimensions, increments or sizes.
        ''' </summary>
        Friend Sub Menu_ShowData_Groups()

            Try

                lvGroups.Items.Clear()

                For i = 0 To _Grading.Groups.Count - 1

                    Dim lListViewItem As ListViewItem = GetListViewItem(_Grading.Groups(i))
                    If (lListViewItem IsNot Nothing) Then lvGroups.Items.Add(lListViewItem)

                Next

                tsGroups_UpdateStates()

            Catch ex As Exception

                MyPlugin.LogEvent(ex.Message, "Menu_ShowData_Groups")

            End Try

        End Sub

    End Class
End Namespace
