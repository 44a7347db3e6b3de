' Unrolls a closed bottom curve, and any chosen objects, along a side-view profile curve.
' cmd_BottomUnroll checks the license, loads the saved parameters and gathers the picks, from the
' command line when scripted or through the dialog loop in dialog_BottomUnroll. It then validates
' the picks, saves them and calls BottomUnroll. BottomUnroll lays the profile flat, extrudes it
' into a surface and builds a flat strip as long as the profile. It morphs copies of the bottom
' and the objects from the first surface onto the strip and adds them to the document. Lower-level
' failures come back as description strings, which the command rethrows with a GUID tag, logs and
' reports.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Morphs

Imports drabeTia.Declares

Namespace drabeTia
Module go_BottomUnroll
  ''' <summary>
  ''' rc starts as Failure, so any exception caught below ends the command with Failure; each GoTo
  ''' Quit sets rc to the pick or unroll result first.
  ''' </summary>
  Friend Function cmd_BottomUnroll(ByVal mode As RunMode) As Result

    Dim rc As Result = Result.Failure
    ' The message is built before the Try so the Catch block can print it.
    Dim msg_0 As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")

    Try

      'Deselect all objects and reset the display
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()

      'Log the current event indicating command initialization
      MyPlugin.LogEvent(Nothing, "cmd_BottomUnroll")

      'Update the plugin's license state
      RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Retrieving license. Please wait..."))
      ' The prompt is shown only while the license state updates and is cleared right after.
      MyPlugin.License.UpdateState()
      RhinoApp.SetCommandPrompt("")
      If MyPlugin.ShowAbout Then go_About.dialog_About(False)
      'Halt if the license is still invalid
      If MyPlugin.License.ValidationState <> obj_License.eValidationState.Valid Then Return Result.Failure

      'Deserialize saved parameters for 'go_BottomUnroll'
      Dim ldParameters As obj_BottomUnroll = Nothing
      ' If the stored XML cannot be parsed, a new default parameter object built with True is used
      ' instead.
      If Not obj_BottomUnroll.ParseXML(My.Settings.obj_BottomUnroll, ldParameters) Then
        ldParameters = New obj_BottomUnroll(True)
      End If
      'Reset the selections to defaults
      ldParameters.Bottom = obj_BottomUnroll.DefaultProperties.Bottom
      ldParameters.SideView = obj_BottomUnroll.DefaultProperties.SideView
      ldParameters.SideViewDir = obj_BottomUnroll.DefaultProperties.SideViewDir
      ldParameters.ObjsToMorph = obj_BottomUnroll.DefaultProperties.ObjsToMorph

      Dim ldErrorDesc As String
      Dim ldResult As Result

      'Display the appropriate interface for parameter input based on the run mode
      If mode = RunMode.Scripted Then
        ' Command-line options are read first, and only the picks still left empty afterwards are
        ' asked for.
        ldParameters.CommandLineOptions()
        If ldParameters.Bottom = Guid.Empty Then
          ldErrorDesc = Nothing
          ldResult = ldParameters.Bottom_Select(RunMode.Scripted, ldErrorDesc)
          Select Case ldResult
            Case Result.Success
              'Do nothing
            Case Else
              ' A failed pick that carries a description becomes an exception and ends with
              ' Failure. Without a description, for example on a cancel, the pick result itself
              ' becomes the command result.
              If Not String.IsNullOrWhiteSpace(ldErrorDesc) Then Throw New Exception("9437d124-20a2-4a44-be77-cf1ea703c0e9; Bottom_Select: " & ldErrorDesc)
              rc = ldResult : GoTo Quit
          End Select
        End If
        If ldParameters.SideView = Guid.Empty Then
          ldErrorDesc = Nothing
          ldResult = ldParameters.SideView_Select(RunMode.Scripted, ldErrorDesc)
          Select Case ldResult
            Case Result.Success
              'Do nothing
            Case Else
              If Not String.IsNullOrWhiteSpace(ldErrorDesc) Then Throw New Exception("40eb6dca-f162-4d53-b79d-3cb6f84f21dd; SideView_Select: " & ldErrorDesc)
              rc = ldResult : GoTo Quit
          End Select
        End If
        ' Unlike the bottom and side view, the object list may stay empty: Result.Nothing is
        ' accepted as well as Success.
        If ldParameters.ObjsToMorph.Count = 0 Then
          ldErrorDesc = Nothing
          ldResult = ldParameters.ObjsToMorph_Select(RunMode.Scripted, ldErrorDesc)
          Select Case ldResult
            Case Result.Success, Result.Nothing
              'Do nothing
            Case Else
              If Not String.IsNullOrWhiteSpace(ldErrorDesc) Then Throw New Exception("e13cf7f0-9f6c-422c-9288-f6ae13b5e9d3; ObjsToMorph_Select: " & ldErrorDesc)
              rc = ldResult : GoTo Quit
          End Select
        End If
      Else
        ldErrorDesc = Nothing
        ' In interactive mode the dialog gathers all three picks, and the parameters come back
        ' through the ByRef argument.
        ldResult = dialog_BottomUnroll(ldParameters, ldErrorDesc)
        Select Case ldResult
          Case Result.Success
            'Do nothing
          Case Else
            If Not String.IsNullOrWhiteSpace(ldErrorDesc) Then Throw New Exception("c852490b-c2e6-4e58-9404-52352be215f5; dialog_BottomUnroll: " & ldErrorDesc)
            rc = ldResult : GoTo Quit
        End Select
      End If

      ' Both input paths are checked the same way, so invalid picks are never saved or unrolled.
      If ldParameters Is Nothing OrElse Not ldParameters.IsValid Then Throw New Exception("8b4dc60a-fa80-4408-986e-559503221767; obj_BottomUnroll.IsValid = False")

      'Save parameters between runs
      My.Settings.obj_BottomUnroll = ldParameters.ToXML
      My.Settings.Save()

      ldErrorDesc = Nothing
      ' If this fails without a description, rc is still Failure when the code jumps to Quit.
      Select Case BottomUnroll(ldParameters, MyPlugin.ToleranceMillimeters, MyPlugin.AngleToleranceDegrees, ldErrorDesc)
        Case Result.Success
          rc = Result.Success
        Case Else
          If Not String.IsNullOrWhiteSpace(ldErrorDesc) Then Throw New Exception("3dab30d6-064a-4360-8017-f671739e8b31; go_BottomUnroll: " & ldErrorDesc)
          GoTo Quit
      End Select

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "cmd_BottomUnroll")
      RhinoApp.WriteLine(msg_0)
    End Try

' Both the normal path and every GoTo land here, so the result is always logged and the views
' redrawn.
Quit:

    MyPlugin.LogEvent(rc.ToString, "cmd_BottomUnroll")
    RhinoDoc.ActiveDoc.Views.Redraw()
    Return rc
  End Function

  ''' <summary>
  ''' Shows the dialog again and again. Each pick button closes it, runs the pick in the viewport,
  ''' then reopens the same dialog instance. OK copies the dialog's parameters into iovBottomUnroll,
  ''' and any other close flag cancels.
  ''' </summary>
  Friend Function dialog_BottomUnroll( _
      ByRef iovBottomUnroll As obj_BottomUnroll, _
      ByRef iovErrorDescription As String) _
      As Result

    dialog_BottomUnroll = Result.Nothing
    iovErrorDescription = Nothing

    Dim ldDialog As wf_BottomUnroll = Nothing

    Try

      If iovBottomUnroll Is Nothing Then Throw New ArgumentException("iovBottomUnroll = Nothing")

      'Deselect all objects and reset the display
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()

      ldDialog = New wf_BottomUnroll(iovBottomUnroll)

      Do

        ' The picks change ldDialog.BottomUnroll in place, so the reopened dialog shows the
        ' updated selection.
        ldDialog.ShowDialog()

        'Deselect all objects and reset the display
        RhinoDoc.ActiveDoc.Objects.UnselectAll()
        RhinoDoc.ActiveDoc.Views.Redraw()

        Select Case ldDialog.OutputFlag
          Case DialogResult.OK.ToString
            ' A copy is taken because the dialog and its object are disposed in Finally.
            iovBottomUnroll = New obj_BottomUnroll(ldDialog.BottomUnroll)
            Return Result.Success
          Case "Bottom_Select"
            'Bottom_Select is modeless so that the user can manipulate the model view without having to close the dialog.
            ldDialog.BottomUnroll.Bottom_Select(RunMode.Interactive, iovErrorDescription)
          Case "SideView_Select"
            'SideView_Select is modeless so that the user can manipulate the model view without having to close the dialog.
            ldDialog.BottomUnroll.SideView_Select(RunMode.Interactive, iovErrorDescription)
          Case "ObjsToMorph_Select"
            'ObjsToMorph_Select is modeless so that the user can manipulate the model view without having to close the dialog.
            ldDialog.BottomUnroll.ObjsToMorph_Select(RunMode.Interactive, iovErrorDescription)
          Case Else
            ' A pick error left in the description is not raised on a cancel.
            iovErrorDescription = Nothing
            Return Result.Cancel
        End Select

      Loop While True

    Catch ex As Exception
      iovErrorDescription = ex.Message
      Return Result.Failure
    Finally
      ' Finally runs on every Return inside the loop, so the dialog is disposed and display,
      ' selection and focus are reset on each exit.
      If ldDialog IsNot Nothing Then ldDialog.Dispose()
      MyPlugin.Display.Clear()
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()
      RhinoApp.SetFocusToMainWindow()
    End Try

  End Function

  ''' <summary>
  ''' Builds a space morph from the straightened profile surface to a flat strip of equal length,
  ''' then applies it to copies of the bottom curve and the chosen objects.
  ''' </summary>
  Friend Function BottomUnroll(ByVal ivCP As obj_BottomUnroll, _
                     ByVal ivToleranceMillimeters As Double, _
                     ByVal ivAngleToleranceDegrees As Double, _
                     ByRef iovErrorDescription As String) _
                     As Result

    BottomUnroll = Result.Nothing
    iovErrorDescription = Nothing

    Dim arX As Double                 'Angle tolerance in radians
    Dim ldAttr As ObjectAttributes    'Object color
    Dim ldBB1 As BoundingBox          'BoundingBox
    Dim ldBB2 As BoundingBox          'BoundingBox
    Dim ldBottom As Curve
    Dim ldBottomDup As Curve
    Dim ldSideView As Curve
    Dim ldCrv As Curve
    Dim ldCrvs As Curve()
    Dim ldDir1 As Vector3d
    Dim ldFootDir As eFootDirection
    Dim ldMorph As SporphSpaceMorph = Nothing
    Dim ldObject As RhinoObject       'Rhino object
    Dim ldPla As Plane
    Dim ldPlaClean As Plane
    Dim ldPt1 As Point3d
    Dim ldPt2 As Point3d
    Dim ldShpPnl As Line
    Dim ldSrf1 As Surface
    Dim ldSrf2 As Surface
    Dim ldXform As Transform
    Dim morphedObj As GeometryBase
    Dim morphedObjs As List(Of Rhino.Geometry.GeometryBase)

    Try

      If ivCP Is Nothing Then Throw New ArgumentException("ivCP = Nothing")

      ' The angle tolerance in radians is used by the curve splits below.
      arX = RhinoMath.ToRadians(ivAngleToleranceDegrees)
      ldAttr = New ObjectAttributes()
      ldAttr.ColorSource = ObjectColorSource.ColorFromObject
      ldAttr.ObjectColor = Color.Red

      'Get the Bottom
      ldObject = RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Bottom)
      If ldObject Is Nothing Then Throw New Exception("876ebf24-3cb9-4e87-8413-5a85daa1f9af; ObjectTable.FindId = Nothing")
      ldBottom = lib_Cast.Curve(ldObject)

      'Reverse ldBottom if necessary
      If ldBottom.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
        If Not ldBottom.Reverse Then Throw New Exception("e020bb30-4a31-4576-9799-703073b3613d; Curve.Reverse = False")
      End If

      'Get the SideView
      ldObject = RhinoDoc.ActiveDoc.Objects.FindId(ivCP.SideView)
      If ldObject Is Nothing Then Throw New Exception("2d114db0-5dff-4dcb-80e7-e4198e5a62e7; ObjectTable.FindId = Nothing")
      ldSideView = lib_Cast.Curve(ldObject)

      ldAttr.ObjectColor = Color.Azure

      'Project SideView onto the plane of the side view direction
      ldXform = Transform.PlanarProjection(New Plane(ldSideView.PointAtStart, ivCP.SideViewDir))
      If Not ldSideView.Transform(ldXform) Then Throw New Exception("1d411553-2649-4e9b-89b9-b94a391b6037; Curve.Transform = False")

      ldAttr.ObjectColor = Color.Tomato

      'Straighten SideView
      ldDir1 = New Line(ldSideView.PointAtStart, ldSideView.PointAtEnd).Direction
      ' X runs along the profile's chord and Y along SideViewDir. After mapping to WorldXY the
      ' chord lies on the X axis and the flattened profile in the XZ plane. ldPlaClean takes every
      ' transform applied here, so mapping it back to WorldXY later undoes them all.
      ldPla = New Plane(ldSideView.PointAtStart, ldDir1, ivCP.SideViewDir)
      ldPlaClean = New Plane(Plane.WorldXY)
      ldXform = Transform.PlaneToPlane(ldPla, Plane.WorldXY)
      ' Only a copy is moved; ldBottom stays in place in world space for the morph.
      ldBottomDup = ldBottom.DuplicateCurve
      If Not ldBottomDup.Transform(ldXform) Then Throw New Exception("5664b726-ca09-4c46-bcbd-cd912aa1b9c9; Curve.Transform = False")
      If Not ldSideView.Transform(ldXform) Then Throw New Exception("cd4894fe-7327-461d-8e11-4b2d6e9d150b; Curve.Transform = False")
      If Not ldPlaClean.Transform(ldXform) Then Throw New Exception("f79214a4-b93f-489f-8957-3311cc4cd2d5; Curve.Transform = False")

      ldAttr.ObjectColor = Color.OrangeRed

      'Determine the footdirection so that this can be reconstructed later (default is eFootdirection.Top).
      ldFootDir = lib_BottomCurve.Direction(ldBottomDup, ivToleranceMillimeters)
      If ldFootDir = eFootDirection.Null Then Throw New Exception("932bf97f-f6ba-4746-9e0d-3aec4a4460ac; lib_BottomCurve.Direction = False")

      'Reorient Bottom and SideView to 'Top'.
      If ldFootDir = eFootDirection.Top Then
        'Do nothing
        ldXform = Transform.Rotation(0.0#, Point3d.Origin)
      ElseIf ldFootDir = eFootDirection.Bottom Then
        ldXform = Transform.Rotation(Math.PI, Point3d.Origin)
      ElseIf ldFootDir = eFootDirection.Left Then
        ldXform = Transform.Rotation(-(Math.PI / 2), Point3d.Origin)
      ElseIf ldFootDir = eFootDirection.Right Then
        ldXform = Transform.Rotation(Math.PI / 2, Point3d.Origin)
      End If
      If Not ldBottomDup.Transform(ldXform) Then Throw New Exception("37d396df-9990-40ec-90ca-9458ccebd51c; Curve.Transform = False")
      If Not ldSideView.Transform(ldXform) Then Throw New Exception("7aa6392f-5050-4010-a99b-ada83c514305; Curve.Transform = False")
      If Not ldPlaClean.Transform(ldXform) Then Throw New Exception("973e4518-645f-468f-b395-d8c883396e9d; Curve.Transform = False")

      ldAttr.ObjectColor = Color.Peru

      'Translate ldSideView
      ldBB1 = ldBottomDup.GetBoundingBox(True)
      ldBB2 = ldSideView.GetBoundingBox(True)
      ' The profile must cover the bottom's full X range, or the two end cuts below cannot both
      ' hit it.
      If ldBB2.Min.X > ldBB1.Min.X Or ldBB1.Max.X > ldBB2.Max.X Then Throw New Exception("d3eb3ef3-ef2f-43f8-8a04-1dca4a504d2c; Curve.GetBoundingBox = False")
      ' The flattened profile lies at Y = 0, so this moves it to the bottom's minimum Y edge.
      ldXform = Transform.Translation(0.0#, ldBB1.Min.Y, 0.0#)
      If Not ldSideView.Transform(ldXform) Then Throw New Exception("1db66535-2295-4ce2-9b99-8b170bdd0cd0; Curve.Transform = False")
      ldBB2 = ldSideView.GetBoundingBox(True)
      ' The profile is made to run in +X. The piece after the first cut is then index 1, right of
      ' minX, and the piece after the second cut is index 0, left of maxX.
      If ldSideView.PointAtStart.X > ldSideView.PointAtEnd.X Then If Not ldSideView.Reverse Then Throw New Exception("369441ac-953f-4eb8-aa49-79d4844dc631; Curve.Transform = False")
      'Split ldSideView at its intersections with minX and maxX
      ldPt1 = New Point3d(ldBB1.Min.X, ldBB1.Min.Y - ivToleranceMillimeters * 2, ldBB2.Min.Z - ivToleranceMillimeters * 2)
      ldPt2 = New Point3d(ldPt1.X, ldBB1.Max.Y + ivToleranceMillimeters * 2, ldPt1.Z)
      ldShpPnl = New Line(ldPt1, ldPt2)
      ldDir1 = New Vector3d(0, 0, ldBB2.Max.Z - ldBB2.Min.Z + ivToleranceMillimeters * 4)
      ldSrf1 = Surface.CreateExtrusion(ldShpPnl.ToNurbsCurve(), ldDir1)
      ldCrvs = ldSideView.Split(ldSrf1, ivToleranceMillimeters, arX)
      ' Exactly two pieces are required, so the profile must cross this plane once.
      If ldCrvs Is Nothing OrElse ldCrvs.Length <> 2 Then Throw New Exception("2b97239b-59e9-47b5-aeb5-c355865c4d9e; Curve.Split = Nothing")
      ldSideView = ldCrvs(1).DuplicateCurve

      ldPt1 = New Point3d(ldBB1.Max.X, ldBB1.Min.Y - ivToleranceMillimeters * 2, ldBB2.Min.Z - ivToleranceMillimeters * 2)
      ldPt2 = New Point3d(ldPt1.X, ldBB1.Max.Y + ivToleranceMillimeters * 2, ldPt1.Z)
      ldShpPnl = New Line(ldPt1, ldPt2)
      ldDir1 = New Vector3d(0, 0, ldBB2.Max.Z - ldBB2.Min.Z + ivToleranceMillimeters * 4)
      ldSrf1 = Surface.CreateExtrusion(ldShpPnl.ToNurbsCurve(), ldDir1)
      'Split ldSideView at its intersections with maxX
      ldCrvs = ldSideView.Split(ldSrf1, ivToleranceMillimeters, arX)
      If ldCrvs Is Nothing OrElse ldCrvs.Length <> 2 Then Throw New Exception("22123c8e-2896-4953-b90e-2ed222f1e419; Curve.Split = Nothing")
      ldSideView = ldCrvs(0).DuplicateCurve

      'Rebuild ldSideView with ivCP.ControlPoints CPs
      ldCrv = ldSideView.Rebuild(ivCP.ControlPoints, 3, True)
      ldDir1 = New Vector3d(0, ldBB1.Max.Y - ldBB1.Min.Y, 0)
      ldSrf1 = Surface.CreateExtrusion(ldCrv, ldDir1)
      ldSrf1 = ldSrf1.Rebuild(3, 3, 5, ivCP.ControlPoints)

      'Create ldSrf2
      ldPt1 = New Point3d(ldBB1.Min.X, ldBB1.Min.Y, 0)
      ' The flat target strip at Z = 0 starts at the bottom's minX and is as long as the trimmed
      ' profile, so arc length along the profile becomes straight length. A profile 120 long over
      ' X 0 to 100 maps onto a strip from X 0 to 120.
      ldPt2 = New Point3d(ldBB1.Min.X + ldSideView.GetLength, ldBB1.Min.Y, 0)
      ldShpPnl = New Line(ldPt1, ldPt2)
      ldCrv = ldShpPnl.ToNurbsCurve
      ldCrv = ldCrv.Rebuild(ivCP.ControlPoints, 3, True)
      ldSrf2 = Surface.CreateExtrusion(ldCrv, ldDir1)
      ldSrf2 = ldSrf2.Rebuild(3, 3, 5, ivCP.ControlPoints)
      'ldSrf2 is in a horizontal plane at this point.
      'Rotate ldSrf2 back to original orientation.
      ldXform = Transform.PlaneToPlane(ldPlaClean, Plane.WorldXY)
      If Not ldSrf2.Transform(ldXform) Then Throw New Exception("f059430c-df69-4129-892a-a55d37be4c1e; Curve.Transform = False")
      If Not ldSrf1.Transform(ldXform) Then Throw New Exception("b773ca89-4a41-455c-ad76-e6b8ec8c7e54; Curve.Transform = False")

      ldAttr.ObjectColor = Color.SkyBlue

      'Initialize ldMorph
      ldMorph = New SporphSpaceMorph(ldSrf1, ldSrf2)
      ' The morph is not limited to moving existing control points.
      ldMorph.PreserveStructure = False

      'Morph ldBottom
      morphedObj = ldBottom.Duplicate()
      ldMorph.Morph(morphedObj)
      Dim ldBottomMorphed As Curve
      ldBottomMorphed = TryCast(morphedObj, Curve)

      'Morph objects to be morphed
      'http://developer.rhino3d.com/api/RhinoCommon/html/M_Rhino_Geometry_Morphs_SpaceMorph_Morph_1.htm
      'http://developer.rhino3d.com/api/RhinoCommon/html/M_Rhino_Geometry_Morphs_SpaceMorph_Morph_2.htm
      morphedObjs = New List(Of GeometryBase)
      If ivCP.ObjsToMorph IsNot Nothing AndAlso ivCP.ObjsToMorph.Count > 0 Then
        ' The morphed copies are collected in the same order as the ids, so index i matches
        ' ObjsToMorph(i) when they are added below.
        For i As Integer = 0 To ivCP.ObjsToMorph.Count - 1
          ldObject = RhinoDoc.ActiveDoc.Objects.FindId(ivCP.ObjsToMorph(i))
          If ldObject Is Nothing Then Throw New Exception("8a9b9602-3490-481f-bc6f-e14e9db77742; ObjectTable.FindId = Nothing")
          'Morph ldObject.Geometry
          morphedObj = ldObject.Geometry.Duplicate
          ldMorph.Morph(morphedObj)
          morphedObjs.Add(morphedObj)
        Next
      End If

      ldMorph.Dispose()

      'Add ldBottomMorphed
      ldAttr = RhinoDoc.ActiveDoc.Objects.Find(ivCP.Bottom).Attributes
      RhinoDoc.ActiveDoc.Objects.AddCurve(ldBottomMorphed, ldAttr)

      If ivCP.ObjsToMorph.Count > 0 Then
        For i As Integer = 0 To ivCP.ObjsToMorph.Count - 1
          'Add morphedObjs(i)
          ldAttr = RhinoDoc.ActiveDoc.Objects.Find(ivCP.ObjsToMorph(i)).Attributes
          RhinoDoc.ActiveDoc.Objects.Add(morphedObjs(i), ldAttr)
        Next
      End If

      Return Result.Success

    Catch ex As Exception
      ' Any exception becomes a description and Failure, which the command turns back into a
      ' tagged exception.
      iovErrorDescription = ex.Message
      Return Result.Failure
    Finally
      If ldMorph IsNot Nothing Then ldMorph.Dispose()
    End Try

  End Function

End Module
End Namespace
