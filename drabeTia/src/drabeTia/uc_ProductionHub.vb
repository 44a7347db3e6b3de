' Hosts a toolbar of production commands above a tree that mirrors the lasts, their parts and part
' stock found in MyData. The constructor runs ConfigControls to load icons and translated texts,
' then starts tRefresh, whose Tick polls MyData and updates the tree in place. Each node's Tag
' keeps the item it showed on the previous pass, so a subtree is rewritten only when its item no
' longer compares equal. Toolbar clicks go to lib_Tabs.CommandFromTab as command names, and three
' buttons pick between two commands by mouse button. Tooltips are custom-sized and custom-painted
' from the shared _TooltipText array, which the MouseEnter handler fills before the tip is shown.
Imports System.Threading
Imports System.Windows.Forms
Imports drabeTia.Declares
Imports Rhino
Imports Rhino.UI
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports [lib].net
Imports [lib].rhino.net
Namespace drabeTia
''' <summary>
''' The class carries a fixed GUID, so anything that looks up this control type by GUID depends on
''' this value staying the same.
''' </summary>
<System.Runtime.InteropServices.Guid("0fd21547-c6ea-424e-9d70-2720c29c291b")>
Public Class uc_ProductionHub

    ''' <summary>
    ''' Taken from the designer size of pbToolStrip, then used for every toolbar image, both image
    ''' lists and the tree indent, so resizing that picture box rescales the whole control.
    ''' </summary>
    Dim _ToolStripIconSize As Size

    ''' <summary>
    ''' Scratch references reused during each refresh pass; they only hold the node currently being
    ''' worked on and carry no meaning between ticks.
    ''' </summary>
    Private tnThisLast As TreeNode
    Private tnTask As TreeNode
    Private tnPart As TreeNode
    Private tnStock As TreeNode

    ''' <summary>
    ''' Two-entry tooltip text: index 0 is the first line and index 1 an optional second line, which
    ''' counts only when it is not blank. The MouseEnter and MouseLeave handlers write it, and
    ''' Tip_Popup and Tip_Draw read it.
    ''' </summary>
    Dim _TooltipText(1) As String

    ''' <summary>
    ''' InitializeComponent must come first because ConfigControls and the timer work on the
    ''' controls it creates.
    ''' </summary>
    Sub New()
        InitializeComponent()
        ' Layout is suspended while many properties change and resumed after End Try, so it
        ' resumes even when setup throws. ConfigControls catches its own exceptions, so
        ' tRefresh.Start is still reached if icon setup fails.
        Me.SuspendLayout()
        Try
            ' setup
            Call ConfigControls()

            ' activate the timer
            tRefresh.Start()

        Catch ex As Exception
            ' Only exceptions raised outside ConfigControls end up here; they are logged and also
            ' shown to the user with the stack trace.
            MyPlugin.LogEvent(ex.Message, ".ctor")
            MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace, MyPlugin.PlugIn.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Loads every toolbar, dropdown, tree and context-menu image at _ToolStripIconSize through
    ''' IconFactory, and sets translated texts through MyPlugin.d.Get. Top-level buttons get empty
    ''' text, so only their icon shows and their label comes from the tooltip.
    ''' </summary>
    Private Sub ConfigControls()

        Try

            ' set the toolstrip image sizes
            _ToolStripIconSize = pbToolStrip.Size

            ' One icon variant is shared by every image below, so switching the look of the whole
            ' control means changing only this value.
            Dim [variant] = IconFactory.eIconVariant.normal

            ' toobar
            tsProductionHub.ImageScalingSize = _ToolStripIconSize

            ' options
            tsProductionHub_Options.Text = ""
            ' Empty Text plus an image makes this an icon-only button; its description is supplied
            ' by the MouseEnter tooltip text instead.
            tsProductionHub_Options.Image = IconFactory.GetIcon(My.Resources.office5_options_svg, NameOf(My.Resources.office5_options_svg), _ToolStripIconSize, [variant])

            ' create last template
            tsProductionHub_CreateLast.Text = ""
            tsProductionHub_CreateLast.Image = IconFactory.GetIcon(My.Resources.app_LastTemplate_svg, NameOf(My.Resources.app_LastTemplate_svg), _ToolStripIconSize, [variant])

            ' assign stock
            tsProductionHub_AssignStock.Text = ""
            tsProductionHub_AssignStock.Image = IconFactory.GetIcon(My.Resources.rhicon_SelCaptives_svg, NameOf(My.Resources.rhicon_SelCaptives_svg), _ToolStripIconSize, [variant])

            ' Machine operation station
            tsProductionHub_Station.Text = ""
            tsProductionHub_Station.Image = IconFactory.GetIcon(My.Resources.flatastic1_add_svg, NameOf(My.Resources.flatastic1_add_svg), _ToolStripIconSize, [variant])

            ' Dropdown items get both a translated caption and an icon; the Add station item
            ' reuses the same icon as its parent split button.
            tsProductionHub_Station_AddStation.Text = MyPlugin.d.Get("Add station")
            tsProductionHub_Station_AddStation.Image = IconFactory.GetIcon(My.Resources.flatastic1_add_svg, NameOf(My.Resources.flatastic1_add_svg), _ToolStripIconSize, [variant])
            tsProductionHub_Station_Import.Text = MyPlugin.d.Get("Import template")
            tsProductionHub_Station_Import.Image = IconFactory.GetIcon(My.Resources.flatastic10_open_file_svg, NameOf(My.Resources.flatastic10_open_file_svg), _ToolStripIconSize, [variant])
            tsProductionHub_Station_Export.Text = MyPlugin.d.Get("Export template")
            tsProductionHub_Station_Export.Image = IconFactory.GetIcon(My.Resources.rhicon_SaveAs_svg, NameOf(My.Resources.rhicon_SaveAs_svg), _ToolStripIconSize, [variant])

            ' milling operations
            tsProductionHub_MOps.Text = MyPlugin.d.Get("Mill operations")
            tsProductionHub_MOps.Image = IconFactory.GetIcon(My.Resources.flaticon_milling_machine_svg, NameOf(My.Resources.flaticon_milling_machine_svg), _ToolStripIconSize, [variant])

            ' work plane
            tsProductionHub_MOps_WorkPlane.Text = MyPlugin.d.Get("Work plane")
            tsProductionHub_MOps_WorkPlane.Image = IconFactory.GetIcon(My.Resources.rhicon_CPlane_3Point_svg, NameOf(My.Resources.rhicon_CPlane_3Point_svg), _ToolStripIconSize, [variant])

            ' milling 2 axis
            tsProductionHub_MOps_2x.Text = MyPlugin.d.Get("2 axis")
            tsProductionHub_MOps_2x.Image = IconFactory.GetIcon(My.Resources.rcicon_2Axis_svg, NameOf(My.Resources.rcicon_2Axis_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_FaceTop.Text = MyPlugin.d.Get("Face top")
            tsProductionHub_MOps_2x_FaceTop.Image = IconFactory.GetIcon(My.Resources.rcicon_FaceTop_svg, NameOf(My.Resources.rcicon_FaceTop_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_Facing.Text = MyPlugin.d.Get("Facing")
            tsProductionHub_MOps_2x_Facing.Image = IconFactory.GetIcon(My.Resources.rcicon_Facing_svg, NameOf(My.Resources.rcicon_Facing_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_Pocketing.Text = MyPlugin.d.Get("Pocketing")
            tsProductionHub_MOps_2x_Pocketing.Image = IconFactory.GetIcon(My.Resources.rcicon_Pocketing_svg, NameOf(My.Resources.rcicon_Pocketing_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_Profiling.Text = MyPlugin.d.Get("Profiling")
            tsProductionHub_MOps_2x_Profiling.Image = IconFactory.GetIcon(My.Resources.rcicon_Profiling_svg, NameOf(My.Resources.rcicon_Profiling_svg), _ToolStripIconSize, [variant])
            ' Engraving's caption is set here, but its image is assigned a few lines further down;
            ' the order does not matter because both are plain property sets.
            tsProductionHub_MOps_2x_Engraving.Text = MyPlugin.d.Get("Engraving")
            tsProductionHub_MOps_2x_HolePocketing.Text = MyPlugin.d.Get("Hole pocketing")
            tsProductionHub_MOps_2x_HolePocketing.Image = IconFactory.GetIcon(My.Resources.rcicon_HolePocketing_svg, NameOf(My.Resources.rcicon_HolePocketing_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_HoleProfiling.Text = MyPlugin.d.Get("Hole profiling")
            tsProductionHub_MOps_2x_HoleProfiling.Image = IconFactory.GetIcon(My.Resources.rcicon_HoleProfiling_svg, NameOf(My.Resources.rcicon_HoleProfiling_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_Engraving.Image = IconFactory.GetIcon(My.Resources.rcicon_Engraving_svg, NameOf(My.Resources.rcicon_Engraving_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_KnifeCutting.Text = MyPlugin.d.Get("Knife cutting")
            tsProductionHub_MOps_2x_KnifeCutting.Image = IconFactory.GetIcon(My.Resources.rcicon_KnifeCutting_svg, NameOf(My.Resources.rcicon_KnifeCutting_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_2x_Sawing.Text = MyPlugin.d.Get("Sawing")
            tsProductionHub_MOps_2x_Sawing.Image = IconFactory.GetIcon(My.Resources.rcicon_Sawing_svg, NameOf(My.Resources.rcicon_Sawing_svg), _ToolStripIconSize, [variant])

            ' milling 3 axis advanced
            tsProductionHub_MOps_3xAdvanced.Text = MyPlugin.d.Get("3 axis advanced")
            tsProductionHub_MOps_3xAdvanced.Image = IconFactory.GetIcon(My.Resources.rcicon_3AxisAdvanced_svg, NameOf(My.Resources.rcicon_3AxisAdvanced_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_3xAdvanced_HorizontalRoughing.Text = MyPlugin.d.Get("Horizontal roughing")
            tsProductionHub_MOps_3xAdvanced_HorizontalRoughing.Image = IconFactory.GetIcon(My.Resources.rcicon_HorizontalRoughing_svg, NameOf(My.Resources.rcicon_HorizontalRoughing_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_3xAdvanced_ParallelFinishing.Text = MyPlugin.d.Get("Parallel finishing")
            tsProductionHub_MOps_3xAdvanced_ParallelFinishing.Image = IconFactory.GetIcon(My.Resources.rcicon_ParallelFinishing_svg, NameOf(My.Resources.rcicon_ParallelFinishing_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_3xAdvanced_ProjectionPocketing.Text = MyPlugin.d.Get("Projection pocketing")
            tsProductionHub_MOps_3xAdvanced_ProjectionPocketing.Image = IconFactory.GetIcon(My.Resources.rcicon_ProjectionPocketing_svg, NameOf(My.Resources.rcicon_ProjectionPocketing_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_3xAdvanced_SpiralMachining.Text = MyPlugin.d.Get("Spiral machining")
            tsProductionHub_MOps_3xAdvanced_SpiralMachining.Image = IconFactory.GetIcon(My.Resources.rcicon_SpiralMachining_svg, NameOf(My.Resources.rcicon_SpiralMachining_svg), _ToolStripIconSize, [variant])

            ' holes
            tsProductionHub_MOps_Holes.Text = MyPlugin.d.Get("Holes")
            tsProductionHub_MOps_Holes.Image = IconFactory.GetIcon(My.Resources.rcicon_Holes_svg, NameOf(My.Resources.rcicon_Holes_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_Holes_Drill.Text = MyPlugin.d.Get("Drill")
            tsProductionHub_MOps_Holes_Drill.Image = IconFactory.GetIcon(My.Resources.rcicon_Drill_svg, NameOf(My.Resources.rcicon_Drill_svg), _ToolStripIconSize, [variant])
            tsProductionHub_MOps_Holes_Tap.Text = MyPlugin.d.Get("Tap")
            tsProductionHub_MOps_Holes_Tap.Image = IconFactory.GetIcon(My.Resources.rcicon_Tap_svg, NameOf(My.Resources.rcicon_Tap_svg), _ToolStripIconSize, [variant])

            ' tools
            tsProductionHub_MOps_Tools.Text = MyPlugin.d.Get("Tools")
            tsProductionHub_MOps_Tools.Image = IconFactory.GetIcon(My.Resources.rcicon_Tool_svg, NameOf(My.Resources.rcicon_Tool_svg), _ToolStripIconSize, [variant])

            ' robot operations
            tsProductionHub_ROps.Text = MyPlugin.d.Get("Robot operations")
            tsProductionHub_ROps.Image = IconFactory.GetIcon(My.Resources.gemini_robot_svg, NameOf(My.Resources.gemini_robot_svg), _ToolStripIconSize, [variant])
            tsProductionHub_ROps_InsertHelicoids.Text = MyPlugin.d.Get("Insert helicoids")
            tsProductionHub_ROps_InsertHelicoids.Image = IconFactory.GetIcon(My.Resources.gemini_helicoid_svg, NameOf(My.Resources.gemini_helicoid_svg), _ToolStripIconSize, [variant])
            tsProductionHub_ROps_Fusion.Text = MyPlugin.d.Get("Fusion")
            tsProductionHub_ROps_Fusion.Image = IconFactory.GetIcon(My.Resources.gemini_fusion_svg, NameOf(My.Resources.gemini_fusion_svg), _ToolStripIconSize, [variant])
            tsProductionHub_ROps_Resurface.Text = MyPlugin.d.Get("Resurface")
            tsProductionHub_ROps_Resurface.Image = IconFactory.GetIcon(My.Resources.gemini_fill_hole_svg, NameOf(My.Resources.gemini_fill_hole_svg), _ToolStripIconSize, [variant])
            ' These three robot items get only translated captions here, so any image they show
            ' comes from the designer.
            tsProductionHub_ROps_ScrewPlate.Text = MyPlugin.d.Get("Screw plate")
            tsProductionHub_ROps_SawConeTop.Text = MyPlugin.d.Get("Saw cone top")
            tsProductionHub_ROps_LaserEngraving.Text = MyPlugin.d.Get("Laser engraving")

            ' regenerate
            tsProductionHub_Regenerate.Text = ""
            tsProductionHub_Regenerate.Image = IconFactory.GetIcon(My.Resources.flatastic1_up_svg, NameOf(My.Resources.flatastic1_up_svg), _ToolStripIconSize, [variant])

            ' post
            tsProductionHub_Post.Text = ""
            tsProductionHub_Post.Image = IconFactory.GetIcon(My.Resources.flatastic2_data_upload_svg, NameOf(My.Resources.flatastic2_data_upload_svg), _ToolStripIconSize, [variant])

            ' Treeview images
            ilTreeview.ImageSize = _ToolStripIconSize
            ' The image list is cleared before adding so indexes start at 0. The add order fixes
            ' the indexes used by the refresh pass: 0 for lasts and first parts, 1 for other
            ' parts, 2 for stock.
            ilTreeview.Images.Clear()
            IconFactory.Add(ilTreeview.Images, My.Resources.app_LastTemplate_svg, NameOf(My.Resources.app_LastTemplate_svg), _ToolStripIconSize, [variant])
            IconFactory.Add(ilTreeview.Images, My.Resources.app_Part_svg, NameOf(My.Resources.app_Part_svg), _ToolStripIconSize, [variant])
            IconFactory.Add(ilTreeview.Images, My.Resources.rhicon_SelCaptives_svg, NameOf(My.Resources.rhicon_SelCaptives_svg), _ToolStripIconSize, [variant])
            IconFactory.Add(ilTreeview.Images, My.Resources.flaticon_milling_machine_svg, NameOf(My.Resources.flaticon_milling_machine_svg), _ToolStripIconSize, [variant])
            IconFactory.Add(ilTreeview.Images, My.Resources.gemini_robot_svg, NameOf(My.Resources.gemini_robot_svg), _ToolStripIconSize, [variant])
            tvProductionHub.Nodes.Clear()
            ' The indent is half the icon width. For example, a 24 px icon gives an indent of 12.
            ' A 25 px icon gives CInt(12.5), which is 12 because CInt rounds halves to even.
            tvProductionHub.Indent = CInt(_ToolStripIconSize.Width / 2)
            tvProductionHub.ImageList = ilTreeview

            ' context menu images
            ilContext.ImageSize = _ToolStripIconSize
            ' Cleared and refilled so that index 0 is the show icon and index 1 the hide icon,
            ' matching the ImageIndex values set just below; Select gets no image.
            ilContext.Images.Clear()
            IconFactory.Add(ilContext.Images, My.Resources.rhicon_Show_svg, NameOf(My.Resources.rhicon_Show_svg), _ToolStripIconSize, [variant])
            IconFactory.Add(ilContext.Images, My.Resources.rhicon_Hide_svg, NameOf(My.Resources.rhicon_Hide_svg), _ToolStripIconSize, [variant])
            cmsLast.ImageList = ilContext
            cmsLast_Show.Text = MyPlugin.d.Get("Show")
            cmsLast_Show.ImageIndex = 0
            cmsLast_Hide.Text = MyPlugin.d.Get("Hide")
            cmsLast_Hide.ImageIndex = 1
            cmsLast_Select.Text = MyPlugin.d.Get("Select")

        Catch ex As Exception
            ' Unlike the constructor, a setup failure here is only logged, never shown to the
            ' user.
            MyPlugin.LogEvent(ex.Message, NameOf(ConfigControls))

            ' this error is ... while closing so do not report that, but program should not reach there
        End Try

    End Sub
    ''' <summary>
    ''' Polls MyData and brings the tree in line with it. The timer is stopped for the whole pass
    ''' and restarted after End Try, so the next interval counts from the end of this pass and
    ''' polling continues even after an exception.
    ''' </summary>
    Private Sub tRefresh_Tick(sender As Object, e As EventArgs) Handles tRefresh.Tick

        tRefresh.Enabled = False
        Try

            ' Without data the control is disabled and emptied. Enabled is written only when it
            ' actually changes, which avoids a redundant property set on every tick.
            If MyData Is Nothing Then
                If Me.Enabled Then
                    Me.Enabled = False
                End If
                If tvProductionHub.Nodes.Count > 0 Then tvProductionHub.Nodes.Clear()
            Else
                If Not Me.Enabled Then
                    Me.Enabled = True
                End If
                ' A null or empty Lasts collection is treated the same way: the whole tree is
                ' cleared.
                If MyData.Lasts Is Nothing OrElse MyData.Lasts.Count = 0 Then
                    tvProductionHub.Nodes.Clear()
                Else
                    ' remove old treenodes
                    If tvProductionHub.Nodes.Count - 1 > MyData.Lasts.Count - 1 Then
                        For i = tvProductionHub.Nodes.Count - 1 To MyData.Lasts.Count - 1 Step -1
                            tvProductionHub.Nodes(i).Remove()
                        Next
                    End If

                    For i = 0 To MyData.Lasts.Count - 1
                        Dim last = MyData.Lasts(i)
                        ' A last with no node yet gets a fresh root node with image 0. Its Tag is
                        ' still empty here and is filled at the end of this iteration.
                        If i >= tvProductionHub.Nodes.Count Then
                            tnThisLast = New TreeNode(last.Name(MyPlugin.d))
                            tnThisLast.ImageIndex = 0
                            tnThisLast.SelectedImageIndex = tnThisLast.ImageIndex
                            tvProductionHub.Nodes.Add(tnThisLast)
                        End If

                        ' The node is re-read by index, so new and existing nodes go through the
                        ' same update path below.
                        tnThisLast = tvProductionHub.Nodes(i)
                        ' Tag holds the last as it was on the previous pass. If it still compares
                        ' equal within MyPlugin.ToleranceMillimeters, the node's text and all its
                        ' children are left untouched for this tick.
                        If Not last.IsEqual(CType(tnThisLast.Tag, obj_lsLastItem), MyPlugin.ToleranceMillimeters) Then
                            tnThisLast.Text = last.Name(MyPlugin.d)
                            ' A last without parts loses all its child nodes.
                            If last.Parts Is Nothing OrElse last.Parts.Count = 0 Then
                                If tnThisLast.Nodes.Count > 0 Then
                                    tnThisLast.Nodes.Clear()
                                End If
                            Else
                                ' remove old treenodes
                                If tnThisLast.Nodes.Count - 1 > last.Parts.Count - 1 Then
                                    ' Same backwards trimming as for root nodes, applied to the
                                    ' part children of this last.
                                    For n = tnThisLast.Nodes.Count - 1 To last.Parts.Count - 1 Step -1
                                        tnThisLast.Nodes(n).Remove()
                                    Next
                                End If

                                ' New part nodes get image 0 at position 0 and image 1 at every
                                ' later position, so the first part is drawn with the same icon as
                                ' its last. ExpandAll keeps freshly added branches open.
                                For n = 0 To last.Parts.Count - 1
                                    Dim obj = last.Parts(n)
                                    If n >= tnThisLast.Nodes.Count Then
                                        tnPart = New TreeNode(obj.Name)
                                        If n = 0 Then
                                            tnPart.ImageIndex = 0
                                        Else
                                            tnPart.ImageIndex = 1 ' Part
                                        End If

                                        tnPart.SelectedImageIndex = tnPart.ImageIndex
                                        tnThisLast.Nodes.Add(tnPart)
                                        tnThisLast.ExpandAll()
                                    End If

                                    ' update part
                                    tnPart = tnThisLast.Nodes(n)
                                    ' Parts are compared with a fixed 0.01 tolerance rather than
                                    ' the plugin tolerance used for lasts. Only on a difference
                                    ' are the text and the stock child refreshed.
                                    If Not obj.IsEqual(CType(tnPart.Tag, obj_LastPartItem), 0.01) Then
                                        tnPart.Text = obj.Name

                                        ' lasts stock
                                        If obj.Stock <> Nothing Then
                                            ' The stock child is looked up by full path: the
                                            ' part's FullPath, the tree's separator, then the
                                            ' translated "Stock". The new node below uses the same
                                            ' translated text, so the lookup finds it on later
                                            ' passes.
                                            tnStock = lib_Forms.TreeView_FindNode(tnPart.Nodes, tnPart.FullPath + tvProductionHub.PathSeparator + MyPlugin.d.Get("Stock"))
                                            If tnStock Is Nothing Then
                                                tnStock = New TreeNode(MyPlugin.d.Get("Stock"))

                                                tnStock.ImageIndex = 2 ' StockBlock
                                                tnStock.SelectedImageIndex = tnStock.ImageIndex
                                                tnPart.Nodes.Add(tnStock)
                                                tnPart.ExpandAll()
                                            End If
                                            ' The stock node's Tag is refreshed every time the
                                            ' part changes, whether the node was just created or
                                            ' found.
                                            tnStock.Tag = obj.Stock
                                        End If
                                    End If
                                    ' The part Tag is always replaced, so the next tick compares
                                    ' against the current part object.
                                    tnPart.Tag = obj
                                Next

                            End If
                        End If
                        ' Stored after the children are updated, so the next tick's equality check
                        ' for this last uses the data just displayed.
                        tnThisLast.Tag = last
                    Next
                End If

            End If

        Catch ex As Exception

        End Try

        ' Restarting here, outside the Try, keeps the refresh alive even when a pass threw
        ' partway. In that case the tree may stay half-updated until a later pass.
        tRefresh.Enabled = True

    End Sub
    ''' <summary>
    ''' Sizes the tooltip from _TooltipText rather than from the placeholder text passed to
    ''' Tip.Show. The width is 32 px for the icon area, plus the widest line, plus a 10 px right
    ''' margin: a 100 px line gives 142. The height is the font height plus 15 for one line, or
    ''' twice the font height plus 20 for two; a 13 px font gives 28 or 46.
    ''' </summary>
    Private Sub Tip_Popup(ByVal sender As Object, ByVal e As PopupEventArgs) Handles Tip.Popup
        Try
            Dim lineHeight As Integer = Me.Font.Height

            ' Measure text width
            Dim textSize = TextRenderer.MeasureText(_TooltipText(0), Me.Font)
            Dim textWidth = textSize.Width
            ' Buttons with a single action store "" as the second entry, which makes this false
            ' and keeps the tip one line high.
            Dim isMultiline As Boolean = _TooltipText.Length > 1 AndAlso Not (String.IsNullOrWhiteSpace(_TooltipText(1)))

            If isMultiline Then
                Dim textSize1 = TextRenderer.MeasureText(_TooltipText(1), Me.Font)
                textWidth = Math.Max(textSize.Width, textSize1.Width)
            End If

            ' Calculate dimensions
            Dim tooltipWidth = 32 + textWidth + 10
            ' The 32 px lead in the width equals marginX 10 plus iconSize 12 plus the 10 px gap
            ' that Tip_Draw leaves before the text.
            Dim tooltipHeight = If(isMultiline, lineHeight * 2 + 20, lineHeight + 15)

            e.ToolTipSize = New Size(tooltipWidth, tooltipHeight)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Paints the tooltip by hand: a white background, a 1 px light-gray border, then one or two
    ''' lines, each preceded by a small icon. The text comes from _TooltipText, not from the string
    ''' passed to Tip.Show. ToolTip raises this event only when owner drawing is on.
    ''' </summary>
    Private Sub Tip_Draw(sender As Object, e As DrawToolTipEventArgs) Handles Tip.Draw
        Try

            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' Background
            g.FillRectangle(Brushes.White, e.Bounds)
            ' The border rectangle is inset by one pixel on the right and bottom so those edges
            ' fall inside e.Bounds.
            g.DrawRectangle(Pens.LightGray, 0, 0, e.Bounds.Width - 1, e.Bounds.Height - 1)

            ' text settings
            Dim lineHeight As Integer = Me.Font.Height
            Dim isMultiline As Boolean = _TooltipText.Length > 1 AndAlso Not (String.IsNullOrWhiteSpace(_TooltipText(1)))

            ' icon settings
            Dim iconSize = 12
            Dim iconHeight = 16
            Dim notchHeight = 6
            Dim halfIconSize As Integer = CInt(iconSize / 2)
            Dim marginX = 10


            ' Method to draw each speak bubble
            Dim drawBubble As Action(Of Integer, Boolean) =
            Sub(yCentro, isRight)
                ' The icon is centred on yCentro. For yCentro 20, yTop is 12, the sides run down
                ' to 22, and the arc's 12 px box spans 16 to 28. The lower half-circle therefore
                ' joins the sides at 22 and closes the shape at 28.
                Dim yTop As Integer = yCentro - CInt(iconHeight / 2) ' Start at the top of the bubble

                Using pen As New Pen(Color.Black, 1)
                    ' top line
                    g.DrawLine(pen, marginX, yTop, marginX + iconSize, yTop) ' Top line

                    ' body
                    g.DrawLine(pen, marginX, yTop, marginX, yTop + iconHeight - halfIconSize)
                    ' Sides stop at yTop + iconHeight - halfIconSize, which is exactly the centre
                    ' height of the bottom arc, so the arc's ends meet the sides.
                    g.DrawLine(pen, marginX + iconSize, yTop, marginX + iconSize, yTop + iconHeight - halfIconSize)

                    ' corner bottom
                    g.DrawArc(pen, marginX, yTop + iconHeight - iconSize, iconSize, iconSize, 0, 180)

                    ' notch
                    g.DrawLine(pen, marginX, yTop + notchHeight, marginX + iconSize, yTop + notchHeight)

                    ' connection between notch and top
                    g.DrawLine(pen, marginX + halfIconSize, yTop, marginX + halfIconSize, yTop + notchHeight)

                    ' Fill the notch area with black
                    If Not isRight Then
                        ' The divider line and the centre line split the top of the icon into two
                        ' cells. The left cell is filled here and the right one in the other
                        ' branch; the fill starts 1 px inside so the outline stays visible.
                        g.FillRectangle(Brushes.Black, marginX + 1, yTop + 1, halfIconSize - 1, notchHeight - 1)
                    Else
                        g.FillRectangle(Brushes.Black, marginX + halfIconSize + 1, yTop + 1, halfIconSize - 1, notchHeight - 1)
                    End If
                End Using
            End Sub

            If Not isMultiline Then
                ' Single text (one line in the middle)
                Dim y = e.Bounds.Height \ 2 ' Center the line vertically
                drawBubble(y, False)
                g.DrawString(_TooltipText(0), e.Font, Brushes.Black, (marginX + iconSize + 10), (y - (lineHeight \ 2)))
            Else
                ' Two lines
                Dim y1 = (e.Bounds.Height \ 4) + 2 ' First line (top)
                Dim y2 = (e.Bounds.Height \ 4) * 3 - 2 ' Second line (bottom)
                ' Left bubble
                drawBubble(y1, False)
                ' Both lines start at x 32, the same offset Tip_Popup reserved in the width.
                g.DrawString(_TooltipText(0), e.Font, Brushes.Black, (marginX + iconSize + 10), (y1 - (lineHeight \ 2)))
                ' Right bubble
                drawBubble(y2, True)
                g.DrawString(_TooltipText(1), e.Font, Brushes.Black, (marginX + iconSize + 10), y2 - (lineHeight \ 2))
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Picks the one- or two-line tooltip text for the button under the mouse and shows the tip
    ''' just below it. The shown string is only a non-empty placeholder; Tip_Draw paints
    ''' _TooltipText. Senders that are neither ToolStripButton nor ToolStripSplitButton get no
    ''' tooltip.
    ''' </summary>
    Private Sub tsProductionHub_MouseEnter(sender As Object, e As EventArgs) Handles tsProductionHub_Options.MouseEnter, tsProductionHub_CreateLast.MouseEnter, tsProductionHub_AssignStock.MouseEnter, tsProductionHub_Station.MouseEnter, tsProductionHub_IOps.MouseEnter, tsProductionHub_Regenerate.MouseEnter, tsProductionHub_Post.MouseEnter
        If TypeOf sender Is ToolStripButton Then
            Dim tsb As ToolStripButton = DirectCast(sender, ToolStripButton)
            If tsb Is tsProductionHub_Options Then
                _TooltipText = {MyPlugin.d.Get("Options"), ""}
            ElseIf tsb Is tsProductionHub_CreateLast Then
                ' The second line describes the command that a right mouse button runs, as wired
                ' in tsProductionHub_CreateLast_MouseDown.
                _TooltipText = {MyPlugin.d.Get("Create last"), MyPlugin.d.Get("Create last from template")}
            ElseIf tsb Is tsProductionHub_AssignStock Then
                _TooltipText = {MyPlugin.d.Get("Assign stock"), MyPlugin.d.Get("Optimize stock")}
            ElseIf tsb Is tsProductionHub_IOps Then
                _TooltipText = {MyPlugin.d.Get("Inspect operations"), ""}
            ElseIf tsb Is tsProductionHub_Regenerate Then
                _TooltipText = {MyPlugin.d.Get("Regenerate"), MyPlugin.d.Get("Regenerate all")}
            ElseIf tsb Is tsProductionHub_Post Then
                _TooltipText = {MyPlugin.d.Get("Post"), ""}
            End If
            ' The position is relative to the toolstrip, at the button's left edge and bottom, so
            ' the tip appears directly under the hovered button.
            Tip.Show(" ", tsProductionHub, tsb.Bounds.Left, tsb.Bounds.Bottom)
        ElseIf TypeOf sender Is ToolStripSplitButton Then
            Dim tsb As ToolStripSplitButton = DirectCast(sender, ToolStripSplitButton)
            If tsb Is tsProductionHub_Station Then
                _TooltipText = {MyPlugin.d.Get("Add station"), ""}
            End If
            Tip.Show(" ", tsProductionHub, tsb.Bounds.Left, tsb.Bounds.Bottom)
        End If
    End Sub
    ''' <summary>
    ''' Hides the tip and blanks both entries, so a later popup never reuses the previous button's
    ''' text.
    ''' </summary>
    Private Sub tsProductionHub_MouseLeave(sender As Object, e As EventArgs) Handles tsProductionHub_Options.MouseLeave, tsProductionHub_CreateLast.MouseLeave, tsProductionHub_AssignStock.MouseLeave, tsProductionHub_Station.MouseLeave, tsProductionHub_IOps.MouseLeave, tsProductionHub_Regenerate.MouseLeave, tsProductionHub_Post.MouseLeave
        Tip.Hide(tsProductionHub)
        _TooltipText = {"", ""}
    End Sub

    'toolbar
    Private Sub tsProductionHub_Options_Click(sender As Object, e As EventArgs) Handles tsProductionHub_Options.Click
        ' Commands are passed to lib_Tabs.CommandFromTab as a one-item list of command names,
        ' together with the clicked item.
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"_lsOptions"}))
    End Sub
    ''' <summary>
    ''' Left empty on purpose in effect: this button acts in MouseDown, where the mouse button is
    ''' known.
    ''' </summary>
    Private Sub tsProductionHub_CreateLast_Click(sender As Object, e As EventArgs) Handles tsProductionHub_CreateLast.Click
    End Sub
    ''' <summary>
    ''' The right button runs the template command; any other button, including the middle one, runs
    ''' the create-last command.
    ''' </summary>
    Private Sub tsProductionHub_CreateLast_MouseDown(sender As Object, e As MouseEventArgs) Handles tsProductionHub_CreateLast.MouseDown

        If e.Button = MouseButtons.Right Then
            lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsLastTemplate"}))
        Else
            lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsCreateLast"}))
        End If
    End Sub
    Private Sub tsProductionHub_AssignStock_Click(sender As Object, e As EventArgs) Handles tsProductionHub_AssignStock.Click

    End Sub
    ''' <summary>
    ''' Same split as CreateLast: the right button runs stock optimization, any other button runs
    ''' stock assignment.
    ''' </summary>
    Private Sub tsProductionHub_AssignStock_MouseDown(sender As Object, e As MouseEventArgs) Handles tsProductionHub_AssignStock.MouseDown
        If e.Button = MouseButtons.Right Then
            lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsOptimizeStock"}))
        Else
            lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsAssignStock"}))
        End If
    End Sub
    ''' <summary>
    ''' The main part of the split button and its Add station item run the same command.
    ''' </summary>
    Private Sub tsProductionHub_Station_Click(sender As Object, e As EventArgs) Handles tsProductionHub_Station.ButtonClick, tsProductionHub_Station_AddStation.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsAddStation"}))
    End Sub
    Private Sub tsProductionHub_Station_Import_Click(sender As Object, e As EventArgs) Handles tsProductionHub_Station_Import.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsImportTemplate"}))
    End Sub
    Private Sub tsProductionHub_Template_ExportTemplate_Click(sender As Object, e As EventArgs) Handles tsProductionHub_Station_Export.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsExportTemplate"}))
    End Sub

    ''' <summary>
    ''' Clicking the main part of this split button has no action here; only its dropdown items send
    ''' commands.
    ''' </summary>
    Private Sub tsProductionHub_MOps_ButtonClick(sender As Object, e As EventArgs) Handles tsProductionHub_MOps.ButtonClick

    End Sub
    Private Sub tsProductionHub_MOps_WorkPlane_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_WorkPlane.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOpsWorkPlane"}))
    End Sub

    Private Sub tsProductionHub_MOps_2x_FaceTop_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_FaceTop.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xFaceTop"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_Facing_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_Facing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xFacing"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_Pocketing_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_Pocketing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xPocketing"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_Profiling_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_Profiling.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xProfiling"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_Engraving_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_Engraving.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xEngraving"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_HolePocketing_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_HolePocketing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xHolePocketing"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_HoleProfiling_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_HoleProfiling.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xHoleProfiling"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_KnifeCutting_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_KnifeCutting.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xKnifeCutting"}))
    End Sub
    Private Sub tsProductionHub_MOps_2x_Sawing_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_2x_Sawing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps2xSawing"}))
    End Sub

    Private Sub tsProductionHub_MOps_3xAdvanced_HorizontalRoughing_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_3xAdvanced_HorizontalRoughing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps3xHorizontalRoughing"}))
    End Sub
    Private Sub tsProductionHub_MOps_3xAdvanced_ParallelFinishing_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_3xAdvanced_ParallelFinishing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps3xParallelFinishing"}))
    End Sub
    Private Sub tsProductionHub_MOps_3xAdvanced_ProjectionPockting_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_3xAdvanced_ProjectionPocketing.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps3xProjectionPocketing"}))
    End Sub
    Private Sub tsProductionHub_MOps_3xAdvanced_SpiralMachining_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_3xAdvanced_SpiralMachining.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOps3xSpiralMachining"}))
    End Sub

    Private Sub tsProductionHub_MOps_Holes_Drill_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_Holes_Drill.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOpsHolesDrill"}))
    End Sub
    Private Sub tsProductionHub_MOps_Holes_Tap_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_Holes_Tap.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOpsHolesTap"}))
    End Sub

    Private Sub tsProductionHub_MOps_Tools_Click(sender As Object, e As EventArgs) Handles tsProductionHub_MOps_Tools.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsMOpsTools"}))
    End Sub

    ''' <summary>
    ''' As with MOps, only the dropdown items of this split button send commands.
    ''' </summary>
    Private Sub tsProductionHub_ROps_ButtonClick(sender As Object, e As EventArgs) Handles tsProductionHub_ROps.ButtonClick

    End Sub

    Private Sub tsProductionHub_ROps_InsertHelicoids_Click(sender As Object, e As EventArgs) Handles tsProductionHub_ROps_InsertHelicoids.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsROpsInsertHelicoids"}))
    End Sub

    Private Sub tsProductionHub_ROps_Fusion_Click(sender As Object, e As EventArgs) Handles tsProductionHub_ROps_Fusion.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsROpsFusion"}))
    End Sub
    Private Sub tsProductionHub_ROps_Resurface_Click(sender As Object, e As EventArgs) Handles tsProductionHub_ROps_Resurface.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsROpsResurface"}))
    End Sub
    Private Sub tsProductionHub_ROps_ScrewPlate_Click(sender As Object, e As EventArgs) Handles tsProductionHub_ROps_ScrewPlate.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsROpsScrewPlate"}))

    End Sub
    Private Sub tsOProductionHub_ROps_SawConeTop_Click(sender As Object, e As EventArgs) Handles tsProductionHub_ROps_SawConeTop.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsROpsSawConeTop"}))

    End Sub

    Private Sub tsProductionHub_ROps_LaserEngraving_Click(sender As Object, e As EventArgs) Handles tsProductionHub_ROps_LaserEngraving.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsROpsLaserEngraving"}))
    End Sub
    Private Sub tsProductionHub_IOps_Click(sender As Object, e As EventArgs) Handles tsProductionHub_IOps.Click
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsIOpsInspect"}))
    End Sub

    Private Sub tsProductionHub_Regenerate_Click(sender As Object, e As EventArgs) Handles tsProductionHub_Regenerate.Click

    End Sub
    ''' <summary>
    ''' The right button runs regenerate-all, any other button a plain regenerate, matching the two
    ''' lines of this button's tooltip.
    ''' </summary>
    Private Sub tsProductionHub_Regenerate_MouseDown(sender As Object, e As MouseEventArgs) Handles tsProductionHub_Regenerate.MouseDown
        If e.Button = MouseButtons.Right Then
            lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsRegenerateAll"}))
        Else
            lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsRegenerate"}))
        End If
    End Sub

    Private Sub tsProductionHub_Post_Click(sender As Object, e As EventArgs) Handles tsProductionHub_Post.Click

    End Sub
    ''' <summary>
    ''' Runs the post command on any mouse button, which matches its single-line tooltip.
    ''' </summary>
    Private Sub tsProductionHub_Post_MouseDown(sender As Object, e As MouseEventArgs) Handles tsProductionHub_Post.MouseDown
        lib_Tabs.CommandFromTab(sender, New List(Of String)({"!_lsPost"}))
    End Sub

    Private Sub cmsLast_Show_Click(sender As Object, e As EventArgs) Handles cmsLast_Show.Click

    End Sub

    Private Sub cmsLast_Hide_Click(sender As Object, e As EventArgs) Handles cmsLast_Hide.Click

    End Sub

    Private Sub cmsLast_Select_Click(sender As Object, e As EventArgs) Handles cmsLast_Select.Click

    End Sub
    ' treeview
    Private Sub tvProductionHub_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvProductionHub.AfterSelect
        Try
            If e.Node Is Nothing OrElse e.Node.Tag Is Nothing Then
                tvProductionHub.ContextMenuStrip = Nothing
            Else
                If TypeOf e.Node.Tag Is obj_lsLastItem Then
                    tvProductionHub.ContextMenuStrip = cmsLast
                ElseIf TypeOf e.Node.Tag Is obj_LastPartItem Then
                    tvProductionHub.ContextMenuStrip = cmsLast
                ElseIf System.Diagnostics.Debugger.IsAttached Then
                    System.Diagnostics.Debugger.Break()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
