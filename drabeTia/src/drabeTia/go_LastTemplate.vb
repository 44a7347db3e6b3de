' Places a last template in two stages. cmd_LastTemplate shows the settings dialog and saves the
' choices to My.Settings. It then imports the template .3dm onto the insert plane, captures its
' new layers and its flattened geometry into _LastTemplateContinue, and undoes the import so the
' model is left unchanged. cmd_LastTemplate_Continue then reads that captured state to trim and
' boolean the selected last, and adds the results and flagged template objects under an assembly
' layer. It also records them in MyData.Lasts. The second stage needs the state the first stage
' left behind; each go_ or dialog_ function returns Nothing on success, Result.Cancel.ToString on
' cancel, or an error text.
Imports System.Collections.Specialized
Imports System.IO
Imports [lib].net
Imports [lib].rhino.net
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry

Namespace drabeTia
''' <summary>Static module used to get the properties for the LastTemplate command</summary>
Friend Module go_LastTemplate

#Region "Class exLayer"
  ''' <summary>
  ''' Pairs a template layer's full path with that layer serialized to JSON, taken while the import
  ''' is still in the document. This lets the layer be rebuilt with its own properties after the
  ''' import has been undone.
  ''' </summary>
  Private Class exLayer
    Friend Property FullPath As String
    Friend Property JSON As String

#Region "Methods"
    ''' <summary>
    ''' Compares full paths ignoring case and returns the first match. It returns -1 when the list
    ''' is Nothing, when nothing matches, or when any exception is swallowed, such as a Nothing
    ''' path; the list itself is not changed.
    ''' </summary>
    Friend Shared Function IndexOf(ByRef iovLayers As List(Of exLayer), ByVal ivFullPath As String) As Integer
      Try
        If iovLayers Is Nothing Then Exit Try
        For i As Integer = 0 To iovLayers.Count - 1
          If iovLayers(i).FullPath.ToLower = ivFullPath.ToLower Then Return i
        Next
      Catch ex As Exception

      End Try
      Return -1
    End Function
#End Region

  End Class

#End Region

#Region "Class LastTemplateContinue"
  ''' <summary>
  ''' Everything the second stage reads: the command name used to label its undo record, a private
  ''' copy of the settings, the template geometry with its parsed user attributes, and the layers
  ''' the template introduced.
  ''' </summary>
  Private Class LastTemplateContinue
    Friend Property CommandName As String
    Friend Property LastTemplate As obj_LastTemplate
    Friend Property TemplateObjects As List(Of exGeometryBase)
    Friend Property TemplateLayers As List(Of exLayer)
  End Class

#End Region

  ''' <summary>
  ''' Nothing until go_LastTemplate_ImportTemplate fills it. cmd_LastTemplate_Continue sets it back
  ''' to Nothing once go_LastTemplate_Continue returns, so each import feeds one continuation only.
  ''' </summary>
  Private _LastTemplateContinue As LastTemplateContinue

  Friend Function cmd_LastTemplate() As Result
    Dim aRes As Result = Result.Failure
    Dim sErr As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")
    Dim sOut As String
    Try
      ' Clears the selection first, so any picking done from the dialog starts from an empty
      ' selection.
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()
      Dim vCP As obj_LastTemplate = Nothing
      ' When the stored XML is missing or does not parse, a freshly constructed default replaces
      ' it.
      If Not obj_LastTemplate.ParseXML(My.Settings.obj_LastTemplate, vCP) Then vCP = New obj_LastTemplate(True)
      sOut = dialog_LastTemplate(vCP)
      If Not String.IsNullOrWhiteSpace(sOut) Then
        ' A cancelled dialog leaves aRes as Failure without logging or printing the error text.
        If sOut = Result.Cancel.ToString Then Exit Try
        Throw New Exception($"ba71ad34-7e60-441c-b458-d4b1e9f5646f; dialog_LastTemplate: {sOut}")
      ElseIf vCP Is Nothing OrElse Not vCP.IsValid(pTemplateName) Then
        Throw New Exception("88b6e225-43bf-4613-9ec3-743feeae8c92; obj_LastTemplate.IsValid = False")
      End If
      ' Settings are saved after validation but before the import, so the user's choices survive
      ' even if the import fails.
      My.Settings.obj_LastTemplate = vCP.ToXML(MyPlugin.ToleranceMillimetersResolution)
      My.Settings.Save()
      ' sErr is passed ByRef, so a specific user message set inside the import replaces the
      ' generic one printed at the catch.
      sOut = go_LastTemplate_ImportTemplate(vCP, sErr)
      If Not String.IsNullOrWhiteSpace(sOut) Then
        If sOut = Result.Cancel.ToString Then Exit Try
        Throw New Exception(sOut)
      End If
      ' Flag declared elsewhere, set only when the dialog, save and import all succeeded.
      _ContinueLastTemplate = True
      aRes = Result.Success
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "cmd_LastTemplate")
      RhinoApp.WriteLine(sErr)
    End Try
    Return aRes
  End Function

  Friend Function cmd_LastTemplate_Continue() As Result
    Dim aRes As Result = Result.Failure
    Dim sErr As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")
    Dim sOut As String
    Try
      ' If no import has filled _LastTemplateContinue, go_LastTemplate_Continue fails before its
      ' own Try; the catch below then logs it and the result stays Failure.
      sOut = go_LastTemplate_Continue(sErr)
      _LastTemplateContinue = Nothing
      If Not String.IsNullOrWhiteSpace(sOut) Then
        If sOut = Result.Cancel.ToString Then Exit Try
        Throw New Exception(sOut)
      End If
      aRes = Result.Success
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "cmd_LastTemplate_Continue")
      RhinoApp.WriteLine(sErr)
    End Try
    Return aRes
  End Function

  ''' <summary>
  ''' The same form instance is shown again after each pick, so its state carries over between
  ''' viewport selections. OK writes a copy of the form's template into iovCP and returns Nothing.
  ''' Any other close without a pick flag returns the cancel text, and an exception returns its
  ''' message. The form is disposed and focus returns to Rhino in every case.
  ''' </summary>
  Friend Function dialog_LastTemplate(ByRef iovCP As obj_LastTemplate) As String
    Dim sRes As String = Nothing
    Dim uForm As wf_LastTemplate = Nothing
    Try
      uForm = New wf_LastTemplate(iovCP)
      Do
        uForm.ShowDialog(MyPlugin.RhinoWindow)
        If uForm.DialogResult = DialogResult.OK Then
          ' A copy is taken so the caller's object outlives the form, which is disposed below.
          iovCP = New obj_LastTemplate(uForm.LastTemplate)
          Exit Try
        ElseIf uForm.OutputFlag = "Last_Select" Then
          ' The dialog has closed for a viewport pick; after the pick, the loop reopens it.
          uForm.LastTemplate.Last_Select()
        ElseIf uForm.OutputFlag = "InsertPoint_Select" Then
          uForm.LastTemplate.InsertPoint_Select()
        Else
          Exit Do
        End If
      Loop
      sRes = Result.Cancel.ToString
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "dialog_LastTemplate")
      sRes = ex.Message
    End Try
    If uForm IsNot Nothing Then uForm.Dispose()
    RhinoApp.SetFocusToMainWindow()
    Return sRes
  End Function

  Friend Function go_LastTemplate_ImportTemplate(ByVal ivCP As obj_LastTemplate, ByRef iovUserError As String) As String
    'iovUserError must contain a user friendly message
    Dim sRes As String = Nothing
    ' Zero means no undo record has been opened yet; the catch only rolls back when this is
    ' nonzero.
    Dim iUndoRec As UInteger = 0
    Try
      _LastTemplateContinue = New LastTemplateContinue
      _LastTemplateContinue.LastTemplate = New obj_LastTemplate(ivCP)

      ' The first command on the stack that belongs to this plugin gives the name for the later
      ' undo record. If none matches, CommandName stays Nothing.
      Dim aCmd As Guid() = Command.GetCommandStack()
      For i As Integer = 0 To aCmd.Length - 1
        If MyPlugin.IsMyCommand(aCmd(i)) Then
          _LastTemplateContinue.CommandName = Rhino.Commands.Command.LookupCommandName(aCmd(i), False)
          Exit For
        End If
      Next
      ' Any open undo record is closed and cleared, so the record opened next holds only the
      ' import and one Undo removes exactly that.
      RhinoDoc.ActiveDoc.EndUndoRecord(RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber)
      RhinoDoc.ActiveDoc.ClearUndoRecords(RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber, True)
      iUndoRec = RhinoDoc.ActiveDoc.BeginUndoRecord("Import")

      ' Snapshot of the layers taken before the import, used at the layer scan to tell which
      ' layers the import added.
      Dim aLayers As List(Of Layer) = RhinoDoc.ActiveDoc.Layers.ToList
      ' The template file is <template folder>\<pTemplateName>.3dm.
      Dim aFileInfo As New FileInfo(ivCP.Template.FullName & $"\{pTemplateName}.3dm")
      'import into the current model the template objects moving them to insert plane
      'the rhinodoc.import do a change of the rhino options done in the current model: bee carefull
      RhinoDoc.ActiveDoc.Views.RedrawEnabled = False
      ' New objects get rising runtime serial numbers, so the serials from iStartingIndex up to
      ' iEndingIndex - 1 are the objects the import created.
      Dim iStartingIndex As UInteger = RhinoObject.NextRuntimeSerialNumber
      If Not RhinoDoc.ActiveDoc.Import(aFileInfo.FullName) Then
        iovUserError = MyPlugin.d.Get("Unable to import the file.")
        Throw New Exception("e600a228-b488-45f0-a5e7-c575551b6530; RhinoDoc.Import = False")
      End If
      Dim iEndingIndex As UInteger = RhinoObject.NextRuntimeSerialNumber
      Dim lRhinoObjects As New List(Of RhinoObject)
      ' Maps world XY onto the insert plane. For example, a plane at origin (100,0,0) with world
      ' axes gives a pure translation of 100 along X.
      Dim newXform As Transform = Transform.PlaneToPlane(Plane.WorldXY, ivCP.InsertPlane)
      For i As Integer = iStartingIndex To iEndingIndex - 1
        Dim rObj As RhinoObject = RhinoDoc.ActiveDoc.Objects.Find(i)
        If rObj Is Nothing Then Continue For
        ' Transform with deleteOriginal True replaces the object, so it is looked up again by the
        ' returned id. The earlier reference would describe the deleted original.
        Dim iId As Guid = RhinoDoc.ActiveDoc.Objects.Transform(rObj, newXform, True)
        rObj = RhinoDoc.ActiveDoc.Objects.FindId(iId)
        If rObj Is Nothing Then Continue For
        lRhinoObjects.Add(rObj)
      Next
      ' An import that yields no transformable object is treated as a failed import.
      If lRhinoObjects.Count = 0 Then
        iovUserError = MyPlugin.d.Get("Unable to import the file.")
        Throw New Exception("0dbb4a09-f658-4e0f-94e6-fc365eb1d723; RhinoDoc.Import = False")
      End If

      '1. prepare the layerstructure of the template
      _LastTemplateContinue.TemplateLayers = New List(Of exLayer)
      ' Each layer absent from the snapshot came from the template. Its path and JSON are kept
      ' because the Undo below removes it from the document.
      For i As Integer = 0 To RhinoDoc.ActiveDoc.Layers.Count - 1
        If IndexOfLayer(aLayers, RhinoDoc.ActiveDoc.Layers(i)) < 0 Then
          Dim xLayer As New exLayer With {.FullPath = RhinoDoc.ActiveDoc.Layers(i).FullPath, .JSON = RhinoDoc.ActiveDoc.Layers(i).ToJSON(New SerializationOptions)}
          _LastTemplateContinue.TemplateLayers.Add(xLayer)
        End If
      Next

      '2. prepare the list of template objects exploding instance referencies
      _LastTemplateContinue.TemplateObjects = New List(Of exGeometryBase)
      ' Block instances are flattened here while their definitions still exist, before the Undo
      ' removes them.
      GetSubObjects(lRhinoObjects, _LastTemplateContinue.TemplateObjects)
      ' Ending the record and undoing it removes the imported objects and layers; only the
      ' captured copies in _LastTemplateContinue remain.
      RhinoDoc.ActiveDoc.EndUndoRecord(iUndoRec)
      If Not RhinoDoc.ActiveDoc.Undo() Then
        iovUserError = MyPlugin.d.Get("Unable to import the file.")
        Throw New Exception("6362f241-ca47-4a96-bea4-179d77f6559a; RhinoDoc.Import = False")
      End If
      RhinoDoc.ActiveDoc.ClearUndoRecords(iUndoRec, True)
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "go_LastTemplate_ImportTemplate")
      ' On failure after the record was opened, the partial import is undone so the model returns
      ' to its state before the import.
      If iUndoRec <> 0 Then
        RhinoDoc.ActiveDoc.EndUndoRecord(iUndoRec)
        RhinoDoc.ActiveDoc.Undo()
        RhinoDoc.ActiveDoc.ClearUndoRecords(iUndoRec, True)
      End If
      If String.IsNullOrWhiteSpace(sRes) Then sRes = MyPlugin.d.Get("Unable to execute the command")
    End Try
    ' Redraw is turned back on whether the import succeeded or failed.
    RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
    Return sRes
  End Function

  Friend Function go_LastTemplate_Continue(ByRef iovUserError As String) As String
    'iovUserError must contain a user friendly message
    Dim sRes As String = Nothing
    ' These steps run outside the Try, so a missing _LastTemplateContinue throws to the caller.
    ' The new record is named after the command, so the whole placement undoes in one step.
    RhinoDoc.ActiveDoc.EndUndoRecord(RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber)
    RhinoDoc.ActiveDoc.ClearUndoRecords(RhinoDoc.ActiveDoc.CurrentUndoRecordSerialNumber, True)
    Dim iUndoRec As UInteger = RhinoDoc.ActiveDoc.BeginUndoRecord(_LastTemplateContinue.CommandName)
    Try
      Dim xAttr As New ObjectAttributes With {.ColorSource = ObjectColorSource.ColorFromObject}
      ' LastTemplate.Last is the id of the last object the user selected; the object must still
      ' exist and be castable to a Brep.
      Dim rObj As RhinoObject = RhinoDoc.ActiveDoc.Objects.Find(_LastTemplateContinue.LastTemplate.Last)
      If rObj Is Nothing Then Throw New Exception("284acb22-30c4-4c62-9005-a48fddc24929; ObjectTable.Find = Nothing")
      Dim sLastName As String
      If String.IsNullOrWhiteSpace(rObj.Name) Then sLastName = MyPlugin.d.Get("Empty") Else sLastName = rObj.Name
      Dim iBrep As Brep = [lib].rhino.net.lib_Cast.Brep(rObj)
      If iBrep Is Nothing Then Throw New Exception("1de89f29-f1ed-4346-9974-f0de12094513; lib_Cast.Brep = Nothing")
      ' The last's bounding box is used only to size the cutting line built from planar curves in
      ' the split stage.
      Dim iBBox As BoundingBox = iBrep.GetBoundingBox(True)

      ' The list starts with the last alone. Each boolean stage below may replace its entries, and
      ' whatever remains is added to the document.
      Dim lGeometries As New List(Of exGeometryBase)
      lGeometries.Add(New exGeometryBase(rObj))

      '4. breps to insert into the doc
      Dim LVars As New obj_RuntimeVariableList(True)
      Dim lBooleanSolid As New List(Of Guid)

      'cut cone top for each part
      If _LastTemplateContinue.LastTemplate.CutConeTop Then
        For i As Integer = 0 To lGeometries.Count - 1
          If lGeometries(i).GeometryBase.ObjectType <> ObjectType.Brep Then Continue For
          ' The brep is trimmed by the insert plane and its planar openings are capped. Anything
          ' other than exactly one piece aborts the command.
          Dim aBrep As Brep() = [lib].rhino.net.lib_Cast.Brep(lGeometries(i).GeometryBase).Trim(_LastTemplateContinue.LastTemplate.InsertPlane, MyPlugin.ToleranceMillimeters)
          If aBrep Is Nothing OrElse aBrep.Length <> 1 Then
            iovUserError = MyPlugin.d.Get("Unable to cut the cone top.")
            Throw New Exception("5d46b8e1-5059-4ab1-80b1-426da604811f; Brep.Trim = False")
          End If
          lGeometries(i).GeometryBase = aBrep(0).CapPlanarHoles(MyPlugin.ToleranceMillimeters).Duplicate
        Next
      End If

      'split booleans
      If _LastTemplateContinue.LastTemplate.SplitBoolean Then

        '1. create the bows to explode the part for boolean split instructions
        Dim lBows As New List(Of exGeometryBase)
        ' For each template object, its user attributes are loaded into LVars and evaluated. Only
        ' objects whose Flag parses, ignoring case, to SplitBoolean become cutting solids.
        For i As Integer = 0 To _LastTemplateContinue.TemplateObjects.Count - 1
          Dim tGeometry As exGeometryBase = _LastTemplateContinue.TemplateObjects(i)
          tGeometry.UserAttributes.RuntimeVars(LVars)
          LVars.UpdateRuntimeValues()
          Dim iRtInd As Integer = LVars.IndexOf(eKeyNames.Flag.ToString)
          Dim eFlag As eValuesFlag
          If iRtInd >= 0 AndAlso [Enum].TryParse(LVars(iRtInd).RuntimeValue, True, eFlag) AndAlso eFlag = eValuesFlag.SplitBoolean Then
            'manages the split boolean actions
            Dim BrepSplit As Brep = Nothing
            ' A planar curve becomes a solid by extruding it along its plane normal right through
            ' the last's box, inflated by ten tolerances. With a tolerance of 0.01 mm, for
            ' example, the box grows by 0.1 mm on every side.
            If tGeometry.GeometryBase.ObjectType = ObjectType.Curve Then
              Dim tCurve As Curve = [lib].rhino.net.lib_Cast.Curve(tGeometry.GeometryBase)
              Dim iPlane As Plane = Nothing
              If tCurve.TryGetPlane(iPlane, MyPlugin.ToleranceMillimeters) Then
                ' Inflate changes iBBox in place, so each further planar curve widens it by
                ' another ten tolerances.
                iBBox.Inflate(MyPlugin.ToleranceMillimeters * 10)
                Dim iCBBox As BoundingBox = tCurve.GetBoundingBox(True)
                ' The line starts at the curve's start point with the unit normal as its span.
                ' ExtendThroughBox then stretches it across the box, and Extend adds ten
                ' tolerances at each end.
                Dim iLine As New Line(tCurve.PointAtStart, iPlane.ZAxis)
                If Not iLine.ExtendThroughBox(iBBox) Then
                  'should be checked if extend line +/- 10x Absolute Tolerance with zero as output if not intersect the box
                  'it happened with a pocket to trim in a part
                  iovUserError = MyPlugin.d.Get("Unable to create the solid.")
                  Throw New Exception("4a9f1704-6b09-41aa-a63c-67822ba2ef7d; Line.ExtendThroughBox = False")
                End If
                If Not iLine.Extend(MyPlugin.ToleranceMillimeters * 10, MyPlugin.ToleranceMillimeters * 10) Then
                  iovUserError = MyPlugin.d.Get("Unable to create the solid.")
                  Throw New Exception("d1dd177c-3ffe-4586-bf88-7b002cbc7e1b; Line.Extend = False")
                End If
                ' The curve is moved from its start point to the extended line's start, so the
                ' extrusion by the full line direction spans the whole box.
                Dim iCuttingLine As New Line(tCurve.PointAtStart, iLine.From)
                Dim iXForm As Transform = Transform.Translation(iCuttingLine.Direction)
                If Not tCurve.Transform(iXForm) Then
                  iovUserError = MyPlugin.d.Get("Unable to create the solid.")
                  Throw New Exception("d7dca26e-d654-4667-a3d8-b17a9151f32d; Curve.Transform = False")
                End If
                'cut object to transform in brep
                BrepSplit = Surface.CreateExtrusion(tCurve, iLine.Direction).ToBrep.CapPlanarHoles(MyPlugin.ToleranceMillimeters)
                ' The id is recorded as soon as the object is used as a split instruction, whether
                ' or not a valid solid results. This keeps it from being added later as an
                ' ordinary template object.
                If lBooleanSolid.IndexOf(tGeometry.Id) < 0 Then lBooleanSolid.Add(tGeometry.Id)
              End If
            ElseIf tGeometry.GeometryBase.ObjectType = ObjectType.Brep OrElse tGeometry.GeometryBase.ObjectType = ObjectType.Extrusion OrElse tGeometry.GeometryBase.ObjectType = ObjectType.Surface Then
              BrepSplit = CastBrep(tGeometry.GeometryBase)
              If lBooleanSolid.IndexOf(tGeometry.Id) < 0 Then lBooleanSolid.Add(tGeometry.Id)
            End If
            ' Only closed manifold solids become cutters; each copy keeps the template object's
            ' attributes so its BooleanType and OutputName can be read later.
            If BrepSplit IsNot Nothing AndAlso BrepSplit.IsManifold AndAlso BrepSplit.IsSolid Then
              Dim exGeo As New exGeometryBase(tGeometry)
              exGeo.GeometryBase = BrepSplit.Duplicate
              lBows.Add(exGeo)
            End If
          End If
        Next
        ' Each current part is combined with each cutter separately, not one after another, and
        ' each success is a new output. For example, one part and three cutters give three
        ' outputs. PartName is set first, so a cutter's runtime values can depend on the part's
        ' name.
        If lBows.Count > 0 Then
          '2. use the result to trim the solids
          Dim iDiff As Integer = 0
          Dim lBoolOutput As New List(Of exGeometryBase)
          For i As Integer = 0 To lGeometries.Count - 1
            Dim exGeo As exGeometryBase = lGeometries(i)
            LVars.AddOrUpdate(obj_LastTemplate.eKeyNames.PartName.ToString, exGeo.Attributes.Name, True)
            For k As Integer = 0 To lBows.Count - 1
              Dim exBow As exGeometryBase = lBows(k)
              exBow.UserAttributes.RuntimeVars(LVars)
              LVars.UpdateRuntimeValues()
              Dim iRtInd As Integer = LVars.IndexOf(eKeyNames.BooleanType.ToString)
              Dim eBool As eValuesBooleanType
              If iRtInd >= 0 AndAlso [Enum].TryParse(LVars(iRtInd).RuntimeValue, True, eBool) Then
                Dim iBrepX As Brep = CastBrep(exGeo.GeometryBase)
                Dim iBrepY As Brep = CastBrep(exBow.GeometryBase)
                Dim iBrepZ As Brep = BooleanSolid(iBrepX, iBrepY, eBool)
                ' A failed boolean puts the cutter into the document for inspection and is
                ' counted. Any failure aborts after all pairs have been tried.
                If iBrepZ Is Nothing Then
                  'otherwise a two beam solid try as one cnc toolpath
                  RhinoDoc.ActiveDoc.Objects.Add(exBow.GeometryBase)
                  iDiff += 1
                Else
                  'boolean union ok then try other go object
                  'manages the output name
                  Dim sOutputName As String = Nothing
                  iRtInd = LVars.IndexOf(eKeyNames.OutputName.ToString)
                  If iRtInd >= 0 Then sOutputName = LVars(iRtInd).RuntimeValue

                  ' The output starts from fresh attributes and takes only the OutputName value as
                  ' its name, which may be Nothing.
                  Dim exGeoB As New exGeometryBase(True)
                  exGeoB.Attributes.Name = sOutputName
                  exGeoB.GeometryBase = iBrepZ.Duplicate
                  lBoolOutput.Add(exGeoB)
                End If
              End If
            Next
          Next
          If iDiff > 0 Then
            iovUserError = MyPlugin.d.Get("Unable to perform the split booleans.")
            Throw New Exception("36f0e5b0-31f3-4edf-a43f-1f79555ebc72; Brep.CreateBooleanIntersection = Nothing")
          Else
            ' The parts are replaced only when every boolean succeeded. If no cutter had a
            ' parseable BooleanType, lBoolOutput is empty and the parts list ends up empty.
            lGeometries.Clear()
            lGeometries.AddRange(lBoolOutput)
          End If
        End If
      End If

      'other booleans
      If _LastTemplateContinue.LastTemplate.OtherBooleans Then
        'manages the other boolean actions
        Dim lBoolOutput As New List(Of exGeometryBase)
        ' Unlike the split stage, these booleans chain. Each success replaces the part, and the
        ' next template object works on that result: part A with B flagged Difference and C
        ' flagged Union gives (A minus B) union C. Failed booleans are skipped silently.
        For i As Integer = 0 To lGeometries.Count - 1
          Dim exGeo As exGeometryBase = lGeometries(i)
          LVars.AddOrUpdate(obj_LastTemplate.eKeyNames.PartName.ToString, exGeo.Attributes.Name, True)
          For k As Integer = 0 To _LastTemplateContinue.TemplateObjects.Count - 1
            Dim exBow As exGeometryBase = _LastTemplateContinue.TemplateObjects(k)
            exBow.UserAttributes.RuntimeVars(LVars)
            LVars.UpdateRuntimeValues()
            Dim iRtInd As Integer = LVars.IndexOf(eKeyNames.Flag.ToString)
            Dim eFlag As eValuesFlag
            If iRtInd >= 0 AndAlso [Enum].TryParse(LVars(iRtInd).RuntimeValue, True, eFlag) AndAlso eFlag = eValuesFlag.OtherBoolean Then
              Dim BrepY As Brep = Nothing
              If exBow.GeometryBase.ObjectType = ObjectType.Brep OrElse exBow.GeometryBase.ObjectType = ObjectType.Extrusion OrElse exBow.GeometryBase.ObjectType = ObjectType.Surface Then
                BrepY = CastBrep(exBow.GeometryBase)
              End If
              If BrepY IsNot Nothing AndAlso BrepY.IsManifold AndAlso BrepY.IsSolid Then
                iRtInd = LVars.IndexOf(eKeyNames.BooleanType.ToString)
                Dim eBool As eValuesBooleanType
                If iRtInd >= 0 AndAlso [Enum].TryParse(LVars(iRtInd).RuntimeValue, True, eBool) Then
                  Dim iBrepX As Brep = CastBrep(exGeo.GeometryBase)
                  Dim iBrepY As Brep = CastBrep(exBow.GeometryBase)
                  Dim iBrepZ As Brep = BooleanSolid(iBrepX, iBrepY, eBool)
                  If iBrepZ Is Nothing Then
                    'otherwise a two beam solid try as one cnc toolpath
                  Else
                    'boolean union ok then try other go object
                    'manages the output name
                    Dim sOutputName As String = Nothing
                    iRtInd = LVars.IndexOf(eKeyNames.OutputName.ToString)
                    If iRtInd >= 0 Then sOutputName = LVars(iRtInd).RuntimeValue

                    ' The copy keeps the part's attributes; the name is overridden only when
                    ' OutputName has text.
                    Dim exGeoB As New exGeometryBase(exGeo)
                    If Not String.IsNullOrWhiteSpace(sOutputName) Then exGeoB.Attributes.Name = sOutputName
                    exGeoB.GeometryBase = iBrepZ.Duplicate
                    lGeometries(i) = exGeoB
                    exGeo = lGeometries(i)
                    ' Only template objects that actually changed a part are kept out of the later
                    ' template copy.
                    If lBooleanSolid.IndexOf(exBow.Id) < 0 Then lBooleanSolid.Add(exBow.Id)
                  End If
                End If
              End If
            End If
          Next
        Next
      End If

      '5. insert the breps into the doc
      'assembly layer from size and foot
      Dim iLayerIndex As Integer = lib_Layers.IndexOf(lib_Utils.FormatNumber(_LastTemplateContinue.LastTemplate.Size, 1, False, True) & " " & _LastTemplateContinue.LastTemplate.Foot.ToString.Substring(0, 1))
      ' The assembly layer index comes from the template Size, formatted by lib_Layers, and the
      ' first character of Foot's text. An unresolved layer is reported as a failure.
      Dim iLayer As Layer = RhinoDoc.ActiveDoc.Layers(iLayerIndex)
      If iLayer Is Nothing Then
        iovUserError = MyPlugin.d.Get("Unable to create the layer.")
        Throw New Exception("aa9ddf38-e0c5-41d7-9040-45abeffb6e96; lib_Layers.IndexOf = False")
      Else
        Call lib_Layers.ForceVisibility(iLayer.Index, False, False)
      End If
      Dim iLayerP As Layer = RhinoDoc.ActiveDoc.Layers(rObj.Attributes.LayerIndex)
      ' Duplicates the last's own layer without its objects or sublayers. It gets the original
      ' name back and is moved under the assembly layer; the new parent keeps the same name from
      ' clashing.
      Dim aLayerIndex As Integer() = RhinoDoc.ActiveDoc.Layers.Duplicate(iLayerP.Index, False, False)
      If aLayerIndex Is Nothing OrElse aLayerIndex.Length <> 1 Then
        iovUserError = MyPlugin.d.Get("Unable to modify the layer.")
        Throw New Exception("29df77d1-f7f7-4e00-a514-2ad1a6078b0f; LayerTable.Duplicate = False")
      End If
      Dim iNewLayer As Layer = RhinoDoc.ActiveDoc.Layers(aLayerIndex(0))
      iNewLayer.Name = iLayerP.Name
      iNewLayer.ParentLayerId = iLayer.Id
      If Not RhinoDoc.ActiveDoc.Layers.Modify(iNewLayer, iNewLayer.Id, True) Then
        iovUserError = MyPlugin.d.Get("Unable to modify the layer.")
        Throw New Exception("151943a0-beb6-434f-bf96-05ba6bcd9d58; LayerTable.Modify = False")
      End If

      'Add to the Rhino document the breps
      Dim iRhObjectAttr As ObjectAttributes = rObj.Attributes
      ' The new parts inherit the last's attributes, placed on the duplicated layer, made visible
      ' and tagged with Flag=Part so later commands can recognise them.
      xAttr = iRhObjectAttr
      xAttr.LayerIndex = iNewLayer.Index
      xAttr.Visible = True
      xAttr.SetUserString(eKeyNames.Flag.ToString, eValuesFlag.Part.ToString)

      'Add just boolean split instructions
      For i As Integer = 0 To lGeometries.Count - 1
        ' A part without a name takes the last's name.
        If Not String.IsNullOrWhiteSpace(lGeometries(i).Attributes.Name) Then
          xAttr.Name = lGeometries(i).Attributes.Name
        Else
          xAttr.Name = rObj.Attributes.Name
        End If
        ' The new document id is stored so the lsLast record below can refer to the added object.
        lGeometries(i).Id = RhinoDoc.ActiveDoc.Objects.Add(lGeometries(i).GeometryBase, xAttr)
      Next
      ' A template object is copied into the model only when it was not used as a boolean solid
      ' and carries a Flag user attribute. Its layer path is kept below the assembly layer:
      ' "Parts::Heel" under assembly layer X becomes X::Parts::Heel.
      For i As Integer = 0 To _LastTemplateContinue.TemplateObjects.Count - 1
        If lBooleanSolid.IndexOf(_LastTemplateContinue.TemplateObjects(i).Id) < 0 Then
          'add the object only if not manual set as boolean solid
          If _LastTemplateContinue.TemplateObjects(i).UserAttributes.IndexOf(eKeyNames.Flag.ToString) >= 0 Then
            'the template object must be a part only, otherwise is an help geometry
            'duplicate template layer in rhino
            Dim sLastFullPath As String = $"{iLayer.FullPath}{ModelComponent.NamePathSeparator}{_LastTemplateContinue.TemplateObjects(i).FullPath}"
            ' When the full target path is missing, it is built one level at a time. First "Parts"
            ' is looked up, then "Parts::Heel", creating each level that is missing.
            iLayerIndex = RhinoDoc.ActiveDoc.Layers.FindByFullPath(sLastFullPath, -1)
            If iLayerIndex < 0 Then
              Dim iFullPathElement As String() = _LastTemplateContinue.TemplateObjects(i).FullPath.Split({ModelComponent.NamePathSeparator}, StringSplitOptions.None)
              Dim sPath As String = Nothing
              Dim iParentId As Guid = iLayer.Id
              For k As Integer = 0 To iFullPathElement.Length - 1
                sPath &= $"{ModelComponent.NamePathSeparator}{iFullPathElement(k)}"
                If sPath.StartsWith(ModelComponent.NamePathSeparator) Then sPath = sPath.Substring(ModelComponent.NamePathSeparator.Length)
                Dim iInd As Integer = RhinoDoc.ActiveDoc.Layers.FindByFullPath($"{iLayer.Name}{ModelComponent.NamePathSeparator}{sPath}", -1)
                If iInd < 0 Then
                  Dim tLayer As Layer
                  '1. Check if need to create it
                  iLayerIndex = exLayer.IndexOf(_LastTemplateContinue.TemplateLayers, sPath)
                  If iLayerIndex < 0 Then
                    tLayer = New Layer With {.Name = iFullPathElement(k), .ParentLayerId = iParentId}
                  Else
                    tLayer = Rhino.Runtime.CommonObject.FromJSON(_LastTemplateContinue.TemplateLayers(iLayerIndex).JSON)
                  End If
                  iLayerIndex = RhinoDoc.ActiveDoc.Layers.Add(tLayer)
                  tLayer = RhinoDoc.ActiveDoc.Layers(iLayerIndex)
                  ' The parent is set after adding, because the captured JSON carries the parent
                  ' from the template import.
                  tLayer.ParentLayerId = iParentId
                  If Not RhinoDoc.ActiveDoc.Layers.Modify(tLayer, tLayer.Id, True) Then
                    iovUserError = MyPlugin.d.Get("Unable to modify the layer.")
                    Throw New Exception("ed302e2f-a3a5-4c91-9882-4adaabbc3d5b; LayerTable.Modify = False")
                  Else
                    iInd = RhinoDoc.ActiveDoc.Layers.FindId(tLayer.Id).Index
                  End If
                End If
                ' iParentId moves down one level each pass. Once a level is missing, every deeper
                ' level is missing too, so iLayerIndex ends holding the leaf created last.
                iParentId = RhinoDoc.ActiveDoc.Layers(iInd).Id
              Next
            End If
            ' The layer index is written into the captured template object's attributes before the
            ' copy is added.
            _LastTemplateContinue.TemplateObjects(i).Attributes.LayerIndex = iLayerIndex
            RhinoDoc.ActiveDoc.Objects.Add(_LastTemplateContinue.TemplateObjects(i).GeometryBase, _LastTemplateContinue.TemplateObjects(i).Attributes)
          End If
        End If
      Next

      '6. store in the document as lsLast
      Dim oLast As New obj_lsLastItem(True)
      oLast.LastTemplate = New obj_LastTemplate(_LastTemplateContinue.LastTemplate)
      Dim oLastPart As New obj_LastPartItem(True)
      oLastPart.Part = _LastTemplateContinue.LastTemplate.Last
      oLastPart.Name = sLastName
      If String.IsNullOrWhiteSpace(oLastPart.Name) Then oLastPart.Name = MyPlugin.d.Get("Assembly")
      oLast.Parts.Add(oLastPart)
      For i As Integer = 0 To lGeometries.Count - 1
        Dim exPart As New obj_LastPartItem(True)
        exPart.Part = lGeometries(i).Id
        exPart.Name = lGeometries(i).Attributes.Name
        If String.IsNullOrWhiteSpace(exPart.Name) Then exPart.Name = MyPlugin.d.Get("Part")
        oLast.Parts.Add(exPart)
      Next
      MyData.Lasts.Add(oLast, True)
    Catch ex As Exception
      MyPlugin.LogEvent(ex.Message, "go_LastTemplate_Continue")
      If String.IsNullOrWhiteSpace(sRes) Then sRes = MyPlugin.d.Get("Unable to execute the command")
    End Try
    ' The undo record is closed even after a failure, so whatever was added before the failure can
    ' be undone in one step.
    RhinoDoc.ActiveDoc.EndUndoRecord(iUndoRec)
    Return sRes
  End Function

#Region "Private methods"
  ''' <summary>
  ''' Breps are cast directly, extrusions go through Surface.ToBrep, and plain surfaces convert to a
  ''' Brep. Any other type, Nothing input or exception returns Nothing.
  ''' </summary>
  Private Function CastBrep(ByVal ivGeometryBase As GeometryBase) As Brep
    Try
      If ivGeometryBase Is Nothing Then Exit Try
      If ivGeometryBase.ObjectType = ObjectType.Brep Then
        Return [lib].rhino.net.lib_Cast.Brep(ivGeometryBase)
      ElseIf ivGeometryBase.ObjectType = ObjectType.Extrusion Then
        Return CType([lib].rhino.net.lib_Cast.Extrusion(ivGeometryBase), Surface).ToBrep()
      ElseIf ivGeometryBase.ObjectType = ObjectType.Surface Then
        Return [lib].rhino.net.lib_Cast.Surface(ivGeometryBase).ToBrep()
      End If
    Catch ex As Exception

    End Try
    Return Nothing
  End Function

  ''' <summary>Boolean solid</summary>
  ''' <param name="ivMainBrep">main object</param>
  ''' <param name="ivOtherBrep">other object</param>
  Private Function BooleanSolid(ByVal ivMainBrep As Brep, ByVal ivOtherBrep As Brep, ByVal ivSolidBoolean As eValuesBooleanType) As Brep
    ' Counts as success only when the operation yields exactly one closed manifold piece. For
    ' example, a difference that cuts the part in two returns Nothing, as do an unknown boolean
    ' type and any exception.
    Try
      Dim iBrep As Brep = Nothing
      If ivSolidBoolean = eValuesBooleanType.BooleanIntersection Then
        Dim aBrep As Brep() = Brep.CreateBooleanIntersection(ivMainBrep, ivOtherBrep, MyPlugin.ToleranceMillimeters, True)
        If aBrep IsNot Nothing AndAlso aBrep.Length = 1 AndAlso aBrep(0).IsManifold AndAlso aBrep(0).IsSolid Then iBrep = aBrep(0).Duplicate
      ElseIf ivSolidBoolean = eValuesBooleanType.BooleanDifference Then
        Dim aBrep As Brep() = Brep.CreateBooleanDifference(ivMainBrep, ivOtherBrep, MyPlugin.ToleranceMillimeters, True)
        If aBrep IsNot Nothing AndAlso aBrep.Length = 1 AndAlso aBrep(0).IsManifold AndAlso aBrep(0).IsSolid Then iBrep = aBrep(0).Duplicate
      ElseIf ivSolidBoolean = eValuesBooleanType.BooleanUnion Then
        Dim aBrep As Brep() = Brep.CreateBooleanUnion(New List(Of Brep) From {ivMainBrep, ivOtherBrep}, MyPlugin.ToleranceMillimeters, True)
        If aBrep IsNot Nothing AndAlso aBrep.Length = 1 AndAlso aBrep(0).IsManifold AndAlso aBrep(0).IsSolid Then iBrep = aBrep(0).Duplicate
      End If
      Return iBrep
    Catch ex As Exception

    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Compares keys ignoring case and returns the position of the first match, or -1 when the
  ''' collection is Nothing, nothing matches or an exception is swallowed.
  ''' </summary>
  Private Function IndexOfKey(ByVal ivUserData As NameValueCollection, ByVal ivKeyName As String) As Integer
    Try
      If ivUserData Is Nothing Then Exit Try
      For i As Integer = 0 To ivUserData.AllKeys.Length - 1
        If ivUserData.GetKey(i).ToLower = ivKeyName.ToLower Then Return i
      Next
    Catch ex As Exception

    End Try
    Return -1
  End Function

  ''' <summary>
  ''' Returns {key index, value index} for the first value under the key that equals ivKeyValue
  ''' ignoring case, or Nothing otherwise.
  ''' </summary>
  Private Function IndexOfKey(ByVal ivUserData As NameValueCollection, ByVal ivKeyName As String, ByVal ivKeyValue As String) As Integer()
    'must be contain ivKeyValue, not Equal
    Try
      If ivUserData Is Nothing Then Exit Try
      Dim iInd As Integer = IndexOfKey(ivUserData, ivKeyName)
      If iInd >= 0 Then
        Dim aKeyValue As String() = ivUserData.GetValues(iInd)
        For i As Integer = 0 To aKeyValue.Length - 1
          If aKeyValue(i).ToLower = ivKeyValue.ToLower Then Return {iInd, i}
        Next
      End If
    Catch ex As Exception

    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Layers are matched by Id, so a layer still matches after a rename.
  ''' </summary>
  Private Function IndexOfLayer(ByRef iovLayers As List(Of Layer), ByVal ivLayer As Layer) As Integer
    Try
      If iovLayers Is Nothing OrElse iovLayers.Count = 0 Then Exit Try
      For i As Integer = 0 To iovLayers.Count - 1
        If iovLayers(i).Id = ivLayer.Id Then Return i
      Next
    Catch ex As Exception

    End Try
    Return -1
  End Function

  ''' <summary>
  ''' Flattens instance references recursively. Each definition's objects are collected first, then
  ''' transformed by the reference's Xform, so nested blocks compose inner transform first and outer
  ''' transform last. Pieces whose transform fails are dropped. Ordinary objects are wrapped with
  ''' their layer full path and parsed user strings. An exception stops the walk but keeps what was
  ''' already collected.
  ''' </summary>
  Private Sub GetSubObjects(ByVal ivSubObjs As List(Of RhinoObject), ByRef iovGeometries As List(Of exGeometryBase))
    Try
      For i As Integer = 0 To ivSubObjs.Count - 1
        If ivSubObjs.Item(i).ObjectType = ObjectType.InstanceReference Then
          Dim rInstRefGeo As InstanceReferenceGeometry = lib_Cast.InstanceReference(ivSubObjs(i))
          If rInstRefGeo IsNot Nothing Then
            Dim rIdef As InstanceDefinition = RhinoDoc.ActiveDoc.InstanceDefinitions.FindId(rInstRefGeo.ParentIdefId)
            If rIdef IsNot Nothing Then
              Dim iGeoList As New List(Of exGeometryBase)
              GetSubObjects(rIdef.GetObjects.ToList, iGeoList)
              If iGeoList.Count > 0 Then
                For k As Integer = 0 To iGeoList.Count - 1
                  If iGeoList.Item(k).GeometryBase.Transform(rInstRefGeo.Xform) Then iovGeometries.Add(iGeoList.Item(k))
                Next
              End If
            End If
          End If
        Else
          Dim iLayer As Layer = RhinoDoc.ActiveDoc.Layers(ivSubObjs.Item(i).Attributes.LayerIndex)
          Dim iAttributes As obj_UserAttributesList
          iAttributes = obj_UserAttributesList.ParseUserStrings(ivSubObjs.Item(i).Attributes)
          Dim rObj As exGeometryBase = New exGeometryBase(ivSubObjs.Item(i)) With {.FullPath = iLayer.FullPath, .UserAttributes = iAttributes}
          iovGeometries.Add(rObj)
        End If
      Next
    Catch ex As Exception

    End Try
  End Sub

#End Region

End Module
End Namespace
