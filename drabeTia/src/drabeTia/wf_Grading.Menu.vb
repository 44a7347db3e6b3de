' Checks the grading dialog's inputs and keeps the form and the _Grading object in step with each
' other. Menu_CheckData walks the sections in a fixed order: origin, copy vector, bottom, ball,
' objects to grade, dimensions, range, increments, sizes and groups. It paints a success or
' failure icon and tooltip for each, copies control values into _Grading, rebuilds the size list
' when the inputs changed, and enables OK only when no error was counted. The GetListViewItem
' overloads build the list rows whose Tags it reads back, and the ts*_UpdateStates subs refresh
' toolbar buttons and status text. The snapshots _Grading_Last and _Increments_Last, taken at the
' end of each pass, drive change detection on the next pass, while _IsUpdating stops re-entry.
Imports System.IO
Imports [lib].net
Imports [lib].rhino.net

Namespace drabeTia

  Partial Friend Class wf_Grading
    Inherits Form

#Region "Menu"

    ''' <summary>
    ''' Returns True only when cntErrors stays zero and sets btOK.Enabled to the same result. It
    ''' returns False without touching anything while the form is hidden or a pass is already
    ''' running, so change events raised by the control assignments below cannot start a nested
    ''' pass.
    ''' </summary>
    Private Function Menu_CheckData() As Boolean
      If Not Me.Visible Then Return False
      If _IsUpdating Then Return False
      ' Each failed check adds one. Later sections test cntErrors = 0, so a failure early in the
      ' chain disables every section that depends on it.
      Dim cntErrors As Integer = 0

      Try
        ' The Catch swallows every exception, so the reset after End Try is always reached and the
        ' guard cannot stay stuck on True.
        _IsUpdating = True

        'Objects
        If Not _Grading.Origin.IsValid Then
          cntErrors += 1
          Me.pbObjects_Origin.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize)
          Tip.SetToolTip(Me.lbObjects_Origin, MyPlugin.d.Get("Invalid point."))
          Tip.SetToolTip(Me.pbObjects_Origin, MyPlugin.d.Get("Invalid point."))
        Else
          Me.pbObjects_Origin.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize)

          ' The number of decimals shown in the tooltips comes from the plugin tolerance, so
          ' coordinates are never printed finer than the tolerance.
          Dim intRes As Integer = [lib].net.lib_Math.DoubleResolution(MyPlugin.ToleranceMillimeters)
          Dim str As String = [lib].net.lib_Utils.FormatNumber(_Grading.Origin.X, intRes, False, True) & ", " &
            [lib].net.lib_Utils.FormatNumber(_Grading.Origin.Y, intRes, False, True) & ", " &
            [lib].net.lib_Utils.FormatNumber(_Grading.Origin.Z, intRes, False, True)
          Tip.SetToolTip(Me.lbObjects_Origin, str)
          Tip.SetToolTip(Me.pbObjects_Origin, str)
        End If

        ' The copy vector line is anchored at the origin, so its panel stays disabled until the
        ' origin is valid.
        If Not _Grading.Origin.IsValid Then
          Me.pnObjects_CopyVector.Enabled = False
          Me.pbObjects_CopyVector.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, [lib].net.IconFactory.eIconVariant.Disabled)
        Else
          Me.pnObjects_CopyVector.Enabled = True

          ' The line runs from the origin along CopyVector, and its length is shown in the
          ' tooltip. An invalid or too short vector only changes the icon and tooltip; it does not
          ' add to cntErrors.
          Dim ln As New Rhino.Geometry.Line(_Grading.Origin, _Grading.CopyVector)
          If Not ln.IsValid OrElse ln.Length < MyPlugin.ToleranceMillimeters Then
            Me.pbObjects_CopyVector.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize)
            Tip.SetToolTip(Me.lbObjects_CopyVector, MyPlugin.d.Get("Invalid vector."))
            Tip.SetToolTip(Me.pbObjects_CopyVector, MyPlugin.d.Get("Invalid vector."))
          Else
            Me.pbObjects_CopyVector.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize)

            Dim intRes As Integer = [lib].net.lib_Math.DoubleResolution(MyPlugin.ToleranceMillimeters)
            Dim str As String = [lib].net.lib_Utils.FormatNumber(ln.Length, intRes, False, True)
            Tip.SetToolTip(Me.lbObjects_CopyVector, str)
            Tip.SetToolTip(Me.pbObjects_CopyVector, str)
          End If
        End If

        ' Up to this point only the origin check can have counted an error, so the Groups tab
        ' depends on the origin alone.
        Me.tpGroups.Enabled = (cntErrors = 0)


        ' Bottom, then ball, then objects to grade form a chain, and a missing link disables the
        ' panels after it. A hidden picture box skips its check: an empty Bottom with
        ' pbObjects_Bottom hidden takes the Else branch as if it were set.
        If _Grading.Bottom = Guid.Empty AndAlso Me.pbObjects_Bottom.Visible Then
          cntErrors += 1
          Tip.SetToolTip(Me.lbObjects_Bottom, MyPlugin.d.Get("Objects missing."))
          Tip.SetToolTip(Me.pbObjects_Bottom, MyPlugin.d.Get("Objects missing."))
          Me.pbObjects_Bottom.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize)
          Me.pnObjects_Ball.Enabled = False
          Me.pbObjects_Ball.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, [lib].net.IconFactory.eIconVariant.Disabled)
          Me.pnObjects_ObjsToGrade.Enabled = False
          Me.pbObjects_ObjsToGrade.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, [lib].net.IconFactory.eIconVariant.Disabled)
        Else
          ' An empty string clears the tooltip that an earlier failed pass may have set.
          Tip.SetToolTip(Me.lbObjects_Bottom, "")
          Tip.SetToolTip(Me.pbObjects_Bottom, "")
          Me.pbObjects_Bottom.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize)
          Me.pnObjects_Ball.Enabled = True

          If _Grading.Ball = Guid.Empty AndAlso Me.pbObjects_Ball.Visible Then
            cntErrors += 1
            Tip.SetToolTip(Me.lbObjects_Ball, MyPlugin.d.Get("Objects missing."))
            Tip.SetToolTip(Me.pbObjects_Ball, MyPlugin.d.Get("Objects missing."))
            Me.pbObjects_Ball.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize)
            Me.pnObjects_ObjsToGrade.Enabled = False
            Me.pbObjects_ObjsToGrade.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, [lib].net.IconFactory.eIconVariant.Disabled)

          Else
            Tip.SetToolTip(Me.lbObjects_Ball, "")
            Tip.SetToolTip(Me.pbObjects_Ball, "")
            Me.pbObjects_Ball.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize)
            Me.pnObjects_ObjsToGrade.Enabled = True

            ' A Nothing list and an empty list both count as missing objects.
            If _Grading.ObjsToGrade Is Nothing OrElse _Grading.ObjsToGrade.Count = 0 Then
              cntErrors += 1
              Tip.SetToolTip(Me.lbObjects_ObjsToGrade, MyPlugin.d.Get("Objects missing."))
              Tip.SetToolTip(Me.pbObjects_ObjsToGrade, MyPlugin.d.Get("Objects missing."))
              Me.pbObjects_ObjsToGrade.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize)

            Else
              Tip.SetToolTip(Me.lbObjects_ObjsToGrade, "")
              Tip.SetToolTip(Me.pbObjects_ObjsToGrade, "")
              Me.pbObjects_ObjsToGrade.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize)
            End If
          End If
        End If

        'Dimensions
        If cntErrors = 0 Then
          ' CompareObjs returns False on the first pass, because _Grading_Last is Nothing, and
          ' whenever the picked object ids changed. Only then are the dimensions recomputed and
          ' pushed into the numeric controls. A failed UpdateDimensions counts one error and skips
          ' the field check.
          If Not CompareObjs(_Grading, _Grading_Last) Then
            If _Grading.UpdateDimensions = True Then
              Me.numDimensions_Length.Value = _Grading.Dimensions.Length
              Me.numDimensions_Width.Value = _Grading.Dimensions.Width
              Me.numDimensions_Height.Value = _Grading.Dimensions.Height
            Else
              cntErrors += 1
            End If
          End If

          'Fields
          If cntErrors = 0 AndAlso _Grading.Type <> obj_GradingIO.eGradingType.Lathe Then
            Me.gbDimensions.Enabled = True
            _Grading.Dimensions.Length = Me.numDimensions_Length.Value
            _Grading.Dimensions.Width = Me.numDimensions_Width.Value
            _Grading.Dimensions.Height = Me.numDimensions_Height.Value
            If Not _Grading.Dimensions.IsValid() OrElse _Grading.Dimensions.Length < MyPlugin.ToleranceMillimeters OrElse _Grading.Dimensions.Width < MyPlugin.ToleranceMillimeters OrElse _Grading.Dimensions.Height < 0 Then
              cntErrors += 1
              Me.gbDimensions.ForeColor = Color.Red
              Tip.SetToolTip(Me.gbDimensions, MyPlugin.d.Get("Invalid dimensions."))
            Else
              Me.gbDimensions.ForeColor = SystemColors.WindowText
              Tip.SetToolTip(Me.gbDimensions, "")
            End If
          End If
        Else
          ' When any object check fails, the dimensions are zeroed and locked, so stale numbers
          ' cannot be graded.
          Me.gbDimensions.Enabled = False
          Me.gbDimensions.ForeColor = SystemColors.WindowText
          Tip.SetToolTip(Me.gbDimensions, "")
          Me.numDimensions_Length.Value = 0D
          Me.numDimensions_Width.Value = 0D
          Me.numDimensions_Height.Value = 0D
        End If

        'Range
        _Grading.Range.Reference = Me.numRange_ReferenceSize.Value
        ' The range is copied from the controls on every pass, even after earlier errors, so
        ' _Grading always reflects what the form shows.
        _Grading.Range.Step = Me.numRange_Step.Value
        _Grading.Range.Start = Me.numRange_StartSize.Value
        _Grading.Range.End = Me.numRange_EndSize.Value
        If Not _Grading.Range.IsValid() Then
          cntErrors += 1
          Me.gbRange.ForeColor = Color.Red
          Tip.SetToolTip(Me.gbRange, MyPlugin.d.Get("Invalid range."))
        Else
          Me.gbRange.ForeColor = SystemColors.WindowText
          Tip.SetToolTip(Me.gbRange, "")
        End If

        'Increments
        _Grading.Increments = Guid.Empty
        ' Only the first checked row with a Guid Tag is taken, in list order. If no row qualifies,
        ' Increments stays Guid.Empty and one error is counted.
        For i As Integer = 0 To Me.lvIncrements.Items.Count - 1
          If Me.lvIncrements.Items(i).Checked AndAlso TypeOf Me.lvIncrements.Items(i).Tag Is Guid Then
            _Grading.Increments = CType(Me.lvIncrements.Items(i).Tag, Guid)
            Exit For
          End If
        Next
        If _Grading.Increments = Guid.Empty Then cntErrors += 1

        'Sizes
        Dim intIndex As Integer = -1

        ' With no grading systems loaded, intIndex stays -1 and the pass counts an error, which
        ' keeps the Sizes tab disabled below.
        If pGradingSystems Is Nothing Then
          cntErrors += 1
        Else
          intIndex = pGradingSystems.IndexOf(_Grading.Increments)
        End If
        tsIncrements_UpdateStates()

        ' Any error so far clears the size rows, so the rebuild at the end of this section leaves
        ' _Grading.Sizes empty.
        If cntErrors > 0 Then
          Me.tpSizes.Enabled = False
          Me.lvSizes.Items.Clear()
        Else
          Me.tpSizes.Enabled = True

          ' The empty Then branch keeps the current rows, and with them the user's checks and
          ' edits. It applies when dimensions, range and the selected grading system all match the
          ' last snapshot within 0.01 and sizes already exist. Any difference beyond 0.01 forces a
          ' recompute.
          If _Grading.Dimensions.IsEqual(_Grading_Last?.Dimensions, 0.01) AndAlso
           _Grading.Range.IsEqual(_Grading_Last?.Range, 0.01) AndAlso
           pGradingSystems(intIndex).IsEqual(_Increments_Last, 0.01) AndAlso
           _Grading.Sizes.Count <> 0 Then

          Else
            Dim intIncrementsIndex As Integer = pGradingSystems.IndexOf(_Grading.Increments)
            If intIncrementsIndex >= 0 Then

              Dim GrdTmp As obj_GradingSystemItem = pGradingSystems(intIncrementsIndex)
              ' SizeTable systems are graded from their fixed size list; every other type is
              ' graded from its increments.
              If GrdTmp.Type = obj_GradingSystemItem.eType.SizeTable Then

                _Grading.Sizes = lib_Grading.Grading_Compute(_Grading.Range, _Grading.Dimensions, GrdTmp.Sizes, MyPlugin.ToleranceMillimeters)


              Else
                _Grading.Sizes = lib_Grading.Grading_Compute(_Grading.Range, _Grading.Dimensions, GrdTmp.Increments, MyPlugin.ToleranceMillimeters)

              End If

              ' The rows are replaced only when the computation yields at least one size.
              ' Otherwise the previous rows stay in place.
              If _Grading.Sizes IsNot Nothing AndAlso _Grading.Sizes.Count > 0 Then
                Me.lvSizes.Items.Clear()
                For si As Integer = 0 To _Grading.Sizes.Count - 1
                  Dim e As ListViewItem = GetListViewItem(_Grading.Sizes(si))
                  If e IsNot Nothing Then
                    Me.lvSizes.Items.Add(e)
                  End If
                Next
              End If
            End If
          End If
        End If

        ' The list view is the source of truth here. _Grading.Sizes is rebuilt from the row Tags,
        ' and each checkbox is written onto the Enabled of the object held in that row's Tag.
        If _Grading.Sizes Is Nothing Then _Grading.Sizes = New obj_SizeList
        _Grading.Sizes.Clear()
        For i = 0 To Me.lvSizes.Items.Count - 1
          If TypeOf Me.lvSizes.Items(i).Tag Is obj_SizeItem Then

            Dim Size As obj_SizeItem = CType(Me.lvSizes.Items(i).Tag, obj_SizeItem)
            Size.Enabled = Me.lvSizes.Items(i).Checked
            _Grading.Sizes.Add(Size)
          End If
        Next
        ' The toolbar is refreshed only after the rows are final, so its counts match the list.
        tsSizes_UpdateStates()

        'Groups
        _Grading.Groups.Clear()
        For i = 0 To Me.lvGroups.Items.Count - 1
          If TypeOf Me.lvGroups.Items(i).Tag Is obj_GradingGroupItem Then
            _Grading.Groups.Add(CType(Me.lvGroups.Items(i).Tag, obj_GradingGroupItem))
          End If
        Next
        tsGroups_UpdateStates()

        ' These copies become the baseline for the change checks at the next pass, so they must be
        ' taken after _Grading has been fully updated.
        If pGradingSystems Is Nothing Then
          _Increments_Last = Nothing
        Else
          _Increments_Last = New obj_GradingSystemItem(pGradingSystems(intIndex))
        End If
        _Grading_Last = New obj_Grading(_Grading)

        ' The object's own validity is checked last, on top of the per-section checks.
        If Not _Grading.IsValid Then cntErrors += 1

      Catch ex As Exception
        ' An exception is logged and counts as one error, which leaves OK disabled.
        MyPlugin.LogEvent(ex.Message, "Menu_CheckData")
        cntErrors += 1
      End Try
      _IsUpdating = False

      Me.btOK.Enabled = (cntErrors = 0)
      Return (cntErrors = 0)

    End Function


#End Region

#Region "MenuItem"
    ''' <summary>
    ''' Builds a row for a grading system. Its Tag is the system Id, which Menu_CheckData reads back
    ''' as the selected increments, and it is checked when that Id is the current selection. Returns
    ''' Nothing for a Nothing item or after a logged exception.
    ''' </summary>
    Private Function GetListViewItem(item As obj_GradingSystemItem) As ListViewItem
      Try
        If item Is Nothing Then Exit Try

        Dim Item_Lv As New ListViewItem(item.Name) With {.Font = New Font(Me.Font, Nothing), .Tag = item.Id}
        Item_Lv.SubItems.Add(item.Type.ToString)

        If item.Type = obj_GradingSystemItem.eType.Increment Then
          Item_Lv.SubItems.Add(item.Increments.ToString(MyPlugin.ToleranceMillimetersResolution, ", "))
        Else
          Item_Lv.SubItems.Add("-")
        End If

        Item_Lv.Checked = (_Grading.Increments = item.Id)

        Dim intIndex As Integer
        ' The loop looks up the group by its name. If it is missing, the loop adds it and tries
        ' again, so the second try always finds it and exits.
        Do
          intIndex = lib_Forms.ListView_GroupIndexOf(Me.lvIncrements.Groups, item.Group, True)
          If intIndex >= 0 Then
            Item_Lv.Group = Me.lvIncrements.Groups(intIndex)
            Exit Do
          Else
            Dim group As New ListViewGroup(item.Group) With {.Tag = item.Group}
            Me.lvIncrements.Groups.Add(group)
          End If
        Loop

        Return Item_Lv
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "GetListViewItem")
      End Try

      Return Nothing
    End Function
    ''' <summary>
    ''' Builds a size row whose Tag is the obj_SizeItem itself. Lathe gradings show two dimensions
    ''' and other types show three.
    ''' </summary>
    Private Function GetListViewItem(item As obj_SizeItem) As ListViewItem
      Try
        If item Is Nothing Then Exit Try
        Dim Item_Lv As New ListViewItem(lib_Utils.FormatNumber(item.Size, 2, False, True)) With {.Font = New Font(Me.Font, Nothing), .Tag = item}
        If _Grading.Type = obj_GradingIO.eGradingType.Lathe Then
          Item_Lv.SubItems.Add(lib_Utils.FormatNumber(item.Dimensions.Length, MyPlugin.ToleranceMillimetersResolution, False, True) & "," & lib_Utils.FormatNumber(item.Dimensions.Width, MyPlugin.ToleranceMillimetersResolution, False, True))
        Else
          Item_Lv.SubItems.Add(lib_Utils.FormatNumber(item.Dimensions.Length, MyPlugin.ToleranceMillimetersResolution(), False, True) & "," & lib_Utils.FormatNumber(item.Dimensions.Width, MyPlugin.ToleranceMillimetersResolution, False, True) & "," & lib_Utils.FormatNumber(item.Dimensions.Height, MyPlugin.ToleranceMillimetersResolution, False, True))
        End If

        ' Sizes are matched to the reference by their two-decimal text, so a size that rounds to
        ' the same text as the reference counts as the reference. That row is greyed and unchecked
        ' whatever its Enabled value, so Menu_CheckData writes Enabled = False back for it.
        If lib_Utils.FormatNumber(_Grading.Range.Reference, 2, False, True) = lib_Utils.FormatNumber(item.Size, 2, False, True) Then
          Item_Lv.ForeColor = Color.Gray
          Item_Lv.Checked = False
        Else
          Item_Lv.Checked = item.Enabled
        End If


        Return Item_Lv
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "GetListViewItem")
      End Try
      Return Nothing
    End Function
    ''' <summary>
    ''' Builds a group row. The scale value is shown only for Custom scales; other scale types show
    ''' "-".
    ''' </summary>
    Private Function GetListViewItem(item As obj_GradingGroupItem) As ListViewItem
      Try
        If item Is Nothing Then Exit Try
        Dim Item_Lv As New ListViewItem(item.Name) With {.Font = New Font(Me.Font, Nothing), .Tag = item}
        Item_Lv.SubItems.Add(item.ScaleInfo.ScaleType.ToString)
        If item.ScaleInfo.ScaleType = obj_GroupScaleInfo.eScaleType.Custom Then
          Item_Lv.SubItems.Add(lib_Utils.FormatNumber(item.ScaleInfo.CustomScale, MyPlugin.ToleranceMillimetersResolution, False, True))
        Else
          Item_Lv.SubItems.Add("-")
        End If

        Return Item_Lv
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "GetListViewItem")
      End Try
      Return Nothing
    End Function

    ''' <summary>
    ''' Update the States of the ToolStrip/ListView
    ''' </summary>
    Private Sub tsIncrements_UpdateStates()
      ' Browse is always available. Refresh and Add need LibraryPath to parse to an existing
      ' directory, Edit needs exactly one selected row, and Delete needs at least one.
      Try
        'ToolStripInfo
        Dim intCntChecked As Integer = 0
        For Each i As ListViewItem In Me.lvIncrements.Items
          If i.Checked Then intCntChecked += 1
        Next
        Me.tsIncrements_Browse.Enabled = True
        Dim di As DirectoryInfo = Nothing
        lib_Parse.DirectoryInfoTryParse(_Grading.LibraryPath, di)
        Me.tsIncrements_Refresh.Enabled = (di IsNot Nothing AndAlso di.Exists)
        Me.tsIncrements_Add.Enabled = Me.tsIncrements_Refresh.Enabled
        Me.tsIncrements_Edit.Enabled = Me.lvIncrements.SelectedItems.Count = 1
        Me.tsIncrements_Delete.Enabled = Me.lvIncrements.SelectedItems.Count >= 1
        Me.ssIncrements_Info.Text = String.Format(MyPlugin.d.Get("Checked items: {0}/{1}"), intCntChecked, Me.lvIncrements.Items.Count.ToString)
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "tsIncrements_UpdateStates")
      End Try
    End Sub
    ''' <summary>
    ''' Update the States of the ToolStrip/ListView
    ''' </summary>
    Private Sub tsSizes_UpdateStates()
      ' Edit and Delete are blocked while the reference row is among the selected rows. It is
      ' found with the same two-decimal comparison that GetListViewItem uses.
      Try
        'Tip
        Dim isReferenceSel As Boolean = False

        'ToolStripInfo
        Dim intCntChecked As Integer = 0
        For Each LvItem As ListViewItem In Me.lvSizes.Items
          If LvItem.Checked Then intCntChecked += 1
          If LvItem.Selected AndAlso TypeOf LvItem.Tag Is obj_SizeItem Then
            If lib_Utils.FormatNumber(CType(LvItem.Tag, obj_SizeItem).Size, 2, False, True) = lib_Utils.FormatNumber(_Grading.Range.Reference, 2, False, True) Then
              isReferenceSel = True
            End If
          End If
        Next
        Me.tsSizes_Add.Enabled = True
        Me.tsSizes_Edit.Enabled = Me.lvSizes.SelectedItems.Count = 1 AndAlso Not isReferenceSel
        Me.tsSizes_Delete.Enabled = Me.lvSizes.SelectedItems.Count >= 1 AndAlso Not isReferenceSel
        Me.ssSizes_Info.Text = String.Format(MyPlugin.d.Get("Checked items: {0}/{1}"), intCntChecked, Me.lvSizes.Items.Count.ToString)
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "tsSizes_UpdateStates")
      End Try
    End Sub

    Private Sub tsGroups_UpdateStates()
      Try
        'ToolStripInfo
        Dim intCntChecked As Integer = 0
        ' Unlike the other two lists, this one counts selected rows rather than checked rows,
        ' matching its status text.
        For Each i As ListViewItem In Me.lvGroups.Items
          If i.Selected Then intCntChecked += 1
        Next
        Me.tsGroups_Add.Enabled = True
        Me.tsGroups_Edit.Enabled = Me.lvGroups.SelectedItems.Count = 1
        Me.tsGroups_Delete.Enabled = Me.lvGroups.SelectedItems.Count >= 1
        Me.ssGroups_Info.Text = String.Format(MyPlugin.d.Get("Selected items: {0}/{1}"), intCntChecked, Me.lvGroups.Items.Count.ToString)
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "tsGroups_UpdateStates")
      End Try
    End Sub
#End Region

    ''' <summary>
    ''' Compares the picked object ids without regard to order. It gathers Bottom and Ball (skipping
    ''' Guid.Empty) plus ObjsToGrade, requires equal counts, then requires every id of A to be found
    ''' in B. For example, {b, x, y} and {b, y, x} match, and so do {x, x} and {x, y}. Nothing on
    ''' either side, or an exception, gives False.
    ''' </summary>
    Private Function CompareObjs(ivGradingA As obj_Grading, ivGradingB As obj_Grading) As Boolean
      Try
        If ivGradingA Is Nothing OrElse ivGradingB Is Nothing Then Return False

        Dim lstA As New List(Of Guid)
        If ivGradingA.Bottom <> Guid.Empty Then lstA.Add(ivGradingA.Bottom)
        If ivGradingA.Ball <> Guid.Empty Then lstA.Add(ivGradingA.Ball)
        If ivGradingA.ObjsToGrade IsNot Nothing AndAlso ivGradingA.ObjsToGrade.Count > 0 Then lstA.AddRange(ivGradingA.ObjsToGrade)
        Dim lstB As New List(Of Guid)
        If ivGradingB.Bottom <> Guid.Empty Then lstB.Add(ivGradingB.Bottom)
        If ivGradingB.Ball <> Guid.Empty Then lstB.Add(ivGradingB.Ball)
        If ivGradingB.ObjsToGrade IsNot Nothing AndAlso ivGradingB.ObjsToGrade.Count > 0 Then lstB.AddRange(ivGradingB.ObjsToGrade)
        If lstA.Count <> lstB.Count Then Return False

        For i As Integer = 0 To lstA.Count - 1
          If lstB.IndexOf(lstA(i)) < 0 Then Return False
        Next
        Return True
      Catch ex As Exception
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Records which pick was requested in _OutputFlag and hides the form, leaving the caller to
    ''' act on the flag.
    ''' </summary>
    Private Sub Objects_Origin_Click(sender As Object, e As EventArgs) Handles lbObjects_Origin.Click, pbObjects_Origin.Click
      _OutputFlag = "Origin_Select"
      Me.Hide()
    End Sub
    Private Sub Objects_Origin_MouseHover(sender As Object, e As EventArgs) Handles lbObjects_Origin.MouseHover, pbObjects_Origin.MouseHover
      Try
        ' Each hover first clears the previous preview, so only one preview object is drawn at a
        ' time.
        ClearPreview()
        If _Grading.Origin.IsValid Then
          ' Previews the origin as a plane aligned with world X and Y, then redraws the active
          ' document's views.
          Dim Plane As New Rhino.Geometry.Plane(_Grading.Origin, Rhino.Geometry.Vector3d.XAxis, Rhino.Geometry.Vector3d.YAxis)
          Dim objDsp As New obj_DisplayObjectItem(True) With {.Object = Plane}
          MyPlugin.Display.OnCmdDrawObjs.Add(objDsp)
          Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
        End If
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "Objects_Origin_MouseHover")
      End Try
    End Sub


    Private Sub Objects_CopyVector_Click(sender As Object, e As EventArgs) Handles lbObjects_CopyVector.Click, pbObjects_CopyVector.Click
      _OutputFlag = "CopyVector_Select"
      Me.Hide()
    End Sub

    Private Sub Objects_CopyVector_MouseHover(sender As Object, e As EventArgs) Handles lbObjects_CopyVector.MouseHover, pbObjects_CopyVector.MouseHover
      Try
        ClearPreview()
        Dim ln As New Rhino.Geometry.Line(_Grading.Origin, _Grading.CopyVector)
        ' Uses the same validity and length test as Menu_CheckData, so only a vector shown there
        ' as valid gets a preview line.
        If ln.IsValid AndAlso ln.Length >= MyPlugin.ToleranceMillimeters Then
          Dim objDsp As New obj_DisplayObjectItem(True) With {.Object = ln}
          MyPlugin.Display.OnCmdDrawObjs.Add(objDsp)
          Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
        End If
      Catch ex As Exception
        MyPlugin.LogEvent(ex.Message, "Objects_CopyVector_MouseHover")
      End Try
    End Sub
    Private Sub Objects_Bottom_Click(sender As Object, e As EventArgs) Handles lbObjects_Bottom.Click, pbObjects_Bottom.Click
      ' Height gradings request "Bottom_Select"; every other type requests "BottomLength_Select".
      If _Grading.Type = obj_GradingIO.eGradingType.Height Then
        _OutputFlag = "Bottom_Select"
      Else
        _OutputFlag = "BottomLength_Select"
      End If

      Me.Hide()
    End Sub
  End Class
End Namespace
