' Runs a Windows Forms dialog inside Rhino that edits a stock-optimization request: a part object,
' an orientation plane, six numeric options, and which stocks from a library folder are checked.
' The form works on a copy of the constructor argument. Menu_ShowData pushes that copy into the
' controls, and Menu_CheckData pulls the control values back, validates them and enables OK. The
' stock library is parsed into pStocksLibrary by a BackgroundWorker, whose completion calls
' Menu_ShowData again. To pick geometry, the form sets OutputFlag and hides itself, and Me_Shown
' reads that flag when the form comes back. The _IsUpdating flag keeps control events from running
' validation while the controls are being written.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports [lib].net
Imports [lib].rhino.net

Namespace drabeTia
Friend Class wf_OptimizeStock

#Region "Properties"

    ''' <summary>
    ''' Parametri ingresso uscita
    ''' </summary>
    Friend ReadOnly Property OptimizeStock As obj_OptimizeStock

    ''' <summary>
    ''' Nothing for a normal display. Set to "Stock_Select", "LastOrientation_Select" or the edit
    ''' dialog's "Object_Select" just before the form hides for a pick, and cleared again by
    ''' Me_Shown.
    ''' </summary>
    Friend ReadOnly Property OutputFlag As String = Nothing

    ''' <summary>
    ''' Carries the stock being edited, wrapped in a one-item List(Of Object), across a hide for an
    ''' object pick so Me_Shown can hand it back to the edit dialog.
    ''' </summary>
    Friend ReadOnly Property InputObject As Object


    ''' <summary>
    ''' A second, separate copy of the constructor argument. The form's edits go only to
    ''' _OptimizeStock.
    ''' </summary>
    Private _OptimizeStock_Original As obj_OptimizeStock

    ''' <summary>
    ''' One width per lvStocks column. It is loaded from settings and padded in the constructor, so
    ''' ColumnWidthChanged can index it by any column index.
    ''' </summary>
    Private _lvStocks_ColumnsWidth As List(Of Integer)
    Private _lvStocks_SortColumn As String
    ''' <summary>
    ''' Nothing for an enum is its zero value, SortOrder.None, so the list stays unsorted unless
    ''' settings supply an order.
    ''' </summary>
    Private _lvStocks_SortOrder As SortOrder = Nothing

    ''' <summary>
    ''' Popup that previews the hovered stock's image or model. It is kept at one fifth of this
    ''' form's width and height.
    ''' </summary>
    Private _ThumbnailDialog As wf_Thumbnail

    ''' <summary>
    ''' Created lazily by Stock_Edit and disposed in EditStock_FormClosed. It survives a hide for an
    ''' object pick, so Me_Shown can show it again.
    ''' </summary>
    Private _Dialog_EditStock As wf_Stock_Edit


    ''' <summary>
    ''' Owner-window wrapper built from this form's handle in Me_Shown. It parents the folder
    ''' browser and the pick dialogs.
    ''' </summary>
    Private _Win32Handle As lib_Forms.IntPrtToIWin32Window

    ''' <summary>
    ''' Last mouse position over lvStocks. While it is still Empty, lvStocks_ItemChecked ignores
    ''' check changes, such as those from items added already checked.
    ''' </summary>
    Private _MouseLocation As Point = Point.Empty

    Private _IconSize As Size
    Private _ToolStripIconSize As Size

    ''' <summary>
    ''' Starts True so that ValueChanged and ItemChecked events raised before the first
    ''' Menu_ShowData do not run validation on half-initialised controls.
    ''' </summary>
    Private _IsUpdating As Boolean = True

#End Region

#Region "Form"

    Friend Sub New(ivStockOptimization As obj_OptimizeStock)

        InitializeComponent()
        SuspendLayout()

        Try
            ' A Nothing argument throws here, but the Catch below only logs it and shows it, so
            ' the form is still built with _OptimizeStock left Nothing.
            If ivStockOptimization Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivStockOptimization)))
            _OptimizeStock = New obj_OptimizeStock(ivStockOptimization)
            _OptimizeStock_Original = New obj_OptimizeStock(ivStockOptimization)

            Me.Size = My.Settings.wf_OptimizeStock_Size
            ' The saved location is stored relative to Rhino's main window and converted back to
            ' screen coordinates here.
            Me.Location = lib_Forms.FormToScreen(Rhino.RhinoApp.MainWindowHandle, My.Settings.wf_OptimizeStock_Location, Me.Size)

            Me.Text = MyPlugin.d.Get("Optimize stock")

            'btOK
            btOK.Text = MyPlugin.d.Get("OK")
            'btCancel
            btCancel.Text = MyPlugin.d.Get("Cancel")

            'Lato icone controlli
            _IconSize = pbObjects_Part.Size
            'Lato icone toolstrip
            _ToolStripIconSize = pbToolStrip.Size

            'Objects
            'gbObjects
            gbObjects.Text = MyPlugin.d.Get("Objects")
            'lbObjects_Part -> pbObjects_Part
            lbObjects_Part.Text = MyPlugin.d.Get("Part object")
            'lbObjects_OrientationPlane -> pbObjects_OrientationPlane
            lbObjects_OrientationPlane.Text = MyPlugin.d.Get("Orientation plane")

            'Options
            'gbOptions
            gbOptions.Text = MyPlugin.d.Get("Options")
            'lbOptions_MinimumStock
            lbOptions_MinimumStock.Text = MyPlugin.d.Get("Minimum stock")
            ' The decimals follow the plugin's millimetre tolerance resolution. The range is zero
            ' to effectively unbounded, so only negative stock is rejected.
            numOptions_MinimumStock.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_MinimumStock.Minimum = Decimal.Zero
            numOptions_MinimumStock.Maximum = Decimal.MaxValue
            'lbOptions_XAxis
            lbOptions_XAxis.Text = MyPlugin.d.Get("X Axis (±∠°)")
            'numOptions_XAxis
            numOptions_XAxis.DecimalPlaces = MyPlugin.AngleToleranceDegreesResolution
            ' Each axis angle is limited to a half turn either way, -180 to 180 degrees.
            numOptions_XAxis.Minimum = -180
            numOptions_XAxis.Maximum = 180
            'lbOptions_YAxis
            lbOptions_YAxis.Text = MyPlugin.d.Get("Y Axis (±∠°)")
            'numOptions_YAxis
            numOptions_YAxis.DecimalPlaces = MyPlugin.AngleToleranceDegreesResolution
            numOptions_YAxis.Minimum = -180
            numOptions_YAxis.Maximum = 180
            'lbOptions_ZAxis
            lbOptions_ZAxis.Text = MyPlugin.d.Get("Z Axis (±∠°)")
            'numOptions_ZAxis
            numOptions_ZAxis.DecimalPlaces = MyPlugin.AngleToleranceDegreesResolution
            numOptions_ZAxis.Minimum = -180
            numOptions_ZAxis.Maximum = 180
            'lbOptions_Increment
            lbOptions_Increment.Text = MyPlugin.d.Get("Increment")
            'numOptions_Increment
            numOptions_Increment.DecimalPlaces = MyPlugin.AngleToleranceDegreesResolution
            ' The increment cannot go below the plugin's angle tolerance, so the angular step is
            ' always positive.
            numOptions_Increment.Minimum = MyPlugin.AngleToleranceDegrees
            numOptions_Increment.Maximum = 180.0
            'lbOptions_ControlStep
            lbOptions_ControlStep.Text = MyPlugin.d.Get("Control step")
            'numOptions_ControlStep
            numOptions_ControlStep.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            ' The lower bound comes from obj_OptimizeStock's own constant, so the control and the
            ' object agree on the smallest step.
            numOptions_ControlStep.Minimum = obj_OptimizeStock._ControlStep_MinValue
            numOptions_ControlStep.Maximum = Decimal.MaxValue

            ' Toolbar icons are rendered at the size of the pbToolStrip placeholder, just as the
            ' control icons use the size of pbObjects_Part.
            tsStocks.ImageScalingSize = _ToolStripIconSize
            'tsStocks_Browse
            tsStocks_Browse.Text = MyPlugin.d.Get("Browse")
            tsStocks_Browse.Image = IconFactory.GetIcon(My.Resources.flatastic8_File_explorer_svg, NameOf(My.Resources.flatastic8_File_explorer_svg), _ToolStripIconSize)
            'tsStocks_Refresh
            tsStocks_Refresh.Text = MyPlugin.d.Get("Refresh")
            tsStocks_Refresh.Image = IconFactory.GetIcon(My.Resources.office5_refresh_svg, NameOf(My.Resources.office5_refresh_svg), _ToolStripIconSize)
            'tsStocks_Add
            tsStocks_Add.Text = MyPlugin.d.Get("Add")
            tsStocks_Add.Image = IconFactory.GetIcon(My.Resources.flatastic1_add_svg, NameOf(My.Resources.flatastic1_add_svg), _ToolStripIconSize)
            'tsStocks_Edit
            tsStocks_Edit.Text = MyPlugin.d.Get("Edit")
            tsStocks_Edit.Image = IconFactory.GetIcon(My.Resources.office1_edit_svg, NameOf(My.Resources.office1_edit_svg), _ToolStripIconSize)
            'tsStocks_Delete
            tsStocks_Delete.Text = MyPlugin.d.Get("Delete")
            tsStocks_Delete.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), _ToolStripIconSize)
            'lvStocks
            chStocks_Name.Text = MyPlugin.d.Get("Name")
            chStocks_Volume.Text = MyPlugin.d.Get("Volume")

            'ListView column width
            _lvStocks_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_OptimizeStock_lvStocks_ColumnsWidth)
            ' When no widths are saved, or fewer than there are columns, each missing column gets
            ' 60. For example, a saved "120" with two columns gives [120, 60].
            If _lvStocks_ColumnsWidth Is Nothing Then
                _lvStocks_ColumnsWidth = New List(Of Integer)
            End If
            For i = 0 To lvStocks.Columns.Count - 1
                If (_lvStocks_ColumnsWidth.Count - 1) < i Then
                    'Columns not defined!
                    _lvStocks_ColumnsWidth.Add(60)
                End If
                lvStocks.Columns(i).Width = _lvStocks_ColumnsWidth(i)
            Next

            _lvStocks_SortColumn = My.Settings.wf_OptimizeStock_lvStocks_SortColumn
            ' Saved order text that does not parse falls back to None. Blank text also leaves
            ' None, because the field already holds it.
            If Not String.IsNullOrWhiteSpace(My.Settings.wf_OptimizeStock_lvStocks_SortOrder) _
                AndAlso Not [Enum].TryParse(My.Settings.wf_OptimizeStock_lvStocks_SortOrder, _lvStocks_SortOrder) _
            Then
                _lvStocks_SortOrder = Nothing
            End If

            ' A sort is applied only when an order is stored and the saved column Name still
            ' matches a column key.
            If _lvStocks_SortOrder <> SortOrder.None Then
                Dim idx = lvStocks.Columns.IndexOfKey(_lvStocks_SortColumn)
                If idx >= 0 Then
                    Call lib_Forms.ListView_Sort(lvStocks, idx, _lvStocks_SortOrder)
                End If
            End If

            ' VB's "/" gives a Double, and the implicit conversion to Integer rounds to whole
            ' pixels. For example, an 803×600 form gives a 161×120 popup.
            _ThumbnailDialog = New wf_Thumbnail With {
                .Size = New Size(Me.Size.Width / 5, Me.Size.Height / 5)
            }

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, ".ctor")
            ' Construction errors are logged and also shown with their stack trace, and the form
            ' still opens.
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ResumeLayout()
    End Sub

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Setting None keeps the modal form open until OK or Cancel assigns a real result.
            DialogResult = Windows.Forms.DialogResult.None
            _Win32Handle = New lib_Forms.IntPrtToIWin32Window(Me.Handle)

            ' A blank OutputFlag means a plain display, so everything is loaded into the controls.
            ' A set flag is the state the form left when it hid itself for a pick.
            If String.IsNullOrWhiteSpace(_OutputFlag) Then
                _InputObject = Nothing
                _OutputFlag = Nothing
                Menu_ShowData()

            Else
                ' When the pick came from the edit dialog, a single obj_StockItem in InputObject
                ' is written back into that dialog before it is reopened. Any other content is
                ' dropped, but the dialog is still shown again.
                If _InputObject IsNot Nothing AndAlso _Dialog_EditStock IsNot Nothing Then
                    If TypeOf _InputObject Is List(Of Object) Then
                        Dim iList = DirectCast(_InputObject, List(Of Object))
                        If iList.Count = 1 AndAlso TypeOf iList(0) Is obj_StockItem Then
                            Dim os As obj_StockItem = iList(0)
                            _Dialog_EditStock.Stock = os
                        End If
                    End If

                    _InputObject = Nothing
                    _OutputFlag = Nothing
                    lib_Forms.ShowPickDialog(_Dialog_EditStock, Me, _Win32Handle, AddressOf EditStock_Deactivate)
                Else
                    _InputObject = Nothing
                    _OutputFlag = Nothing
                    ' For a part or plane pick, only validation reruns. This refreshes the status
                    ' icons and tooltips for the new selection, while the control values stay as
                    ' they were.
                    Menu_CheckData()
                End If

            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Me_Shown))
        End Try
    End Sub

    Private Sub Me_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        If _ThumbnailDialog IsNot Nothing Then
            ' Keeps the thumbnail popup at a fifth of the form's width and height after each
            ' resize.
            _ThumbnailDialog.Size = New Size(Me.Size.Width / 5, Me.Size.Height / 5)
        End If
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            My.Settings.wf_OptimizeStock_Size = Me.Size
            ' The location is saved relative to Rhino's main window, mirroring the conversion in
            ' the constructor. The sort column and order were already stored in
            ' lvStocks_ColumnClick.
            My.Settings.wf_OptimizeStock_Location = lib_Forms.ScreenToForm(Rhino.RhinoApp.MainWindowHandle, Me.Location)

            Dim cwList As New List(Of Integer)
            For i = 0 To lvStocks.Columns.Count - 1
                cwList.Add(lvStocks.Columns(i).Width)
            Next
            My.Settings.wf_OptimizeStock_lvStocks_ColumnsWidth = lib_Convert.ToStringCollection(cwList)

            My.Settings.Save()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Me_FormClosing))
        End Try
    End Sub

    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        RequestHelp()
    End Sub

    Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        ' Cancelling stops WinForms from entering its help-cursor mode, so the plugin's help opens
        ' directly.
        e.Cancel = True
        RequestHelp()
    End Sub

    Private Sub RequestHelp()
        ' Help is looked up by the plugin's last command together with this form's type.
        md_Plugin.OnHelp(MyPlugin.LastCommand, Me.GetType)
    End Sub

#End Region

#Region "Buttons"

    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        ' The form closes only when validation passes. Menu_CheckData also returns False while the
        ' form is hidden or _IsUpdating is set.
        If Menu_CheckData() Then
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

#End Region

#Region "Menu"

    ''' <summary>
    ''' Funzione di visualizzazione delle informazioni
    ''' </summary>
    Private Sub Menu_ShowData()
        ' _IsUpdating is held while the controls are written, so each ValueChanged skips
        ' Menu_CheckData and no partly updated values are copied back. A stored value outside a
        ' NumericUpDown's Minimum..Maximum throws, and the Catch then skips the list fill.
        Try
            _IsUpdating = True

            'Options
            'lbOptions_MinimumStock
            numOptions_MinimumStock.Value = _OptimizeStock.MinimumStock
            'lbOptions_XAxis
            numOptions_XAxis.Value = _OptimizeStock.XAxis
            'lbOptions_YAxis
            numOptions_YAxis.Value = _OptimizeStock.YAxis
            'lbOptions_ZAxis
            numOptions_ZAxis.Value = _OptimizeStock.ZAxis
            'numOptions_Increment
            numOptions_Increment.Value = _OptimizeStock.Increment
            'lbOptions_ControlStep
            numOptions_ControlStep.Value = _OptimizeStock.ControlStep

            lvStocks.Groups.Clear()
            lvStocks.Items.Clear()
            ' When no library is loaded yet but LibraryPath names an existing folder, this clicks
            ' Refresh, which starts the background load only if that button is enabled, and
            ' returns at once. The Exit Sub skips the reset below, so _IsUpdating stays True until
            ' the worker's completion runs this method again.
            If pStocksLibrary Is Nothing Then
                Dim di As DirectoryInfo = Nothing
                If lib_Parse.DirectoryInfoTryParse(_OptimizeStock.LibraryPath, di) Then
                    If di IsNot Nothing AndAlso di.Exists Then
                        tsStocks_Refresh.PerformClick()
                        Exit Sub
                    End If
                End If
            End If

            ' Rows and groups are rebuilt from scratch. Each row's check state comes from
            ' CheckedStocks, so checks made earlier survive a refresh.
            If pStocksLibrary IsNot Nothing Then
                For i = 0 To pStocksLibrary.Count - 1
                    Dim lvItem As ListViewItem = GetListViewItem(pStocksLibrary(i))
                    If lvItem IsNot Nothing Then
                        lvStocks.Items.Add(lvItem)
                    End If
                Next
            End If

            tsStocks_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))
        End Try

        ' The flag must be cleared first, because Menu_CheckData returns at once while it is True.
        _IsUpdating = False
        Menu_CheckData()
    End Sub

    ''' <summary>
    ''' Funzione verifica dati in ingresso
    ''' </summary>
    ''' <returns></returns>
    Private Function Menu_CheckData() As Boolean
        ' Does nothing and returns False while the form is hidden or being filled, so OK keeps its
        ' last state. Otherwise it counts problems, enables OK only at zero, and returns the same
        ' answer.
        If Not Me.Visible Then Return False
        If _IsUpdating Then Return False

        Dim err As Integer = 0
        Try
            ' Set while running so that control events raised here cannot call back into this
            ' method.
            _IsUpdating = True
            'pbObjects_Part
            If _OptimizeStock.Part = Guid.Empty Then
                pbObjects_Part.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), _IconSize)
                Tip.SetToolTip(lbObjects_Part, MyPlugin.d.Get("Objects missing."))
                Tip.SetToolTip(pbObjects_Part, MyPlugin.d.Get("Objects missing."))
                err += 1
            Else
                pbObjects_Part.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, NameOf(My.Resources.flatastic2_success_svg), _IconSize)
                Tip.SetToolTip(lbObjects_Part, "")
                Tip.SetToolTip(pbObjects_Part, "")
            End If
            'pbObjects_OrientationPlane
            If _OptimizeStock.OrientationPlane = Plane.Unset Then
                pbObjects_OrientationPlane.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), _IconSize)
                Tip.SetToolTip(lbObjects_OrientationPlane, MyPlugin.d.Get("Invalid plane."))
                Tip.SetToolTip(pbObjects_OrientationPlane, MyPlugin.d.Get("Invalid plane."))
                err += 1
            Else
                pbObjects_OrientationPlane.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, NameOf(My.Resources.flatastic2_success_svg), _IconSize)
                Dim maxRes As Integer = lib_Math.DoubleResolution(MyPlugin.ToleranceMillimeters)
                Dim ttText As String = MyPlugin.d.Get("Origin") & ": " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.Origin.X, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.Origin.Y, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.Origin.Z, maxRes, False, True) & Environment.NewLine _
                    & MyPlugin.d.Get("XAxis") & ": " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.XAxis.X, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.XAxis.Y, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.XAxis.Z, maxRes, False, True) & Environment.NewLine _
                    & MyPlugin.d.Get("YAxis") & ": " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.YAxis.X, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.YAxis.Y, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.YAxis.Z, maxRes, False, True) & Environment.NewLine _
                    & MyPlugin.d.Get("ZAxis") & ": " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.ZAxis.X, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.ZAxis.Y, maxRes, False, True) & ", " & lib_Utils.FormatNumber(_OptimizeStock.OrientationPlane.ZAxis.Z, maxRes, False, True)
                Tip.SetToolTip(lbObjects_OrientationPlane, ttText)
                Tip.SetToolTip(pbObjects_OrientationPlane, ttText)
            End If

            'lbOptions_MinimumStock
            _OptimizeStock.MinimumStock = numOptions_MinimumStock.Value
            'lbOptions_XAxis
            _OptimizeStock.XAxis = numOptions_XAxis.Value
            'lbOptions_YAxis
            _OptimizeStock.YAxis = numOptions_YAxis.Value
            'lbOptions_ZAxis
            _OptimizeStock.ZAxis = numOptions_ZAxis.Value
            'lbOptions_Increment
            _OptimizeStock.Increment = numOptions_Increment.Value
            'lbOptions_ControlStep
            _OptimizeStock.ControlStep = numOptions_ControlStep.Value

            ' At this point the six option values have been copied from the controls into
            ' _OptimizeStock. CheckedStocks is then rebuilt from every checked row whose Tag is a
            ' Guid, so unchecked or deleted rows drop out.
            _OptimizeStock.CheckedStocks.Clear()
            For i = 0 To lvStocks.Items.Count - 1
                If lvStocks.Items(i).Checked AndAlso
                    TypeOf lvStocks.Items(i).Tag Is Guid _
                Then
                    Dim itemID As Guid = lvStocks.Items(i).Tag
                    _OptimizeStock.CheckedStocks.Add(itemID)
                End If
            Next

            ' The object's own IsValid has the final say, beyond the part and plane checks above.
            If Not _OptimizeStock.IsValid Then
                err += 1
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Menu_CheckData))
            ' Any exception counts as an error, so OK is disabled rather than left enabled.
            err += 1
        End Try

        _IsUpdating = False
        btOK.Enabled = (err = 0)

        Return (err = 0)
    End Function

    ''' <summary>
    ''' Builds one row: the name, the volume with a cubed unit (for example "mm" becomes "mm3"), the
    ''' stock Id in Tag and a check taken from CheckedStocks. It creates the row's group when
    ''' missing, and returns Nothing for a Nothing item or on any exception.
    ''' </summary>
    Private Function GetListViewItem(item As obj_StockItem) As ListViewItem
        Try
            If item Is Nothing Then Return Nothing

            Dim lvItem As New ListViewItem(item.Name) With {
                .Font = New Font(Me.Font, FontStyle.Regular),
                .Tag = item.Id
            }

            Dim _Unit = lib_RhinoUtils.UnitsToShortString(item.Units) & "3"
            lvItem.SubItems.Add(lib_Utils.FormatNumber(item.MassProperties.Volume, MyPlugin.ToleranceMillimetersResolution, True, True) & " " & _Unit)

            ' A stock is shown checked only if its Id is already in CheckedStocks.
            Dim chkIndex = _OptimizeStock.CheckedStocks.IndexOf(item.Id)
            lvItem.Checked = (chkIndex >= 0)


            ' On the first pass a missing group is added. The next pass then finds it and attaches
            ' the row, so the loop ends only once lib_Forms.ListView_GroupIndexOf finds the group
            ' by item.Group.
            While True
                Dim igIndex As Integer = lib_Forms.ListView_GroupIndexOf(lvStocks.Groups, item.Group, True)
                If igIndex >= 0 Then
                    lvItem.Group = lvStocks.Groups(igIndex)
                    Exit While

                Else
                    Dim lvg As New ListViewGroup(item.Group) With {
                        .Tag = item.Group
                    }
                    lvStocks.Groups.Add(lvg)
                End If
            End While

            Return lvItem

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(GetListViewItem))
        End Try

        Return Nothing
    End Function

#End Region

#Region "Listview"

    ''' <summary>
    ''' Refresh and Add need LibraryPath to parse to an existing folder. Edit needs exactly one
    ''' selected row and Delete at least one. The status text shows checked rows against all rows,
    ''' for example "Checked items 2/5".
    ''' </summary>
    Private Sub tsStocks_UpdateStates()
        Try
            tsStocks_Browse.Enabled = True

            Dim di As DirectoryInfo = Nothing
            Call lib_Parse.DirectoryInfoTryParse(_OptimizeStock.LibraryPath, di)

            tsStocks_Refresh.Enabled = di IsNot Nothing AndAlso di.Exists
            tsStocks_Add.Enabled = tsStocks_Refresh.Enabled
            tsStocks_Edit.Enabled = (lvStocks.SelectedItems.Count = 1)
            tsStocks_Delete.Enabled = (lvStocks.SelectedItems.Count >= 1)

            ' Count the checked items in the listview.
            Dim chkl As Integer = 0
            For Each lvItem As ListViewItem In lvStocks.Items
                If lvItem.Checked Then chkl += 1
            Next
            ssStocks_Info.Text = String.Format(MyPlugin.d.Get("Checked items {0}/{1}"), chkl.ToString, lvStocks.Items.Count.ToString)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsStocks_UpdateStates))
        End Try

    End Sub

    Private Sub lvStocks_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvStocks.ColumnClick
        Try
            ' The column Name is stored because the constructor looks the saved column up by key
            ' with IndexOfKey.
            _lvStocks_SortColumn = lvStocks.Columns(e.Column).Name

            My.Settings.wf_OptimizeStock_lvStocks_SortColumn = _lvStocks_SortColumn

            ' lib_Forms.ListView_SortByColumn returns the order it applied, and that order is
            ' saved for the next time the form opens.
            _lvStocks_SortOrder = lib_Forms.ListView_SortByColumn(lvStocks, e.Column)
            My.Settings.wf_OptimizeStock_lvStocks_SortOrder = _lvStocks_SortOrder.ToString

            tsStocks_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvStocks_ColumnClick))
        End Try
    End Sub

    Private Sub lvStocks_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvStocks.ColumnWidthChanged
        Try
            ' Ignored during bulk updates. _lvStocks_ColumnsWidth was padded in the constructor to
            ' one entry per column, so the index below is always in range.
            If _IsUpdating Then Exit Sub

            If e.ColumnIndex >= 0 Then
                _lvStocks_ColumnsWidth(e.ColumnIndex) = lvStocks.Columns(e.ColumnIndex).Width
                My.Settings.wf_OptimizeStock_lvStocks_ColumnsWidth = lib_Convert.ToStringCollection(_lvStocks_ColumnsWidth)
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvStocks_ColumnWidthChanged))
        End Try
    End Sub

    Private Sub lvStocks_KeyDown(sender As Object, e As KeyEventArgs) Handles lvStocks.KeyDown
        Try
            ' Keyboard shortcuts go through the toolbar buttons with PerformClick, so each
            ' button's Enabled check still applies.
            If e.KeyCode = Keys.Insert Then
                tsStocks_Add.PerformClick()
            ElseIf e.KeyCode = Keys.F2 Then
                tsStocks_Edit.PerformClick()
            ElseIf e.KeyCode = Keys.F5 Then
                tsStocks_Refresh.PerformClick()
            ElseIf e.KeyCode = Keys.Delete Then
                tsStocks_Delete.PerformClick()

            ElseIf e.Control AndAlso e.KeyCode = Keys.A Then
                ' SuppressKeyPress keeps Ctrl+A and Ctrl+C from reaching the list as keystrokes.
                ' Ctrl+C copies the selected stock names, one per line.
                e.SuppressKeyPress = True
                For Each ltItem As ListViewItem In lvStocks.Items
                    ltItem.Selected = True
                Next

            ElseIf e.Control AndAlso e.KeyCode = Keys.C Then
                e.SuppressKeyPress = True
                If lvStocks.SelectedItems.Count > 0 Then
                    Dim lsText As New StringBuilder
                    For Each ltItem As ListViewItem In lvStocks.SelectedItems
                        lsText.AppendLine(ltItem.Text)
                    Next
                    Clipboard.SetText(lsText.ToString)
                End If
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvStocks_KeyDown))
        End Try
    End Sub

    Private Sub lvStocks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvStocks.SelectedIndexChanged
        Try
            If _IsUpdating Then Exit Sub
            tsStocks_UpdateStates()

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvStocks_SelectedIndexChanged))
        End Try
    End Sub

    Private Sub lvStocks_MouseMove(sender As Object, e As MouseEventArgs) Handles lvStocks.MouseMove
        Try
            ' The position is kept for lvStocks_ItemChecked, which uses it to tell checkbox clicks
            ' from other check toggles.
            _MouseLocation = e.Location

            Dim previewFile As FileInfo = Nothing
            Dim lvhti As ListViewHitTestInfo = DirectCast(sender, ListView).HitTest(e.X, e.Y)
            If lvhti.Item IsNot Nothing Then
                Dim lvItem As ListViewItem = lvhti.Item
                If lvItem.Tag IsNot Nothing AndAlso TypeOf lvItem.Tag Is Guid Then
                    Dim itemID As Guid = DirectCast(lvItem.Tag, Guid)
                    Dim idx = pStocksLibrary.IndexOf(itemID)
                    If idx >= 0 Then
                        ' Prefers "<LibraryPath>\<Name>.png" and falls back to
                        ' "<LibraryPath>\<Name>.3dm". For a stock named Bar20 it tries Bar20.png,
                        ' then Bar20.3dm.
                        previewFile = New FileInfo(_OptimizeStock.LibraryPath & String.Format("\{0}.png", pStocksLibrary(idx).Name))
                        If Not previewFile.Exists Then
                            previewFile = New FileInfo(_OptimizeStock.LibraryPath & String.Format("\{0}.3dm", pStocksLibrary(idx).Name))
                        End If
                    End If
                End If
            End If

            ' With no hovered item or no preview file, the popup is hidden.
            If previewFile Is Nothing OrElse Not previewFile.Exists Then
                If _ThumbnailDialog.Visible Then _ThumbnailDialog.Hide()
                Exit Sub
            End If

            If previewFile IsNot Nothing AndAlso previewFile.Exists Then
                _ThumbnailDialog.SetPreview(previewFile)
                If Not _ThumbnailDialog.Visible Then
                    _ThumbnailDialog.Show(Me)
                    Me.BringToFront()
                End If
                ' The popup follows the cursor, converted from list coordinates to screen
                ' coordinates.
                _ThumbnailDialog.Location = lvStocks.PointToScreen(New Point(e.X, e.Y))
            End If


        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvStocks_MouseMove))
        End Try
    End Sub

    Private Sub lvStocks_MouseLeave(sender As Object, e As EventArgs) Handles lvStocks.MouseLeave
        ' Leaving the list always hides the popup.
        If _ThumbnailDialog.Visible Then _ThumbnailDialog.Hide()
    End Sub

    Private Sub lvStocks_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lvStocks.ItemChecked
        ' Check changes made during bulk updates, or before the mouse has moved over the list, are
        ' ignored.
        If _IsUpdating Then Exit Sub
        If _MouseLocation.IsEmpty Then Exit Sub
        If e Is Nothing Then Exit Sub
        If e.Item Is Nothing Then Exit Sub

        Try
            _IsUpdating = True

            ' When lib_Forms.Listview_IsOnCheckBox says the last mouse position is not on a
            ' checkbox, the change is undone by toggling it back. The second ItemChecked this
            ' raises exits early, because _IsUpdating is True.
            If Not lib_Forms.Listview_IsOnCheckBox(_MouseLocation) Then
                e.Item.Checked = Not e.Item.Checked
            Else
                If TypeOf e.Item.Tag Is Guid Then
                    Dim itemID As Guid = e.Item.Tag
                    If pStocksLibrary.IndexOf(itemID) >= 0 Then
                        ' The flag is cleared before validating, because Menu_CheckData returns at
                        ' once while it is set. Validation then rebuilds CheckedStocks with the
                        ' new check.
                        _IsUpdating = False
                        Menu_CheckData()
                    End If
                End If
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(lvStocks_ItemChecked))
        End Try

        _IsUpdating = False

        ' Updates the "Checked items" count after any accepted or reverted check change.
        tsStocks_UpdateStates()

    End Sub

#End Region

#Region "Toolbar"

    Private Sub tsStocks_Browse_Click(sender As Object, e As EventArgs) Handles tsStocks_Browse.Click
        Try
            Using fbdlg As New FolderBrowserDialog With {
                .Description = MyPlugin.d.Get("Select stock library")
            }
                Dim diag As DialogResult = fbdlg.ShowDialog(_Win32Handle)
                If diag = Windows.Forms.DialogResult.OK Then
                    ' Refresh is enabled first, because its Click handler exits when the button is
                    ' disabled, so the new folder always gets loaded.
                    _OptimizeStock.LibraryPath = fbdlg.SelectedPath
                    tsStocks_Refresh.Enabled = True
                    tsStocks_Refresh.PerformClick()
                End If
            End Using

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsStocks_Browse_Click))
        End Try
    End Sub

    Private Sub tsStocks_Refresh_Click(sender As Object, e As EventArgs) Handles tsStocks_Refresh.Click
        Try
            ' A click while a load is still running is ignored.
            If Not tsStocks_Refresh.Enabled Then Exit Sub

            If Not bwLoadStocks.IsBusy Then
                Me.Cursor = Windows.Forms.Cursors.WaitCursor
                ' The main container is disabled, the icons are drawn greyed and OK is turned off
                ' while the worker runs. Refresh() repaints at once so the disabled look shows
                ' before the load starts.
                scMain.Enabled = False

                'pbObjects_Part
                If _OptimizeStock.Part = Guid.Empty Then
                    pbObjects_Part.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), _IconSize, IconFactory.eIconVariant.Disabled)
                Else
                    pbObjects_Part.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, NameOf(My.Resources.flatastic2_success_svg), _IconSize, IconFactory.eIconVariant.Disabled)
                End If
                'pbObjects_OrientationPlane
                If _OptimizeStock.OrientationPlane = Plane.Unset Then
                    pbObjects_OrientationPlane.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), _IconSize, IconFactory.eIconVariant.Disabled)
                Else
                    pbObjects_OrientationPlane.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, NameOf(My.Resources.flatastic2_success_svg), _IconSize, IconFactory.eIconVariant.Disabled)
                End If

                lvStocks.Items.Clear()

                btOK.Enabled = False

                Refresh()

                bwLoadStocks.RunWorkerAsync()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsStocks_Refresh_Click))
        End Try
    End Sub

    Private Sub tsStocks_Add_Click(sender As Object, e As EventArgs) Handles tsStocks_Add.Click
        Try
            If Not tsStocks_Add.Enabled Then Exit Sub

            ' The selection is cleared because EditStock_FormClosed replaces the selected row when
            ' there is one. An empty selection makes it append the new stock instead.
            lvStocks.SelectedItems.Clear()
            Stock_Add(Cursor.Position)

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsStocks_Add_Click))
        End Try
    End Sub

    Private Sub tsStocks_Edit_Click(sender As Object, e As EventArgs) Handles tsStocks_Edit.Click
        Try
            If Not tsStocks_Edit.Enabled Then Exit Sub

            If lvStocks.SelectedItems.Count = 1 Then
                Dim itemID As Guid = lvStocks.SelectedItems(0).Tag
                Dim idx As Integer = pStocksLibrary.IndexOf(itemID)
                If idx >= 0 Then
                    ' The edit dialog opens one and a half text lines below the cursor, so it does
                    ' not cover the row.
                    Dim pos As New Point(Cursor.Position.X, Cursor.Position.Y + (lvStocks.Font.Height * 1.5))
                    Stock_Edit(pStocksLibrary(idx), pos)
                End If
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsStocks_Edit_Click))
        End Try
    End Sub

    Private Sub tsStocks_Delete_Click(sender As Object, e As EventArgs) Handles tsStocks_Delete.Click
        Try
            If Not tsStocks_Delete.Enabled Then Exit Sub

            If lvStocks.SelectedItems.Count > 0 Then
                ' Only Yes deletes. No and Cancel still fall through to validation below.
                If MessageBox.Show(String.Format(MyPlugin.d.Get("Do you want to delete {0} items?"), lvStocks.SelectedItems.Count), RhinoApp.Name, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Dim errCount As Integer = 0
                    ' Rows are collected and removed only after the loop, because removing them
                    ' while walking SelectedItems would shift the indexes still being read.
                    Dim delItems As New List(Of ListViewItem)
                    For i = 0 To lvStocks.SelectedItems.Count - 1
                        If TypeOf lvStocks.SelectedItems(i).Tag Is Guid Then
                            Dim itemID As Guid = lvStocks.SelectedItems(i).Tag
                            Dim idx = pStocksLibrary.IndexOf(itemID)
                            If idx >= 0 Then
                                Dim pItem As obj_StockItem = pStocksLibrary.Item(idx)
                                ' A stock with no file on disk counts as a failure and stays in
                                ' the list.
                                If pItem.FilePath Is Nothing OrElse Not pItem.FilePath.Exists Then
                                    errCount += 1
                                    Continue For
                                End If

                                Try
                                    pItem.FilePath.Delete()
                                Catch
                                End Try
                                ' FileInfo caches Exists, so it is refreshed to see whether the
                                ' delete really happened, for example when the file was locked.
                                pItem.FilePath.Refresh()

                                If pItem.FilePath.Exists Then
                                    errCount += 1
                                Else
                                    ' The library entry is dropped only once its file is confirmed
                                    ' gone, keeping the list and the folder in step.
                                    pStocksLibrary.RemoveAt(idx)
                                    delItems.Add(lvStocks.SelectedItems(i))

                                End If

                            Else
                                errCount += 1
                            End If
                        End If
                    Next
                    For i = 0 To delItems.Count - 1
                        lvStocks.Items.Remove(delItems(i))
                    Next
                    If errCount > 0 Then
                        MessageBox.Show(String.Format(MyPlugin.d.Get("Unable to delete {0} items."), errCount), RhinoApp.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
                Menu_CheckData()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(tsStocks_Delete_Click))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs on the worker thread and replaces pStocksLibrary with the parsed folder, then waits
    ''' half a second. Exceptions are swallowed, so RunWorkerCompleted still runs and the previous
    ''' library stays in place.
    ''' </summary>
    Private Sub bwLoadStocks_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwLoadStocks.DoWork
        Try
            Dim locDir As DirectoryInfo = Nothing
            If lib_Parse.DirectoryInfoTryParse(_OptimizeStock.LibraryPath, locDir) Then
                pStocksLibrary = obj_StockList.ParseDirectory(locDir, True, MyPlugin.d)
                System.Threading.Thread.Sleep(500)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub bwLoadStocks_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwLoadStocks.RunWorkerCompleted
        Try
            scMain.Enabled = True

            ' Re-enables the form and fills the list from the newly loaded library.
            Menu_ShowData()

            Me.Cursor = Windows.Forms.Cursors.Default

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(bwLoadStocks_RunWorkerCompleted))
        End Try
    End Sub

#Region "Objects"

    Private Sub Objects_Part_Click(sender As Object, e As EventArgs) Handles lbObjects_Part.Click, pbObjects_Part.Click
        DialogResult = Windows.Forms.DialogResult.None
        ' Hides with OutputFlag "Stock_Select" and DialogResult None. Me_Shown later sees the flag
        ' and only revalidates.
        _OutputFlag = "Stock_Select"

        Me.Hide()
    End Sub

    Private Sub Objects_Part_MouseHover(sender As Object, e As EventArgs) Handles lbObjects_Part.MouseHover, pbObjects_Part.MouseHover
        Try
            ' Clears any earlier preview first, then selects the part in the active Rhino document
            ' as a highlight.
            ClearPreview()

            Dim pObj As RhinoObject = RhinoDoc.ActiveDoc.Objects.Find(_OptimizeStock.Part)
            If pObj IsNot Nothing Then
                pObj.Select(True)
                RhinoDoc.ActiveDoc.Views.Redraw()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Objects_Part_MouseHover))
        End Try
    End Sub

    Private Sub Objects_LastOrientation_Click(sender As Object, e As EventArgs) Handles lbObjects_OrientationPlane.Click, pbObjects_OrientationPlane.Click
        DialogResult = Windows.Forms.DialogResult.None
        ' Hides with OutputFlag "LastOrientation_Select". Me_Shown handles it like the part pick.
        _OutputFlag = "LastOrientation_Select"

        Me.Hide()
    End Sub

    Private Sub Objects_LastOrientation_MouseHover(sender As Object, e As EventArgs) Handles lbObjects_OrientationPlane.MouseHover, pbObjects_OrientationPlane.MouseHover
        Try
            ClearPreview()

            ' Draws the plane through the plugin's display list only when it is valid.
            ' ClearPreview removes it again.
            If _OptimizeStock.OrientationPlane.IsValid Then
                Dim dispObj As New obj_DisplayObjectItem(True) With {
                    .Object = _OptimizeStock.OrientationPlane
                }
                MyPlugin.Display.OnCmdDrawObjs.Add(dispObj)
                RhinoDoc.ActiveDoc.Views.Redraw()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Objects_LastOrientation_MouseHover))
        End Try

    End Sub

    Private Sub Objects_MouseLeave(sender As Object, e As EventArgs) Handles lbObjects_Part.MouseLeave, lbObjects_OrientationPlane.MouseLeave,
                                                                             pbObjects_Part.MouseLeave, pbObjects_OrientationPlane.MouseLeave
        ClearPreview()
    End Sub

    ''' <summary>
    ''' Clears both kinds of preview: the extra drawn objects and the selection. This unselects
    ''' every object in the active document, not just the part.
    ''' </summary>
    Private Sub ClearPreview()
        Try
            MyPlugin.Display.OnCmdDrawObjs.Clear()
            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(ClearPreview))
        End Try
    End Sub

#End Region

#Region "Options"

    Private Sub Options_Numeric_ValueChanged(sender As Object, e As EventArgs) Handles numOptions_MinimumStock.ValueChanged, numOptions_XAxis.ValueChanged, numOptions_YAxis.ValueChanged, numOptions_ZAxis.ValueChanged, numOptions_Increment.ValueChanged, numOptions_ControlStep.ValueChanged
        ' Any option change revalidates, which also copies the new value into _OptimizeStock. This
        ' is skipped while the controls are being filled.
        Menu_CheckData()
    End Sub

    Private Sub Options_Numeric_GotFocus(sender As Object, e As EventArgs) Handles numOptions_MinimumStock.GotFocus, numOptions_XAxis.GotFocus, numOptions_YAxis.GotFocus, numOptions_ZAxis.GotFocus, numOptions_Increment.GotFocus, numOptions_ControlStep.GotFocus
        Try
            Dim oNum As NumericUpDown = DirectCast(sender, NumericUpDown)

            oNum.Select()
            ' Selects the whole text on focus, so typing replaces the value instead of inserting
            ' into it.
            oNum.Select(0, oNum.Text.Length)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Options_Numeric_GotFocus))
        End Try
    End Sub

#End Region

#Region "Stocks"

    Private Sub Stock_Edit(ivItem As obj_StockItem, ivMenuPosition As System.Drawing.Point)
        Try
            ' A dialog is created only if none exists. An existing one is reused with its current
            ' stock, and ivItem is not used in that case.
            If _Dialog_EditStock Is Nothing Then
                _Dialog_EditStock = New wf_Stock_Edit(ivItem, pStocksLibrary, ivMenuPosition)
            End If
            AddHandler _Dialog_EditStock.FormClosed, AddressOf EditStock_FormClosed
            AddHandler _Dialog_EditStock.Deactivate, AddressOf EditStock_Deactivate

            ' Deactivate is passed to ShowPickDialog too, so a request inside the edit dialog to
            ' pick an object can hide this form.
            lib_Forms.ShowPickDialog(_Dialog_EditStock, Me, _Win32Handle, AddressOf EditStock_Deactivate)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Stock_Edit))
        End Try

        lvStocks.Focus()
    End Sub

    Private Sub Stock_Add(ivMenuPosition As System.Drawing.Point)
        ' The default name counts the library. For example, 4 stocks give "item #5", placed in the
        ' "Default" group; both texts go through the translator.
        Dim osi As New obj_StockItem(True) With {
            .Name = MyPlugin.d.Get("item #") & (pStocksLibrary.Count + 1),
            .Group = MyPlugin.d.Get("Default")
        }
        Stock_Edit(osi, ivMenuPosition)
    End Sub

    Private Sub EditStock_Deactivate(sender As Object, e As EventArgs)
        Try
            ' When the edit dialog is left wanting an object pick, this form copies the flag and
            ' the dialog's stock into InputObject and hides. Me_Shown reverses this.
            If _Dialog_EditStock.OutputFlag = "Object_Select" Then
                _OutputFlag = _Dialog_EditStock.OutputFlag
                _InputObject = New List(Of Object) From {_Dialog_EditStock.Stock}
                Me.Hide()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(EditStock_Deactivate))
        End Try
    End Sub

    Private Sub EditStock_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            ' Only OK saves. In every case the Finally disposes the dialog, and the form is made
            ' visible again.
            If _Dialog_EditStock.DialogResult = Windows.Forms.DialogResult.OK Then
                Dim locFileOG As FileInfo = Nothing

                Dim locFile As New FileInfo(_OptimizeStock.LibraryPath & "\" & _Dialog_EditStock.Stock.Name & ".xml")
                ' The stock is written to a temporary file beside it first, so a failed write
                ' leaves the existing files in place.
                Dim locFileTmp As New FileInfo(locFile.FullName & ".tmp")
                Dim sErr As String = lib_FileIO.WriteTextFile(_Dialog_EditStock.Stock.ToXML(MyPlugin.ToleranceMillimetersResolution), locFileTmp.FullName)
                If Not String.IsNullOrWhiteSpace(sErr) Then Throw New Exception(sErr)

                ' Clears any file already at the new name before moving the written file there.
                ' If the user declines, nothing is moved.
                If Not DeleteFile(locFile) Then
                    locFileTmp.Delete()
                    Exit Try
                End If
                locFileTmp.MoveTo(locFile.FullName)

                ' The stock file is "<LibraryPath>\<Name>.xml". The file under the original name
                ' is removed last, so a renamed stock leaves no old file behind. A new stock has
                ' an empty original name, so nothing is deleted.
                If Not String.IsNullOrWhiteSpace(_Dialog_EditStock.Stock_Original.Name) Then
                    locFileOG = New FileInfo(_OptimizeStock.LibraryPath & "\" & _Dialog_EditStock.Stock_Original.Name & ".xml")
                    If Not String.Equals(locFileOG.FullName, locFile.FullName, StringComparison.OrdinalIgnoreCase) Then DeleteFile(locFileOG)
                End If

                ' Re-reads the file just written, so the row and the library entry reflect what
                ' was actually saved.
                Dim locStock As obj_StockItem = obj_StockItem.ParseFile(locFile)
                If locStock Is Nothing Then
                    Throw New Exception("947b3757-8c8c-49f0-939b-b5e89276739c; obj_StockItem.ParseFile = False")
                End If

                Dim lvItem As ListViewItem = GetListViewItem(locStock)
                If lvItem IsNot Nothing Then
                    ' A selected row means an edit, so that row is replaced in place and the
                    ' library entry with the same Id is updated. With no selection the stock is
                    ' new, so it is appended to the list and the library.
                    If lvStocks.SelectedItems.Count > 0 Then
                        lvStocks.Items(lvStocks.SelectedItems.Item(0).Index) = lvItem
                        lvItem.Selected = True
                        lvStocks.SelectedItems(0).EnsureVisible()
                        lvStocks.SelectedItems(0).Selected = True

                        Dim idx = pStocksLibrary.IndexOf(locStock.Id)
                        If idx >= 0 Then pStocksLibrary.UpdateAt(idx, locStock)

                    Else
                        lvStocks.Items.Add(lvItem)
                        lvItem.EnsureVisible()
                        lvItem.Selected = True

                        pStocksLibrary.Add(locStock)
                    End If
                End If
                ' Revalidates, so CheckedStocks and the OK state follow the new or changed row.
                Menu_CheckData()
            End If

        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(EditStock_FormClosed))
        Finally
            ' Disposing and clearing the field makes the next Stock_Edit build a fresh dialog for
            ' whichever stock it is given.
            _Dialog_EditStock.Dispose()
            _Dialog_EditStock = Nothing
        End Try

        ' The form may still be hidden from an object pick, so it is shown again.
        If Not Me.Visible Then
            Me.Visible = True
        End If

        lvStocks.Focus()
    End Sub

#End Region

    ''' <summary>
    ''' Returns True when the file is absent or was deleted, and False for Nothing. Retry loops;
    ''' Abort and Ignore return False. A failed Delete, such as a locked file, shows the same
    ''' prompt.
    ''' </summary>
    Private Function DeleteFile(ivFileInf As FileInfo) As Boolean
        Try
            If ivFileInf Is Nothing Then Exit Try
            ivFileInf.Refresh()
            ' Tries again only on Retry, so the loop ends on success, Abort or Ignore.
            Do While True
                If ivFileInf.Exists Then
                    Try
                        ivFileInf.Delete()
                    Catch
                    End Try
                    ' Exists is cached by FileInfo and must be refreshed after Delete to see the
                    ' real state.
                    ivFileInf.Refresh()
                End If
                If ivFileInf.Exists Then
                    If MessageBox.Show(String.Format(MyPlugin.d.Get("Unable to delete the file '{0}'."), ivFileInf.FullName), MyPlugin.d.Get("Error"), MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning) = DialogResult.Retry Then
                        Continue Do
                    Else
                        Return False
                    End If
                Else
                    Exit Do
                End If
            Loop

            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function

End Class
End Namespace
