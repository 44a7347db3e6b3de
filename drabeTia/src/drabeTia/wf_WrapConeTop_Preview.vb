' A dialog that edits the blend distance, control step and tolerance of a private copy of a
' wrap-cone-top definition, draws a shaded preview of the resulting brep, and reports through
' OutputFlag whether the user pressed OK. When it is first shown without a cached mesh, it
' extracts the bottom plane and mesh in the background. Every numeric change writes back into the
' copy and calls Menu_CheckData, which validates the copy, keeps the preview only while its
' parameters still match, and enables the buttons. A preview runs on the thread pool under a
' cancellation token that is replaced on each click and cancelled on close.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.UI
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports [lib].net

Namespace drabeTia
Friend Class wf_WrapConeTop_Preview
#Region " _Declarations "
    '--- Public Objects
    Friend ReadOnly Property WrapConeTop() As obj_WrapConeTop
        Get
            ' Returns the copy made in the constructor, so edits reach the caller only when it
            ' reads this after the form closes.
            Return _WrapConeTop
        End Get
    End Property

    ''' <summary>
    ''' Form exit type
    ''' </summary>
    Friend ReadOnly Property OutputFlag() As String
        Get
            ' Holds the name of a DialogResult value; it stays "Cancel" unless OK was clicked.
            Return _OutputFlag
        End Get
    End Property


    '--- Private Objects
    Private _WrapConeTop As obj_WrapConeTop

    ''' <summary>
    ''' Form exit type
    ''' </summary>
    Private _OutputFlag As String = DialogResult.Cancel.ToString

    ''' <summary>
    ''' Preview variables
    ''' </summary>
    Private _PreviewBrep As Brep = Nothing

    ''' <summary>
    ''' Snapshot of the parameters _PreviewBrep was built from; Menu_CheckData compares the live
    ''' copy against it to drop a stale preview.
    ''' </summary>
    Private _PreviewWrapConeTop As obj_WrapConeTop

    Private _IconSize As Size

    ''' <summary>
    ''' Source for the preview that is running; Nothing when no preview is in progress.
    ''' </summary>
    Private _PreviewCancellationToken As Threading.CancellationTokenSource

    ''' <summary>
    ''' Starts True so that ValueChanged events raised while the designer and the limits below set
    ''' up the numerics do not run Menu_CheckData early; Menu_ShowData clears it.
    ''' </summary>
    Private _IsUpdating As Boolean = True
#End Region

#Region " _Initialization "
    '--- Component Initialization
    Friend Sub New(ByVal ivWrapConeTop As obj_WrapConeTop)
        MyBase.New()

        '--- This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Paired with ResumeLayout at the end so the caption and limit changes below are laid out
        ' once.
        SuspendLayout()

        Try
            '--- Check variables
            If ivWrapConeTop Is Nothing Then Throw New ArgumentException("ivWrapConeTop = Nothing")
            ' Works on a copy so that cancelling leaves the caller's object untouched.
            _WrapConeTop = New obj_WrapConeTop(ivWrapConeTop)

            '--- Set form location
            Location = lib_Forms.FormToScreen(RhinoApp.MainWindowHandle, My.Settings.wf_WrapConeTop_Location, Size)

            '--- Translation
            Text = MyPlugin.d.[Get]("Wrap cone top")
            btOK.Text = MyPlugin.d.[Get]("OK")
            btCancel.Text = MyPlugin.d.[Get]("Cancel")
            btPreview.Text = MyPlugin.d.[Get]("Preview")

            gbOptions.Text = MyPlugin.d.[Get]("Options")

            lbOptions_BlendDistance.Text = MyPlugin.d.[Get]("Blend distance")
            numOptions_BlendDistance.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_BlendDistance.Minimum = CDec(obj_WrapConeTop._BlendDistance_MinValue)
            ' Only the lower bound comes from the definition's constant; the upper bound is left
            ' open.
            numOptions_BlendDistance.Maximum = Decimal.MaxValue

            lbOptions_ControlStep.Text = MyPlugin.d.[Get]("Control step")
            numOptions_ControlStep.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_ControlStep.Minimum = CDec(obj_WrapConeTop._ControlStep_MinValue)
            numOptions_ControlStep.Maximum = Decimal.MaxValue

            lbOptions_Tolerance.Text = MyPlugin.d.[Get]("Tolerance")
            numOptions_Tolerance.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_Tolerance.Minimum = CDec(obj_WrapConeTop._Tolerance_MinValue)
            numOptions_Tolerance.Maximum = Decimal.MaxValue
        Catch ex As Exception
            ' On failure the form is still built, so later handlers may hit a Nothing copy and log
            ' their own exceptions.
            MyPlugin.LogEvent(ex.Message, ".ctor")
            MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        ResumeLayout()
    End Sub
#End Region

#Region " _Methods "
    '--- Form has been loaded
    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    '--- Form has been shown
    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            '--- Put data to form
            If _WrapConeTop.Cache_Mesh Is Nothing Then
                Menu_ShowData()
                ' Not awaited, so the form stays responsive; when extraction finishes it calls
                ' Menu_CheckData, which enables the preview button once the mesh is cached.
                ExtractMeshAsync()
            Else
                _OutputFlag = DialogResult.Cancel.ToString
                Menu_ShowData()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Me_Shown")
        End Try
    End Sub

    '--- FormClosing
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            '--- Cancel Preview Async
            _PreviewCancellationToken?.Cancel()

            ' The window position is saved only when the dialog is accepted.
            If _OutputFlag <> DialogResult.OK.ToString Then Return

            '--- Settings
            My.Settings.wf_WrapConeTop_Location = lib_Forms.ScreenToForm(RhinoApp.MainWindowHandle, Location)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Me_FormClosing")
        End Try
    End Sub

    '--- Help button has been clicked
    Private Sub Me_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles MyBase.HelpRequested
        RequestHelp()
    End Sub
    '--- Help button has been clicked
    Private Sub Me_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles MyBase.HelpButtonClicked
        ' Cancelling the event suppresses the default help-cursor mode so help opens at once.
        e.Cancel = True
        RequestHelp()
    End Sub
    Private Sub RequestHelp()
        md_Plugin.OnHelp(MyPlugin.LastCommand, MyBase.[GetType]())
    End Sub
#End Region


#Region " _Events "
    '--- Click Cancel
    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click
        '--- Close and exit
        _OutputFlag = DialogResult.Cancel.ToString
        Close()
    End Sub

    '--- Click OK
    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        '--- Close and exit
        _OutputFlag = DialogResult.OK.ToString
        Close()
    End Sub
#End Region


#Region " _Methods "

    '--- Put to form from WrapConeTop
    Private Sub Menu_ShowData()
        Try
            ' Suppresses Menu_CheckData while the numerics are filled, so one check runs at the
            ' end instead of one per field.
            _IsUpdating = True

            '--- Options
            lib_Parse.DecimalTryParse(_WrapConeTop.BlendDistance, numOptions_BlendDistance.Value)

            lib_Parse.DecimalTryParse(_WrapConeTop.ControlStep, numOptions_ControlStep.Value)

            lib_Parse.DecimalTryParse(_WrapConeTop.Tolerance, numOptions_Tolerance.Value)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Menu_ShowData")
        End Try

        ' Cleared outside the Try so an exception cannot leave the form permanently locked.
        _IsUpdating = False

        Menu_CheckData()
    End Sub

    '--- Checks the input data on the form
    Private Function Menu_CheckData() As Boolean
        '--- Check data
        If Not Visible Then Return False

        ' Guards against re-entry while values are being copied or the display is refreshed.
        If _IsUpdating Then Return False

        Dim err As Integer = 0

        Try
            _IsUpdating = True

            '--- Options
            _WrapConeTop.BlendDistance = numOptions_BlendDistance.Value

            _WrapConeTop.ControlStep = numOptions_ControlStep.Value

            _WrapConeTop.Tolerance = numOptions_Tolerance.Value

            '--- Get Preview Brep if exist
            If _PreviewBrep Is Nothing OrElse Not _WrapConeTop.IsEqual(_PreviewWrapConeTop, MyPlugin.ToleranceMillimeters()) Then
                _PreviewBrep = Nothing
            End If

            '--- Preview
            MyPlugin.Display.Clear()

            If _PreviewBrep IsNot Nothing Then
                Dim mat As New DisplayMaterial(ApplicationSettings.AppearanceSettings.FeedbackColor)
                mat.Transparency = 0.2

                Dim doi As obj_DisplayObjectItem = New obj_DisplayObjectItem(_PreviewBrep, ApplicationSettings.AppearanceSettings.FeedbackColor, Nothing, mat, 1, Nothing)
                MyPlugin.Display.OnCmdDrawObjs.Add(doi)
            End If

            ' The preview button stays disabled until a mesh is cached, and afterwards it is
            ' enabled only when no valid preview is shown.
            If _WrapConeTop.Cache_Mesh IsNot Nothing Then btPreview.Enabled = (_PreviewBrep Is Nothing)

            RhinoDoc.ActiveDoc.Views.Redraw()

            '--- Validate WrapConeTop
            If Not _WrapConeTop.IsValid(False) Then err += 1
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Menu_CheckData")
            err += 1
        End Try

        ' Reset outside the Try for the same reason as in Menu_ShowData.
        _IsUpdating = False

        '--- Enable buttons
        btOK.Enabled = (err = 0)

        Return (err = 0)
    End Function

    '--- Numerics changed values
    Private Sub Options_Numeric_ValueChanged(sender As Object, e As EventArgs) Handles numOptions_BlendDistance.ValueChanged, numOptions_ControlStep.ValueChanged, numOptions_Tolerance.ValueChanged
        Menu_CheckData()
    End Sub

    '--- Numerics got focus
    Private Sub Options_Numeric_GotFocus(sender As Object, e As EventArgs) Handles numOptions_BlendDistance.GotFocus, numOptions_ControlStep.GotFocus, numOptions_Tolerance.GotFocus
        Try
            With CType(sender, NumericUpDown)
                .Select()
                ' Selects the whole text so that typing replaces the value instead of inserting
                ' into it.
                .[Select](0, .Text.Length)
            End With
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "Options_Numeric_GotFocus")
        End Try
    End Sub

    '--- Preview wrapped cone top asynchronously
    Private Async Sub btPreview_Click(sender As Object, e As EventArgs) Handles btPreview.Click
        '--- Cancel any preview
        If _PreviewCancellationToken IsNot Nothing Then
            ' Stops any preview that is still running before a new one starts; its own handler
            ' later sees it was replaced and skips disposal.
            _PreviewCancellationToken.Cancel()
            _PreviewCancellationToken.Dispose()
        End If

        Dim previewCancellation As New Threading.CancellationTokenSource()

        Try
            _PreviewBrep = Nothing

            '--- Do cursor wait
            Cursor = Cursors.WaitCursor

            btPreview.Enabled = False

            _PreviewCancellationToken = previewCancellation
            Dim cancellationToken As Threading.CancellationToken = previewCancellation.Token

            '--- Preview in async
            Dim previewSource As obj_WrapConeTop = New obj_WrapConeTop(_WrapConeTop)
            Dim previewTolerance As Double = _WrapConeTop.Tolerance
            Dim previewAngleTolerance As Double = MyPlugin.AngleToleranceDegrees
            ' The token cancels the task before it starts, while the source itself is handed to
            ' the builder so it can stop partway.
            _PreviewBrep = Await Threading.Tasks.Task.Run(Function() go_WrapConeTop.BlendStart_Cone_End_Transform_Cylinder(previewSource, previewTolerance, previewAngleTolerance, previewCancellation), cancellationToken)
            ' The snapshot is taken from the copy that was actually built, because the live values
            ' may have changed during the await.
            _PreviewWrapConeTop = New obj_WrapConeTop(previewSource)
        Catch ex As OperationCanceledException
            '--- Preview cancelled
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "btPreview_Click")
        End Try

        '--- Dispose and reset cancellation token
        If _PreviewCancellationToken Is previewCancellation Then
            _PreviewCancellationToken.Dispose()
            _PreviewCancellationToken = Nothing
        End If

        '--- Do cursor normal
        Cursor = Cursors.Default

        ' Redraws the new preview, or none if it failed, and updates the button states.
        Menu_CheckData()
    End Sub

    '--- Extract bottom plane and mesh asynchronously
    Private Async Function ExtractMeshAsync() As Threading.Tasks.Task(Of Boolean)
        Try
            ' The result list holds the plane at index 0 and the mesh at index 1; when Nothing is
            ' returned, the caches stay unset and preview remains unavailable.
            Dim knownObjects As List(Of Object) = Await Threading.Tasks.Task.Run(Function() go_WrapConeTop.WrapConeTop_ExtractMesh(_WrapConeTop, MyPlugin.ToleranceMillimeters, MyPlugin.AngleToleranceDegrees))

            If knownObjects IsNot Nothing Then

                '--- Set result
                _WrapConeTop.Cache_BottomPlane = CType(knownObjects(0), Plane)
                _WrapConeTop.Cache_Mesh = CType(knownObjects(1), Mesh)
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, "ExtractMeshAsync")
        End Try

        Menu_CheckData()

        ' True only when a mesh is now cached.
        Return (_WrapConeTop.Cache_Mesh IsNot Nothing)
    End Function

#End Region

End Class
End Namespace
