Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Imports System.Array

Imports [lib].rhino.net

Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI

Namespace gartatro.Core
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class wf_Grading
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is released even if disposing one of the
        ' components throws.
        Try
            ' A False value for disposing means the call comes from the finalizer, where other
            ' managed objects must not be touched. In that case only the base class cleans up.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This runs on both paths, so the window handle and child controls are released
            ' whether or not the component list existed.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class bind to these controls. Assigning a new
    ''' instance to a field detaches the handlers from the old object and attaches them to the new
    ''' one.
    ''' </summary>
    Friend WithEvents tcMain As TabControl
    Friend WithEvents btOK As Button
    Friend WithEvents btCancel As Button
    Friend WithEvents Tip As ToolTip
    Friend WithEvents tpObjects As TabPage
    Friend WithEvents pbPreview As PictureBox
    Friend WithEvents gbObjects As GroupBox
    Friend WithEvents lbObjects_Origin As Label
    Friend WithEvents pbObjects_Origin As PictureBox
    Friend WithEvents pnObjects_CopyVector As Panel
    Friend WithEvents lbObjects_CopyVector As Label
    Friend WithEvents pbObjects_CopyVector As PictureBox
    Friend WithEvents pnObjects_Ball As Panel
    Friend WithEvents lbObjects_Ball As Label
    Friend WithEvents pbObjects_Ball As PictureBox
    Friend WithEvents pnObjects_Bottom As Panel
    Friend WithEvents lbObjects_Bottom As Label
    Friend WithEvents pbObjects_Bottom As PictureBox
    Friend WithEvents pnObjects_ObjsToGrade As Panel
    Friend WithEvents lbObjects_ObjsToGrade As Label
    Friend WithEvents pbObjects_ObjsToGrade As PictureBox
    Friend WithEvents gbDimensions As GroupBox
    Friend WithEvents lbDimensions_Length As Label
    Friend WithEvents numDimensions_Length As NumericUpDown
    Friend WithEvents lbDimensions_Width As Label
    Friend WithEvents numDimensions_Width As NumericUpDown
    Friend WithEvents pnDimensions_Height As Panel
    Friend WithEvents lbDimensions_Height As Label
    Friend WithEvents numDimensions_Height As NumericUpDown
    Friend WithEvents gbRange As GroupBox
    Friend WithEvents lbRange_ReferenceSize As Label
    Friend WithEvents numRange_ReferenceSize As NumericUpDown
    Friend WithEvents lbRange_StartSize As Label
    Friend WithEvents numRange_StartSize As NumericUpDown
    Friend WithEvents lbRange_EndSize As Label
    Friend WithEvents numRange_EndSize As NumericUpDown
    Friend WithEvents lbRange_Step As Label
    Friend WithEvents numRange_Step As NumericUpDown
    Friend WithEvents tpIncrements As TabPage
    Friend WithEvents tscIncrements As ToolStripContainer
    Friend WithEvents tsIncrements As ToolStrip
    Friend WithEvents tsIncrements_Browse As ToolStripButton
    Friend WithEvents tsIncrements_Refresh As ToolStripButton
    Friend WithEvents tsIncrements_Separator1 As ToolStripSeparator
    Friend WithEvents tsIncrements_Edit As ToolStripButton
    Friend WithEvents tsIncrements_Delete As ToolStripButton
    Friend WithEvents lvIncrements As ListView
    Friend WithEvents chIncrements_Name As ColumnHeader
    Friend WithEvents chIncrements_Type As ColumnHeader
    Friend WithEvents chIncrements_Increments As ColumnHeader
    Friend WithEvents ssIncrements As StatusStrip
    Friend WithEvents ssIncrements_Info As ToolStripStatusLabel
    Friend WithEvents tpSizes As TabPage
    Friend WithEvents tscSizes As ToolStripContainer
    Friend WithEvents tsSizes As ToolStrip
    Friend WithEvents tsSizes_Add As ToolStripButton
    Friend WithEvents tsSizes_Edit As ToolStripButton
    Friend WithEvents tsSizes_Delete As ToolStripButton
    Friend WithEvents lvSizes As ListView
    Friend WithEvents chSizes_Size As ColumnHeader
    Friend WithEvents chSizes_Dimensions As ColumnHeader
    Friend WithEvents ssSizes As StatusStrip
    Friend WithEvents ssSizes_Info As ToolStripStatusLabel
    Friend WithEvents tpGroups As TabPage
    Friend WithEvents tscGroups As ToolStripContainer
    Friend WithEvents tsGroups As ToolStrip
    Friend WithEvents tsGroups_Add As ToolStripButton
    Friend WithEvents tsGroups_Edit As ToolStripButton
    Friend WithEvents tsGroups_Delete As ToolStripButton
    Friend WithEvents lvGroups As ListView
    Friend WithEvents chGroups_Name As ColumnHeader
    Friend WithEvents chGroups_ScaleType As ColumnHeader
    Friend WithEvents chGroups_CustomScale As ColumnHeader
    Friend WithEvents ssGroups As StatusStrip
    Friend WithEvents ssGroups_Info As ToolStripStatusLabel
    Friend WithEvents tsIncrements_Add As ToolStripSplitButton
    Friend WithEvents tsIncrements_Add_Constant As ToolStripMenuItem
    Friend WithEvents tsIncrements_Add_Variable As ToolStripMenuItem
    ''' <summary>
    ''' The DoWork handler of this worker runs off the UI thread, so it must not touch controls
    ''' directly. ProgressChanged and RunWorkerCompleted are raised on the thread that called
    ''' RunWorkerAsync, which is the place for updating the list.
    ''' </summary>
    Friend WithEvents bwLoadIncrements As System.ComponentModel.BackgroundWorker
    Friend WithEvents pbToolStrip As PictureBox

#Region "--- VAR ---"

    Private _Grading As obj_Grading
    Private _OutputFlag As String

    Private _lvIncrements_ColumnsWidth As List(Of Integer)
    Private _lvIncrements_SortColumn As String
    Private _lvIncrements_SortOrder As Windows.Forms.SortOrder

    Private _lvSizes_ColumnsWidth As List(Of Integer)

    Private _lvGroups_ColumnsWidth As List(Of Integer)
    Private _lvGroups_SortColumn As String
    Private _lvGroups_SortOrder As Windows.Forms.SortOrder

    Private _Grading_Last As obj_Grading
    Private _Increments_Last As obj_GradingSystemItem

    Private _MouseLocation As System.Drawing.Point
    Private _Win32Handle As [lib].net.lib_Forms.IntPrtToIWin32Window

    Private _IconSize As Drawing.Size
    Private _ToolStripIconSize As Drawing.Size

    Private _IsUpdating As Boolean
#End Region
End Class
End Namespace
