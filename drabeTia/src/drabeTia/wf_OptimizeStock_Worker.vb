' Dialog that orients a prepared part inside each checked stock in parallel, then lets the user
' pick one finished result. The constructor copies the optimization settings and restores the
' window and list view layout from settings. On Shown, Menu_ShowData lists one row per checked
' stock and starts bkWorker. DoWork prepares the shared part data once, starts one task per stock
' and waits for the tasks in order; progress reports go through _ProgressQueue, which the
' TaskManager timer drains about once per second, and each finished task replaces its row's Guid
' tag with its result. Selecting exactly one finished row draws that stock in the Rhino viewport
' and stores OrientationResult, which is the only condition for enabling OK.
Imports System.ComponentModel
Imports System.Text
Imports System.Threading

Imports Rhino.Display
Imports Rhino.Geometry

Imports [lib].net

Namespace drabeTia
''' <summary>
''' Row tags carry the row's state: a Guid while the stock is pending or running, and an
''' obj_OptimizeStockResultList once it is finished. Every update and selection handler branches on
''' this tag type.
''' </summary>
Friend Class wf_OptimizeStock_Worker
    ''' <summary>
    ''' Set only in lvStocks_SelectedIndexChanged, as a copy of the single selected finished result
    ''' whose stock geometry could be oriented. While it is Nothing, OK stays disabled.
    ''' </summary>
    Private _OrientationResult As obj_OptimizeStockResultList
    Friend ReadOnly Property OrientationResult As obj_OptimizeStockResultList
        Get
            Return _OrientationResult
        End Get
    End Property
    ''' <summary>
    ''' Holds the caller's list itself, not a copy, and is only read here: rows and tasks look up
    ''' checked stocks in it with IndexOf.
    ''' </summary>
    Private _Stocks As obj_StockList
    Friend ReadOnly Property Stocks As obj_StockList
        Get
            Return _Stocks
        End Get
    End Property
    ''' <summary>
    ''' Private copy made in the constructor, so the caller's object is not changed. Its
    ''' CheckedStocks decide which rows and tasks exist.
    ''' </summary>
    Private _OptimizeStock As obj_OptimizeStock
    Friend ReadOnly Property OptimizeStock As obj_OptimizeStock
        Get
            Return _OptimizeStock
        End Get
    End Property
    ''' <summary>
    ''' Runs TaskManager on a thread pool thread every 1000 ms while bkWorker works. It is created
    ''' in DoWork and released on completion or on closing, whichever comes first.
    ''' </summary>
    Private _TaskManagerTimer As Timers.Timer
    ''' <summary>
    ''' Holds at most one pending progress report per stock Id, because String_AsyncReport replaces
    ''' older ones. Progress callbacks and DoWork write it and TaskManager drains it, so every
    ''' access is made under _ProgressLocker.
    ''' </summary>
    Private _ProgressQueue As New List(Of obj_String_AsyncReport_Info)
    Private _ProgressLocker As New Object
    ''' <summary>
    ''' One width per column. The constructor pads it to at least Columns.Count entries, which
    ''' lvStocks_ColumnWidthChanged relies on when it indexes by column.
    ''' </summary>
    Private _lvStocks_ColumnsWidth As List(Of Integer)
    ''' <summary>
    ''' Column name, not index, so it is resolved with IndexOfKey; an unknown name gives -1 and no
    ''' sort is done.
    ''' </summary>
    Private _lvStocks_SortColumn As String
    Private _lvStocks_SortOrder As SortOrder = SortOrder.None
    ''' <summary>
    ''' Passed to every OrientStock call and checked by DoWork before each wait; FormClosing cancels
    ''' it.
    ''' </summary>
    Private _CancellationToken As CancellationTokenSource
    ''' <summary>
    ''' Feedback colour material used to draw the selected stock in the viewport.
    ''' </summary>
    Private _DefaultMaterial As New DisplayMaterial
    Private _ListViewIconSize As Size
    ''' <summary>
    ''' Nothing here means Date.MinValue, so tWorker_Tick shows no elapsed time until DoWork sets
    ''' the start.
    ''' </summary>
    Private _WorkStart As Date = Nothing
    ''' <summary>
    ''' Starts True so that width changes during construction and selection events raised while rows
    ''' are filled neither persist widths, clear the display nor run Menu_CheckData. Menu_ShowData
    ''' sets it to False.
    ''' </summary>
    Private _IsUpdating As Boolean = True
    ''' <summary>
    ''' The null-argument exceptions thrown below are caught, logged and shown in a message box, so
    ''' the form is still created with whatever setup ran before the failure.
    ''' </summary>
    Friend Sub New(ByVal ivOptimizeStock As obj_OptimizeStock,
                   ByRef iovStocks As obj_StockList)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.SuspendLayout()

        Try
            If ivOptimizeStock Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivOptimizeStock)))
            If iovStocks Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(iovStocks)))

            _OptimizeStock = New obj_OptimizeStock(ivOptimizeStock)
            _Stocks = iovStocks

            _CancellationToken = New CancellationTokenSource

            _DefaultMaterial = New DisplayMaterial(Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor)
            ' A transparency of 1/3 makes the drawn stock partly see-through.
            _DefaultMaterial.Transparency = 1 / 3

            '-----------------------------------------------------------------------------------------------------
            ' FORM
            Me.Size = My.Settings.wf_OptimizeStock_Worker_Size
            ' The location is kept relative to Rhino's main window in settings and converted back
            ' to screen coordinates here. FormClosing stores it with the inverse conversion.
            Me.Location = lib_Forms.FormToScreen(Rhino.RhinoApp.MainWindowHandle, My.Settings.wf_OptimizeStock_Worker_Location, Me.Size)
            Me.Text = $"{MyPlugin.d.Get("Optimize stock")} ({MyPlugin.d.Get("worker")})"

            '-----------------------------------------------------------------------------------------------------
            ' MAIN MENU
            btOK.Text = MyPlugin.d.Get("OK")
            btCancel.Text = MyPlugin.d.Get("Cancel")

            '-----------------------------------------------------------------------------------------------------
            ' LISTVIEW STOCKS
            _ListViewIconSize = pbListView.Size

            ' Setup columns
            chStocks_Name.Text = MyPlugin.d.Get("Name")
            chStocks_Result.Text = MyPlugin.d.Get("Result")
            chStocks_Usage.Text = MyPlugin.d.Get("Usage")
            chStocks_Minimum.Text = MyPlugin.d.Get("Minimum")
            chStocks_Average.Text = MyPlugin.d.Get("Average")
            chStocks_Maximum.Text = MyPlugin.d.Get("Maximum")

            ' Setup ColumnsWidth
            _lvStocks_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_OptimizeStock_Worker_lvStocks_ColumnsWidth)
            ' The conversion can give Nothing for a missing or unreadable setting, so start from
            ' an empty list.
            If _lvStocks_ColumnsWidth Is Nothing Then _lvStocks_ColumnsWidth = New List(Of Integer)

            ' Missing widths default to 60. For example, two saved widths and six columns give
            ' columns 0 and 1 their saved widths and the other four a width of 60.
            For i As Integer = 0 To Me.lvStocks.Columns.Count - 1
                If _lvStocks_ColumnsWidth.Count - 1 < i Then
                    _lvStocks_ColumnsWidth.Add(60)
                End If
                Me.lvStocks.Columns(i).Width = _lvStocks_ColumnsWidth(i)
            Next

            ' Setup sorting by column
            _lvStocks_SortColumn = My.Settings.wf_OptimizeStock_Worker_lvStocks_SortColumn

            ' Setup SortOrder
            If Not String.IsNullOrWhiteSpace(My.Settings.wf_OptimizeStock_Worker_lvStocks_SortOrder) Then
                ' An unparsable stored order falls back to None, which skips the initial sort.
                If Not [Enum].TryParse(My.Settings.wf_OptimizeStock_Worker_lvStocks_SortOrder, _lvStocks_SortOrder) Then _lvStocks_SortOrder = SortOrder.None
            End If

            ' Sort lvStocks by column and order
            If _lvStocks_SortOrder <> SortOrder.None Then
                ' Sorts only if the saved column name still exists in the list view.
                Dim iColumn As Integer = Me.lvStocks.Columns.IndexOfKey(_lvStocks_SortColumn)
                If iColumn >= 0 Then
                    lib_Forms.ListView_Sort(Me.lvStocks, iColumn, _lvStocks_SortOrder, False, Nothing)
                End If
            End If

            ' Setup ImageList (Nicht austauschen!)
            ilStocks.Images.Clear()
            ' The order of these adds fixes the ImageIndex values used by the row updates: 0
            ' hourglass (pending), 1 progress, 2 unfit, 3 success, 4 partial (warning variant) and
            ' 5 error. Inserting or reordering icons changes what every row shows.
            IconFactory.Add(ilStocks.Images, My.Resources.flaticon_hourglass_svg, "flaticon_hourglass_svg", _ListViewIconSize, IconFactory.eIconVariant.Default)
            IconFactory.Add(ilStocks.Images, My.Resources.flatastic1_up_svg, "flatastic1_up_svg", _ListViewIconSize, IconFactory.eIconVariant.Default)
            IconFactory.Add(ilStocks.Images, My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ListViewIconSize, IconFactory.eIconVariant.Default)
            IconFactory.Add(ilStocks.Images, My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _ListViewIconSize, IconFactory.eIconVariant.Default)
            IconFactory.Add(ilStocks.Images, My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _ListViewIconSize, IconFactory.eIconVariant.Warning)
            IconFactory.Add(ilStocks.Images, System.Drawing.SystemIcons.Error.ToBitmap(), "Error", _ListViewIconSize, IconFactory.eIconVariant.Default)
        Catch ex As Exception
            ' Setup errors are logged and shown, but construction continues to ResumeLayout.
            MyPlugin.LogEvent(ex.Message, ".ctor")
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        Me.ResumeLayout()
    End Sub
    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    Private Sub Me_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            ' Nothing converts to DialogResult.None, so the dialog has no result until a button
            ' sets one.
            Me.DialogResult = Nothing

            ' Filling the rows and starting work happen only once the form is visible.
            Menu_ShowData()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Me_Shown")
        End Try
    End Sub
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' CancelAsync only flags the BackgroundWorker; the token cancellation is what DoWork's
            ' wait loop checks and what each OrientStock call receives.
            If Me.bkWorker.IsBusy Then
                Me.bkWorker.CancelAsync()
            End If

            If Not Me._CancellationToken.IsCancellationRequested Then
                Me._CancellationToken.Cancel()
            End If

            ' The timer is also released in RunWorkerCompleted, but closing can happen while work
            ' still runs. Setting the field to Nothing makes TaskManager's identity check fail, so
            ' a tick already in progress does not re-enable it.
            If _TaskManagerTimer IsNot Nothing Then
                RemoveHandler _TaskManagerTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf TaskManager)
                _TaskManagerTimer.Dispose()
                _TaskManagerTimer = Nothing
            End If

            ' Removes the stock preview drawn by a selection and refreshes the views.
            MyPlugin.Display.Clear()
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

            My.Settings.wf_OptimizeStock_Worker_Size = Me.Size
            ' Stored relative to Rhino's main window; the constructor reverses this conversion.
            My.Settings.wf_OptimizeStock_Worker_Location = lib_Forms.ScreenToForm(Rhino.RhinoApp.MainWindowHandle, Me.Location)

            ' Widths are read fresh from the columns so the latest manual resizing is saved.
            Dim lvFindString_ColumnsWidth = New List(Of Integer)
            For i As Integer = 0 To Me.lvStocks.Columns.Count - 1
                lvFindString_ColumnsWidth.Add(Me.lvStocks.Columns(i).Width)
            Next
            My.Settings.wf_OptimizeStock_Worker_lvStocks_ColumnsWidth = lib_Convert.ToStringCollection(lvFindString_ColumnsWidth)

            ' Persists the size, location and widths set here, together with the sort settings
            ' stored by lvStocks_ColumnClick.
            My.Settings.Save()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Me_FormClosing")
        End Try
    End Sub
    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        RequestHelp()
    End Sub
    Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        ' Cancelling suppresses the default title bar help behaviour; help is shown through
        ' RequestHelp instead.
        e.Cancel = True
        RequestHelp()
    End Sub
    Private Sub RequestHelp()
        ' The help topic is chosen from the last plugin command and this form's type.
        md_Plugin.OnHelp(MyPlugin.LastCommand, Me.GetType)
    End Sub

    ' MENU
    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        ' OK closes only when Menu_CheckData finds no problem, that is, when a result is selected.
        If Not Me.Menu_CheckData Then Exit Sub
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
    ''' <summary>
    ''' Builds one row per checked stock found in _Stocks, creating the group first so
    ''' GetListViewItem can attach the row to it. Checked stocks missing from _Stocks are skipped,
    ''' exactly as DoWork skips them, so rows and tasks match up.
    ''' </summary>
    Private Sub Menu_ShowData()
        Try
            Me.lvStocks.Items.Clear()
            For i As Integer = 0 To Me._OptimizeStock.CheckedStocks.Count - 1
                Dim iStocksIndex As Integer = Me._Stocks.IndexOf(Me._OptimizeStock.CheckedStocks.Item(i))
                If iStocksIndex < 0 Then Continue For

                ' ANY ITEM => Group avaiable?
                Dim iGroupIndex As Integer = lib_Forms.ListView_GroupIndexOf(Me.lvStocks.Groups, Me._Stocks.Item(iStocksIndex).Group, True)
                If iGroupIndex < 0 Then
                    ' ANY ITEM => No #Group avaiable
                    Dim objGroup As New ListViewGroup(Me._Stocks.Item(iStocksIndex).Group)
                    objGroup.Tag = Me._Stocks.Item(iStocksIndex).Group
                    Me.lvStocks.Groups.Add(objGroup)
                End If
                Dim objListViewItem As ListViewItem = GetListViewItem(Me._Stocks.Item(iStocksIndex))
                If objListViewItem IsNot Nothing Then
                    Me.lvStocks.Items.Add(objListViewItem)
                End If
            Next
            ' Work starts only after the rows exist, because results find their rows by Guid tag.
            Me.bkWorker.RunWorkerAsync()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Menu_ShowData")
        End Try

        ' Cleared even when filling failed, so later selection and width events are handled.
        _IsUpdating = False

        ' No row is selected yet, so this disables OK.
        Call Me.Menu_CheckData()
    End Sub
    ''' <summary>
    ''' Returns False without touching OK while another update is marked as running. Otherwise it
    ''' counts problems, currently only a missing OrientationResult, and enables OK only when the
    ''' count is zero. An exception also counts as one problem.
    ''' </summary>
    Private Function Menu_CheckData() As Boolean
        ' Nothing as a Boolean is False.
        If _IsUpdating Then Return Nothing

        Dim iMsgCount As Integer = 0
        Try
            ' Marks the update so nested calls return at once.
            _IsUpdating = True

            ' Check OrientationResult
            If Me._OrientationResult Is Nothing Then
                iMsgCount += 1
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Menu_CheckData")
            iMsgCount += 1
        End Try

        _IsUpdating = False

        ' Lock #btOK
        Me.btOK.Enabled = iMsgCount = 0

        Return iMsgCount = 0
    End Function

    ' LISTVIEW STOCKS
    Private Function GetListViewItem(ByVal item As obj_StockItem) As ListViewItem
        Try
            If item Is Nothing Then GoTo NoItem
            ' CREATE ITEM
            Dim objListViewItem As New ListViewItem(item.Name) With {
                .Font = New System.Drawing.Font(Me.lvStocks.Font, FontStyle.Regular),
                .Tag = item.Id
                }
            ' The placeholders make SubItems 1 to 5 exist before the update methods write them by
            ' index.
            objListViewItem.SubItems.Add("-")
            objListViewItem.SubItems.Add("-")
            objListViewItem.SubItems.Add("-")
            objListViewItem.SubItems.Add("-")
            objListViewItem.SubItems.Add("-")

            ' Index 0 is the hourglass icon, the pending state.
            objListViewItem.ImageIndex = 0

            ' ADD ITEM TO CORRESPONDING GROUP
            Dim idxGroup As Integer = lib_Forms.ListView_GroupIndexOf(Me.lvStocks.Groups, item.Group, True)
            ' If no group with that name exists, the row stays ungrouped.
            If idxGroup >= 0 Then
                objListViewItem.Group = Me.lvStocks.Groups(idxGroup)
            End If
            Return objListViewItem
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "GetListViewItem")
        End Try
NoItem:
        Return Nothing
    End Function
    ''' <summary>
    ''' Delegate types used to re-enter the same overload on the list view's thread through Invoke.
    ''' </summary>
    Private Delegate Sub Delegate_UpdateListViewItem(ivReport As obj_String_AsyncReport_Info)
    ''' <summary>
    ''' Applies one progress report. It is called from TaskManager on a timer thread, so it first
    ''' marshals itself to the UI thread with a blocking Invoke.
    ''' </summary>
    Private Sub UpdateListViewItem(ByVal ivReport As obj_String_AsyncReport_Info)
        Try
            If Me.lvStocks.InvokeRequired Then
                Me.lvStocks.Invoke(New Delegate_UpdateListViewItem(AddressOf UpdateListViewItem), ivReport)
                Exit Sub
            End If

            Dim iId As Guid
            ' Only rows whose tag is still a Guid can match, so a report that arrives after the
            ' row has its result is ignored.
            If lib_Parse.GuidTryParse(ivReport.Id, iId) Then
                For Each item As ListViewItem In lvStocks.Items
                    If Not (TypeOf item.Tag Is Guid AndAlso CType(item.Tag, Guid) = iId) Then Continue For

                    ' The progress text is shown in the Result column, and icon 1 replaces the
                    ' hourglass.
                    item.SubItems.Item(1).Text = ivReport.Progress

                    item.ImageIndex = 1

                    ' Sort listview if #Result is the current sort
                    If _lvStocks_SortOrder <> SortOrder.None Then
                        Dim columnIndex As Integer = lvStocks.Columns.IndexOfKey(_lvStocks_SortColumn)
                        ' Column names are compared case-insensitively.
                        If (columnIndex >= 0) AndAlso (lvStocks.Columns.Item(columnIndex).Name.ToLower = ("chStocks_Result").ToLower) Then
                            lib_Forms.ListView_Sort(Me.lvStocks, columnIndex, _lvStocks_SortOrder, False, Nothing)
                        End If
                    End If

                    ' Only the first row with this Id is updated.
                    Exit For
                Next
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "UpdateListViewItem")
        End Try
    End Sub
    Private Delegate Sub Delegate_UpdateListViewItemResult(ivTaskResult As obj_OptimizeStockResultList)
    ''' <summary>
    ''' Called from DoWork for each finished task and from RunWorkerCompleted with synthetic Error
    ''' results. It marshals to the UI thread, finds the row still tagged with the result's Id and
    ''' turns it into a finished row.
    ''' </summary>
    Private Sub UpdateListViewItem(ByVal ivTaskResult As obj_OptimizeStockResultList)
        Try
            If Me.lvStocks.InvokeRequired Then
                Me.lvStocks.Invoke(New Delegate_UpdateListViewItemResult(AddressOf UpdateListViewItem), ivTaskResult)
                Exit Sub
            End If

            For Each item As ListViewItem In lvStocks.Items
                If Not (TypeOf item.Tag Is Guid AndAlso CType(item.Tag, Guid) = ivTaskResult.Id) Then Continue For

                ' Replacing the Guid tag marks the row as finished. Later progress and result
                ' updates no longer match it, and lvStocks_SelectedIndexChanged accepts only rows
                ' tagged this way.
                item.Tag = ivTaskResult ' Assign result

                ' The Result column shows the translated name of the result type.
                item.SubItems.Item(1).Text = MyPlugin.d.Get(ivTaskResult.ResultType.ToString)

                ' #Result
                If ivTaskResult.ResultType = eResultType.Unfit Then
                    ' Unfit

                    ' Show result image
                    item.ImageIndex = 2
                ElseIf ivTaskResult.ResultType = eResultType.Partial OrElse ivTaskResult.ResultType = eResultType.Success Then
                    ' Partial or Complete

                    ' Show result image
                    If ivTaskResult.ResultType = eResultType.Partial Then
                        ' Partial uses the warning variant of the success icon (4); Success uses
                        ' the plain one (3).
                        item.ImageIndex = 4

                    ElseIf ivTaskResult.ResultType = eResultType.Success Then
                        item.ImageIndex = 3

                    End If

                    ' #Usage
                    item.SubItems.Item(2).Text = lib_Utils.FormatNumber(ivTaskResult.Usage, 2, False, True) & "%"

                    ' BestResult
                    Dim orientationResult As obj_OptimizeStockResultItem = ivTaskResult.GetBestResult(Me._OptimizeStock.MinimumStock, MyPlugin.ToleranceMillimeters)
                    ' Minimum, Average and Maximum come from the same best-result choice that
                    ' lvStocks_SelectedIndexChanged draws, so the columns match the preview.
                    item.SubItems.Item(3).Text = lib_Utils.FormatNumber(orientationResult.Minimum, 2, False, True)
                    item.SubItems.Item(4).Text = lib_Utils.FormatNumber(orientationResult.Average, 2, False, True)
                    item.SubItems.Item(5).Text = lib_Utils.FormatNumber(orientationResult.Maximum, 2, False, True)

                Else
                    ' Error

                    ' Show result image
                    item.ImageIndex = 5

                End If

                ' Sort listview by the current sort column
                If _lvStocks_SortOrder <> SortOrder.None Then
                    ' A result can change any column, so unlike a progress update this re-sorts by
                    ' whichever column is active.
                    Dim columnIndex As Integer = lvStocks.Columns.IndexOfKey(_lvStocks_SortColumn)
                    If columnIndex >= 0 Then
                        lib_Forms.ListView_Sort(Me.lvStocks, columnIndex, _lvStocks_SortOrder, False, Nothing)
                    End If
                End If

                ' Only the first row with this Id is updated.
                Exit For ' ONLY ONE
            Next

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "UpdateListViewItem")
        End Try
    End Sub
    ''' <summary>
    ''' Saves the clicked column's name and the order returned by ListView_SortByColumn to settings
    ''' so the constructor can restore them. The order is stored as its enum name, which
    ''' Enum.TryParse reads back.
    ''' </summary>
    Private Sub lvStocks_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvStocks.ColumnClick
        Try
            ' ID of clicked column in control
            Me._lvStocks_SortColumn = Me.lvStocks.Columns.Item(e.Column).Name ' Save customized sorting
            My.Settings.wf_OptimizeStock_Worker_lvStocks_SortColumn = _lvStocks_SortColumn

            ' Sort the clicked column
            Me._lvStocks_SortOrder = lib_Forms.ListView_SortByColumn(Me.lvStocks, e.Column, False, Nothing)
            My.Settings.wf_OptimizeStock_Worker_lvStocks_SortOrder = Me._lvStocks_SortOrder.ToString ' Save customized sorting
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvStocks_ColumnClick")
        End Try
    End Sub
    Private Sub lvStocks_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvStocks.ColumnWidthChanged
        Try
            ' Skipped while _IsUpdating, which covers the constructor setting widths from
            ' settings.
            If _IsUpdating Then Exit Sub

            If e.ColumnIndex >= 0 Then
                ' Indexing by column is within range because the constructor padded the list to
                ' the column count.
                _lvStocks_ColumnsWidth.Item(e.ColumnIndex) = Me.lvStocks.Columns.Item(e.ColumnIndex).Width
                My.Settings.wf_OptimizeStock_Worker_lvStocks_ColumnsWidth = lib_Convert.ToStringCollection(_lvStocks_ColumnsWidth)
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvStocks_ColumnWidthChanged")
        End Try
    End Sub
    Private Sub lvStocks_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvStocks.KeyDown
        Try
            If e.KeyCode = Keys.Delete Then
                If Me.lvStocks.SelectedItems.Count > 0 Then
                    For Each objItem As ListViewItem In Me.lvStocks.SelectedItems
                        ' This only removes the row. A running task for that stock continues, and
                        ' its later updates find no matching row.
                        Me.lvStocks.Items.Remove(objItem)
                    Next
                End If

            ElseIf e.Control AndAlso e.KeyCode = Keys.A Then
                ' Suppressing the key press keeps Ctrl+A from reaching the control after all rows
                ' are selected.
                e.SuppressKeyPress = True
                For Each objItem As ListViewItem In Me.lvStocks.Items
                    objItem.Selected = True
                Next

            ElseIf e.Control AndAlso e.KeyCode = Keys.C Then
                e.SuppressKeyPress = True
                If Me.lvStocks.SelectedItems.Count > 0 Then
                    Dim objStringBuilder As New StringBuilder
                    For Each item As ListViewItem In Me.lvStocks.SelectedItems
                        ' Copies only the stock names, one per line.
                        objStringBuilder.AppendLine(item.Text)
                    Next
                    Clipboard.SetText(objStringBuilder.ToString)
                End If

            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvStocks_KeyDown")
        End Try
    End Sub
    Private Sub lvStocks_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvStocks.SelectedIndexChanged
        Try
            If _IsUpdating Then Exit Sub

            ' Reset first, so any selection other than exactly one finished row with a drawable
            ' best result leaves OK disabled.
            Me._OrientationResult = Nothing

            ' Clear display
            MyPlugin.Display.Clear()

            ' Show selected resultitems
            If Me.lvStocks.SelectedItems.Count = 1 AndAlso TypeOf Me.lvStocks.SelectedItems(0).Tag Is obj_OptimizeStockResultList Then
                Dim taskResult As obj_OptimizeStockResultList = CType(Me.lvStocks.SelectedItems(0).Tag, obj_OptimizeStockResultList)

                ' OrientationResultItem
                Dim orientationResult As obj_OptimizeStockResultItem = taskResult.GetBestResult(Me._OptimizeStock.MinimumStock, MyPlugin.ToleranceMillimeters)
                If orientationResult IsNot Nothing Then
                    ' Stock geo
                    Dim idxStock As Integer = Me._Stocks.IndexOf(taskResult.Id)
                    If idxStock >= 0 Then

                        ' Draw a stock as wire boundingbox
                        Dim itemBrep As Brep = Me._Stocks.Item(idxStock).Brep.DuplicateBrep

                        ' Orientate plane of work to OrientationResult plane
                        Dim tf As Transform = Transform.PlaneToPlane(Plane.WorldXY, taskResult.OrientationPlane)
                        If itemBrep.Transform(tf) Then

                            ' Orientate plane of work to BestResult result plane
                            tf = Transform.PlaneToPlane(Plane.WorldXY, orientationResult.OrientationPlane)
                            If itemBrep.Transform(tf) Then
                                ' A copy of the selected result is stored; this is what enables
                                ' OK.
                                Me._OrientationResult = New obj_OptimizeStockResultList(taskResult)

                                ' Display #Brep
                                Dim iDisplayObjectItem As New obj_DisplayObjectItem(itemBrep, Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor, Color.Empty, _DefaultMaterial, 1, 0)
                                MyPlugin.Display.OnCmdDrawObjs.Add(iDisplayObjectItem)
                            End If
                        End If
                    End If
                End If
            End If

            ' The views are redrawn even when nothing was drawn, so a cleared preview disappears.
            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

            Call Me.Menu_CheckData()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "lvStocks_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the time elapsed since DoWork started as hh:mm:ss.ff, for example 00:01:05.25, and
    ''' stops the timer once bkWorker is no longer busy. Errors are ignored.
    ''' </summary>
    Private Sub tWorker_Tick(sender As Object, e As EventArgs) Handles tWorker.Tick
        Try
            ' Any value set by DoWork is later than Date.MinValue.
            If _WorkStart > Nothing Then
                Me.ssStocks_Info.Text = (DateAndTime.Now - _WorkStart).ToString("hh\:mm\:ss\.ff")
                If Not Me.bkWorker.IsBusy Then Me.tWorker.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on a background thread. It starts the progress timer, prepares the part data once with
    ''' SetupPart, and starts one task per checked stock that shares this data. It then waits for
    ''' the tasks in list order, so a result reaches its row once that task and all earlier ones are
    ''' done. e.Result is Nothing on success and the error message on failure.
    ''' </summary>
    Private Sub bkWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bkWorker.DoWork
        _TaskManagerTimer = Nothing
        Try
            ' Start timer (to know how long work has started)
            _WorkStart = DateAndTime.Now

            ' Start #TaskManager
            _TaskManagerTimer = New Timers.Timer(1000) With {
                   .Enabled = True
               }
            ' The handler runs on a thread pool thread, so TaskManager must not touch the list
            ' view directly.
            AddHandler _TaskManagerTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf TaskManager)
            _TaskManagerTimer.Start()

            '-----------------------------------------------------------------------------------------------------
            ' Init optimization data
            Dim iSTOCK_Brep As Brep = Nothing
            Dim iSTOCK_VolumeMassProperties As VolumeMassProperties = Nothing
            Dim iSTOCK_TransformedBBox_ptEdge_IdxList As List(Of Point3d) = Nothing
            Dim iSTOCK_TransformedBBox_ptFace_IdxList As List(Of Point3d) = Nothing

            ' SetupPart fills the four ByRef values. A non-empty return string is an error and
            ' aborts before any task starts.
            Dim iErrors As String = go_OptimizeStock.SetupPart(Me._OptimizeStock, iSTOCK_Brep, iSTOCK_VolumeMassProperties, iSTOCK_TransformedBBox_ptFace_IdxList, iSTOCK_TransformedBBox_ptEdge_IdxList)
            If Not String.IsNullOrWhiteSpace(iErrors) Then Throw New Exception(iErrors)

            '-----------------------------------------------------------------------------------------------------
            Dim Tasks As New List(Of Object)
            ' Uses the same skip rule as Menu_ShowData, so every task has a row.
            For i As Integer = 0 To Me._OptimizeStock.CheckedStocks.Count - 1
                Dim iStocksIndex As Integer = Me._Stocks.IndexOf(Me._OptimizeStock.CheckedStocks.Item(i))
                If iStocksIndex < 0 Then Continue For

                ' Copy to
                Dim iStockItem As New obj_StockItem(Me._Stocks.Item(iStocksIndex))

                '-----------------------------------------------------------------------------------------------------
                ' Init Progress
                Dim iProgress As New Progress(Of obj_String_AsyncReport_Info)(AddressOf String_AsyncReport)
                ' Reports are tagged with the stock Id as text, which UpdateListViewItem parses
                ' back to a Guid to find the row. String_AsyncReport only queues them.
                Dim iString_AsyncReport As New obj_String_AsyncReport(iStockItem.Id.ToString, iProgress)

                ' Start #Task
                Dim iTask As Task(Of obj_OptimizeStockResultList) = Task.Factory.StartNew(Function() go_OptimizeStock.OrientStock(Me._OptimizeStock,
                                                                                                                                  iStockItem,
                                                                                                                                  iSTOCK_Brep,
                                                                                                                                  iSTOCK_VolumeMassProperties,
                                                                                                                                  iSTOCK_TransformedBBox_ptFace_IdxList,
                                                                                                                                  iSTOCK_TransformedBBox_ptEdge_IdxList,
                                                                                                                                  MyPlugin.ToleranceMillimeters,
                                                                                                                                  MyPlugin.AngleToleranceDegrees,
                                                                                                                                  Me._CancellationToken,
                                                                                                                                  iString_AsyncReport))

                ' The tasks are stored as Object, so Wait, Result and Dispose below are late-bound
                ' calls.
                Tasks.Add(iTask)
            Next

            '-----------------------------------------------------------------------------------------------------
            ' Wait for all tasks complete
            For i As Integer = 0 To Tasks.Count - 1
                ' Cancellation from FormClosing stops waiting before the next task. Exit Sub
                ' leaves e.Result as Nothing, so RunWorkerCompleted does not mark any rows as
                ' Error.
                If Me._CancellationToken IsNot Nothing AndAlso Me._CancellationToken.IsCancellationRequested Then Exit Sub

                ' Wait for task running careful!
                Tasks.Item(i).Wait()

                ' Wait rethrows a task's failure, which ends the loop through the Catch. For
                ' example, if the second of three tasks fails, the first row already shows its
                ' result, and the second and third rows are marked Error on completion.
                If Tasks.Item(i).Result IsNot Nothing AndAlso TypeOf Tasks.Item(i).Result Is obj_OptimizeStockResultList Then
                    Dim iOptimizeStockResultList As obj_OptimizeStockResultList = CType(Tasks.Item(i).Result, obj_OptimizeStockResultList)

                    SyncLock _ProgressLocker
                        ' Queued progress for this stock is dropped before its result is applied.
                        Dim idxProgress As Integer = obj_String_AsyncReport_Info.IndexOf(iOptimizeStockResultList.Id.ToString, _ProgressQueue)
                        If idxProgress >= 0 Then
                            ' Remove item
                            _ProgressQueue.RemoveAt(idxProgress)
                        End If
                    End SyncLock

                    ' Update #ListViewItem
                    UpdateListViewItem(iOptimizeStockResultList)
                End If

                ' Release resources, otherwise you will end up with a memory leak.
                Tasks.Item(i).Dispose()
            Next
            ' Nothing signals success to RunWorkerCompleted.
            e.Result = Nothing
        Catch ex As Exception
            ' The message makes RunWorkerCompleted log it and mark unfinished rows as Error.
            e.Result = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the UI thread after DoWork. A result other than Nothing means DoWork failed, so
    ''' every row still tagged with a Guid gets a synthetic Error result and icon 5. Then the queue
    ''' is cleared and the timer released.
    ''' </summary>
    Private Sub bkWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bkWorker.RunWorkerCompleted
        Try
            If e.Result IsNot Nothing Then
                If TypeOf e.Result Is String Then
                    Dim iMessage As String = CType(e.Result, String)
                    MyPlugin.LogEvent(iMessage, "bkWorker_RunWorkerCompleted")
                End If

                ' Update #Box
                For i As Integer = 0 To Me.lvStocks.Items.Count - 1
                    If TypeOf Me.lvStocks.Items.Item(i).Tag Is Guid Then
                        Dim iId As Guid = CType(Me.lvStocks.Items.Item(i).Tag, Guid)
                        ' The synthetic result carries only the row's Id and the Error type, and
                        ' it replaces the row's Guid tag like a real result.
                        Dim iTaskResult As New obj_OptimizeStockResultList(True) With {.Id = iId, .ResultType = eResultType.Error}
                        UpdateListViewItem(iTaskResult)
                    End If
                Next
            End If

            ' Any progress still queued is dropped, because no task will report further.
            SyncLock _ProgressLocker
                ' Reset
                Me._ProgressQueue.Clear()
            End SyncLock

            If Me._TaskManagerTimer IsNot Nothing Then
                RemoveHandler Me._TaskManagerTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf TaskManager) ' Reset Handler
                Me._TaskManagerTimer.Dispose()
                Me._TaskManagerTimer = Nothing
            End If
        Catch ex As Exception

        End Try

        ' Cleared so that selection and width events are handled again.
        _IsUpdating = False

        ' Refreshes the OK state after all rows have their final results.
        Menu_CheckData()

    End Sub
    ''' <summary>
    ''' Progress callback. It queues the report and replaces an earlier one with the same Id, so the
    ''' list view sees only the latest report per stock. For example, three reports for one stock
    ''' within one timer interval lead to a single row update.
    ''' </summary>
    Private Sub String_AsyncReport(ivReport As obj_String_AsyncReport_Info)
        Try
            Dim iArgs As New obj_String_AsyncReport_Info(ivReport)
            SyncLock _ProgressLocker
                Dim idxProgress As Integer = obj_String_AsyncReport_Info.IndexOf(ivReport.Id, Me._ProgressQueue)
                If idxProgress >= 0 Then
                    Me._ProgressQueue.Item(idxProgress) = iArgs
                Else
                    Me._ProgressQueue.Add(iArgs)
                End If
            End SyncLock
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "String_AsyncReport")
        End Try
    End Sub
    ''' <summary>
    ''' On every timer tick, moves the queued progress reports from #ProgressQueue into the list view
    ''' </summary>
    Private Sub TaskManager(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        ' Re-enabled at the end, so the next tick counts from the end of this run, unless the form
        ' has released the timer meanwhile.
        Dim ivTimer As Timers.Timer = DirectCast(sender, Timers.Timer)
        ' Disabled first, so a slow run cannot overlap the next tick.
        ivTimer.Enabled = False
        Try
            ' The queue is copied and cleared under the lock, and the rows are updated outside it.
            ' UpdateListViewItem blocks on Invoke to the UI thread, and holding the lock during
            ' that would stall progress callbacks and DoWork.
            Dim iProgressQueue As New List(Of obj_String_AsyncReport_Info)
            SyncLock _ProgressLocker
                iProgressQueue.AddRange(Me._ProgressQueue)
                Me._ProgressQueue.Clear()
            End SyncLock

            If iProgressQueue.Count > 0 Then
                For i As Integer = 0 To iProgressQueue.Count - 1
                    UpdateListViewItem(iProgressQueue.Item(i))
                Next
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "TaskManager")
        End Try

        Try
            If ivTimer Is Me._TaskManagerTimer Then ivTimer.Enabled = True
        Catch ex As ObjectDisposedException
        End Try
    End Sub

End Class
End Namespace
