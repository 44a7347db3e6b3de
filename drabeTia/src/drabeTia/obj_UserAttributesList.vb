' Holds an ordered list of runtime variable items that can be read from a Rhino object's user
' strings and written to or read from XML. Constructors start from an empty list through
' ToDefault, and on failure they leave the list Nothing, so members that touch it then throw or
' return their failure value. ToXElement writes a Version element followed by numbered item
' children, and ParseXML reads them back only when the major version is 5, rejecting the result if
' any item fails IsValid. GetObjects uses ParseUserStrings to filter the active document's objects
' by one key and value.
Imports System.Reflection
Imports System.Xml.Linq
Imports Rhino
Imports Rhino.DocObjects

Namespace drabeTia
Friend Class obj_UserAttributesList
    Implements IDisposable

    ''' <summary>
    ''' Backing store for every member; it is Nothing after a failed constructor or when the first
    ''' constructor is given False.
    ''' </summary>
    Private _objlist As List(Of [lib].net.obj_RuntimeVariableItem)

    Private _disposed As Boolean = False
    ''' <summary>
    ''' Dispose releases only this handle and sets the _disposed flag; the item list is left
    ''' untouched.
    ''' </summary>
    Private _handle As New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    ''' <summary>
    ''' With the default True the list starts empty; passing False leaves _objlist Nothing until
    ''' ToDefault is called on the instance.
    ''' </summary>
    Friend Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then
                ToDefault(Me)

            End If
        Catch ex As Exception
            GoTo error_opts
        End Try

        Exit Sub
' Failure path: the instance keeps a Nothing list instead of an empty one.
error_opts:
        _objlist = Nothing
    End Sub
    ''' <summary>
    ''' Each source item is wrapped in a new obj_RuntimeVariableItem built from it, rather than
    ''' shared. A Nothing source gives a Nothing list, not an empty one.
    ''' </summary>
    Friend Sub New(ivItem As obj_UserAttributesList)
        Try
            If (ivItem Is Nothing) Then
                GoTo exit_sub
            End If

            ToDefault(Me)

            If ivItem.Count > 0 Then
                For i As Integer = 0 To ivItem.Count - 1
                    Dim item = New [lib].net.obj_RuntimeVariableItem(ivItem.Item(i))
                    _objlist.Add(item)
                Next
            End If

        Catch ex As Exception
            GoTo exit_sub
        End Try
        Exit Sub
exit_sub:
        _objlist = Nothing
    End Sub
    ' Implement IDisposable.
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The handle is disposed only on the explicit Dispose path, and the _disposed flag makes
    ''' repeated calls do nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _handle.Dispose()
            End If

            _disposed = True
        End If
    End Sub
    Default Friend Property Item(index As Integer) As [lib].net.obj_RuntimeVariableItem
        Get
            ' An out-of-range read returns Nothing instead of throwing; for example, index 3 on a
            ' three-item list gives Nothing. The setter has no such check, so List raises
            ' ArgumentOutOfRangeException there.
            If (index < 0 Or index > _objlist.Count - 1) Then
                Return Nothing
            End If
            Return _objlist.Item(index)
        End Get
        Set(value As [lib].net.obj_RuntimeVariableItem)
            _objlist.Item(index) = value
        End Set
    End Property

    Friend ReadOnly Property Count As Integer
        Get
            Return _objlist.Count
        End Get
    End Property

    ''' <summary>
    ''' Items are compared pairwise in order, so the same items in a different order give False. Any
    ''' exception, such as a Nothing list, also gives False.
    ''' </summary>
    Friend Function IsEqual(ByRef iovOtherObj As obj_UserAttributesList) As Boolean
        Try
            If (iovOtherObj Is Nothing) Then
                GoTo exit_false
            End If

            If Me._objlist.Count <> iovOtherObj.Count Then
                GoTo exit_false
            End If

            For i As Integer = 0 To Me._objlist.Count - 1
                If Not Me._objlist.Item(i).IsEqual(iovOtherObj.Item(i)) Then
                    GoTo exit_false
                End If
            Next
            Return True

        Catch ex As Exception
            GoTo exit_false
        End Try
exit_false:
        Return False
    End Function

    ''' <summary>
    ''' An empty list counts as valid, because the loop never runs and True is returned.
    ''' </summary>
    Friend Function IsValid() As Boolean
        Try
            For i As Integer = 0 To _objlist.Count - 1
                If Not _objlist.Item(i).IsValid Then
                    GoTo exit_false
                End If
            Next
            Return True

        Catch ex As Exception
            GoTo exit_false
        End Try

exit_false:
        Return False
    End Function

    Friend Function ToXML() As String
        Try
            Dim nodo As XElement = Me.ToXElement()
            Return If(nodo Is Nothing, Nothing, nodo.ToString())

        Catch ex As Exception
            GoTo exit_sub
        End Try

exit_sub:
        Return Nothing
    End Function
    Friend Function ToXElement() As System.Xml.Linq.XElement
        Try
            ' The root is named after the class so that ParseXML can find it by the same name.
            Dim nodo As XElement = New XElement(Me.GetType().Name), figlio As XElement = Nothing

            ' The executing assembly's version is written here, so XML produced by an assembly
            ' whose major version is not 5 is later rejected by ParseXML.
            Dim versione As New XElement("Version", Assembly.GetExecutingAssembly.GetName.Version.ToString)
            nodo.Add(versione)

            For i As Integer = 0 To Count - 1
                ' Children are numbered from one (item1, item2, …). ParseXML takes every child
                ' whose name starts with "item", in document order, and ignores the number.
                figlio = New XElement("item" & (i + 1).ToString, _objlist.Item(i).ToXElement())
                nodo.Add(figlio)
            Next

            Return nodo

        Catch ex As Exception
            GoTo exit_sub
        End Try
exit_sub:
        Return Nothing
    End Function
    ''' <summary>
    ''' The name match ignores case because both sides are upper-cased, and the first match wins. A
    ''' Nothing name throws inside the Try, so the result is -1.
    ''' </summary>
    Friend Function IndexOf(ivName As String) As Integer
        Try
            If _objlist.Count = 0 Then
                GoTo exit_sub
            End If

            Dim azzera As String = ivName.ToUpper
            For i As Integer = 0 To _objlist.Count - 1
                If _objlist.Item(i).Name.ToUpper = azzera Then
                    Return i
                End If
            Next
        Catch ex As Exception
        End Try

exit_sub:
        Return -1
    End Function
    Friend Sub Add(ivItem As [lib].net.obj_RuntimeVariableItem)
        _objlist.Add(ivItem)
    End Sub
    Friend Sub AddRange(ivItems As List(Of [lib].net.obj_RuntimeVariableItem))
        For i As Integer = 0 To ivItems.Count - 1
            _objlist.Add(ivItems.Item(i))
        Next
    End Sub
    Friend Sub Clear()
        _objlist.Clear()
    End Sub
    ''' <summary>
    ''' For each name in eKeyNames: if this list holds that key, its item is added to or updated in
    ''' iovRuntimeVars; otherwise any entry with that name is removed from iovRuntimeVars.
    ''' Exceptions are swallowed, so changes already made stay in place.
    ''' </summary>
    Friend Sub RuntimeVars(iovRuntimeVars As [lib].net.obj_RuntimeVariableList)
        Try
            If iovRuntimeVars Is Nothing Then Exit Sub
            'estraggo le chuiavi da eliminare
            Dim delKeys() As String = [Enum].GetNames(GetType(eKeyNames))
            Dim idx As Integer
            For i As Integer = 0 To delKeys.Length - 1
                idx = IndexOf(delKeys(i))
                If idx >= 0 Then
                    iovRuntimeVars.AddOrUpdate(_objlist.Item(idx))
                Else
                    idx = iovRuntimeVars.IndexOf(delKeys(i))
                    If (idx >= 0) Then iovRuntimeVars.RemoveAt(idx)
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts either the node itself, whose name is matched ignoring case, or its first descendant
    ''' with the exact class name.
    ''' </summary>
    Friend Shared Function ParseXML(ivNode As XElement, ByRef item As obj_UserAttributesList) As Boolean
        Try
            If ivNode Is Nothing Then GoTo exit_error

            ' item is assigned before validation, and every failure path resets it to Nothing.
            item = New obj_UserAttributesList
            Dim className As String = item.GetType.Name
            Dim xNode As XElement

            xNode = If(ivNode.Name.LocalName.Equals(className, StringComparison.OrdinalIgnoreCase),
                        ivNode, ivNode.Descendants(className).FirstOrDefault)

            If xNode Is Nothing Then GoTo exit_error

            'leggo la versione
            Dim verString As String = xNode.Element("Version")?.Value?.Trim()
            Dim vers As Version = Nothing

            'verifico è un numero di versione
            If String.IsNullOrWhiteSpace(verString) OrElse Not Version.TryParse(verString, vers) Then
                GoTo exit_error

            End If

            Select Case vers.Major
                Case 5

                    For Each child As XElement In xNode.Elements.Where(Function(x) x.Name.LocalName.StartsWith("item", StringComparison.OrdinalIgnoreCase))
                        Dim itm As [lib].net.obj_RuntimeVariableItem = Nothing
                        ' A child that fails to parse is skipped, and the rest of the list is
                        ' still accepted.
                        If [lib].net.obj_RuntimeVariableItem.ParseXML(child, itm) Then item.Add(itm)

                    Next

                    If Not item.IsValid Then
                        GoTo exit_error
                    End If
                    Return True

            End Select

            ' Any major version other than 5 ends up here as a failure.
            GoTo exit_error

        Catch ex As Exception

        End Try
exit_error:
        item = Nothing
        Return False
    End Function
    Friend Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_UserAttributesList) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then GoTo exit_sub
            ' Malformed XML throws inside XElement.Parse and produces False.
            Return ParseXML(XElement.Parse(ivXMLContent), item)

        Catch ex As Exception
            GoTo exit_sub
        End Try
exit_sub:
        item = Nothing
        Return False
    End Function
    ''' <summary>
    ''' Returns an empty list when the object has no user strings, and Nothing only on a Nothing
    ''' argument or an exception.
    ''' </summary>
    Friend Shared Function ParseUserStrings(ByRef iovAttributes As ObjectAttributes) As obj_UserAttributesList
        Try
            If (iovAttributes Is Nothing) Then GoTo exit_error

            Dim output As New obj_UserAttributesList
            Dim userStrings As Specialized.NameValueCollection = iovAttributes.GetUserStrings
            If userStrings IsNot Nothing AndAlso userStrings.Count > 0 Then
                For i = 0 To userStrings.Count - 1
                    Dim key As String = userStrings.GetKey(i)
                    If Not String.IsNullOrEmpty(key) Then
                        Dim values As String() = userStrings.GetValues(i)
                        ' Only the first value stored under each key is used. Keys that are
                        ' Nothing or empty are skipped.
                        If values(0) IsNot Nothing Then
                            Dim newItem As New [lib].net.obj_RuntimeVariableItem(key, values(0), False)
                            output.Add(newItem)
                        End If
                    End If
                Next
            End If

            Return output

        Catch ex As Exception
            GoTo exit_error
        End Try
exit_error:
        Return Nothing
    End Function
    Friend Shared Function GetObjects(ivKeyName As eKeyNames, ivKeyValue As eValuesFlag,
                                       Optional optObjectType As ObjectType = ObjectType.AnyObject,
                                       Optional optLayerIndex As Integer = -1) As List(Of RhinoObject)

        Dim items As New List(Of RhinoObject)
        Try
            ' Locked and hidden objects are enumerated as well. The layer filter is applied only
            ' when optLayerIndex is zero or greater.
            Dim settings As New ObjectEnumeratorSettings
            settings.LockedObjects = True
            settings.HiddenObjects = True
            settings.VisibleFilter = False

            If (optLayerIndex >= 0) Then
                settings.LayerIndexFilter = optLayerIndex
            End If

            For Each rhObj As RhinoObject In RhinoDoc.ActiveDoc.Objects.GetObjectList(settings)
                Dim userattr As obj_UserAttributesList = ParseUserStrings(rhObj.Attributes)
                If Not (userattr Is Nothing) Then
                    Dim idx As Integer = userattr.IndexOf(ivKeyName.ToString)
                    ' The key is the enum member name, and the value is compared
                    ' case-insensitively with the name of ivKeyValue. For example, a stored "TRUE"
                    ' matches a member named True.
                    If (idx >= 0) AndAlso (userattr.Item(idx).Value.ToLower = ivKeyValue.ToString.ToLower) Then

                        'aggiungo alla lista
                        If [lib].net.lib_Utils.EnumHasAnyFlag(optObjectType, rhObj.ObjectType) Then
                            items.Add(rhObj)
                        End If

                    End If
                End If
            Next

        Catch ex As Exception

        End Try

        ' If an exception occurs, the objects collected before it are still returned.
        Return items
    End Function

    ''' <summary>
    ''' Replaces the list with a new empty one. The constructors call this before they add items.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_UserAttributesList)
        item._objlist = New List(Of [lib].net.obj_RuntimeVariableItem)
    End Sub

End Class
End Namespace
