' Keeps an ordered collection of obj_lsLastItem objects and offers lookup by template size and
' foot side or by Id, along with adding, removing, ordering and loading from XML. Every member
' works on the private _objlist, which ToDefault creates. With optToDefault False, with a Nothing
' source in the copy constructor, or after a failure in either constructor, _objlist stays Nothing
' until ToDefault is called. Add, AddRange, Remove, RemoveAt and Clear raise evItemAdded or
' evItemDeleted unless optEvents is False, and Sort calls Remove with events off while it rebuilds
' the order. Most members catch exceptions rather than let them reach the caller.
Imports Microsoft.Win32.SafeHandles
Imports [lib].net
Imports [lib].rhino.net


Namespace drabeTia
Friend Class obj_lsLastList
    Implements IDisposable


    ''' <summary>
    ''' Holds the items in their current order. Sort replaces this instance with a new list of
    ''' copies, so references taken to items before sorting no longer point into the collection
    ''' afterwards.
    ''' </summary>
    Private _objlist As List(Of obj_lsLastItem)

    ''' <summary>
    ''' Set by the first Dispose(Boolean) call, so later calls return at once.
    ''' </summary>
    Private _disposed As Boolean = False

    ' Instantiate a SafeHandle instance.
    Private _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)


#Region "New"
    ''' <summary>
    ''' </summary>
    ''' <param name="optToDefault">Standard: True</param>
    Friend Sub New(Optional optToDefault As Boolean = True)

        Try

            If optToDefault Then ToDefault(Me)

        Catch ex As Exception

            GoTo exit_Sub

        End Try

1:
        Exit Sub

exit_Sub:

        ' Reached only from the Catch, so a failing ToDefault leaves no backing list.
        _objlist = Nothing

    End Sub

    Friend Sub New(ByVal ivItem As obj_lsLastList)

        Try

            ' A Nothing source jumps to exit_Sub, which leaves _objlist Nothing instead of an
            ' empty list.
            If ivItem Is Nothing Then GoTo exit_Sub
            ToDefault(Me)

            For i As Integer = 0 To ivItem.Count - 1

                ' Each item is copied through obj_lsLastItem's copy constructor, so the new list
                ' does not share item objects with the source.
                Dim item As New obj_lsLastItem(ivItem(i))

                _objlist.Add(item)

            Next

        Catch ex As Exception

            MyPlugin.LogEvent(ex.Message, ".ctor")

            GoTo exit_Sub

        End Try

1:
        Exit Sub

exit_Sub:

        _objlist = Nothing

    End Sub


#End Region

#Region "IDisposable Support"

    'IDisposable
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)

        If _disposed Then Exit Sub

        ' Only the handle is released here; the items in _objlist are not disposed.
        If disposing Then
            ' Free any other managed objects here.
            _handle.Dispose()
        End If

        ' Free any unmanaged objects here.

        _disposed = True

    End Sub


#End Region

#Region "Properties"

    Default Friend Property Item(ByVal index As Integer) As obj_lsLastItem

        Get

            ' Out-of-range reads return Nothing, but the setter has no such check, so List(Of T)
            ' throws for a bad index there. Reads return the stored object itself, not a copy.
            If index < 0 Or index > _objlist.Count - 1 Then Return Nothing
            Return _objlist(index)

        End Get

        Set(value As obj_lsLastItem)

            _objlist(index) = value

        End Set

    End Property

    Friend ReadOnly Property Count As Integer
        Get

            Return _objlist.Count

        End Get
    End Property


#End Region

#Region "Functions"

    Friend Function IsEqual(ByRef iovOtherObj As obj_lsLastList,
                            Optional optToleranceMillimeters As Double = 0.01) As Boolean

        Try

            If iovOtherObj Is Nothing Then GoTo exit_Function
            ' The lists are unequal as soon as their counts differ. Otherwise items are compared
            ' pairwise by position, so equal items in a different order count as unequal.
            If _objlist.Count <> iovOtherObj.Count Then GoTo exit_Function

            For i As Integer = 0 To _objlist.Count - 1

                If Not _objlist(i).IsEqual(iovOtherObj(i), optToleranceMillimeters) Then
                    GoTo exit_Function
                End If

            Next

            Return True

        Catch ex As Exception

            MyPlugin.LogEvent(ex.Message, "IsEqual")

        End Try

exit_Function:

        Return False

    End Function

    Friend Function IndexOf(ByVal ivSize As Double,
                            ivFoot As eFootSide) As Integer

        Try

            If Not DoubleIsValid(ivSize) Then GoTo exit_Function
            ' For an enum, Nothing is its zero value, so a foot side whose underlying value is 0
            ' never matches.
            If ivFoot = Nothing Then GoTo exit_Function

            For i As Integer = 0 To _objlist.Count - 1

                ' Sizes compare with exact Double equality and no tolerance. The first match wins,
                ' so later items with the same size and foot are not reached.
                If _objlist(i).LastTemplate.Size = ivSize AndAlso
                   _objlist(i).LastTemplate.Foot = ivFoot Then
                    Return i
                End If

            Next

        Catch ex As Exception

        End Try

exit_Function:

        Return -1

    End Function

    Friend Function IndexOf(ByVal ivId As Guid) As Integer

        Try

            ' Guid.Empty is treated as no Id and never matches, even if an item carries it.
            If ivId = Guid.Empty Then GoTo exit_Function

            For i As Integer = 0 To _objlist.Count - 1

                If _objlist(i).Id = ivId Then Return i

            Next

        Catch ex As Exception

        End Try

exit_Function:

        Return -1

    End Function

    Friend Function IndexesOf(ByVal ivSize As Double) As Integer()

        Try

            ' An invalid size or an exception returns Nothing, whereas a valid size with no
            ' matches returns an empty array. Foot side is ignored here.
            If Not DoubleIsValid(ivSize) Then GoTo exit_Function

            Dim liIndexes As New List(Of Integer)

            For i As Integer = 0 To _objlist.Count - 1

                If _objlist(i).LastTemplate.Size = ivSize Then liIndexes.Add(i)

            Next

            Return liIndexes.ToArray

        Catch ex As Exception
            GoTo exit_Function
        End Try

1:
        Exit Function

exit_Function:

        Return Nothing

    End Function


    Friend Function Add(ByVal ivItem As obj_lsLastItem,
                        Optional optEvents As Boolean = True) As Integer

        Try

            If ivItem Is Nothing Then GoTo exit_Function

            ' Items are unique by Id: an Id already present returns its index without adding
            ' anything or raising evItemAdded. A new item is appended without sorting, unlike
            ' AddRange.
            Dim liIndex = IndexOf(ivItem.Id)

            If liIndex >= 0 Then
                Return liIndex
            End If

            _objlist.Add(ivItem)

            If optEvents Then

                RaiseEvent evItemAdded(ivItem.Id)

            End If

            Return _objlist.Count - 1

        Catch ex As Exception

        End Try

exit_Function:

        Return -1

    End Function

    Friend Function AddRange(ByVal ivItems As List(Of obj_lsLastItem),
                             Optional optEvents As Boolean = True) As Integer

        Dim _rc As Integer = 0

        Try

            If ivItems Is Nothing Then GoTo exit_Function

            For i As Integer = 0 To ivItems.Count - 1

                ' AddRange has no Id check, so duplicate Ids can enter, and every item raises
                ' evItemAdded before Sort runs. The return value stays 0 in every path.
                _objlist.Add(ivItems(i))

                If optEvents Then RaiseEvent evItemAdded(ivItems(i).Id)

            Next

            Sort()


        Catch ex As Exception

        End Try

exit_Function:

        Return _rc

    End Function

    Friend Function AddRange(ByVal ivItems As obj_lsLastList,
                             Optional optEvents As Boolean = True) As Integer

        Dim _rc As Integer = 0

        Try

            If ivItems Is Nothing Then GoTo exit_Function

            For i As Integer = 0 To ivItems.Count - 1

                ' The source's indexer returns its stored objects, but Sort then swaps them for
                ' copies, so afterwards this list does not share instances with ivItems.
                _objlist.Add(ivItems(i))

                If optEvents Then RaiseEvent evItemAdded(ivItems(i).Id)

            Next

            Sort()


        Catch ex As Exception

        End Try

exit_Function:

        Return _rc

    End Function


    Friend Sub Clear()

        Try

            ' alle obj_lsLastItem entfernen
            For i As Integer = _objlist.Count - 1 To 0 Step -1

                ' Removing from the end keeps the lower indexes valid. Each RemoveAt raises
                ' evItemDeleted and disposes the copy it passed, and the Clear after the loop
                ' empties the list even if some RemoveAt returned False.
                RemoveAt(i, True)

            Next

            _objlist.Clear()

        Catch ex As Exception

        End Try

    End Sub


    Friend Function Remove(ByVal ivItem As obj_lsLastItem,
                           Optional optEvents As Boolean = True) As Boolean

        Try

            ' A Nothing ivItem throws here and ends in False via the Catch. Lookup is by Id only,
            ' so the removed item may be a different object with the same Id.
            Dim liIndex = IndexOf(ivItem.Id)

            If liIndex < 0 OrElse liIndex > _objlist.Count - 1 Then GoTo exit_Function

            ' Handlers of evItemDeleted receive this copy, taken before removal. Unlike RemoveAt,
            ' this method does not dispose the copy afterwards.
            Dim Temp = New obj_lsLastItem(_objlist(liIndex))
            If Temp Is Nothing Then GoTo exit_Function
            _objlist.RemoveAt(liIndex)

            If optEvents Then
                RaiseEvent evItemDeleted(Temp)
            End If

            Return True

        Catch ex As Exception

        End Try

exit_Function:

        Return False

    End Function

    Friend Function Remove(ByVal ivSize As Double,
                           ivFoot As eFootSide,
                           Optional optEvents As Boolean = True) As Boolean

        Try

            ' Removes only the first item matching both size and foot, using the same exact
            ' comparison as IndexOf.
            Dim liIndex = IndexOf(ivSize, ivFoot)

            If liIndex < 0 OrElse liIndex > _objlist.Count - 1 Then GoTo exit_Function

            Dim Temp = New obj_lsLastItem(_objlist(liIndex))
            If Temp Is Nothing Then GoTo exit_Function
            _objlist.RemoveAt(liIndex)

            If optEvents Then
                RaiseEvent evItemDeleted(Temp)
            End If

            Return True

        Catch ex As Exception

        End Try

exit_Function:

        Return False

    End Function

    Friend Function RemoveAt(ByVal ivIndex As Integer,
                             Optional optEvents As Boolean = True) As Boolean

        Try

            If ivIndex < 0 OrElse ivIndex > _objlist.Count - 1 Then GoTo exit_Function

            Dim Temp = New obj_lsLastItem(_objlist(ivIndex))
            If Temp Is Nothing Then GoTo exit_Function
            _objlist.RemoveAt(ivIndex)

            If optEvents Then
                RaiseEvent evItemDeleted(Temp)
            End If

            ' The copy is disposed once the event returns, so handlers must not keep it for later
            ' use.
            Temp.Dispose()

            Return True

        Catch ex As Exception

        End Try

exit_Function:

        Return False

    End Function

    ''' <summary>
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Sort()

        Try

            If _objlist.Count < 2 Then Exit Sub

            Dim liNewList As New List(Of obj_lsLastItem)


            ' Each pass takes the smallest remaining size of a List or Rect foot out of _objlist.
            ' Items with another foot side or no valid size follow in their order, so the loop ends
            ' once every item has been moved.
            Do ' wenn Elemente vorhanden sind

                Dim temp As obj_lsLastItem

                ' suche den kleinsten SizeWert
                Dim vSizeMin As Double = Double.MaxValue
                ' Only List and Rect items set the minimum. For a given size the List item is
                ' placed before the Rect item, and when several items share size and foot, the
                ' last one scanned is copied while Remove drops the first. Example: List 42, Rect
                ' 40, List 40, other 38 becomes List 40, Rect 40, List 42, other 38.
                For i As Integer = 0 To _objlist.Count - 1

                    If (_objlist(i).LastTemplate.Foot = eFootSide.List Or _objlist(i).LastTemplate.Foot = eFootSide.Rect) And
                       vSizeMin > _objlist(i).LastTemplate.Size Then vSizeMin = _objlist(i).LastTemplate.Size

                Next

                ' finde alle Elemente mit diesem Wert
                Dim liItemList As obj_lsLastItem = Nothing
                Dim liItemRect As obj_lsLastItem = Nothing

                For i As Integer = 0 To _objlist.Count - 1

                    If vSizeMin = _objlist(i).LastTemplate.Size And
                       _objlist(i).LastTemplate.Foot = eFootSide.List Then

                        liItemList = _objlist(i)

                    ElseIf vSizeMin = _objlist(i).LastTemplate.Size And
                       _objlist(i).LastTemplate.Foot = eFootSide.Rect Then

                        liItemRect = _objlist(i)

                    End If

                Next

                ' With no List or Rect item left, the minimum stays Double.MaxValue, so both are
                ' Nothing and the remaining items are appended as copies in their current order.
                If liItemList Is Nothing AndAlso liItemRect Is Nothing Then
                    liNewList.AddRange(_objlist.Select(Function(x) New obj_lsLastItem(x)))
                    Exit Do
                End If

                If liItemList IsNot Nothing Then

                    temp = New obj_lsLastItem(liItemList)
                    liNewList.Add(temp)
                    If Not Remove(liItemList.LastTemplate.Size, liItemList.LastTemplate.Foot, False) Then
                        System.Diagnostics.Debugger.Break()
                    End If

                End If


                If liItemRect IsNot Nothing Then

                    temp = New obj_lsLastItem(liItemRect)
                    liNewList.Add(temp)
                    If Not Remove(liItemRect.LastTemplate.Size, liItemRect.LastTemplate.Foot, False) Then
                        System.Diagnostics.Debugger.Break()
                    End If

                End If


            Loop While _objlist.Count > 0

            ' die neue Lastenliste verwenden
            _objlist = New List(Of obj_lsLastItem)
            If liNewList.Count > 0 Then
                _objlist.AddRange(liNewList)
            End If


        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "Shared Functions"

    Friend Overloads Shared Function ParseXML(ByVal ivNode As XElement,
                                ByRef item As obj_lsLastList) As Boolean

        Try

            If ivNode Is Nothing Then GoTo exit_Function

            item = New obj_lsLastList

            Dim TypeName = item.GetType.Name

            ' The node itself is used when its local name equals the class name, ignoring case.
            ' Otherwise the first descendant with exactly that name is used.
            Dim xNode As XElement = If(ivNode.Name.LocalName.Equals(TypeName, StringComparison.OrdinalIgnoreCase),
                                       ivNode,
                                       ivNode.Descendants(TypeName).FirstOrDefault)

            If xNode Is Nothing Then GoTo exit_Function


            Dim _value As String
            Dim _version As Version = Nothing

            ' wenn das zu importierende xml file veraltet ist, wird es hier behandelt und auf die 
            ' agült Version gebracht
            _value = xNode.Element("Version")?.Value?.Trim
            ' A missing or unparsable Version element fails the whole parse. Only major version 5
            ' is read; any other version also returns False with item set to Nothing.
            If String.IsNullOrWhiteSpace(_value) OrElse
                Not [Version].TryParse(_value, _version) Then GoTo exit_Function


            ' Version updaten 
            If _version.Major = 5 Then


                ' Each child whose local name starts with "item" is parsed on its own. Children
                ' that fail to parse are skipped, Add drops later items whose Id repeats, and the
                ' result is not sorted.
                For Each tmpItem In xNode.Elements.Where(Function(x) x.Name.LocalName.StartsWith("item", StringComparison.OrdinalIgnoreCase))
                    Dim templates As obj_lsLastItem = Nothing
                    If obj_lsLastItem.ParseXML(tmpItem, templates) Then item.Add(templates)
                Next


                Return True

            End If

        Catch ex As Exception

        End Try

exit_Function:

        item = Nothing

        Return False

    End Function

    Friend Overloads Shared Function ParseXML(ByVal ivXMLContent As String,
                           ByRef item As obj_lsLastList) As Boolean

        Try

            If String.IsNullOrWhiteSpace(ivXMLContent) Then GoTo exit_Function

            ' Malformed XML makes XElement.Parse throw, which the Catch turns into False with item
            ' set to Nothing.
            Return ParseXML(XElement.Parse(ivXMLContent), item)

        Catch ex As Exception

        End Try

exit_Function:

        item = Nothing

        Return False

    End Function

    Friend Shared Shadows Sub ToDefault(ByRef item As obj_lsLastList)

        ' Replaces the backing list outright: existing items are neither disposed nor reported
        ' through evItemDeleted.
        item._objlist = New List(Of obj_lsLastItem)

    End Sub


#End Region


    ''' <summary>
    ''' evItemAdded passes the Id of the stored item, while evItemDeleted passes a copy of the
    ''' removed item rather than the object that was in the list.
    ''' </summary>
    Friend Event evItemAdded(ByRef ovId As Guid)
    Friend Event evItemUpdated(ByRef ovObjectBeforeUpdate As obj_lsLastItem,
                               ovId As Guid)
    Friend Event evItemDeleted(ByRef ovObject As obj_lsLastItem)

End Class
End Namespace
