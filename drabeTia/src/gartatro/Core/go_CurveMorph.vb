' Deforms a set of Rhino objects so that an origin closed curve, carried along with them, comes to
' match a destination closed curve. cmd_CurveMorph checks the license, loads the stored options,
' gathers the curves and objects from the command line or through dialog_CurveMorph, saves the
' options and hands the work to MorphObjects. MorphObjects renames every participant with a
' per-run tag and then repeats a cycle. Each cycle fits the origin's flattened bounding box onto
' the destination's and builds a rectangular cage. It moves each cage grip with LinearMorph or
' PolarMorph, deletes the cage and measures the remaining gap with CompareCurves. The module
' fields hold the current participants and their flattened curves and boxes; UpdateObjects
' refreshes them by tag after every document edit, and RestoreCommand runs last to remove any
' leftover cage and put back the original names.
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace gartatro.Core
Friend Module go_CurveMorph

  ''' <summary>
  ''' Document objects for the origin curve, the destination curve and the morphed objects.
  ''' UpdateObjects reassigns them by looking up the run's tag names, so they are only current right
  ''' after a call to it.
  ''' </summary>
  Private _RhSelOriginCrv As RhinoObject
  Private _RhSelDestinationCrv As RhinoObject
  Private _RhSelObjsToMorph As List(Of RhinoObject)

  ''' <summary>
  ''' Origin and destination curves as read from the document, turned counter-clockwise in the XY
  ''' plane, plus copies projected flat onto the world XY plane; every morph and comparison works on
  ''' the flat copies.
  ''' </summary>
  Private _SelOriginCrv As Curve
  Private _SelOriginCrv2D As Curve
  Private _SelDestinationCrv As Curve
  Private _SelDestinationCrv2D As Curve
  ''' <summary>
  ''' Bounding boxes of the flat destination and origin curves, rebuilt by UpdateObjects and used to
  ''' scale and translate the origin onto the destination.
  ''' </summary>
  Private _BBoxDestination2D As BoundingBox
  Private _BBoxOrigin2D As BoundingBox
  ''' <summary>
  ''' Flat origin box joined with the boxes of all morphed objects and inflated by 100 times the
  ''' tolerance; it bounds the section lines, the cage grid and the first offset search.
  ''' </summary>
  Private _BBoxAllObjects As BoundingBox

  ''' <summary>
  ''' Cage object of the current cycle; it is non-Nothing only while a cage exists, so
  ''' RestoreCommand can delete one left behind by an Esc or an exception.
  ''' </summary>
  Private _RhMorphControl As RhinoObject

  Private _CommandId As String
  ''' <summary>
  ''' Names before tagging, in tag order: index 0 origin, 1 destination, then one per morphed
  ''' object; RestoreCommand writes them back by these indices.
  ''' </summary>
  Private _OriginalNames As List(Of String)

  ''' <summary>
  ''' Serial number of an undo record still open, or 0; MorphObjects closes a nonzero record on the
  ''' way out so an exception inside a cycle does not leave one open.
  ''' </summary>
  Private _UndoId As UInt32

  ''' <summary>
  ''' Main definition sub-routine.
  ''' </summary>
  Friend Function cmd_CurveMorph(mode As Rhino.Commands.RunMode) As Rhino.Commands.Result

    ' Stays Failure unless the morph finishes; every early exit below either copies a step's own
    ' result or keeps this value.
    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.Failure
    Dim ErrorMessage As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")

    Try
      'Unselect all object in Rhino document.
      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      'Log the event.
      MyPlugin.LogEvent(Nothing, "cmd_CurveMorph")

      'Retrieve the license and check for the validity.
      Rhino.RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Retrieving license. Please wait..."))
      ' The license state is refreshed before the check, and any state other than Valid ends the
      ' command as Failure before any settings are read.
      MyPlugin.License.UpdateState()
      Rhino.RhinoApp.SetCommandPrompt("")
      If MyPlugin.ShowAbout = True Then Call go_About.dialog_About(False)
      If MyPlugin.License.ValidationState <> [lib].net.obj_License.eValidationState.Valid Then
        Return Rhino.Commands.Result.Failure
      End If

      'Structure object.
      Dim CurveMorph As obj_CurveMorph = Nothing
      ' Options stored as XML in the user settings are reused; if they cannot be parsed, a fresh
      ' default object is built instead.
      If Not obj_CurveMorph.ParseXML(My.Settings.obj_CurveMorph, CurveMorph) Then CurveMorph = New obj_CurveMorph(True)

      ' Object selections are reset to the defaults each run, so the selection steps below run
      ' unless CommandLineOptions fills these values.
      CurveMorph.Destination = obj_CurveMorph.DefaultProperties.Destination
      CurveMorph.Origin = obj_CurveMorph.DefaultProperties.Origin
      CurveMorph.ObjsToMorph = obj_CurveMorph.DefaultProperties.ObjsToMorph

      'Run dialog or command-line.
      Dim ErrorDescription As String
      Dim rcStep As Rhino.Commands.Result
      ' A scripted run asks for each missing input in turn: destination, then origin, then the
      ' objects to morph.
      If mode = Rhino.Commands.RunMode.Scripted Then
        'Command-line.

        'Call the command-line function to perform command.
        CurveMorph.CommandLineOptions()

        If CurveMorph.Destination = Guid.Empty Then
          ErrorDescription = Nothing
          rcStep = CurveMorph.Destination_Select(Rhino.Commands.RunMode.Scripted, ErrorDescription)
          ' A failed step with a description becomes an exception that is logged; a step with no
          ' description, such as a cancel, ends quietly with that step's own result.
          If rcStep <> Rhino.Commands.Result.Success Then
            If String.IsNullOrWhiteSpace(ErrorDescription) = False Then
              Throw New Exception("7e6629f3-dea2-41b1-b150-e88bf1b114b7; Destination_Select: " & ErrorDescription)
            Else
              rc = rcStep
              Exit Try
            End If
          End If
        End If

        If CurveMorph.Origin = Guid.Empty Then
          ErrorDescription = Nothing
          rcStep = CurveMorph.Origin_Select(Rhino.Commands.RunMode.Scripted, ErrorDescription)
          If rcStep <> Rhino.Commands.Result.Success Then
            If String.IsNullOrWhiteSpace(ErrorDescription) = False Then
              Throw New Exception("3c6729b5-dde2-423b-ab63-8944fca2006b; Origin_Select: " & ErrorDescription)
            Else
              rc = rcStep
              Exit Try
            End If
          End If
        End If

        If CurveMorph.ObjsToMorph.Count = 0 Then
          ErrorDescription = Nothing
          rcStep = CurveMorph.ObjsToMorph_Select(Rhino.Commands.RunMode.Scripted, ErrorDescription)
          If rcStep <> Rhino.Commands.Result.Success Then
            If String.IsNullOrWhiteSpace(ErrorDescription) = False Then
              Throw New Exception("450a7607-631f-43a0-beb6-b7976ccc598f; ObjsToMorph_Select: " & ErrorDescription)
            Else
              rc = rcStep
              Exit Try
            End If
          End If
        End If

      Else
        'Dialog.

        'Call the dialog function to perform command.
        ErrorDescription = Nothing
        ' The dialog either returns Success with an updated options object in CurveMorph or
        ' reports Cancel or Failure through the same pattern as the scripted steps.
        rcStep = dialog_CurveMorph(CurveMorph, ErrorDescription)
        If rcStep <> Rhino.Commands.Result.Success Then
          If String.IsNullOrWhiteSpace(ErrorDescription) = False Then
            Throw New Exception("6122756f-05a8-4ab2-9972-6ec1c553c85b; dialog_CurveMorph: " & ErrorDescription)
          Else
            rc = rcStep
            Exit Try
          End If
        End If

      End If

      'Check for the validity of the object.
      If CurveMorph Is Nothing OrElse CurveMorph.IsValid = False Then
        Throw New Exception("eb839fa5-1a63-4420-8516-c20816d7cf17; obj_CurveMorph.IsValid = False")
      End If

      'Save the setting.
      My.Settings.obj_CurveMorph = CurveMorph.ToXML(MyPlugin.ToleranceMillimetersResolution)
      My.Settings.Save()

      ErrorDescription = Nothing
      ' When MorphObjects stops without a description, for example after Esc, control falls
      ' through with rc still at Failure.
      rcStep = MorphObjects(CurveMorph, MyPlugin.ToleranceMillimeters, ErrorDescription)
      If rcStep <> Rhino.Commands.Result.Success Then
        If String.IsNullOrWhiteSpace(ErrorDescription) = False Then
          Throw New Exception("b96a4068-20e7-4d85-af4e-dbebca934d93; go_CurveMorph: " & ErrorDescription)
        Else
          Exit Try
        End If
      End If

      rc = Rhino.Commands.Result.Success

    Catch ex As Exception

      'Log the event.
      MyPlugin.LogEvent(ex.Message, "cmd_CurveMorph")

      'Display a message for command error.
      Rhino.RhinoApp.WriteLine(ErrorMessage)

    End Try

    'Log the event.
    MyPlugin.LogEvent(rc.ToString(), "cmd_CurveMorph")

    ' Runs on every path, including after exceptions, so views reflect whatever the morph left in
    ' the document.
    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

    Return rc

  End Function

#Region "Dialog"

  ''' <summary>
  ''' Function that runs the dialog window to set command's options.
  ''' </summary>
  Friend Function dialog_CurveMorph(ByRef iovCurveMorph As obj_CurveMorph,
                                    ByRef iovErrorDescription As String) As Rhino.Commands.Result

    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.[Nothing]
    iovErrorDescription = Nothing

    ' Declared outside the Try so the form can be disposed after both normal and failed runs.
    Dim wf As wf_CurveMorph = Nothing

    Try

      'Check for input parameters.
      If iovCurveMorph Is Nothing = True Then Throw New ArgumentException("iovCurveMorph = Nothing")

      'Unselect all object in Rhino document.
      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      'Launch and run the Windows Form.
      wf = New wf_CurveMorph(iovCurveMorph)
      ' The form is shown again after each pick-in-viewport request, so the user returns to the
      ' dialog after selecting objects.
      Do
        wf.ShowDialog()

        'Unselect all object in Rhino document.
        Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        ' OutputFlag holds either the text of DialogResult.OK or the name of a selection request;
        ' any other value ends the loop as a cancel.
        If wf.OutputFlag = DialogResult.OK.ToString Then
          'Return the values.
          iovCurveMorph = New obj_CurveMorph(wf.CurveMorph)
          rc = Rhino.Commands.Result.Success
          Exit Try
        ElseIf wf.OutputFlag = "Destination_Select" Then
          ' Selection happens on the form's own options object; a failed pick only sets the
          ' description and does not stop the loop, so the dialog just reopens.
          wf.CurveMorph.Destination_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)
        ElseIf wf.OutputFlag = "Origin_Select" Then
          wf.CurveMorph.Origin_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)
        ElseIf wf.OutputFlag = "ObjsToMorph_Select" Then
          wf.CurveMorph.ObjsToMorph_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)
        Else
          Exit Do
        End If
      Loop

      ' Reached only through Exit Do, meaning the form was closed without OK or a selection
      ' request.
      rc = Rhino.Commands.Result.Cancel

    Catch ex As Exception
      iovErrorDescription = ex.Message
      rc = Rhino.Commands.Result.Failure
    End Try

    ' Cleanup runs after both success and failure: disposes the form, clears the plugin's display
    ' and hands focus back to the main window.
    If wf IsNot Nothing Then wf.Dispose()

    MyPlugin.Display.Clear()

    Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

    Rhino.RhinoApp.SetFocusToMainWindow()

    Return rc

  End Function

#End Region

#Region "Command"

  ''' <summary>
  ''' Runs the morph cycles and reports the best deviation reached. Returns Success when done,
  ''' Failure with a description on errors, or Nothing with no description when the user presses
  ''' Esc.
  ''' </summary>
  Friend Function MorphObjects(ByVal ivCP As obj_CurveMorph,
                     ByVal ivToleranceMillimeters As Double,
                     ByRef iovErrorDescription As String) As Rhino.Commands.Result

    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.[Nothing]
    iovErrorDescription = Nothing

    ' Resets module state per run; the new tag ID keeps names from an earlier run from matching
    ' this one.
    _RhMorphControl = Nothing
    _UndoId = 0
    _CommandId = Guid.NewGuid.ToString
    _OriginalNames = New List(Of String)

    Try
      'Check for input parameters.
      If ivCP Is Nothing Then Throw New ArgumentException("ivCP = Nothing")

      'Time of the last progress message.
      Dim LastPromptTime As Date = Now
      'Resolution of the tolerance.
      Dim ToleranceResolution As Integer = [lib].net.lib_Math.DoubleResolution(ivToleranceMillimeters)

      'The destination object.
      Dim RhDestination As RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Destination)
      ' Each participant's layer and the object itself are forced visible, since the later name
      ' lookups and transforms run on shown objects.
      If RhDestination Is Nothing Then Throw New Exception("b6064fd6-031c-4238-bebd-2f50deb2dbfc; ObjectTable.FindId = Nothing")
      [lib].rhino.net.lib_Layers.ForceVisibility(RhDestination.Attributes.LayerIndex, False, False)
      Rhino.RhinoDoc.ActiveDoc.Objects.Show(ivCP.Destination, True)
      'The control object.
      Dim MC As RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Origin)
      If MC Is Nothing Then Throw New Exception("48327d51-0702-41f0-bdf2-431a62f1438a; ObjectTable.FindId = Nothing")
      [lib].rhino.net.lib_Layers.ForceVisibility(MC.Attributes.LayerIndex, False, False)
      Rhino.RhinoDoc.ActiveDoc.Objects.Show(ivCP.Origin, True)

      'The object to be morphed with.
      Dim RhObj As RhinoObject
      Dim ObjsToMorph As New List(Of RhinoObject)
      ' Any GUID that no longer resolves to a document object aborts the run before anything is
      ' renamed.
      For z As Integer = 0 To ivCP.ObjsToMorph.Count - 1
        RhObj = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.ObjsToMorph(z))
        If RhObj Is Nothing Then Throw New Exception("2edce0ed-1297-493d-9087-3857da1069bb; ObjectTable.FindId = Nothing")
        ObjsToMorph.Add(RhObj)
        [lib].rhino.net.lib_Layers.ForceVisibility(RhObj.Attributes.LayerIndex, False, False)
        Rhino.RhinoDoc.ActiveDoc.Objects.Show(ivCP.ObjsToMorph(z), True)
      Next

      Rhino.RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Morphing objects. Please wait..."))
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      'Preserve the original name of the objects.
      _OriginalNames.Add(MC.Name)
      _OriginalNames.Add(RhDestination.Name)
      For i As Integer = 0 To ObjsToMorph.Count - 1
        _OriginalNames.Add(ObjsToMorph(i).Name)
      Next
      'Set the new name of the objects.
      Dim Atts As ObjectAttributes = MC.Attributes
      ' Tags follow the order in _OriginalNames, so RestoreCommand can match names back by index:
      ' the origin gets "@1", the destination "@2", and object i gets "@" & (i + 3).
      Atts.Name = _CommandId & "@1"
      If Rhino.RhinoDoc.ActiveDoc.Objects.ModifyAttributes(MC, Atts, True) = False Then Throw New Exception("4af37d5f-0f2b-4f3d-9cef-8d292ab8a25a; ObjectTable.ModifyAttributes = False")
      Atts = RhDestination.Attributes
      Atts.Name = _CommandId & "@2"
      If Rhino.RhinoDoc.ActiveDoc.Objects.ModifyAttributes(ivCP.Destination, Atts, True) = False Then Throw New Exception("9f9205e4-dfd4-4da5-a5f7-cdcb676b61fe; ObjectTable.ModifyAttributes = False")
      For i As Integer = 0 To ivCP.ObjsToMorph.Count - 1
        Atts = ObjsToMorph(i).Attributes
        Atts.Name = _CommandId & "@" & (i + 3).ToString
        If Rhino.RhinoDoc.ActiveDoc.Objects.ModifyAttributes(ivCP.ObjsToMorph(i), Atts, True) = False Then Throw New Exception("320797df-b548-45cb-a1f3-302713d8aeee; ObjectTable.ModifyAttributes = False")
      Next

      'Update the common objects for the morph process.
      Dim ErrorDescription As String = Nothing
      ' First refresh builds the flat curves and bounding boxes that the cycle and the orientation
      ' choice below rely on.
      If UpdateObjects(ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Throw New Exception("b9594741-913a-441b-bd07-b1b36fe1789e; UpdateObjects: " & ErrorDescription)

      'Store the best deviation value.
      Dim DeviationMinimum As Double = Double.MaxValue

      ' True when the overall box is at least as wide as it is tall; LinearMorph then cuts
      ' vertical sections and fits along Y. Step 1 flips this value to try the other direction.
      Dim CrvPtsAreAligned As Boolean = Not ((_BBoxAllObjects.Max.Y - _BBoxAllObjects.Min.Y) > (_BBoxAllObjects.Max.X - _BBoxAllObjects.Min.X))
      Dim MaxDiagonalLength As Double = Double.NaN
      Dim MorphLoop As Integer = 0

      ' Closes whatever undo record is current, so each cycle below opens its own record; that is
      ' the one the Undo call reverts when a cycle makes the result worse.
      _UndoId = Rhino.RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber
      Rhino.RhinoDoc.ActiveDoc.EndUndoRecord(_UndoId)

      Do  'Morph Loop

        ' Locals declared inside this Do without an initializer keep their value across cycles in
        ' VB. MorphStep starts at 0 and advances through 0, 1, 2, and OffsetLength carries over to
        ' be reduced each cycle.
        Dim MorphStep As Integer
        ' Undo record label includes the current step and the cycle count before it is
        ' incremented, so the first cycle is labelled step 0, cycle 0.
        Dim BeginId As UInt32 = Rhino.RhinoDoc.ActiveDoc.BeginUndoRecord(String.Format("{0}_Ms{1}_Cy{2}", MyPlugin.LastCommand, MorphStep.ToString, MorphLoop.ToString))
        _UndoId = BeginId
        MorphLoop += 1

        'Move geometry to match boundingbox corners.
        Dim ConstraintLines As Curve()
        ' Scale factors make the origin box the same size as the destination box. For example, a
        ' destination 200 wide and an origin 100 wide give 2 in X. The scale is about the
        ' destination box center with Z unchanged.
        Dim ScaleCtrlMEff As Double = (_BBoxDestination2D.Max.X - _BBoxDestination2D.Min.X) / (_BBoxOrigin2D.Max.X - _BBoxOrigin2D.Min.X)
        Dim ScaleCtrlYEff As Double = (_BBoxDestination2D.Max.Y - _BBoxDestination2D.Min.Y) / (_BBoxOrigin2D.Max.Y - _BBoxOrigin2D.Min.Y)
        Dim Pl As Plane = New Plane(_BBoxDestination2D.Center, Vector3d.XAxis, Vector3d.YAxis)
        Dim Xform As Transform = Transform.Scale(Pl, ScaleCtrlMEff, ScaleCtrlYEff, 1)

        ' Only the origin curve and the morphed objects move; the destination curve stays where it
        ' is.
        Rhino.RhinoDoc.ActiveDoc.Objects.Transform(_RhSelOriginCrv, Xform, True)
        For z As Integer = 0 To _RhSelObjsToMorph.Count - 1
          Rhino.RhinoDoc.ActiveDoc.Objects.Transform(_RhSelObjsToMorph(z), Xform, True)
        Next

        'Update common curves for morph process.
        ErrorDescription = Nothing
        If UpdateObjects(ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Throw New Exception("c3042e55-7a3c-4280-bb44-d5537583f5f6; UpdateObjects: " & ErrorDescription)

        ' After the scale, the box sizes match, so aligning the minimum corners makes the two flat
        ' boxes coincide. UpdateObjects must run first so _BBoxOrigin2D reflects the scaled curve.
        Xform = Transform.Translation(_BBoxDestination2D.Min.X - _BBoxOrigin2D.Min.X, _BBoxDestination2D.Min.Y - _BBoxOrigin2D.Min.Y, 0)
        Rhino.RhinoDoc.ActiveDoc.Objects.Transform(_RhSelOriginCrv, Xform, True)
        For z As Integer = 0 To _RhSelObjsToMorph.Count - 1
          Rhino.RhinoDoc.ActiveDoc.Objects.Transform(_RhSelObjsToMorph(z), Xform, True)
        Next

        'Update common curves for morph process.
        ErrorDescription = Nothing
        If UpdateObjects(ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Throw New Exception("46786d67-ad40-4ab2-a4ff-3576c4edd809; UpdateObjects: " & ErrorDescription)

        'Find maximum Bbox.
        Dim Plg As Polyline
        Dim RgC As RegionContainment
        ' Shared across cycles: on the first cycle it is set to the offset that encloses
        ' everything, then reduced by ControlStep on each later cycle.
        Dim OffsetLength As Double
        Dim CurveDestination2D As Curve
        Dim CurveOrigin2D As Curve
        ' Runs only on the first cycle. It finds the smallest multiple of ControlStep by which the
        ' destination curve can be offset so that the offset's bounding rectangle encloses the
        ' rectangle of _BBoxAllObjects.
        If Double.IsNaN(MaxDiagonalLength) Then
          Plg = New Polyline
          Plg.Add(_BBoxAllObjects.Min)
          Plg.Add(New Point3d(_BBoxAllObjects.Min.X, _BBoxAllObjects.Max.Y, 0))
          Plg.Add(_BBoxAllObjects.Max)
          Plg.Add(New Point3d(_BBoxAllObjects.Max.X, _BBoxAllObjects.Min.Y, 0))
          Plg.Add(_BBoxAllObjects.Min)
          MaxDiagonalLength = ivCP.ControlStep
          Do
            If EscPressed() = True Then Exit Try
            ' Esc ends the search without an error description. Each attempt must yield exactly
            ' one closed offset curve, or the run aborts.
            ConstraintLines = _SelDestinationCrv2D.Offset(Plane.WorldXY, MaxDiagonalLength, ivCP.Tolerance / 2.0, CurveOffsetCornerStyle.Smooth)
            If ConstraintLines Is Nothing OrElse ConstraintLines.Length <> 1 OrElse ConstraintLines(0).IsClosed = False Then Throw New Exception("320797df-b548-45cb-a1f3-302713d8aeee; Curve.Offset = Nothing")
            CurveDestination2D = ConstraintLines(0).DuplicateCurve()
            Dim BOff2D As BoundingBox = ConstraintLines(0).GetBoundingBox(True)
            Dim PlgOff As New Polyline
            PlgOff.Add(BOff2D.Min)
            PlgOff.Add(New Point3d(BOff2D.Min.X, BOff2D.Max.Y, 0))
            PlgOff.Add(BOff2D.Max)
            PlgOff.Add(New Point3d(BOff2D.Max.X, BOff2D.Min.Y, 0))
            PlgOff.Add(BOff2D.Min)
            ' BInsideA means the all-objects rectangle lies inside the offset's rectangle, which
            ' ends the search. Disjoint aborts, and any overlap grows the offset by one more step.
            RgC = Curve.PlanarClosedCurveRelationship(PlgOff.ToNurbsCurve, Plg.ToNurbsCurve, Plane.WorldXY, ivCP.Tolerance)
            If RgC = RegionContainment.BInsideA Then
              Exit Do
            ElseIf RgC = RegionContainment.Disjoint Then
              Throw New Exception("6aac6bc2-7285-4b67-89fb-de44f036aa82; Curve.PlanarClosedCurveRelationship = Disjoint")
            End If
            MaxDiagonalLength += ivCP.ControlStep
          Loop
          ' Example: with ControlStep 5 and enclosure first reached at 20, later cycles use 15,
          ' 10, 5 and then 0. A leftover below one step, such as 3 after 8 minus 5, is clamped to
          ' 0.
          OffsetLength = MaxDiagonalLength
        Else
          OffsetLength -= ivCP.ControlStep
          If ivCP.ControlStep > OffsetLength Then OffsetLength = 0
        End If

        ' While the offset exceeds the tolerance, both curves are replaced by offsets of the same
        ' distance, so early cycles fit on enlarged outlines. Once it does not, the real flat
        ' curves are used and OffsetLength is fixed at 0, which the step logic below tests.
        If OffsetLength > ivCP.Tolerance Then
          'Perform the new command sequence.
          ConstraintLines = _SelDestinationCrv2D.Offset(Plane.WorldXY, OffsetLength, ivCP.Tolerance / 2.0, CurveOffsetCornerStyle.Smooth)
          If ConstraintLines Is Nothing OrElse ConstraintLines.Length <> 1 OrElse ConstraintLines(0).IsClosed = False Then Throw New Exception("e2c2bc82-cb20-4591-8bb8-d28a4bc43821; Curve.Offset = Nothing")
          CurveDestination2D = ConstraintLines(0).DuplicateCurve()
          ConstraintLines = _SelOriginCrv2D.Offset(Plane.WorldXY, OffsetLength, ivCP.Tolerance / 2.0, CurveOffsetCornerStyle.Smooth)
          If ConstraintLines Is Nothing OrElse ConstraintLines.Length <> 1 OrElse ConstraintLines(0).IsClosed = False Then Throw New Exception("7173d732-7eb3-4ea9-8f7d-8d271d85f2c4; Curve.Offset = Nothing")
          CurveOrigin2D = ConstraintLines(0).DuplicateCurve()
        Else
          OffsetLength = 0
          'Perform the default command sequence.
          CurveDestination2D = _SelDestinationCrv2D.DuplicateCurve
          CurveOrigin2D = _SelOriginCrv2D.DuplicateCurve
        End If

        'Find the new morph bounding box.
        Dim Bbox As New BoundingBox(_BBoxAllObjects.Min, _BBoxAllObjects.Max)
        ' Cage box covers all objects and both working curves, grown by half the offset so the
        ' offset outlines lie inside it.
        Dim BCrv_ As BoundingBox = CurveDestination2D.GetBoundingBox(True)
        Bbox.Union(BCrv_)
        BCrv_ = CurveOrigin2D.GetBoundingBox(True)
        Bbox.Union(BCrv_)
        If OffsetLength > 0 Then Bbox.Inflate(OffsetLength / 2)

        'Collect objects to be morph.
        Dim ObjsToMorph_ As New List(Of RhinoObject)
        ObjsToMorph_.Add(_RhSelOriginCrv)
        For z As Integer = 0 To _RhSelObjsToMorph.Count - 1
          ObjsToMorph_.Add(_RhSelObjsToMorph(z))
        Next

        'Find the refrence number of point to use for the control grid.
        Dim CageRctStep As New Point2d
        ' Number of cage divisions per axis is the box size over ControlStep; for example, a 100
        ' by 50 box with step 5 gives 20 by 10.
        CageRctStep.X = (_BBoxAllObjects.Max.X - _BBoxAllObjects.Min.X) / ivCP.ControlStep
        CageRctStep.Y = (_BBoxAllObjects.Max.Y - _BBoxAllObjects.Min.Y) / ivCP.ControlStep

        'Create the morph object.
        Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = False
        ' Redraw is suspended while the cage is built around the origin curve and all morphed
        ' objects, so the origin curve is deformed along with them and can be compared afterwards.
        _RhMorphControl = [lib].rhino.net.lib_3d.CageRectangle_Script(ObjsToMorph_, ivCP.AccurateDeformation, Bbox, CageRctStep, ToleranceResolution)
        If _RhMorphControl Is Nothing Then Throw New Exception("e4af9be7-2f03-43c5-977c-6d4d70023b59; lib_3d.CageRectangle_Script = Nothing")
        ' Cage is hidden; only its grips are used.
        Rhino.RhinoDoc.ActiveDoc.Objects.Hide(_RhMorphControl, True)
        Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        ' Grips must be on before GetGrips. MCPoints is built from the same array, so index z
        ' refers to the same grip in both.
        _RhMorphControl.GripsOn = True
        Dim MCGrips As GripObject() = _RhMorphControl.GetGrips()
        Dim MCPoints As New obj_MorphPoints(MCGrips)

        Dim stpWatch As Stopwatch = Stopwatch.StartNew()

        'Move the morph object's grips depending of the refrence curve.
        For z As Integer = 0 To MCGrips.Length - 1

          ' Esc leaves the Try with rc still Nothing and no description, then RestoreCommand
          ' deletes the half-edited cage.
          If EscPressed() = True Then Exit Try

          Dim Cur_Now As Date = Now
          Dim DiffStart As TimeSpan = Cur_Now.Subtract(LastPromptTime)
          ' Progress prompt is refreshed at most about once per second, based on the time of the
          ' last prompt.
          If DiffStart.Seconds >= 1 Then
            'Display a progress while generating morph.
            Rhino.RhinoApp.SetCommandPrompt(String.Format(MyPlugin.d.Get("Computing morph ({0}%). Please wait..."), (Convert.ToInt32((z / MCGrips.Length) * 100)).ToString))
            LastPromptTime = Now
          End If

          ' Steps 0 and 1 use straight sections along the current direction; step 2 uses rays from
          ' the center of the all-objects box. Only X and Y are changed, and each grip keeps its
          ' Z.
          If MorphStep = 0 OrElse MorphStep = 1 Then
            'Direction morph.
            Dim MorphedPt As Point3d = LinearMorph(MCGrips(z).CurrentLocation, CrvPtsAreAligned, CurveOrigin2D, CurveDestination2D, MCPoints(z), ivToleranceMillimeters)
            If MorphedPt.IsValid Then
              MCGrips(z).CurrentLocation = New Point3d(MorphedPt.X, MorphedPt.Y, MCGrips(z).CurrentLocation.Z)
            Else
              ' Grip whose sections fail keeps its position for now and is marked with an unset
              ' plane, which the correction pass below looks for.
              MCPoints(z).TransPlane = Plane.Unset
            End If
          Else
            'Polar morph.
            Dim MorphedPt As Point3d = PolarMorph(MCGrips(z).CurrentLocation, _BBoxAllObjects.Center, CurveOrigin2D, CurveDestination2D, MCPoints(z), ivToleranceMillimeters)
            If MorphedPt.IsValid Then
              MCGrips(z).CurrentLocation = New Point3d(MorphedPt.X, MorphedPt.Y, MCGrips(z).CurrentLocation.Z)
            Else
              MCPoints(z).TransPlane = Plane.Unset
            End If
          End If

        Next

        'Perform grips corrections.
        For z As Integer = 0 To MCPoints.Count - 1
          ' Unmoved grips take the plane that MCPoints.ClosestTransformation returns for their
          ' OriginPoint. The grip is then mapped from the world XY plane onto it; if that plane is
          ' also invalid, the grip stays put.
          If MCPoints(z).TransPlane.IsValid = False Then
            Dim Pln As Plane = MCPoints.ClosestTransformation(MCPoints(z).OriginPoint)
            If Pln.IsValid Then
              Dim XformPP As Transform = Transform.PlaneToPlane(Plane.WorldXY, Pln)
              Dim Pt3d As Point3d = New Point3d(MCGrips(z).CurrentLocation.X, MCGrips(z).CurrentLocation.Y, MCGrips(z).CurrentLocation.Z)
              Pt3d.Transform(XformPP)
              MCGrips(z).CurrentLocation = Pt3d
            End If
          End If
        Next

        stpWatch.Stop()

        'At this point the morph object is deformed. It's time to update it the vertices position in Rhino.
        Rhino.RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Updating morph. Please wait..."))

        ' Grip moves are written back to the cage, which deforms the objects it was built around;
        ' the cage is then deleted so only the deformed objects remain.
        Rhino.RhinoDoc.ActiveDoc.Objects.GripUpdate(_RhMorphControl, True)
        _RhMorphControl.GripsOn = False

        Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = False
        If _RhMorphControl IsNot Nothing Then
          'Force the visibility.
          RhObj = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(_RhMorphControl.Id)
          If RhObj Is Nothing Then Throw New Exception("03a44978-b750-4bb7-9fd8-673e61de496e; ObjectTable.ModifyAttributes = False")
          [lib].rhino.net.lib_Layers.ForceVisibility(RhObj.Attributes.LayerIndex, False, False)
          Rhino.RhinoDoc.ActiveDoc.Objects.Show(RhObj, True)
          'Delete the morph object.
          If Rhino.RhinoDoc.ActiveDoc.Objects.Delete(RhObj, True) = False Then Throw New Exception("7de2b91d-3866-4d48-a26d-3efe7b6c9d3b; ObjectTable.Delete = False")
        End If
        _RhMorphControl = Nothing
        Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        'Update common curves for morph process.
        ErrorDescription = Nothing
        ' Refresh is needed before the undo record closes and before the comparison, because the
        ' deformed origin curve is a changed document object.
        If UpdateObjects(ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Throw New Exception("ea1cdc5e-6727-4692-a483-d5755ba4e309; UpdateObjects: " & ErrorDescription)
        ' Closes this cycle's record, so one Undo reverts exactly this cycle; clearing _UndoId
        ' tells the exit code there is nothing left to close.
        Rhino.RhinoDoc.ActiveDoc.EndUndoRecord(BeginId)
        _UndoId = 0

        'Check for the best solution.
        Dim CurDeviation As Double
        ErrorDescription = Nothing
        ' Deviation is measured between the real flat curves, not the offset ones, so every cycle
        ' is judged against the true target.
        If CompareCurves(_SelDestinationCrv2D, _SelOriginCrv2D, CurDeviation, ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Throw New Exception("c348d5d4-a05e-41c4-8ac3-d942c94dd563; CompareCurves: " & ErrorDescription)
        ' Deviation within tolerance stops the loop and keeps this cycle's result.
        If ivCP.Tolerance >= CurDeviation Then
          DeviationMinimum = CurDeviation
          Exit Do
        Else

          ' Both values are rounded to the tolerance resolution before comparing, so changes finer
          ' than the display precision count as no gain. The best value starts at Double.MaxValue
          ' and is only rounded once a real value has been stored.
          CurDeviation = Double.Parse([lib].net.lib_Utils.FormatNumber(Math.Abs(CurDeviation), ToleranceResolution, False, True))
          If DeviationMinimum < Double.MaxValue Then
            DeviationMinimum = Double.Parse([lib].net.lib_Utils.FormatNumber(Math.Abs(DeviationMinimum), ToleranceResolution, False, True))
          End If
          ' Cycle that gives no gain is handled here. A strictly worse result is undone and the
          ' participants are re-found. An equal result is kept.
          If CurDeviation >= DeviationMinimum Then
            'Undo the last command.
            If CurDeviation > DeviationMinimum Then
              Rhino.RhinoDoc.ActiveDoc.Undo()
              ErrorDescription = Nothing
              If UpdateObjects(ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Throw New Exception("5d2f8c41-7a9e-4b63-9e0d-3c8a1f6b27e4; UpdateObjects: " & ErrorDescription)
            End If

            ' While offsets remain, a failing cycle just continues with a smaller offset. At
            ' offset 0, a failing cycle moves from step 0 to step 1 with the other direction, from
            ' step 1 to polar step 2, and after step 2 ends the loop.
            If OffsetLength = 0 Then
              If MorphStep = 0 Then
                'Reset the new command sequence.
                MorphStep += 1
                CrvPtsAreAligned = Not CrvPtsAreAligned
              ElseIf MorphStep = 1 Then
                'Flag the new command sequence.
                MorphStep += 1
              Else
                Exit Do
              End If
            End If
          Else
            ' Improved cycles keep the current step and offset path and set a new best.
            DeviationMinimum = CurDeviation
          End If
        End If

      Loop

      'Write the deviation values.
      Dim DeviationRounded As String = [lib].net.lib_Utils.FormatNumber(Math.Abs(DeviationMinimum), ToleranceResolution, False, True)
      ' Reported figure is the best value kept, rounded to the tolerance resolution and labelled
      ' with the model unit name passed through the translation lookup.
      Rhino.RhinoApp.WriteLine(String.Format(MyPlugin.d.Get("The maximum deviation is {0} {1}."), DeviationRounded, MyPlugin.d.Get(Rhino.RhinoDoc.ActiveDoc.ModelUnitSystem.ToString.ToLower)))

      'Set the command status.
      rc = Rhino.Commands.Result.Success

    Catch ex As Exception
      iovErrorDescription = ex.Message
      rc = Rhino.Commands.Result.Failure
    End Try

    'Unselect all objects.
    RestoreCommand(ivToleranceMillimeters)

    ' Closes a record left open when an exception or Esc interrupted a cycle between
    ' BeginUndoRecord and its EndUndoRecord.
    If _UndoId <> 0 Then
      Rhino.RhinoDoc.ActiveDoc.EndUndoRecord(_UndoId)
      _UndoId = 0
    End If

    'Return the status.
    Return rc

  End Function

  ''' <summary>
  ''' Re-finds the tagged participants by name and rebuilds the module's curves and boxes from them.
  ''' It fails if the origin or destination tag does not match exactly one object.
  ''' </summary>
  Private Function UpdateObjects(ByVal ivToleranceMillimeters As Double,
                                 ByRef iovErrorDescription As String) As Rhino.Commands.Result

    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.[Nothing]
    iovErrorDescription = Nothing

    Try
      'Collect the origin Curve.
      Dim RhObjs As RhinoObject() = [lib].rhino.net.lib_RhinoUtils.FindByName(_CommandId & "@1", False)
      If RhObjs Is Nothing OrElse RhObjs.Length <> 1 Then Throw New Exception("09302ac8-bd8a-4a5f-80d3-5c2d662ef23e; lib_RhinoUtils.FindByName = Nothing")
      _RhSelOriginCrv = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(RhObjs(0).Id)
      If _RhSelOriginCrv Is Nothing Then Throw New Exception("46817bf9-990d-4cbe-82db-789af54ab002; ObjectTable.FindId = Nothing")
      [lib].rhino.net.lib_Layers.ForceVisibility(_RhSelOriginCrv.Attributes.LayerIndex, False, False)
      Rhino.RhinoDoc.ActiveDoc.Objects.Show(_RhSelOriginCrv, True)
      ' Curve is cast from the document object and then made counter-clockwise in world XY, so the
      ' later offsets for origin and destination are taken with the same orientation.
      _SelOriginCrv = [lib].rhino.net.lib_Cast.Curve(_RhSelOriginCrv)

      'Check if the crv orientation is CounterClockwise.
      If _SelOriginCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
        If _SelOriginCrv.Reverse() = False Then Throw New Exception("17dc6695-7b84-4927-b413-546ba02f4dcb; Curve.Reverse = False")
      End If

      'Flatten the Curve to the XY plane.
      Dim XformO As Transform = Transform.PlanarProjection(Plane.WorldXY)
      ' Flat copy is projected onto world XY; the document curve itself is not flattened.
      _SelOriginCrv2D = _SelOriginCrv.DuplicateCurve
      _SelOriginCrv2D.Transform(XformO)

      'Collect the Destination Curve.
      RhObjs = [lib].rhino.net.lib_RhinoUtils.FindByName(_CommandId & "@2", False)
      If RhObjs Is Nothing OrElse RhObjs.Length <> 1 Then Throw New Exception("440c6f8b-eff1-414b-a852-9aaa4ea65e51; lib_RhinoUtils.FindByName = Nothing")
      _RhSelDestinationCrv = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(RhObjs(0).Id)
      If _RhSelDestinationCrv Is Nothing Then Throw New Exception("e0f90409-f25b-487a-92c6-a56a7b357bc1; ObjectTable.FindId = Nothing")
      [lib].rhino.net.lib_Layers.ForceVisibility(_RhSelOriginCrv.Attributes.LayerIndex, False, False)
      Rhino.RhinoDoc.ActiveDoc.Objects.Show(_RhSelDestinationCrv, True)
      _SelDestinationCrv = [lib].rhino.net.lib_Cast.Curve(_RhSelDestinationCrv)

      'Check if the destination Curve orientation is CounterClockwise.
      If _SelDestinationCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
        If _SelDestinationCrv.Reverse() = False Then Throw New Exception("484dfcaa-a239-4f47-b730-062bcef24f1d; Curve.Reverse = False")
      End If

      'Flatten the destination Curve.
      XformO = Transform.PlanarProjection(Plane.WorldXY)
      _SelDestinationCrv2D = _SelDestinationCrv.DuplicateCurve
      _SelDestinationCrv2D.Transform(XformO)

      'Collect the objects to morph.
      _RhSelObjsToMorph = New List(Of RhinoObject)
      ' Morphed objects are collected from "@3" upward until a tag is missing or ambiguous, so the
      ' count comes from the names and not from the original list.
      Dim ObjIndex As Integer = 3
      Do
        RhObjs = [lib].rhino.net.lib_RhinoUtils.FindByName(_CommandId & "@" & ObjIndex.ToString, False)
        If RhObjs Is Nothing OrElse RhObjs.Length <> 1 Then Exit Do
        Dim RhObj As RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(RhObjs(0).Id)
        If RhObj Is Nothing Then Throw New Exception("777f61c4-6cd8-4339-88a2-b95f3630f90a; ObjectTable.FindId = Nothing")
        [lib].rhino.net.lib_Layers.ForceVisibility(RhObj.Attributes.LayerIndex, False, False)
        Rhino.RhinoDoc.ActiveDoc.Objects.Show(RhObj, True)
        _RhSelObjsToMorph.Add(RhObj)
        ObjIndex += 1
      Loop

      'Find the Bounding Boxes.
      _BBoxDestination2D = _SelDestinationCrv2D.GetBoundingBox(True)
      _BBoxOrigin2D = _SelOriginCrv2D.GetBoundingBox(True)
      ' Overall box starts from the flat origin box rather than the destination, then takes in the
      ' full 3D boxes of the morphed objects.
      _BBoxAllObjects = New BoundingBox(_BBoxOrigin2D.Min, _BBoxOrigin2D.Max)
      'Find the Bounding Box for all objects.
      For i As Integer = 0 To _RhSelObjsToMorph.Count - 1
        Dim BBox_ As BoundingBox = _RhSelObjsToMorph(i).Geometry.GetBoundingBox(True)
        _BBoxAllObjects.Union(BBox_)
      Next
      ' Inflation is 100 times the tolerance on every side; a tolerance of 0.01 grows the box by 1
      ' unit each way.
      _BBoxAllObjects.Inflate((ivToleranceMillimeters * 100))

      'Set the command status.
      rc = Rhino.Commands.Result.Success

    Catch ex As Exception
      iovErrorDescription = ex.Message
      rc = Rhino.Commands.Result.Failure
    End Try

    Return rc

  End Function

  ''' <summary>
  ''' Final cleanup for MorphObjects on every exit path. It deletes any remaining cage, re-finds the
  ''' participants and writes back their original names; any failed step silently skips the rest,
  ''' but redraw is always re-enabled.
  ''' </summary>
  Private Sub RestoreCommand(ByVal ivToleranceMillimeters As Double)

    Try

      Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = False

      ' Cage is present only if a cycle was interrupted between creating the cage and deleting it.
      If _RhMorphControl IsNot Nothing Then
        'Force the visibility.
        Dim RhinoObj As RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(_RhMorphControl.Id)
        If RhinoObj Is Nothing Then Exit Try
        [lib].rhino.net.lib_Layers.ForceVisibility(RhinoObj.Attributes.LayerIndex, False, False)
        Rhino.RhinoDoc.ActiveDoc.Objects.Show(RhinoObj, True)
        'Delete the morph object.
        If Rhino.RhinoDoc.ActiveDoc.Objects.Delete(RhinoObj, True) = False Then Exit Try
      End If
      _RhMorphControl = Nothing
      Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      'Update common curves for morph process.
      Dim ErrorDescription As String = Nothing
      ' Fresh lookup is required because the field references may be stale after the last
      ' transform, grip update or undo.
      If UpdateObjects(ivToleranceMillimeters, ErrorDescription) <> Rhino.Commands.Result.Success Then Exit Try
      'Restore the original name of the objects.
      Dim Atts As ObjectAttributes = _RhSelOriginCrv.Attributes
      Atts.Name = _OriginalNames(0)
      If Rhino.RhinoDoc.ActiveDoc.Objects.ModifyAttributes(_RhSelOriginCrv, Atts, True) = False Then Exit Try
      Atts = _RhSelDestinationCrv.Attributes
      Atts.Name = _OriginalNames(1)
      If Rhino.RhinoDoc.ActiveDoc.Objects.ModifyAttributes(_RhSelDestinationCrv, Atts, True) = False Then Exit Try
      For i As Integer = 0 To _RhSelObjsToMorph.Count - 1
        Atts = _RhSelObjsToMorph(i).Attributes
        ' Morphed object i gets the name stored at i + 2, after the origin at 0 and the
        ' destination at 1.
        Atts.Name = _OriginalNames(i + 2)
        If Rhino.RhinoDoc.ActiveDoc.Objects.ModifyAttributes(_RhSelObjsToMorph(i), Atts, True) = False Then Exit Try
      Next

      _RhMorphControl = Nothing

    Catch ex As Exception
    End Try

    Rhino.RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

  End Sub

  ''' <summary>
  ''' Moves one grip by matching the span of a straight section across the origin curve to the span
  ''' of the same section across the destination curve. It returns Point3d.Unset on any failure.
  ''' iovMorphPoint.TransPlane starts as world XY and receives the same translation and scale as the
  ''' grip, so it records the move for later reuse.
  ''' </summary>
  Private Function LinearMorph(ByVal ivGripPt As Point3d,
                               ByVal ivXDirection As Boolean,
                               ByVal ivOriginCrv2D As Curve,
                               ByVal ivDestinationCrv2D As Curve,
                               ByRef iovMorphPoint As obj_MorphPoint,
                               ByVal ivToleranceMillimeters As Double) As Point3d

    Dim Pt3d As Point3d = New Point3d(ivGripPt.X, ivGripPt.Y, 0.0)
    iovMorphPoint.TransPlane = Plane.WorldXY

    Try
      ' Early exit leaves TransPlane at world XY; the caller then marks it unset because the
      ' result is invalid.
      If ivGripPt.IsValid = False OrElse ivOriginCrv2D Is Nothing OrElse ivDestinationCrv2D Is Nothing Then Return Point3d.Unset

      If ivXDirection Then
        ' Vertical line at the grip's X, extended beyond the overall box by the box diagonal at
        ' both ends so it crosses each closed curve fully.
        Dim PtYMin As Point3d = New Point3d(Pt3d.X, _BBoxAllObjects.Min.Y - _BBoxAllObjects.Diagonal.Length, 0)
        Dim PtYMax As Point3d = New Point3d(Pt3d.X, _BBoxAllObjects.Max.Y + _BBoxAllObjects.Diagonal.Length, 0)
        ' Line is built before the ByRef validate calls overwrite PtYMin and PtYMax with
        ' intersection points, so the second intersection still uses the full-length line.
        Dim Ln2dRef As Line = New Line(PtYMin, PtYMax)

        Dim ConstraintIntersection As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(Ln2dRef.ToNurbsCurve(), ivOriginCrv2D, ivToleranceMillimeters, ivToleranceMillimeters)
        ' After this call, PtYMin and PtYMax hold the chosen crossings of the origin curve; their
        ' Y difference is the origin span and their midpoint is its center.
        If LinearIntersectValidate(ConstraintIntersection, True, PtYMin, PtYMax) = False Then Exit Try
        Dim Rline As Double = PtYMin.Y - PtYMax.Y
        Dim Cline As New Line(PtYMin, PtYMax)
        Dim Cpt As Point3d = (Cline.From + Cline.To) / 2

        ConstraintIntersection = Rhino.Geometry.Intersect.Intersection.CurveCurve(Ln2dRef.ToNurbsCurve(), ivDestinationCrv2D, ivToleranceMillimeters, ivToleranceMillimeters)
        If LinearIntersectValidate(ConstraintIntersection, True, PtYMin, PtYMax) = False Then Exit Try
        Dim REline2 As Double = PtYMin.Y - PtYMax.Y
        Dim CLine2 As New Line(PtYMin, PtYMax)
        Dim CPt2 As Point3d = (CLine2.From + CLine2.To) / 2

        ' Example: origin crossings at Y 0 and 10 and destination crossings at Y 2 and 22 give
        ' centers 5 and 12, so the grip moves 7 in Y. The spans are -10 and -20, which gives a
        ' scale of 2.
        Dim MovePt As Transform = Transform.Translation(0, CPt2.Y - Cpt.Y, 0)
        Pt3d.Transform(MovePt)
        iovMorphPoint.TransPlane.Transform(MovePt)

        ' Scale is the ratio of destination span to origin span, applied about the destination
        ' center.
        Dim ScaleXY As Double = REline2 / Rline
        Dim ScaleXform As Transform = Transform.Scale(New Plane(CPt2, Vector3d.ZAxis), 1, ScaleXY, 1)
        Pt3d.Transform(ScaleXform)
        iovMorphPoint.TransPlane.Transform(ScaleXform)

        Return Pt3d
      Else
        ' Horizontal variant: a line at the grip's Y extended past the box by its diagonal,
        ' matching the X spans of the two curves instead.
        Dim PtXmin As Point3d = New Point3d(_BBoxAllObjects.Min.X - _BBoxAllObjects.Diagonal.Length, Pt3d.Y, 0)
        Dim PtXMax As Point3d = New Point3d(_BBoxAllObjects.Max.X + _BBoxAllObjects.Diagonal.Length, Pt3d.Y, 0)
        Dim Ln2dRef As Line = New Line(PtXmin, PtXMax)

        Dim ConstraintIntersection As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(Ln2dRef.ToNurbsCurve(), ivOriginCrv2D, ivToleranceMillimeters, ivToleranceMillimeters)
        If LinearIntersectValidate(ConstraintIntersection, False, PtXmin, PtXMax) = False Then Exit Try
        Dim REline As Double = PtXmin.X - PtXMax.X
        Dim Cline As New Line(PtXmin, PtXMax)
        Dim Cpt As Point3d = (Cline.From + Cline.To) / 2

        ConstraintIntersection = Rhino.Geometry.Intersect.Intersection.CurveCurve(Ln2dRef.ToNurbsCurve(), ivDestinationCrv2D, ivToleranceMillimeters, ivToleranceMillimeters)
        If LinearIntersectValidate(ConstraintIntersection, False, PtXmin, PtXMax) = False Then Exit Try
        Dim REline2 As Double = PtXmin.X - PtXMax.X
        Dim CLine2 As New Line(PtXmin, PtXMax)
        Dim CPt2 As Point3d = (CLine2.From + CLine2.To) / 2

        ' Grip shifts by the difference of the two span centers in X, then is scaled by the ratio
        ' of the X spans about the destination center.
        Dim MovePt As Transform = Transform.Translation(CPt2.X - Cpt.X, 0, 0)
        Pt3d.Transform(MovePt)
        iovMorphPoint.TransPlane.Transform(MovePt)

        Dim ScaleX As Double = REline2 / REline
        Dim ScaleXform As Transform = Transform.Scale(New Plane(CPt2, Vector3d.ZAxis), ScaleX, 1, 1)
        Pt3d.Transform(ScaleXform)
        iovMorphPoint.TransPlane.Transform(ScaleXform)

        Return Pt3d
      End If

    Catch ex As Exception
    End Try

    Return Point3d.Unset

  End Function

  ''' <summary>
  ''' Picks two crossing points of a section line with a curve into the ByRef points, which are set
  ''' to Unset first. It returns False when fewer than two point crossings exist or no distinct
  ''' extremes can be chosen.
  ''' </summary>
  Private Function LinearIntersectValidate(ByVal ivCrvInt As Rhino.Geometry.Intersect.CurveIntersections,
                                           ByVal ivXDirection As Boolean,
                                           ByRef iovPt3d As Point3d,
                                           ByRef iovPt3d2 As Point3d) As Boolean

    iovPt3d = Point3d.Unset
    iovPt3d2 = Point3d.Unset

    Try
      If ivCrvInt Is Nothing Then Exit Try
      If ivCrvInt.Count < 2 Then Exit Try

      Dim PtsInt As List(Of Point3d) = New List(Of Point3d)
      For p As Integer = 0 To ivCrvInt.Count - 1
        ' Overlap events are skipped; only single-point crossings count.
        If ivCrvInt(p).IsPoint = True Then
          PtsInt.Add(ivCrvInt(p).PointA)
        End If
      Next

      If PtsInt.Count < 2 Then Exit Try
      ' With exactly two crossings, they are returned in the order the intersector gave them.
      If PtsInt.Count = 2 Then
        iovPt3d = New Point3d(PtsInt(0).X, PtsInt(0).Y, 0)
        iovPt3d2 = New Point3d(PtsInt(1).X, PtsInt(1).Y, 0)
        Return True
      End If

      ' With more than two crossings, the lowest and highest along the section axis are chosen. If
      ' every point shares that coordinate, both indices stay at the first point and the call
      ' fails.
      If ivXDirection Then
        Dim MaxY As Double = [Double].MinValue
        Dim IMAX As Integer = -1
        Dim MinY As Double = [Double].MaxValue
        Dim IMIN As Integer = -1
        For p As Integer = 0 To PtsInt.Count - 1
          If PtsInt(p).Y > MaxY Then
            MaxY = PtsInt(p).Y
            IMAX = p
          End If
          If PtsInt(p).Y < MinY Then
            MinY = PtsInt(p).Y
            IMIN = p
          End If
        Next
        If IMIN = IMAX Then Exit Try
        If IMIN = -1 Or IMAX = -1 Then Exit Try

        iovPt3d = New Point3d(PtsInt(IMIN).X, PtsInt(IMIN).Y, 0)
        iovPt3d2 = New Point3d(PtsInt(IMAX).X, PtsInt(IMAX).Y, 0)

      Else
        Dim MaxX As Double = [Double].MinValue
        Dim IMAX As Integer = -1
        Dim MinX As Double = [Double].MaxValue
        Dim IMIN As Integer = -1
        For p As Integer = 0 To PtsInt.Count - 1
          If PtsInt(p).X > MaxX Then
            MaxX = PtsInt(p).X
            IMAX = p
          End If
          If PtsInt(p).X < MinX Then
            MinX = PtsInt(p).X
            IMIN = p
          End If
        Next
        If IMIN = IMAX Then Exit Try
        If IMIN = -1 Or IMAX = -1 Then Exit Try

        iovPt3d = New Point3d(PtsInt(IMIN).X, PtsInt(IMIN).Y, 0)
        iovPt3d2 = New Point3d(PtsInt(IMAX).X, PtsInt(IMAX).Y, 0)

      End If

      Return True

    Catch ex As Exception
    End Try

    Return False

  End Function

  ''' <summary>
  ''' Moves one grip along the ray from the box center through the grip by the ratio of the
  ''' destination's and origin's crossing distances on that ray. TransPlane records the same scale.
  ''' It returns Point3d.Unset when either crossing cannot be found.
  ''' </summary>
  Private Function PolarMorph(ByVal ivGripPt As Point3d,
                              ByVal ivCenterPt As Point3d,
                              ByVal ivOriginCrv2D As Curve,
                              ByVal ivDestinationCrv2D As Curve,
                              ByRef iovMorphPoint As obj_MorphPoint,
                              ByVal ivToleranceMillimeters As Double) As Point3d

    Dim Pt3d As Point3d = New Point3d(ivGripPt.X, ivGripPt.Y, 0.0)
    Dim CtPt3d As Point3d = New Point3d(ivCenterPt.X, ivCenterPt.Y, 0.0)
    iovMorphPoint.TransPlane = Plane.WorldXY

    Try
      If ivOriginCrv2D Is Nothing Then Exit Try
      If ivDestinationCrv2D Is Nothing Then Exit Try
      If ivDestinationCrv2D Is Nothing Then Exit Try

      ' Ray runs from the flattened center through the flattened grip and is lengthened past the
      ' grip by the box diagonal, so it reaches both curves.
      Dim Ln2dRef As Line = New Line(CtPt3d, Pt3d)
      Ln2dRef.Extend(0, _BBoxAllObjects.Diagonal.Length)

      Dim Pt3d1 As Point3d
      Dim ConstraintIntersection As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(Ln2dRef.ToNurbsCurve(), ivOriginCrv2D, ivToleranceMillimeters, ivToleranceMillimeters)
      ' When a ray crosses a curve several times, the crossing farthest from the center is used.
      If PolarIntersectValidate(ConstraintIntersection, ivCenterPt, Pt3d1) = False Then Exit Try
      Dim CLine1 As New Line(CtPt3d, Pt3d1)

      Dim cline2 As Line
      Dim Pt3d2 As Point3d
      ConstraintIntersection = Rhino.Geometry.Intersect.Intersection.CurveCurve(Ln2dRef.ToNurbsCurve(), ivDestinationCrv2D, ivToleranceMillimeters, ivToleranceMillimeters)
      If PolarIntersectValidate(ConstraintIntersection, ivCenterPt, Pt3d2) Then
        cline2 = New Line(CtPt3d, Pt3d2)

        ' Example: origin crossing 10 from the center and destination crossing 15 away give 1.5,
        ' so a grip 6 from the center moves to 9.
        Dim ScXY As Double = cline2.Length / CLine1.Length
        ' Plane's X axis is the ray direction, so the scale acts only along the ray and leaves the
        ' perpendicular position unchanged.
        Dim ScXform As Transform = Transform.Scale(New Plane(ivCenterPt, Ln2dRef.Direction, Vector3d.ZAxis), ScXY, 1, 1)
        Pt3d.Transform(ScXform)
        iovMorphPoint.TransPlane.Transform(ScXform)

        Return Pt3d
      End If
    Catch ex As Exception
    End Try

    Return Point3d.Unset

  End Function

  ''' <summary>
  ''' Returns the single point crossing, or the one farthest from the center when there are several.
  ''' It returns False when there is none or the center is invalid.
  ''' </summary>
  Private Function PolarIntersectValidate(ByVal ivCrvInt As Rhino.Geometry.Intersect.CurveIntersections,
                                          ByVal ivCenterPt As Point3d,
                                          ByRef iovPt3d As Point3d) As Boolean

    iovPt3d = Point3d.Unset

    Try
      If ivCrvInt Is Nothing Then Exit Try
      If ivCrvInt.Count < 1 Then Exit Try
      If ivCenterPt.IsValid = False Then Exit Try

      Dim PtsInt As List(Of Point3d) = New List(Of Point3d)
      For p As Integer = 0 To ivCrvInt.Count - 1
        If ivCrvInt.Item(p).IsPoint = True Then
          PtsInt.Add(ivCrvInt.Item(p).PointA)
        End If
      Next

      If PtsInt.Count < 1 Then Exit Try
      If PtsInt.Count = 1 Then
        iovPt3d = New Point3d(PtsInt.Item(0).X, PtsInt.Item(0).Y, 0)
        Return True
      End If

      ' Compares distances from the center, so a ray crossing both near and far sides of a curve
      ' lands on the far side.
      Dim MaxDistance As Double = [Double].MinValue
      Dim IMAX As Integer = -1
      For p As Integer = 0 To PtsInt.Count - 1
        If ivCenterPt.DistanceTo(PtsInt.Item(p)) > MaxDistance Then
          MaxDistance = ivCenterPt.DistanceTo(PtsInt.Item(p))
          IMAX = p
        End If
      Next
      If IMAX = -1 Then Exit Try

      iovPt3d = New Point3d(PtsInt.Item(IMAX).X, PtsInt.Item(IMAX).Y, 0)
      Return True
    Catch ex As Exception
    End Try

    Return False

  End Function

  ''' <summary>
  ''' Measures the largest distance between the two curves into iovDistance. The whole-curve
  ''' measurement is tried first, then each destination segment against the origin, then each origin
  ''' segment against the destination. The result is the largest value from the first approach that
  ''' measures every part.
  ''' </summary>
  Private Function CompareCurves(ByVal ivDestinationCrv2D As Curve,
                                 ByVal ivOriginCrv2D As Curve,
                                 ByRef iovDistance As Double,
                                 ByVal ivToleranceMillimeters As Double,
                                 ByRef iovErrorDescription As String) As Rhino.Commands.Result

    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.[Nothing]
    iovErrorDescription = Nothing

    Try
      'Check for input parameters.
      If ivDestinationCrv2D Is Nothing = True Then Throw New ArgumentException("ivDestinationCrv2D = Nothing")
      If ivOriginCrv2D Is Nothing = True Then Throw New ArgumentException("ivOriginCrv2D = Nothing")

      Dim MaxParameterA As Double = 0
      Dim MaxParameterB As Double = 0
      Dim MinDistance As Double = 0
      Dim MinParameterA As Double = 0
      Dim MinParameterB As Double = 0
      ' Out parameters other than the maximum distance are unused; they are reset before every
      ' call.
      If Curve.GetDistancesBetweenCurves(ivDestinationCrv2D, ivOriginCrv2D, ivToleranceMillimeters, iovDistance, MaxParameterA, MaxParameterB, MinDistance, MinParameterA, MinParameterB) Then
        rc = Rhino.Commands.Result.Success
        Exit Try
      End If

      ' Segment fallback runs only if the whole-curve measurement fails; a single failing segment
      ' abandons this approach for the next one.
      Dim CSegments As Curve() = ivDestinationCrv2D.DuplicateSegments()
      Dim LongSegmentD As Double

      If CSegments IsNot Nothing AndAlso CSegments.Length <> 0 Then
        LongSegmentD = [Double].MinValue
        Dim AllSegmentsMeasured As Boolean = True
        For i As Integer = 0 To CSegments.Length - 1
          Dim SegmentD As Double
          MaxParameterA = 0
          MaxParameterB = 0
          MinDistance = 0
          MinParameterA = 0
          MinParameterB = 0
          If Curve.GetDistancesBetweenCurves(CSegments(i), ivOriginCrv2D, ivToleranceMillimeters, SegmentD, MaxParameterA, MaxParameterB, MinDistance, MinParameterA, MinParameterB) Then
            If SegmentD > LongSegmentD Then LongSegmentD = SegmentD
          Else
            AllSegmentsMeasured = False
            Exit For
          End If
        Next
        If AllSegmentsMeasured Then
          iovDistance = LongSegmentD

          rc = Rhino.Commands.Result.Success
          Exit Try
        End If
      End If

      'Measure the segments of the origin curve.
      LongSegmentD = [Double].MinValue

      ' Last resort: measures each origin segment against the whole destination curve, and any
      ' failure here is a real error.
      CSegments = ivOriginCrv2D.DuplicateSegments()
      If CSegments Is Nothing OrElse CSegments.Length = 0 Then Throw New Exception("e9a0596e-f63c-4835-bfec-ed3adfc182e7; Curve.DuplicateSegments = Nothing")

      For i As Integer = 0 To CSegments.Length - 1
        Dim SegmentD As Double
        MaxParameterA = 0
        MaxParameterB = 0
        MinDistance = 0
        MinParameterA = 0
        MinParameterB = 0
        If Curve.GetDistancesBetweenCurves(CSegments(i), ivDestinationCrv2D, ivToleranceMillimeters, SegmentD, MaxParameterA, MaxParameterB, MinDistance, MinParameterA, MinParameterB) = False Then Throw New Exception("409eef98-ae34-4fd9-9532-e28c226ab4b7; Curve.DuplicateSegments = Nothing")
        If SegmentD > LongSegmentD Then LongSegmentD = SegmentD
      Next
      ' Largest segment distance stands for the whole-curve deviation that the caller compares
      ' with the tolerance.
      iovDistance = LongSegmentD

      rc = Rhino.Commands.Result.Success

    Catch ex As Exception
      iovErrorDescription = ex.Message
      rc = Rhino.Commands.Result.Failure
    End Try

    Return rc

  End Function

#End Region

End Module
End Namespace
