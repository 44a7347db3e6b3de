' Designer-side part of the grading form: its Dispose override releases the designer component
' container before the base form disposes, and it declares private state for list column widths,
' group sort settings, the last grading and increment objects, and icon sizes.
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

Namespace drabeTia
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class wf_Grading
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees the base form is disposed even if releasing the components throws.
        Try
            ' Components are released only on explicit disposal, and are skipped when the
            ' container was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

#Region "--- VAR ---"

    Private _lvSizes_ColumnsWidth As List(Of Integer)

    Private _lvGroups_ColumnsWidth As List(Of Integer)
    Private _lvGroups_SortColumn As String
    Private _lvGroups_SortOrder As Windows.Forms.SortOrder

    Private _Grading_Last As obj_Grading
    Private _Increments_Last As obj_GradingSystemItem

    Private _IconSize As Drawing.Size
    Private _ToolStripIconSize As Drawing.Size

#End Region
End Class
End Namespace
