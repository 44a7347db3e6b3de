' Implements a Rhino command that bends a closed bottom outline, plus any other chosen objects,
' onto a surface built from a side-profile curve. cmd_BottomFlow gathers the inputs in one of two
' ways: command-line options with scripted picks, or the wf_BottomFlow dialog through
' dialog_BottomFlow. It checks the inputs, saves them to My.Settings as XML and then calls
' BottomFlow. BottomFlow flattens both curves and finds where their extrusions overlap. It then
' builds a flat rectangle framing the bottom and a side surface of matching size and direction,
' and maps geometry from one to the other with a SporphSpaceMorph. The helpers report problems
' through a Result value and a ByRef error text, which cmd_BottomFlow turns into a logged
' exception.
Option Explicit On

Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports Rhino.Geometry.Morphs

Namespace drabeTia
Module go_BottomFlow

  ''' <summary>
  ''' Entry point of the command. _Rc starts as Failure and becomes Success only after BottomFlow
  ''' succeeds. The Exit Try branches carry a pick's or the dialog's own result, such as Cancel, out
  ''' unchanged. A thrown exception is logged and leaves Failure. The unlicensed case returns
  ''' directly and skips the closing log and redraw.
  ''' </summary>
  Friend Function cmd_BottomFlow(
    ByVal mode As Rhino.Commands.RunMode
  ) As Rhino.Commands.Result

    Dim _Rc As Rhino.Commands.Result = Rhino.Commands.Result.Failure
    ' Generic text the user sees when an exception ends the command; the detailed message only
    ' goes to the log.
    Dim _DefaultErrorMessage As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")

    Try

      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      MyPlugin.LogEvent(Nothing, "cmd_BottomFlow")

      Rhino.RhinoApp.SetCommandPrompt(MyPlugin.d.Get("Retrieving license. Please wait..."))

      ' License state is refreshed right before it is checked below, while the prompt tells the
      ' user to wait.
      MyPlugin.License.UpdateState()

      Rhino.RhinoApp.SetCommandPrompt("")

      If MyPlugin.ShowAbout Then

        go_About.dialog_About(False)

      End If

      ' Any state other than Valid ends the command with Failure before settings are read or any
      ' geometry is touched.
      If MyPlugin.License.ValidationState <> [lib].net.obj_License.eValidationState.Valid Then

        Return Rhino.Commands.Result.Failure

      End If

      '---------------------------------------------------------------------------------------------------
      ' Effettuo il parsing delle Settings
      Dim _CP As obj_BottomFlow = Nothing

      ' Saved settings supply the remaining options, such as ControlPoints; if the stored XML
      ' cannot be parsed, a default object is built instead.
      If Not obj_BottomFlow.ParseXML(My.Settings.obj_BottomFlow, _CP) Then

        ' Creo un oggetto "di Default"
        _CP = New obj_BottomFlow(True)

      End If

      ' The geometry references, the two view directions and the objects to morph are overwritten
      ' with the defaults on every run, so the saved XML never supplies them. Only the other
      ' options carry over from the previous run.
      _CP.Bottom = obj_BottomFlow.DefaultProperties.Bottom
      _CP.BottomDir = obj_BottomFlow.DefaultProperties.BottomDir

      _CP.SideView = obj_BottomFlow.DefaultProperties.SideView
      _CP.SideViewDir = obj_BottomFlow.DefaultProperties.SideViewDir

      _CP.ObjsToMorph = obj_BottomFlow.DefaultProperties.ObjsToMorph

      Dim _ErrorDescription As String
      Dim _Result As Rhino.Commands.Result

      ' Scripted runs read options from the command line and then prompt only for each input still
      ' missing; interactive runs go through the dialog instead.
      If mode = Rhino.Commands.RunMode.Scripted Then

        ' Effettuo il parsing delle Settings fornite da riga di comando
        _CP.CommandLineOptions()

        ' A pick that fails with a description becomes an exception. One that fails silently, such
        ' as a cancelled pick, ends the command with that same result.
        If _CP.Bottom = Guid.Empty Then

          _ErrorDescription = Nothing

          _Result = _CP.Bottom_Select(Rhino.Commands.RunMode.Scripted, _ErrorDescription)

          If _Result <> Rhino.Commands.Result.Success Then

            If Not String.IsNullOrWhiteSpace(_ErrorDescription) Then

              ' Each thrown message starts with a fixed identifier and the step name, so a logged
              ' line shows which step failed.
              Throw New Exception("ffac9ad4-006b-4731-ad6e-049f644099bc; Bottom_Select: " & _ErrorDescription)

            End If

            _Rc = _Result
            Exit Try

          End If

        End If

        If _CP.SideView = Guid.Empty Then

          _ErrorDescription = Nothing

          _Result = _CP.SideView_Select(Rhino.Commands.RunMode.Scripted, _ErrorDescription)

          If _Result <> Rhino.Commands.Result.Success Then

            If Not String.IsNullOrWhiteSpace(_ErrorDescription) Then

              Throw New Exception("555cfa9d-ccc9-4187-9456-bb32d76426d5; SideView_Select: " & _ErrorDescription)

            End If

            _Rc = _Result
            Exit Try

          End If

        End If

        ' Result.Nothing is accepted here as well as Success, so the command can go on with no
        ' objects to morph and then only flows the bottom curve.
        If _CP.ObjsToMorph.Count = 0 Then

          _ErrorDescription = Nothing

          _Result = _CP.ObjsToMorph_Select(Rhino.Commands.RunMode.Scripted, _ErrorDescription)

          Select Case _Result

            Case Rhino.Commands.Result.Success,
               Rhino.Commands.Result.Nothing

              ' Do nothing...

            Case Else

              If Not String.IsNullOrWhiteSpace(_ErrorDescription) Then

                Throw New Exception("8709b678-e003-4ce3-b593-a1972858909a; ObjsToMorph_Select: " & _ErrorDescription)

              End If

              _Rc = _Result
              Exit Try

          End Select

        End If

      Else

        _ErrorDescription = Nothing

        ' _CP is passed ByRef, so on OK the dialog hands back a new object holding what the user
        ' edited.
        _Result = dialog_BottomFlow(_CP, _ErrorDescription)

        If _Result <> Rhino.Commands.Result.Success Then

          If Not String.IsNullOrWhiteSpace(_ErrorDescription) Then

            Throw New Exception("c26b5abd-12ce-4e06-ac9a-fa5c1ef61574; dialog_BottomFlow: " & _ErrorDescription)

          End If

          _Rc = _Result
          Exit Try

        End If

      End If

      ' Both paths meet here. The inputs are checked once and saved before any geometry is built,
      ' so the user's choices are kept even when the geometry step later fails.
      If _CP Is Nothing OrElse Not _CP.IsValid Then

        Throw New Exception("41067e4c-bf0f-441d-b47b-ef881e4d74e5; obj_BottomFlow.IsValid = False")

      End If

      My.Settings.obj_BottomFlow = _CP.ToXML
      My.Settings.Save()

      ' -----------------------------------------------------

      ' Eseguo il comando...
      _ErrorDescription = Nothing

      ' Tolerances come from the plugin in millimetres and degrees; BottomFlow converts the angle
      ' to radians itself.
      _Result = BottomFlow(_CP, MyPlugin.ToleranceMillimeters, MyPlugin.AngleToleranceDegrees, _ErrorDescription)

      If _Result <> Rhino.Commands.Result.Success Then

        If Not String.IsNullOrWhiteSpace(_ErrorDescription) Then

          Throw New Exception("3e0d5ccf-47fe-40a2-848f-c990bd5c8488; go_BottomFlow: " & _ErrorDescription)

        End If

        ' A geometry failure without a description leaves _Rc at Failure and only the result is
        ' logged.
        Exit Try

      End If

      ' -----------------------------------------------------

      _Rc = Rhino.Commands.Result.Success

    Catch ex As Exception
      ' Only the message is logged; the user sees the generic text prepared at the start.
      MyPlugin.LogEvent(ex.Message, "cmd_BottomFlow")

      Rhino.RhinoApp.WriteLine(_DefaultErrorMessage)

    End Try

    ' Reached on every path except the early license return, so the final result is always logged
    ' after a run.
    MyPlugin.LogEvent(_Rc.ToString, "cmd_BottomFlow")

    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

    Return _Rc

  End Function

  ''' <summary>
  ''' Runs the modal dialog in a loop. When the dialog closes with a pick flag, the matching
  ''' selection method runs on the dialog's own obj_BottomFlow in the viewport, and the dialog is
  ''' shown again with the updated object. Only OK returns Success and hands the edited object back
  ''' through iovBottomFlow. Any other flag returns Cancel, and an exception returns Failure with
  ''' its message.
  ''' </summary>
  Friend Function dialog_BottomFlow(ByRef iovBottomFlow As obj_BottomFlow, ByRef iovErrorDescription As String) As Rhino.Commands.Result
    dialog_BottomFlow = Rhino.Commands.Result.Nothing

    iovErrorDescription = Nothing

    Dim _Dialog As wf_BottomFlow = Nothing

    Try

      ' A Nothing argument is turned into Failure with a message by the Catch below.
      If iovBottomFlow Is Nothing Then Throw New ArgumentException($"{NameOf(iovBottomFlow)} = Nothing")

      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      ' The dialog is built once and reused on every pass, so its BottomFlow keeps each pick made
      ' during the loop.
      _Dialog = New wf_BottomFlow(iovBottomFlow)

      Do

        _Dialog.ShowDialog()

        Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
        Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

        ' OutputFlag is a string: OK is matched against the enum name, while the picks are matched
        ' against literal names.
        If _Dialog.OutputFlag = System.Windows.Forms.DialogResult.OK.ToString Then

          ' A new obj_BottomFlow is built from the dialog's object and returned through
          ' iovBottomFlow before Finally disposes the dialog.
          iovBottomFlow = New obj_BottomFlow(_Dialog.BottomFlow)

          Return Rhino.Commands.Result.Success

        End If

        If _Dialog.OutputFlag = "Bottom_Select" Then

          ' The pick's result is not checked. The loop just shows the dialog again, and any error
          ' text the pick wrote stays in iovErrorDescription.
          _Dialog.BottomFlow.Bottom_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)

        ElseIf _Dialog.OutputFlag = "SideView_Select" Then

          _Dialog.BottomFlow.SideView_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)

        ElseIf _Dialog.OutputFlag = "ObjsToMorph_Select" Then

          _Dialog.BottomFlow.ObjsToMorph_Select(Rhino.Commands.RunMode.Interactive, iovErrorDescription)

        Else

          ' Any other flag, such as a cancelled or closed dialog, leaves the loop and returns
          ' Cancel.
          Exit Do

        End If

      Loop

      Return Rhino.Commands.Result.Cancel

    Catch ex As Exception

      iovErrorDescription = ex.Message

      Return Rhino.Commands.Result.Failure

    Finally

      ' Runs on every exit, including the OK return. It disposes the dialog, clears the plugin's
      ' display preview, empties the selection and gives focus back to the main window.
      If _Dialog IsNot Nothing Then _Dialog.Dispose()

      MyPlugin.Display.Clear()

      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      Rhino.RhinoApp.SetFocusToMainWindow()

    End Try

  End Function

  ''' <summary>
  ''' Builds the morph and applies it. The bottom and side curves are flattened into their view
  ''' planes and moved so that the side plane is World XY. They are cut down to the span they share
  ''' and used to make a flat rectangle (_Strut0) around the bottom plus an extruded side surface of
  ''' matching size. The flat bottom and each object in ObjsToMorph are morphed from the rectangle
  ''' onto the side surface. The results are added as new objects with their source attributes, and
  ''' the sources stay in place.
  ''' </summary>
  Friend Function BottomFlow(ByVal ivCP As obj_BottomFlow,
                     ByVal ivToleranceMillimeters As Double,
                     ByVal ivAngleToleranceDegrees As Double,
                     ByRef iovErrorDescription As String) As Rhino.Commands.Result

    ' Result.Nothing is only a starting value: the Try ends in Success and the Catch in Failure.
    BottomFlow = Rhino.Commands.Result.Nothing

    iovErrorDescription = Nothing

    Try

      If ivCP Is Nothing Then Throw New ArgumentException($"{NameOf(ivCP)} = Nothing")

      ' Assi delle telecamere virtuali
      Dim _BottomXAxis As Vector3d
      Dim _BottomYAxis As Vector3d
      Dim _BottomZAxis As Vector3d
      Dim _ClosestPointOnCurveA As Point3d
      Dim _ClosestPointOnCurveB As Point3d
      Dim _Pts() As Point3d
      Dim _LineOffset As Line
      Dim _l1 As Line
      Dim _LineB As Line
      Dim _LineS As Line
      Dim _LineToRight As Line
      Dim _CrvBottom As Curve
      Dim _CrvSide As Curve
      Dim _BottomCrvLocal As Curve
      Dim _FlatSideCrv As Curve
      Dim _FlatBottom As Curve
      Dim _EdgeCrv As Curve
      Dim _Crvs() As Curve
      Dim _Edges As Rhino.Geometry.Collections.BrepEdgeList
      Dim _EdgesMorphLimitBrp As Rhino.Geometry.Collections.BrepEdgeList
      Dim _CurveEdjed As List(Of Curve)
      Dim _SrfExtSide As Surface
      Dim _SrfExtBottom As Surface
      Dim _Strut0 As Surface
      Dim _Plane As Plane
      Dim _SideViewPlaneWorldXY As Plane
      Dim _SymbolViewPlaneWorldXY As Plane
      Dim _BBoxBottomFlat As BoundingBox
      Dim _BBoxSide As BoundingBox
      Dim _XformWorld As Transform
      Dim _XformGeneral As Transform
      Dim _BottomCrossSideCrv As CurveIntersections
      Dim _SymbolMorph As SporphSpaceMorph
      Dim _ObjMorphed As GeometryBase
      Dim _GeoBase As List(Of GeometryBase)

      ' -----------------------------------------------------

      Dim _ObjAttr As New Rhino.DocObjects.ObjectAttributes
      Dim _T1 As Double
      Dim _T2 As Double
      Dim _V As Double
      Dim _U1 As Double
      ' Curve.Fit below takes its angle tolerance in radians.
      Dim _RadAngleTolerance As Double = Rhino.RhinoMath.ToRadians(ivAngleToleranceDegrees)

      _ObjAttr = New Rhino.DocObjects.ObjectAttributes With {.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject}

      ' -----------------------------------------------------
      ' Recupero i riferimenti agli oggetti...

      _ObjAttr.ObjectColor = Drawing.Color.Red

      ' Both inputs are looked up by id, so each referenced object must still exist in the active
      ' document.
      Dim _roBottom As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Bottom)

      If _roBottom Is Nothing Then Throw New Exception("5cbe80c2-abdf-4a40-b481-4556d2dabe79; ObjectTable.FindId = Nothing")

      _BottomCrvLocal = [lib].rhino.net.lib_Cast.Curve(_roBottom)

      ' Oriento il Bottom in senso antiorario
      _Plane = New Plane(_BottomCrvLocal.PointAtStart, ivCP.BottomDir)

      ' Orientation is judged in the plane through the curve start whose normal is BottomDir. A
      ' clockwise curve is reversed, so the bottom always runs counterclockwise in that view.
      ' Reverse returning False aborts the run.
      If _BottomCrvLocal.ClosedCurveOrientation(_Plane) <> CurveOrientation.CounterClockwise AndAlso Not _BottomCrvLocal.Reverse() Then Throw New Exception("8aeb5cfd-5d18-4c05-a5de-13a1116ec983; Curve.Reverse = False")

      Dim _roSide As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.SideView)

      If _roSide Is Nothing Then Throw New Exception("5a98bbe3-415d-4a2e-a0c0-761fc79a2156; ObjectTable.FindId = Nothing")

      _CrvSide = [lib].rhino.net.lib_Cast.Curve(_roSide)

      ' SideViewDir acts as the Z axis and BottomDir as the Y axis of the working frame. Both
      ' vectors are later moved by each transform applied to the curves, so they stay consistent
      ' with them.
      _BottomZAxis = New Vector3d(ivCP.SideViewDir)
      _BottomYAxis = New Vector3d(ivCP.BottomDir)

      ' -----------------------------------------------------
      _ObjAttr.ObjectColor = Drawing.Color.Blue

      ' Costruisco un piano in cui proietterò il Bottom
      _Plane = New Plane(_BottomCrvLocal.PointAtStart, _BottomYAxis)

      ' Proietto BottomCrv nel _Plane
      _XformWorld = Transform.PlanarProjection(_Plane)

      ' Flat Bottom
      _FlatBottom = _BottomCrvLocal.DuplicateCurve
      ' Projection works on a duplicate, so the document's curve is not changed. The side curve is
      ' flattened the same way onto the plane through its start point whose normal is SideViewDir.
      _FlatBottom.Transform(_XformWorld)

      ' Costruisco un piano in cui proietterò il Side
      _SideViewPlaneWorldXY = New Plane(_CrvSide.PointAtStart, _BottomZAxis)

      ' Proietto SideCrv nel piano
      _XformWorld = Transform.PlanarProjection(_SideViewPlaneWorldXY)

      ' Flat Side
      _FlatSideCrv = _CrvSide.DuplicateCurve
      _FlatSideCrv.Transform(_XformWorld)

      ' -----------------------------------------------------
      ' Porto il piano Bottom e il piano Side in World XY
      _ObjAttr.ObjectColor = Drawing.Color.Green

      ' The plane fitted to the flattened side curve replaces the projection plane, so the move to
      ' World XY uses the curve's own frame. A side curve that is not planar within tolerance
      ' aborts the run.
      If Not _FlatSideCrv.TryGetPlane(_SideViewPlaneWorldXY, ivToleranceMillimeters) Then Throw New Exception("72fd679e-254b-466d-b24e-969af07b2d76; Curve.TryGetPlane = False")

      ' Costruisco la matrice di trasformazione dal piano Side in WorldXY
      _XformWorld = Transform.PlaneToPlane(_SideViewPlaneWorldXY, Plane.WorldXY)

      ' World XY
      _SymbolViewPlaneWorldXY = Plane.WorldXY

      ' Trasformo i 2 oggetti
      _FlatBottom.Transform(_XformWorld)
      ' After this step the flattened side lies in World XY, and the bottom and both view
      ' directions live in the same moved frame.
      _FlatSideCrv.Transform(_XformWorld)

      ' Trasformo le direzioni delle telecamere
      _BottomYAxis.Transform(_XformWorld)
      _BottomZAxis.Transform(_XformWorld)

      ' Trasformo il piano Top
      _SymbolViewPlaneWorldXY.Transform(_XformWorld)

      ' -----------------------------------------------------

      _ObjAttr.ObjectColor = Drawing.Color.Gray

      ' Calcolo il BBox e lo allungo per assicurarmi di avere margine
      _BBoxBottomFlat = _FlatBottom.GetBoundingBox(True)
      ' The union of both boxes, grown by ten tolerances on each side, gives a diagonal that every
      ' later extension uses to reach past both curves. For example, a 0.01 mm tolerance adds 0.1
      ' mm on each side.
      _BBoxSide = _FlatSideCrv.GetBoundingBox(True)
      _BBoxBottomFlat.Union(_BBoxSide)
      _BBoxBottomFlat.Inflate(ivToleranceMillimeters * 10)

      ' The side is rebuilt as degree 3 with ten times ControlPoints points and its end tangents
      ' kept; for example, ControlPoints = 8 gives 80 points. It is then pulled back one box
      ' diagonal along Z and extruded two diagonals forward, so the side surface crosses the whole
      ' region.
      _FlatSideCrv = _FlatSideCrv.Rebuild(ivCP.ControlPoints * 10, 3, True)

      ' Creo un punto a sinistra e verso Bottom
      _LineOffset = New Line(_FlatSideCrv.PointAtStart, _BottomZAxis, -_BBoxBottomFlat.Diagonal.Length)

      ' Creo un Trasformatore di traslazione
      _XformGeneral = Transform.Translation(_LineOffset.Direction)

      ' Effettuo la traslazione
      _FlatSideCrv.Transform(_XformGeneral)

      ' Creo una Linea verso destra
      _LineToRight = New Line(_FlatSideCrv.PointAtStart, _BottomZAxis, _BBoxBottomFlat.Diagonal.Length * 2)

      ' -----------------------------------------------------

      #Region "Moving FlatSideCrv to StartPoint and Extending Plane"
      ' Creo una superficie X
      _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)
      #End Region
      #Region "Moving FlatBottom to StartPoint and Extending Plane"
      ' Creo una superficie Y
      _CrvBottom = _FlatBottom.Fit(3, ivToleranceMillimeters, _RadAngleTolerance)
      ' Fit returns Nothing when it fails, which aborts the run. The fitted bottom is then moved
      ' back one diagonal along Y and extruded two diagonals forward, like the side, so the two
      ' extrusions overlap across the whole box.
      If _CrvBottom Is Nothing Then Throw New Exception("45f051a3-e103-4cf2-a46b-1c080799b9fe; Curve.Fit = Nothing")

      ' Creo un punto a destra e verso basso
      _LineOffset = New Line(_CrvBottom.PointAtStart, _BottomYAxis, -_BBoxBottomFlat.Diagonal.Length)

      ' Creo un Trasformatore di traslazione
      _XformWorld = Transform.Translation(_LineOffset.Direction)

      ' Effettuo la traslazione
      _CrvBottom.Transform(_XformWorld)

      ' Creo una Linea verso il basso
      _LineOffset = New Line(_CrvBottom.PointAtStart, _BottomYAxis, _BBoxBottomFlat.Diagonal.Length * 2)

      ' Creo una superficie Y con la curva "Pulita"
      _SrfExtBottom = Surface.CreateExtrusion(_CrvBottom, _LineOffset.Direction)
      #End Region
      #Region "Intersect extended Planes and create a Border Curve."
      _Crvs = Nothing
      _Pts = Nothing

      ' The two extrusions must meet in exactly one closed curve. That curve (_EdgeCrv) lies on
      ' both surfaces, so seen along Y it follows the bottom and seen along Z it follows the side;
      ' every later trim is measured against it.
      If Not Intersection.SurfaceSurface(_SrfExtSide, _SrfExtBottom, ivToleranceMillimeters, _Crvs, _Pts) OrElse _Crvs Is Nothing OrElse _Crvs.Length <> 1 OrElse Not _Crvs(0).IsClosed Then

        Throw New Exception("2f248a35-1c09-47ed-ac56-2a850d5f0e31; Intersection.SurfaceSurface = Nothing")

      End If

      ' Ottengo una Curva di Bordo
      _EdgeCrv = _Crvs(0).DuplicateCurve
      #End Region

      ' -----------------------------------------------------

      ' Trimmo le due estremità della curva Side esterne all'intersezione...
      _ObjAttr.ObjectColor = Drawing.Color.Violet

      _LineOffset = New Line(_FlatSideCrv.PointAtStart, _BottomZAxis, _LineToRight.Length)
      ' Finds where the edge curve comes nearest to a line running along Z from the side start;
      ' the point on _EdgeCrv lands in _ClosestPointOnCurveA.
      If Not _EdgeCrv.ClosestPoints(_LineOffset.ToNurbsCurve, _ClosestPointOnCurveA, _ClosestPointOnCurveB) Then Throw New Exception("62f37779-0f92-4fee-9390-69faca39029e; Curve.ClosestPoints = False")

      If Not _SrfExtSide.ClosestPoint(_ClosestPointOnCurveA, _U1, _V) Then Throw New Exception("117bc8ff-c9bf-4f4f-8c33-d3123c8acb7b; Curve.ClosestPoints = False")

      ' The iso-curve of the side surface at that point's V value is intersected with the side
      ' curve below to find the matching parameter on the side curve.
      _CrvBottom = _SrfExtSide.IsoCurve(0, _V)

      ' -----------------------------------------------------

      _BottomCrossSideCrv = Intersection.CurveCurve(_CrvBottom, _FlatSideCrv, ivToleranceMillimeters * 2, ivToleranceMillimeters * 2)

      ' Exactly one point crossing within twice the tolerance is required; zero, several or
      ' overlap crossings abort the run.
      If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 1 OrElse Not _BottomCrossSideCrv(0).IsPoint Then Throw New Exception("01818df3-2096-4913-8690-e024f03b847e; Intersection.CurveCurve = Nothing")

      If Not _FlatSideCrv.ClosestPoint(_BottomCrossSideCrv(0).PointA, _T1) Then Throw New Exception("ccfacffc-6b4d-49b5-a0b5-ad0e9b2769d2; Curve.ClosestPoints = False")
      If Not _FlatSideCrv.ClosestPoint(_FlatSideCrv.PointAtEnd, _T2) Then Throw New Exception("7a8b5863-34bd-45ca-b8d5-87d82da5496f; Curve.ClosestPoints = False")

      ' Keeping the part from the crossing to the end removes the start portion of the side curve
      ' that lies outside the edge curve's extent.
      _FlatSideCrv = _FlatSideCrv.Trim(_T1, _T2)

      ' Rico una Superficie X dalla Curva Side trimmata
      _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)

      ' -----------------------------------------------------

      ' Punto in cui effettuare il Trimming
      _ObjAttr.ObjectColor = Drawing.Color.Salmon

      ' The same search, now from the trimmed curve's end, finds where the edge curve stops at the
      ' other end.
      _LineOffset = New Line(_FlatSideCrv.PointAtEnd, _BottomZAxis, _BBoxBottomFlat.Diagonal.Length * 2)
      If Not _EdgeCrv.ClosestPoints(_LineOffset.ToNurbsCurve, _ClosestPointOnCurveA, _ClosestPointOnCurveB) Then Throw New Exception("b7b36c00-ffbf-4947-af2e-5c526d9744c7; Curve.ClosestPoints = False")

      If Not _SrfExtSide.ClosestPoint(_ClosestPointOnCurveA, _U1, _V) Then Throw New Exception("75f99faa-a21b-49aa-89e7-deb9997e4b28; Curve.ClosestPoints = False")

      _CrvBottom = _SrfExtSide.IsoCurve(0, _V)

      ' -----------------------------------------------------

      _BottomCrossSideCrv = Intersection.CurveCurve(_CrvBottom, _FlatSideCrv, ivToleranceMillimeters * 2, ivToleranceMillimeters * 2)

      If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 1 OrElse Not _BottomCrossSideCrv(0).IsPoint Then Throw New Exception("dc32db56-855c-448f-8002-f2d6773318e0; Intersection.CurveCurve = Nothing")

      If Not _FlatSideCrv.ClosestPoint(_BottomCrossSideCrv(0).PointA, _T1) Then Throw New Exception("3978a47a-7eea-4aeb-8067-ef64ee96acd7; Curve.ClosestPoints = False")
      If Not _FlatSideCrv.ClosestPoint(_FlatSideCrv.PointAtStart, _T2) Then Throw New Exception("30260aaa-a6a4-4ca2-a6df-fda079fe8963; Curve.ClosestPoints = False")

      ' The parameters are in the opposite order to the first trim, so this keeps the part from
      ' the start to the crossing and removes the tail.
      _FlatSideCrv = _FlatSideCrv.Trim(_T2, _T1)

      ' Rico una Superficie X dalla Curva Side trimmata
      _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)

      ' -----------------------------------------------------

      ' Definisco un'isoparametrica della Superficie di Side...
      _ObjAttr.ObjectColor = Drawing.Color.DarkMagenta

      If Not _EdgeCrv.ClosestPoints(_FlatSideCrv, _ClosestPointOnCurveA, _ClosestPointOnCurveB) Then Throw New Exception("793f38de-ec97-4ffa-8ce9-d1ee04177e0b; Curve.ClosestPoints = False")

      If Not _SrfExtSide.ClosestPoint(_ClosestPointOnCurveA, _U1, _V) Then Throw New Exception("100ec228-db4f-4d5f-bb39-2f322af86d6a; Curve.ClosestPoints = False")

      ' The side curve is replaced by the iso-curve at the U value of the point where edge and
      ' side come closest. This moves the profile along the extrusion until it touches the edge
      ' curve.
      _FlatSideCrv = _SrfExtSide.IsoCurve(1, _U1)

      ' Rico una Superficie X dalla Curva Side trimmata
      _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)

      ' -----------------------------------------------------

      _ObjAttr.ObjectColor = Drawing.Color.DeepPink
      ' A copy pushed to the far end of the extrusion finds the nearest edge point on that side,
      ' and its iso-curve marks the far contact. The line between the two profile starts then
      ' becomes the new depth vector _LineToRight.
      _CrvBottom = _FlatSideCrv.DuplicateCurve

      _XformWorld = Transform.Translation(_LineToRight.Direction)
      _CrvBottom.Transform(_XformWorld)

      If Not _EdgeCrv.ClosestPoints(_CrvBottom, _ClosestPointOnCurveA, _ClosestPointOnCurveB) Then Throw New Exception("87ab4107-6045-4e8f-9166-244cdeaaeb86; Curve.ClosestPoints = False")
      If Not _SrfExtSide.ClosestPoint(_ClosestPointOnCurveA, _U1, _V) Then Throw New Exception("12ca2d28-4441-4961-a030-1495d7389592; Curve.ClosestPoints = False")

      _CrvBottom = _SrfExtSide.IsoCurve(1, _U1)

      ' Calcolo la profondità...
      _LineToRight = New Line(_FlatSideCrv.PointAtStart, _CrvBottom.PointAtStart)

      ' The side surface now spans only between the near and far contacts with the edge curve.
      _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)

      ' -----------------------------------------------------

      _ObjAttr.ObjectColor = Drawing.Color.DarkGreen

      ' Divido il bordo in terzi...
      _Pts = _FlatSideCrv.DivideEquidistant(_FlatSideCrv.GetLength / 3)

      ' The width of the edge curve is sampled at one third and two thirds along the side curve.
      ' At each point a cross line, extended ten tolerances at both ends, must cut the edge curve
      ' exactly twice, and the distance between the two hits is the width. With fewer than three
      ' division points returned, slot 1 stays 0.
      Dim _TrimZones() As Double = {0, 0}
      For _i As Integer = 1 To Math.Min(_Pts.Length - 1, _TrimZones.Length)

        If Not _SrfExtSide.ClosestPoint(_Pts(_i), _U1, _V) Then Throw New Exception("601233dc-72fe-463e-81b2-85c0d81b9f82; Curve.ClosestPoints = False")

        _CrvBottom = _SrfExtSide.IsoCurve(0, _V)
        ' Allungo la Curva per sicurezza...
        _CrvBottom = _CrvBottom.Extend(CurveEnd.Both, ivToleranceMillimeters * 10, CurveExtensionStyle.Line)

        _BottomCrossSideCrv = Intersection.CurveCurve(_CrvBottom, _EdgeCrv, ivToleranceMillimeters * 2, ivToleranceMillimeters * 2)

        If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 2 OrElse Not _BottomCrossSideCrv(0).IsPoint OrElse Not _BottomCrossSideCrv(1).IsPoint Then Throw New Exception("4e2ddba0-c67b-4622-862a-edbe793914e1; Intersection.CurveCurve = Nothing")

        _TrimZones(_i - 1) = _BottomCrossSideCrv(0).PointA.DistanceTo(_BottomCrossSideCrv(1).PointA)

      Next _i

      ' Makes the side curve run from the narrower third toward the wider one. Widths 12 and 8
      ' reverse it, while 8 and 12, or equal widths, keep its direction.
      If _TrimZones(0) > _TrimZones(1) AndAlso Not _FlatSideCrv.Reverse() Then Throw New Exception("8ad7d2a5-139e-4003-a520-66372eff656e; Curve.Reverse = False")

      ' -----------------------------------------------------

      _ObjAttr.ObjectColor = Drawing.Color.Lavender

      ' _SymbolViewPlaneWorldXY is World XY moved by the earlier transform, so mapping it back
      ' onto World XY undoes that move. This returns the curves, view directions and depth line to
      ' their original placement.
      _XformWorld = Transform.PlaneToPlane(_SymbolViewPlaneWorldXY, Plane.WorldXY)

      ' Trasformo i 2 oggetti
      _FlatBottom.Transform(_XformWorld)
      _FlatSideCrv.Transform(_XformWorld)

      ' Trasformo le direzioni delle telecamere
      _BottomYAxis.Transform(_XformWorld)
      _BottomZAxis.Transform(_XformWorld)
      _LineToRight.Transform(_XformWorld)

      _ObjAttr.ObjectColor = Drawing.Color.GreenYellow

      ' Creo una Superficie X dalla Curva Side trimmata
      _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)
      ' Rebuild uses degree 3 in both directions, with 5 control points in u and ControlPoints in
      ' v.
      _SrfExtSide = _SrfExtSide.Rebuild(3, 3, 5, ivCP.ControlPoints)

      ' The iso-curve at parameter 0 and the one through the side curve's end are projected onto
      ' the bottom's plane as _LineOffset and _l1. The vector between their start points gives the
      ' second direction of the flat rectangle _Strut0.
      _CrvBottom = _SrfExtSide.IsoCurve(0, 0)

      If Not _FlatBottom.TryGetPlane(_Plane, ivToleranceMillimeters) Then Throw New Exception("be2aae34-9387-4f99-887a-46b537b5a302; Curve.TryGetPlane = False")

      _ClosestPointOnCurveA = _Plane.ClosestPoint(_CrvBottom.PointAtStart)
      _ClosestPointOnCurveB = _Plane.ClosestPoint(_CrvBottom.PointAtEnd)

      _LineOffset = New Line(_ClosestPointOnCurveA, _ClosestPointOnCurveB)

      If Not _SrfExtSide.ClosestPoint(_FlatSideCrv.PointAtEnd, _U1, _V) Then Throw New Exception("75fa8d59-86c9-4c5a-90d2-94c5c60e820c; Curve.ClosestPoint = False")

      _CrvBottom = _SrfExtSide.IsoCurve(0, _V)

      _ClosestPointOnCurveA = _Plane.ClosestPoint(_CrvBottom.PointAtStart)
      _ClosestPointOnCurveB = _Plane.ClosestPoint(_CrvBottom.PointAtEnd)

      _l1 = New Line(_ClosestPointOnCurveA, _ClosestPointOnCurveB)

      ' _BottomYAxis is reused here for the rectangle's second direction, because the original
      ' view direction is no longer read after this point.
      _BottomYAxis = New Line(_LineOffset.From, _l1.From).Direction

      _Strut0 = Surface.CreateExtrusion(_l1.ToNurbsCurve, _BottomYAxis)
      _Strut0 = _Strut0.Rebuild(3, 3, 5, ivCP.ControlPoints)

      If Not _FlatBottom.TryGetPlane(_Plane, ivToleranceMillimeters) Then Throw New Exception("8f5585d9-a1c7-46b2-9ea5-79d277376572; Curve.TryGetPlane = False")

      ' The box is measured in the bottom's own plane, so its diagonal is an in-plane size.
      _BBoxBottomFlat = _FlatBottom.GetBoundingBox(_Plane)

      ' Allungo i 4 bordi di Strut0 sino a contenere il Bottom...
      Do

        ' Each pass grows all four sides by one bottom diagonal and rebuilds the boundary from the
        ' four brep edges. It must join into one closed curve, and the loop repeats until the flat
        ' bottom lies fully inside it.
        _Strut0 = _Strut0.Extend(IsoStatus.East, _BBoxBottomFlat.Diagonal.Length, False)
        _Strut0 = _Strut0.Extend(IsoStatus.North, _BBoxBottomFlat.Diagonal.Length, False)
        _Strut0 = _Strut0.Extend(IsoStatus.South, _BBoxBottomFlat.Diagonal.Length, False)
        _Strut0 = _Strut0.Extend(IsoStatus.West, _BBoxBottomFlat.Diagonal.Length, False)

        _Edges = _Strut0.ToBrep.Edges

        If _Edges Is Nothing OrElse _Edges.Count <> 4 Then Throw New Exception("639163e9-632d-4111-af8b-1d165e1832b4; Surface.ToBrep = Nothing")

        _CurveEdjed = New List(Of Curve)

        For _Ei As Integer = 0 To _Edges.Count - 1

          _CurveEdjed.Add(_Edges(_Ei).DuplicateCurve)

        Next _Ei

        _Crvs = Curve.JoinCurves(_CurveEdjed, ivToleranceMillimeters)

        If _Crvs Is Nothing OrElse _Crvs.Length <> 1 OrElse Not _Crvs(0).IsClosed Then Throw New Exception("ec1c1c27-4705-4ff7-97c3-98a81583fc9e; Curve.JoinCurves = Nothing")

      Loop Until Curve.PlanarClosedCurveRelationship(_FlatBottom, _Crvs(0), _Plane, ivToleranceMillimeters) = RegionContainment.AInsideB

      ' Porto gli edges sul Bottom...
      _CurveEdjed = New List(Of Curve)

      ' Each rectangle edge is moved by the vector from its nearest point to the bottom's nearest
      ' point, so all four lines end up touching the bottom outline.
      For _i3 As Integer = 0 To _Edges.Count - 1

        _CrvBottom = _Edges(_i3).DuplicateCurve

        If Not _FlatBottom.ClosestPoints(_CrvBottom, _ClosestPointOnCurveA, _ClosestPointOnCurveB) Then

          Throw New Exception("468ddfae-6534-4eca-8862-03fbc3b543a3; Curve.ClosestPoints = False")

        End If

        _LineOffset = New Line(_ClosestPointOnCurveB, _ClosestPointOnCurveA)
        _XformWorld = Transform.Translation(_LineOffset.Direction)
        _CrvBottom.Transform(_XformWorld)

        _CurveEdjed.Add(_CrvBottom)

      Next _i3

      ' -------------------
      ' Curve di Bordo....
      _BottomCrossSideCrv = Intersection.CurveCurve(_CurveEdjed(0), _CurveEdjed(3), ivToleranceMillimeters, ivToleranceMillimeters)

      ' The edges are treated as consecutive around the boundary. Edge 0 is cut between its
      ' crossings with edges 3 and 1, then edge 1 between its crossings with the trimmed edge 0
      ' and edge 2, which gives two adjacent sides of the tight frame.
      If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 1 OrElse Not _BottomCrossSideCrv(0).IsPoint Then

        Throw New Exception("8eecab32-b928-4a80-81a0-7837e6c08c1e; Intersection.CurveCurve = Nothing")

      End If

      _ClosestPointOnCurveA = _BottomCrossSideCrv(0).PointA

      _BottomCrossSideCrv = Intersection.CurveCurve(_CurveEdjed(0), _CurveEdjed(1), ivToleranceMillimeters, ivToleranceMillimeters)

      If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 1 OrElse Not _BottomCrossSideCrv(0).IsPoint Then

        Throw New Exception("371415cf-d47d-4fe4-a204-7242caabdd5a; Intersection.CurveCurve = Nothing")

      End If

      _ClosestPointOnCurveB = _BottomCrossSideCrv(0).PointA

      If Not _CurveEdjed(0).ClosestPoint(_ClosestPointOnCurveA, _T1) Then Throw New Exception("dc882597-3c1f-4e93-961b-f10a87d33435; Curve.ClosestPoints = False")
      If Not _CurveEdjed(0).ClosestPoint(_ClosestPointOnCurveB, _T2) Then Throw New Exception("7124ba67-1aa0-47bf-b6be-1ad486d6694a; Curve.ClosestPoints = False")

      _CurveEdjed(0) = _CurveEdjed(0).Trim(_T1, _T2)

      ' -

      _BottomCrossSideCrv = Intersection.CurveCurve(_CurveEdjed(0), _CurveEdjed(1), ivToleranceMillimeters, ivToleranceMillimeters)

      If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 1 OrElse Not _BottomCrossSideCrv(0).IsPoint Then

        Throw New Exception("cf34eba6-4bed-4c09-8cff-8bb6e0ab5fe3; Intersection.CurveCurve = Nothing")

      End If

      _ClosestPointOnCurveA = _BottomCrossSideCrv(0).PointA

      _BottomCrossSideCrv = Intersection.CurveCurve(_CurveEdjed(1), _CurveEdjed(2), ivToleranceMillimeters, ivToleranceMillimeters)

      If _BottomCrossSideCrv Is Nothing OrElse _BottomCrossSideCrv.Count <> 1 OrElse Not _BottomCrossSideCrv(0).IsPoint Then

        Throw New Exception("a8151e39-dd9f-4528-bbda-8735efc96685; Intersection.CurveCurve = Nothing")

      End If

      _ClosestPointOnCurveB = _BottomCrossSideCrv(0).PointA

      If Not _CurveEdjed(1).ClosestPoint(_ClosestPointOnCurveA, _T1) Then Throw New Exception("73abc402-ea28-46a5-8667-d59fdd0d0011; Curve.ClosestPoints = False")
      If Not _CurveEdjed(1).ClosestPoint(_ClosestPointOnCurveB, _T2) Then Throw New Exception("9c93d9c9-b345-4b0b-b896-7178a37ecd0e; Curve.ClosestPoints = False")

      _CurveEdjed(1) = _CurveEdjed(1).Trim(_T1, _T2)

      ' -

      _LineB = New Line(_CurveEdjed(0).PointAtEnd, _CurveEdjed(0).PointAtStart)
      ' _LineB runs along edge 0 reversed and _LineS along edge 1. Extruding one along the other
      ' rebuilds _Strut0 as the rectangle that just encloses the bottom.
      _LineS = New Line(_CurveEdjed(1).PointAtStart, _CurveEdjed(1).PointAtEnd)

      ' Recreating Surfaces...
      _Strut0 = Surface.CreateExtrusion(_LineB.ToNurbsCurve, _LineS.Direction)
      _Strut0 = _Strut0.Rebuild(3, 3, 5, ivCP.ControlPoints)

      ' Compares iso-curves taken one tolerance inside the start of both surfaces. A gap above
      ' tolerance means the side length differs from the frame length.
      Dim _Cur1 As Curve = _Strut0.IsoCurve(1, ivToleranceMillimeters)
      Dim _Cur2 As Curve = _SrfExtSide.IsoCurve(1, ivToleranceMillimeters)

      _ObjAttr.ObjectColor = Drawing.Color.MidnightBlue

      If Math.Abs(_Cur1.GetLength - _Cur2.GetLength) > ivToleranceMillimeters Then

        ' A frame longer than the side cannot be matched and aborts the run. Otherwise the side
        ' curve is cut at its end down to LineB's length; for example, a 120 mm side with a 100 mm
        ' LineB loses 20 mm, and its surface is rebuilt.
        If _Cur1.GetLength > _Cur2.GetLength Then

          ' _Cur2 deve essere maggiore di _Cur1 per poter essere Trimmata...
          Throw New Exception("38cd481e-c25f-4d63-b27f-94a913ca7628; Curve.Trim = Nothing")

        Else

          ' Trimmo la Side ad una distanza pari alla differenza di lunghezze
          _FlatSideCrv = _FlatSideCrv.Trim(CurveEnd.End, _FlatSideCrv.GetLength - _LineB.Length)

          _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)
          _SrfExtSide = _SrfExtSide.Rebuild(3, 3, 5, ivCP.ControlPoints)

        End If

      End If

      ' -----------------------------------------------------

      _ObjAttr.ObjectColor = Drawing.Color.MidnightBlue

      _ObjAttr.ObjectColor = Drawing.Color.LightYellow

      ' -----------------------------------------------------
      ' Questo mi assicura che i due oggetti abbiano lo stesso spessore

      ' Recupero le Curve da confrontare...
      _Cur1 = _Strut0.IsoCurve(0, ivToleranceMillimeters)
      ' The iso-curves in the other direction compare depth. If they differ by more than
      ' tolerance, the depth line keeps its start and direction but takes _LineS's length, for
      ' example 30 mm becoming 25 mm, and the side surface is extruded again.
      _Cur2 = _SrfExtSide.IsoCurve(0, ivToleranceMillimeters)

      If Math.Abs(_Cur1.GetLength - _Cur2.GetLength) > ivToleranceMillimeters Then

        _LineToRight = New Line(_LineToRight.From, _LineToRight.Direction, _LineS.Length)

        _SrfExtSide = Surface.CreateExtrusion(_FlatSideCrv, _LineToRight.Direction)
        _SrfExtSide = _SrfExtSide.Rebuild(3, 3, 5, ivCP.ControlPoints)

      End If

      ' -----------------------------------------------------

      _Edges = _SrfExtSide.ToBrep.Edges

      ' Both surfaces must turn into a brep with four edges so that their edges can be paired by
      ' index.
      If _Edges Is Nothing OrElse _Edges.Count <> 4 Then Throw New Exception("071a6d83-5cb7-4ceb-9c0e-562e9eb8e3e2; Surface.ToBrep = Nothing")

      _EdgesMorphLimitBrp = _Strut0.ToBrep.Edges

      If _EdgesMorphLimitBrp Is Nothing OrElse _EdgesMorphLimitBrp.Count <> 4 Then Throw New Exception("5a5627d1-7e40-475f-a3c4-4fc7c35115fc; Surface.ToBrep = Nothing")

      ' Cerco l'orientamento di Strut0 più vicino alla Side
      Dim _Distance As Double() = {0, 0, 0, 0}

      ' Each _Distance slot sums, over the four edge indices, the gap between the start points of
      ' matching edges. Slot 0 is _Strut0 as is, 1 is reversed in u, 2 is reversed in v and 3 is
      ' reversed in both; the smallest sum marks the layout whose corners line up best with the
      ' side surface.
      For _Ei As Integer = 0 To _Edges.Count - 1

        _Distance(0) += _Edges(_Ei).PointAtStart.DistanceTo(_EdgesMorphLimitBrp(_Ei).PointAtStart)

      Next _Ei

      ' -----------------------------------------------------

      _EdgesMorphLimitBrp = [lib].rhino.net.lib_Cast.Surface(_Strut0.Duplicate).Reverse(0).ToBrep.Edges

      For _Ei As Integer = 0 To _Edges.Count - 1

        _Distance(1) += _Edges(_Ei).PointAtStart.DistanceTo(_EdgesMorphLimitBrp(_Ei).PointAtStart)

      Next _Ei

      ' -----------------------------------------------------

      _EdgesMorphLimitBrp = [lib].rhino.net.lib_Cast.Surface(_Strut0.Duplicate).Reverse(1).ToBrep.Edges

      For _Ei As Integer = 0 To _Edges.Count - 1

        _Distance(2) += _Edges(_Ei).PointAtStart.DistanceTo(_EdgesMorphLimitBrp(_Ei).PointAtStart)

      Next _Ei

      ' -----------------------------------------------------

      _EdgesMorphLimitBrp = [lib].rhino.net.lib_Cast.Surface(_Strut0.Duplicate).Reverse(0).Reverse(1).ToBrep.Edges

      For _Ei As Integer = 0 To _Edges.Count - 1

        _Distance(3) += _Edges(_Ei).PointAtStart.DistanceTo(_EdgesMorphLimitBrp(_Ei).PointAtStart)

      Next _Ei

      ' -----------------------------------------------------

      Dim _BoDistToBrp As Double = Double.MaxValue
      ' The strict comparison keeps the first minimum, so on a tie the earlier layout wins, and
      ' index 0 leaves _Strut0 unchanged.
      Dim _BoIndexBrp As Integer = -1

      For _Ci As Integer = 0 To _Distance.Length - 1

        If _BoDistToBrp > _Distance(_Ci) Then

          _BoDistToBrp = _Distance(_Ci)
          _BoIndexBrp = _Ci

        End If

      Next _Ci

      If _BoIndexBrp = 1 Then

        _Strut0 = _Strut0.Reverse(0)

      ElseIf _BoIndexBrp = 2 Then

        _Strut0 = _Strut0.Reverse(1)

      ElseIf _BoIndexBrp = 3 Then

        _Strut0 = _Strut0.Reverse(0)
        _Strut0 = _Strut0.Reverse(1)

      End If

      _ObjAttr.ObjectColor = Drawing.Color.Brown

      ' Verifico dove punta la Normale
      _BottomXAxis = _Strut0.NormalAt(0, 0)

      ' The angles of the normal at (0,0) and of its reverse to world Z show which way the
      ' rectangle faces. When the reversed normal is nearer to world Z, both surfaces are reworked
      ' below.
      Dim _AngleUp As Double = Vector3d.VectorAngle(_BottomXAxis, Vector3d.ZAxis)

      _BottomXAxis.Reverse()

      Dim _AngleDown As Double = Vector3d.VectorAngle(_BottomXAxis, Vector3d.ZAxis)

      ' Se la Normale punta verso il basso inverto le superfici
      If _AngleUp > _AngleDown Then

        ' Each surface is flipped as a brep and taken back from its face with u reversed. Giving
        ' both surfaces the same treatment keeps their parameter directions paired for the morph.
        With _Strut0.ToBrep

          .Flip()
          _Strut0 = .Faces.Item(0).DuplicateSurface.Reverse(0)

        End With

        With _SrfExtSide.ToBrep

          .Flip()
          _SrfExtSide = .Faces.Item(0).DuplicateSurface.Reverse(0)

        End With

      End If

      ' -----------------------------------------------------

      _SymbolMorph = New SporphSpaceMorph(_Strut0, _SrfExtSide) With {.PreserveStructure = False}

      ' -----------------------------------------------------

      ' Ricavo l'Oggetto Morfato...
      _ObjMorphed = _FlatBottom.Duplicate

      ' The morph maps geometry from _Strut0 onto _SrfExtSide. With PreserveStructure off it may
      ' change the control structure of what it bends. A duplicate of the flat bottom is morphed
      ' first.
      _SymbolMorph.Morph(_ObjMorphed)

      _CrvBottom = TryCast(_ObjMorphed, Curve)

      ' Effettuo la deformazione sugli oggetti selezionati...
      _GeoBase = New List(Of GeometryBase)

      If ivCP.ObjsToMorph IsNot Nothing AndAlso ivCP.ObjsToMorph.Count > 0 Then

        For _Ci As Integer = 0 To ivCP.ObjsToMorph.Count - 1

          ' Each target must still exist. A missing id aborts the whole run before anything is
          ' added, and only duplicates are morphed, so the sources keep their shape.
          Dim roObj As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.ObjsToMorph(_Ci))

          ' Verifica di consistenza...
          If roObj Is Nothing Then Throw New Exception("9b57860f-41a6-4713-b3b2-4d3df2f61f76; ObjectTable.FindId = Nothing")

          _ObjMorphed = roObj.Geometry.Duplicate()
          _SymbolMorph.Morph(_ObjMorphed)
          _GeoBase.Add(_ObjMorphed)

        Next _Ci

      End If

      ' Rilascio le risorse Locali...
      _SymbolMorph.Dispose()

      ' New objects take their source's attributes, so the flowed bottom matches the original
      ' bottom's layer and display. _GeoBase follows ObjsToMorph order, so index _Ci pairs each
      ' result with its source.
      _ObjAttr = Rhino.RhinoDoc.ActiveDoc.Objects.Find(ivCP.Bottom).Attributes

      Rhino.RhinoDoc.ActiveDoc.Objects.AddCurve(_CrvBottom, _ObjAttr)

      If ivCP.ObjsToMorph.Count > 0 Then

        For _Ci As Integer = 0 To ivCP.ObjsToMorph.Count - 1

          _ObjAttr = Rhino.RhinoDoc.ActiveDoc.Objects.Find(ivCP.ObjsToMorph(_Ci)).Attributes
          Rhino.RhinoDoc.ActiveDoc.Objects.Add(_GeoBase(_Ci), _ObjAttr)

        Next _Ci

      End If

      ' -----------------------------------------------------

      BottomFlow = Rhino.Commands.Result.Success

    Catch ex As Exception

      ' Any exception, including the tagged ones above, becomes Failure with its message, which
      ' cmd_BottomFlow rethrows and logs.
      iovErrorDescription = ex.Message

      BottomFlow = Rhino.Commands.Result.Failure

    End Try

  End Function

End Module
End Namespace
