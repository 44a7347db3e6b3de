' Runs the project-morph command: it checks the license, loads the last saved settings from XML
' and collects destination, origin and object IDs, by command line in scripted mode or through a
' modal dialog otherwise. It then bends the chosen objects so that what sat on the origin surfaces
' follows the destination surfaces. MorphObjects builds a hidden cage around the origins and
' objects and moves each cage grip from the origin geometry to the destination geometry. Grips
' with no hit borrow a nearby grip's move, and the grips are committed inside one undo record. The
' module fields hold the cage and the open undo record, so RestoreCommand and the exit path can
' clean up after Esc or an error.
Imports System.ComponentModel
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports System.Text.RegularExpressions
Imports Rhino.Geometry.Intersect
Imports Rhino.Geometry
Imports [lib].net
Imports [lib].rhino.net
Imports drabeTia


Namespace drabeTia
Module go_ProjectMorph

#Region "[VARIABLES]"

  ''' <summary>
  ''' The temporary cage object built by MorphObjects. RestoreCommand deletes it when it is not
  ''' Nothing.
  ''' </summary>
  Private _RhMorphControl As RhinoObject
  ''' <summary>
  ''' Serial number of the undo record MorphObjects has open. Zero means none is open, so the exit
  ''' path knows whether to end it.
  ''' </summary>
  Private _UndoId As UInteger

#End Region

#Region "[COMMANDS]"

  ''' <summary>
  ''' Returns Success only when the license is valid, every selection succeeded and the morph
  ''' finished. Selection cancels pass their own result through, and a failure with a message
  ''' returns Failure.
  ''' </summary>
  Friend Function cmd_ProjectMorph(ByVal mode As Rhino.Commands.RunMode) As Rhino.Commands.Result

    Dim rc_R As Rhino.Commands.Result = Result.Failure
    Dim rc_M As Rhino.Commands.Result = Result.Cancel
    ' Generic text printed on the command line for any caught exception; the exception message
    ' itself goes only to the log.
    Dim em_M As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")

    Try

      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()

      'WRITE LOG FILE
      MyPlugin.LogEvent(Nothing, NameOf(cmd_ProjectMorph))

      'INITIAL VALIDATION MESSAGE
      RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Retrieving license. Please wait..."))
      ' The license state is refreshed before the expiry dialog and the validation check below, so
      ' both read the current state.
      MyPlugin.License.UpdateState()
      RhinoApp.SetCommandPrompt("")

      'DISPLAY 'ABOUT' DIALOG IF EXPIRED
      If MyPlugin.ShowAbout() Then go_About.dialog_About(False)

      'PREVENT EXECUTION IF EXPIRED
      If MyPlugin.License.ValidationState <> [lib].net.obj_License.eValidationState.valid Then Return Result.Failure

      'GET STORED PROJECT MORPH
      Dim cp As obj_ProjectMorph = Nothing
      ' If the stored XML is missing or does not parse, a fresh instance is used instead, so cp is
      ' never Nothing past this line.
      If (Not obj_ProjectMorph.ParseXML(My.Settings.obj_ProjectMorph, cp)) Then cp = New obj_ProjectMorph(True)

      'RESET PROJECT MORPH
      cp.Destination = obj_ProjectMorph.DefaultProperties.Destination
      ' The three ID lists are reset each run, so saved settings carry options but never the
      ' objects of a previous run.
      cp.Origin = obj_ProjectMorph.DefaultProperties.Origin
      cp.ObjsToMorph = obj_ProjectMorph.DefaultProperties.ObjsToMorph

      '// command line options
      Dim em_P As String
      ' Scripted runs take options and selections from the command line; every other mode goes
      ' through the dialog.
      If (mode = Rhino.Commands.RunMode.Scripted) Then

        'ASSIGN PROPERTIES
        cp.CommandLineOptions()

        ' The list is empty unless CommandLineOptions filled it, and a selection prompt is only
        ' shown for a missing list.
        If (cp.Destination.Count = 0) Then

          'SELECT DESTINATIONS
          em_P = Nothing : rc_M = cp.Destination_Select(Rhino.Commands.RunMode.Scripted, em_P)

          'VALIDATE OPERATION
          If (rc_M <> Rhino.Commands.Result.Success) Then
            ' A non-empty message is thrown so the Catch logs it and the command returns Failure.
            ' An empty message means a plain cancel, whose result is returned as it is.
            If (Not String.IsNullOrWhiteSpace(em_P)) Then Throw New System.Exception($"119ebb21-8c32-4347-ab01-85d91099180c; Destination_Select: {em_P}")  'WRITE LOG FILE
            rc_R = rc_M
            GoTo exit_function
          End If

        End If

        If (cp.Origin.Count = 0) Then

          'SELECT ORIGINS
          em_P = Nothing : rc_M = cp.Origin_Select(Rhino.Commands.RunMode.Scripted, em_P)

          'VALIDATE OPERATION
          If (rc_M <> Rhino.Commands.Result.Success) Then
            ' Same rule as for destinations: a message becomes a logged Failure, otherwise the
            ' selection result is returned.
            If (Not String.IsNullOrWhiteSpace(em_P)) Then Throw New System.Exception($"02b100b1-ddd5-4858-93d8-3bcd908467e6; Origin_Select: {em_P}")  'WRITE LOG FILE
            rc_R = rc_M
            GoTo exit_function
          End If

        End If

        If (cp.ObjsToMorph.Count = 0) Then

          'SELECT OBJECTS TO MORPH
          em_P = Nothing : rc_M = cp.ObjsToMorph_Select(Rhino.Commands.RunMode.Scripted, em_P)

          'VALIDATE OPERATION
          If (rc_M <> Rhino.Commands.Result.Success) Then
            ' Same rule as for destinations, applied to the objects to morph.
            If (Not String.IsNullOrWhiteSpace(em_P)) Then Throw New System.Exception($"47c069c5-5c6b-4ba9-a2a4-2a14a8110405; ObjsToMorph_Select: {em_P}")  'WRITE LOG FILE
            rc_R = rc_M
            GoTo exit_function
          End If

        End If

      Else

        'SHOW DIALOG
        em_P = Nothing : rc_M = go_ProjectMorph.dialog_ProjectMorph(cp, em_P)

        'VALIDATE OPERATION
        If (rc_M <> Rhino.Commands.Result.Success) Then
          ' Closing or cancelling the dialog gives Cancel with no message, so it returns quietly
          ' rather than logging an error.
          If (Not String.IsNullOrWhiteSpace(em_P)) Then Throw New System.Exception($"5697ea17-5404-4b2b-9e0e-a2e77b6d57c2; dialog_ProjectMorph: {em_P}")  'WRITE LOG FILE
          rc_R = rc_M
          GoTo exit_function
        End If

      End If

      '// morph
      If ((cp Is Nothing) OrElse (Not cp.IsValid)) Then Throw New System.Exception("eb839fa5-1a63-4420-8516-c20816d7cf17; obj_ProjectMorph.IsValid = False")  'WRITE LOG FILE

      'SAVE SETTINGS
      My.Settings.obj_ProjectMorph = cp.ToXML(MyPlugin.ToleranceMillimetersResolution)
      ' Settings are saved before morphing, so the chosen options persist even when the morph
      ' fails or is stopped with Esc.
      My.Settings.Save()

      'MORPH
      em_P = Nothing : rc_M = go_ProjectMorph.MorphObjects(cp, MyPlugin.ToleranceMillimeters, em_P)

      'VALIDATE OPERATION
      If (rc_M <> Rhino.Commands.Result.Success) Then
        ' Here rc_R is left as Failure even without a message, for example after Esc, where
        ' MorphObjects returns Result.Nothing.
        If (Not String.IsNullOrWhiteSpace(em_P)) Then Throw New System.Exception($"0f8a0f34-ac33-4fe3-9395-1f2d4fc2c11c; go_ProjectMorph: {em_P}")  'WRITE LOG FILE
        GoTo exit_function
      End If

      'SUCCESS
      rc_R = Result.Success

    Catch ex As System.Exception
      ' The detailed message is logged while the user only sees the generic em_M text.
      MyPlugin.LogEvent(ex.Message, NameOf(cmd_ProjectMorph))
      RhinoApp.WriteLine(em_M)
    End Try
' Reached by the GoTo jumps and after the Try block ends, so the final result is logged and the
' views redrawn on every path.
exit_function:

    MyPlugin.LogEvent(rc_R.ToString, NameOf(cmd_ProjectMorph))
    RhinoDoc.ActiveDoc.Views.Redraw()
    Return rc_R

  End Function

#End Region

#Region "[FUNCTIONS]"

  ''' <summary>
  ''' Reopens the same form until it is confirmed or closed. Each selection button closes it, the
  ''' matching interactive selection runs in Rhino, and the form is shown again with the updated
  ''' lists.
  ''' </summary>
  Friend Function dialog_ProjectMorph(ByRef iovProjectMorph As obj_ProjectMorph, ByRef iovErrorDescription As String) As Rhino.Commands.Result

    ' rc stays Result.Nothing only if the loop is never left through one of the branches below.
    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.Nothing : iovErrorDescription = Nothing : Dim w As wf_ProjectMorph = Nothing

    Try

      If (iovProjectMorph Is Nothing) Then Throw New System.ArgumentException("iovProjectMorph = Nothing")

      'UNSELECT OBJECTS
      RhinoDoc.ActiveDoc.Objects.UnselectAll()

      'REDRAW VIEWS
      RhinoDoc.ActiveDoc.Views.Redraw()

      'CREATE DIALOG
      w = New wf_ProjectMorph(iovProjectMorph)

      ' ShowDialog returns whenever the form closes, and OutputFlag tells why: OK, one of the
      ' selection names, or anything else.
      Do 'SHOW DIALOG
        w.ShowDialog()
        '   |
        '   |--- w.DialogResult
        '   |--- w.OutputFlag

        'UNSELECT OBJECTS
        RhinoDoc.ActiveDoc.Objects.UnselectAll()

        'REDRAW VIEWS
        RhinoDoc.ActiveDoc.Views.Redraw()

        ' OutputFlag is a string, so it is compared with the text of DialogResult.OK.
        If (w.OutputFlag = Windows.Forms.DialogResult.OK.ToString) Then

          ' A new obj_ProjectMorph is built from the form's one before the form is disposed below,
          ' and replaces the caller's instance through ByRef.
          iovProjectMorph = New obj_ProjectMorph(w.ProjectMorph)
          rc = Rhino.Commands.Result.Success
          Exit Do 'EXIT DO

        ElseIf (w.OutputFlag = "Destination_Select") Then

          'SELECT OBJECT(S)
          w.ProjectMorph.Destination_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)

        ElseIf (w.OutputFlag = "Origin_Select") Then

          'SELECT OBJECT(S)
          w.ProjectMorph.Origin_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)

        ElseIf (w.OutputFlag = "ObjsToMorph_Select") Then

          'SELECT OBJECT(S)
          w.ProjectMorph.ObjsToMorph_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)

        Else

          ' Any other flag, such as closing the window, is treated as a cancel.
          rc = Rhino.Commands.Result.Cancel
          Exit Do 'EXIT DO

        End If

      Loop

    Catch ex As System.Exception
      iovErrorDescription = ex.Message
      rc = Rhino.Commands.Result.Failure
    End Try

    ' This cleanup runs after success, cancel and failure alike: it disposes the form, clears the
    ' plugin display, deselects and returns focus to the main window.
    If (w IsNot Nothing) Then w.Dispose()
    MyPlugin.Display.Clear()
    RhinoDoc.ActiveDoc.Objects.UnselectAll()
    RhinoDoc.ActiveDoc.Views.Redraw()
    Rhino.RhinoApp.SetFocusToMainWindow()
    Return rc

  End Function

  ''' <summary>
  ''' Resolves the IDs and converts the destination and origin geometry. It then builds a cage over
  ''' the origins and objects, moves every grip, fills in grips with no hit, and commits the result
  ''' inside one undo record.
  ''' </summary>
  Friend Function MorphObjects(ByVal ivCP As obj_ProjectMorph, ByVal ivToleranceMillimeters As Double, ByRef iovErrorDescription As String) As Rhino.Commands.Result

    ' Module state is reset first, so values left by an earlier run cannot reach the cleanup at
    ' log_and_exit.
    Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.Nothing : iovErrorDescription = Nothing : _RhMorphControl = Nothing
    _UndoId = 0

    Try

      ' dt marks the last progress message, and tlr is the resolution derived from the millimetre
      ' tolerance and passed to the cage builder.
      Dim cs As Point3d = Nothing, ds As Point3d = Nothing, ctrlStep As Point3d, ptOnBreps() As Point3d = Nothing, ptOnMeshes() As Point3d = Nothing, pt As Point3d, ptList As List(Of Point3d), msh As Mesh, mshList As List(Of Mesh), srf As Surface, pl As Plane, brp As Brep, brpList As List(Of Brep), geoList As List(Of GeometryBase), a As BoundingBox, b As BoundingBox, c As BoundingBox, d As BoundingBox, xform As Transform, rhObj As RhinoObject, grpRhObjList As List(Of RhinoObject), gripsList() As GripObject, dt As DateTime = Now, mp As obj_MorphPoints, tlr As Integer = lib_Math.DoubleResolution(ivToleranceMillimeters)

      If (ivCP Is Nothing) Then Throw New System.ArgumentException("ivCP = Nothing")

      'APPEND RHINO OBJECTS
      Dim rhDestList As New List(Of RhinoObject)
      ' Every stored ID must still exist. A missing object throws before the cage is built, and
      ' the Catch turns that into Failure.
      For n As Integer = 0 To ivCP.Destination.Count - 1

        'FIND RHINO OBJECT
        rhObj = RhinoDoc.ActiveDoc.Objects.FindId((ivCP.Destination(n)))
        If (rhObj Is Nothing) Then Throw New System.Exception("8dd4a114-281c-4c4b-ab27-9595e2aa9360; ObjectTable.FindId = Nothing")  'WRITE LOG FILE

        rhDestList.Add(rhObj)

        'MAKE SURE LAYER ISN'T LOCKED
        Call lib_Layers.ForceVisibility(rhObj.Attributes.LayerIndex, False, False)
        RhinoDoc.ActiveDoc.Objects.Show(ivCP.Destination(n), True)

      Next

      Dim rhOrigList As New List(Of RhinoObject)
      For m As Integer = 0 To ivCP.Origin.Count - 1

        'FIND RHINO OBJECT
        rhObj = RhinoDoc.ActiveDoc.Objects.FindId((ivCP.Origin(m)))
        If (rhObj Is Nothing) Then Throw New System.Exception("29f906c0-99e1-45d3-9e21-af902d7a5a69; ObjectTable.FindId = Nothing")  'WRITE LOG FILE

        rhOrigList.Add(rhObj)

        'MAKE SURE LAYER ISN'T LOCKED
        Call lib_Layers.ForceVisibility(rhObj.Attributes.LayerIndex, False, False)
        RhinoDoc.ActiveDoc.Objects.Show(ivCP.Origin(m), True)

      Next

      Dim rhMorphList As New List(Of RhinoObject)
      For p As Integer = 0 To ivCP.ObjsToMorph.Count - 1

        'FIND RHINO OBJECT
        rhObj = RhinoDoc.ActiveDoc.Objects.FindId((ivCP.ObjsToMorph(p)))
        If (rhObj Is Nothing) Then Throw New System.Exception("0018a88a-dd43-43b1-9897-133c2f473d5a; ObjectTable.FindId = Nothing")  'WRITE LOG FILE

        rhMorphList.Add(rhObj)

        'MAKE SURE LAYER ISN'T LOCKED
        Call lib_Layers.ForceVisibility(rhObj.Attributes.LayerIndex, False, False)
        RhinoDoc.ActiveDoc.Objects.Show(ivCP.ObjsToMorph(p), True)

      Next

      'UPDATE COMMAND PROMPT
      RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Morphing objects. Please wait..."))
      RhinoDoc.ActiveDoc.Views.Redraw()

      'INITIALIZE BREP-TO-PROJECT-ON LIST
      brpList = New List(Of Brep) : mshList = New List(Of Mesh) : geoList = New List(Of GeometryBase)

      ' Destinations are sorted into Breps and meshes for Z projection. Surfaces, extrusions and
      ' SubDs are converted to Breps, and a copy of every geometry goes to geoList for the normal
      ' mode.
      For n As Integer = 0 To rhDestList.Count - 1

        Select Case rhDestList(n).ObjectType

          Case ObjectType.Brep : brp = lib_Cast.Brep(rhDestList(n)) : If (brp IsNot Nothing) Then brpList.Add(brp)
          Case ObjectType.Surface : srf = lib_Cast.Surface(rhDestList(n)) : If (srf IsNot Nothing) Then brpList.Add(srf.ToBrep)
          Case ObjectType.Extrusion : Dim ext As Extrusion = lib_Cast.Extrusion(rhDestList(n)) : If (ext IsNot Nothing) Then brpList.Add(ext.ToBrep)
          Case ObjectType.SubD : brp = lib_Cast.SubD(rhDestList(n)).ToBrep(Rhino.Geometry.SubDToBrepOptions.Default) : If (brp IsNot Nothing) Then brpList.Add(brp)
          Case ObjectType.Mesh : msh = lib_Cast.Mesh(rhDestList(n)) : If (msh IsNot Nothing) Then mshList.Add(msh)
          ' Any other object type ends the whole morph with Failure.
          Case Else : Throw New System.Exception("62125e6d-330a-4590-ab12-80e68080f47c; ObjectType = None")

        End Select

        'TARGET GEOMETRIES TO MORPH
        geoList.Add(rhDestList(n).DuplicateGeometry())

      Next

      'INITIALIZE BREP-TO-PROJECT-ON LIST
      Dim brpInList As New List(Of Brep) : Dim mshInList As New List(Of Mesh) : Dim geoInList As New List(Of GeometryBase)

      ' Origins are sorted exactly like destinations, into brpInList, mshInList and geoInList.
      For n As Integer = 0 To rhOrigList.Count - 1

        Select Case rhOrigList(n).ObjectType
          Case ObjectType.Brep : brp = lib_Cast.Brep(rhOrigList(n)) : If (brp IsNot Nothing) Then brpInList.Add(brp)
          Case ObjectType.Surface : srf = lib_Cast.Surface(rhOrigList(n)) : If (srf IsNot Nothing) Then brpInList.Add(srf.ToBrep)
          Case ObjectType.Extrusion : Dim ext As Extrusion = lib_Cast.Extrusion(rhOrigList(n)) : If (ext IsNot Nothing) Then brpInList.Add(ext.ToBrep)
          Case ObjectType.SubD : brp = lib_Cast.SubD(rhOrigList(n)).ToBrep(Rhino.Geometry.SubDToBrepOptions.Default) : If (brp IsNot Nothing) Then brpInList.Add(brp)
          Case ObjectType.Mesh : msh = lib_Cast.Mesh(rhOrigList(n)) : If (msh IsNot Nothing) Then mshInList.Add(msh)
          Case Else : Throw New System.Exception("7c281fec-b637-4b67-8cd3-8a6a81892be2; ObjectType = None")
        End Select

        'ORIGIN GEOMETRIES TO ASSIST MORPH
        geoInList.Add(rhOrigList(n).DuplicateGeometry())

      Next

      'INITIALIZE MASTER BOUNDING BOX
      c = geoList(0).GetBoundingBox(True)

      ' Starting at 1 because index 0 seeded the box above. An empty list makes the index-0 access
      ' throw, which ends in Failure.
      For n As Integer = 1 To geoList.Count - 1
        a = geoList(n).GetBoundingBox(True)
        c.Union(a)
      Next

      'UPDATE MASTER BOUNDING BOX
      d = geoInList(0).GetBoundingBox(True)

      For n As Integer = 1 To geoInList.Count - 1
        a = geoInList(n).GetBoundingBox(True)
        d.Union(a)
      Next

      'INITIALIZE MORPH CONTROL BOUNDINGS
      b = rhMorphList(0).Geometry.GetBoundingBox(True)

      'UPDATE MORPH CONTROL BOUNDINGS
      For n As Integer = 0 To rhMorphList.Count - 1
        ' b becomes the union of all objects to morph. It sizes the cage and sets the grid step
        ' below.
        a = rhMorphList(n).Geometry.GetBoundingBox(True)
        b.Union(a)
      Next

      'GROUP RHINO OBJECTS
      grpRhObjList = New List(Of RhinoObject)
      For n As Integer = 0 To rhOrigList.Count - 1
        grpRhObjList.Add(rhOrigList(n))
      Next
      For n As Integer = 0 To rhMorphList.Count - 1
        grpRhObjList.Add(rhMorphList(n))
      Next

      ' cnt is still 0 when the record name is built, so the name ends in "_Cy0".
      Dim cnt As Integer = 0

      'INITIALIZE UNDO ID
      _UndoId = RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber : Call RhinoDoc.ActiveDoc.EndUndoRecord(_UndoId)
      'INITIALIZE UNDO RECORD
      : Dim mu_id As UInteger = RhinoDoc.ActiveDoc.BeginUndoRecord($"{MyPlugin.LastCommand}_Cy{cnt.ToString}")
      ' Any open record is closed first, then one new record wraps every change below. _UndoId
      ' keeps it so log_and_exit can close it after Esc or an error.
      _UndoId = mu_id
      'OPERATION COUNTER
      : cnt += 1

      'INITIALIZE DEFORMATION GRID DENSITY (EACH BOUNDING BOX SIDE / CONTROL STEP)
      ctrlStep = New Point3d
      ' Each axis step is the box side divided by ControlStep. A 100 mm wide box with ControlStep
      ' 10 gives a 10 mm X step, and a flat box gives a Z step of 0.
      ctrlStep.X = (b.Max.X - b.Min.X) / ivCP.ControlStep
      ctrlStep.Y = (b.Max.Y - b.Min.Y) / ivCP.ControlStep
      ctrlStep.Z = (b.Max.Z - b.Min.Z) / ivCP.ControlStep

      'CREATE MORPH CONTROL
      RhinoDoc.ActiveDoc.Views.RedrawEnabled = False
      ' The cage spans the origins as well as the objects to morph, using box b, the per-axis step
      ' and the tolerance resolution. Redraw stays off while it is created.
      _RhMorphControl = lib_3d.CageBoundingBox_Script(grpRhObjList, ivCP.AccurateDeformation, b, ctrlStep, tlr)
      If (_RhMorphControl Is Nothing) Then Throw New System.Exception("9ff59f8d-23ff-42d5-a0a0-a5d4ca3be296; lib_3d.CageBoundingBox_Script = Nothing")  'WRITE LOG FILE
      ' The cage is hidden so its grips can be moved without showing the control itself.
      RhinoDoc.ActiveDoc.Objects.Hide(_RhMorphControl, True)
      RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
      RhinoDoc.ActiveDoc.Views.Redraw()

      'GET VERTEX POINTS
      _RhMorphControl.GripsOn = True
      ' mp is built from the same grip array, so mp(n) and gripsList(n) refer to the same grip in
      ' both loops below.
      gripsList = _RhMorphControl.GetGrips() : mp = New obj_MorphPoints(gripsList)

      For n As Integer = 0 To gripsList.Length - 1

        ' Esc jumps past GripUpdate, so no grip move is applied. rc stays Result.Nothing, and
        ' log_and_exit removes the cage and closes the undo record.
        If (EscPressed()) Then GoTo log_and_exit

        ' Progress is shown at most about once per second; for example, grip 250 of 1000 shows
        ' 25%.
        If (Now.Subtract(dt).Seconds >= 1) Then
          RhinoApp.SetCommandPrompt(String.Format(MyPlugin.d.Get("Computing morph ({0}%). Please wait..."), Convert.ToInt32((n / gripsList.Length * 100)).ToString))
          dt = Now
        End If

        ' A separate point is built from the grip location and moved instead of the grip, and the
        ' grip is then assigned the result.
        pt = New Point3d(gripsList(n).CurrentLocation.X, gripsList(n).CurrentLocation.Y, gripsList(n).CurrentLocation.Z)

        'COPY POINT IN LIST
        ptList = New List(Of Point3d)
        ptList.Add(pt)

        'SELECT VECTOR
        Select Case ivCP.Direction

          ' Project mode casts the grip straight along Z onto the origins and then onto the
          ' destinations, using half the tolerance. Only the Z difference moves the grip, and X
          ' and Y stay fixed.
          Case obj_ProjectMorph.eMorphDirection.Project

            'PROJECT POINT
            : ptOnBreps = Nothing : If (brpInList IsNot Nothing) AndAlso (brpInList.Count > 0) Then ptOnBreps = Intersection.ProjectPointsToBreps(brpInList, ptList, Vector3d.ZAxis, ivCP.Tolerance / 2)
            : ptOnMeshes = Nothing : If (mshInList IsNot Nothing) AndAlso (mshInList.Count > 0) Then ptOnMeshes = Intersection.ProjectPointsToMeshes(mshInList, ptList, Vector3d.ZAxis, ivCP.Tolerance / 2)

            'UPDATE POINT
            : cs = ProjectValidate(ptOnBreps, ptOnMeshes)

            ' Without an origin hit the grip stays put and its TransPlane is left untouched, so
            ' the fill-in loop below handles it.
            If (cs.IsValid) Then

              'PROJECT POINT
              : ptOnBreps = Nothing : If (brpList IsNot Nothing) AndAlso (brpList.Count > 0) Then ptOnBreps = Intersection.ProjectPointsToBreps(brpList, ptList, Vector3d.ZAxis, ivCP.Tolerance / 2)
              : ptOnMeshes = Nothing : If (mshList IsNot Nothing) AndAlso (mshList.Count > 0) Then ptOnMeshes = Intersection.ProjectPointsToMeshes(mshList, ptList, Vector3d.ZAxis, ivCP.Tolerance / 2)

              'GET PROJECTION POINT
              : ds = ProjectValidate(ptOnBreps, ptOnMeshes)

              ' For example, an origin hit at Z 5 and a destination hit at Z 12 raise the grip by
              ' 7. The shifted WorldXY plane records that move for neighbouring grips.
              If (ds.IsValid) Then

                'INITIALIZE MOVEMENT
                pl = Plane.WorldXY : xform = Transform.Translation(0, 0, ds.Z - cs.Z)
                'APPLY MOVEMENT TO POINT
                pt.Transform(xform)
                'APPLY MOVEMENT TO PLANE
                pl.Transform(xform)

                'UPDATE VERTEX POINT
                gripsList(n).CurrentLocation = pt

                'UPDATE PLANE IN MORPH POINTS
                mp(n).TransPlane = New Plane(pl)

              End If

            End If

          ' Other directions call lib_3d.NormalAt twice: first from the grip against the origin
          ' geometry into cs, then from cs against the destination geometry into ds.
          Case Else

            'GET PROJECTION POINT
            : Call lib_3d.NormalAt(pt, geoInList, cs, ivCP.Tolerance / 2)

            ' No origin point leaves the grip and its plane unchanged, as in Project mode.
            If (cs.IsValid) Then

              'GET PROJECTION POINT
              : Call lib_3d.NormalAt(cs, geoList, ds, ivCP.Tolerance / 2)

              ' The move is the vector from cs to ds; cs (0,0,5) and ds (0,2,9) shift the grip by
              ' (0,2,4).
              If (ds.IsValid) Then

                'INITIALIZE MOVEMENT
                pl = Plane.WorldXY : xform = Transform.Translation(New Line(cs, ds).Direction)

                'APPLY MOVEMENT TO POINT
                pt.Transform(xform)
                'APPLY MOVEMENT TO PLANE
                pl.Transform(xform)

                'UPDATE VERTEX POINT
                gripsList(n).CurrentLocation = pt

                'UPDATE PLANE IN MORPH POINTS
                mp(n).TransPlane = New Plane(pl)

              End If

            End If


        End Select

      Next

      ' Grips whose TransPlane is not valid take the plane mp.ClosestTransformation gives for
      ' their origin point. PlaneToPlane from WorldXY then repeats that translation, for example a
      ' plane at (0,0,7) raises the grip by 7.
      For n As Integer = 0 To mp.Count - 1
        If (Not mp.Item(n).TransPlane.IsValid) Then

          'GET CLOSEST PLANE
          pl = mp.ClosestTransformation(mp.Item(n).OriginPoint)

          ' If no usable plane is found either, the grip keeps its original location.
          If (pl.IsValid) Then

            'UPDATE XFORM
            xform = Transform.PlaneToPlane(Plane.WorldXY, pl)

            'TRANSFORM POINT
            pt = New Point3d(gripsList(n).CurrentLocation.X, gripsList(n).CurrentLocation.Y, gripsList(n).CurrentLocation.Z) : pt.Transform(xform)

            'UPDATE VERTEX POINT
            gripsList(n).CurrentLocation = pt

          End If

        End If
      Next

      'UPDATE COMMAND PROMPT
      RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Updating morph. Please wait..."))

      'UPDATE GRIP
      RhinoDoc.ActiveDoc.Objects.GripUpdate(_RhMorphControl, True)

      'MUTE GRIPS
      _RhMorphControl.GripsOn = False : RhinoDoc.ActiveDoc.Views.RedrawEnabled = False

      'SAFE DELETE MORPH CONTROL
      If (_RhMorphControl IsNot Nothing) Then
        'FIND RHINO OBJECT
        rhObj = RhinoDoc.ActiveDoc.Objects.FindId(_RhMorphControl.Id)
        'MAKE SURE LAYER ISN'T LOCKED
        : lib_Layers.ForceVisibility(rhObj.Attributes.LayerIndex, False, False)
        'MUTE RHINO EVENT HANDLER
        : RhinoDoc.ActiveDoc.Objects.Show(rhObj, True)
        'DELETE
        : RhinoDoc.ActiveDoc.Objects.Delete(rhObj, True)
      End If

      'RESET MORPH PROPERTIES
      _RhMorphControl = Nothing : RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
      'REDRAW VIEWS
      RhinoDoc.ActiveDoc.Views.Redraw()
      'END UNDO RECORD
      Call RhinoDoc.ActiveDoc.EndUndoRecord(mu_id)
      ' Zeroing _UndoId after the record is ended stops log_and_exit from ending it again.
      _UndoId = 0

      'SUCCESS
      rc = Rhino.Commands.Result.Success

    Catch ex As System.Exception
      iovErrorDescription = ex.Message
      rc = Rhino.Commands.Result.Failure
    End Try

' Reached after success, after the Catch, and directly from the Esc jump.
log_and_exit:

    ' On success the cage is already deleted and _RhMorphControl is Nothing. After Esc or an error
    ' this call removes the cage that is left.
    RestoreCommand()

    ' After Esc or an error the morph's undo record is still open.
    If _UndoId <> 0 Then
      RhinoDoc.ActiveDoc.EndUndoRecord(_UndoId)
      _UndoId = 0
    End If

    ' Success, Failure, or Result.Nothing when Esc was pressed.
    Return rc

  End Function

  ''' <summary>
  ''' Deletes a leftover cage and re-enables redraw. Exceptions are swallowed so the cleanup never
  ''' throws into MorphObjects.
  ''' </summary>
  Private Sub RestoreCommand()

    Try

      RhinoDoc.ActiveDoc.Views.RedrawEnabled = False

      'SAFE DELETE MORPH CONTROL
      If (_RhMorphControl IsNot Nothing) Then

        'FIND RHINO OBJECT
        Dim rhObj As RhinoObject = RhinoDoc.ActiveDoc.Objects.FindId(_RhMorphControl.Id) : If (rhObj Is Nothing) Then GoTo exit_sub

        'MAKE SURE LAYER ISN'T LOCKED
        Call lib_Layers.ForceVisibility(rhObj.Attributes.LayerIndex, False, False)
        'MUTE RHINO EVENT HANDLER
        RhinoDoc.ActiveDoc.Objects.Show(rhObj, True)

        'DELETE
        If (Not RhinoDoc.ActiveDoc.Objects.Delete(rhObj, True)) Then GoTo exit_sub

      End If

      'RESET MORPH PROPERTIES
      _RhMorphControl = Nothing

    Catch ex As System.Exception
    End Try
exit_sub:

    ' Redraw is re-enabled on every path, including the early jumps, because MorphObjects turns it
    ' off around cage creation and deletion.
    RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
    RhinoDoc.ActiveDoc.Views.Redraw()

  End Sub

  ''' <summary>
  ''' Returns the hit with the greatest Z among both arrays, or Point3d.Unset when neither has a
  ''' point. For Brep hits at Z 3 and 8 and a mesh hit at Z 6, the Z 8 point wins.
  ''' </summary>
  Private Function ProjectValidate(ByVal ivPtsOnBreps() As Point3d, ByVal ivPtsOnMeshes() As Point3d) As Point3d

    Dim rc As Point3d = Point3d.Unset

    Try

      If (ivPtsOnBreps Is Nothing) AndAlso (ivPtsOnMeshes Is Nothing) Then GoTo exit_function

      'Z POINTS
      If (ivPtsOnBreps IsNot Nothing) AndAlso (ivPtsOnBreps.Length > 0) Then

        'VALIDATE POINTS
        For n As Integer = 0 To ivPtsOnBreps.Length - 1
          ' rc starts Unset, so the first point seeds it. Later points replace it only when
          ' strictly higher, so on equal Z the earlier one is kept and Brep hits come before mesh
          ' hits.
          If (Not rc.IsValid) Then 'UPDATE INTERSECTION PNT
            rc = New Point3d(ivPtsOnBreps(n))
          Else 'COMPARE POINT ELEVATION
            If (ivPtsOnBreps(n).Z > rc.Z) Then rc = New Point3d(ivPtsOnBreps(n))
          End If
        Next

      End If

      'Z POINTS
      If (ivPtsOnMeshes IsNot Nothing) AndAlso (ivPtsOnMeshes.Length > 0) Then

        'VALIDATE POINTS
        For n As Integer = 0 To ivPtsOnMeshes.Length - 1
          ' Mesh hits are compared against whatever the Brep loop left, so both sources compete
          ' for the single highest point.
          If (Not rc.IsValid) Then 'UPDATE INTERSECTION PNT
            rc = New Point3d(ivPtsOnMeshes(n))
          Else 'COMPARE POINT ELEVATION
            If (ivPtsOnMeshes(n).Z > rc.Z) Then rc = New Point3d(ivPtsOnMeshes(n))
          End If
        Next

      End If

    Catch ex As System.Exception
    End Try
exit_function:

    Return rc

  End Function

#End Region

End Module
End Namespace
