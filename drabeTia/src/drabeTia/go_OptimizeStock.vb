' Fits blocks of stock material around a solid part in the active Rhino document by trying
' rotations of each stock about the X, Y and Z axes. The command first loads the saved settings.
' It then runs a modal settings dialog that can close and reopen for picks in the viewport. After
' that it saves the settings and opens a modeless worker dialog. SetupPart builds control points
' offset around the part, and OrientStock then evaluates rotations of one stock in parallel tasks
' through ComputeOrientation, CenterToPart and PullToPart, measuring clearance with the hair
' helpers; go_OptimizeStock_NoDialog shows that order. When the worker dialog closes with OK,
' AddBestResult places the best oriented copy of the stock on a layer next to the part's layer.
Imports System.Threading
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI
Imports [lib].net
Imports [lib].rhino.net
Imports drabeTia.Declares

Namespace drabeTia
''' <summary>
''' Holds one piece of state, the worker dialog in _Dialog; the other members work on their
''' arguments and the active Rhino document.
''' </summary>
Friend Module go_OptimizeStock

#Region " App "

  ''' <summary>
  ''' The single modeless worker dialog: DialogShow replaces it, DialogClosed reads its output and
  ''' DialogDispose closes it, so only one worker is open at a time.
  ''' </summary>
  Private _Dialog As wf_OptimizeStock_Worker

  ''' <summary>
  ''' Opens the OptimizeStock dialog window
  ''' </summary>
  ''' <returns>Returns Result.Nothing if the worker dialog was shown</returns>
  ''' <remarks>Called from Rhino RunCommand</remarks>
  Friend Function cmd_OptimizeStock() As Result

    ' Stays Failure unless the worker dialog is opened, so a cancelled settings dialog or any
    ' exception returns Failure to Rhino.
    Dim iResult As Result = Result.Failure

    ' Fetched before the Try so the catch can print a short message to the command line, while the
    ' detailed message goes to the event log.
    Dim iFailure As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")

    Try
      ' Starts from an empty selection so the picks the dialog can trigger begin with nothing
      ' selected.
      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      Dim FO As obj_OptimizeStock = Nothing
      ' Restores the last used settings from XML kept in the user settings; when parsing fails, a
      ' default object built with the True constructor is used instead.
      If obj_OptimizeStock.ParseXML(My.Settings.obj_OptimizeStock, FO) = False Then
        FO = New obj_OptimizeStock(True)
      End If
      ' AddBestResult later uses the command name as the title of its undo record.
      FO.CommandName = MyPlugin.LastCommand

      ' A blank return means the user accepted, the text Cancel means the user closed the dialog,
      ' and any other text is an error message from the dialog.
      Dim iDialogResult As String = dialog_OptimizeStock(FO)

      If String.IsNullOrWhiteSpace(iDialogResult) = False Then
        ' Cancel leaves the Try without logging, and iResult remains Failure.
        If iDialogResult = Result.Cancel.ToString Then Exit Try
        Throw New Exception("ce8ae5d9-3a3f-4f87-a50d-5d1b22b14e7b; dialog_OptimizeStock: " & iDialogResult)
      End If

      ' FO is passed ByRef and is replaced by a copy of the dialog settings on OK, so it is
      ' checked again here before use.
      If FO Is Nothing OrElse FO.IsValid = False Then
        Throw New Exception("0525fca0-d6e9-4f63-a7d3-c2b4d7fb4d5f; obj_OptimizeStock.IsValid = False")
      End If

      ' Saving before the worker opens keeps these settings for the next run even if the
      ' optimization is abandoned later.
      My.Settings.obj_OptimizeStock = FO.ToXML(MyPlugin.ToleranceMillimetersResolution)
      My.Settings.Save()

      ' Opens the worker modelessly and returns at once; the result is placed later, in
      ' DialogClosed.
      DialogShow(FO, pStocksLibrary)

      ' The document is not changed by this command call itself; any change comes later from the
      ' closed worker.
      iResult = Result.Nothing

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(cmd_OptimizeStock))
      Rhino.RhinoApp.WriteLine(iFailure)
    End Try

    Return iResult

  End Function

  ''' <summary>
  ''' Shows the OptimizeStock dialog window
  ''' </summary>
  ''' <param name="iovOptimizeStock">iovOptimizeStock</param>
  ''' <returns>Nothing if successful</returns>
  Friend Function dialog_OptimizeStock(ByRef iovOptimizeStock As obj_OptimizeStock) As String

    ' Stays Nothing only when the user accepts with OK, which is the success signal
    ' cmd_OptimizeStock checks.
    Dim rc As String = Nothing
    Dim dialog As wf_OptimizeStock = Nothing

    Try

      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      ' One dialog instance is reused across the loop so its state survives being hidden and shown
      ' again for picks.
      dialog = New wf_OptimizeStock(iovOptimizeStock)

      ' Each pass shows the dialog modally; a non-OK close with a known OutputFlag runs the
      ' matching pick in the viewport while the dialog is hidden, and the loop then shows the
      ' dialog again.
      Do
        dialog.ShowDialog(MyPlugin.RhinoWindow)

        If dialog.DialogResult <> DialogResult.OK Then

          Select Case dialog.OutputFlag

            Case "Stock_Select"
              dialog.OptimizeStock.Stock_Select()

            Case "LastOrientation_Select"
              dialog.OptimizeStock.LastOrientation_Select()

            Case "Object_Select"

              ' The object pick runs only when InputObject is a list holding exactly one stock
              ' item; any other input falls through and the dialog is shown again.
              If dialog.InputObject Is Nothing = False Then
                If TypeOf dialog.InputObject Is List(Of Object) Then
                  Dim iInputList As List(Of Object) = CType(dialog.InputObject, List(Of Object))
                  If iInputList.Count = 1 Then
                    If TypeOf iInputList(0) Is obj_StockItem Then
                      DirectCast(iInputList(0), obj_StockItem).Object_Select()
                    End If
                  End If
                End If
              End If

            ' Any other flag, including a plain close, ends the loop, and the method then returns
            ' the Cancel text.
            Case Else
              Exit Do

          End Select

        Else

          ' Copies the accepted settings into the caller's ByRef object; Exit Try skips the Cancel
          ' assignment, so rc stays Nothing.
          iovOptimizeStock = New obj_OptimizeStock(dialog.OptimizeStock)
          Exit Try

        End If

      Loop

      ' Reached only through Exit Do, the non-OK path without a pick flag.
      rc = Result.Cancel.ToString

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(dialog_OptimizeStock))
      rc = ex.Message
    End Try

    ' Runs on every path, errors included, so the modal form is released before returning and
    ' Rhino gets focus back.
    If dialog IsNot Nothing Then dialog.Dispose()
    Rhino.RhinoApp.SetFocusToMainWindow()

    Return rc

  End Function

  ''' <summary>
  ''' Moves the BEST orientation result to a new unique layer
  ''' </summary>
  ''' <param name="ivCP">ivCP</param>
  ''' <param name="ivStocks">ivStocks</param>
  ''' <param name="ivResultList">ivResultList</param>
  ''' <returns>Nothing if successful</returns>
  Private Function AddBestResult(ByVal ivCP As obj_OptimizeStock, ByVal ivStocks As obj_StockList, ByVal ivResultList As obj_OptimizeStockResultList) As String

    ' Nothing means success, including the cases where there is no best result or no matching
    ' stock and nothing is added.
    Dim rc As String = Nothing

    ' Ends any open undo record and clears undo records at the current serial number, then opens a
    ' new record named after the command so the added stock can be undone as one step; that record
    ' is closed after the Try on every path.
    Rhino.RhinoDoc.ActiveDoc.EndUndoRecord(Rhino.RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber)
    Rhino.RhinoDoc.ActiveDoc.ClearUndoRecords(Rhino.RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber, True)
    Dim iUndoSN As UInt32 = Rhino.RhinoDoc.ActiveDoc.BeginUndoRecord(ivCP.CommandName)

    Try
      ' Picks the best rotation in this result list, judged against the required minimum stock and
      ' the document tolerance.
      Dim iBestResult As obj_OptimizeStockResultItem = ivResultList.GetBestResult(ivCP.MinimumStock, MyPlugin.ToleranceMillimeters)
      If iBestResult Is Nothing Then Exit Try

      ' The result list Id is the stock Id set in OrientStock, which maps the result back to its
      ' stock in the list passed in.
      Dim iToStockId As Integer = ivStocks.IndexOf(ivResultList.Id)
      If iToStockId < 0 Then Exit Try

      ' Used to clone the stock layer and the object attributes through JSON, so new objects are
      ' edited instead of the stored stock definitions.
      Dim iSerializationOptions As New Rhino.FileIO.SerializationOptions

      ' Add layer
      Dim iToLayerIndex As Integer = Rhino.RhinoDoc.ActiveDoc.Layers.CurrentLayerIndex
      ' If the part object is not found, the stock goes to the current layer.
      Dim PartObjSrc As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Part)
      If PartObjSrc IsNot Nothing Then
        Dim NewLayer As Rhino.DocObjects.Layer = CType(Rhino.Runtime.CommonObject.FromJSON(ivStocks(iToStockId).Layer.ToJSON(iSerializationOptions)), Rhino.DocObjects.Layer)
        ' When the part's layer has a parent, the stock layer is placed beside the part layer
        ' under that parent, e.g. a part on Job::Parts gives Job::StockLayerName; an existing
        ' layer with that full path is reused.
        Dim PartLayerSrcParent As Rhino.DocObjects.Layer = Rhino.RhinoDoc.ActiveDoc.Layers(PartObjSrc.Attributes.LayerIndex).ParentLayer(False)
        If PartLayerSrcParent IsNot Nothing Then
          iToLayerIndex = Rhino.RhinoDoc.ActiveDoc.Layers.FindByFullPath(PartLayerSrcParent.FullPath & Rhino.DocObjects.ModelComponent.NamePathSeparator & ivStocks(iToStockId).Layer.Name, -1)
          If iToLayerIndex < 0 Then
            NewLayer.ParentLayerId = PartLayerSrcParent.Id
            iToLayerIndex = Rhino.RhinoDoc.ActiveDoc.Layers.Add(NewLayer)
            If iToLayerIndex < 0 Then Throw New Exception("c86c873b-d0d0-42dd-9f6a-e3fdd6e62db4; LayerTable.Add = False")
          End If
        Else
          ' A part on a top level layer gets a top level stock layer, which is found by name or
          ' added.
          iToLayerIndex = Rhino.RhinoDoc.ActiveDoc.Layers.FindByFullPath(NewLayer.Name, -1)
          If iToLayerIndex < 0 Then
            iToLayerIndex = Rhino.RhinoDoc.ActiveDoc.Layers.Add(NewLayer)
            If iToLayerIndex < 0 Then Throw New Exception("8ba4c85a-f541-43e3-bb9d-687d52c95cd2; LayerTable.Add = False")
          End If
        End If
      End If

      ' Add obj
      Dim Attribs As Rhino.DocObjects.ObjectAttributes = CType(Rhino.Runtime.CommonObject.FromJSON(ivStocks(iToStockId).ObjectAttributes.ToJSON(iSerializationOptions)), Rhino.DocObjects.ObjectAttributes)
      ' The cloned attributes keep everything from the stock definition except the layer, which is
      ' set to the layer found or created above.
      Attribs.LayerIndex = iToLayerIndex
      Dim iNewBrep As Rhino.Geometry.Brep = ivStocks(iToStockId).Brep.DuplicateBrep
      ' Two plane to plane transforms are applied in order, first the result list's orientation
      ' plane and then the best result's plane, which holds the rotation, centering and pulling
      ' found in ComputeOrientation.
      Dim iTransform As Rhino.Geometry.Transform = Rhino.Geometry.Transform.PlaneToPlane(Rhino.Geometry.Plane.WorldXY, ivResultList.OrientationPlane)
      If iNewBrep.Transform(iTransform) = False Then Throw New Exception("77b50c49-5987-49a0-bf63-511c93e6c672; Transform.PlaneToPlane = False")
      iTransform = Rhino.Geometry.Transform.PlaneToPlane(Rhino.Geometry.Plane.WorldXY, iBestResult.OrientationPlane)
      If iNewBrep.Transform(iTransform) = False Then Throw New Exception("f4437007-8630-4cd6-b4b8-2cc4a1737015; Transform.PlaneToPlane = False")
      ' Adds the duplicate, so the stock brep in the list keeps its original position.
      Rhino.RhinoDoc.ActiveDoc.Objects.AddBrep(iNewBrep, Attribs)
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(go_OptimizeStock))
      rc = ex.Message
    End Try

    ' Closes the undo record opened above, even when an exception was caught.
    Rhino.RhinoDoc.ActiveDoc.EndUndoRecord(iUndoSN)

    Return rc

  End Function

#End Region

#Region " NoDialog "

  ''' <summary>
  ''' Orients the stocks curve guided to/over the part
  ''' </summary>
  ''' <param name="ivCP">ivCP</param>
  ''' <param name="ivStocks">ivStocks</param>
  ''' <returns>Nothing if successful</returns>
  Private Function go_OptimizeStock_NoDialog(ByVal ivCP As obj_OptimizeStock, ByVal ivStocks As obj_StockList) As String

    ' Nothing on success; otherwise the message of the first failure.
    Dim rc As String = Nothing

    Try

      Dim iObjAttribs As New ObjectAttributes
      iObjAttribs.ColorSource = ObjectColorSource.ColorFromObject

      Dim iToleranceMillimeters As Double = MyPlugin.ToleranceMillimeters
      Dim iPartBrep As Rhino.Geometry.Brep = Nothing
      Dim iPartMP As Rhino.Geometry.VolumeMassProperties = Nothing
      Dim iControlPointsWithOffset As List(Of Rhino.Geometry.Point3d) = Nothing
      Dim iControlPointsOnPart As List(Of Rhino.Geometry.Point3d) = Nothing
      ' The part is prepared once, and the same control points are reused for every stock below
      ' because they depend only on the part and the settings.
      rc = SetupPart(ivCP, iPartBrep, iPartMP, iControlPointsOnPart, iControlPointsWithOffset)
      If String.IsNullOrWhiteSpace(rc) = False Then
        Throw New Exception(rc)
      End If

      For i2 As Integer = 0 To ivCP.CheckedStocks.Count - 1
        ' Each checked stock is looked up in the stock library; entries not found there are
        ' skipped without error.
        Dim iStockIndex As Integer = pStocksLibrary.IndexOf(ivCP.CheckedStocks(i2))
        If iStockIndex < 0 Then Continue For
        OrientStock(ivCP, pStocksLibrary(iStockIndex), iPartBrep, iPartMP, iControlPointsOnPart, iControlPointsWithOffset, MyPlugin.ToleranceMillimeters, MyPlugin.AngleToleranceDegrees)
      Next

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(go_OptimizeStock_NoDialog))
      rc = ex.Message
    End Try

    Return rc

  End Function

#End Region

#Region " Internal "

  ''' <summary>
  ''' Prepares for orientation
  ''' </summary>
  ''' <param name="ivCP">ivCP</param>
  ''' <param name="iovPartBrep">iovPartBrep</param>
  ''' <param name="iovPartMP">iovPartMP</param>
  ''' <param name="iovControlPointsOnPart">iovControlPointsOnPart</param>
  ''' <param name="iovControlPointsWithOffset">iovControlPointsWithOffset</param>
  ''' <returns>Nothing if successful</returns>
  Friend Function SetupPart(ByVal ivCP As obj_OptimizeStock,
                            ByRef iovPartBrep As Brep,
                            ByRef iovPartMP As VolumeMassProperties,
                            ByRef iovControlPointsOnPart As List(Of Point3d),
                            ByRef iovControlPointsWithOffset As List(Of Point3d)) As String

    ' Nothing on success; on failure it holds the exception message, and the ByRef outputs may be
    ' only partly set.
    Dim rc As String = Nothing

    Try

      ' The offset unit is the document tolerance but at least 0.1, e.g. a tolerance of 0.01 gives
      ' 0.1.
      Dim iMinimumOffsetMagnitude As Double = MyPlugin.ToleranceMillimeters
      If iMinimumOffsetMagnitude < 0.1 Then iMinimumOffsetMagnitude = 0.1

      Dim iObjSrc As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(ivCP.Part)
      If iObjSrc Is Nothing Then Throw New Exception("bb1dc0e9-491f-47d2-bbc7-eec4d8be4197; ObjectTable.FindId = Nothing")
      iovPartBrep = lib_Cast.Brep(iObjSrc)
      iovPartMP = VolumeMassProperties.Compute(iovPartBrep)
      ' These mass properties supply the part centroid for placing each stock and the part volume
      ' for the usage percentage.
      If iovPartMP Is Nothing Then Throw New Exception("c63cf3df-4aa4-4de8-9fc1-58f971a7490b; VolumeMassProperties.Compute = Nothing")

      ' The part is meshed with default settings and the pieces are joined into one mesh; merging
      ' identical vertices and recomputing face normals gives the offset a single connected mesh.
      Dim iMesh As Mesh() = Mesh.CreateFromBrep(iovPartBrep, MeshingParameters.Default)
      If iMesh Is Nothing OrElse iMesh.Length = 0 Then Throw New Exception("3fe2ec4d-a9c6-4c73-9f6d-fe0a5c926512; Mesh.CreateFromBrep = Nothing")

      Dim iMeshAppended As New Mesh
      For Each iMeshItem As Mesh In iMesh
        iMeshAppended.Append(iMeshItem)
      Next
      iMeshAppended.Vertices.CombineIdentical(True, True)
      iMeshAppended.FaceNormals.ComputeFaceNormals()

      ' The offset distance is the required minimum stock, raised to the unit if smaller, plus
      ' five units of margin, e.g. MinimumStock 2 with a unit of 0.1 gives 2 + 0.5 = 2.5.
      Dim iControlPointsOffSet As Double = ivCP.MinimumStock
      If iControlPointsOffSet < iMinimumOffsetMagnitude Then iControlPointsOffSet = iMinimumOffsetMagnitude
      Dim iControlPointsOffSetTotal As Double = iControlPointsOffSet + iMinimumOffsetMagnitude * 5
      ' Offset moves against the vertex normals, so the negative sign offsets out of the part.
      Dim iMeshAppendedOffset As Mesh = iMeshAppended.Offset(-iControlPointsOffSetTotal)
      If iMeshAppendedOffset Is Nothing Then Throw New Exception("46848a68-ce28-468f-9803-121b14be5fc5; Mesh.Offset = Nothing")
      ' Quad remeshing at TargetEdgeLength = ControlStep spaces the control points about one step
      ' apart, with adaptive sizing, hard edge detection and guide curve influence turned off.
      Dim iQuadRemeshParameters As New QuadRemeshParameters
      iQuadRemeshParameters.TargetEdgeLength = ivCP.ControlStep
      iQuadRemeshParameters.AdaptiveSize = 0
      iQuadRemeshParameters.DetectHardEdges = False
      iQuadRemeshParameters.GuideCurveInfluence = 0
      iQuadRemeshParameters.PreserveMeshArrayEdgesMode = 0
      Dim iMeshQuadRemesh As Mesh = iMeshAppendedOffset.QuadRemesh(iQuadRemeshParameters)
      If iMeshQuadRemesh Is Nothing Then Throw New Exception("dc13d016-22d9-4d2e-a93b-a6570a0e0d9f; Mesh.QuadRemesh = Nothing")

      ' Each remeshed vertex becomes a control point lying about the offset distance outside the
      ' part.
      iovControlPointsWithOffset = ToPoint3dList(iMeshQuadRemesh)
      If iovControlPointsWithOffset Is Nothing Then Throw New Exception("a4da4ee6-1a05-411e-b7fb-05158328e6e7; ToPoint3dList = Nothing")
      ' Each offset point is projected to its closest point on the part brep, so the two lists
      ' keep the same order and index k pairs a point on the part with its offset point.
      iovControlPointsOnPart = New List(Of Point3d)
      For k As Integer = 0 To iovControlPointsWithOffset.Count - 1
        Dim iControlPointOn As Point3d = iovPartBrep.ClosestPoint(iovControlPointsWithOffset(k))
        iovControlPointsOnPart.Add(iControlPointOn)
      Next

    Catch ex As Exception
      rc = ex.Message
    End Try

    Return rc

  End Function

  ''' <summary>
  ''' Orients the stocks curve guided to/over the part
  ''' </summary>
  ''' <param name="ivCP">ivCP</param>
  ''' <param name="ivStock">ivStock</param>
  ''' <param name="ivPartBrep">Brep</param>
  ''' <param name="ivPartMP">ivPartMP</param>
  ''' <param name="ivControlPointsOnPart">ivControlPointsOnPart</param>
  ''' <param name="ivControlPointsWithOffset">ivControlPointsWithOffset</param>
  ''' <returns>obj_OptimizeStockResultList</returns>
  Friend Function OrientStock(ByVal ivCP As obj_OptimizeStock,
                              ByVal ivStock As obj_StockItem,
                              ByVal ivPartBrep As Brep,
                              ByVal ivPartMP As VolumeMassProperties,
                              ByVal ivControlPointsOnPart As List(Of Point3d),
                              ByVal ivControlPointsWithOffset As List(Of Point3d),
                              ByVal ivToleranceMillimeters As Double,
                              ByVal ivAngleToleranceDegrees As Double,
                              Optional ByVal optCancellationToken As CancellationTokenSource = Nothing,
                              Optional ByVal optAsyncReport As obj_String_AsyncReport = Nothing) As obj_OptimizeStockResultList

    ' Built with True; this method fills in Id, the results, Usage and ResultType, but on
    ' cancellation it returns what was collected so far without setting ResultType.
    Dim rcOptimizeStockResultList As New obj_OptimizeStockResultList(True)

    Try

      If ivCP Is Nothing Then Exit Try
      If ivStock Is Nothing Then Exit Try

      Dim iObjAttribs As New ObjectAttributes

      iObjAttribs.ColorSource = ObjectColorSource.ColorFromObject

      ' The Id ties this result list back to its stock when AddBestResult looks the stock up.
      rcOptimizeStockResultList.Id = ivStock.Id

      ' asyncTime and asyncCounter limit progress reports to at most one every 250 milliseconds;
      ' the counter counts evaluated orientations across both phases.
      Dim asyncTime As DateTime = Now
      Dim asyncCounter As Integer = 0

      ' Coarse phase: every combination of the X, Y and Z step values is evaluated, so the number
      ' of tasks is the product of the three list lengths.
      Dim Step_X As List(Of Double) = lib_Math.GetSteps(-ivCP.XAxis, ivCP.XAxis, ivCP.Increment, 5)
      Dim Step_Y As List(Of Double) = lib_Math.GetSteps(-ivCP.YAxis, ivCP.YAxis, ivCP.Increment, 5)
      Dim Step_Z As List(Of Double) = lib_Math.GetSteps(-ivCP.ZAxis, ivCP.ZAxis, ivCP.Increment, 5)

      ' Each task gets its own copies of the stock, the part brep and both point lists, because
      ' ComputeOrientation moves the stock it is given; only the part mass properties are shared
      ' between tasks.
      Dim taskList As New List(Of Object)
      For s_x As Double = 0 To Step_X.Count - 1
        For s_y As Double = 0 To Step_Y.Count - 1
          For s_z As Double = 0 To Step_Z.Count - 1
            ' On cancellation, Exit Try returns at once with the results gathered so far.
            If Not optCancellationToken Is Nothing AndAlso optCancellationToken.IsCancellationRequested Then Exit Try
            Dim _RX As Double = Step_X(CInt(s_x))
            Dim _RY As Double = Step_Y(CInt(s_y))
            Dim _RZ As Double = Step_Z(CInt(s_z))
            Dim _stockItem As obj_StockItem = New obj_StockItem(ivStock)
            Dim _partBrep As Brep = ivPartBrep.DuplicateBrep
            Dim _controlPointsOnPart As New List(Of Point3d)
            _controlPointsOnPart.AddRange(ivControlPointsOnPart)
            Dim _controlPoints As New List(Of Point3d)
            _controlPoints.AddRange(ivControlPointsWithOffset)
            ' The lambda captures the locals declared inside this iteration, so each task keeps
            ' its own angles and copies.
            Dim iTask = Task.Factory.StartNew(Function() ComputeOrientation(_stockItem, _partBrep, ivPartMP, _controlPointsOnPart, _controlPoints, _RX, _RY, _RZ, ivToleranceMillimeters, ivAngleToleranceDegrees))
            taskList.Add(iTask)
          Next
        Next
      Next
      ' Tasks are awaited in creation order while later tasks keep running, and only results that
      ' are not Nothing are kept; Nothing means the orientation failed or left a point on the part
      ' outside the stock.
      For i As Integer = 0 To taskList.Count - 1
        If Not optCancellationToken Is Nothing AndAlso optCancellationToken.IsCancellationRequested Then Exit Try
        asyncCounter += 1
        If Not optAsyncReport Is Nothing Then
          If (Now - asyncTime).TotalMilliseconds >= 250 Then
            optAsyncReport.Report.Progress = asyncCounter.ToString
            optAsyncReport.Progress.Report(optAsyncReport.Report)
            asyncTime = Now
          End If
        End If
        taskList(i).Wait()
        If Not taskList(i).Result Is Nothing Then
          rcOptimizeStockResultList.Add(taskList(i).Result)
        End If
        taskList(i).Dispose()
      Next

      ' Refinement phase: starting from the best coarse result, each pass sweeps one axis at a
      ' time over its full range while holding the other two at the last best angles.
      Dim LastResult As obj_OptimizeStockResultItem = rcOptimizeStockResultList.GetBestResult(ivCP.MinimumStock, ivToleranceMillimeters)
      Dim SearchRange As List(Of Double())
      Dim BestResult As obj_OptimizeStockResultItem

      Do

        SearchRange = New List(Of Double())
        ' If the coarse phase gave no usable result, the sweeps start from the middle of each
        ' range as returned by MiddleRange.
        If LastResult Is Nothing Then
          Dim StartX As Double = lib_Math.MiddleRange(-ivCP.XAxis, ivCP.XAxis, ivCP.Increment)
          Dim StartY As Double = lib_Math.MiddleRange(-ivCP.YAxis, ivCP.YAxis, ivCP.Increment)
          Dim StartZ As Double = lib_Math.MiddleRange(-ivCP.ZAxis, ivCP.ZAxis, ivCP.Increment)
          For d2 As Double = -ivCP.XAxis To ivCP.XAxis Step ivCP.Increment
            ' IndexOf with the angle tolerance skips combinations already evaluated, so each pass
            ' adds only new orientations, e.g. a range of 90 with Increment 30 sweeps X over −90,
            ' −60, −30, 0, 30, 60 and 90, minus any already known.
            If rcOptimizeStockResultList.IndexOf(d2, StartY, StartZ, ivAngleToleranceDegrees) < 0 Then SearchRange.Add(New Double() {d2, StartY, StartZ})
          Next
          For d2 As Double = -ivCP.YAxis To ivCP.YAxis Step ivCP.Increment
            If rcOptimizeStockResultList.IndexOf(StartX, d2, StartZ, ivAngleToleranceDegrees) < 0 Then SearchRange.Add(New Double() {StartX, d2, StartZ})
          Next
          For d2 As Double = -ivCP.ZAxis To ivCP.ZAxis Step ivCP.Increment
            If rcOptimizeStockResultList.IndexOf(StartX, StartY, d2, ivAngleToleranceDegrees) < 0 Then SearchRange.Add(New Double() {StartX, StartY, d2})
          Next
        Else
          For d2 As Double = -ivCP.XAxis To ivCP.XAxis Step ivCP.Increment
            If rcOptimizeStockResultList.IndexOf(d2, LastResult.RY, LastResult.RZ, ivAngleToleranceDegrees) < 0 Then SearchRange.Add(New Double() {d2, LastResult.RY, LastResult.RZ})
          Next
          For d2 As Double = -ivCP.YAxis To ivCP.YAxis Step ivCP.Increment
            If rcOptimizeStockResultList.IndexOf(LastResult.RX, d2, LastResult.RZ, ivAngleToleranceDegrees) < 0 Then SearchRange.Add(New Double() {LastResult.RX, d2, LastResult.RZ})
          Next
          For d2 As Double = -ivCP.ZAxis To ivCP.ZAxis Step ivCP.Increment
            If rcOptimizeStockResultList.IndexOf(LastResult.RX, LastResult.RY, d2, ivAngleToleranceDegrees) < 0 Then SearchRange.Add(New Double() {LastResult.RX, LastResult.RY, d2})
          Next
        End If

        ' Candidates in each refinement pass get independent copies and are collected exactly as
        ' in the coarse phase.
        taskList = New List(Of Object)
        For s As Integer = 0 To SearchRange.Count - 1
          If Not optCancellationToken Is Nothing AndAlso optCancellationToken.IsCancellationRequested Then Exit Try
          Dim _RX As Double = SearchRange(s)(0)
          Dim _RY As Double = SearchRange(s)(1)
          Dim _RZ As Double = SearchRange(s)(2)
          Dim _stockItem As obj_StockItem = New obj_StockItem(ivStock)
          Dim _partBrep As Brep = ivPartBrep.DuplicateBrep
          Dim _controlPointsOnPart As New List(Of Point3d)
          _controlPointsOnPart.AddRange(ivControlPointsOnPart)
          Dim _controlPoints As New List(Of Point3d)
          _controlPoints.AddRange(ivControlPointsWithOffset)
          Dim iTask = Task.Factory.StartNew(Function() ComputeOrientation(_stockItem, _partBrep, ivPartMP, _controlPointsOnPart, _controlPoints, _RX, _RY, _RZ, ivToleranceMillimeters, ivAngleToleranceDegrees))
          taskList.Add(iTask)
        Next
        For i As Integer = 0 To taskList.Count - 1
          If Not optCancellationToken Is Nothing AndAlso optCancellationToken.IsCancellationRequested Then Exit Try
          asyncCounter += 1
          If Not optAsyncReport Is Nothing Then
            If (Now - asyncTime).TotalMilliseconds >= 250 Then
              optAsyncReport.Report.Progress = asyncCounter.ToString
              optAsyncReport.Progress.Report(optAsyncReport.Report)
              asyncTime = Now
            End If
          End If
          taskList(i).Wait()
          If Not taskList(i).Result Is Nothing Then
            rcOptimizeStockResultList.Add(taskList(i).Result)
          End If
          taskList(i).Dispose()
        Next

        ' The loop stops when there is no best result or the best angles equal those of the
        ' previous pass, which also happens when a pass adds no better candidate.
        BestResult = rcOptimizeStockResultList.GetBestResult(ivCP.MinimumStock, ivToleranceMillimeters)
        If BestResult Is Nothing OrElse (LastResult IsNot Nothing AndAlso BestResult.RX = LastResult.RX AndAlso BestResult.RY = LastResult.RY AndAlso BestResult.RZ = LastResult.RZ) Then Exit Do
        LastResult = BestResult

      Loop

      ' Unfit means no evaluated orientation kept every point on the part inside the stock.
      If BestResult Is Nothing Then
        rcOptimizeStockResultList.ResultType = obj_OptimizeStockResultList.eResultType.Unfit
      Else

        ' Usage is the percentage of the stock volume taken up by the part, e.g. a part volume of
        ' 400 in a stock volume of 1000 gives 40.
        rcOptimizeStockResultList.Usage = ivPartMP.Volume / ivStock.MassProperties.Volume * 100
        ' Success needs the smallest clearance, plus the tolerance, to reach the minimum stock,
        ' e.g. with minimum 2 and tolerance 0.01, a clearance of 1.995 is Success while 1.9 is
        ' Partial.
        If BestResult.Minimum + ivToleranceMillimeters >= ivCP.MinimumStock Then
          rcOptimizeStockResultList.ResultType = obj_OptimizeStockResultList.eResultType.Success
        Else
          rcOptimizeStockResultList.ResultType = obj_OptimizeStockResultList.eResultType.Partial
        End If
      End If

    Catch ex As Exception
      ' Any exception marks the list as Error and is logged; results gathered before it stay in
      ' the list.
      rcOptimizeStockResultList.ResultType = obj_OptimizeStockResultList.eResultType.Error
      MyPlugin.LogEvent(ex.Message, NameOf(OrientStock))
    End Try

    Return rcOptimizeStockResultList

  End Function

  ''' <summary>
  ''' Matches DialogDispose so it can be passed to Control.Invoke when the worker form must be
  ''' disposed on its own thread.
  ''' </summary>
  Private Delegate Sub Delegate_Dialog_Dispose()

#End Region

#Region " Fagaal "

  ''' <summary>
  ''' Shows the OptimizeStock Rhino dialog window
  ''' </summary>
  ''' <param name="ivCP">obj_OptimizeStock</param>
  ''' <param name="iovStocks">obj_StockList</param>
  ''' <remarks>Application is hosted by Rhino forms</remarks>
  Private Sub DialogShow(ivCP As obj_OptimizeStock, ByRef iovStocks As obj_StockList)

    Try

      ' Only one worker dialog exists at a time, so an earlier one is closed and disposed first.
      If _Dialog IsNot Nothing Then DialogDispose()
      _Dialog = New wf_OptimizeStock_Worker(ivCP, iovStocks)

      ' Show returns at once, so results come back only through this FormClosed handler.
      AddHandler _Dialog.FormClosed, AddressOf DialogClosed

      _Dialog.Show(MyPlugin.RhinoWindow)

    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Returns the OptimizeStock dialog output to Rhino
  ''' </summary>
  ''' <param name="sender">sender</param>
  ''' <param name="e">e</param>
  Private Sub DialogClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)

    Try

      ' The orientation result, the stocks and the settings are copied out before DialogDispose
      ' disposes the form.
      Dim fr As New obj_OptimizeStockResultList(_Dialog.OrientationResult)
      Dim iStocks As New obj_StockList(_Dialog.Stocks)
      Dim FO As New obj_OptimizeStock(_Dialog.OptimizeStock)

      Dim iResult As System.Windows.Forms.DialogResult = _Dialog.DialogResult

      DialogDispose()

      If _Dialog.DialogResult <> DialogResult.OK Then Exit Try

      ' An OK close needs a valid result list; otherwise the error is logged and nothing is added.
      If fr Is Nothing OrElse fr.IsValid = False Then
        Throw New Exception("3c223e59-3748-4e98-aa72-e6a0c54e641c; obj_OptimizeStockResultItem.IsValid = False")
      End If

      ' Adds the best oriented stock to the document; any error text it returns is rethrown so it
      ' is logged here.
      Dim iResult_AddBestResult As String = AddBestResult(FO, iStocks, fr)
      If String.IsNullOrWhiteSpace(iResult_AddBestResult) = False Then Throw New Exception(iResult_AddBestResult)

    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, NameOf(DialogClosed))
    End Try

    If _Dialog IsNot Nothing Then DialogDispose()

  End Sub

  Private Sub DialogDispose()

    Try
      If _Dialog Is Nothing Then Exit Try

      ' When called from another thread, the call is marshalled onto the form's thread and this
      ' call returns, and the invoked call does the work.
      If _Dialog.InvokeRequired Then
        _Dialog.Invoke(New Delegate_Dialog_Dispose(AddressOf DialogDispose))
        Exit Try
      End If

      ' The handler is removed before Close so that closing here does not run DialogClosed again.
      RemoveHandler _Dialog.FormClosed, AddressOf DialogClosed
      _Dialog.Close()
      _Dialog.Dispose()

    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' ComputeOrientation
  ''' </summary>
  ''' <param name="ivStock">ivStock</param>
  ''' <param name="ivPartBrep">ivPartBrep</param>
  ''' <param name="ivPartMP">ivPartMP</param>
  ''' <param name="ivCpOnPart">ivCpOnPart</param>
  ''' <param name="ivCpWithOffset">ivCpWithOffset</param>
  ''' <param name="rx">rx</param>
  ''' <param name="ry">ry</param>
  ''' <param name="rz">rz</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <param name="ivAngleToleranceDegrees">ivAngleToleranceDegrees</param>
  ''' <returns>obj_OptimizeStockResultItem, Nothing if not successful</returns>
  Private Function ComputeOrientation(ByVal ivStock As obj_StockItem, ByVal ivPartBrep As Brep, ByVal ivPartMP As VolumeMassProperties,
                                      ByVal ivCpOnPart As List(Of Point3d),
                                      ByVal ivCpWithOffset As List(Of Point3d),
                                      ByVal rx As Double, ByVal ry As Double, ByVal rz As Double,
                                      ByVal ivToleranceMillimeters As Double, ByVal ivAngleToleranceDegrees As Double) As obj_OptimizeStockResultItem

    Try

      Dim iObjAttribs As New ObjectAttributes
      iObjAttribs.ColorSource = ObjectColorSource.ColorFromObject

      ' The requested angles are stored on the result so that IndexOf and the refinement sweeps
      ' can match it later.
      Dim iResult As New obj_OptimizeStockResultItem(True) With {.RX = rx, .RY = ry, .RZ = rz}

      ' The candidate placement is built on a plane that starts as WorldXY, is rotated about the
      ' stock centroid around X, then Y, then Z, and is then moved so the stock centroid lands on
      ' the part centroid.
      Dim iPlaneTransform As Plane = Plane.WorldXY
      Dim iXform As Transform
      ' An angle smaller in size than the angle tolerance counts as zero and its rotation is
      ' skipped, e.g. with a tolerance of 1, rx = 0.5 adds no X rotation.
      If Math.Abs(rx) >= ivAngleToleranceDegrees Then
        iXform = Transform.Rotation(Rhino.RhinoMath.ToRadians(rx), Vector3d.XAxis, ivStock.MassProperties.Centroid)
        If iPlaneTransform.Transform(iXform) = False Then Exit Try
      End If
      If Math.Abs(ry) >= ivAngleToleranceDegrees Then
        iXform = Transform.Rotation(Rhino.RhinoMath.ToRadians(ry), Vector3d.YAxis, ivStock.MassProperties.Centroid)
        If iPlaneTransform.Transform(iXform) = False Then Exit Try
      End If
      If Math.Abs(rz) >= ivAngleToleranceDegrees Then
        iXform = Transform.Rotation(Rhino.RhinoMath.ToRadians(rz), Vector3d.ZAxis, ivStock.MassProperties.Centroid)
        If iPlaneTransform.Transform(iXform) = False Then Exit Try
      End If

      iXform = Transform.Translation(ivPartMP.Centroid - ivStock.MassProperties.Centroid)
      If iPlaneTransform.Transform(iXform) = False Then Exit Try
      ' Mapping WorldXY to the built plane moves the stock into the candidate position; from here
      ' the stock and the plane are always moved together, so the plane keeps describing where the
      ' stock sits.
      iXform = Transform.PlaneToPlane(Plane.WorldXY, iPlaneTransform)
      If ivStock.Transform(iXform) = False Then Exit Try

      ' Centering and then pulling adjust the position; if either step fails, the orientation is
      ' dropped.
      If CenterToPart(iPlaneTransform, ivStock, ivCpWithOffset, ivToleranceMillimeters) = False Then Exit Try
      If PullToPart(iPlaneTransform, ivStock, ivPartBrep, ivCpWithOffset, ivToleranceMillimeters) = False Then Exit Try

      Dim iStockBrep As Brep = ivStock.Brep.DuplicateBrep

      ' Rejects the orientation when any point on the part lies outside the stock by more than the
      ' tolerance; sorting by length and then reversing puts the longest outside line first.
      Dim iOutsideHair As List(Of Line) = GetOutsideHair(iStockBrep, ivCpOnPart, ivToleranceMillimeters)
      If iOutsideHair.Count > 0 Then
        iOutsideHair.Sort(Function(x, y) x.Length.CompareTo(y.Length))
        iOutsideHair.Reverse()
        If iOutsideHair.Item(0).Length > ivToleranceMillimeters Then Exit Try
      End If

      ' Clearance is measured from the stock surface to the part at each on-part control point;
      ' Minimum is the value OrientStock compares with MinimumStock.
      Dim iHair As List(Of Line) = GetHair(iStockBrep, ivPartBrep, ivCpOnPart, ivToleranceMillimeters)
      Dim iLineLengths As New List(Of Double)
      For i As Integer = 0 To iHair.Count - 1
        iLineLengths.Add(iHair.Item(i).Length)
      Next
      ' An empty hair list makes Min throw, and the catch turns that into a Nothing result.
      iResult.Minimum = iLineLengths.Min
      iResult.Maximum = iLineLengths.Max
      iResult.Average = iLineLengths.Average
      ' The final plane records the whole rotation and translation, which AddBestResult later
      ' reapplies to a fresh copy of the stock.
      iResult.OrientationPlane = iPlaneTransform

      Return iResult

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' Centers the stock to the part
  ''' </summary>
  ''' <param name="iovPlaneTransform">iovPlaneTransform</param>
  ''' <param name="iovStock">Brep</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>True if successful</returns>
  Private Function CenterToPart(ByRef iovPlaneTransform As Plane, ByRef iovStock As obj_StockItem, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As Boolean

    Try

      Dim iObjAttribs As New ObjectAttributes
      iObjAttribs.ColorSource = ObjectColorSource.ColorFromObject

      ' The loop continues only while the average hair gets shorter, so it ends once a move stops
      ' improving it.
      Dim BestAverage As Double = Double.MaxValue

      Do

        ' Each hair runs from the closest stock surface point to a control point, so moving by the
        ' average line's direction shifts the stock toward the control points on average.
        Dim iCurrentHair As List(Of Line) = GetHair(iovStock.Brep.DuplicateBrep, ivControlPoints, ivToleranceMillimeters)
        ' No hair, or a failure computing it, returns False and the orientation is dropped.
        If iCurrentHair Is Nothing OrElse iCurrentHair.Count = 0 Then Exit Try

        Dim iAverage As Line = lib_Geometry.LineAverage(iCurrentHair)

        ' The stock moves only while the average is longer than the tolerance and shorter than the
        ' best so far, e.g. averages of 3, 1.2 and 1.5 give two moves and stop on the third pass.
        If BestAverage > iAverage.Length AndAlso iAverage.Length > ivToleranceMillimeters Then

          Dim iXform As Transform = Transform.Translation(iAverage.Direction)

          'Move stock, Brep
          If iovStock.Transform(iXform) = False Then Exit Try
          'Move it's plane
          If iovPlaneTransform.Transform(iXform) = False Then Exit Try

          BestAverage = iAverage.Length

        Else

          Exit Do

        End If

      Loop

      Return True

    Catch ex As Exception
    End Try

    Return False

  End Function

  ''' <summary>
  ''' Pulls the stock to the part
  ''' </summary>
  ''' <param name="iovPlaneTransform">iovPlaneTransform</param>
  ''' <param name="iovStock">Brep</param>
  ''' <param name="ivPart">ivPart</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>True if successful</returns>
  Private Function PullToPart(ByRef iovPlaneTransform As Plane, ByRef iovStock As obj_StockItem, ByRef ivPart As Brep, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As Boolean

    Try

      Dim iObjAttribs As New ObjectAttributes
      iObjAttribs.ColorSource = ObjectColorSource.ColorFromObject

      ' Starts at the largest integer so the count test passes on the first pass.
      Dim LastCount As Integer = Int32.MaxValue

      Do

        ' Only control points outside the stock count; an empty list means the stock already
        ' encloses them all, so pulling is done.
        Dim iOutsideHair As List(Of Line) = GetOutsideHair(iovStock.Brep.DuplicateBrep, ivControlPoints, ivToleranceMillimeters)
        If iOutsideHair Is Nothing Then Exit Try
        If iOutsideHair.Count <= 0 Then Exit Do

        Dim iAverage As Line = lib_Geometry.LineAverage(iOutsideHair)
        ' Extending the end by twice the tolerance makes each move overshoot slightly, so points
        ' just outside are carried inside.
        iAverage.Extend(0, ivToleranceMillimeters * 2)

        ' The stock moves only while fewer points are outside than before and the extended average
        ' is longer than the tolerance, e.g. counts of 12, then 5, then 5 give two moves and stop
        ' on the third pass.
        If LastCount > iOutsideHair.Count AndAlso iAverage.Length > ivToleranceMillimeters Then

          Dim iXform As Transform = Transform.Translation(iAverage.Direction)

          'Move stock, Brep
          If iovStock.Transform(iXform) = False Then Exit Try
          'Move it's plane
          If iovPlaneTransform.Transform(iXform) = False Then Exit Try

          LastCount = iOutsideHair.Count

        Else

          Exit Do

        End If

      Loop

      Return True

    Catch ex As Exception
    End Try

    Return False

  End Function

  ''' <summary>
  ''' Returns all distance (hair) between stock and control points
  ''' </summary>
  ''' <param name="ivStock">ivStock</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>List(Of Line)</returns>
  Private Function GetHair(ByVal ivStock As Mesh, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As List(Of Line)

    Try

      Dim rc As New List(Of Line)

      ' Builds one line per control point, from the closest mesh point to the control point; any
      ' exception returns Nothing.
      For i As Integer = 0 To ivControlPoints.Count - 1

        Dim iSurfacePoint As Point3d = ivStock.ClosestPoint(ivControlPoints(i))

        Dim iLine As New Line(iSurfacePoint, ivControlPoints(i))
        rc.Add(iLine)

      Next

      Return rc

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' getHair
  ''' </summary>
  ''' <param name="ivStock">Brep</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>Nothing if not successful</returns>
  Private Function GetHair(ByVal ivStock As Brep, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As List(Of Line)

    Try

      Dim rc As New List(Of Line)

      ' Lines run from the stock surface to each control point, so each line's length is the
      ' distance and its direction points from the stock toward the point.
      For i As Integer = 0 To ivControlPoints.Count - 1

        Dim iSurfacePoint As Point3d = ivStock.ClosestPoint(ivControlPoints(i))

        Dim iLine As New Line(iSurfacePoint, ivControlPoints(i))
        rc.Add(iLine)

      Next

      Return rc

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' GetHair
  ''' </summary>
  ''' <param name="ivStock">ivStock</param>
  ''' <param name="ivPart">ivPart</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>Nothing if not successful</returns>
  Private Function GetHair(ByVal ivStock As Brep, ByVal ivPart As Brep, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As List(Of Line)

    Try

      Dim rc As New List(Of Line)

      ' Both ends are taken at the same control point, one on the stock and one on the part, so
      ' each length is the gap between stock and part near that point.
      For i As Integer = 0 To ivControlPoints.Count - 1

        Dim iSurfacePoint As Point3d = ivStock.ClosestPoint(ivControlPoints(i))
        Dim iPartPoint As Point3d = ivPart.ClosestPoint(ivControlPoints(i))

        Dim iLine As New Line(iSurfacePoint, iPartPoint)
        rc.Add(iLine)

      Next

      Return rc

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' Gets all distance (hair) between stock and control points that is outside the stock
  ''' </summary>
  ''' <param name="ivStock">ivStock</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>List(Of Line)</returns>
  Private Function GetOutsideHair(ByVal ivStock As Brep, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As List(Of Line)

    Try

      Dim rc As New List(Of Line)

      For i As Integer = 0 To ivControlPoints.Count - 1

        ' With strictlyIn set to True, a point within tolerance of the stock surface counts as
        ' outside, so points touching the surface are still reported.
        If ivStock.IsPointInside(ivControlPoints(i), ivToleranceMillimeters, True) Then Continue For

        Dim iSurfacePoint As Point3d = ivStock.ClosestPoint(ivControlPoints(i))

        Dim iLine As New Line(iSurfacePoint, ivControlPoints(i))
        rc.Add(iLine)

      Next

      Return rc

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' getHair
  ''' </summary>
  ''' <param name="ivStock">ivStock</param>
  ''' <param name="ivPart">ivPart</param>
  ''' <param name="ivControlPoints">ivControlPoints</param>
  ''' <param name="ivToleranceMillimeters">ivToleranceMillimeters</param>
  ''' <returns>Nothing if not successeful</returns>
  Private Function GetOutsideHair(ByVal ivStock As Brep, ByVal ivPart As Brep, ByVal ivControlPoints As List(Of Point3d), ByVal ivToleranceMillimeters As Double) As List(Of Line)

    Try

      Dim rc As New List(Of Line)

      For i As Integer = 0 To ivControlPoints.Count - 1

        ' Same inside test as the overload above, but each line ends at the part's closest point
        ' instead of at the control point.
        If ivStock.IsPointInside(ivControlPoints(i), ivToleranceMillimeters, True) Then Continue For

        Dim iSurfacePoint As Point3d = ivStock.ClosestPoint(ivControlPoints(i))
        Dim iPartPoint As Point3d = ivPart.ClosestPoint(ivControlPoints(i))

        Dim iLine As New Line(iSurfacePoint, iPartPoint)
        rc.Add(iLine)
        ' Each outside line and its control point are also added to the active document as
        ' objects.
        Rhino.RhinoDoc.ActiveDoc.Objects.AddLine(iLine)
        Rhino.RhinoDoc.ActiveDoc.Objects.AddPoint(ivControlPoints(i))

      Next

      Return rc

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

  ''' <summary>
  ''' Copies the mesh vertex positions into a list in vertex order, widening each vertex to Point3d;
  ''' returns Nothing for a null mesh or on an exception.
  ''' </summary>
  Private Function ToPoint3dList(ByVal ivMesh As Mesh) As List(Of Point3d)

    Try

      If ivMesh Is Nothing Then Exit Try

      Dim rc As New List(Of Point3d)

      For i As Integer = 0 To ivMesh.Vertices.Count - 1
        rc.Add(ivMesh.Vertices(i))
      Next

      Return rc

    Catch ex As Exception
    End Try

    Return Nothing

  End Function

#End Region

End Module
End Namespace
