' Holds one bottom-unroll setup: a closed bottom curve, an open side-view curve with a direction,
' a set of object ids to morph, and a control point count. The three select methods fill these in
' through Rhino GetObject prompts. Each one resets the values chosen after it, so they run in the
' order bottom, side view, then objects to morph, and only after CommandLineOptions has built the
' integer option they share. The setup can be compared with another instance, checked with
' IsValid, and written to and read back from XML. Reading accepts only major version 5 and rejects
' anything that fails IsValid. Defaults come from DefaultProperties, which the constructors and
' ToDefault copy into the instance.
Imports Microsoft.Win32.SafeHandles
Imports Newtonsoft.Json
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports System.Collections.Generic
Imports System.Guid
Imports System.Reflection
Imports System.StringComparison
Imports System.Version
Imports System.Xml.Linq
Imports [lib].net
Imports [lib].rhino.net

Namespace gartatro.Core
Friend Class obj_BottomUnroll
    Implements IDisposable
    Private _disposed As Boolean = False
    ''' <summary>
    ''' The handle wraps IntPtr.Zero with ownership set to True and is released only through
    ''' Dispose(True).
    ''' </summary>
    Private _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)
    ''' <summary>
    ''' Integer option shown as VPoints in scripted prompts. CommandLineOptions creates it and all
    ''' three select methods use it. Their typed-number branch also writes its CurrentValue, so the
    ''' option and _ControlPoints stay in step.
    ''' </summary>
    Dim _VPoints_OptInteger As OptionInteger
    ''' <summary>
    ''' Reassigned on every loop pass, because ClearCommandOptions drops the option and it is added
    ''' again. The returned OptionIndex is therefore compared with the index from the current pass.
    ''' </summary>
    Dim _VPoints_OptIndex As Integer
    ''' <summary>
    ''' Shared lower bound for the control point count. It serves as the option minimum, the default
    ''' count, the typed-number check and the IsValid threshold. Changing it affects every instance.
    ''' </summary>
    Friend Shared _VPoints_MinValue As Integer = 5

    ''' <summary>
    ''' With True, defaults are applied. With False, as DefaultProperties uses, every property keeps
    ''' its .NET default, including a Nothing list. Bottom is cleared only when ToDefault throws.
    ''' </summary>
    Friend Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then ToDefault(Me)
            Exit Sub
        Catch ex As Exception
        End Try
        _Bottom = Empty
    End Sub
    ''' <summary>
    ''' ObjsToMorph receives a new list filled with the source ids, so later edits to one list do
    ''' not appear in the other. A Nothing item skips ToDefault and only Bottom is cleared.
    ''' </summary>
    Friend Sub New(item As obj_BottomUnroll)
        Try
            If item Is Nothing Then Exit Try
            ToDefault(Me)
            _Bottom = item.Bottom
            _SideView = item.SideView
            _SideViewDir = item.SideViewDir
            If item.ObjsToMorph IsNot Nothing Then _ObjsToMorph.AddRange(item.ObjsToMorph)
            _ControlPoints = item.ControlPoints
            Exit Sub
        Catch ex As Exception
        End Try
        _Bottom = Empty
    End Sub
    ''' <summary>
    ''' Standard dispose pattern; the _disposed flag makes repeated calls harmless.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Sub Dispose(disposing As Boolean)
        If _disposed Then Exit Sub
        If disposing Then
            _handle.Dispose()
        End If
        _disposed = True
    End Sub

#Region "Properties"
    Friend Property Bottom As Guid
    Friend Property SideView As Guid
    Friend Property SideViewDir As Vector3d
    Friend Property ObjsToMorph As List(Of Guid)
    Friend Property ControlPoints As Integer
#End Region

#Region "Methods"
    ''' <summary>
    ''' Every field must match: the ids exactly, the direction within the angle tolerance, the morph
    ''' ids as a set, and the control points exactly. Any exception counts as not equal.
    ''' </summary>
    Friend Function IsEqual(ByRef iovOtherObj As obj_BottomUnroll, ivAngleToleranceDegrees As Double) As Boolean
        Try
            If iovOtherObj Is Nothing Then Exit Try
            ' The tolerance arrives in degrees but VectorAngle returns radians; for example 1
            ' degree becomes about 0.01745. Opposite directions give an angle of pi, so they fail
            ' any small tolerance.
            Dim lvAngleTolerance As Double = Rhino.RhinoMath.ToRadians(ivAngleToleranceDegrees)

            If Not _Bottom = iovOtherObj.Bottom Then Exit Try
            If Not _SideView = iovOtherObj.SideView Then Exit Try
            If Not Rhino.Geometry.Vector3d.VectorAngle(_SideViewDir, iovOtherObj.SideViewDir) <= lvAngleTolerance Then Exit Try

            ' Equal counts plus a membership test make the comparison order-insensitive but not
            ' exact for duplicates. For example {A,A,B} and {A,B,B} have the same count, and every
            ' id of the first is found in the second, so they pass. A Nothing list on either side
            ' throws and yields False.
            If Not _ObjsToMorph.Count = iovOtherObj.ObjsToMorph.Count Then Exit Try
            For i As Integer = 0 To _ObjsToMorph.Count - 1
                If iovOtherObj.ObjsToMorph.IndexOf(_ObjsToMorph.Item(i)) < 0 Then Exit Try
            Next

            If Not _ControlPoints = iovOtherObj.ControlPoints Then Exit Try

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' ObjsToMorph is not checked, so an empty morph set still counts as valid. With the minimum at
    ''' 5, a ControlPoints value of 4 fails.
    ''' </summary>
    Friend Function IsValid() As Boolean
        Try
            If _Bottom = Empty Then Exit Try
            If _SideView = Empty Then Exit Try
            If Not _SideViewDir.IsValid Then Exit Try
            If _ControlPoints < _VPoints_MinValue Then Exit Try
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Friend Function ToXML() As String
        Try
            ' The null-conditional returns Nothing when ToXElement failed.
            Return ToXElement()?.ToString
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Friend Function ToXElement() As XElement
        Try
            ' The root element is named after the runtime type; ParseXML looks for the same name.
            Dim xElem As XElement = New XElement(Me.GetType.Name)
            ' The stored version is the executing assembly's, and ParseXML accepts only major
            ' version 5 when reading it back.
            xElem.Add(New XElement("Version", Assembly.GetExecutingAssembly.GetName.Version.ToString))
            xElem.Add(New XElement("Bottom", _Bottom.ToString))
            xElem.Add(New XElement("SideView", _SideView.ToString))
            ' An unset direction is left out, and ParseXML then rejects the element because it
            ' requires SideViewDir.
            If _SideViewDir.IsValid Then xElem.Add(New XElement("SideViewDir", JsonConvert.SerializeObject(_SideViewDir)))
            If _ObjsToMorph IsNot Nothing Then xElem.Add(New XElement("ObjsToMorph", _ObjsToMorph.ToText))
            xElem.Add(New XElement("ControlPoints", _ControlPoints.ToString))
            Return xElem
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Must run before any select method, since the scripted option and the typed-number branch
    ''' both use _VPoints_OptInteger. It starts at the current _ControlPoints and is bounded below
    ''' by _VPoints_MinValue.
    ''' </summary>
    Friend Sub CommandLineOptions()
        _VPoints_OptInteger = New OptionInteger(_ControlPoints, _VPoints_MinValue, Integer.MaxValue)
    End Sub
    Friend Function Bottom_Select(mode As RunMode, ByRef iovErrorDescription As String) As Rhino.Commands.Result
        Bottom_Select = Result.Nothing
        iovErrorDescription = Nothing
        Dim go As GetObject = Nothing
        Try
            ' Picking a new bottom clears the side view, its direction and the morph set, so those
            ' selections must be made again; ControlPoints is kept.
            _Bottom = DefaultProperties.Bottom
            _SideView = DefaultProperties.SideView
            _SideViewDir = DefaultProperties.SideViewDir
            _ObjsToMorph = DefaultProperties.ObjsToMorph

            ' Sub-object picks are off so whole objects are returned, and preselected objects are
            ' kept for filtering.
            go = New GetObject With {.SubObjectSelect = False, .DeselectAllBeforePostSelect = False}
            go.SetCommandPrompt(String.Format("{0} {1}", MyPlugin.d.Get("Select"), MyPlugin.d.Get("Bottom curve").ToLower))
            go.SetCustomGeometryFilter(AddressOf Bottom_SelectionFilter)
            go.EnableClearObjectsOnEntry(True)
            go.EnableUnselectObjectsOnExit(True)

            ' Only scripted runs accept typed numbers, which lets a script set the control point
            ' count at the prompt.
            If mode = RunMode.Scripted Then
                go.AcceptNumber(True, True)
            Else
                go.AcceptNumber(False, False)
            End If

            Dim gr As GetResult
            ' Each pass rebuilds the options and waits for exactly one pick. Option and Number
            ' results update the count and loop back; any other result, such as Cancel, ends the
            ' loop.
            Do
                go.ClearCommandOptions()
                If mode = RunMode.Scripted Then
                    Dim lvOptDisplaySettings As LocalizeStringPair = New LocalizeStringPair("VPoints", MyPlugin.d.Get("VPoints"))
                    _VPoints_OptIndex = go.AddOptionInteger(lvOptDisplaySettings, _VPoints_OptInteger)
                End If

                RhinoApp.SetFocusToMainWindow()
                gr = go.GetMultiple(1, 1)
                If gr = Rhino.Input.GetResult.Object Then Exit Do
                If gr = GetResult.Option Then
                    ' For example, choosing VPoints=8 sets _ControlPoints to 8 and prompts again.
                    If (go.OptionIndex = _VPoints_OptIndex) Then _ControlPoints = _VPoints_OptInteger.CurrentValue
                ElseIf gr = GetResult.Number Then
                    Dim lvNbr As Integer
                    ' go.Number is a Double, passed as text to IntegerTryParse; a value that does
                    ' not parse is ignored. With a minimum of 5, entering 3 prints the message and
                    ' keeps both values, while entering 7 sets both to 7.
                    If lib_Parse.IntegerTryParse(CStr(go.Number()), lvNbr) Then
                        If lvNbr >= _VPoints_MinValue Then
                            _VPoints_OptInteger.CurrentValue = lvNbr
                            _ControlPoints = lvNbr
                        Else
                            RhinoApp.WriteLine(String.Format(MyPlugin.d.Get("Number must be bigger than or equal to {0}"), _VPoints_MinValue))
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop

            If gr = GetResult.Cancel Then
                Bottom_Select = Result.Cancel
            End If

            ' The result stays Result.Nothing for results other than Object and Cancel, and
            ' becomes Success only when a picked object resolves.
            If Bottom_Select = Result.Nothing Then
                If go.ObjectCount > 0 Then
                    Dim lvRhObj As RhinoObject = go.Object(0).Object
                    If Not lvRhObj Is Nothing Then
                        _Bottom = lvRhObj.Id
                        Bottom_Select = Result.Success
                    End If
                End If
            End If

            ' Clears the selection highlight left by the prompt before the next step.
            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()
        Catch ex As Exception
            ' Exceptions are reported through the ByRef string rather than rethrown; go is
            ' disposed after the Try block in every case.
            iovErrorDescription = ex.Message
            Bottom_Select = Result.Failure
        End Try
        If Not go Is Nothing Then go.Dispose()
    End Function
    Friend Function SideView_Select(mode As RunMode, ByRef iovErrorDescription As String) As Rhino.Commands.Result
        SideView_Select = Result.Nothing
        iovErrorDescription = Nothing
        Dim go As GetObject = Nothing
        Try
            ' Bottom is kept, while the side view, its direction and the morph set start over.
            _SideView = DefaultProperties.SideView
            _SideViewDir = DefaultProperties.SideViewDir
            _ObjsToMorph = DefaultProperties.ObjsToMorph

            go = New GetObject With {.SubObjectSelect = False, .DeselectAllBeforePostSelect = False}
            go.SetCommandPrompt(String.Format("{0} {1}", MyPlugin.d.Get("Select"), MyPlugin.d.Get("Side view curve").ToLower))
            go.SetCustomGeometryFilter(AddressOf SideView_SelectionFilter)
            go.EnableClearObjectsOnEntry(True)
            go.EnableUnselectObjectsOnExit(True)

            If mode = RunMode.Scripted Then
                go.AcceptNumber(True, True)
            Else
                go.AcceptNumber(False, False)
            End If

            Dim gr As GetResult
            Do
                go.ClearCommandOptions()
                If mode = RunMode.Scripted Then
                    Dim lvOptDisplaySettings As LocalizeStringPair = New LocalizeStringPair("VPoints", MyPlugin.d.Get("VPoints"))
                    _VPoints_OptIndex = go.AddOptionInteger(lvOptDisplaySettings, _VPoints_OptInteger)
                End If

                RhinoApp.SetFocusToMainWindow()
                gr = go.GetMultiple(1, 1)
                If gr = Rhino.Input.GetResult.Object Then Exit Do
                If gr = GetResult.Option Then
                    If (go.OptionIndex = _VPoints_OptIndex) Then _ControlPoints = _VPoints_OptInteger.CurrentValue
                ElseIf gr = GetResult.Number Then
                    Dim lvNbr As Integer
                    If lib_Parse.IntegerTryParse(CStr(go.Number()), lvNbr) Then
                        If lvNbr >= _VPoints_MinValue Then
                            _VPoints_OptInteger.CurrentValue = lvNbr
                            _ControlPoints = lvNbr
                        Else
                            RhinoApp.WriteLine(String.Format(MyPlugin.d.Get("Number must be bigger than or equal to {0}"), _VPoints_MinValue))
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop

            If gr = GetResult.Cancel Then
                SideView_Select = Result.Cancel
            End If

            If SideView_Select = Result.Nothing Then
                If go.ObjectCount > 0 Then
                    Dim lvRhObj As RhinoObject = go.Object(0).Object
                    If Not lvRhObj Is Nothing Then _SideView = lvRhObj.Id

                    ' The direction was reset to Unset above, so this branch runs for every picked
                    ' curve. A planar curve supplies its plane normal; for example, a curve lying
                    ' in the world XZ plane gives a direction along plus or minus Y.
                    If Not SideViewDir.IsValid Then
                        Dim lvCrv As Curve = lib_Cast.Curve(lvRhObj)
                        Dim lvPln As New Plane
                        If lvCrv.TryGetPlane(lvPln, MyPlugin.ToleranceMillimeters) Then
                            _SideViewDir = lvPln.ZAxis
                            SideView_Select = Result.Success
                        Else
                            ' A non-planar curve makes the user pick a direction. An invalid
                            ' answer clears the side view, so the result stays Nothing and IsValid
                            ' fails.
                            _SideViewDir = Direction_Select(mode, lvRhObj)
                            If Not _SideViewDir.IsValid Then
                                _SideView = Empty
                            Else
                                SideView_Select = Result.Success
                            End If
                        End If
                    End If
                End If
            End If

            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()
        Catch ex As Exception
            iovErrorDescription = ex.Message
            SideView_Select = Result.Failure
        End Try
        If Not go Is Nothing Then go.Dispose()
    End Function
    Friend Function ObjsToMorph_Select(mode As RunMode, ByRef iovErrorDescription As String) As Rhino.Commands.Result
        ObjsToMorph_Select = Result.Nothing
        iovErrorDescription = Nothing
        Dim go As GetObject = Nothing
        Try
            ' Only the morph set is reset; the bottom and side view remain, and the filter below
            ' excludes them.
            _ObjsToMorph = DefaultProperties.ObjsToMorph

            go = New GetObject With {.SubObjectSelect = False, .DeselectAllBeforePostSelect = False}
            go.SetCommandPrompt(String.Format("{0} {1}", MyPlugin.d.Get("Select"), MyPlugin.d.Get("Objects to morph").ToLower))
            go.SetCustomGeometryFilter(AddressOf ObjsToMorph_SelectionFilter)
            go.EnableClearObjectsOnEntry(True)
            go.EnableUnselectObjectsOnExit(True)
            ' Pressing Enter with no selection returns GetResult.Nothing, which ends the loop with
            ' Result.Nothing and an empty set.
            go.AcceptNothing(True)

            If mode = RunMode.Scripted Then
                go.AcceptNumber(True, True)
            Else
                go.AcceptNumber(False, False)
            End If

            Dim gr As GetResult
            Do
                go.ClearCommandOptions()
                If mode = RunMode.Scripted Then
                    Dim lvOptDisplaySettings As LocalizeStringPair = New LocalizeStringPair("VPoints", MyPlugin.d.Get("VPoints"))
                    _VPoints_OptIndex = go.AddOptionInteger(lvOptDisplaySettings, _VPoints_OptInteger)
                End If

                RhinoApp.SetFocusToMainWindow()
                ' A minimum of 1 with a maximum of 0 allows any number of objects.
                gr = go.GetMultiple(1, 0)
                If gr = Rhino.Input.GetResult.Object Then Exit Do
                If gr = GetResult.Option Then
                    If (go.OptionIndex = _VPoints_OptIndex) Then _ControlPoints = _VPoints_OptInteger.CurrentValue
                ElseIf gr = GetResult.Number Then
                    Dim lvNbr As Integer
                    If lib_Parse.IntegerTryParse(CStr(go.Number()), lvNbr) Then
                        If lvNbr >= _VPoints_MinValue Then
                            _VPoints_OptInteger.CurrentValue = lvNbr
                            _ControlPoints = lvNbr
                        Else
                            RhinoApp.WriteLine(String.Format(MyPlugin.d.Get("Number must be bigger than or equal to {0}"), _VPoints_MinValue))
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop

            If gr = GetResult.Cancel Then
                ObjsToMorph_Select = Result.Cancel
            End If

            If ObjsToMorph_Select = Result.Nothing Then
                If go.ObjectCount > 0 Then
                    ' Ids are appended to the fresh list from the reset above, so no earlier ids
                    ' remain.
                    For i As Integer = 0 To go.ObjectCount - 1
                        Dim lvRhObj As RhinoObject = go.Object(i).Object
                        If Not lvRhObj Is Nothing Then _ObjsToMorph.Add(lvRhObj.Id)
                    Next
                    If _ObjsToMorph.Count > 0 Then ObjsToMorph_Select = Result.Success
                End If
            End If

            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()
        Catch ex As Exception
            iovErrorDescription = ex.Message
            ObjsToMorph_Select = Result.Failure
        End Try
        If Not go Is Nothing Then go.Dispose()
    End Function
    ''' <summary>
    ''' Delegates to sel_Directions.Vector_Select with the plugin dictionary and tolerance. On an
    ''' exception it returns the default Vector3d, with all components zero.
    ''' </summary>
    Friend Function Direction_Select(mode As RunMode, ByVal ivRhObject As RhinoObject) As Vector3d
        Try
            Direction_Select = sel_Directions.Vector_Select(MyPlugin.d, MyPlugin.ToleranceMillimeters)
        Catch ex As Exception
        End Try
    End Function
#End Region

#Region "Shared"
    ''' <summary>
    ''' Accepts either the element itself, whose name is compared case-insensitively, or the first
    ''' descendant with the exact type name, so an enclosing document can be passed.
    ''' </summary>
    Friend Shared Function ParseXML(ivNode As XElement, ByRef item As obj_BottomUnroll) As Boolean
        Try
            If ivNode Is Nothing Then Exit Try
            item = New obj_BottomUnroll
            Dim lvTypeName As String = item.GetType.Name
            Dim lvElement As XElement = If(ivNode.Name.LocalName.Equals(lvTypeName, OrdinalIgnoreCase), ivNode, ivNode.Descendants(lvTypeName).FirstOrDefault())
            If lvElement Is Nothing Then Exit Try

            Dim lvStr As String = lvElement.Element("Version")?.Value?.Trim
            Dim lvVersion As Version = Nothing
            ' A missing or unparsable Version rejects the node.
            If String.IsNullOrWhiteSpace(lvStr) OrElse Not Version.TryParse(lvStr, lvVersion) Then Exit Try

            If lvVersion.Major = 5 Then
                lvStr = lvElement.Element("Bottom")?.Value?.Trim : GuidTryParse(lvStr, item.Bottom)
                lvStr = lvElement.Element("SideView")?.Value?.Trim : GuidTryParse(lvStr, item.SideView)
                lvStr = lvElement.Element("SideViewDir")?.Value?.Trim
                ' A missing SideViewDir aborts here. The other fields are not checked one by one;
                ' the IsValid call at the end decides for them.
                If String.IsNullOrWhiteSpace(lvStr) Then Exit Try
                item.SideViewDir = JsonConvert.DeserializeObject(lvStr, GetType(Vector3d))
                lvStr = lvElement.Element("ObjsToMorph")?.Value?.Trim : item.ObjsToMorph = ToGuidList(lvStr)
                lvStr = lvElement.Element("ControlPoints")?.Value?.Trim : IntegerTryParse(lvStr, item.ControlPoints)
                ' For example, a ControlPoints value of 3 or an empty Bottom id makes the whole
                ' parse fail.
                If Not item.IsValid Then Exit Try
                Return True
            Else
                Exit Try
            End If
        Catch ex As Exception
        End Try
        ' Every failure path leaves item as Nothing, even though a new instance was created above.
        item = Nothing
        Return False
    End Function
    ''' <summary>
    ''' Malformed XML makes XElement.Parse throw; the exception is caught here and the function
    ''' returns False.
    ''' </summary>
    Friend Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_BottomUnroll) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Exit Try
            Return ParseXML(XElement.Parse(ivXMLContent), item)
        Catch ex As Exception
        End Try
        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Uses New(False) because New(True) calls ToDefault, which calls this function, and that would
    ''' recurse without end. Each call builds a new list, so instances never share an ObjsToMorph
    ''' list through the defaults.
    ''' </summary>
    Friend Shared Function DefaultProperties() As obj_BottomUnroll
        Return New obj_BottomUnroll(False) With {
            .Bottom = Empty,
            .SideView = Empty,
            .SideViewDir = Vector3d.Unset,
            .ObjsToMorph = New List(Of Guid),
            .ControlPoints = _VPoints_MinValue
        }
    End Function
    ''' <summary>
    ''' Overwrites every property, including replacing ObjsToMorph with a new empty list.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_BottomUnroll)
        With DefaultProperties()
            item.Bottom = .Bottom
            item.SideView = .SideView
            item.SideViewDir = .SideViewDir
            item.ObjsToMorph = .ObjsToMorph
            item.ControlPoints = .ControlPoints
        End With
    End Sub
#End Region

#Region "Privates"
    ''' <summary>
    ''' Accepts only closed curves; other object types and any exception return False.
    ''' </summary>
    Private Function Bottom_SelectionFilter(ivRhObj As RhinoObject, ivGBase As GeometryBase, ivCI As ComponentIndex) As Boolean
        Try
            If ivRhObj.ObjectType = ObjectType.Curve Then
                Return lib_Cast.Curve(ivRhObj).IsClosed
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The reverse of the bottom filter: only open curves, so one curve cannot serve as both the
    ''' bottom and the side view.
    ''' </summary>
    Private Function SideView_SelectionFilter(ivRhObj As RhinoObject, ivGBase As GeometryBase, ivCI As ComponentIndex) As Boolean
        Try
            If ivRhObj.ObjectType = ObjectType.Curve Then
                Return Not lib_Cast.Curve(ivRhObj).IsClosed
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Accepts any object except the current bottom and side view curves, which is why the morph
    ''' set is picked after those two. Empty ids are skipped, so an unset curve excludes nothing.
    ''' </summary>
    Private Function ObjsToMorph_SelectionFilter(ivRhObj As RhinoObject, ivGBase As GeometryBase, ivCI As ComponentIndex) As Boolean
        Try
            Dim lvDbIds As New List(Of Guid)
            If Not _Bottom = Empty Then lvDbIds.Add(_Bottom)
            If Not _SideView = Empty Then lvDbIds.Add(_SideView)
            Return (lvDbIds.IndexOf(ivRhObj.Id) < 0)
        Catch ex As Exception
        End Try
        Return False
    End Function
#End Region

End Class
End Namespace
