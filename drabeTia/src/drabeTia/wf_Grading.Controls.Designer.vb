Namespace drabeTia
Partial Class wf_Grading
    Inherits System.Windows.Forms.Form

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
End Class
End Namespace
