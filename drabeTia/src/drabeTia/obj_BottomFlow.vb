' Holds a set of Rhino picks: a closed bottom curve and its direction, an open side-view curve and
' its direction, a list of other object ids, and a control-point count of at least 5.
' Bottom_Select, SideView_Select and ObjsToMorph_Select fill these fields from command-line
' selections. Each one resets the fields of the picks that follow it, so they are meant to run in
' that order, and the objects filter excludes the two curves already chosen. In scripted mode the
' three share _VPoints_OptInteger, built by CommandLineOptions, so the count can be changed at any
' prompt. ToXElement and ParseXML round-trip the state as XML, with vectors stored as JSON, and
' IsValid decides whether parsed data is accepted.
Imports Newtonsoft.Json
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports [lib].net.lib_Convert
Imports [lib].net.lib_Parse
Imports [lib].rhino.net.sel_Directions

Namespace drabeTia
Friend Class obj_BottomFlow
    Implements IDisposable

#Region " Private: Fields (Common)"
    ' Flag: Has Dispose already been called?
    Private _disposed As Boolean = False

    ''' <summary>
    ''' Wraps IntPtr.Zero with ownership set to True; Dispose releases it once, guarded by
    ''' _disposed.
    ''' </summary>
    Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)
#End Region

#Region " Private: Fields (Specific)"
    ''' <summary>
    ''' Option object backing the "VPoints" command-line option; created by CommandLineOptions and
    ''' read and written by all three selection loops.
    ''' </summary>
    Private _VPoints_OptInteger As OptionInteger
    ''' <summary>
    ''' Index that the most recent AddOptionInteger call returned, compared against go.OptionIndex
    ''' to tell whether the VPoints option was the one chosen.
    ''' </summary>
    Private _VPoints_OptIndex As Integer

    Private _Bottom As Guid
    Private _BottomDir As Vector3d
    Private _SideView As Guid
    Private _SideViewDir As Vector3d
    ''' <summary>
    ''' Ids of the picked objects; order carries no meaning for IsEqual, and ParseXML rebuilds the
    ''' list from the text that ToText produced.
    ''' </summary>
    Private _ObjsToMorph As List(Of Guid)
    Private _ControlPoints As Integer
#End Region

#Region " Friend: Constants"
    ''' <summary>
    ''' Lower bound for the control-point count, used as the option minimum, the default count, the
    ''' check on typed numbers and the IsValid threshold.
    ''' </summary>
    Friend Shared _VPoints_MinValue As Integer = 5
#End Region

#Region "INIT"
    Friend Sub New(Optional optToDefault As Boolean = True)

        ' With False, no defaults are applied, so the fields keep their type defaults (empty
        ' Guids, zero vectors, a Nothing list, count 0); DefaultProperties relies on this to avoid
        ' recursing through ToDefault.
        If optToDefault Then

            Try
                Call ToDefault(Me)

                Exit Sub

            Catch ex As Exception

            End Try

            ' Reached only when ToDefault throws.
            _Bottom = Guid.Empty
        End If

    End Sub

    Friend Sub New(ByVal item As obj_BottomFlow)

        Try
            If Not item Is Nothing Then

                ' ToDefault gives this instance its own new list first, so AddRange copies the ids
                ' instead of sharing item's list.
                Call ToDefault(Me)

                _Bottom = item.Bottom
                _BottomDir = item.BottomDir
                _SideView = item.SideView
                _SideViewDir = item.SideViewDir

                If Not item.ObjsToMorph Is Nothing Then _ObjsToMorph.AddRange(item.ObjsToMorph)

                _ControlPoints = item.ControlPoints

                Exit Sub

            End If
        Catch ex As Exception

        End Try

        ' Reached when item is Nothing or the copy throws; the other fields then keep their type
        ' defaults, including a Nothing list.
        _Bottom = Guid.Empty
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs its body once; later calls return at the _disposed check.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If _disposed Then Exit Sub

        If disposing Then
            _handle.Dispose()
        End If

        _disposed = True
    End Sub
#End Region

#Region "PROPERTIES"
    Friend Property Bottom() As Guid
        Get
            Return _Bottom
        End Get
        Set
            _Bottom = Value
        End Set
    End Property

    Friend Property BottomDir() As Vector3d
        Get
            Return _BottomDir
        End Get
        Set(value As Vector3d)
            _BottomDir = value
        End Set
    End Property

    Friend Property SideView() As Guid
        Get
            Return _SideView
        End Get
        Set
            _SideView = Value
        End Set
    End Property

    Friend Property SideViewDir() As Vector3d
        Get
            Return _SideViewDir
        End Get
        Set
            _SideViewDir = Value
        End Set
    End Property

    Friend Property ObjsToMorph() As List(Of Guid)
        Get
            Return _ObjsToMorph
        End Get
        Set
            _ObjsToMorph = Value
        End Set
    End Property

    Friend Property ControlPoints() As Integer
        Get
            Return _ControlPoints
        End Get
        Set(value As Integer)
            _ControlPoints = value
        End Set
    End Property
#End Region

#Region " Friend: Methods (Common)"
    ''' <summary>
    ''' The tolerance is given in degrees and compared in radians, so 1 degree becomes about 0.01745
    ''' rad of allowed angle between the direction vectors.
    ''' </summary>
    Friend Function IsEqual(ByRef iovOtherObj As obj_BottomFlow, ivAngleToleranceDegrees As Double) As Boolean

        Try
            If iovOtherObj Is Nothing Then Return False

            Dim angleTolerance As Double = RhinoMath.ToRadians(ivAngleToleranceDegrees)

            If _Bottom <> iovOtherObj.Bottom Then Return False
            If Vector3d.VectorAngle(_BottomDir, iovOtherObj.BottomDir) > angleTolerance Then Return False

            If _SideView <> iovOtherObj.SideView Then Return False
            If Vector3d.VectorAngle(_SideViewDir, iovOtherObj.SideViewDir) > angleTolerance Then Return False

            ' If either list is Nothing, this access throws and the catch makes the result False.
            If _ObjsToMorph.Count <> iovOtherObj.ObjsToMorph.Count Then Return False

            ' Membership is checked one way only with matching counts, so order is ignored; with
            ' ids A and B, [A, A] and [A, B] compare equal.
            For i As Integer = 0 To _ObjsToMorph.Count - 1
                If iovOtherObj.ObjsToMorph.IndexOf(_ObjsToMorph(i)) < 0 Then Return False
            Next

            If _ControlPoints <> iovOtherObj.ControlPoints Then Return False

            Return True

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Both curve ids must be set, both directions must be valid vectors (an unset vector from
    ''' DefaultProperties fails), and the count must reach _VPoints_MinValue.
    ''' </summary>
    Friend Function IsValid() As Boolean

        Try
            If _Bottom = Guid.Empty Then Return False
            If Not _BottomDir.IsValid Then Return False
            If _SideView = Guid.Empty Then Return False
            If Not _SideViewDir.IsValid Then Return False
            If _ControlPoints < _VPoints_MinValue Then Return False

            Return True

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns Nothing when ToXElement returns Nothing or anything throws.
    ''' </summary>
    Friend Function ToXML() As String
        Try
            Dim xElem As XElement = ToXElement()

            Return xElem?.ToString()
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    Friend Function ToXElement() As XElement
        Try
            ' The root element is named after the runtime type, which is the name ParseXML looks
            ' for.
            Dim xElem As New XElement(Me.GetType().Name)

            ' The executing assembly's version is written here; ParseXML accepts only a major
            ' version of 5.
            xElem.Add(New XElement("Version", Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString))
            xElem.Add(New XElement("Bottom", _Bottom.ToString))

            ' An invalid direction is left out entirely; ParseXML then fails on the missing
            ' element, so XML written before a direction is chosen does not parse back.
            If _BottomDir.IsValid Then xElem.Add(New XElement("BottomDir", JsonConvert.SerializeObject(_BottomDir)))

            xElem.Add(New XElement("SideView", _SideView.ToString))

            If _SideViewDir.IsValid Then xElem.Add(New XElement("SideViewDir", JsonConvert.SerializeObject(_SideViewDir)))

            If Not _ObjsToMorph Is Nothing Then xElem.Add(New XElement("ObjsToMorph", ToText(_ObjsToMorph)))

            xElem.Add(New XElement("ControlPoints", _ControlPoints.ToString))

            Return xElem
        Catch ex As Exception

        End Try

        Return Nothing
    End Function
#End Region

#Region " Friend: Methods (Specific)"

    ''' <summary>
    ''' Must run before any selection method in scripted mode, because the option registration and
    ''' the typed-number branch both use the object created here; the option starts at the current
    ''' count and is bounded below by _VPoints_MinValue.
    ''' </summary>
    Friend Sub CommandLineOptions()

        _VPoints_OptInteger = New OptionInteger(Me._ControlPoints, _VPoints_MinValue, Integer.MaxValue)

    End Sub

    ''' <summary>
    ''' Returns Success only when a closed curve is picked and a direction is obtained, Cancel on
    ''' cancel, Failure with the exception message on an error, and Nothing otherwise.
    ''' </summary>
    Friend Function Bottom_Select(mode As RunMode, ByRef iovErrorDescription As String) As Result

        Dim rCOMM As Result = Result.Nothing
        iovErrorDescription = Nothing

        Dim go As GetObject = Nothing

        Try

            ' Resetting the side view and object list as well forces them to be picked again after
            ' a new bottom; resetting the direction to an unset vector means the direction is
            ' always recomputed below.
            Me._Bottom = DefaultProperties._Bottom
            Me._BottomDir = DefaultProperties._BottomDir
            Me._SideView = DefaultProperties._SideView
            Me._SideViewDir = DefaultProperties._SideViewDir
            Me._ObjsToMorph = DefaultProperties._ObjsToMorph


            go = New Rhino.Input.Custom.GetObject With {
                    .SubObjectSelect = False,
                    .DeselectAllBeforePostSelect = False
                }

            ' Prompt text is built from the plug-in's localized strings.
            go.SetCommandPrompt(String.Format("{0} {1}", Declares.MyPlugin.d.Get("Select"), Declares.MyPlugin.d.Get("Bottom curve").ToLower))

            go.SetCustomGeometryFilter(AddressOf Bottom_SelectionFilter)
            ' Objects already selected before the prompt are not taken as the answer, and the
            ' picked object is unselected when the get ends.
            go.EnableClearObjectsOnEntry(True)
            go.EnableUnselectObjectsOnExit(True)

            ' Typed numbers, zero included, are accepted only when scripted; interactively a
            ' Number result cannot occur.
            If mode = RunMode.Scripted Then
                go.AcceptNumber(True, True)
            Else
                go.AcceptNumber(False, False)
            End If

            Dim go_res As GetResult

            Do

                ' rimozione opzioni aggiunte precedentemente
                go.ClearCommandOptions()

                If mode = RunMode.Scripted Then

                    ' necessaria per ottenere l'indice di particolari opzioni
                    Dim localEN As New LocalizeStringPair("VPoints", Declares.MyPlugin.d.Get("VPoints"))
                    _VPoints_OptIndex = go.AddOptionInteger(localEN, _VPoints_OptInteger)

                End If

                RhinoApp.SetFocusToMainWindow()

                ' Exactly one object is required.
                go_res = go.GetMultiple(1, 1)

                If go_res = GetResult.Object Then
                    Exit Do
                ElseIf go_res = GetResult.Option Then

                    ' Rhino has already stored the new option value in _VPoints_OptInteger, so it
                    ' is copied into the count and the prompt is shown again.
                    If go.OptionIndex = _VPoints_OptIndex Then
                        ' se siamo qui vuol dire che il valore è stato cambiato nelle opzioni (vedi nota 20220117_01)
                        Me._ControlPoints = _VPoints_OptInteger.CurrentValue
                    End If

                    Continue Do

                ElseIf go_res = GetResult.Number Then

                    Dim tmpInteger As Integer
                    ' go.Number is a Double turned into text before parsing; typing 7 sets both
                    ' the option and the count to 7, while typing 3 prints the minimum message and
                    ' leaves the count unchanged.
                    If IntegerTryParse(CStr(go.Number), tmpInteger) Then

                        If tmpInteger >= _VPoints_MinValue Then

                            _VPoints_OptInteger.CurrentValue = tmpInteger

                            Me._ControlPoints = tmpInteger
                        Else
                            RhinoApp.WriteLine(String.Format(Declares.MyPlugin.d.Get("Number must be bigger than or equal to {0}"), _VPoints_MinValue))
                        End If


                    End If

                    Continue Do

                End If

                ' Any other result (Cancel, Nothing and so on) ends the loop; only Cancel is
                ' mapped to a distinct return value.
                Exit Do

            Loop While True

            If go_res = GetResult.Cancel Then rCOMM = Result.Cancel

            If rCOMM = Result.Nothing Then

                If go.ObjectCount > 0 Then

                    Dim rhObj As RhinoObject = go.Object(0).Object
                    If Not rhObj Is Nothing Then

                        Me._Bottom = rhObj.Id

                        ' Always true after the reset above, so the direction comes from the
                        ' curve's plane or from the user.
                        If Not Me._BottomDir.IsValid Then

                            Dim crv = [lib].rhino.net.lib_Cast.Curve(rhObj)
                            Dim pl As New Plane

                            ' A planar closed curve yields its plane within the plug-in tolerance,
                            ' and the plane normal becomes the bottom direction.
                            If crv.TryGetPlane(pl, Declares.MyPlugin.ToleranceMillimeters()) Then

                                ' plane obtained

                                Me._BottomDir = pl.ZAxis
                                rCOMM = Result.Success

                            Else

                                ' plane not obtained

                                Me._BottomDir = Direction_Select(mode, rhObj)

                                ' Without a usable direction the curve id is cleared so the object
                                ' stays invalid, and the result remains Nothing.
                                If Not Me._BottomDir.IsValid Then
                                    ' invalid direction

                                    ' reset property (curve only)
                                    Me._Bottom = DefaultProperties()._Bottom
                                Else
                                    ' direction obtained

                                    rCOMM = Result.Success
                                End If

                            End If

                        End If
                    End If
                End If
            End If

            ' Clears the selection and refreshes the views whether or not a pick succeeded.
            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()

        Catch ex As Exception
            iovErrorDescription = ex.Message
            rCOMM = Result.Failure
        End Try

        ' The getter is disposed on every path, including after an exception.
        If Not go Is Nothing Then go.Dispose()

        Return rCOMM

    End Function

    ''' <summary>
    ''' Same flow as Bottom_Select, for an open curve; it resets only the side view and the object
    ''' list, so the bottom pick is kept.
    ''' </summary>
    Friend Function SideView_Select(mode As RunMode, ByRef iovErrorDescription As String) As Result

        Dim rCOMM As Result = Result.Nothing
        iovErrorDescription = Nothing

        Dim go As GetObject = Nothing

        Try

            Me._SideView = DefaultProperties._SideView
            Me._SideViewDir = DefaultProperties._SideViewDir
            Me._ObjsToMorph = DefaultProperties._ObjsToMorph


            ' Unlike the bottom getter, this one uses a filter that admits only open curves.
            go = New Rhino.Input.Custom.GetObject With {
                    .SubObjectSelect = False,
                    .DeselectAllBeforePostSelect = False
                }

            go.SetCommandPrompt(String.Format("{0} {1}", Declares.MyPlugin.d.Get("Select"), Declares.MyPlugin.d.Get("Side view curve").ToLower))

            go.SetCustomGeometryFilter(AddressOf SideView_SelectionFilter)
            go.EnableClearObjectsOnEntry(True)
            go.EnableUnselectObjectsOnExit(True)

            If mode = RunMode.Scripted Then
                go.AcceptNumber(True, True)
            Else
                go.AcceptNumber(False, False)
            End If

            Dim go_res As GetResult

            Do

                ' rimozione opzioni aggiunte precedentemente
                go.ClearCommandOptions()

                If mode = RunMode.Scripted Then

                    ' necessaria per ottenere l'indice di particolari opzioni
                    Dim localEN As New LocalizeStringPair("VPoints", Declares.MyPlugin.d.Get("VPoints"))
                    _VPoints_OptIndex = go.AddOptionInteger(localEN, _VPoints_OptInteger)

                End If

                RhinoApp.SetFocusToMainWindow()

                go_res = go.GetMultiple(1, 1)

                If go_res = GetResult.Object Then
                    Exit Do
                ElseIf go_res = GetResult.Option Then

                    If go.OptionIndex = _VPoints_OptIndex Then
                        ' se siamo qui vuol dire che il valore è stato cambiato nelle opzioni (vedi nota 20220117_01)
                        Me._ControlPoints = _VPoints_OptInteger.CurrentValue
                    End If

                    Continue Do

                ElseIf go_res = GetResult.Number Then

                    Dim tmpInteger As Integer
                    If IntegerTryParse(CStr(go.Number), tmpInteger) Then

                        If tmpInteger >= _VPoints_MinValue Then

                            _VPoints_OptInteger.CurrentValue = tmpInteger

                            Me._ControlPoints = tmpInteger
                        Else
                            RhinoApp.WriteLine(String.Format(Declares.MyPlugin.d.Get("Number must be bigger than or equal to {0}"), _VPoints_MinValue))
                        End If


                    End If

                    Continue Do

                End If

                Exit Do

            Loop While True

            If go_res = GetResult.Cancel Then rCOMM = Result.Cancel

            If rCOMM = Result.Nothing Then

                If go.ObjectCount > 0 Then

                    Dim rhObj As RhinoObject = go.Object(0).Object
                    If Not rhObj Is Nothing Then

                        Me._SideView = rhObj.Id

                        ' Always true after the reset above, so the side-view direction is
                        ' recomputed each time.
                        If Not Me._SideViewDir.IsValid Then

                            Dim crv = [lib].rhino.net.lib_Cast.Curve(rhObj)
                            Dim pl As New Plane

                            If crv.TryGetPlane(pl, Declares.MyPlugin.ToleranceMillimeters()) Then

                                ' plane obtained

                                Me._SideViewDir = pl.ZAxis
                                rCOMM = Result.Success

                            Else

                                ' plane not obtained

                                Me._SideViewDir = Direction_Select(mode, rhObj)

                                ' A new Guid here is Guid.Empty, the same value DefaultProperties
                                ' uses.
                                If Not Me._SideViewDir.IsValid Then
                                    ' invalid direction

                                    ' reset property (curve only)
                                    Me._SideView = New Guid
                                Else
                                    ' direction obtained

                                    rCOMM = Result.Success
                                End If

                            End If

                        End If
                    End If
                End If
            End If

            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()

        Catch ex As Exception
            iovErrorDescription = ex.Message
            rCOMM = Result.Failure
        End Try

        If Not go Is Nothing Then go.Dispose()

        Return rCOMM

    End Function

    ''' <summary>
    ''' Collects one or more objects; it resets only the object list, so both curve picks are kept
    ''' and the filter can exclude them.
    ''' </summary>
    Friend Function ObjsToMorph_Select(mode As RunMode, ByRef iovErrorDescription As String) As Result

        Dim rCOMM As Result = Result.Nothing
        iovErrorDescription = Nothing

        Dim go As GetObject = Nothing

        Try

            ' DefaultProperties creates a new empty list, so ids from an earlier run are dropped
            ' rather than appended to.
            Me._ObjsToMorph = DefaultProperties._ObjsToMorph

            go = New Rhino.Input.Custom.GetObject With {
                    .SubObjectSelect = False,
                    .DeselectAllBeforePostSelect = False
                }

            go.SetCommandPrompt(String.Format("{0} {1}", Declares.MyPlugin.d.Get("Select"), Declares.MyPlugin.d.Get("Objects to morph").ToLower))

            go.SetCustomGeometryFilter(AddressOf ObjsToMorph_SelectionFilter)
            go.EnableClearObjectsOnEntry(True)
            go.EnableUnselectObjectsOnExit(True)
            ' Pressing Enter without picking returns GetResult.Nothing, which leaves the loop with
            ' no objects and returns Result.Nothing.
            go.AcceptNothing(True)

            If mode = RunMode.Scripted Then
                go.AcceptNumber(True, True)
            Else
                go.AcceptNumber(False, False)
            End If

            Dim go_res As GetResult

            Do

                ' rimozione opzioni aggiunte precedentemente
                go.ClearCommandOptions()

                If mode = RunMode.Scripted Then

                    ' necessaria per ottenere l'indice di particolari opzioni
                    Dim localEN As New LocalizeStringPair("VPoints", Declares.MyPlugin.d.Get("VPoints"))
                    _VPoints_OptIndex = go.AddOptionInteger(localEN, _VPoints_OptInteger)

                End If

                RhinoApp.SetFocusToMainWindow()

                ' At least one object, with 0 as the maximum meaning no upper limit.
                go_res = go.GetMultiple(1, 0)

                If go_res = GetResult.Object Then
                    Exit Do
                ElseIf go_res = GetResult.Option Then

                    If go.OptionIndex = _VPoints_OptIndex Then
                        ' se siamo qui vuol dire che il valore è stato cambiato nelle opzioni (vedi nota 20220117_01)
                        Me._ControlPoints = _VPoints_OptInteger.CurrentValue
                    End If

                    Continue Do

                ElseIf go_res = GetResult.Number Then

                    Dim tmpInteger As Integer
                    If IntegerTryParse(CStr(go.Number), tmpInteger) Then

                        If tmpInteger >= _VPoints_MinValue Then

                            _VPoints_OptInteger.CurrentValue = tmpInteger

                            Me._ControlPoints = tmpInteger
                        Else
                            RhinoApp.WriteLine(String.Format(Declares.MyPlugin.d.Get("Number must be bigger than or equal to {0}"), _VPoints_MinValue))
                        End If

                    End If

                    Continue Do

                End If

                Exit Do

            Loop While True

            If go_res = GetResult.Cancel Then rCOMM = Result.Cancel

            If rCOMM = Result.Nothing Then

                If go.ObjectCount > 0 Then

                    ' Ids are appended in pick order; entries whose RhinoObject is Nothing are
                    ' skipped.
                    For i As Integer = 0 To go.ObjectCount - 1

                        Dim rhObj As RhinoObject = go.Object(i).Object
                        If Not rhObj Is Nothing Then Me._ObjsToMorph.Add(rhObj.Id)

                    Next

                    ' Success needs at least one id actually added.
                    If Me._ObjsToMorph.Count > 0 Then
                        rCOMM = Result.Success
                    End If

                End If
            End If

            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            RhinoDoc.ActiveDoc.Views.Redraw()

        Catch ex As Exception
            iovErrorDescription = ex.Message
            rCOMM = Result.Failure
        End Try

        If Not go Is Nothing Then go.Dispose()

        Return rCOMM

    End Function

    ''' <summary>
    ''' The mode and object arguments are not used; the direction comes from the shared vector
    ''' picker with the plug-in's strings and tolerance.
    ''' </summary>
    Friend Function Direction_Select(mode As RunMode, ivRhObject As RhinoObject) As Vector3d

        Try

            Return Vector_Select(Declares.MyPlugin.d, Declares.MyPlugin.ToleranceMillimeters())

        Catch ex As Exception

        End Try

        ' Returning Nothing from a Vector3d function gives the zero vector.
        Return Nothing

    End Function

    ''' <summary>
    ''' Restituisce i valori di default proprietà dell'oggetto.
    ''' </summary>
    Friend Shared Function DefaultProperties() As obj_BottomFlow

        ' Built with optToDefault False so that constructing the defaults does not call ToDefault,
        ' which would call back here.
        Return New obj_BottomFlow(False) With {
                .Bottom = Guid.Empty,
                .BottomDir = Vector3d.Unset,
                .SideView = Guid.Empty,
                .SideViewDir = Vector3d.Unset,
                .ObjsToMorph = New List(Of Guid),
                .ControlPoints = _VPoints_MinValue
            }

    End Function

    ''' <param name="item">Oggetto da portare ai valori di default proprietà.</param>
    Friend Shared Sub ToDefault(ByRef item As obj_BottomFlow)

        ' A fresh default object is built on each call, so the list assigned to item is new and
        ' not shared with any other instance.
        Dim defObj As obj_BottomFlow = DefaultProperties()

        With item
            .Bottom = defObj.Bottom
            .BottomDir = defObj.BottomDir
            .SideView = defObj.SideView
            .SideViewDir = defObj.SideViewDir
            .ObjsToMorph = defObj.ObjsToMorph
            .ControlPoints = defObj.ControlPoints
        End With

    End Sub

    ''' <summary>
    ''' Funzione di parsing del file xml.
    ''' </summary>
    ''' <param name="ivNode">Nodo Xml contenente le informazioni.</param>
    ''' <param name="item">Oggetto restituito.</param>
    Friend Shared Function ParseXML(ivNode As XElement, ByRef item As obj_BottomFlow) As Boolean

        ' Any failure, whether a missing node, a version other than 5, missing directions, failed
        ' validation or an exception, ends at default_handler with item set to Nothing and False
        ' returned.
        Try
            ' se il nodo nn è definito
            If ivNode Is Nothing Then GoTo default_handler

            ' The item is created with defaults first, so an element whose value does not parse
            ' leaves that field at its default.
            item = New obj_BottomFlow

            ' ricavo il nome della classe da utilizzare nel resto della subroutine
            Dim className As String = item.GetType.Name

            ' se il nodo di input è già quello corretto utilizzo
            ' quello, in caso contrario cerco il corrispondente figlio.
            Dim currNode As XElement = If(ivNode.Name.LocalName.Equals(className, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(className).FirstOrDefault)

            ' se il nodo nn è stato trovato
            If currNode Is Nothing Then GoTo default_handler

            ' leggo la versione
            Dim verText As String = currNode.Element("Version")?.Value?.Trim
            Dim ver As Version = Nothing
            If String.IsNullOrWhiteSpace(verText) OrElse Not Version.TryParse(verText, ver) Then GoTo default_handler

            If ver.Major = 5 Then ' ### VERSION 5.x #######################################################


                Dim data As String
                With item

                    ' Bottom
                    data = currNode.Element("Bottom")?.Value?.Trim
                    ' The Guid parse writes into the property through its reference argument; the
                    ' returned success flag is ignored, and IsValid later rejects an empty id.
                    GuidTryParse(data, .Bottom)

                    ' BottomDir
                    data = currNode.Element("BottomDir")?.Value?.Trim
                    ' The direction elements are required because the vector cannot be rebuilt
                    ' from defaults.
                    If String.IsNullOrWhiteSpace(data) Then GoTo default_handler
                    .BottomDir = JsonConvert.DeserializeObject(Of Vector3d)(data)

                    ' SideView
                    data = currNode.Element("SideView")?.Value?.Trim
                    GuidTryParse(data, .SideView)

                    ' SideViewDir
                    data = currNode.Element("SideViewDir")?.Value?.Trim
                    If String.IsNullOrWhiteSpace(data) Then GoTo default_handler
                    .SideViewDir = JsonConvert.DeserializeObject(Of Vector3d)(data)

                    ' ObjsToMorph
                    data = currNode.Element("ObjsToMorph")?.Value?.Trim
                    ' Produces the list from the text written by ToText in ToXElement.
                    .ObjsToMorph = ToGuidList(data)

                    ' ControlPoints
                    data = currNode.Element("ControlPoints")?.Value?.Trim
                    IntegerTryParse(data, .ControlPoints)

                End With

                ' Even well-formed XML is rejected when the resulting state fails IsValid, for
                ' example a count below 5.
                If Not item.IsValid Then GoTo default_handler

                Return True

            Else

                GoTo default_handler

            End If

        Catch ex As Exception

        End Try

default_handler:

        item = Nothing

        Return False

    End Function

    ''' <summary>
    ''' Funzione di parsing del file xml.
    ''' </summary>
    ''' <param name="ivXMLContent">Contenuto xml relativo all'oggetto.</param>
    ''' <param name="item">Oggetto restituito.</param>
    Friend Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_BottomFlow) As Boolean

        ' Empty or whitespace input, and text that XElement.Parse cannot read, both return False
        ' with item set to Nothing.
        Try

            If Not String.IsNullOrWhiteSpace(ivXMLContent) Then

                Return ParseXML(XElement.Parse(ivXMLContent), item)

            End If

        Catch ex As Exception

        End Try

        item = Nothing

        Return False

    End Function


#End Region

#Region " Private: Methods"

    ''' <summary>
    ''' Admits only closed curves; any other object type, or an error in the cast, is rejected.
    ''' </summary>
    Private Function Bottom_SelectionFilter(ByVal ivRhObj As RhinoObject, ByVal ivGBase As GeometryBase, ByVal ivCI As ComponentIndex) As Boolean

        Try

            If ivRhObj.ObjectType = ObjectType.Curve Then
                Return [lib].rhino.net.lib_Cast.Curve(ivRhObj).IsClosed
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' The reverse of the bottom filter: only open curves pass.
    ''' </summary>
    Private Function SideView_SelectionFilter(ByVal ivRhObj As RhinoObject, ByVal ivGBase As GeometryBase, ByVal ivCI As ComponentIndex) As Boolean

        Try

            If ivRhObj.ObjectType = ObjectType.Curve Then
                Return Not [lib].rhino.net.lib_Cast.Curve(ivRhObj).IsClosed
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Admits any object except the bottom and side-view curves already chosen, so neither can be
    ''' added to the list.
    ''' </summary>
    Private Function ObjsToMorph_SelectionFilter(ByVal ivRhObj As RhinoObject, ByVal ivGBase As GeometryBase, ByVal ivCI As ComponentIndex) As Boolean

        Try

            Dim readOnly_List As New List(Of Guid)
            If _Bottom <> Guid.Empty Then readOnly_List.Add(_Bottom)
            If Me._SideView <> Guid.Empty Then readOnly_List.Add(_SideView)

            Return readOnly_List.IndexOf(ivRhObj.Id) < 0

        Catch ex As Exception

        End Try

        Return False

    End Function

#End Region


End Class
End Namespace
