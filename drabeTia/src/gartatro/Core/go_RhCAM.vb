' Gathers helpers for a Rhino plug-in command, all acting on RhinoDoc.ActiveDoc and the plug-in's
' millimetre and angle tolerances. It shows a modal settings dialog and applies key-value user
' strings on selected curves (trim to stock, extend, set direction), returning a count of failures
' rather than throwing. It also derives a vertical cut-level line by projecting curves onto the
' stock, hides or reveals document objects, drives another window's UI tree through UI Automation
' and synthetic mouse clicks, and turns a rotation matrix into angles in degrees. The methods
' share no mutable state, so they can be called in any order.
Imports System.Runtime.InteropServices
Imports System.Windows.Automation

Namespace gartatro.Core
Friend Module go_RhCAM

#Region "Windows Functions"
   '=== isso aqui não é nada bonito => o ideal é buscar solução automatizada

   Private Class States

      ''' <summary>
      ''' Holds an object id with its lock and visibility flags.
      ''' </summary>
      Friend Property Id As Guid

      Friend Property IsLocked As Boolean

      Friend Property IsVisible As Boolean

   End Class

   Private _ClearanceZOffset As Double = 5.0   '< o quanto o início do Clearance Plane está afastado da peça
   Private _FinishDepthPerCut As Double = 10.0 '< o quanto a peça será desbastada ao longo do eixo Z

   ''' <summary>
   ''' Press and release flags for mouse_event; one press followed by one release makes a single
   ''' left click.
   ''' </summary>
   Private Const MOUSEEVENTF_LEFTDOWN As UInt32 = &H2UI
   Private Const MOUSEEVENTF_LEFTUP As UInt32 = &H4UI

   ''' <summary>
   ''' Flags are passed without a move flag, so dx and dy are ignored and each event acts at the
   ''' current cursor position.
   ''' </summary>
   Private Declare Sub mouse_event Lib "user32.dll" Alias "mouse_event" (ByVal dwFlags As UInt32, ByVal dx As UInt32, ByVal dy As UInt32, ByVal dwData As UInt32, ByVal dwExtraInfo As IntPtr)

   ''' <summary>
   ''' Returns the window's DPI, where 96 corresponds to 100 % scaling.
   ''' </summary>
   Private Declare Function GetDpiForWindow Lib "user32.dll" (hwnd As IntPtr) As UInt32

#End Region

#Region "RhCAM"

   ''' <summary>
   ''' doc and mode are not read, and rc is returned without assignment, so the result is the enum's
   ''' zero value.
   ''' </summary>
   Friend Function cmd_RhCAM(ByVal doc As Rhino.RhinoDoc, ByVal mode As Rhino.Commands.RunMode) As Rhino.Commands.Result

      Dim rc As Rhino.Commands.Result
      Return rc

   End Function

   ''' <summary>
   ''' Returns Nothing when the form closes with OK, the text "Cancel" for any other dialog result,
   ''' or the exception message if building or showing the form throws. The clean-up below runs on
   ''' every path.
   ''' </summary>
   Friend Function dialog_RhCAM(ByRef iovCP As cp_RhCAM) As String

      Dim rc As String = Nothing
      Dim dialog As wf_RhCAM = Nothing

      Try

         dialog = New wf_RhCAM(Rhino.RhinoApp.MainWindowHandle(), iovCP)

         dialog.ShowDialog()

         ' Closing the window or any button other than OK counts as a cancel.
         If Not dialog.DialogResult = System.Windows.Forms.DialogResult.OK Then
            rc = Rhino.Commands.Result.Cancel.ToString
         End If


      Catch ex As Exception
         Declares.MyPlugin.LogEvent(ex.Message)
         ' Returning the message lets the caller tell a failure apart from a cancel, since both
         ' are non-Nothing.
         rc = ex.Message
      End Try

      '--- clean up
      If dialog IsNot Nothing Then dialog.Dispose()
      ' Runs after success, cancel and error alike, clearing any selection the dialog made and
      ' handing focus back to Rhino.
      Rhino.RhinoDoc.ActiveDoc.Objects.UnselectAll()
      Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
      Rhino.RhinoApp.SetFocusToMainWindow()

      Return rc


   End Function

   ''' <summary>
   ''' Returns the number of failures, where 0 means every curve and every recognised key was
   ''' applied. Each non-curve object adds 1. Keys are compared case-insensitively: Flag is skipped,
   ''' Trim, ExtendByLength and CurveSide change the curve in the document, and any other key or
   ''' value adds 1. An exception stops all remaining objects and adds 1. ivWorkPlane is not read.
   ''' </summary>
   Private Function UpdatePartRegions(ByVal ivRhObjs As List(Of Rhino.DocObjects.RhinoObject),
                                      ByVal ivStock As Rhino.Geometry.Brep,
                                      ByVal ivWorkPlane As Rhino.Geometry.Plane) As Integer

      Dim rc As Integer = 0 '= error counter
      Dim rhObjIds As List(Of Guid)        '= stage 2: only selected Rhino objects
      Dim userAttribList As obj_UserAttributesList = Nothing

      Try

         '--- stage 1: only selected Rhino objects
         rhObjIds = New List(Of Guid)

         For i As Integer = 0 To ivRhObjs.Count - 1

            If (ivRhObjs(i).ObjectType = Rhino.DocObjects.ObjectType.Curve) Then
               rhObjIds.Add(ivRhObjs(i).Id)
            Else
               rc += 1
            End If

         Next

         '--- stage 2: parse attribute list for each Rhino object
         '-- each attribute (i.e. key-value[s] pair) will be checked
         '-- for validity and removed if deemed invalid
         For i As Integer = 0 To rhObjIds.Count - 1

            ' The object is looked up again by id rather than taken from the input list.
            Dim rhObj As Rhino.DocObjects.RhinoObject = Rhino.RhinoDoc.ActiveDoc.Objects.FindId(rhObjIds(i))
            Dim objAttrib As Rhino.DocObjects.ObjectAttributes = rhObj.Attributes

            userAttribList = obj_UserAttributesList.ParseUserStrings(objAttrib)

            ' Writes the parsed attributes back onto the object before its keys are applied.
            rhObj.Attributes = objAttrib

            '-- for each attribute defined...
            For j As Integer = 0 To userAttribList.Count - 1

               ' Fetched inside the attribute loop, so each key works on the geometry left by an
               ' earlier Replace on the same id; Replace keeps the id.
               Dim rhCrv As Rhino.Geometry.Curve = [lib].rhino.net.lib_Cast.Curve(Rhino.RhinoDoc.ActiveDoc.Objects.FindId(rhObjIds(i)))

               '-- Key: Flag
               If Not userAttribList(j).Name.ToLower = eKeyNames.Flag.ToString.ToLower Then

                  '-- Key: Trim
                  If userAttribList(j).Name.ToLower = eKeyNames.Trim.ToString.ToLower Then

                     '-- Value: Stock
                     If userAttribList(j).Value.ToLower = eValuesFlag.Stock.ToString.ToLower Then

                        ' Trim=Stock needs a stock brep; without one the key counts as a failure.
                        If ivStock Is Nothing Then
                           rc += 1
                        Else
                           ' Splits the curve where it crosses the stock surface. For an open
                           ' curve that enters and leaves the stock once, this gives three pieces:
                           ' outside, inside, outside.
                           Dim fragments As Rhino.Geometry.Curve() = rhCrv.Split(ivStock, Declares.MyPlugin.ToleranceMillimeters(), Declares.MyPlugin.AngleToleranceRadians())
                           If fragments Is Nothing OrElse fragments.Length = 0 Then
                              rc += 1
                           Else
                              Dim fragment As Rhino.Geometry.Curve = Nothing
                              ' Each piece is classed by its midpoint by length; with strict set
                              ' to True, a midpoint on the stock boundary counts as outside.
                              For ii As Integer = 0 To fragments.Length - 1
                                 Dim ptTemp = fragments(ii).PointAtNormalizedLength(0.5)
                                 If ivStock.IsPointInside(ptTemp, Declares.MyPlugin.ToleranceMillimeters(), True) Then
                                    If fragment IsNot Nothing Then
                                       ' A second inside piece counts as a failure, but the first
                                       ' one found is still kept.
                                       rc += 1
                                    Else
                                       fragment = fragments(ii).DuplicateCurve()
                                    End If
                                 End If
                              Next
                              ' Fails if no piece lies inside; otherwise the inside piece replaces
                              ' the curve.
                              If fragment Is Nothing Then
                                 rc += 1
                              ElseIf Not Rhino.RhinoDoc.ActiveDoc.Objects.Replace(rhObjIds(i), fragment) Then
                                 rc += 1
                              End If
                           End If
                        End If

                     Else
                        rc += 1
                     End If

                     '--- Key: RhCAM
                     '--- Key: ExtendByLength
                  ElseIf userAttribList(j).Name.ToLower = eKeyNames.ExtendByLength.ToString.ToLower Then

                     ' Extending needs an open curve, because a closed one has no free end.
                     If rhCrv.IsClosed Then
                        rc += 1
                     Else

                        '--- Value: style, amount
                        Dim options() As String = userAttribList(j).Value.Split({","}, System.StringSplitOptions.None)
                        If options Is Nothing OrElse options.Length <> 2 Then
                           rc += 1
                        Else

                           Dim ces As Rhino.Geometry.CurveExtensionStyle
                           ' Snapshot of the counter, so a failure in either parse below skips the
                           ' extension without an early exit.
                           Dim rcParse As Integer = rc
                           ' Style names match CurveExtensionStyle members, ignoring case.
                           If Not System.Enum.TryParse(Of Rhino.Geometry.CurveExtensionStyle)(options(0), True, ces) Then rc += 1

                           Dim amount As Double = 0
                           If Not [lib].net.lib_Parse.DoubleTryParse(options(1), amount) Then rc += 1

                           If rc = rcParse Then
                              ' Only the curve's end is extended, by amount in document units.
                              Dim rhCrvNew As Rhino.Geometry.Curve = rhCrv.Extend(Rhino.Geometry.CurveEnd.End, amount, ces)
                              If rhCrvNew Is Nothing Then
                                 rc += 1
                              Else
                                 If Not Rhino.RhinoDoc.ActiveDoc.Objects.Replace(rhObjIds(i), rhCrvNew) Then rc += 1
                              End If
                           End If

                        End If

                     End If

                     '--- Key: RhCAM
                     '--- Key: CurveSide
                  ElseIf userAttribList(j).Name.ToLower = eKeyNames.CurveSide.ToString.ToLower Then

                     '--- if we don't have a plane we cannot parse this key
                     Dim ptPlane As Rhino.Geometry.Plane = Nothing
                     ' Offsetting needs a plane, so only planar curves can take CurveSide.
                     If Not rhCrv.TryGetPlane(ptPlane) Then
                        rc += 1
                        ' Continue For moves on to the next attribute of the same object.
                        Continue For   '= next attribute (or object)
                     End If

                     ' The side is decided by comparing lengths: on a closed curve, an offset
                     ' toward the outside is longer than the original and one toward the inside is
                     ' shorter.
                     Dim crvLengthOriginal As Double = rhCrv.GetLength()

                     '--- we assume that the offset distance "goes away" from the original
                     '-- curve side by a distance 10 times the objects tolerance
                     '-- (otherwise we coul run into tolerance issues)
                     Dim rhCrvOffset As Rhino.Geometry.Curve() = rhCrv.Offset(ptPlane,
                                                                            Declares.MyPlugin.ToleranceMillimeters() * 10,
                                                                            Declares.MyPlugin.ToleranceMillimeters(),
                                                                            Rhino.Geometry.CurveOffsetCornerStyle.None)
                     ' Exactly one offset curve is needed for the length comparison to mean
                     ' anything.
                     If rhCrvOffset Is Nothing OrElse rhCrvOffset.Length <> 1 Then
                        rc += 1
                        Continue For
                     End If

                     Dim crvLengthOffset As Double = rhCrvOffset(0).GetLength()

                     '--- Value: outside, inside
                     If userAttribList(j).Value.ToLower = "outside" OrElse userAttribList(j).Value.ToLower = "inside" Then

                        Dim doReverse As Boolean = False

                        ' Example with tolerance 0.01: the offset distance is 0.1. For a circle of
                        ' radius 10 (length 62.83), an inward offset has radius 9.9 (length
                        ' 62.20). Original > offset, so the curve is reversed so that the offset
                        ' side points outward.
                        If userAttribList(j).Value.ToLower = "outside" Then
                           If crvLengthOriginal > crvLengthOffset Then doReverse = True
                        End If

                        '* note: "inside" untested
                        If userAttribList(j).Value.ToLower = "inside" Then
                           If crvLengthOriginal < crvLengthOffset Then doReverse = True
                        End If

                        If doReverse Then
                           ' Reverse changes rhCrv in place, and Replace then stores the flipped
                           ' curve under the same id.
                           If Not rhCrv.Reverse() Then
                              rc += 1
                              Continue For
                           Else
                              If Not Rhino.RhinoDoc.ActiveDoc.Objects.Replace(rhObjIds(i), rhCrv) Then rc += 1
                           End If
                        End If

                     Else
                        ' Any CurveSide value other than outside or inside counts as a failure.
                        rc += 1
                     End If

                     '--- unhandled (invalid) attribute key/value pair
                  Else

                     rc += 1

                  End If

               End If

            Next

         Next

         '--- global error handling
      Catch ex As Exception
         ' Objects after the one that threw are not processed.
         rc += 1
      End Try

      Return rc

   End Function

   ''' <summary>
   ''' Moves copies of the stock and curves from the setup plane into world XY, drops each curve
   ''' until its lowest point sits on the stock top, and extrudes it down through the stock height
   ''' to cut the stock. It returns a vertical line at the centre of all cut results, running from
   ''' their top Z to their bottom Z in the moved frame. Line.Unset signals bad input, a failed
   ''' step, no hits or an exception.
   ''' </summary>
   Private Function GetCutLevel(ByVal ivSetupPlane As Rhino.Geometry.Plane,
                                        ByVal ivStock As Rhino.Geometry.Brep,
                                        ByVal ivRhObjs As List(Of Rhino.DocObjects.RhinoObject)) As Rhino.Geometry.Line

      Dim rc As Rhino.Geometry.Line

      Try

         '-- check input data
         If Not ivSetupPlane.IsValid Then GoTo Error_Handler
         If ivStock Is Nothing Then GoTo Error_Handler
         If ivRhObjs Is Nothing Then GoTo Error_Handler

         '-- build transform from setup to world coordinates
         Dim setupTrafo As Rhino.Geometry.Transform = Rhino.Geometry.Transform.PlaneToPlane(ivSetupPlane,
                                                                                            Rhino.Geometry.Plane.WorldXY)

         '-- move stock to setup coordinates, as the curves below
         Dim stock As Rhino.Geometry.Brep = ivStock.DuplicateBrep()
         ' Transforms a duplicate, so the caller's brep keeps its position.
         If Not stock.Transform(setupTrafo) Then GoTo Error_Handler

         Dim bBox_Part_World As Rhino.Geometry.BoundingBox = stock.GetBoundingBox(accurate:=True)

         Dim rhCrvs As New List(Of Rhino.Geometry.Curve)

         For i As Integer = 0 To ivRhObjs.Count - 1

            If ivRhObjs(i).ObjectType = Rhino.DocObjects.ObjectType.Curve Then

               Dim crv As Rhino.Geometry.Curve = [lib].rhino.net.lib_Cast.Curve(ivRhObjs(i))

               '-- move curve to setup coordinates
               If Not crv.Transform(setupTrafo) Then
                  GoTo Error_Handler
               End If

               Dim bBox_Curve_World As Rhino.Geometry.BoundingBox = crv.GetBoundingBox(accurate:=True)

               '-- move curve "down to the part = stock object called here 'part'
               Dim extrudeGuide As Rhino.Geometry.Line = New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(0, 0, bBox_Curve_World.Min.Z),
                                                                                 New Rhino.Geometry.Point3d(0, 0, bBox_Part_World.Max.Z))
               ' Example: curve minimum Z 50 and stock top 20 give a translation of (0,0,-30), so
               ' the curve rests on the stock top.
               Dim moveDownTrafo As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Translation(extrudeGuide.Direction)
               If Not crv.Transform(moveDownTrafo) Then
                  GoTo Error_Handler
               End If

               '-- extrude curve, so we can intersect
               extrudeGuide = New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(0, 0, bBox_Part_World.Max.Z),
                                                      New Rhino.Geometry.Point3d(0, 0, bBox_Part_World.Min.Z))

               ' The direction runs from top to bottom of the stock; for a top at 20 and a bottom
               ' at 0 it is (0,0,-20), covering its full height.
               Dim extrudedSurf As Rhino.Geometry.Surface = Rhino.Geometry.Surface.CreateExtrusion(crv,
                                                                                                extrudeGuide.Direction)
               Dim intersectCurves As Rhino.Geometry.Curve() = Nothing
               Dim intersectPoints As Rhino.Geometry.Point3d() = Nothing
               ' A false result from the intersection aborts the whole computation, not just this
               ' curve.
               If Not Rhino.Geometry.Intersect.Intersection.BrepSurface(stock,
                                                                        extrudedSurf,
                                                                        Declares.MyPlugin.ToleranceMillimeters(),
                                                                        intersectCurves,
                                                                        intersectPoints) Then
                  GoTo Error_Handler
               End If

               If intersectCurves IsNot Nothing AndAlso intersectCurves.Length > 0 Then
                  rhCrvs.AddRange(intersectCurves.ToList())
               End If

               If intersectPoints IsNot Nothing AndAlso intersectPoints.Length > 0 Then
                  ' Isolated touch points are kept as a polyline, so they still count toward the
                  ' bounding box.
                  Dim ptnLayer As Rhino.Geometry.Polyline = New Rhino.Geometry.Polyline(intersectPoints)
                  rhCrvs.Add(ptnLayer.ToPolylineCurve)
               End If

            End If

         Next

         '-- find the lowest point on the part = cut level
         If rhCrvs.Count = 0 Then GoTo Error_Handler

         ' The union of all pieces' boxes gives the overall extent of where the curves cut the
         ' stock.
         Dim bBox As Rhino.Geometry.BoundingBox = rhCrvs.Item(0).GetBoundingBox(accurate:=True)

         For i As Integer = 1 To rhCrvs.Count - 1

            Dim bBox2 As Rhino.Geometry.BoundingBox = rhCrvs(i).GetBoundingBox(accurate:=True)
            bBox.Union(bBox2)

         Next

         ' X and Y are the box centre. The line points downward and stays in the setup-aligned
         ' frame, not the original one.
         rc = New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(bBox.Center.X, bBox.Center.Y, bBox.Max.Z),
                                      New Rhino.Geometry.Point3d(bBox.Center.X, bBox.Center.Y, bBox.Min.Z))

         '--- global error handling
      Catch ex As Exception
         GoTo Error_Handler
      End Try

      Return rc

' VB labels ignore case, so the GoTo Error_Handler jumps above all land here.
error_Handler:

      Return Rhino.Geometry.Line.Unset

   End Function

   Private Sub UpdateClearancePlane(ByRef iovMOp As Object, ByVal ivBBoxStock As Rhino.Geometry.BoundingBox, ByRef iovTemplateLog As List(Of String))


   End Sub

   Private Sub UpdateFeedsAndSpeeds(ByRef iovMOp As Object, ByRef iovTemplateLog As List(Of String))

   End Sub

   Private Sub UpdateTool(ByRef iovMOp As Object, ByRef iovTemplateLog As List(Of String))

   End Sub

   ''' <summary>
   ''' Each object's layer is made visible and unlocked before the object itself, because an object
   ''' on a hidden or locked layer stays hidden or locked regardless of its own state. Objects are
   ''' optionally selected, and the view is redrawn once at the end. An exception silently stops the
   ''' remaining objects.
   ''' </summary>
   Private Sub ShowAndUnlockObjects(ByVal ivRhObjs As List(Of Rhino.DocObjects.RhinoObject), ByVal ivSelect As Boolean)

      Try

         If ivRhObjs Is Nothing Then Exit Sub

         For i As Integer = 0 To ivRhObjs.Count - 1

            [lib].rhino.net.lib_Layers.ForceVisibility(ivRhObjs(i).Attributes.LayerIndex, False, False)
            Rhino.RhinoDoc.ActiveDoc.Objects.Show(ivRhObjs(i), True)
            [lib].rhino.net.lib_Layers.Unlock(ivRhObjs(i).Attributes.LayerIndex, False, False)
            Rhino.RhinoDoc.ActiveDoc.Objects.Unlock(ivRhObjs(i), True)

            If ivSelect = True Then Rhino.RhinoDoc.ActiveDoc.Objects.Select(ivRhObjs(i).Id, True)

         Next

         Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      Catch ex As Exception
      End Try

   End Sub

   Private Sub HideObjects()

      Try
         ' Includes locked and hidden objects, and VisibleFilter is turned off, so the list is not
         ' restricted to visible objects. Only those not yet hidden are then hidden.
         Dim objEnumSettings As New Rhino.DocObjects.ObjectEnumeratorSettings()
         With objEnumSettings
            .LockedObjects = True
            .HiddenObjects = True
            .VisibleFilter = False
         End With

         Dim rhObjs As IEnumerable(Of Rhino.DocObjects.RhinoObject) = Rhino.RhinoDoc.ActiveDoc.Objects.GetObjectList(objEnumSettings)

         For Each rhObj As Rhino.DocObjects.RhinoObject In rhObjs
            If rhObj.IsHidden = False Then Rhino.RhinoDoc.ActiveDoc.Objects.Hide(rhObj, True)
         Next
         Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

      Catch ex As Exception
      End Try
   End Sub
#End Region

#Region "Mouse Control"

   ''' <summary>
   ''' Returns the first descendant, at any depth, whose Name equals ivNodeName exactly, or Nothing
   ''' if none is found or if the search throws. It optionally expands a collapsed node and selects
   ''' it, each only when the element supports that pattern.
   ''' </summary>
   Public Function FindNode(ivContainer As AutomationElement,
                            ivNodeName As String,
                            Optional optExpand As Boolean = True,
                            Optional optSelect As Boolean = False) As AutomationElement

      Dim rc As AutomationElement = Nothing

      ' Find the desired node
      Try

         Dim condition As PropertyCondition = New PropertyCondition(AutomationElement.NameProperty, ivNodeName)
         rc = ivContainer.FindFirst(TreeScope.Descendants, condition)

         If rc IsNot Nothing Then

            If optExpand = True Then
               Dim expandPattern = Nothing
               If rc.TryGetCurrentPattern(ExpandCollapsePattern.Pattern, expandPattern) Then
                  If CType(expandPattern, ExpandCollapsePattern).Current.ExpandCollapseState = ExpandCollapseState.Collapsed Then
                     CType(expandPattern, ExpandCollapsePattern).Expand()
                     ' Short pause so the children created by the expansion exist before the
                     ' caller searches them.
                     System.Threading.Thread.Sleep(250)
                  End If
               End If
            End If

            If optSelect = True Then
               Dim selectPattern = Nothing
               If rc.TryGetCurrentPattern(SelectionItemPattern.Pattern, selectPattern) Then
                  CType(selectPattern, SelectionItemPattern).Select()
               End If
            End If

            Return rc
         End If

      Catch ex As Exception
      End Try

      Return rc

   End Function

   ''' <summary>
   ''' Selects the node if it supports selection, then sends Enter to whichever window has keyboard
   ''' focus, whether or not selection worked. Errors are swallowed.
   ''' </summary>
   Public Sub NodeEnter(ivNode As AutomationElement)

      Try

         Dim selectPattern = Nothing
         If ivNode.TryGetCurrentPattern(SelectionItemPattern.Pattern, selectPattern) Then
            CType(selectPattern, SelectionItemPattern).Select()
         End If

         '-- fallback 1
         SendKeys.SendWait("{ENTER}")

      Catch ex As Exception
      End Try

   End Sub

   ''' <summary>
   ''' Scrolls the element into view, places the cursor 10 px right of its left edge at mid-height,
   ''' and sends two press-release pairs 20 ms apart to make a double click. Example: Left 100, Top
   ''' 200, Height 20 gives (110, 210). There is no Try block, so errors reach the caller.
   ''' </summary>
   Public Sub NodeDoubleClick(ByVal element As AutomationElement)

      Dim scrollPattern = Nothing
      If element.TryGetCurrentPattern(ScrollItemPattern.Pattern, scrollPattern) Then
         CType(scrollPattern, ScrollItemPattern).ScrollIntoView()
         ' Waits so the bounding rectangle read next reflects the scrolled position.
         System.Threading.Thread.Sleep(200)
      End If

      Dim rect As System.Windows.Rect = element.Current.BoundingRectangle
      Dim x As Integer = CInt(rect.Left + 10)      '= fixed offset in X
      Dim y As Integer = CInt(rect.Top + rect.Height / 2)

      Cursor.Position = New Point(x, y)

      mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, IntPtr.Zero)
      mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, IntPtr.Zero)
      System.Threading.Thread.Sleep(20)

      mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, IntPtr.Zero)
      mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, IntPtr.Zero)

      ' Logs the clicked screen coordinates to the Rhino command line.
      Rhino.RhinoApp.WriteLine($"Duplo clique enviado para o ícone em X:{x} Y:{y}")

   End Sub

   Public Function GetDpiScaling(ByVal hwnd As IntPtr) As Double

      Try
         ' Example: 144 DPI / 96 = 1.5. If the call throws, for example because the export is
         ' missing, 1.0 is returned instead.
         Return GetDpiForWindow(hwnd) / 96.0
      Catch
         Return 1.0 ' Default to 100% if error occurs
      End Try
   End Function
#End Region

#Region "Plane Mapping"

   ''' <summary>
   ''' Reads the upper-left 3×3 of m as a rotation whose M02 is the sine of the Y angle, and
   ''' recovers the X and Z angles from the remaining entries. Results are in degrees, within [0,
   ''' 360]. Example: a 90° turn about Z has M00 = 0 and M01 = -1, so rz = Atan2(1, 0) = 90; a -90°
   ''' turn gives -90, stored as 270.
   ''' </summary>
   Public Sub GetRhinoCAMAngles(ByVal m As Rhino.Geometry.Transform, ByRef rx As Double, ByRef ry As Double, ByRef rz As Double)
      ' Extrai os ângulos de Euler (XYZ) de uma matriz de rotação

      Dim sy As Double

      sy = m.M02

      ' Asin limits ry to [-90°, 90°].
      ry = Math.Asin(sy)

      Dim cosY = Math.Cos(ry)

      ' When cos(ry) is near zero, the X and Z rotations act on the same axis and cannot be
      ' separated, so rz is fixed at 0 and the whole turn is given to rx.
      If Math.Abs(cosY) > 0.0001 Then
         ' Caso normal
         rz = Math.Atan2(-m.M01, m.M00)
         rx = Math.Atan2(-m.M12, m.M22)
      Else
         ' Gimbal lock
         rz = 0
         rx = Math.Atan2(m.M21, m.M11)
      End If

      ' Converte para graus
      rx = rx * (180.0 / Math.PI)
      ry = ry * (180.0 / Math.PI)
      rz = rz * (180.0 / Math.PI)

      ' Ajusta ângulos para o intervalo [0, 360]
      rx = FixAngle(rx)
      ry = FixAngle(ry)
      rz = FixAngle(rz)

   End Sub

   ''' <summary>
   ''' Adds 360 once to a negative angle; for input of at least -360 the result lies in [0, 360].
   ''' </summary>
   Private Function FixAngle(angle As Double) As Double
      ' Ajusta o ângulo para o intervalo [0, 360]
      If angle < 0 Then
         angle += 360
      End If
      Return angle
   End Function
#End Region

End Module

End Namespace
