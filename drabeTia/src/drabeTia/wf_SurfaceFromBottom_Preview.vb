' Lets the user edit an object's blend distance, control step and tolerance and preview the
' resulting Brep before accepting. The constructor wraps a new obj_SurfaceFromBottom built from
' the caller's object, and the caller reads the edited values back through SurfaceFromBottom. If
' the object has no cached mesh when the form is shown, the mesh is extracted in the background.
' Menu_CheckData is the hub: it pushes control values into the object, drops a stale preview,
' redraws the display and enables OK and Preview. OutputFlag holds the string "OK" or "Cancel",
' and _IsUpdating stops value-change events from re-entering the check.
Imports System.ComponentModel
Imports [lib].net

Namespace drabeTia
Partial Friend Class wf_SurfaceFromBottom_Preview
    Inherits Windows.Forms.Form

#Region " Properties "

    ''' <summary>
    ''' Gets the object.
    ''' </summary>
    Friend ReadOnly Property SurfaceFromBottom As obj_SurfaceFromBottom

    ''' <summary>
    ''' Gets the form dialog result.
    ''' </summary>
    Friend ReadOnly Property OutputFlag As String
#End Region

#Region " New "

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    ''' <param name="ivSurfaceFromBottom">Source object passed by the GetObject.</param>
    Friend Sub New(ByVal ivSurfaceFromBottom As obj_SurfaceFromBottom)
        MyBase.New()

        ' Starts as the Cancel string, so closing by any route other than the OK button reads as a
        ' cancel.
        _OutputFlag = DialogResult.Cancel.ToString

        _PreviewBrep = Nothing

        ' Held True through construction so ValueChanged events raised by InitializeComponent and
        ' by setting the limits do nothing; Menu_ShowData is what clears it.
        _IsUpdating = True

        InitializeComponent()

        Me.SuspendLayout()

        Try
            ' The throw lands in the Catch below, which logs and shows the message, so the form is
            ' still built, with SurfaceFromBottom left Nothing.
            If ivSurfaceFromBottom Is Nothing Then Throw New ArgumentException("ivSurfaceFromBottom = Nothing")

            _SurfaceFromBottom = New obj_SurfaceFromBottom(ivSurfaceFromBottom)

            ' The saved location is relative to the Rhino main window and is converted to screen
            ' coordinates here.
            Me.Location = lib_Forms.FormToScreen(Rhino.RhinoApp.MainWindowHandle, My.Settings.wf_SurfaceFromBottom_Location, Me.Size)

            Me.Text = MyPlugin.d.Get("Surface from bottom")
            btOK.Text = MyPlugin.d.Get("OK")
            btCancel.Text = MyPlugin.d.Get("Cancel")
            btPreview.Text = MyPlugin.d.Get("Preview")

            gbOptions.Text = MyPlugin.d.Get("Options")
            lbOptions_BlendDistance.Text = MyPlugin.d.Get("Blend distance")
            ' Each box uses the plugin's millimetre resolution for decimal places, a class
            ' constant as its minimum and no practical maximum.
            numOptions_BlendDistance.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_BlendDistance.Minimum = obj_SurfaceFromBottom._BlendDistance_MinValue
            numOptions_BlendDistance.Maximum = Decimal.MaxValue
            lbOptions_ControlStep.Text = MyPlugin.d.Get("Control step")
            numOptions_ControlStep.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_ControlStep.Minimum = obj_SurfaceFromBottom._ControlStep_MinValue
            numOptions_ControlStep.Maximum = Decimal.MaxValue
            lbOptions_Tolerance.Text = MyPlugin.d.Get("Tolerance")
            numOptions_Tolerance.DecimalPlaces = MyPlugin.ToleranceMillimetersResolution
            numOptions_Tolerance.Minimum = obj_CurveMorph._Tolerance_MinValue
            numOptions_Tolerance.Maximum = Decimal.MaxValue
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, ".ctor")
            MessageBox.Show(Me, ex.Message & Environment.NewLine & ex.StackTrace, MyPlugin.AppInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Me.ResumeLayout()
    End Sub

#End Region

#Region " Form "

    Private Sub Me_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    End Sub

    Private Sub Me_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Try
            ' Both branches show the data; without a cached mesh, extraction starts without being
            ' awaited, and its completion runs Menu_CheckData again.
            If _SurfaceFromBottom.Cache_Mesh Is Nothing Then
                Me.Menu_ShowData()
                Me.ExtractMeshAsync()
            Else
                Me.Menu_ShowData()
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Me_Shown))
        End Try
    End Sub

    Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Stops a running preview task; the null-conditional covers the case where none is
            ' running.
            _PreviewCancellationToken?.Cancel()

            ' The window position is saved only when the form closes through OK.
            If _OutputFlag <> DialogResult.OK.ToString Then Exit Sub

            My.Settings.wf_SurfaceFromBottom_Location = lib_Forms.ScreenToForm(Rhino.RhinoApp.MainWindowHandle, Me.Location)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Me_FormClosing))
        End Try
    End Sub

#Region " Help "

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested
        Me.RequestHelp()
    End Sub

    Private Sub Me_HelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.HelpButtonClicked
        ' Cancelling suppresses the default help-button handling, so help is shown the same way as
        ' with F1.
        e.Cancel = True
        Me.RequestHelp()
    End Sub

    Private Sub RequestHelp()
        OnHelp(MyPlugin.LastCommand, Me.GetType)
    End Sub

#End Region

#End Region

#Region " Commands "

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btCancel.Click
        _OutputFlag = DialogResult.Cancel.ToString

        Me.Close()
    End Sub

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOK.Click
        _OutputFlag = DialogResult.OK.ToString

        Me.Close()
    End Sub

#End Region

#Region " Preview "

    Private _IsUpdating As Boolean

    Private _PreviewBrep As Rhino.Geometry.Brep

    Private _PreviewSurfaceFromBottom As obj_SurfaceFromBottom

    Private _IconSize As Size

    ''' <summary>
    ''' Shows the previewed data.
    ''' </summary>
    Private Sub Menu_ShowData()

        Try
            _IsUpdating = True

            ' Values are loaded while _IsUpdating is set, so the ValueChanged handlers return at
            ' once.
            lib_Parse.DecimalTryParse(_SurfaceFromBottom.BlendDistance, numOptions_BlendDistance.Value)
            lib_Parse.DecimalTryParse(_SurfaceFromBottom.ControlStep, numOptions_ControlStep.Value)
            lib_Parse.DecimalTryParse(_SurfaceFromBottom.Tolerance, numOptions_Tolerance.Value)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Menu_ShowData))
        End Try

        ' Cleared outside the Try, so a failed load still leaves the controls live.
        _IsUpdating = False

        Me.Menu_CheckData()
    End Sub

    ''' <summary>
    ''' Checks the current properties.
    ''' </summary>
    ''' <returns>True if data is valid, false otherwise.</returns>
    Private Function Menu_CheckData() As Boolean
        ' Returns False while the form is hidden, which covers construction, and when called
        ' re-entrantly from a ValueChanged event.
        If Not Me.Visible Then Return False
        If _IsUpdating Then Return False

        Dim Errors As Integer = 0

        Try
            _IsUpdating = True

            _SurfaceFromBottom.BlendDistance = numOptions_BlendDistance.Value
            _SurfaceFromBottom.ControlStep = numOptions_ControlStep.Value
            _SurfaceFromBottom.Tolerance = numOptions_Tolerance.Value

            ' The preview is discarded once the parameters differ from the snapshot taken when it
            ' was built; for example, editing the blend distance after a preview clears it and
            ' re-enables Preview.
            If _PreviewBrep Is Nothing OrElse Not _SurfaceFromBottom.IsEqual(_PreviewSurfaceFromBottom, MyPlugin.ToleranceMillimeters) Then _PreviewBrep = Nothing

            ' The display is cleared and only a still-valid preview is re-added, drawn at 0.2
            ' transparency in the feedback colour.
            MyPlugin.Display.Clear()

            If _PreviewBrep IsNot Nothing Then
                Dim oMaterial As New Rhino.Display.DisplayMaterial(Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor)
                oMaterial.Transparency = 0.2
                MyPlugin.Display.OnCmdDrawObjs.Add(New obj_DisplayObjectItem(_PreviewBrep, Rhino.ApplicationSettings.AppearanceSettings.FeedbackColor, Nothing, oMaterial, 1, 0))
            End If

            ' Preview becomes clickable only after a mesh is cached, and then only while no
            ' current preview exists.
            If _SurfaceFromBottom.Cache_Mesh IsNot Nothing Then btPreview.Enabled = _PreviewBrep Is Nothing

            Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

            ' A failed IsValid(False) counts as an error, so OK is disabled.
            If Not _SurfaceFromBottom.IsValid(False) Then Errors += 1
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Menu_CheckData))
            Errors += 1
        End Try

        _IsUpdating = False
        btOK.Enabled = (Errors = 0)
        Return Errors = 0
    End Function

    ''' <summary>
    ''' Handles a general control's value change.
    ''' </summary>
    Private Sub Options_Numeric_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles numOptions_BlendDistance.ValueChanged,
            numOptions_ControlStep.ValueChanged,
            numOptions_Tolerance.ValueChanged

        Me.Menu_CheckData()
    End Sub

    ''' <summary>
    ''' Handles a general numeric got focus.
    ''' </summary>
    Private Sub Options_Numeric_GotFocus(ByVal sender As Object, ByVal e As EventArgs) _
    Handles numOptions_BlendDistance.GotFocus,
            numOptions_ControlStep.GotFocus,
            numOptions_Tolerance.GotFocus

        Try
            Dim oNum As NumericUpDown = sender
            oNum.Select()
            ' Selects all the text, so typing replaces the value.
            oNum.Select(0, oNum.Text.Length)
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(Options_Numeric_GotFocus))
        End Try
    End Sub

#End Region

#Region " Preview None Async "

    Private _PreviewCancellationToken As System.Threading.CancellationTokenSource

    Private Async Sub btPreview_Click(sender As Object, e As EventArgs) Handles btPreview.Click
        ' A click during a running preview cancels it; that earlier call then ends in the
        ' OperationCanceledException catch.
        If _PreviewCancellationToken IsNot Nothing Then
            _PreviewCancellationToken.Cancel()
            _PreviewCancellationToken.Dispose()
        End If

        Dim oCancellationToken As New System.Threading.CancellationTokenSource

        Try
            _PreviewBrep = Nothing

            Cursor = Cursors.WaitCursor
            btPreview.Enabled = False

            _PreviewCancellationToken = oCancellationToken
            Dim ct As System.Threading.CancellationToken = oCancellationToken.Token
            ' The task works on this separate instance, so edits made during the computation don't
            ' reach it.
            Dim ivSurfaceFromBottom As obj_SurfaceFromBottom = New obj_SurfaceFromBottom(_SurfaceFromBottom)
            Dim ivTolerance As Double = _SurfaceFromBottom.Tolerance
            Dim ivAngleTolerance As Double = MyPlugin.AngleToleranceDegrees
            ' The task runs off the UI thread on a copy of the values. Tolerance and angle tolerance
            ' are read before it starts.
            _PreviewBrep = Await System.Threading.Tasks.Task.Run(Function() go_SurfaceFromBottom.SurfaceFromBottom(ivSurfaceFromBottom, ivTolerance, ivAngleTolerance, oCancellationToken), ct)
            ' The snapshot comes from the instance the Brep was built from; Menu_CheckData
            ' compares it with the live values.
            _PreviewSurfaceFromBottom = New obj_SurfaceFromBottom(ivSurfaceFromBottom)
        Catch ex As System.OperationCanceledException ' nothing to do
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(btPreview_Click))
        End Try

        ' Only the click whose token is still current disposes it, so a superseded click never
        ' disposes the token of a newer run.
        If _PreviewCancellationToken Is oCancellationToken Then
            _PreviewCancellationToken.Dispose()
            _PreviewCancellationToken = Nothing
        End If

        Cursor = Cursors.Default
        ' Re-adds the new preview to the display and resets the Preview and OK buttons.
        Me.Menu_CheckData()
    End Sub

#End Region

#Region " ExtractMeshAsync "

    Private Async Function ExtractMeshAsync() As System.Threading.Tasks.Task(Of Boolean)
        Try
            ' Unlike the preview, this runs on the form's own object, not on a separate instance.
            Dim oResult As List(Of Object) = Await System.Threading.Tasks.Task.Run(Function() go_SurfaceFromBottom.SurfaceFromBottom_ExtractMesh(_SurfaceFromBottom, MyPlugin.ToleranceMillimeters, MyPlugin.AngleToleranceDegrees))
            ' Expects plane, curve and mesh in that order; Nothing or any other count makes the
            ' condition false and leaves the caches unchanged.
            If oResult?.Count = 3 Then
                _SurfaceFromBottom.Cache_BottomPlane = oResult(0)
                _SurfaceFromBottom.Cache_BottomCurve = oResult(1)
                _SurfaceFromBottom.Cache_Mesh = oResult(2)
            End If
        Catch ex As Exception
            MyPlugin.LogEvent(ex.Message, NameOf(ExtractMeshAsync))
        End Try

        ' Runs after success or failure, so the Preview button is enabled once a mesh exists.
        Me.Menu_CheckData()
        Return _SurfaceFromBottom.Cache_Mesh IsNot Nothing
    End Function

#End Region
End Class
End Namespace
