' Runs a dialog that edits a screw-task tool group: the tool chosen from a screw device's tool
' list, a feed and spindle pair for each of five phases, and an ordered list of screw positions.
' The constructor works on new instances built from its arguments, fills the combos, numeric
' limits and captions, and leaves the loading of values to the Shown handler. Every edit funnels
' into Menu_CheckData, which writes the controls back into the working tool group, validates it
' and switches the OK button, while _IsUpdating keeps change handlers from re-entering during bulk
' updates. Screw positions are edited in a child wf_ScrewTask_ScrewPosition dialog; when that
' dialog reports a pick flag, this form stores the flag and the position and hides, and a later
' Shown event hands the position back and reopens the child. When the child closes with OK, the
' selected list entry is replaced or a new one is appended.
#Region "Imports"
Imports Rhino.Geometry
Imports [lib].net
#End Region

Namespace drabeTia
''' <summary>
''' Form state lives in the fields under "Menu functions"; the ToolGroup property exposes the
''' working copy that callers read after the dialog returns OK.
''' </summary>
Friend Class wf_ScrewTask_ToolGroup


#Region "Interface"
    ''' <summary>
    ''' The working tool group that Menu_CheckData overwrites on every edit. The setter swaps the
    ''' reference without copying it and without refreshing any control.
    ''' </summary>
    Friend Property ToolGroup As obj_ScrewTaskToolGroupItem
        Get
            ' Between validations this can lag behind the controls, because the values are only
            ' written back when Menu_CheckData runs.
            Return Me._ToolGroup
        End Get
        Set(value As obj_ScrewTaskToolGroupItem)
            Me._ToolGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the child dialog's pick flag ("Pick_Top", "Measure_Head" or "Measure_Thread") while
    ''' this form is hidden for a pick. Me_Shown clears it again.
    ''' </summary>
    Friend ReadOnly Property OutputFlag As String
        Get
            Return Me._OutputFlag
        End Get
    End Property

    ''' <summary>
    ''' The screw position carried through a pick round trip. Me_Shown expects an
    ''' obj_ScrewPositionItem here to hand back to the child dialog.
    ''' </summary>
    Friend ReadOnly Property InputObject As Object
        Get
            Return Me._InputObject
        End Get
    End Property

#Region "New"
    ''' <summary>
    ''' Null tool group or device arguments throw inside the Try, so they end in the log and a
    ''' message box rather than reaching the caller. The form is still created, with whatever
    ''' controls were filled before the failure.
    ''' </summary>
    Friend Sub New(ByVal ivToolGroup As obj_ScrewTaskToolGroupItem,
                       ByVal ivScrewDevice As obj_ScrewDeviceItem,
                       ByVal ivWorklane As Plane,
                       ByVal ivMenuPosition As System.Drawing.Point)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.SuspendLayout()  'Prevents flicker during position init
        ' Every step below depends on the copied device, so an early failure leaves the later
        ' combos and limits unset.
        Try

            If IsNothing(ivToolGroup) Then Throw New Exception($"Argument '{NameOf(ivToolGroup)}'=Nothing")
            If IsNothing(ivScrewDevice) Then Throw New Exception($"Argument '{NameOf(ivScrewDevice)}'=Nothing")

            ' The working copy and the kept copy are both new instances built from the argument,
            ' so edits made here go to these instances and not to the object the caller passed in.
            Me._ToolGroup = New obj_ScrewTaskToolGroupItem(ivToolGroup)
            Me._ToolGroup_Original = New obj_ScrewTaskToolGroupItem(ivToolGroup)
            Me._ScrewDevice = New obj_ScrewDeviceItem(ivScrewDevice)
            ' Rhino's Plane is a structure, so the work plane is stored by value and later passed
            ' to each child dialog.
            Me._WorkPlane = ivWorklane

            'Set the menu location
            If ivMenuPosition.IsEmpty Then
                ' An empty point, meaning both coordinates are zero, is read as "no position
                ' given", so the dialog centres on its parent.
                Me.StartPosition = FormStartPosition.CenterParent
            Else
                Me.StartPosition = FormStartPosition.Manual
                ' The requested point and the form size go to lib_Forms.FormToScreen, which
                ' returns the actual location.
                Me.Location = lib_Forms.FormToScreen(ivMenuPosition, Me.Size)
            End If

            ' Prepare additional elements
            '----------------------------

            Me.btOK.Text = MyPlugin.d.Get("OK")
            ' Captions come through MyPlugin.d.Get with the English text as the key; the same
            ' lookup translates screw, tool and feeder names below.
            Me.btCancel.Text = MyPlugin.d.Get("Cancel")

            ' Remember toolstripicon size from the form in designer
            Me._ToolStripIconSize = Me.pbToolStrip.Size

            ' Screw settings
            '---------------

            Me.tpSetup.Text = MyPlugin.d.Get("Setup")

            'Tool
            Me.gbTool.Text = MyPlugin.d.Get("Tool")

            'Screw name
            Me.lbTool_ScrewName.Text = MyPlugin.d.Get("Screw name")
            ' The screw-name combo gets one entry per device tool with no duplicate check, and
            ' each entry carries the tool item as its Tag. Menu_CheckData takes the selected tool
            ' only from this Tag.
            Me.cbTool_ScrewName.Items.Clear()
            For fx As Integer = 0 To Me._ScrewDevice.Tools.Count - 1 Step 1
                '2022-04-29:Translate the screw name e.g. m3, m4...
                Dim ivLocalizeString As New obj_LocalizeString(Me._ScrewDevice.Tools.Item(fx).ScrewName,
                                                               MyPlugin.d.Get(Me._ScrewDevice.Tools.Item(fx).ScrewName), Me._ScrewDevice.Tools.Item(fx))
                ' Each entry keeps the raw screw name as its key and the translated name for
                ' display.
                Me.cbTool_ScrewName.Items.Add(ivLocalizeString)
            Next
            'Tool
            Me.lbTool_Tool.Text = MyPlugin.d.Get("Tool")
            Me.cbTool_Tool.Items.Clear()
            ' The tool combo lists only distinct tool values. IndexOf below 0 means the value is
            ' not listed yet, so three tools sharing one tool value give a single entry. These
            ' entries carry no Tag.
            For fx As Integer = 0 To Me._ScrewDevice.Tools.Count - 1 Step 1
                If obj_LocalizeString.IndexOf(Me.cbTool_Tool,
                                              Me._ScrewDevice.Tools.Item(fx).Tool) < 0 Then
                    Dim ivLocalizeString As New obj_LocalizeString(Me._ScrewDevice.Tools.Item(fx).Tool,
                                                                   MyPlugin.d.Get(Me._ScrewDevice.Tools.Item(fx).Tool))
                    Me.cbTool_Tool.Items.Add(ivLocalizeString)
                End If
            Next
            'ScrewFeeder
            Me.lbTool_ScrewFeeder.Text = MyPlugin.d.Get("Screw feeder")
            Me.cbTool_ScrewFeeder.Items.Clear()
            ' The feeder combo is built the same way: one entry per distinct feeder value, in
            ' order of first appearance.
            For fx As Integer = 0 To Me._ScrewDevice.Tools.Count - 1 Step 1
                If obj_LocalizeString.IndexOf(Me.cbTool_ScrewFeeder,
                                              Me._ScrewDevice.Tools.Item(fx).ScrewFeeder) < 0 Then
                    Dim ivLocalizeString As New obj_LocalizeString(Me._ScrewDevice.Tools.Item(fx).ScrewFeeder,
                                                                   MyPlugin.d.Get(Me._ScrewDevice.Tools.Item(fx).ScrewFeeder))
                    Me.cbTool_ScrewFeeder.Items.Add(ivLocalizeString)
                End If
            Next

            'Speed
            Me.gbFeedsAndSpindle.Text = MyPlugin.d.Get("Feeds and spindle")
            ' The five phases (safe, approach, engage, thread, retract) each get a feed control
            ' and a spindle control.
            lbFeedsAndSpindle_Feed.Text = MyPlugin.d.Get("Feed")
            lbFeedsAndSpindle_Spindle.Text = MyPlugin.d.Get("Spindle")
            lbFeedsAndSpindle_Safe.Text = MyPlugin.d.Get("Safe (sf)")
            ' Every feed control shares the device's feed range and every spindle control shares
            ' its spindle range. The limits must be set before Menu_ShowData assigns values,
            ' because a value outside them throws.
            numFeedsAndSpindle_SafeFeed.Minimum = Me._ScrewDevice.Minimum.Feed
            numFeedsAndSpindle_SafeFeed.Maximum = Me._ScrewDevice.Maximum.Feed
            numFeedsAndSpindle_SafeSpindle.Minimum = Me._ScrewDevice.Minimum.Spindle
            numFeedsAndSpindle_SafeSpindle.Maximum = Me._ScrewDevice.Maximum.Spindle
            lbFeedsAndSpindle_Approach.Text = MyPlugin.d.Get("Approach (ap)")
            numFeedsAndSpindle_ApproachFeed.Minimum = Me._ScrewDevice.Minimum.Feed
            numFeedsAndSpindle_ApproachFeed.Maximum = Me._ScrewDevice.Maximum.Feed
            numFeedsAndSpindle_ApproachSpindle.Minimum = Me._ScrewDevice.Minimum.Spindle
            numFeedsAndSpindle_ApproachSpindle.Maximum = Me._ScrewDevice.Maximum.Spindle
            lbFeedsAndSpindle_Engage.Text = MyPlugin.d.Get("Engage (en)")
            numFeedsAndSpindle_EngageFeed.Minimum = Me._ScrewDevice.Minimum.Feed
            numFeedsAndSpindle_EngageFeed.Maximum = Me._ScrewDevice.Maximum.Feed
            numFeedsAndSpindle_EngageSpindle.Minimum = Me._ScrewDevice.Minimum.Spindle
            numFeedsAndSpindle_EngageSpindle.Maximum = Me._ScrewDevice.Maximum.Spindle
            lbFeedsAndSpindle_Thread.Text = MyPlugin.d.Get("Thread (th)")
            numFeedsAndSpindle_ThreadFeed.Minimum = Me._ScrewDevice.Minimum.Feed
            numFeedsAndSpindle_ThreadFeed.Maximum = Me._ScrewDevice.Maximum.Feed
            numFeedsAndSpindle_ThreadSpindle.Minimum = Me._ScrewDevice.Minimum.Spindle
            numFeedsAndSpindle_ThreadSpindle.Maximum = Me._ScrewDevice.Maximum.Spindle
            lbFeedsAndSpindle_Retract.Text = MyPlugin.d.Get("Retract (rt)")
            numFeedsAndSpindle_RetractFeed.Minimum = Me._ScrewDevice.Minimum.Feed
            numFeedsAndSpindle_RetractFeed.Maximum = Me._ScrewDevice.Maximum.Feed
            numFeedsAndSpindle_RetractSpindle.Minimum = Me._ScrewDevice.Minimum.Spindle
            numFeedsAndSpindle_RetractSpindle.Maximum = Me._ScrewDevice.Maximum.Spindle

            'Preview
            Me.tpScrewPositions.Text = MyPlugin.d.Get("Screw positions")

            'ToolStrip segment
            'ToolStrip Holes
            Me.tsScrewPositions.ImageScalingSize = Me._ToolStripIconSize
            ' Toolstrip icons are rendered at the size pbToolStrip had in the designer, which is
            ' the same size given to ImageScalingSize just above.
            Me.tsScrewPositions_Add.Text = MyPlugin.d.Get("Add")
            Me.tsScrewPositions_Add.Image = IconFactory.GetIcon(My.Resources.flatastic1_add_svg, NameOf(My.Resources.flatastic1_add_svg),
                                                              Me._ToolStripIconSize, IconFactory.eIconVariant.Dark)
            Me.tsScrewPositions_Edit.Text = MyPlugin.d.Get("Edit")
            Me.tsScrewPositions_Edit.Image = IconFactory.GetIcon(My.Resources.office1_edit_svg, NameOf(My.Resources.office1_edit_svg),
                                                               Me._ToolStripIconSize, IconFactory.eIconVariant.Dark)
            Me.tsScrewPositions_Delete.Text = MyPlugin.d.Get("Delete")
            Me.tsScrewPositions_Delete.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg),
                                                                 Me._ToolStripIconSize, IconFactory.eIconVariant.Dark)
            Me.tsScrewPositions_MoveUp.Text = MyPlugin.d.Get("Move up")
            Me.tsScrewPositions_MoveUp.Image = IconFactory.GetIcon(My.Resources.flatastic8_Navigate_up_svg, NameOf(My.Resources.flatastic8_Navigate_up_svg),
                                                                 Me._ToolStripIconSize, IconFactory.eIconVariant.Dark)
            Me.tsScrewPositions_MoveDown.Text = MyPlugin.d.Get("Move down")
            Me.tsScrewPositions_MoveDown.Image = IconFactory.GetIcon(My.Resources.flatastic8_Navigate_down_svg, NameOf(My.Resources.flatastic8_Navigate_down_svg),
                                                                   Me._ToolStripIconSize, IconFactory.eIconVariant.Dark)
            Me.chScrewPositions_Items.Text = MyPlugin.d.Get("Items")
            ' The column width is restored from user settings here and saved again in
            ' Me_FormClosing.
            Me.chScrewPositions_Items.Width = My.Settings.wf_ScrewTask_ToolGroup_chScrewPositions_Items_Width



        Catch ex As Exception
            ' The constructor logs the error and shows it with its stack trace, but does not
            ' rethrow.
            MyPlugin.LogEvent(ex.Message, ".ctor")
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try

        ' This sits outside the Try so that layout resumes even when initialisation failed.
        Me.ResumeLayout()

    End Sub

#End Region

#End Region

#Region "Events forms"
    ''' <summary>
    ''' Me_Shown takes one of three paths. With no flag it loads the data. With a flag and an open
    ''' child dialog it returns from a pick and reopens the child. With any other state it only
    ''' revalidates.
    ''' </summary>
    Private Sub Me_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

        Try
            ' Clears any result left over, so that showing the form again after a Hide does not
            ' start with a stale result.
            Me.DialogResult = DialogResult.None

            ' Wraps this form's handle for use as the owner window when lib_Forms.ShowPickDialog
            ' shows the child dialog.
            Me._Win32Handle = New lib_Forms.IntPrtToIWin32Window(Me.Handle)

            ' An empty or whitespace flag means no pick round trip is pending, so this is a normal
            ' first load.
            If String.IsNullOrWhiteSpace(Me._OutputFlag) Then
                'Normal startup sequence
                Me._InputObject = Nothing
                Me._OutputFlag = Nothing

                ' Menu_ShowData fills the controls and ends by calling Menu_CheckData itself.
                Me.Menu_ShowData()

            ElseIf Not IsNothing(Me._InputObject) AndAlso
                   Not IsNothing(Me._Dialog_ScrewDevice) Then


                'setting the value back after returning
                'from a successful pick from another form
                If TypeOf Me._InputObject Is obj_ScrewPositionItem Then
                    ' The position kept in ScrewPosition_Deactivate goes back into the still-open
                    ' child dialog, which then shows the result of the pick.
                    Dim InputX As obj_ScrewPositionItem = CType(Me._InputObject, obj_ScrewPositionItem)
                    Me._Dialog_ScrewDevice.ScrewPosition = InputX
                End If

                'Clear values
                Me._InputObject = Nothing
                ' Both values are cleared before the child is reopened, so a later Shown without a
                ' new flag takes the normal path.
                Me._OutputFlag = Nothing

                ' The same Deactivate callback is passed again, so a further pick from the child
                ' repeats the round trip.
                lib_Forms.ShowPickDialog(Me._Dialog_ScrewDevice, Me, Me._Win32Handle, AddressOf Me.ScrewPosition_Deactivate)
            Else
                'Clear values
                Me._InputObject = Nothing
                Me._OutputFlag = Nothing

                ' This path is taken when a flag is set but the object or the child dialog is
                ' missing; nothing is reopened and the form only revalidates.
                Me.Menu_CheckData()

            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Me_Shown))

        End Try

    End Sub

    ''' <summary>
    ''' Runs on both OK and Cancel, so a resized column width is kept in either case.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try

            My.Settings.wf_ScrewTask_ToolGroup_chScrewPositions_Items_Width = Me.chScrewPositions_Items.Width
            ' My.Settings.Save writes the settings to the user's settings store immediately
            ' instead of waiting for the application to exit.
            My.Settings.Save()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Me_FormClosing))
        End Try

    End Sub

    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        Me.RequestHelp()
    End Sub

    Private Sub Me_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        ' Cancelling stops the form's default help-button handling, and the plugin's help is shown
        ' instead.
        e.Cancel = True
        Me.RequestHelp()
    End Sub

    ''' <summary>
    ''' Both help entry points end here, passing the last plugin command and this form's type to
    ''' md_Plugin.OnHelp.
    ''' </summary>
    Private Sub RequestHelp()

        'Provide some help... 
        md_Plugin.OnHelp(MyPlugin.LastCommand, Me.GetType())

    End Sub

    ''' <summary>
    ''' The working tool group already holds every edit written so far, so only DialogResult tells
    ''' the caller to discard it.
    ''' </summary>
    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        '****************************************************************
        'Cancel menu
        '****************************************************************
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' The final Menu_CheckData also writes the last control values into the tool group before the
    ''' form closes with OK.
    ''' </summary>
    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        '****************************************************************
        'OK menu
        '****************************************************************
        If Me.Menu_CheckData() = True Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

#End Region


#Region "Menu functions"
    'Variables
    Private _ToolGroup As obj_ScrewTaskToolGroupItem
    ''' <summary>
    ''' A second instance built from the constructor argument, kept apart from the edited copy.
    ''' </summary>
    Private _ToolGroup_Original As obj_ScrewTaskToolGroupItem
    ''' <summary>
    ''' Nothing or whitespace means no pick is pending; ScrewPosition_Deactivate sets it and
    ''' Me_Shown clears it.
    ''' </summary>
    Private _OutputFlag As String = Nothing
    Private _InputObject As Object
    Private _ScrewDevice As obj_ScrewDeviceItem
    ''' <summary>
    ''' The open child dialog, or Nothing. ScrewPosition_Edit creates it and
    ''' ScrewPosition_FormClosed disposes it and resets it to Nothing.
    ''' </summary>
    Private _Dialog_ScrewDevice As wf_ScrewTask_ScrewPosition
    Private _WorkPlane As Plane
    Private _Win32Handle As lib_Forms.IntPrtToIWin32Window
    Private _ToolStripIconSize As Size
    ''' <summary>
    ''' Starts True so that change events raised while the constructor fills the controls do not run
    ''' Menu_CheckData before Menu_ShowData has loaded the data.
    ''' </summary>
    Private _IsUpdating As Boolean = True


    ''' <summary>
    ''' Stored names that are not found in a combo fall back to index 0. The combos must therefore
    ''' not be empty, or the rest of the loading is skipped. The numeric values must lie within the
    ''' device limits, or setting Value throws and skips the remaining values; the position list
    ''' still loads.
    ''' </summary>
    Private Sub Menu_ShowData()

        Try
            ' Suppresses the change handlers while the combo indices and numeric values are
            ' assigned.
            Me._IsUpdating = True

            'Screw name
            Dim ivToolIndex As Integer
            ' Setting SelectedIndex raises ComboBox_Tool_SelectedIndexChanged, but that handler
            ' returns early while _IsUpdating is set. The tool and feeder combos therefore show
            ' the stored group's own values rather than the selected tool's values.
            ivToolIndex = obj_LocalizeString.IndexOf(Me.cbTool_ScrewName, Me._ToolGroup.Tool.ScrewName)
            If ivToolIndex < 0 Then ivToolIndex = 0
            Me.cbTool_ScrewName.SelectedIndex = ivToolIndex
            'Tool
            ivToolIndex = obj_LocalizeString.IndexOf(Me.cbTool_Tool, Me._ToolGroup.Tool.Tool)
            If ivToolIndex < 0 Then ivToolIndex = 0
            Me.cbTool_Tool.SelectedIndex = ivToolIndex
            'Screw feeder
            ivToolIndex = obj_LocalizeString.IndexOf(Me.cbTool_ScrewFeeder, Me._ToolGroup.Tool.ScrewFeeder)
            If ivToolIndex < 0 Then ivToolIndex = 0
            Me.cbTool_ScrewFeeder.SelectedIndex = ivToolIndex
            'Speed
            Try
                ' The inner Try stops an out-of-range value from blocking the position list.
                ' Values after the failing one keep their previous control value.
                Me.numFeedsAndSpindle_SafeFeed.Value = (Me._ToolGroup.Safe.Feed)
                Me.numFeedsAndSpindle_SafeSpindle.Value = (Me._ToolGroup.Safe.Spindle)
                Me.numFeedsAndSpindle_ApproachFeed.Value = (Me._ToolGroup.Approach.Feed)
                Me.numFeedsAndSpindle_ApproachSpindle.Value = (Me._ToolGroup.Approach.Spindle)
                Me.numFeedsAndSpindle_EngageFeed.Value = (Me._ToolGroup.Engage.Feed)
                Me.numFeedsAndSpindle_EngageSpindle.Value = (Me._ToolGroup.Engage.Spindle)
                Me.numFeedsAndSpindle_ThreadFeed.Value = (Me._ToolGroup.Thread.Feed)
                Me.numFeedsAndSpindle_ThreadSpindle.Value = (Me._ToolGroup.Thread.Spindle)
                Me.numFeedsAndSpindle_RetractFeed.Value = (Me._ToolGroup.Retract.Feed)
                Me.numFeedsAndSpindle_RetractSpindle.Value = (Me._ToolGroup.Retract.Spindle)
            Catch ex As Exception
                MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))
            End Try

            'Screw Positions
            For fx As Integer = 0 To Me._ToolGroup.ScrewPositions.Count - 1 Step 1
                Dim ivLvItem As New ListViewItem(Me._ToolGroup.ScrewPositions.Item(fx).Name)
                ivLvItem.Tag = Me._ToolGroup.ScrewPositions.Item(fx)
                Me.lvScrewPositions.Items.Add(ivLvItem)
            Next
            ' No entry is selected right after loading, so only Add is enabled at this point.
            Me.tsScrewPositions_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))

        End Try
        ' This is reset outside the Try so that a failed load does not leave every handler muted.
        Me._IsUpdating = False

        ' The first check copies the loaded control state back into the tool group and sets
        ' whether OK is enabled.
        Me.Menu_CheckData()

    End Sub

    ''' <summary>
    ''' Returns False without touching anything while an update is running, so nested calls from
    ''' ValueChanged or SelectedIndexChanged during a load or another check are skipped and leave
    ''' btOK as it is.
    ''' </summary>
    Private Function Menu_CheckData() As Boolean
        If Me._IsUpdating Then Return False

        Dim iError As Integer = 0

        Try
            Me._IsUpdating = True

            ' The tool comes only from the screw-name entry's Tag; the tool and feeder combos are
            ' never read here. With no selection the cast of Nothing fails, so the error is
            ' counted and OK stays disabled.
            Dim tool As obj_ScrewDeviceToolItem = CType(CType(Me.cbTool_ScrewName.SelectedItem, obj_LocalizeString).Tag, obj_ScrewDeviceToolItem)
            Me._ToolGroup.Tool = tool

            ' CInt rounds a Decimal to the nearest whole number, with halves going to the even
            ' neighbour: 12.5 becomes 12 and 13.5 becomes 14.
            Me._ToolGroup.Safe = New obj_FeedSpindle(CInt(Me.numFeedsAndSpindle_SafeFeed.Value),
                                                     CInt(Me.numFeedsAndSpindle_SafeSpindle.Value))
            Me._ToolGroup.Approach = New obj_FeedSpindle(CInt(Me.numFeedsAndSpindle_ApproachFeed.Value),
                                                         CInt(Me.numFeedsAndSpindle_ApproachSpindle.Value))
            Me._ToolGroup.Engage = New obj_FeedSpindle(CInt(Me.numFeedsAndSpindle_EngageFeed.Value),
                                                       CInt(Me.numFeedsAndSpindle_EngageSpindle.Value))
            Me._ToolGroup.Thread = New obj_FeedSpindle(CInt(Me.numFeedsAndSpindle_ThreadFeed.Value),
                                                       CInt(Me.numFeedsAndSpindle_ThreadSpindle.Value))
            Me._ToolGroup.Retract = New obj_FeedSpindle(CInt(Me.numFeedsAndSpindle_RetractFeed.Value),
                                                        CInt(Me.numFeedsAndSpindle_RetractSpindle.Value))

            ' Clearing and re-adding from the list makes deletes, moves and drag reorders show up
            ' in the group's order.
            Me._ToolGroup.ScrewPositions.Clear()
            For fx As Integer = 0 To Me.lvScrewPositions.Items.Count - 1 Step 1
                Dim ivItem As obj_ScrewPositionItem = CType(Me.lvScrewPositions.Items(fx).Tag, obj_ScrewPositionItem)
                Me._ToolGroup.ScrewPositions.Add(ivItem)
            Next

            ' The title shows the selected tool's screw name through a localized format string.
            Me.Text = String.Format(MyPlugin.d.Get("Tool group [{0}]"), Me._ToolGroup.Tool.ScrewName)

            ' IsValid is given the plugin's millimetre tolerance, and a False result counts as one
            ' error.
            If Me._ToolGroup.IsValid(MyPlugin.ToleranceMillimeters) = False Then
                iError += 1
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Menu_CheckData))
            iError += 1
        End Try
        Me._IsUpdating = False

        'Enables or disables the OK button 
        Me.btOK.Enabled = (iError = 0)

        ' The OK button state and the return value both come from the same error count, so OK is
        ' enabled exactly when this check passed.
        Return (iError = 0)
    End Function


#Region "Screw positions"
    ''' <summary>
    ''' Toolbar states follow the selection. Edit needs exactly one entry and Delete needs at least
    ''' one. Move needs one entry that is not already at the edge: with 3 entries and index 2
    ''' selected, Move up is enabled and Move down is not, because 2 &lt; 2 is false.
    ''' </summary>
    Private Sub tsScrewPositions_UpdateStates()
        Try

            Me.tsScrewPositions_Add.Enabled = True
            Me.tsScrewPositions_Edit.Enabled = (Me.lvScrewPositions.SelectedItems.Count = 1)
            Me.tsScrewPositions_Delete.Enabled = (Me.lvScrewPositions.SelectedItems.Count >= 1)
            Me.tsScrewPositions_MoveUp.Enabled = (Me.lvScrewPositions.SelectedItems.Count = 1 _
                                                  AndAlso Me.lvScrewPositions.SelectedItems(0).Index > 0)
            Me.tsScrewPositions_MoveDown.Enabled = (Me.lvScrewPositions.SelectedItems.Count = 1 _
                                                  AndAlso Me.lvScrewPositions.SelectedItems(0).Index < Me.lvScrewPositions.Items.Count - 1)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsScrewPositions_UpdateStates))

        End Try

    End Sub

    ''' <summary>
    ''' Picking a screw name moves the tool and feeder combos to the values of that tool, falling
    ''' back to the first entry when a value is not listed, and then revalidates.
    ''' </summary>
    Private Sub ComboBox_Tool_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbTool_ScrewName.SelectedIndexChanged
        Try
            If Me._IsUpdating Then Exit Sub

            ' SelectedItem is typed as Object, so .Tag here is resolved at run time against
            ' obj_LocalizeString.
            Dim ivTool As obj_ScrewDeviceToolItem = Me.cbTool_ScrewName.SelectedItem.Tag

            'quicksel dependencies
            'Tool
            Dim ivToolIndex As Integer
            ivToolIndex = obj_LocalizeString.IndexOf(Me.cbTool_Tool, ivTool.Tool)
            If ivToolIndex < 0 Then ivToolIndex = 0
            Me.cbTool_Tool.SelectedIndex = ivToolIndex

            ivToolIndex = obj_LocalizeString.IndexOf(Me.cbTool_ScrewFeeder, ivTool.ScrewFeeder)
            If ivToolIndex < 0 Then ivToolIndex = 0
            Me.cbTool_ScrewFeeder.SelectedIndex = ivToolIndex

            ' This call writes the new tool into the tool group and updates the title.
            Me.Menu_CheckData()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(ComboBox_Tool_SelectedIndexChanged))

        End Try
    End Sub

    ''' <summary>
    ''' Each of the ten numeric controls revalidates on change, so the tool group always reflects
    ''' the current value once loading is done.
    ''' </summary>
    Private Sub Numeric_Feeds_ValueChanged(sender As Object, e As EventArgs) Handles numFeedsAndSpindle_SafeFeed.ValueChanged,
                                                                                 numFeedsAndSpindle_SafeSpindle.ValueChanged,
                                                                                 numFeedsAndSpindle_EngageFeed.ValueChanged,
                                                                                 numFeedsAndSpindle_EngageSpindle.ValueChanged,
                                                                                 numFeedsAndSpindle_RetractFeed.ValueChanged,
                                                                                 numFeedsAndSpindle_RetractSpindle.ValueChanged,
                                                                                 numFeedsAndSpindle_ApproachFeed.ValueChanged,
                                                                                 numFeedsAndSpindle_ApproachSpindle.ValueChanged,
                                                                                 numFeedsAndSpindle_ThreadFeed.ValueChanged,
                                                                                 numFeedsAndSpindle_ThreadSpindle.ValueChanged
        ' During Menu_ShowData this call returns early because _IsUpdating is set.
        Menu_CheckData()
    End Sub

    Private Sub Numeric_Feeds_GotFocus(sender As Object, e As EventArgs) Handles numFeedsAndSpindle_SafeFeed.GotFocus,
                                                                                 numFeedsAndSpindle_SafeSpindle.GotFocus,
                                                                                 numFeedsAndSpindle_EngageFeed.GotFocus,
                                                                                 numFeedsAndSpindle_EngageSpindle.GotFocus,
                                                                                 numFeedsAndSpindle_RetractFeed.GotFocus,
                                                                                 numFeedsAndSpindle_RetractSpindle.GotFocus,
                                                                                 numFeedsAndSpindle_ApproachFeed.GotFocus,
                                                                                 numFeedsAndSpindle_ApproachSpindle.GotFocus,
                                                                                 numFeedsAndSpindle_ThreadFeed.GotFocus,
                                                                                 numFeedsAndSpindle_ThreadSpindle.GotFocus
        Try
            ' Selecting the control and then its whole text means typing replaces the value
            ' instead of inserting into it.
            With CType(sender, NumericUpDown)
                .Select()
                .Select(0, .Text.Length)
            End With
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Numeric_Feeds_GotFocus))
        End Try
    End Sub


    Private Sub lvScrewPositions_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) _
                                           Handles lvScrewPositions.DragEnter

        ' Any drag entering the list is offered a Move effect; lib_Forms.DragDrop_DragOver then
        ' handles it while the drag is over the list.
        e.Effect = DragDropEffects.Move
    End Sub

    Private Sub lvScrewPositions_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) _
                                          Handles lvScrewPositions.DragDrop

        ' lib_Forms.DragDrop_DragDrop performs the reorder in the list; Menu_CheckData then
        ' rebuilds ScrewPositions in the new order.
        lib_Forms.DragDrop_DragDrop(sender, e)
        Me.Menu_CheckData()
    End Sub

    Private Sub lvScrewPositions_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) _
                                          Handles lvScrewPositions.DragOver

        lib_Forms.DragDrop_DragOver(CType(sender, ListView), e)
    End Sub

    Private Sub lvScrewPositions_ItemDrag(sender As Object, e As System.Windows.Forms.ItemDragEventArgs) _
                                          Handles lvScrewPositions.ItemDrag

        ' The dragged ListView item itself is the drag payload.
        Me.DoDragDrop(e.Item, DragDropEffects.Move)
    End Sub

    Private Sub lvScrewPositions_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) _
                                         Handles lvScrewPositions.KeyDown
        Try
            ' Insert, F2 and Delete act like the toolbar buttons, so the same Enabled checks in
            ' the click handlers apply.
            If e.KeyCode = Keys.Insert Then
                Me.tsScrewPositions_Add.PerformClick()

            ElseIf e.KeyCode = Keys.F2 Then
                Me.tsScrewPositions_Edit.PerformClick()

            ElseIf e.KeyCode = Keys.Delete Then
                Me.tsScrewPositions_Delete.PerformClick()

            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvScrewPositions_KeyDown))

        End Try

    End Sub


    Private Sub lvScrewPositions_DoubleClick(sender As Object, e As EventArgs) Handles lvScrewPositions.DoubleClick
        ' A double-click edits through the Edit button's handler, which ignores it unless exactly
        ' one entry is selected.
        Me.tsScrewPositions_Edit.PerformClick()
    End Sub

    ''' <summary>
    ''' Skipped while _IsUpdating is set, so list changes made during a load or check do not redraw
    ''' the viewport.
    ''' </summary>
    Private Sub lvScrewPositions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvScrewPositions.SelectedIndexChanged
        Try
            If Me._IsUpdating Then Exit Sub

            'Draw selected item
            MyPlugin.Display.OnCmdDrawObjs.Clear()
            If Me.lvScrewPositions.SelectedItems.Count = 1 Then
                ' Only a single selected entry is drawn, using the display objects its position
                ' item returns; a Nothing result draws nothing.
                Dim ivList As List(Of obj_DisplayObjectItem) = CType(Me.lvScrewPositions.SelectedItems(0).Tag, obj_ScrewPositionItem).GetDisplayObject()
                If Not IsNothing(ivList) Then
                    MyPlugin.Display.OnCmdDrawObjs.AddRange(ivList)
                End If
            End If
            ' The active Rhino document is redrawn so the change appears immediately.
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
            Me.tsScrewPositions_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvScrewPositions_SelectedIndexChanged))
        End Try

    End Sub

    Private Sub tsScrewPositions_Add_Click(sender As Object, e As EventArgs) Handles tsScrewPositions_Add.Click
        '****************************************************************
        'Add item
        '****************************************************************
        Try
            If Not Me.tsScrewPositions_Add.Enabled Then Exit Sub

            ' The selection is cleared so that ScrewPosition_FormClosed appends a new entry
            ' instead of replacing the selected one.
            Me.lvScrewPositions.SelectedItems.Clear()
            ' The new position's dialog opens at the current mouse position.
            Me.ScrewPosition_Add(System.Windows.Forms.Cursor.Position)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsScrewPositions_Add_Click))

        End Try

    End Sub

    Private Sub tsScrewPositions_Edit_Click(sender As Object, e As EventArgs) Handles tsScrewPositions_Edit.Click
        '****************************************************************
        ' Edit position
        '****************************************************************
        Try
            If Not Me.tsScrewPositions_Edit.Enabled Then Exit Sub

            If Me.lvScrewPositions.SelectedItems.Count = 1 Then
                ' The dialog receives the tagged object itself; on OK, ScrewPosition_FormClosed
                ' swaps the Tag for a new instance built from the dialog's result.
                Dim ivPos As obj_ScrewPositionItem = CType(Me.lvScrewPositions.SelectedItems(0).Tag, obj_ScrewPositionItem)
                'Shows the form where the (cursor / 1.5 lines) is positioned
                Dim SuggestedMenuLocation As System.Drawing.Point = New System.Drawing.Point With {
                        .X = System.Windows.Forms.Cursor.Position.X,
                        .Y = CInt(System.Windows.Forms.Cursor.Position.Y + Me.lvScrewPositions.Font.Height * 1.5)}
                ' The dialog opens 1.5 text lines below the cursor. With a font height of 16 and
                ' the cursor at Y 400, Y becomes CInt(400 + 24) = 424.
                Me.ScrewPosition_Edit(ivPos, SuggestedMenuLocation)
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsScrewPositions_Edit_Click))

        End Try

    End Sub

    Private Sub tsScrewPositions_Delete_Click(sender As Object, e As EventArgs) _
                                              Handles tsScrewPositions_Delete.Click
        '****************************************************************
        'Delete selected items
        '****************************************************************
        Try
            If Not Me.tsScrewPositions_Delete.Enabled Then Exit Sub

            If Me.lvScrewPositions.SelectedItems.Count > 0 Then
                ' lib_Forms.ListView_ItemDelete removes the entries from the list; Menu_CheckData
                ' then drops them from the tool group.
                lib_Forms.ListView_ItemDelete(Me.lvScrewPositions)
                Me.Menu_CheckData()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsScrewPositions_Delete_Click))

        End Try

    End Sub

    Private Sub tsScrewPositions_MoveUp_Click(sender As Object, e As EventArgs) _
                                              Handles tsScrewPositions_MoveUp.Click
        '****************************************************************
        'User chose to move the selected items up
        '****************************************************************
        Try
            If Not Me.tsScrewPositions_MoveUp.Enabled Then Exit Sub

            If Me.lvScrewPositions.SelectedItems.Count > 0 Then
                ' Only the first selected entry's index is checked before
                ' lib_Forms.ListView_ItemMoveUp runs.
                If Me.lvScrewPositions.SelectedItems(0).Index > 0 Then
                    lib_Forms.ListView_ItemMoveUp(Me.lvScrewPositions)
                    Me.Menu_CheckData()
                End If
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsScrewPositions_MoveUp_Click))

        End Try

    End Sub

    Private Sub tsScrewPositions_MoveDown_Click(sender As Object, e As EventArgs) _
                                               Handles tsScrewPositions_MoveDown.Click
        '****************************************************************
        'User chose to move the selected items down
        '****************************************************************
        Try
            If Not Me.tsScrewPositions_MoveDown.Enabled Then Exit Sub

            If Me.lvScrewPositions.SelectedItems.Count > 0 Then
                ' Moving down is refused when the first selected entry is already the last row.
                If Me.lvScrewPositions.SelectedItems(0).Index < Me.lvScrewPositions.Items.Count - 1 Then
                    lib_Forms.ListView_ItemMoveDown(Me.lvScrewPositions)
                    Me.Menu_CheckData()
                End If
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsScrewPositions_MoveDown_Click))

        End Try

    End Sub

    Private Sub ScrewPosition_Edit(ByVal ivItem As obj_ScrewPositionItem,
                                   ByVal ivMenuPosition As Drawing.Point)
        Try
            ' A child dialog is created only when none exists. If one is still open, it is reused
            ' with its current position and ivItem is not used.
            If IsNothing(Me._Dialog_ScrewDevice) Then
                Me._Dialog_ScrewDevice = New wf_ScrewTask_ScrewPosition(ivItem, Me._WorkPlane, ivMenuPosition)
            End If

            ' FormClosed commits or discards the result, and Deactivate detects a pick request.
            AddHandler Me._Dialog_ScrewDevice.FormClosed, AddressOf Me.ScrewPosition_FormClosed
            AddHandler Me._Dialog_ScrewDevice.Deactivate, AddressOf Me.ScrewPosition_Deactivate

            ' ScrewPosition_Deactivate is passed to lib_Forms.ShowPickDialog as well as attached
            ' as a Deactivate handler.
            lib_Forms.ShowPickDialog(Me._Dialog_ScrewDevice, Me, Me._Win32Handle, AddressOf Me.ScrewPosition_Deactivate)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(ScrewPosition_Edit))

        End Try

    End Sub

    Private Sub ScrewPosition_Add(ByVal ivMenuPosition As Drawing.Point)
        ' The new position's name is the localized prefix followed by the count plus one, so with
        ' three stored positions it is "item #4". The count is the one written at the last
        ' Menu_CheckData.
        Dim ivPos As New obj_ScrewPositionItem(True)
        ivPos.Name = MyPlugin.d.Get("item #") & (Me._ToolGroup.ScrewPositions.Count + 1)
        Me.ScrewPosition_Edit(ivPos, ivMenuPosition)

    End Sub

    ''' <summary>
    ''' When the child dialog deactivates with one of the three pick flags, the flag and the child's
    ''' current position are stored and this form hides, and Me_Shown resumes later. Any other flag
    ''' leaves everything as it is.
    ''' </summary>
    Private Sub ScrewPosition_Deactivate(sender As Object, e As EventArgs)
        Try
            If Me._Dialog_ScrewDevice.OutputFlag = "Pick_Top" Then
                'ret from Dialog_ScrewDevice back to MyForm
                Me._OutputFlag = "Pick_Top"
                Me._InputObject = Me._Dialog_ScrewDevice.ScrewPosition
                ' Hiding keeps the child dialog and all fields alive for the return trip through
                ' Me_Shown.
                Me.Hide()

            ElseIf Me._Dialog_ScrewDevice.OutputFlag = "Measure_Head" Then

                'ret from Dialog 2
                Me._OutputFlag = "Measure_Head"
                Me._InputObject = Me._Dialog_ScrewDevice.ScrewPosition
                Me.Hide()

            ElseIf Me._Dialog_ScrewDevice.OutputFlag = "Measure_Thread" Then

                'ret from Dialog 3
                Me._OutputFlag = "Measure_Thread"
                Me._InputObject = Me._Dialog_ScrewDevice.ScrewPosition
                Me.Hide()

            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(ScrewPosition_Deactivate))

        End Try

    End Sub

    ''' <summary>
    ''' Closing with OK replaces the first selected entry or, when nothing is selected, appends a
    ''' new one. Either way the list stores a new instance built from the dialog's position, not the
    ''' dialog's own object.
    ''' </summary>
    Private Sub ScrewPosition_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            'called when form was shown by show.dialog
            If Me._Dialog_ScrewDevice.DialogResult = System.Windows.Forms.DialogResult.OK Then
                If Me.lvScrewPositions.SelectedItems.Count > 0 Then
                    Dim ivNewItem As New obj_ScrewPositionItem(Me._Dialog_ScrewDevice.ScrewPosition)
                    ' The entry's text follows the position's possibly renamed name.
                    Me.lvScrewPositions.SelectedItems(0).Text = Me._Dialog_ScrewDevice.ScrewPosition.Name
                    Me.lvScrewPositions.SelectedItems(0).Tag = ivNewItem
                    Me.lvScrewPositions.SelectedItems(0).EnsureVisible()
                    Me.lvScrewPositions.SelectedItems(0).Selected = True
                Else
                    Dim ivLvItem As New ListViewItem(Me._Dialog_ScrewDevice.ScrewPosition.Name)
                    Dim ivNewItem As New obj_ScrewPositionItem(Me._Dialog_ScrewDevice.ScrewPosition)
                    ivLvItem.Tag = ivNewItem
                    ' The new entry is scrolled into view and selected, which also draws it
                    ' through lvScrewPositions_SelectedIndexChanged.
                    Me.lvScrewPositions.Items.Add(ivLvItem)
                    ivLvItem.EnsureVisible()
                    ivLvItem.Selected = True
                End If

                ' Revalidation copies the changed list into the tool group.
                Me.Menu_CheckData()
            End If

            ' The child dialog is disposed and the reference cleared whatever its result, so the
            ' next edit creates a new dialog for the chosen item.
            Me._Dialog_ScrewDevice.Dispose()
            Me._Dialog_ScrewDevice = Nothing

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(ScrewPosition_FormClosed))

        End Try
        ' Focus goes back to the list even when closing failed, so keyboard commands keep working.
        Me.lvScrewPositions.Focus()

    End Sub

#End Region


#End Region


End Class
End Namespace
