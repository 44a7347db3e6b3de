' Implements a Rhino command that moves a bottom curve, and any companion objects picked with it,
' into a standard position. The curve's plane is laid on world XY, a computed axis is turned onto
' X (or Y), its box is centred in X and Y, and its top sits at Z zero. cmd_OrientByBottom checks
' the license and loads saved options. It then gathers the curve and objects from the command line
' or through dialog_OrientByBottom, saves the options and calls OrientByBottom. OrientByBottom
' works on a copy of the curve and carries a plane through every step, so all steps become one
' transform applied to the document objects. Helpers report trouble through a ByRef description,
' which the command raises as an exception, logs, and replaces with a general message for the
' user.
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry


Namespace gartatro.Core
Module go_OrientByBottom
  ''' <summary>
  ''' Returns Failure unless every step succeeds. When a selection step or the dialog ends without
  ''' Success and without a description, its own result (for example Cancel) becomes the command's
  ''' result instead.
  ''' </summary>
  Friend Function cmd_OrientByBottom(ByVal mode As RunMode) As Rhino.Commands.Result

    cmd_OrientByBottom = Rhino.Commands.Result.Failure

    ' Only this general text reaches the command line on failure; the detailed message goes to the
    ' log.
    Dim eErrorDescription As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")
    Try
      ' Clearing the selection first means later picks start from an empty selection.
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()

      MyPlugin.LogEvent(, NameOf(cmd_OrientByBottom))

      ' The prompt is shown only while the license state refreshes and is blanked afterwards.
      RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Retrieving license. Please wait..."))
      MyPlugin.License.UpdateState()
      RhinoApp.SetCommandPrompt("")

      If MyPlugin.ShowAbout() Then
        dialog_About(False)
      End If
      ' Return leaves at once, so the result log and redraw at the end of the method are not
      ' reached on this path.
      If MyPlugin.License.ValidationState <> [lib].net.obj_License.eValidationState.Valid Then
        Return Rhino.Commands.Result.Failure
      End If

      Dim iOrientByBottom As obj_OrientByBottom = Nothing
      Dim iErrorDescription As String
      Dim iResult As Rhino.Commands.Result
      ' If the saved XML cannot be parsed, a new object is built instead.
      If Not obj_OrientByBottom.ParseXML(My.Settings.obj_OrientByBottom, iOrientByBottom) Then
        iOrientByBottom = New obj_OrientByBottom(True)
      End If
      ' The curve and companion objects are always reset from the defaults, whatever the saved XML
      ' held, so only the options carry over between runs.
      iOrientByBottom.Bottom = obj_OrientByBottom.DefaultProperties.Bottom
      iOrientByBottom.ObjsToOrient = obj_OrientByBottom.DefaultProperties.ObjsToOrient

      If mode = RunMode.Scripted Then

        ' Command-line options may already fill the curve or objects; interactive picking below
        ' runs only for whichever is still empty.
        iOrientByBottom.CommandLineOptions()

        ' Any result but Success ends the command: with a description it is raised, otherwise the
        ' result itself is returned.
        If iOrientByBottom.Bottom = System.Guid.Empty Then

          iErrorDescription = Nothing
          iResult = iOrientByBottom.Bottom_Select(RunMode.Scripted, iErrorDescription)
          Select Case iResult
            Case Result.Success

            Case Else
              If Not String.IsNullOrWhiteSpace(iErrorDescription) Then
                Throw New Exception("6cf87fcf-66f5-4b77-9483-aade95ab47b2; Bottom_Select: " & iErrorDescription)
              End If
              cmd_OrientByBottom = iResult
              Exit Try
          End Select
        End If

        If iOrientByBottom.ObjsToOrient.Count = 0 Then

          iErrorDescription = Nothing
          iResult = iOrientByBottom.ObjsToOrient_Select(RunMode.Scripted, iErrorDescription)
          Select Case iResult
            ' Nothing is accepted here as well as Success, so an empty companion set is allowed
            ' and only the curve is moved.
            Case Result.Success, Rhino.Commands.Result.[Nothing]

            Case Else
              If Not String.IsNullOrWhiteSpace(iErrorDescription) Then
                Throw New Exception("7f6845e7-a284-4242-9866-93b3a6716733; ObjsToOrient_Select: " & iErrorDescription)
              End If
              cmd_OrientByBottom = iResult
              Exit Try
          End Select
        End If

      Else

        iErrorDescription = Nothing
        ' The dialog may replace iOrientByBottom with its own edited copy.
        iResult = dialog_OrientByBottom(iOrientByBottom, iErrorDescription)
        Select Case iResult
          Case Rhino.Commands.Result.Success

          Case Else
            If Not String.IsNullOrWhiteSpace(iErrorDescription) Then
              Throw New Exception("1d403ff6-de18-42bb-99a3-39a72f1aba94; dialog_OrientByBottom: " & iErrorDescription)
            End If
            cmd_OrientByBottom = iResult
            Exit Try
        End Select

      End If

      ' This check covers both the scripted and the dialog branch.
      If iOrientByBottom Is Nothing OrElse Not iOrientByBottom.IsValid Then
        Throw New Exception("7b710396-0865-4f83-b9dc-b52ce2b9f981; obj_OrientByBottom.IsValid = False")
      End If

      ' Settings are saved before the orientation runs, so chosen options persist even if it
      ' fails.
      My.Settings.obj_OrientByBottom = iOrientByBottom.ToXML
      My.Settings.Save()

      iErrorDescription = Nothing
      Select Case OrientByBottom(iOrientByBottom, MyPlugin.ToleranceMillimeters, MyPlugin.AngleToleranceDegrees, iErrorDescription)
        Case Rhino.Commands.Result.Success

        Case Else
          If Not String.IsNullOrWhiteSpace(iErrorDescription) Then
            Throw New Exception("62e96352-395a-4cb5-be5c-7d6d9e005c28; go_OrientByBottom: " & iErrorDescription)
          End If
          ' No result is assigned here, so the command keeps its initial Failure.
          Exit Try
      End Select

      cmd_OrientByBottom = Rhino.Commands.Result.Success

    Catch ex As Exception
      ' The message carries the GUID prefix of its throw site, which identifies where it failed.
      MyPlugin.LogEvent(ex.Message, NameOf(cmd_OrientByBottom))
      Rhino.RhinoApp.WriteLine(eErrorDescription)
      cmd_OrientByBottom = Rhino.Commands.Result.Failure
    End Try

    ' Every path that reaches this point is logged, including caught exceptions.
    MyPlugin.LogEvent(cmd_OrientByBottom.ToString, NameOf(cmd_OrientByBottom))
    RhinoDoc.ActiveDoc.Views.Redraw()

  End Function

  ''' <summary>
  ''' Shows the form repeatedly until it closes with OK or with a flag naming no selection method. A
  ''' selection request runs the pick with the form closed, then reopens it. OK returns Success and
  ''' swaps the ByRef argument for a copy of the form's object. Any other flag returns Cancel and
  ''' leaves the argument as passed.
  ''' </summary>
  Friend Function dialog_OrientByBottom(ByRef iovOrientByBottom As drabeTia.obj_OrientByBottom, ByRef iovErrorDescription As String) As Rhino.Commands.Result

    dialog_OrientByBottom = Rhino.Commands.Result.[Nothing]

    iovErrorDescription = Nothing
    Dim iWF As gartatro.Core.wf_OrientByBottom = Nothing
    Try

      If iovOrientByBottom Is Nothing Then
        Throw New ArgumentException("iovOrientByBottom = Nothing")
      End If

      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      ' The form works on its own OrientByBottom property; picks below update that property, not
      ' the caller's object.
      iWF = New wf_OrientByBottom(iovOrientByBottom)
      Do

        iWF.ShowDialog()

        Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        If iWF.OutputFlag = System.Windows.Forms.DialogResult.OK.ToString Then
          ' A new copy is taken so the result stays usable after the form is disposed below.
          iovOrientByBottom = New obj_OrientByBottom(iWF.OrientByBottom)
          dialog_OrientByBottom = Rhino.Commands.Result.Success
          Exit Try
        End If

        If iWF.OutputFlag = NameOf(iWF.OrientByBottom.Bottom_Select) Then
          ' A selection error only fills the description and the loop continues. It is not raised,
          ' and a cancel clears it.
          iWF.OrientByBottom.Bottom_Select(RunMode.Interactive, iovErrorDescription)
        ElseIf iWF.OutputFlag = NameOf(iWF.OrientByBottom.ObjsToOrient_Select) Then
          iWF.OrientByBottom.ObjsToOrient_Select(RunMode.Interactive, iovErrorDescription)
        Else
          ' Any other flag, such as closing the form, ends the loop as a cancel.
          Exit Do
        End If

      Loop

      iovErrorDescription = Nothing
      dialog_OrientByBottom = Rhino.Commands.Result.Cancel

    Catch ex As Exception
      iovErrorDescription = ex.Message
      dialog_OrientByBottom = Rhino.Commands.Result.Failure
    End Try

    ' Cleanup sits after the Try block rather than inside it, so it runs on success, cancel and
    ' exception alike.
    If iWF IsNot Nothing Then
      iWF.Dispose()
    End If
    MyPlugin.Display.Clear()
    Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
    Rhino.RhinoApp.SetFocusToMainWindow()

  End Function

  ''' <summary>
  ''' Computes the orientation on a copy of the bottom curve, then applies it in one step to the
  ''' document objects. CPS_XY starts as world XY and receives each rigid transform the curve
  ''' receives. PlaneToPlane from world XY to CPS_XY therefore equals their product. Each failing
  ''' geometry call raises an exception, which is returned as Failure with its message.
  ''' </summary>
  Friend Function OrientByBottom(ByVal ivCP As obj_OrientByBottom, ByVal ivToleranceMillimeters As Double, ByVal ivAngleToleranceDegrees As Double, ByRef iovErrorDescription As String) As Rhino.Commands.Result

    OrientByBottom = Rhino.Commands.Result.[Nothing]

    iovErrorDescription = Nothing
    Try

      If ivCP Is Nothing Then
        Throw New ArgumentException("ivCP = Nothing")
      End If

      Dim iAttributes As New ObjectAttributes With {
        .ColorSource = ObjectColorSource.ColorFromObject,
        .ObjectColor = System.Drawing.Color.Orchid
      }

      Dim iGUID As System.Guid
      ' The Bottom id must exist in the active document.
      Dim iRhinoObject As RhinoObject = RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Bottom)
      If iRhinoObject Is Nothing Then
        Throw New Exception("db7954dd-6bde-4e23-ba83-83da13543121; ObjectTable.FindId = Nothing")
      End If

      '###############################################################################################################################################################
      '### WCS
      '### Export Bottom Curve

      Dim iBottomCurve As Rhino.Geometry.Curve = [lib].rhino.net.lib_Cast.Curve(iRhinoObject)


      '###############################################################################################################################################################
      '### CPS
      '### Plane:    Project Bottom Curve To CPS_XY

      Dim iBottomCurve_PlaneToPlane As Rhino.Geometry.Transform

      ' A planar curve uses its own plane; if that cannot be read, a plane from lib_Curve.Plane is
      ' used and must be valid. A non-planar curve always gets the lib_Curve.Plane result.
      Dim iBottomPlane As Plane
      If iBottomCurve.IsPlanar(ivToleranceMillimeters) Then
        If Not iBottomCurve.TryGetPlane(iBottomPlane, ivToleranceMillimeters) Then
          iBottomPlane = [lib].rhino.net.lib_Curve.Plane(iBottomCurve, ivToleranceMillimeters)
          If Not iBottomPlane.IsValid Then
            Throw New Exception("5e9b332a-1f7e-46b5-950f-f652e6ae5f51; Plane.IsValid = False")
          End If
        End If
      Else
        iBottomPlane = [lib].rhino.net.lib_Curve.Plane(iBottomCurve, ivToleranceMillimeters)
      End If

      Dim CPS_XY As New Rhino.Geometry.Plane(Rhino.Geometry.Plane.WorldXY)

      ' Maps the bottom plane onto world XY so the curve lies flat, or nearly so if it is not
      ' planar.
      iBottomCurve_PlaneToPlane = Rhino.Geometry.Transform.PlaneToPlane(iBottomPlane, Rhino.Geometry.Plane.WorldXY)

      If Not iBottomCurve.Transform(iBottomCurve_PlaneToPlane) Then
        Throw New Exception("d6fe3158-dcc4-4391-8406-252097de2e79; Curve.Transform = False")
      End If
      If Not CPS_XY.Transform(iBottomCurve_PlaneToPlane) Then
        Throw New Exception("82db0f86-6374-40ce-8dcd-58c065ad0376; Plane.Transform = False")
      End If


      '###############################################################################################################################################################
      '### CPS
      '### Plane:    Project Bottom Curve To CPS_XY

      Dim iBottomCurve_PROJECT As Rhino.Geometry.Curve = iBottomCurve.DuplicateCurve
      ' The projected copy has every Z set to zero, so the axis routines below see a flat outline
      ' while the real curve keeps its heights.
      Dim iBottomCurve_PlanarProjection As Rhino.Geometry.Transform = Rhino.Geometry.Transform.PlanarProjection(Rhino.Geometry.Plane.WorldXY)
      If Not iBottomCurve_PROJECT.Transform(iBottomCurve_PlanarProjection) Then
        Throw New Exception("778e5998-2fa4-4d25-8592-ddd59c7441e3; Curve.Transform = False")
      End If


      '###############################################################################################################################################################
      '### CPS
      '### OrientAxis: XAxis

      Dim iOrientAxis As Rhino.Geometry.Line

      ' AxisType selects which library routine derives the axis from the flat outline.
      If ivCP.AxisType = [lib].rhino.net.eAxisType.HeelAxis Then

        '### Heel, 2022-02


        '### Define OrientAxis: XAxis

        If Not [lib].rhino.net.lib_BottomCurve.HeelAxis(iBottomCurve_PROJECT, iOrientAxis, ivToleranceMillimeters, ivAngleToleranceDegrees) Then
          Throw New Exception("d8779798-f995-4985-88d3-903c5e681b80; lib_BottomCurve.HeelAxis = False")
        End If

      ElseIf ivCP.AxisType = [lib].rhino.net.eAxisType.OpticalAxis Then

        '### Optical, 2022-02


        '### Define OrientAxis: XAxis

        If Not [lib].rhino.net.lib_BottomCurve.OpticalAxis(iBottomCurve_PROJECT, iOrientAxis, ivToleranceMillimeters, ivAngleToleranceDegrees) Then
          Throw New Exception("1aa6329c-d6a4-4a9b-b827-360e757cd366; lib_BottomCurve.OpticalAxis = False")
        End If

      ElseIf ivCP.AxisType = [lib].rhino.net.eAxisType.MachineMiddle Then

        '### MachineMiddle, 2021-10


        '### Define XAxis

        If Not [lib].rhino.net.lib_BottomCurve.MachineMiddle(iBottomCurve_PROJECT, iOrientAxis, ivToleranceMillimeters, ivAngleToleranceDegrees) Then
          Throw New Exception("990d3b3b-aed5-423d-a337-6b0d42c6a8a2; lib_BottomCurve.MachineMiddle = False")
        End If

      End If


      Dim iCurve_Rotate As Rhino.Geometry.Transform
      ' Turns the axis direction onto +X about the origin. For example, a direction of (0,1,0)
      ' gives a 90° turn about -Z, that is -90° about Z.
      iCurve_Rotate = Rhino.Geometry.Transform.Rotation(iOrientAxis.Direction, Rhino.Geometry.Vector3d.XAxis, Rhino.Geometry.Point3d.Origin)

      ' The same transform goes to the curve, its projection, the axis and CPS_XY, keeping all
      ' four in one frame.
      If Not iBottomCurve.Transform(iCurve_Rotate) Then
        Throw New Exception("39c41538-53a9-4a46-b55e-fcfa3ac9528d; Curve.Transform = False")
      End If
      If Not iBottomCurve_PROJECT.Transform(iCurve_Rotate) Then
        Throw New Exception("bfc869d4-7007-44df-9d37-cf5102eefc5a; Curve.Transform = False")
      End If
      If Not iOrientAxis.Transform(iCurve_Rotate) Then
        Throw New Exception("0d0e8887-e005-4350-931c-f270f855efd2; Line.Transform = False")
      End If
      If Not CPS_XY.Transform(iCurve_Rotate) Then
        Throw New Exception("26aaa454-6f9d-4628-a161-e7f17b1d8edd; Plane.Transform = False")
      End If


      '###############################################################################################################################################################
      '### CPS
      '### TiltOrient?

      Dim iBoundingBox As Rhino.Geometry.BoundingBox

      ' After alignment, a Z extent above tolerance means the curve still rises off the plane, so
      ' a tilt correction follows.
      iBoundingBox = iBottomCurve.GetBoundingBox(True)
      If iBoundingBox.[Max].[Z] - iBoundingBox.Min.Z > ivToleranceMillimeters Then

        ' The tilt plane is fitted to the 3D curve and then mapped onto world XY.
        Dim iPlaneTiltOrient As Plane = [lib].rhino.net.lib_BottomCurve.TiltOrient(iBottomCurve, ivToleranceMillimeters)
        If Not iPlaneTiltOrient.IsValid Then
          Throw New Exception("d566a95a-1d07-4951-93a1-98ed83597aaa; lib_BottomCurve.TiltOrient = False")
        End If

        Dim iPlaneTiltOrientToWCS As Rhino.Geometry.Transform = Rhino.Geometry.Transform.PlaneToPlane(iPlaneTiltOrient, Rhino.Geometry.Plane.WorldXY)

        If Not iBottomCurve.Transform(iPlaneTiltOrientToWCS) Then
          Throw New Exception("e8e350b9-7467-4841-91f5-28c3b31a81cb; Curve.Transform = False")
        End If
        If Not iOrientAxis.Transform(iPlaneTiltOrientToWCS) Then
          Throw New Exception("60e4c4d5-6c05-45a7-aa9f-c70d26c397e2; Line.Transform = False")
        End If
        If Not CPS_XY.Transform(iPlaneTiltOrientToWCS) Then
          Throw New Exception("b824e8b4-525e-4dd6-832e-cfe9e0fbaaf2; Plane.Transform = False")
        End If

        ' The projection is rebuilt from the tilted curve, not transformed, because the old copy
        ' has already lost its heights. The axis and rotation are then derived again exactly as in
        ' the first pass.
        iBottomCurve_PROJECT = iBottomCurve.DuplicateCurve()
        iBottomCurve_PlanarProjection = Rhino.Geometry.Transform.PlanarProjection(Rhino.Geometry.Plane.WorldXY)
        If Not iBottomCurve_PROJECT.Transform(iBottomCurve_PlanarProjection) Then
          Throw New Exception("8be0b127-c8e2-4198-b122-942585913443; Curve.Transform = False")
        End If

        If ivCP.AxisType = [lib].rhino.net.eAxisType.HeelAxis Then

          '### Define OrientAxis: XAxis

          If Not [lib].rhino.net.lib_BottomCurve.HeelAxis(iBottomCurve_PROJECT, iOrientAxis, ivToleranceMillimeters, ivAngleToleranceDegrees) Then
            Throw New Exception("c9b5a223-f20e-4fa8-b305-f85b07c91c02; lib_BottomCurve.HeelAxis = False")
          End If

        ElseIf ivCP.AxisType = [lib].rhino.net.eAxisType.OpticalAxis Then

          '### Define OrientAxis: XAxis

          If Not [lib].rhino.net.lib_BottomCurve.OpticalAxis(iBottomCurve_PROJECT, iOrientAxis, ivToleranceMillimeters, ivAngleToleranceDegrees) Then
            Throw New Exception("02336eae-f412-4e81-8e65-691f416957b7; lib_BottomCurve.OpticalAxis = False")
          End If
        ElseIf ivCP.AxisType = [lib].rhino.net.eAxisType.MachineMiddle Then


          '### Define OrientAxis: XAxis

          If Not [lib].rhino.net.lib_BottomCurve.MachineMiddle(iBottomCurve_PROJECT, iOrientAxis, ivToleranceMillimeters, ivAngleToleranceDegrees) Then
            Throw New Exception("7fe51208-f04c-4f99-96bf-20952e9daa38; lib_BottomCurve.MachineMiddle = False")
          End If

        End If
        iCurve_Rotate = Rhino.Geometry.Transform.Rotation(iOrientAxis.Direction, Rhino.Geometry.Vector3d.XAxis, Rhino.Geometry.Point3d.Origin)
        If Not iBottomCurve.Transform(iCurve_Rotate) Then
          Throw New Exception("e565d1ef-84f7-468c-9145-175698c2d3ab; Curve.Transform = False")
        End If
        If Not iBottomCurve_PROJECT.Transform(iCurve_Rotate) Then
          Throw New Exception("b55a1808-d5dc-4942-a3b1-7e0519eb9eb0; Curve.Transform = False")
        End If
        If Not iOrientAxis.Transform(iCurve_Rotate) Then
          Throw New Exception("eced0b2e-4230-40d7-81c6-f92934a63a2c; Line.Transform = False")
        End If
        If Not CPS_XY.Transform(iCurve_Rotate) Then
          Throw New Exception("ee621225-2d75-43bc-82a2-d70d1116936f; Plane.Transform = False")
        End If
      End If


      '###############################################################################################################################################################

      iBoundingBox = iBottomCurve.GetBoundingBox(True)
      ' Centres the box in X and Y and puts its top at Z zero. For example, an X range of 10 to 30
      ' gives -(30 - (30 - 10) / 2) = -20, moving the centre 20 to 0. A Max.Z of 5 gives -5, so
      ' the highest point lands at Z 0 and the curve lies below it.
      Dim iOrign As New Rhino.Geometry.Point3d With {
        .X = -(iBoundingBox.[Max].X - ((iBoundingBox.[Max].X - iBoundingBox.Min.X) / 2)),
        .Y = -(iBoundingBox.[Max].Y - ((iBoundingBox.[Max].Y - iBoundingBox.Min.Y) / 2)),
        .Z = -iBoundingBox.[Max].Z
      }
      Dim iTransform_ToOrigin As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Translation(iOrign.X, iOrign.Y, iOrign.Z)

      If Not iBottomCurve.Transform(iTransform_ToOrigin) Then
        Throw New Exception("04d947ff-749f-4213-a95b-d0e6987993f3; Curve.Transform = False")
      End If
      If Not iBottomCurve_PROJECT.Transform(iTransform_ToOrigin) Then
        Throw New Exception("4d8c4fdc-87cf-48e6-8cf6-d65ad74d062c; Curve.Transform = False")
      End If
      If Not iOrientAxis.Transform(iTransform_ToOrigin) Then
        Throw New Exception("5d471826-96fe-4fb6-82ce-34728d38556b; Line.Transform = False")
      End If
      If Not CPS_XY.Transform(iTransform_ToOrigin) Then
        Throw New Exception("ff530450-cfcb-451c-a54d-985447ea8b74; Plane.Transform = False")
      End If


      ' The Y option adds a quarter turn counterclockwise about Z, carrying the axis from +X to
      ' +Y.
      If ivCP.OrientAxis = drabeTia.obj_OrientByBottom.eOrientAxis.Y Then
        Dim iTransform As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Rotation(RhinoMath.ToRadians(90), Rhino.Geometry.Vector3d.ZAxis, Rhino.Geometry.Point3d.Origin)
        If Not iBottomCurve.Transform(iTransform) Then
          Throw New Exception("48d2afb5-126d-40f2-9675-fd16685e0791; Curve.Transform = False")
        End If
        If Not iBottomCurve_PROJECT.Transform(iTransform) Then
          Throw New Exception("dcda7570-ec3a-405f-90e5-96e31a2ff23e; Curve.Transform = False")
        End If
        If Not iOrientAxis.Transform(iTransform) Then
          Throw New Exception("e372ca60-38d2-4c22-a3b7-eae8d0abbaa6; Line.Transform = False")
        End If
        If Not CPS_XY.Transform(iTransform) Then
          Throw New Exception("8ade08ad-3925-4f98-bab3-426ede705dd7; Plane.Transform = False")
        End If
      End If

      ' CPS_XY now holds world XY moved by every step, so this transform repeats those steps on
      ' the document objects.
      Dim iCPStoWCS_Transform As Rhino.Geometry.Transform = Rhino.Geometry.Transform.PlaneToPlane(Rhino.Geometry.Plane.WorldXY, CPS_XY)

      ' Transform with True replaces the object with a transformed one under a new id, so the
      ' object is looked up again by that id.
      iGUID = RhinoDoc.ActiveDoc.Objects.Transform(iRhinoObject, iCPStoWCS_Transform, True)
      iRhinoObject = RhinoDoc.ActiveDoc.Objects.Find(iGUID)

      If ivCP.ObjsToOrient.Count > 0 Then
        For i = 0 To ivCP.ObjsToOrient.Count - 1

          ' Each companion id is replaced by the id of its transformed replacement.
          iGUID = RhinoDoc.ActiveDoc.Objects.Transform(ivCP.ObjsToOrient(i), iCPStoWCS_Transform, True)
          ivCP.ObjsToOrient(i) = iGUID

        Next
      End If

      ' The axis line takes a copy of the moved bottom object's attributes.
      iAttributes = iRhinoObject.Attributes.Duplicate

      ' The axis is already in the final frame, so the line lands on the moved curve.
      iGUID = RhinoDoc.ActiveDoc.Objects.AddLine(iOrientAxis, iAttributes)

      OrientByBottom = Rhino.Commands.Result.Success

    Catch ex As Exception
      iovErrorDescription = ex.Message
      OrientByBottom = Rhino.Commands.Result.Failure
    End Try

  End Function

End Module
End Namespace
