' Shows a dialog for editing a last-from-template request: size, foot side, three option flags and
' a template folder picked from a tree of library directories. The constructor builds two
' obj_LastTemplate instances from the argument, localizes the controls, fills the tree's top level
' and splits the stored template path into segments in _Navigate. When the form is first shown,
' Menu_ShowData pushes the data into the controls and selects one path segment per call; each
' selection raises AfterSelect, which loads that node's children and calls Menu_ShowData again
' until the path is exhausted. Menu_CheckData runs after every edit: it writes control values back
' into _LastTemplate, counts errors, marks the failing items and enables OK only when the count is
' zero. The two object pickers hide the form with OutputFlag set, and a later Shown with the flag
' still set only revalidates.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.PlugIns
Imports Rhino.UI

Imports System.ComponentModel
Imports System.IO
Imports System.Security.Permissions

Imports [lib].net
Imports [lib].rhino.net

Namespace drabeTia
''' <summary>
''' Read LastTemplate after an OK result; a non-empty OutputFlag means the form was hidden so that
''' an object or plane can be picked.
''' </summary>
Friend Class wf_LastTemplate

#Region " Fields "

  ''' <summary>
  ''' Working instance that the controls edit; Menu_CheckData writes every control value back into
  ''' it.
  ''' </summary>
  Friend ReadOnly Property LastTemplate As obj_LastTemplate
    Get
      Return _LastTemplate
    End Get
  End Property
  Private _LastTemplate As obj_LastTemplate

  Private _LastTemplate_Original As obj_LastTemplate

  Friend ReadOnly Property OutputFlag As String
    Get
      Return _OutputFlag
    End Get
  End Property
  ''' <summary>
  ''' Set to "Last_Select" or "InsertPoint_Select" by the pick handlers just before Hide, and
  ''' cleared again in Me_Shown.
  ''' </summary>
  Private _OutputFlag As String = Nothing
  Private _ThumbnailDialog As wf_Thumbnail

  '''<summary>Used to navigate (expand) the treeview.</summary>
  Private _Navigate As List(Of String)
  ''' <summary>
  ''' Index of the next _Navigate segment to select. For segments {"Men","42"}, index 0 selects
  ''' "Men", then index 1 selects "Men\42", and index 2 ends navigation.
  ''' </summary>
  Private _NavigateIndex As Integer = 0
  ''' <summary>
  ''' Created in Me_Shown from the form handle and used as the owner of the folder browser.
  ''' </summary>
  Private _Win32Handle As [lib].net.lib_Forms.IntPrtToIWin32Window

  ''' <summary>
  ''' Both sizes come from designer picture boxes, so icons follow the layout set in the designer.
  ''' </summary>
  Private _IconSize As Drawing.Size
  Private _ToolStripIconSize As Drawing.Size
  ''' <summary>
  ''' Starts True so that events raised while the constructor fills controls make Menu_CheckData
  ''' return early, before any data has been shown.
  ''' </summary>
  Private _IsUpdating As Boolean = True

#End Region ' Fields

#Region " Constructor "

  ''' <summary>
  ''' Any exception here is logged and shown in a message box, and the form is still returned with
  ''' whatever was set before the failure.
  ''' </summary>
  Friend Sub New(ByVal ivLastTemplate As obj_LastTemplate)

    ' Diese Methode wird vom Windows Form-Designer benötigt.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    Me.SuspendLayout()

    Try
      If (ivLastTemplate Is Nothing) Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivLastTemplate)))

      ' Two separate instances are built from the argument; only _LastTemplate is edited by the
      ' dialog.
      _LastTemplate = New obj_LastTemplate(ivLastTemplate)
      _LastTemplate_Original = New obj_LastTemplate(ivLastTemplate)

      Dim vArr() As String
      '-------------------------------------------------------------------------------------TreeView
      If (_LastTemplate.Template IsNot Nothing) AndAlso (Not String.IsNullOrWhiteSpace(_LastTemplate.LibraryPath)) Then
        ' Template path relative to the library. Example: library "C:\Lib" and template
        ' "C:\Lib\Men\42" give "Men\42" after skipping the separator (Length + 1), then the
        ' segments {"Men","42"}. A template outside the library is split as a full path.
        Dim vPath As String = _LastTemplate.Template.FullName
        If (vPath.StartsWith(_LastTemplate.LibraryPath)) Then
          vPath = vPath.Substring(_LastTemplate.LibraryPath.Length + 1)
        End If
        If (Not String.IsNullOrWhiteSpace(vPath)) Then
          _Navigate = vPath.Split("\").ToList
        End If
      End If

      ' The size is restored first because FormToScreen receives Me.Size when it places the saved
      ' location.
      Me.Size = My.Settings.wf_LastTemplate_Size
      ' in IDE bug expected
      Me.Location = lib_Forms.FormToScreen(RhinoApp.MainWindowHandle, My.Settings.wf_LastTemplate_Location, Me.Size)
      '-------------------------------------------------------------------------------------Form
      Me.Text = MyPlugin.d.Get("Create last from template")

      '-------------------------------------------------------------------------------------Buttons
      btOK.Text = MyPlugin.d.Get("OK")
      btCancel.Text = MyPlugin.d.Get("Cancel")
      '-------------------------------------------------------------------------------------Objects
      _IconSize = pbObjects_Last.Size
      _ToolStripIconSize = pbToolStrip.Size
      gbObjects.Text = MyPlugin.d.Get("Objects")
      lbObjects_Last.Text = MyPlugin.d.Get("Last object")
      lbObjects_TemplateOrigin.Text = MyPlugin.d.Get("Template origin")
      '-------------------------------------------------------------------------------------LastInfo
      gbLastInfo.Text = MyPlugin.d.Get("Last info")
      lbLastInfo_Size.Text = MyPlugin.d.Get("Size")
      numLastInfo_Size.DecimalPlaces = 1
      numLastInfo_Size.Increment = 1
      numLastInfo_Size.Minimum = 1D
      numLastInfo_Size.Maximum = 99D
      lbLastInfo_Foot.Text = MyPlugin.d.Get("Foot")

      vArr = System.Enum.GetNames(GetType(eFootSide))
      ' The loop starts at 1, so the first name returned by GetNames (lowest enum value) is never
      ' offered in the combo box.
      For i As Integer = 1 To vArr.Length - 1
        ' Each item carries the English enum name next to its localized text; Menu_CheckData
        ' parses the English name back into the enum.
        Dim vItem As New obj_LocalizeString(vArr(i), MyPlugin.d.Get(vArr(i)))
        Call cbLastInfo_Foot.Items.Add(vItem)
      Next i
      '-------------------------------------------------------------------------------------Options
      gbOptions.Text = MyPlugin.d.Get("Options")
      cbOptions_CutConeTop.Text = MyPlugin.d.Get("Cut cone top")
      cbOptions_SplitBooleans.Text = MyPlugin.d.Get("Split booleans")
      ' The tooltips show the flag name that each option corresponds to.
      Tip.SetToolTip(cbOptions_SplitBooleans, "Flag=" & eValuesFlag.SplitBoolean.ToString)
      cbOptions_OtherBooleans.Text = MyPlugin.d.Get("Other booleans")
      Tip.SetToolTip(cbOptions_OtherBooleans, "Flag=" & eValuesFlag.OtherBoolean.ToString)
      '-------------------------------------------------------------------------------------ToolStrip
      tsTemplates.ImageScalingSize = _ToolStripIconSize
      tsTemplates_Browse.Text = MyPlugin.d.Get("Browse")
      tsTemplates_Browse.Image = IconFactory.GetIcon(My.Resources.flatastic8_File_explorer_svg, "flatastic8_File_explorer_svg", _ToolStripIconSize, IconFactory.eIconVariant.Original)
      tsTemplates_Refresh.Text = MyPlugin.d.Get("Refresh")
      tsTemplates_Refresh.Image = IconFactory.GetIcon(My.Resources.office5_refresh_svg, "office5_refresh_svg", _ToolStripIconSize, IconFactory.eIconVariant.Original)
      '-------------------------------------------------------------------------------------TreeView ImageList
      ilTemplates.ImageSize = _ToolStripIconSize
      ilTemplates.Images.Clear()
      ' Image order is a contract with GetNode: 0 = folder with subfolders, 1 = folder without
      ' subfolders, 2 = valid template.
      ilTemplates.Images.Add(IconFactory.GetIcon(My.Resources.flatastic1_folder_svg, "flatastic1_folder_svg", _ToolStripIconSize, IconFactory.eIconVariant.Original))
      ilTemplates.Images.Add(IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _ToolStripIconSize, IconFactory.eIconVariant.Original))
      ilTemplates.Images.Add(IconFactory.GetIcon(My.Resources.rhicon_Insert_svg, "rhicon_Insert_svg", _ToolStripIconSize, IconFactory.eIconVariant.Original))
      '-------------------------------------------------------------------------------------TreeView
      tvTemplates.Nodes.Clear()
      ' Only the top level is loaded here. Deeper levels are added when navigation selects a node
      ' or when a leaf folder is double-clicked.
      Call UpdateChildNodes(_LastTemplate.LibraryPath, Nothing)
      '-----------------------------------------------------------------------------------Thumbnail
      _ThumbnailDialog = New wf_Thumbnail
      ' The thumbnail popup is one fifth of the form in each dimension and is resized again in
      ' Me_ResizeEnd.
      _ThumbnailDialog.Size = New Size(Me.Size.Width / 5, Me.Size.Height / 5)

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, ".ctor")
      MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, _
                      MessageBoxIcon.Warning)
    End Try

    Me.ResumeLayout()
  End Sub

#End Region ' Constructor

#Region " Form "

  Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load
  End Sub

  ''' <summary>
  ''' The handle wrapper is only available from this point, so browsing for a folder relies on the
  ''' form having been shown.
  ''' </summary>
  Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    Try
      _Win32Handle = New [lib].net.lib_Forms.IntPrtToIWin32Window(Me.Handle)
      ' Clears any result left from an earlier hide, so the caller does not see a stale OK or
      ' Cancel.
      Me.DialogResult = System.Windows.Forms.DialogResult.None
      ' An empty flag means a first display, which needs the full data push and tree navigation. A
      ' set flag means a return from a pick: the controls keep the user's values and are only
      ' revalidated against the updated data.
      If String.IsNullOrWhiteSpace(_OutputFlag) Then
        Call Menu_ShowData()
      Else
        _OutputFlag = Nothing
        Call Menu_CheckData()
      End If
    Catch ex As Exception

    End Try
  End Sub

  Private Sub Me_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
    If (_ThumbnailDialog IsNot Nothing) Then
      _ThumbnailDialog.Size = New Size(Me.Size.Width / 5, Me.Size.Height / 5)
    End If
  End Sub

  ''' <summary>
  ''' Size and location are saved relative to the Rhino main window so the next dialog opens in the
  ''' same place.
  ''' </summary>
  Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    Try
      My.Settings.wf_LastTemplate_Size = Me.Size
      ' in IDE bug expected
      My.Settings.wf_LastTemplate_Location = lib_Forms.ScreenToForm(Rhino.RhinoApp.MainWindowHandle, Me.Location)
      My.Settings.Save()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Me_FormClosing")
    End Try
  End Sub

  Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested

    Call RequestHelp()
  End Sub

  Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked

    ' Cancelling the event suppresses the standard help-cursor mode and opens plugin help
    ' directly.
    e.Cancel = True
    Call RequestHelp()
  End Sub

  Private Sub RequestHelp()
    ' The help target is chosen from the last command run and this form's type.
    md_Plugin.OnHelp(MyPlugin.LastCommand, Me.GetType)
  End Sub

#End Region ' Form

#Region " Menu "

  Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
    Me.DialogResult = DialogResult.Cancel
    Me.Close()
  End Sub

  Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
    ' Validation runs again at click time, and the form closes only when no errors are counted.
    If MyClass.Menu_CheckData Then
      Me.DialogResult = System.Windows.Forms.DialogResult.OK
      Me.Close()
    End If
  End Sub

  ''' <summary>
  ''' _IsUpdating stays True while controls are assigned, so their change events cannot write
  ''' half-filled values back through Menu_CheckData.
  ''' </summary>
  Private Sub Menu_ShowData()
    Try
      _IsUpdating = True
      '-------------------------------------------------------------------------------------Data
      If _LastTemplate.Size < numLastInfo_Size.Minimum Then
        _LastTemplate.Size = numLastInfo_Size.Minimum
      End If
      numLastInfo_Size.Value = _LastTemplate.Size

      Dim vIdx As Integer = obj_LocalizeString.IndexOf(cbLastInfo_Foot, _LastTemplate.Foot.ToString)
      ' A foot value with no matching combo item falls back to the first item.
      If vIdx < 0 Then vIdx = 0
      cbLastInfo_Foot.SelectedIndex = vIdx
      '-------------------------------------------------------------------------------------Option
      cbOptions_CutConeTop.Checked = _LastTemplate.CutConeTop
      cbOptions_SplitBooleans.Checked = _LastTemplate.SplitBoolean
      cbOptions_OtherBooleans.Checked = _LastTemplate.OtherBooleans
      '-------------------------------------------------------------------------------------TreeView
      If (_Navigate?.Count > 0) Then
        If (_NavigateIndex < _Navigate.Count) Then
          Dim vPath As String = Nothing
          For i As Integer = 0 To _NavigateIndex
            vPath &= _Navigate(i) & "\"
          Next i
          If vPath.EndsWith("\") Then vPath = vPath.Substring(0, vPath.Length - 1)
          Dim vNode As TreeNode = lib_Forms.TreeView_FindNode(tvTemplates.Nodes, vPath)
          If vNode Is Nothing Then
            _Navigate.Clear()
          Else
            _NavigateIndex += 1
            tvTemplates.SelectedNode = vNode
          End If
        Else
          ' last item
          _Navigate.Clear()
          scMain.Panel2.Focus()
          tvTemplates.Focus()
        End If
      End If
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Menu_ShowData")
    End Try
    _IsUpdating = False
    ' The final validation also copies control values into _LastTemplate and sets btOK.
    Call Menu_CheckData()
  End Sub

  ''' <summary>
  ''' Returns False without touching btOK while an update is in progress. Otherwise it adds one
  ''' error per failed check and returns True only at zero. The method both validates and syncs
  ''' control values into _LastTemplate.
  ''' </summary>
  Private Function Menu_CheckData() As Boolean
    If (_IsUpdating) Then Return False
    Dim vErrors As Integer = 0
    Try
      _IsUpdating = True
      '-------------------------------------------------------------------------------------Objects
      If _LastTemplate.Last = Guid.Empty Then
        pbObjects_Last.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, IconFactory.eIconVariant.Original)
        Tip.SetToolTip(lbObjects_Last, MyPlugin.d.Get("Objects missing."))
        Tip.SetToolTip(pbObjects_Last, MyPlugin.d.Get("Objects missing."))
        vErrors += 1
      Else
        pbObjects_Last.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, IconFactory.eIconVariant.Original)
        Tip.SetToolTip(lbObjects_Last, "")
        Tip.SetToolTip(pbObjects_Last, "")
      End If

      ' Plane.Unset means no insert plane has been picked yet.
      If _LastTemplate.InsertPlane = Plane.Unset Then
        pbObjects_TemplateOrigin.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, IconFactory.eIconVariant.Original)

        Tip.SetToolTip(lbObjects_TemplateOrigin, MyPlugin.d.Get("Invalid plane."))
        Tip.SetToolTip(pbObjects_TemplateOrigin, MyPlugin.d.Get("Invalid plane."))
        vErrors += 1
      Else
        pbObjects_TemplateOrigin.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, IconFactory.eIconVariant.Original)
        ' The tooltip lists origin and axes, formatted with a number of decimals derived from the
        ' plugin's millimetre tolerance.
        Dim vToleranceDecimals As Integer = lib_Math.DoubleResolution(MyPlugin.ToleranceMillimeters)
        Dim vTT As String = MyPlugin.d.Get("Origin") & ": " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.Origin.X, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.Origin.Y, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.Origin.Z, vToleranceDecimals, False, True) & Environment.NewLine &
           MyPlugin.d.Get("XAxis") & ": " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.XAxis.X, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.XAxis.Y, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.XAxis.Z, vToleranceDecimals, False, True) & Environment.NewLine &
           MyPlugin.d.Get("YAxis") & ": " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.YAxis.X, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.YAxis.Y, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.YAxis.Z, vToleranceDecimals, False, True) & Environment.NewLine &
           MyPlugin.d.Get("ZAxis") & ": " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.ZAxis.X, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.ZAxis.Y, vToleranceDecimals, False, True) & ", " & lib_Utils.FormatNumber(_LastTemplate.InsertPlane.ZAxis.Z, vToleranceDecimals, False, True)
        Tip.SetToolTip(lbObjects_TemplateOrigin, vTT)
        Tip.SetToolTip(pbObjects_TemplateOrigin, vTT)
      End If
      '-------------------------------------------------------------------------------------Data
      If Not Double.TryParse(numLastInfo_Size.Value, _LastTemplate.Size) Then
        vErrors += 1
      End If

      ' The English name of the selected item is parsed case-insensitively into Foot. With no item
      ' selected the access throws, and the catch below counts one error.
      Call System.Enum.TryParse(Of eFootSide)(DirectCast(cbLastInfo_Foot.SelectedItem, obj_LocalizeString).English, True, _LastTemplate.Foot)

      ' Layer path built from the size text, a space and the first character of the foot name; an
      ' existing layer with that full path means this last already exists in the document.
      Dim vFullPath As String = lib_Utils.FormatNumber(_LastTemplate.Size, 1, False, True) & " " & _LastTemplate.Foot.ToString.Substring(0, 1)
      If RhinoDoc.ActiveDoc.Layers.FindByFullPath(vFullPath, -1) >= 0 Then
        lbLastInfo_Size.ForeColor = Color.Red
        lbLastInfo_Foot.ForeColor = Color.Red
        Tip.SetToolTip(lbLastInfo_Size, MyPlugin.d.Get("The last exists."))
        Tip.SetToolTip(lbLastInfo_Foot, MyPlugin.d.Get("The last exists."))
        vErrors += 1
      Else
        lbLastInfo_Size.ForeColor = System.Drawing.SystemColors.ControlText
        lbLastInfo_Foot.ForeColor = System.Drawing.SystemColors.ControlText
        Tip.SetToolTip(lbLastInfo_Size, "")
        Tip.SetToolTip(lbLastInfo_Foot, "")
      End If
      '-------------------------------------------------------------------------------------Option
      _LastTemplate.CutConeTop = cbOptions_CutConeTop.Checked
      _LastTemplate.SplitBoolean = cbOptions_SplitBooleans.Checked
      _LastTemplate.OtherBooleans = cbOptions_OtherBooleans.Checked

      ' Template is reset on every check and set again only when the selected node is a folder
      ' that passes IsTemplateValid, so selecting a plain folder leaves no template and fails the
      ' IsValid check below.
      _LastTemplate.Template = Nothing
      If tvTemplates.SelectedNode IsNot Nothing Then
        If TypeOf (tvTemplates.SelectedNode.Tag) Is DirectoryInfo Then
          Dim vDirectoryInfo As DirectoryInfo = DirectCast(tvTemplates.SelectedNode.Tag, DirectoryInfo)
          If obj_LastTemplate.IsTemplateValid(vDirectoryInfo, Declares.pTemplateName) Then
            _LastTemplate.Template = New DirectoryInfo(vDirectoryInfo.FullName)
          End If
        End If
      End If
      Call tsTemplates_UpdateStates()
      '-------------------------------------------------------------------------------------Complete
      If Not _LastTemplate.IsValid(Declares.pTemplateName) Then
        vErrors += 1
      End If
      '-------------------------------------------------------------------------------------Error
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Menu_CheckData")
      vErrors += 1
    End Try
    _IsUpdating = False
    '-------------------------------------------------------------------------------------Button
    btOK.Enabled = (vErrors = 0)
    Return vErrors = 0
  End Function

#End Region ' Menu

#Region " TreeView "

  ''' <summary>
  ''' Returns Nothing for a missing or nonexistent folder, or when reading it throws. Template
  ''' folders get image 2 without their children being inspected; other folders get 0 or 1 depending
  ''' on whether they have subfolders.
  ''' </summary>
  Private Function GetNode(ByVal ivDirectoryInfo As DirectoryInfo) As TreeNode
    Try
      If ivDirectoryInfo Is Nothing Then Return Nothing
      If Not ivDirectoryInfo.Exists Then Return Nothing

      Dim vNode As New TreeNode(ivDirectoryInfo.Name)
      vNode.Tag = ivDirectoryInfo

      If obj_LastTemplate.IsTemplateValid(ivDirectoryInfo, Declares.pTemplateName) Then
        vNode.ImageIndex = 2
        vNode.SelectedImageIndex = 2
      Else
        Dim vEnumerateDirectories As IEnumerable(Of DirectoryInfo) = ivDirectoryInfo.EnumerateDirectories
        ' Count enumerates every subfolder only to decide between the two folder images.
        If vEnumerateDirectories Is Nothing OrElse vEnumerateDirectories.Count = 0 Then
          vNode.ImageIndex = 1
          vNode.SelectedImageIndex = 1
        Else
          vNode.ImageIndex = 0
          vNode.SelectedImageIndex = 0
        End If
      End If

      Return vNode

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "GetNode")
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Adds one level of child nodes, either as roots (parent Nothing) or under the given node. Any
  ''' failure, including an empty or nonexistent path, clears the whole tree and not just that
  ''' level.
  ''' </summary>
  Private Sub UpdateChildNodes(ByVal ivPath As String, ByVal ivParentNode As TreeNode)

    Try
      ' BeginUpdate and EndUpdate bracket the node additions so the tree repaints once instead of
      ' after each node.
      tvTemplates.BeginUpdate()
      Try
        Dim vDirectoryInfo As New DirectoryInfo(ivPath)
        If vDirectoryInfo Is Nothing Then Throw New Exception
        If Not vDirectoryInfo.Exists Then Throw New Exception

        Dim vEnumerateDirectories As IEnumerable(Of DirectoryInfo) = vDirectoryInfo.EnumerateDirectories
        For i As Integer = 0 To vEnumerateDirectories.Count - 1
          Dim vNode As TreeNode = GetNode(vEnumerateDirectories(i))
          If vNode IsNot Nothing Then
            If (ivParentNode Is Nothing) Then
              tvTemplates.Nodes.Add(vNode)
            Else
              ivParentNode.Nodes.Add(vNode)
            End If
          End If
        Next i
        '-------------------------------------------------------------------------------------Error
      Catch ex As Exception
        tvTemplates.Nodes.Clear()
      End Try
      tvTemplates.EndUpdate()

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Browse is always available; Refresh is enabled only when LibraryPath parses as a directory
  ''' that exists.
  ''' </summary>
  Private Sub tsTemplates_UpdateStates()
    Try
      '-------------------------------------------------------------------------------------Browse
      tsTemplates_Browse.Enabled = True

      Dim vDI As DirectoryInfo = Nothing
      Call lib_Parse.DirectoryInfoTryParse(_LastTemplate.LibraryPath, vDI)
      '-------------------------------------------------------------------------------------Refresh
      tsTemplates_Refresh.Enabled = ((vDI IsNot Nothing) AndAlso (vDI.Exists))
      '-------------------------------------------------------------------------------------Error
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "tsTemplates_UpdateStates")
    End Try
  End Sub

#End Region ' TreeView

#Region " Objects "

  ''' <summary>
  ''' The form hides instead of closing, so its state survives while the pick happens; OutputFlag
  ''' names which pick was requested.
  ''' </summary>
  Private Sub Objects_Last_Click(sender As Object, e As EventArgs) Handles pbObjects_Last.Click, lbObjects_Last.Click
    Me.DialogResult = DialogResult.None
    _OutputFlag = "Last_Select"
    Me.Hide()
  End Sub

  ''' <summary>
  ''' Previews the last object by selecting it in the document after clearing any earlier preview.
  ''' </summary>
  Private Sub Objects_Last_MouseHover(sender As Object, e As EventArgs) Handles pbObjects_Last.MouseHover, lbObjects_Last.MouseHover
    Try
      ClearPreview()
      Dim vROb As RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.Find(_LastTemplate.Last)
      If vROb IsNot Nothing Then
        vROb.Select(True)
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Objects_Last_MouseHover")
    End Try
  End Sub

  Private Sub Objects_TemplateOrigin_Click(sender As Object, e As EventArgs) Handles pbObjects_TemplateOrigin.Click, lbObjects_TemplateOrigin.Click
    Me.DialogResult = DialogResult.None
    _OutputFlag = "InsertPoint_Select"
    Me.Hide()
  End Sub

  Private Sub Objects_TemplateOrigin_MouseHover(sender As Object, e As EventArgs) Handles pbObjects_TemplateOrigin.MouseHover, lbObjects_TemplateOrigin.MouseHover
    Try
      ClearPreview()
      ' An invalid plane is simply not drawn; the cleared preview stays empty.
      If _LastTemplate.InsertPlane.IsValid Then
        Dim vDOI As New obj_DisplayObjectItem(True)
        vDOI.Object = _LastTemplate.InsertPlane
        MyPlugin.Display.OnCmdDrawObjs.Add(vDOI)
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "Objects_TemplateOrigin_MouseHover")
    End Try
  End Sub

  Private Sub Objects_MouseLeave(sender As Object, e As EventArgs) _
                                 Handles pbObjects_Last.MouseLeave, lbObjects_Last.MouseLeave, pbObjects_TemplateOrigin.MouseLeave, lbObjects_TemplateOrigin.MouseLeave

    Call ClearPreview()
  End Sub

  ''' <summary>
  ''' Empties the plugin's command draw list and unselects every document object, including
  ''' selections made outside this dialog.
  ''' </summary>
  Private Sub ClearPreview()
    Try
      'disable preview
      MyPlugin.Display.OnCmdDrawObjs.Clear()
      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "ClearPreview")
    End Try
  End Sub

#End Region ' Objects

#Region " Data "

  ''' <summary>
  ''' Every data and option edit funnels into Menu_CheckData, which keeps _LastTemplate and the OK
  ''' button current.
  ''' </summary>
  Private Sub LastData_Numeric_ValueChanged(sender As Object, e As EventArgs) Handles numLastInfo_Size.ValueChanged
    Call Menu_CheckData()
  End Sub

  Private Sub LastData_ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbLastInfo_Foot.SelectedIndexChanged
    Call Menu_CheckData()
  End Sub
#End Region ' Data

#Region " Option "

  Private Sub Options_ComboBox_CheckedChanged(sender As Object, e As EventArgs) Handles cbOptions_CutConeTop.CheckedChanged,
    cbOptions_SplitBooleans.CheckedChanged, cbOptions_OtherBooleans.CheckedChanged

    Call Menu_CheckData()
  End Sub
#End Region ' Option

#Region " TreeView "

  ''' <summary>
  ''' During navigation, the selected folder's children are loaded and expanded, then Menu_ShowData
  ''' continues with the next segment; otherwise a selection only triggers revalidation.
  ''' </summary>
  Private Sub tvTemplates_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvTemplates.AfterSelect
    Try
      If (_Navigate?.Count > 0) Then
        If TypeOf (e.Node.Tag) Is DirectoryInfo Then
          Dim vDirectoryInfo As DirectoryInfo = DirectCast(tvTemplates.SelectedNode.Tag, DirectoryInfo)
          Call UpdateChildNodes(vDirectoryInfo.FullName, e.Node)
          e.Node.ExpandAll()
        End If
        Call MyClass.Menu_ShowData()
      Else
        Call MyClass.Menu_CheckData()
      End If
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "tvTemplates_AfterSelect")
    End Try
  End Sub

  Private Sub tvTemplates_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvTemplates.BeforeExpand
  End Sub

  Private Sub tvTemplates_Click(sender As Object, e As EventArgs) Handles tvTemplates.Click
  End Sub

  ''' <summary>
  ''' Loads children on demand for a leaf folder that is not a template. Nodes that already have
  ''' children are left as they are, so a second double-click adds no duplicates.
  ''' </summary>
  Private Sub tvTemplates_DoubleClick(sender As Object, e As EventArgs) Handles tvTemplates.DoubleClick
    Try
      Dim vTreeView As TreeView = DirectCast(sender, TreeView)
      If vTreeView.SelectedNode.Nodes.Count = 0 Then
        Dim vDirectoryInfo As DirectoryInfo = DirectCast(vTreeView.SelectedNode.Tag, DirectoryInfo)
        If Not obj_LastTemplate.IsTemplateValid(vDirectoryInfo, Declares.pTemplateName) Then
          Dim vEnumerateDirectories As IEnumerable(Of DirectoryInfo) = vDirectoryInfo.EnumerateDirectories
          For i As Integer = 0 To vEnumerateDirectories.Count - 1
            Dim vNode As TreeNode = GetNode(vEnumerateDirectories(i))
            If vNode IsNot Nothing Then vTreeView.SelectedNode.Nodes.Add(vNode)
          Next i
          vTreeView.SelectedNode.ExpandAll()
        End If
      End If
      '-------------------------------------------------------------------------------------Complete
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "tvTemplates_DoubleClick")
    End Try
  End Sub

  ''' <summary>
  ''' Looks for a preview inside a valid template folder under the hovered node: a PNG named after
  ''' pTemplateName is preferred, with the 3dm file of the same name as the fallback.
  ''' </summary>
  Private Sub tvTemplates_MouseMove(sender As Object, e As MouseEventArgs) Handles tvTemplates.MouseMove
    Try
      Dim vFileInfo As FileInfo = Nothing
      Dim vHitTestInfo As TreeViewHitTestInfo = DirectCast(sender, TreeView).HitTest(e.X, e.Y)
      If vHitTestInfo.Node IsNot Nothing Then
        Dim vNode As TreeNode = vHitTestInfo.Node
        If (vNode.Tag IsNot Nothing) AndAlso (TypeOf (vNode.Tag) Is DirectoryInfo) Then
          Dim vDirectoryInfo As DirectoryInfo = DirectCast(vNode.Tag, DirectoryInfo)
          If obj_LastTemplate.IsTemplateValid(vDirectoryInfo, Declares.pTemplateName) Then
            vFileInfo = New FileInfo(vDirectoryInfo.FullName & $"\{Declares.pTemplateName}.png")
            If Not vFileInfo.Exists Then
              vFileInfo = New FileInfo(vDirectoryInfo.FullName & $"\{Declares.pTemplateName}.3dm")
            End If
          End If
        End If
      End If

      ' With no preview file, the popup is hidden if it is showing.
      If (vFileInfo Is Nothing) OrElse (Not vFileInfo.Exists) Then
        If _ThumbnailDialog.Visible Then
          _ThumbnailDialog.Hide()
          Exit Sub
        End If
      End If

      If (vFileInfo IsNot Nothing) AndAlso (vFileInfo.Exists) Then
        ' The popup is owned by this form and is moved to the cursor position on every mouse move
        ' over a template.
        _ThumbnailDialog.SetPreview(vFileInfo)
        If Not _ThumbnailDialog.Visible Then
          _ThumbnailDialog.Show(Me)
          Me.BringToFront()
        End If
        _ThumbnailDialog.Location = tvTemplates.PointToScreen(New System.Drawing.Point(e.X, e.Y))
      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "tvTemplates_MouseMove")
    End Try
  End Sub

  ''' <summary>
  ''' Hides the thumbnail when the pointer leaves the tree, since MouseMove no longer fires there.
  ''' </summary>
  Private Sub tvTemplates_MouseLeave(sender As Object, e As EventArgs) Handles tvTemplates.MouseLeave
    If _ThumbnailDialog.Visible Then
      _ThumbnailDialog.Hide()
    End If
  End Sub
#End Region ' TreeView

#Region " ToolStrip "

  Private Sub tsTemplates_Browse_Click(sender As Object, e As EventArgs) Handles tsTemplates_Browse.Click

    Try
      Dim vFolderBrowserDialog As New FolderBrowserDialog
      ' The browser starts at the current library when its path parses as a directory.
      vFolderBrowserDialog.Description = MyPlugin.d.Get("Select last templates library")

      Dim vDirectoryInfo As DirectoryInfo = Nothing
      If lib_Parse.DirectoryInfoTryParse(_LastTemplate.LibraryPath, vDirectoryInfo) Then
        vFolderBrowserDialog.SelectedPath = vDirectoryInfo.FullName
      End If

      If vFolderBrowserDialog.ShowDialog(_Win32Handle) = System.Windows.Forms.DialogResult.OK Then
        ' library can mutate to a subdirectory, so every time has to be checked
        _LastTemplate.LibraryPath = vFolderBrowserDialog.SelectedPath
        ' Refresh is enabled before PerformClick because the refresh handler exits early while its
        ' button is disabled.
        tsTemplates_Refresh.Enabled = True
        tsTemplates_Refresh.PerformClick()
      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "tsTemplates_Browse_Click")
    End Try
  End Sub

  ''' <summary>
  ''' Rescans the library from scratch: status icons are reset in their Bitmap variant, the tree is
  ''' cleared and OK stays disabled until Menu_CheckData re-enables it.
  ''' </summary>
  Private Sub tsTemplates_Refresh_Click(sender As Object, e As EventArgs) Handles tsTemplates_Refresh.Click

    Try
      If Not tsTemplates_Refresh.Enabled Then Exit Sub

      Cursor = System.Windows.Forms.Cursors.WaitCursor
      ' Disabling the split container blocks tree and option input while the folders are
      ' rescanned.
      scMain.Enabled = False

      If _LastTemplate.Last = Guid.Empty Then
        pbObjects_Last.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, IconFactory.eIconVariant.Bitmap)
      Else
        pbObjects_Last.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, IconFactory.eIconVariant.Bitmap)
      End If
      If _LastTemplate.InsertPlane = Plane.Unset Then
        pbObjects_TemplateOrigin.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, "flatastic1_delete_svg", _IconSize, IconFactory.eIconVariant.Bitmap)
      Else
        pbObjects_TemplateOrigin.Image = IconFactory.GetIcon(My.Resources.flatastic2_success_svg, "flatastic2_success_svg", _IconSize, IconFactory.eIconVariant.Bitmap)
      End If
      tvTemplates.Nodes.Clear()
      btOK.Enabled = False
      ' Forces a repaint so the cleared tree and wait cursor appear before the possibly slow
      ' directory scan.
      Me.Refresh()
      '-------------------------------------------------------------------------------------Repopulate
      tvTemplates.Nodes.Clear()
      ' Only top-level folders are reloaded; any earlier expansion state and navigation are lost.
      Call UpdateChildNodes(_LastTemplate.LibraryPath, Nothing)
      scMain.Enabled = True

      ' Revalidation re-derives Template from the now empty selection and sets btOK again.
      Call MyClass.Menu_CheckData()
      Cursor = System.Windows.Forms.Cursors.Default

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "tsTemplates_Refresh_Click")
    End Try
  End Sub

#End Region ' ToolStrip

End Class
End Namespace
