' Runs a Rhino worker dialog that starts a background job when shown and logs per-item progress in
' a list view. Other threads hand progress reports to String_AsyncReport, which queues them under
' _ProgressLocker. A once-per-second System.Timers.Timer started in bkWorker_DoWork drains the
' queue in TaskManager and applies each report to its row through UpdateListViewItem, which
' marshals to the UI thread. When the worker completes, the timer is released and _IsUpdating is
' cleared, so OK is enabled only once _OrientationResult is set. Size, location and column widths
' persist in My.Settings between sessions.
Imports System.Text
Imports System.Threading
Imports Rhino
Imports System.ComponentModel
Imports [lib].net

Namespace drabeTia
Friend Class wf_LastTemplate_Worker

  Private _OrientationResult As obj_OptimizeStockResultList
  Private _OptimizeStock As obj_OptimizeStock

  ' TaskManager
  Private _TaskManagerTimer As System.Timers.Timer
  ''' <summary>
  ''' Filled from any thread by String_AsyncReport and emptied by TaskManager or on completion;
  ''' every access is made inside SyncLock _ProgressLocker.
  ''' </summary>
  Private ReadOnly _ProgressQueue As New List(Of obj_String_AsyncReport_Info)
  Private ReadOnly _ProgressLocker As New Object
  ''' <summary>
  ''' One width per lvLog column; the constructor pads it to the column count so
  ''' lvLog_ColumnWidthChanged can index it directly.
  ''' </summary>
  Private _lvLog_ColumnsWidth As List(Of Integer)

  Private _CancellationToken As CancellationTokenSource
  Private _ListViewIconSize As System.Drawing.Size
  ''' <summary>
  ''' Nothing for a DateTime is DateTime.MinValue, which tWorker_Tick reads as "not started yet"
  ''' until DoWork sets the real start time.
  ''' </summary>
  Private _WorkStart As DateTime = Nothing
  ''' <summary>
  ''' Starts True so Menu_CheckData and lvLog_SelectedIndexChanged do nothing until
  ''' bkWorker_RunWorkerCompleted clears it.
  ''' </summary>
  Private _IsUpdating As Boolean = True

#Region "Declaration: Property"
  Friend ReadOnly Property OrientationResult As obj_OptimizeStockResultList
    Get
      Return Me._OrientationResult
    End Get
  End Property

  Friend ReadOnly Property OptimizeStock As obj_OptimizeStock
    Get
      Return _OptimizeStock
    End Get
  End Property
#End Region


#Region "Declaration: Delegate"
  Private Delegate Sub Delegate_UpdateListViewItem(ByVal ivReport As obj_String_AsyncReport_Info)
  Private Delegate Sub Delegate_UpdateListViewItemResult(ByVal ivTaskResult As obj_OptimizeStockResultList)
#End Region


#Region "Form"

  Friend Sub New(ByVal ivOptimizeStock As obj_OptimizeStock)
    InitializeComponent()
    Me.SuspendLayout()
    Try


      If ivOptimizeStock Is Nothing Then
        Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivOptimizeStock)))
      End If
      ' Keeps a new obj_OptimizeStock built from the argument rather than the caller's instance.
      Me._OptimizeStock = New obj_OptimizeStock(ivOptimizeStock)


      ' _CancellationToken
      _CancellationToken = New CancellationTokenSource

      ' Form
      Me.Size = My.Settings.wf_LastTemplate_Worker_Size
      ' The stored location goes through lib_Forms.FormToScreen with the Rhino main window handle,
      ' paired with the ScreenToForm call made when the form closes.
      Me.Location = lib_Forms.FormToScreen(RhinoApp.MainWindowHandle(), My.Settings.wf_LastTemplate_Worker_Location, Me.Size)
      Me.Text = String.Format("{0} ({1})", MyPlugin.d.Get("Create last from template"), MyPlugin.d.Get("worker"))

      ' OK_Cancel
      btOK.Text = MyPlugin.d.Get("OK")
      btCancel.Text = MyPlugin.d.Get("Cancel")

      ' ListView
      Me._ListViewIconSize = pbListView.Size

      ' lvLog
      chLog_Description.Text = MyPlugin.d.Get("Description")
      Me._lvLog_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_LastTemplate_Worker_lvLog_ColumnsWidth)
      If Me._lvLog_ColumnsWidth Is Nothing Then Me._lvLog_ColumnsWidth = New List(Of Integer)
      ' Missing saved widths default to 60. For example, two saved widths and four columns give 60
      ' for columns 2 and 3.
      For i As Integer = 0 To lvLog.Columns.Count - 1
        If Me._lvLog_ColumnsWidth.Count - 1 < i Then
          Me._lvLog_ColumnsWidth.Add(60)
        End If
        lvLog.Columns(i).Width = Me._lvLog_ColumnsWidth(i)
      Next i

      ' ImageList
      ilLog.Images.Clear()
      ' ImageIndex values index into this list in the order the images are added: 0 is the
      ' hourglass for waiting rows, and 1 is the up icon that UpdateListViewItem sets on rows that
      ' receive a report.
      IconFactory.Add(ilLog.Images, My.Resources.Resources.flaticon_hourglass_svg, NameOf(My.Resources.Resources.flaticon_hourglass_svg), Me._ListViewIconSize, IconFactory.eIconVariant.Normal)
      IconFactory.Add(ilLog.Images, My.Resources.Resources.flatastic1_up_svg, NameOf(My.Resources.Resources.flatastic1_up_svg), Me._ListViewIconSize, IconFactory.eIconVariant.Normal)
      IconFactory.Add(ilLog.Images, My.Resources.Resources.flatastic1_delete_svg, NameOf(My.Resources.Resources.flatastic1_delete_svg), Me._ListViewIconSize, IconFactory.eIconVariant.Normal)
      IconFactory.Add(ilLog.Images, My.Resources.Resources.flatastic2_success_svg, NameOf(My.Resources.Resources.flatastic2_success_svg), Me._ListViewIconSize, IconFactory.eIconVariant.Normal)
      IconFactory.Add(ilLog.Images, My.Resources.Resources.flatastic2_success_svg, NameOf(My.Resources.Resources.flatastic2_success_svg), Me._ListViewIconSize, IconFactory.eIconVariant.Disabled)



    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, ".ctor")
      ' Any setup failure is logged and shown, but the form is still constructed and ResumeLayout
      ' still runs.
      MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try

    Me.ResumeLayout()
  End Sub


  Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load

  End Sub


  Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    Try

      Me.DialogResult = System.Windows.Forms.DialogResult.None

      ' The job starts only once the form is visible, so rows and the timer display have a window
      ' to update.
      Me.bkWorker.RunWorkerAsync()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Me_Shown")
    End Try
  End Sub


  Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    Try


      ' Background worker aktiv aufräumen.
      If Me.bkWorker.IsBusy Then
        ' Cancellation is requested on the worker, on the token and through timer disposal before
        ' settings are saved, so no further progress arrives for a closing form.
        Me.bkWorker.CancelAsync()
      End If

      ' CancellationToken aufräumen.
      If Me._CancellationToken.IsCancellationRequested = False Then
        Me._CancellationToken.Cancel()
      End If

      ' TaskManagerTimer aufräumen.
      If Me._TaskManagerTimer IsNot Nothing Then
        ' The handler is detached before Dispose. TaskManager then sees its timer no longer
        ' matches the field and does not re-enable it.
        RemoveHandler Me._TaskManagerTimer.Elapsed, AddressOf TaskManager
        Me._TaskManagerTimer.Dispose()
        Me._TaskManagerTimer = Nothing
      End If

      ' Clears whatever MyPlugin.Display was drawing and redraws the active document's views so it
      ' disappears from them.
      MyPlugin.Display.Clear()
      RhinoDoc.ActiveDoc.Views.Redraw()

      ' Form
      My.Settings.wf_LastTemplate_Worker_Size = Me.Size
      My.Settings.wf_LastTemplate_Worker_Location = lib_Forms.ScreenToForm(RhinoApp.MainWindowHandle(), Me.Location)
      Dim ivValues As New List(Of Integer)
      For i As Integer = 0 To lvLog.Columns.Count - 1
        ivValues.Add(lvLog.Columns(i).Width)
      Next i
      ' Widths are stored as a string collection and written to disk by the Save call below.
      My.Settings.wf_LastTemplate_Worker_lvLog_ColumnsWidth = lib_Convert.ToStringCollection(ivValues)

      ' Save my.settings
      My.Settings.Save()
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Me_FormClosing")
    End Try
  End Sub


  Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested
    Me.RequestHelp()
  End Sub


  Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
    ' Cancelling the caption help button's default handling leaves RequestHelp as the only
    ' response.
    e.Cancel = True
    Me.RequestHelp()
  End Sub


  Private Sub RequestHelp()
    md_Plugin.OnHelp(MyPlugin.LastCommand, Me.[GetType]())
  End Sub

#End Region

#Region "Menu"
  Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub


  Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
    If Me.Menu_CheckData() Then
      Me.DialogResult = System.Windows.Forms.DialogResult.OK
      Me.Close()
    End If
  End Sub

  Private Function Menu_CheckData() As Boolean
    ' While a worker run or another check is in progress, the method returns False and leaves btOK
    ' untouched.
    If Me._IsUpdating Then Return False
    Dim ivError As Integer = 0
    Try
      Me._IsUpdating = True

      ' Stock
      If Me._OrientationResult Is Nothing Then ivError += 1

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Menu_CheckData")
      ivError += 1
    End Try
    Me._IsUpdating = False

    ' The button state follows the check, so a failed OK click also disables OK.
    btOK.Enabled = (ivError = 0)

    Return (ivError = 0)
  End Function
#End Region

#Region "lvTaskResult"
  Private Function GetListViewItem(ByVal item As obj_StockItem) As ListViewItem
    Try
      ' A Nothing item ends the function with its default return value, Nothing.
      If item Is Nothing Then Exit Function
      Dim lvItem As New ListViewItem(item.Name)
      lvItem.Font = New Drawing.Font(lvLog.Font, FontStyle.Regular)
      ' The item's Id stored in Tag is how UpdateListViewItem later finds this row from a report's
      ' Id string.
      lvItem.Tag = item.Id
      lvItem.SubItems.Add("-")
      lvItem.SubItems.Add("-")
      lvItem.SubItems.Add("-")
      lvItem.SubItems.Add("-")
      lvItem.SubItems.Add("-")
      lvItem.ImageIndex = 0
      ' A negative index means no matching group, and the row is then left ungrouped.
      Dim idx As Integer = lib_Forms.ListView_GroupIndexOf(lvLog.Groups, item.Group, True)
      If idx >= 0 Then lvItem.Group = lvLog.Groups(idx)
      Return lvItem
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "GetListViewItem")
    End Try
    Return Nothing
  End Function


  Private Sub UpdateListViewItem(ByVal ivReport As obj_String_AsyncReport_Info)
    Try
      If Me.lvLog.InvokeRequired Then
        ' Called from the timer thread, the method re-enters itself on the UI thread through
        ' Invoke and waits for it to finish.
        Me.lvLog.Invoke(New Delegate_UpdateListViewItem(AddressOf UpdateListViewItem), ivReport)
      Else
        Dim ivId As Guid
        ' Reports whose Id does not parse as a Guid are ignored, and only the first row with a
        ' matching Guid is updated.
        If (lib_Parse.GuidTryParse(ivReport.Id, ivId)) Then
          For Each lvItem As ListViewItem In Me.lvLog.Items
            If TypeOf lvItem.Tag Is Guid Then
              If CType(lvItem.Tag, Guid) = ivId Then
                lvItem.SubItems.Item(1).Text = ivReport.Progress
                lvItem.ImageIndex = 1
                Exit Sub
              End If
            End If
          Next
        End If
      End If
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "UpdateListViewItem")
    End Try

  End Sub
#End Region

#Region "lvLog"

  Private Sub lvLog_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvLog.ColumnClick

  End Sub


  Private Sub lvLog_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvLog.ColumnWidthChanged
    Try
      If e.ColumnIndex >= 0 Then
        ' Only the in-memory setting changes here; it reaches disk when FormClosing calls
        ' My.Settings.Save.
        Me._lvLog_ColumnsWidth(e.ColumnIndex) = Me.lvLog.Columns.Item(e.ColumnIndex).Width
        My.Settings.wf_LastTemplate_Worker_lvLog_ColumnsWidth = lib_Convert.ToStringCollection(Me._lvLog_ColumnsWidth)
      End If
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "lvLog_ColumnWidthChanged")
    End Try
  End Sub


  Private Sub lvLog_KeyDown(sender As Object, e As KeyEventArgs) Handles lvLog.KeyDown
    Try
      If e.KeyCode = Keys.Insert Then
      ElseIf e.KeyCode = Keys.F2 Then
      ElseIf e.KeyCode = Keys.F5 Then
      ElseIf e.KeyCode = Keys.Delete Then
      ElseIf e.Control AndAlso e.KeyCode = Keys.A Then
        ' Ctrl+A selects every row, and SuppressKeyPress keeps the key from reaching the control
        ' as a character.
        e.SuppressKeyPress = True
        For Each item As ListViewItem In Me.lvLog.Items
          item.Selected = True
        Next
      ElseIf e.Control AndAlso e.KeyCode = Keys.C Then
        e.SuppressKeyPress = True
        ' Ctrl+C copies the first-column text of each selected row, one per line, and leaves the
        ' clipboard unchanged when nothing is selected.
        If Me.lvLog.SelectedItems.Count > 0 Then
          Dim s As New Text.StringBuilder
          For Each item As ListViewItem In Me.lvLog.SelectedItems
            s.AppendLine(item.Text)
          Next
          Clipboard.SetText(s.ToString)
        End If
      End If
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "lvLog_KeyDown")
    End Try
  End Sub


  Private Sub lvLog_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvLog.SelectedIndexChanged
    Try
      If Me._IsUpdating Then Exit Sub
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "lvLog_SelectedIndexChanged")
    End Try
  End Sub

#End Region

#Region "bkWorker"

  Private Sub tWorker_Tick(sender As Object, e As EventArgs) Handles tWorker.Tick
    Try

      If Me._WorkStart > Nothing Then
        ' Shows elapsed time as hours, minutes, seconds and hundredths. For example, a run started
        ' 65.25 seconds ago shows 00:01:05.25, and whole days are not shown.
        ssLog_Info.Text = (Now() - Me._WorkStart).ToString("hh\:mm\:ss\.ff")
        If Me.bkWorker.IsBusy = False Then
          Me.tWorker.Stop()
        End If
      End If

    Catch ex As Exception

    End Try
  End Sub


  Private Sub bkWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bkWorker.DoWork

    ' TaskManagerTime
    Me._TaskManagerTimer = Nothing

    Try
      Me._WorkStart = Now()

      ' TaskManagerTime
      _TaskManagerTimer = New System.Timers.Timer(1000) With {
        .Enabled = True
      }
      AddHandler _TaskManagerTimer.Elapsed, AddressOf TaskManager
      _TaskManagerTimer.Start()

      ' A Nothing result marks success. A string result at the Catch carries the error message to
      ' bkWorker_RunWorkerCompleted.
      e.Result = Nothing
    Catch ex As Exception
      e.Result = ex.Message
    End Try
  End Sub


  Private Sub bkWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bkWorker.RunWorkerCompleted
    Try
      ' Any non-Nothing result is treated as failure: a string result is logged, and every
      ' Guid-tagged row receives the localized Error text.
      If e.Result IsNot Nothing Then

        ' log
        If TypeOf e.Result Is String Then
          Dim ivMessage As String = e.Result
          MyPlugin.LogEvent(ivMessage, "bkWorker_RunWorkerCompleted")
        End If

        ' final tasks can not be finished for unknown reason
        For i As Integer = 0 To lvLog.Items.Count - 1
          If TypeOf lvLog.Items.Item(i).Tag Is Guid Then
            Dim ivTaskId As Guid = lvLog.Items.Item(i).Tag
            Dim ivTaskResult As New obj_String_AsyncReport_Info(ivTaskId.ToString, MyPlugin.d.Get(obj_OptimizeStockResultList.eResultType.Error.ToString))
            ' This runs on the UI thread, so UpdateListViewItem updates the row directly without
            ' Invoke.
            UpdateListViewItem(ivTaskResult)
          End If
        Next

      End If

      ' Reset progress queue.
      SyncLock Me._ProgressLocker
        ' Reports still queued are discarded rather than applied after completion.
        Me._ProgressQueue.Clear()
      End SyncLock

      ' Cancel TaskManagerTimer
      If Me._TaskManagerTimer IsNot Nothing Then
        RemoveHandler Me._TaskManagerTimer.Elapsed, AddressOf TaskManager
        Me._TaskManagerTimer.Dispose()
        Me._TaskManagerTimer = Nothing
      End If
    Catch ex As Exception

    End Try

    ' bkWorker aufräumen.
    Me._IsUpdating = False
    ' _IsUpdating is cleared first so this check actually runs and sets btOK from whether
    ' _OrientationResult exists.
    Me.Menu_CheckData()
  End Sub


  Private Sub String_AsyncReport(ivReport As obj_String_AsyncReport_Info)
    Try
      ' A new report object built from the argument is queued instead of the caller's instance.
      Dim tmp As New obj_String_AsyncReport_Info(ivReport)
      SyncLock Me._ProgressLocker
        Me._ProgressQueue.Add(tmp)
      End SyncLock
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "String_AsyncReport")
    End Try
  End Sub


  Private Sub TaskManager(sender As Object, e As System.Timers.ElapsedEventArgs)
    ' System.Timers.Timer raises Elapsed on the thread pool, so it is paused while one batch runs
    ' to keep batches from overlapping; re-enabled at the end unless the form has released it.
    Dim ivTimer As System.Timers.Timer = DirectCast(sender, System.Timers.Timer)
    ' Disabling the timer prevents overlapping batches while this one runs.
    ivTimer.Enabled = False
    Try
      ' Get data from queue
      Dim ivReports As New List(Of obj_String_AsyncReport_Info)

      SyncLock Me._ProgressLocker
        ' The queue is emptied in one step under the lock. The UI updates then run outside the
        ' lock, so a blocking Invoke never holds up String_AsyncReport.
        ivReports.AddRange(Me._ProgressQueue)
        Me._ProgressQueue.Clear()
      End SyncLock

      ' Process collected reports
      If ivReports.Count > 0 Then

        For i As Integer = 0 To ivReports.Count - 1
          UpdateListViewItem(ivReports(i))
        Next

      End If



    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "TaskManager")
    End Try

    Try
      ' The timer is re-enabled only while it is still the form's current timer. A timer disposed
      ' by completion or closing in the meantime may throw ObjectDisposedException, which is
      ' ignored.
      If ivTimer Is Me._TaskManagerTimer Then ivTimer.Enabled = True
    Catch ex As ObjectDisposedException
    End Try
  End Sub


#End Region

End Class
End Namespace
