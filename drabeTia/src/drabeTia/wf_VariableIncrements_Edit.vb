' Runs a modal dialog that edits a grading system item's name, group, units and list of sizes. The
' constructor builds new working and original items and a list from its arguments, localizes the
' controls, and restores the list's column widths from settings. Shown creates the owner handle
' and fills the controls through Menu_ShowData. Every later edit goes through Menu_CheckData,
' which writes the control values back into the working item and enables OK only when it finds no
' errors. Each list row keeps its size item in Tag, and sizes are added or edited through a child
' size dialog.
Option Strict On

Imports System.ComponentModel
Imports System.IO
Imports [lib].net
Imports [lib].rhino.net
Imports Rhino
Imports Rhino.Geometry

Namespace drabeTia
Friend Class wf_VariableIncrements_Edit
  ''' <summary>
  ''' Working item that Menu_CheckData overwrites from the controls. The caller reads it through
  ''' GradingSystem once the dialog closes with OK.
  ''' </summary>
  Private _GradingSystem As obj_GradingSystemItem
  ''' <summary>
  ''' Kept apart from the working item so that the duplicate-name check only runs once the name
  ''' differs from the starting one.
  ''' </summary>
  Friend ReadOnly Property GradingSystem_Original As obj_GradingSystemItem
  ''' <summary>
  ''' One width per list column, padded in the constructor to the column count and saved to settings
  ''' on every resize.
  ''' </summary>
  Private _lvSizes_ColumnsWidth As List(Of Integer)
  ''' <summary>
  ''' Used for the duplicate-name lookup and for the group autocomplete entries.
  ''' </summary>
  Private _GradingSystems As obj_GradingSystemList
  ''' <summary>
  ''' Wraps the form handle as the owner of the child size dialog. It is created in Shown, after the
  ''' handle exists.
  ''' </summary>
  Private _Win32Handle As IntPrtToIWin32Window
  Private _ToolStripIconSize As Size
  ''' <summary>
  ''' Starts True, so TextChanged, SelectedIndexChanged and ColumnWidthChanged events raised while
  ''' the constructor sets up controls do nothing until Menu_ShowData clears the flag.
  ''' </summary>
  Private _IsUpdating As Boolean = True

  'Public Property
  Friend Property GradingSystem As obj_GradingSystemItem
    Get
      Return _GradingSystem
    End Get
    Set(value As obj_GradingSystemItem)
      _GradingSystem = value
    End Set
  End Property

  'Initialize
  Friend Sub New(ByVal ivGradingSystem As obj_GradingSystemItem, ByVal ivGradingSystems As obj_GradingSystemList, ByVal ivMenuPosition As Point)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Me.SuspendLayout()
    Try
      ' A throw here is caught by the Catch below, which logs the message and skips the rest of
      ' the setup.
      If ivGradingSystem Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivGradingSystem)))
      If ivGradingSystems Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(ivGradingSystems)))

      'Make new properties object
      Me._GradingSystem = New obj_GradingSystemItem(ivGradingSystem)
      Me._GradingSystem_Original = New obj_GradingSystemItem(ivGradingSystem)
      Me._GradingSystems = New obj_GradingSystemList(ivGradingSystems)

      'Set dialog position
      If ivMenuPosition.IsEmpty = True Then
        Me.StartPosition = FormStartPosition.CenterParent
      Else
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = lib_Forms.FormToScreen(ivMenuPosition, Me.Size)
      End If

      'Text
      Me.Text = String.Format(MyPlugin.d.Get("Edit variable increments [{0}]"), Me._GradingSystem.Name)

      'Buttons
      Me.btOK.Text = MyPlugin.d.Get("OK")
      Me.btCancel.Text = MyPlugin.d.Get("Cancel")

      'Store the icon size
      Me._ToolStripIconSize = Me.pbToolStrip.Size

      'Properties tab
      'Text
      Me.tpProperties.Text = MyPlugin.d.Get("Properties")

      'gbProperties
      Me.gbProperties.Text = MyPlugin.d.Get("Properties")

      'Properties_Name
      Me.lbProperties_Name.Text = MyPlugin.d.Get("Name")

      'Properties_Group
      Me.lbProperties_Group.Text = MyPlugin.d.Get("Group")
      ' Group suggestions come from the groups of all systems in the list, so typing can append an
      ' existing group name.
      Me.tbProperties_Group.AutoCompleteSource = AutoCompleteSource.CustomSource
      Me.tbProperties_Group.AutoCompleteMode = AutoCompleteMode.SuggestAppend
      Me.tbProperties_Group.AutoCompleteCustomSource = New AutoCompleteStringCollection
      Dim ivGroups As List(Of String) = Me._GradingSystems.GetGroups()
      For i = 0 To ivGroups.Count - 1
        Me.tbProperties_Group.AutoCompleteCustomSource.Add(ivGroups(i))
      Next

      'Properties_Units
      Me.lbProperties_Units.Text = MyPlugin.d.Get("Units")
      Me.cbProperties_Units.Items.Clear()
      ' Only these three units are offered. Each entry keeps its English enum name next to the
      ' localized text, and Menu_CheckData parses that English name back.
      For Each ivName As String In {Rhino.UnitSystem.Millimeters.ToString, Rhino.UnitSystem.Centimeters.ToString, Rhino.UnitSystem.Inches.ToString}
        Dim ivItem As New obj_LocalizeString(ivName, MyPlugin.d.Get(ivName))
        Me.cbProperties_Units.Items.Add(ivItem)
      Next

      'Sizes tab
      'Text
      Me.tpSizes.Text = MyPlugin.d.Get("Sizes")

      'Sizes_ToolStrip
      Me.tsSizes.ImageScalingSize = Me._ToolStripIconSize

      'tsSizes_Add
      Me.tsSizes_Add.Text = MyPlugin.d.Get("Add")
      Me.tsSizes_Add.Image = IconFactory.GetIcon(My.Resources.flatastic1_add_svg, NameOf(My.Resources.flatastic1_add_svg), Me._ToolStripIconSize, IconFactory.eIconVariant.Normal)

      'tsSizes_Edit
      Me.tsSizes_Edit.Text = MyPlugin.d.Get("Edit")
      Me.tsSizes_Edit.Image = IconFactory.GetIcon(My.Resources.office1_edit_svg, NameOf(My.Resources.office1_edit_svg), Me._ToolStripIconSize, IconFactory.eIconVariant.Normal)

      'tsSizes_Delete
      Me.tsSizes_Delete.Text = MyPlugin.d.Get("Delete")
      Me.tsSizes_Delete.Image = IconFactory.GetIcon(My.Resources.flatastic1_delete_svg, NameOf(My.Resources.flatastic1_delete_svg), Me._ToolStripIconSize, IconFactory.eIconVariant.Normal)

      'lvSizes
      Me.chSizes_Size.Text = MyPlugin.d.Get("Size")
      Me.chSizes_Dimensions.Text = MyPlugin.d.Get("Dimensions")

      'Column widths
      Me._lvSizes_ColumnsWidth = lib_Convert.ToIntegerList(My.Settings.wf_Grading_VariableIncrements_Edit_lvSizes_ColumnsWidth)
      If Me._lvSizes_ColumnsWidth Is Nothing Then Me._lvSizes_ColumnsWidth = New List(Of Integer)
      For i = 0 To Me.lvSizes.Columns.Count - 1
        If Me._lvSizes_ColumnsWidth.Count - 1 < i Then Me._lvSizes_ColumnsWidth.Add(60)
        Me.lvSizes.Columns(i).Width = Me._lvSizes_ColumnsWidth(i)
      Next

      Call ListView_Sort(Me.lvSizes, 0, SortOrder.Ascending, False, Nothing)

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, ".ctor")

    End Try
    ' Sits outside the Try so layout resumes even when setup failed.
    Me.ResumeLayout()

  End Sub

  'Shown
  Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    Try
      'Initialize
      Me._Win32Handle = New IntPrtToIWin32Window(Me.Handle)
      Me.DialogResult = DialogResult.None

      'Show gradingsystems data
      Call Menu_ShowData()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(Me_Shown))

    End Try

  End Sub

  'Me_FormClosing
  Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

  End Sub

  'Me_HelpRequested
  Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
    Call RequestHelp()
  End Sub

  'Me_HelpButtonClicked
  Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
    ' Cancelling stops the default help mode, so the title-bar help button gives the same help as
    ' F1.
    e.Cancel = True
    Call RequestHelp()
  End Sub

  'RequestHelp
  Private Sub RequestHelp()
    ' Help depends on the last plugin command and on this form's type.
    Call md_Plugin.OnHelp(MyPlugin.LastCommand, Me.GetType)
  End Sub

  Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
    Me.DialogResult = DialogResult.Cancel
    Me.Close()
  End Sub

  Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
    ' The dialog closes with OK only when the check finds no errors.
    If Menu_CheckData() = True Then
      Me.DialogResult = DialogResult.OK
      Me.Close()
    End If
  End Sub

#Region "Menu"

  'Show data
  Private Sub Menu_ShowData()

    Try
      ' Setting the text boxes and the combo raises change events. With the flag set, those events
      ' return without writing half-loaded values back into the item.
      Me._IsUpdating = True

      'Properties
      Me.tbProperties_Name.Text = Me._GradingSystem.Name
      Me.tbProperties_Group.Text = Me._GradingSystem.Group
      ' A unit that is not one of the three listed falls back to the first entry, Millimeters.
      Dim ivIndex As Integer = obj_LocalizeString.IndexOf(Me.cbProperties_Units, Me._GradingSystem.Units.ToString)
      If ivIndex < 0 Then ivIndex = 0
      Me.cbProperties_Units.SelectedIndex = ivIndex

      'Sizes
      Me.lvSizes.Items.Clear()
      ' Each row's Tag holds its size item. Menu_CheckData later rebuilds Sizes from these tags.
      ' Null items give no row.
      For i = 0 To Me._GradingSystem.Sizes.Count - 1
        Dim ivListViewItem As ListViewItem = Me.GetListViewItem(Me._GradingSystem.Sizes(i))
        If ivListViewItem Is Nothing = False Then
          Me.lvSizes.Items.Add(ivListViewItem)
        End If
      Next
      Call Me.tsSizes_UpdateStates()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))

    End Try

    ' The flag is cleared before the final check, so label colors and the OK state reflect the
    ' loaded data.
    Me._IsUpdating = False
    Call Me.Menu_CheckData()

  End Sub

  'Check data
  Private Function Menu_CheckData() As Boolean

    ' Guard against re-entry. Removing characters from the name box raises TextChanged, which
    ' calls back into this function while it is running.
    If Me._IsUpdating = True Then Return False

    Dim ivErrors As Integer = 0

    Try
      Me._IsUpdating = True

      'tbProperties_Name
      Call lib_Forms.TextBox_RemoveChars(Me.tbProperties_Name, New String(Path.GetInvalidFileNameChars))
      Me._GradingSystem.Name = Me.tbProperties_Name.Text
      ' The name is only checked against the list when it has changed. For example, original "A"
      ' and new text "B" give an error if "B" already exists, while leaving "A" as it is never
      ' counts as an error.
      If Me._GradingSystem_Original.Name <> Me._GradingSystem.Name Then
        If Me._GradingSystems.IndexOf(Me.tbProperties_Name.Text) >= 0 Then
          ivErrors += 1
          Me.lbProperties_Name.ForeColor = Color.Red
          Me.Tip.SetToolTip(Me.lbProperties_Name, MyPlugin.d.Get("The name exists."))
        ElseIf String.IsNullOrWhiteSpace(Me.tbProperties_Name.Text) = True Then
          ivErrors += 1
          Me.lbProperties_Name.ForeColor = Color.Red
          Me.Tip.SetToolTip(Me.lbProperties_Name, "The text can't be empty.")
        Else
          Me.lbProperties_Name.ForeColor = SystemColors.ControlText
          Me.Tip.SetToolTip(Me.lbProperties_Name, "")
        End If
      Else
        Me.lbProperties_Name.ForeColor = SystemColors.ControlText
        Me.Tip.SetToolTip(Me.lbProperties_Name, "")
      End If

      'tbProperties_Group
      Me._GradingSystem.Group = Me.tbProperties_Group.Text
      If String.IsNullOrWhiteSpace(Me._GradingSystem.Group) = True Then
        ivErrors += 1
        Me.lbProperties_Group.ForeColor = Color.Red
        Me.Tip.SetToolTip(Me.lbProperties_Group, "The text can't be empty.")
      Else
        Me.lbProperties_Group.ForeColor = SystemColors.ControlText
        Me.Tip.SetToolTip(Me.lbProperties_Group, "")
      End If

      'cbProperties_Units
      Dim ivUnitSystem As String = DirectCast(Me.cbProperties_Units.SelectedItem, obj_LocalizeString).English
      ' Parsing the English name means the translated display text does not affect the stored
      ' unit.
      [Enum].TryParse(ivUnitSystem, ignoreCase:=True, result:=Me._GradingSystem.Units)

      'Add sizes
      Me._GradingSystem.Sizes.Clear()
      For i = 0 To Me.lvSizes.Items.Count - 1
        If Me.lvSizes.Items(i).Tag Is Nothing = False AndAlso TypeOf Me.lvSizes.Items(i).Tag Is obj_SizeItem Then
          Me._GradingSystem.Sizes.Add(DirectCast(Me.lvSizes.Items(i).Tag, obj_SizeItem))
        End If
      Next

      'Form text
      Me.Text = String.Format(MyPlugin.d.Get("Edit variable increments [{0}]"), Me._GradingSystem.Name)

      ' Whatever IsValid checks on the whole item counts as one more error.
      If Me._GradingSystem.IsValid = False Then ivErrors += 1
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(Menu_CheckData))
      ivErrors += 1
    End Try

    Me._IsUpdating = False
    ' OK stays disabled while any error remains, including the error from a caught exception.
    Me.btOK.Enabled = ivErrors = 0

    Return ivErrors = 0

  End Function

#End Region

#Region "lvSizes"

  'GetListViewItem
  Private Function GetListViewItem(ByVal item As obj_SizeItem) As ListViewItem

    Try
      If item Is Nothing = True Then Return Nothing

      ' The first column shows the size with 2 decimals. The second joins length, width and height
      ' with commas, at the plugin's millimeter tolerance resolution.
      Dim ivListViewItem As New ListViewItem(lib_Utils.FormatNumber(item.Size, 2, False, True))
      ivListViewItem.Font = New Font(Me.Font, FontStyle.Regular)
      ivListViewItem.Tag = item
      ivListViewItem.SubItems.Add(lib_Utils.FormatNumber(item.Dimensions.Length, MyPlugin.ToleranceMillimetersResolution(), False, True) & "," &
                                  lib_Utils.FormatNumber(item.Dimensions.Width, MyPlugin.ToleranceMillimetersResolution(), False, True) & "," &
                                  lib_Utils.FormatNumber(item.Dimensions.Height, MyPlugin.ToleranceMillimetersResolution(), False, True))
      Return ivListViewItem

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(GetListViewItem))
    End Try

    Return Nothing
  End Function

  'tsSizes_UpdateStates
  Private Sub tsSizes_UpdateStates()

    Try
      'tsSizes_Add
      'selected
      Dim ivSelectedItemCount As Integer = 0
      ' Counts the selected rows by walking all rows. The toolbar buttons below use
      ' SelectedItems.Count.
      For Each ivItem As ListViewItem In Me.lvSizes.Items
        If ivItem.Selected = True Then ivSelectedItemCount += 1
      Next
      ' Add is always available. Edit needs exactly one selected row, and Delete needs at least
      ' one.
      Me.tsSizes_Add.Enabled = True

      'tsSizes_Edit
      Me.tsSizes_Edit.Enabled = Me.lvSizes.SelectedItems.Count = 1

      'tsSizes_Delete
      Me.tsSizes_Delete.Enabled = Me.lvSizes.SelectedItems.Count >= 1

      'ssSizes_Info
      Me.ssSizes_Info.Text = String.Format(MyPlugin.d.Get("Selected items: {0}/{1}"), ivSelectedItemCount, Me.lvSizes.Items.Count.ToString)

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(tsSizes_UpdateStates))
    End Try
  End Sub

  'Properties_TextBox_TextChanged
  Private Sub Properties_TextBox_TextChanged(sender As Object, e As EventArgs) Handles tbProperties_Name.TextChanged, tbProperties_Group.TextChanged
    Call Menu_CheckData()
  End Sub

  'Properties_ComboBox_SelectedIndexChanged
  Private Sub Properties_ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbProperties_Units.SelectedIndexChanged
    Call Menu_CheckData()
  End Sub

  'lvSizes_ColumnWidthChanged
  Private Sub lvSizes_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvSizes.ColumnWidthChanged
    Try
      ' Width changes made while the form is updating are not saved.
      If Me._IsUpdating = True Then Return

      If e.ColumnIndex >= 0 Then
        ' The index is in range because the constructor padded the list to the column count. The
        ' new width is saved to settings at once.
        Me._lvSizes_ColumnsWidth(e.ColumnIndex) = Me.lvSizes.Columns(e.ColumnIndex).Width
        My.Settings.wf_Grading_VariableIncrements_Edit_lvSizes_ColumnsWidth = lib_Convert.ToStringCollection(Me._lvSizes_ColumnsWidth)
      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(lvSizes_ColumnWidthChanged))
    End Try
  End Sub

  'lvSizes_KeyDown
  Private Sub lvSizes_KeyDown(sender As Object, e As KeyEventArgs) Handles lvSizes.KeyDown
    Try
      'https://docs.microsoft.com/en-us/dotnet/api/system.windows.forms.keys?view=net-5.0#fields

      If e.KeyCode = Keys.Insert Then
        Call Me.tsSizes_Add.PerformClick()

      ElseIf e.KeyCode = Keys.F2 Then
        Call Me.tsSizes_Edit.PerformClick()

      ElseIf e.KeyCode = Keys.F5 Then

      ElseIf e.KeyCode = Keys.Delete Then
        Call Me.tsSizes_Delete.PerformClick()

      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(lvSizes_KeyDown))
    End Try
  End Sub

  'lvSizes_SelectedIndexChanged
  Private Sub lvSizes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvSizes.SelectedIndexChanged
    Try
      If Me._IsUpdating = True Then Return
      Call Me.tsSizes_UpdateStates()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(lvSizes_SelectedIndexChanged))
    End Try
  End Sub

  'lvSizes_DoubleClick
  Private Sub lvSizes_DoubleClick(sender As Object, e As EventArgs) Handles lvSizes.DoubleClick
    ' Double-click runs Edit, which does nothing unless exactly one row is selected.
    Call Me.tsSizes_Edit.PerformClick()
  End Sub

  'tsSizes_Add_Click
  Private Sub tsSizes_Add_Click(sender As Object, e As EventArgs) Handles tsSizes_Add.Click
    Try
      If Me.tsSizes_Add.Enabled = False Then Return

      ' Clearing the selection makes Size_Edit append the new row instead of replacing a selected
      ' one.
      Call Me.lvSizes.SelectedItems.Clear()
      Call Me.Size_Add(Cursor.Position)

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(tsSizes_Add_Click))
    End Try
  End Sub

  'tsSizes_Edit_Click
  Private Sub tsSizes_Edit_Click(sender As Object, e As EventArgs) Handles tsSizes_Edit.Click
    Try
      If Me.tsSizes_Edit.Enabled = False Then Return

      'Get the point in top left corner, like menu
      If Me.lvSizes.SelectedItems.Count <> 1 Then Return
      If TypeOf Me.lvSizes.SelectedItems(0).Tag Is obj_SizeItem = False Then Return
      Dim ivSize As obj_SizeItem = DirectCast(Me.lvSizes.SelectedItems(0).Tag, obj_SizeItem)
      ' Places the child dialog at the cursor, moved down by 1.5 font heights. For example, cursor
      ' Y 400 with font height 14 gives Y 421.
      Dim ivMenuPosition As New Point(Cursor.Position.X, CInt(Cursor.Position.Y + Me.lvSizes.Font.Height * 1.5))

      'Edit size
      Call Me.Size_Edit(ivSize, ivMenuPosition)

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(tsSizes_Edit_Click))
    End Try
  End Sub

  'tsSizes_Delete_Click
  Private Sub tsSizes_Delete_Click(sender As Object, e As EventArgs) Handles tsSizes_Delete.Click
    Try
      If Me.tsSizes_Delete.Enabled = False Then Return

      'Get list of ListViewItem to be removed
      If Me.lvSizes.SelectedItems.Count > 0 Then

        'Get List to be deleted
        Dim ivItems As New List(Of ListViewItem)
        ' The selected rows are copied first because removing rows changes SelectedItems while it
        ' is being read.
        For i = 0 To Me.lvSizes.SelectedItems.Count - 1
          ivItems.Add(Me.lvSizes.SelectedItems(i))
        Next

        'Remove items
        For i = 0 To ivItems.Count - 1
          Me.lvSizes.Items.Remove(ivItems(i))
        Next

        'Check data
        Call Menu_CheckData()

      End If


    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(tsSizes_Delete_Click))
    End Try
  End Sub

  'Edit size
  Private Sub Size_Edit(ByVal item As obj_SizeItem, ByVal ivMenuPosition As Point)

    Dim ivDialog As wf_Grading_Size_Edit = Nothing

    Try

      'Open and fill form
      ivDialog = New wf_Grading_Size_Edit(item, Me._GradingSystem.Sizes, ivMenuPosition)

      'Show form
      Call ivDialog.ShowDialog(Me._Win32Handle)

      'Process Result
      If ivDialog.DialogResult = DialogResult.OK Then
        Dim ivSizeItem As obj_SizeItem = ivDialog.SizeItem
        Dim ivListViewItem As ListViewItem = Me.GetListViewItem(ivSizeItem)
        If ivListViewItem Is Nothing = False Then
          ' When a row is selected (Edit), the new row replaces it at the same index. With no
          ' selection (Add), the new row is appended.
          If Me.lvSizes.SelectedItems.Count > 0 Then
            Me.lvSizes.Items(Me.lvSizes.SelectedItems(0).Index) = ivListViewItem
            Call ivListViewItem.EnsureVisible()
            ivListViewItem.Selected = True
          Else
            Me.lvSizes.Items.Add(ivListViewItem)
            Call ivListViewItem.EnsureVisible()
            ivListViewItem.Selected = True
          End If
        End If
        Call Menu_CheckData()
      End If

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(Size_Edit))
    End Try

    ' The dialog is disposed whether or not it ended with OK and whether or not an exception
    ' occurred.
    If ivDialog Is Nothing = False Then ivDialog.Dispose()
    Call Me.lvSizes.Focus()
  End Sub

  'Add size
  Private Sub Size_Add(ByVal ivMenuPosition As Point)

    Try
      'Initialize new size with default values
      Dim ivItem As New obj_SizeItem(True)
      ' A new size defaults to the last size plus 1. For example, if the last size is 42, the new
      ' one gets 43. Here "last" means last in Sizes, which follows the row order.
      If Me._GradingSystem.Sizes.Count > 0 Then ivItem.Size = Me._GradingSystem.Sizes(Me._GradingSystem.Sizes.Count - 1).Size + 1

      'Edit size
      Call Size_Edit(ivItem, ivMenuPosition)

    Catch ex As Exception
    End Try
  End Sub


#End Region

End Class
End Namespace
