' Runs a dialog that edits a screw position item: a top point, shown only as a status icon with a
' coordinate tooltip, plus head and thread depths entered in two numeric fields. Menu_ShowData
' loads the depths into the fields once the form is shown. Menu_CheckData runs after that and on
' every field change; it writes the field values back into the item, checks the item and enables
' OK only when nothing failed. Clicking the top, head or thread controls hides the form with
' DialogResult None and sets OutputFlag to the requested pick or measure action for whatever
' showed the dialog. Both menu methods share the _IsUpdating flag so that no check runs while the
' fields are being filled.
Namespace drabeTia
Friend Class wf_ScrewTask_ScrewPosition

  ''' <summary>
  ''' The item the dialog edits, built in the constructor from the caller's item; Menu_CheckData
  ''' writes the depths into it.
  ''' </summary>
  Friend Property ScrewPosition As obj_ScrewPositionItem
  Private _ScrewPosition_Original As obj_ScrewPositionItem
  ''' <summary>
  ''' Nothing means no action was requested; the click handlers set it to "Pick_Top", "Measure_Head"
  ''' or "Measure_Thread" before hiding the form, and Me_Shown resets it.
  ''' </summary>
  Private _OutputFlag As String = Nothing
  Private _WorkPlane As Rhino.Geometry.Plane
  Private _IconSize As Size
  Friend ReadOnly Property OutputFlag As String
    Get
      Return _OutputFlag
    End Get
  End Property
  ''' <summary>
  ''' Starts True so Menu_CheckData returns False and changes nothing until Menu_ShowData has filled
  ''' the fields.
  ''' </summary>
  Private _IsUpdating As Boolean = True

#Region "Form Events"
  Friend Sub New(ivScrewPosition As obj_ScrewPositionItem, ivWorkPlane As Rhino.Geometry.Plane, ivMenuPosition As Point)
    ' This call is required by the designer.
    InitializeComponent()

    Me.SuspendLayout()

    Try
      ' A Nothing argument is thrown into the handler below, which logs and shows the message.
      ' Construction still finishes, but the item stays Nothing, so Menu_ShowData later fails into
      ' its own handler and disables OK.
      If ivScrewPosition Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivScrewPosition)))
      _ScrewPosition = New obj_ScrewPositionItem(ivScrewPosition)
      _ScrewPosition_Original = New obj_ScrewPositionItem(ivScrewPosition)
      _WorkPlane = ivWorkPlane
      ' An empty point centres the dialog on its parent. Any other point places it manually at the
      ' location FormToScreen derives from that point and the form's size.
      If ivMenuPosition.IsEmpty Then
        Me.StartPosition = FormStartPosition.CenterParent
      Else
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = [lib].net.lib_Forms.FormToScreen(ivMenuPosition, Me.Size)
      End If
      Me.Text = String.Format(Declares.MyPlugin.d.Get("Screw position [{0}]"), _ScrewPosition.Name)
      btOK.Text = Declares.MyPlugin.d.Get("OK")
      btCancel.Text = Declares.MyPlugin.d.Get("Cancel")
      ' Stored once so every status icon made in Menu_CheckData matches the size of the top icon
      ' box.
      _IconSize = pbLevels_Top.Size

      gbLevels.Text = Declares.MyPlugin.d.Get("Levels")
      lbLevels_Top.Text = Declares.MyPlugin.d.Get("Top (tp)")
      lbLevels_Head.Text = Declares.MyPlugin.d.Get("Head (hd)")
      ' The number of decimal places follows the plugin's millimetre tolerance, the same
      ' resolution used for the top point tooltip.
      numLevels_Head.DecimalPlaces = [lib].net.lib_Math.DoubleResolution(Declares.MyPlugin.ToleranceMillimeters())
      Tip.SetToolTip(pbLevels_Head, Declares.MyPlugin.d.Get("Measure depth."))
      lbLevels_Thread.Text = Declares.MyPlugin.d.Get("Thread (th)")
      numLevels_Thread.DecimalPlaces = [lib].net.lib_Math.DoubleResolution(Declares.MyPlugin.ToleranceMillimeters())
      Tip.SetToolTip(pbLevels_Thread, Declares.MyPlugin.d.Get("Measure depth."))

    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, ".ctor")
      MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, Declares.MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)

    End Try
    Me.ResumeLayout()
  End Sub

  Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    Try
      ' Clears any earlier result and flag, so only a later button or icon click sets them.
      Me.DialogResult = DialogResult.None
      _OutputFlag = Nothing

      Menu_ShowData()

    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, NameOf(Me_Shown))

    End Try
  End Sub


  Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

  End Sub

  Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
    RequestHelp()
  End Sub

  Private Sub Me_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
    ' Cancelling skips the default help-cursor mode, so help opens directly, just as it does
    ' through HelpRequested.
    e.Cancel = True
    RequestHelp()
  End Sub
  Private Sub RequestHelp()
    md_Plugin.OnHelp(Declares.MyPlugin.LastCommand, Me.GetType)
  End Sub


#End Region


#Region "Button Events"
  Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  ''' <summary>
  ''' The dialog closes only when a fresh Menu_CheckData passes; otherwise it stays open and the OK
  ''' state is refreshed.
  ''' </summary>
  Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
    If Menu_CheckData() Then
      Me.DialogResult = DialogResult.OK
      Me.Close()
    End If
  End Sub

#End Region


#Region "Menu Events"

  Private Sub Menu_ShowData()
    Try
      ' Setting Value raises ValueChanged, and the Menu_CheckData it calls would otherwise run
      ' between these two assignments. For example, with item depths 3 and 8 and both fields at 0,
      ' loading Head would first copy the thread field's 0 into the item's Thread, so the next
      ' line would load 0 instead of 8.
      _IsUpdating = True

      numLevels_Head.Value = _ScrewPosition.Head
      numLevels_Thread.Value = _ScrewPosition.Thread

    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))
      ' The fields do not hold the item's depths, so they are not copied into it here.
      _IsUpdating = False
      btOK.Enabled = False
      Exit Sub
    End Try

    ' Cleared before the check below, which would otherwise return False at once and leave OK in
    ' its designer state.
    _IsUpdating = False

    'Check menu data and init OK button
    Menu_CheckData()
  End Sub

  Private Function Menu_CheckData() As Boolean
    ' While fields are being loaded or a check is running, this returns False without touching the
    ' item or the OK button.
    If _IsUpdating Then Return False
    ' Counts failures: an unset top point, an invalid item and an exception each add one, and OK
    ' is enabled only at zero.
    Dim lcCount As Integer = 0

    Try
      _IsUpdating = True

      If _ScrewPosition.Top = Rhino.Geometry.Point3d.Unset Then
        pbLevels_Top.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), _IconSize, [lib].net.IconFactory.eIconVariant.Color)
        Tip.SetToolTip(lbLevels_Top, Declares.MyPlugin.d.Get("Invalid point."))
        Tip.SetToolTip(pbLevels_Top, Declares.MyPlugin.d.Get("Invalid point."))
        lcCount += 1
      Else
        pbLevels_Top.Image = [lib].net.IconFactory.GetIcon(My.Resources.flatastic2_success_svg, NameOf(My.Resources.flatastic2_success_svg), _IconSize, [lib].net.IconFactory.eIconVariant.Color)
        Dim lcDecimals As Integer = [lib].net.lib_Math.DoubleResolution(Declares.MyPlugin.ToleranceMillimeters())
        ' The tooltip lists the top point's X, Y and Z with the same tolerance-based decimals as
        ' the depth fields.
        Dim lcToolTip As String = [lib].net.lib_Utils.FormatNumber(_ScrewPosition.Top.X, lcDecimals, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewPosition.Top.Y, lcDecimals, False, True) & ", " & [lib].net.lib_Utils.FormatNumber(_ScrewPosition.Top.Z, lcDecimals, False, True)
        Tip.SetToolTip(lbLevels_Top, lcToolTip)
        Tip.SetToolTip(pbLevels_Top, lcToolTip)
      End If

      ' The depths can be edited only once a top point is set.
      pnValues.Enabled = Not (_ScrewPosition.Top = Rhino.Geometry.Point3d.Unset)

      If pnValues.Enabled Then
        _ScrewPosition.Head = numLevels_Head.Value
        pbLevels_Head.Image = [lib].net.IconFactory.GetIcon(My.Resources.rhicon_Annotation_styles_svg, NameOf(My.Resources.rhicon_Annotation_styles_svg), _IconSize, [lib].net.IconFactory.eIconVariant.Color)

        _ScrewPosition.Thread = numLevels_Thread.Value
        pbLevels_Thread.Image = [lib].net.IconFactory.GetIcon(My.Resources.rhicon_Annotation_styles_svg, NameOf(My.Resources.rhicon_Annotation_styles_svg), _IconSize, [lib].net.IconFactory.eIconVariant.Color)

      Else
        ' Without a top point, both depths are forced to 0 whatever the fields hold, and the icons
        ' use the light variant.
        _ScrewPosition.Head = 0
        pbLevels_Head.Image = [lib].net.IconFactory.GetIcon(My.Resources.rhicon_Annotation_styles_svg, NameOf(My.Resources.rhicon_Annotation_styles_svg), _IconSize, [lib].net.IconFactory.eIconVariant.ColorLight)

        _ScrewPosition.Thread = 0
        pbLevels_Thread.Image = [lib].net.IconFactory.GetIcon(My.Resources.rhicon_Annotation_styles_svg, NameOf(My.Resources.rhicon_Annotation_styles_svg), _IconSize, [lib].net.IconFactory.eIconVariant.ColorLight)

      End If


      ' Validity is judged against the millimetre tolerance. An unset top point has already
      ' counted once, so this check can raise the count to two.
      If Not _ScrewPosition.IsValid(Declares.MyPlugin.ToleranceMillimeters()) Then
        lcCount += 1
      End If


    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, NameOf(Menu_CheckData))
      ' Any exception counts as a failure, so OK ends up disabled.
      lcCount += 1

    End Try
    _IsUpdating = False
    btOK.Enabled = lcCount = 0
    Return lcCount = 0
  End Function

#End Region

#Region "Events - Top"
  ''' <summary>
  ''' Both the icon and its label request a top point pick; the form hides with DialogResult None so
  ''' its owner can read OutputFlag.
  ''' </summary>
  Private Sub Levels_Top_Click(sender As Object, e As EventArgs) Handles pbLevels_Top.Click, lbLevels_Top.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.None
    _OutputFlag = "Pick_Top"
    Me.Hide()
  End Sub
  Private Sub Levels_Top_MouseHover(sender As Object, e As EventArgs) Handles pbLevels_Top.MouseHover, lbLevels_Top.MouseHover

    Try
      ' The shared draw list is cleared first, so only this point is highlighted; nothing is added
      ' or redrawn when Top is not valid.
      Declares.MyPlugin.Display.OnCmdDrawObjs.Clear()
      If _ScrewPosition.Top.IsValid Then
        Dim lcItem As New obj_DisplayObjectItem(True) With {.Object = _ScrewPosition.Top}
        Declares.MyPlugin.Display.OnCmdDrawObjs.Add(lcItem)
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
      End If

    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, NameOf(Levels_Top_MouseHover))
    End Try
  End Sub

  Private Sub Levels_Top_MouseLeave(sender As Object, e As EventArgs) Handles pbLevels_Top.MouseLeave, lbLevels_Top.MouseLeave
    Try
      ' Clearing the list and redrawing removes the highlight added on hover.
      Declares.MyPlugin.Display.OnCmdDrawObjs.Clear()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, NameOf(Levels_Top_MouseLeave))
    End Try
  End Sub
  ''' <summary>
  ''' Each edit of either depth rechecks the form at once, so the item and the OK button follow the
  ''' fields.
  ''' </summary>
  Private Sub Levels_Numeric_ValueChanged(sender As Object, e As EventArgs) Handles numLevels_Head.ValueChanged, numLevels_Thread.ValueChanged
    Menu_CheckData()
  End Sub

  Private Sub Levels_Numeric_GotFocus(sender As Object, e As EventArgs) Handles numLevels_Head.GotFocus, numLevels_Thread.GotFocus
    Try
      Dim lcCntrl As NumericUpDown = DirectCast(sender, NumericUpDown)
      ' Selecting the whole text on focus lets a typed value replace the old one.
      lcCntrl.Select()
      lcCntrl.Select(0, lcCntrl.Text.Length)

    Catch ex As Exception
      Declares.MyPlugin.LogEvent(ex.Message, NameOf(Levels_Numeric_GotFocus))
    End Try
  End Sub
#End Region


#Region "Events - Head"
  ''' <summary>
  ''' Hides the form with DialogResult None and asks its owner to measure the head depth.
  ''' </summary>
  Private Sub pbLevels_Head_Click(sender As Object, e As EventArgs) Handles pbLevels_Head.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.None
    _OutputFlag = "Measure_Head"
    Me.Hide()
  End Sub

#End Region

#Region "Events - Thread"
  ''' <summary>
  ''' Same pattern as the head icon, for the thread depth.
  ''' </summary>
  Private Sub pbLevels_Thread_Click(sender As Object, e As EventArgs) Handles pbLevels_Thread.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.None
    _OutputFlag = "Measure_Thread"
    Me.Hide()
  End Sub

#End Region

End Class
End Namespace
