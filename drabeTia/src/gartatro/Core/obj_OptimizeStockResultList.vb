' Stores and compares the results of a stock optimisation run: a list object holds per-orientation
' result items plus the run's Id, orientation plane, result type and usage. Each item records
' rotation values RX/RY/RZ, an orientation plane and the Minimum/Average/Maximum stock values
' measured at that rotation. Both classes are filled through a ToDefault helper, and their copy
' constructors copy each field. Items are copied rather than shared. The list's IsEqual and
' IsValid run their scalar checks first and then call the matching method on each item in order.
' GetBestResult picks one item from the list and returns a copy of it.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports Rhino
Imports Rhino.Geometry
Imports [lib].net

Namespace gartatro.Core
Friend Class obj_OptimizeStockResultList
    Implements IDisposable

    ''' <summary>
    ''' With the default argument, the list is created empty. If that step throws, the list stays
    ''' Nothing, and the Try-wrapped members below then return their failure value.
    ''' </summary>
    Friend Sub New(Optional optToDefault As Boolean = True)
        Try

            If optToDefault Then ToDefault(Me)

        Catch ex As Exception
            _objlist = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Makes a deep copy: each item is rebuilt through the item copy constructor, so editing the
    ''' copy leaves the source's items unchanged. A Nothing source returns before ToDefault, so the
    ''' list is never created.
    ''' </summary>
    Friend Sub New(ivItem As obj_OptimizeStockResultList)
        Try
            If ivItem Is Nothing Then Return

            ToDefault(Me)
            If ivItem.Count > 0 Then
                For i As Integer = 0 To ivItem.Count - 1
                    Dim item As New obj_OptimizeStockResultItem(ivItem.Item(i))
                    _objlist.Add(item)
                Next
            End If
            _Id = ivItem.Id
            _OrientationPlane = ivItem.OrientationPlane
            _ResultType = ivItem.ResultType
            _Usage = ivItem.Usage
        Catch ex As Exception
            _objlist = Nothing
        End Try
    End Sub

#Region "IDisposable Support"

    ' Flag to detect redundant calls
    Private _disposed As Boolean = False

    ' Instantiate a SafeHandle instance.
    Private _handle As New SafeFileHandle(IntPtr.Zero, True)

    ' Public implementation of Dispose pattern callable by consumers.
    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Protected implementation of Dispose pattern.
    Protected Overloads Sub Dispose(disposing As Boolean)
        If _disposed Then Return

        If disposing Then
            ' Free any other managed objects here.
            _handle.Dispose()
        End If

        ' Note that this is not thread safe.
        _disposed = True
    End Sub
#End Region

    Private _objlist As List(Of obj_OptimizeStockResultItem)
    Default Friend Property Item(index As Integer) As obj_OptimizeStockResultItem
        Get
            ' Out-of-range indexes return Nothing instead of throwing. For example, with Count 3,
            ' index 3 or -1 yields Nothing.
            If index < 0 Or index > _objlist.Count - 1 Then Return Nothing

            Return _objlist.Item(index)
        End Get
        Set(value As obj_OptimizeStockResultItem)
            _objlist.Item(index) = value
        End Set
    End Property
    Friend ReadOnly Property Count As Integer
        Get
            Count = _objlist.Count
        End Get
    End Property
    Private _Id As Guid
    Friend Property Id As Guid
        Get
            Return _Id
        End Get
        Set(value As Guid)
            _Id = value
        End Set
    End Property
    Private _OrientationPlane As Plane
    Friend Property OrientationPlane As Plane
        Get
            Return _OrientationPlane
        End Get
        Set(value As Plane)
            _OrientationPlane = value
        End Set
    End Property
    Private _ResultType As eResultType
    Friend Enum eResultType
        Unset = 0
        [Error] = 1
        Unfit = 2
        [Partial] = 3
        Success = 4
    End Enum
    Friend Property ResultType As eResultType
        Get
            Return _ResultType
        End Get
        Set(value As eResultType)
            _ResultType = value
        End Set
    End Property
    Private _Usage As Double
    Friend Property Usage As Double
        Get
            Return _Usage
        End Get
        Set(value As Double)
            _Usage = value
        End Set
    End Property

    ''' <summary>
    ''' Id and Usage are ignored. Lengths are compared against the millimetre tolerance and axis
    ''' angles against the degree tolerance converted to radians. For example, 1 degree gives about
    ''' 0.01745 rad. Any exception counts as not equal.
    ''' </summary>
    Friend Function IsEqual(iovOtherObj As obj_OptimizeStockResultList, ivToleranceMillimeters As Double, ivDegreesToleranceAngle As Double) As Boolean
        Try
            If iovOtherObj Is Nothing Then Return False
            Dim angleToleranceRad As Double = RhinoMath.ToRadians(ivDegreesToleranceAngle)
            If Not _ResultType = iovOtherObj.ResultType Then Return False
            If _OrientationPlane.Origin.DistanceTo(iovOtherObj.OrientationPlane.Origin) > ivToleranceMillimeters Then Return False
            If Vector3d.VectorAngle(_OrientationPlane.XAxis, iovOtherObj.OrientationPlane.XAxis) > angleToleranceRad Then Return False
            If Vector3d.VectorAngle(_OrientationPlane.YAxis, iovOtherObj.OrientationPlane.YAxis) > angleToleranceRad Then Return False
            If Vector3d.VectorAngle(_OrientationPlane.ZAxis, iovOtherObj.OrientationPlane.ZAxis) > angleToleranceRad Then Return False

            ' Items are matched by position, so the same items in a different order compare
            ' unequal.
            If _objlist.Count <> iovOtherObj.Count Then Return False
            For i As Integer = 0 To _objlist.Count - 1
                Dim at As obj_OptimizeStockResultItem = _objlist.Item(i)
                If Not at.IsEqual(iovOtherObj.Item(i), ivToleranceMillimeters, ivDegreesToleranceAngle) Then Return False
            Next

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' A freshly defaulted list fails here: its Id is Guid.Empty, its ResultType is Unset and its
    ''' Usage is 0. Id, ResultType and a positive Usage must all be set first. An empty item list
    ''' does not fail the loop.
    ''' </summary>
    Friend Function IsValid() As Boolean
        Try
            If _Id = Guid.Empty Then Return False
            If Not _OrientationPlane.IsValid Then Return False
            If _ResultType = eResultType.Unset Then Return False
            If _Usage <= 0 Then Return False

            For i As Integer = 0 To _objlist.Count - 1
                If Not _objlist.Item(i).IsValid Then Return False
            Next
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the index of the first item whose RX, RY and RZ each lie strictly within the
    ''' tolerance of the given values, or -1 if none does. For example, with tolerance 0.5, an item
    ''' with RX 10.2 matches rx 10, but one with RX 10.5 does not.
    ''' </summary>
    Friend Function IndexOf(rx As Double, ry As Double, rz As Double, ivAngleToleranceDegrees As Double) As Integer
        Try
            If _objlist.Count = 0 Then Return -1
            For i As Integer = 0 To _objlist.Count - 1
                If Math.Abs(_objlist.Item(i).RX - rx) < ivAngleToleranceDegrees Then
                    If Math.Abs(_objlist.Item(i).RY - ry) < ivAngleToleranceDegrees Then
                        If Math.Abs(_objlist.Item(i).RZ - rz) < ivAngleToleranceDegrees Then
                            Return i
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return -1
    End Function
    Friend Sub Add(ivItem As obj_OptimizeStockResultItem)
        _objlist.Add(ivItem)
    End Sub
    ''' <summary>
    ''' Adds the same item references, not copies, unlike the copy constructor.
    ''' </summary>
    Friend Sub AddRange(ivItems As List(Of obj_OptimizeStockResultItem))
        For i As Integer = 0 To ivItems.Count - 1
            _objlist.Add(ivItems.Item(i))
        Next
    End Sub
    Friend Sub Clear()
        _objlist.Clear()
    End Sub
    ''' <summary>
    ''' Works in two passes and returns a copy, never a list reference. The first pass keeps the
    ''' item with the largest Minimum; on ties the earliest wins because the test is strict. It also
    ''' collects every item whose Minimum minus the tolerance reaches ivMinimumStock. If any item is
    ''' accepted, the largest-Minimum item is accepted too, so nothing accepted means the
    ''' largest-Minimum item is returned.
    ''' </summary>
    Friend Function GetBestResult(ivMinimumStock As Double, ivTolerance As Double) As obj_OptimizeStockResultItem
        Try
            If _objlist.Count = 0 Then Return Nothing
            Dim mainRes As obj_OptimizeStockResultItem = Nothing
            Dim ovAcceptedList As New List(Of obj_OptimizeStockResultItem)
            For i As Integer = 0 To _objlist.Count - 1
                If mainRes Is Nothing Then
                    mainRes = New obj_OptimizeStockResultItem(_objlist.Item(i))
                Else
                    If _objlist.Item(i).Minimum > mainRes.Minimum Then mainRes = New obj_OptimizeStockResultItem(_objlist.Item(i))
                End If
                If _objlist.Item(i).Minimum - ivTolerance >= ivMinimumStock Then ovAcceptedList.Add(_objlist.Item(i))
            Next
            ' The second pass prefers the accepted item with the smallest RX²+RY²+RZ². Example: A
            ' has Minimum 2 and R (10,0,0), B has Minimum 5 and R (30,0,0), with minimum stock 1.5
            ' and tolerance 0.2. The first pass keeps B, and both items are accepted. B's 900 is
            ' greater than A's 100, so A is returned.
            For i As Integer = 0 To ovAcceptedList.Count - 1
                If Math.Abs(mainRes.RX) ^ 2 + Math.Abs(mainRes.RY) ^ 2 + Math.Abs(mainRes.RZ) ^ 2 > Math.Abs(ovAcceptedList.Item(i).RX) ^ 2 + Math.Abs(ovAcceptedList.Item(i).RY) ^ 2 + Math.Abs(ovAcceptedList.Item(i).RZ) ^ 2 Then
                    mainRes = New obj_OptimizeStockResultItem(ovAcceptedList.Item(i))
                End If
            Next
            Return mainRes
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' New Guid equals Guid.Empty, so the defaulted Id is empty and not a fresh Guid.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_OptimizeStockResultList)
        item._objlist = New List(Of obj_OptimizeStockResultItem)
        item.Id = New Guid
        item.OrientationPlane = Plane.WorldXY
        item.ResultType = eResultType.Unset
        item.Usage = 0
    End Sub

End Class

Friend Class obj_OptimizeStockResultItem
    Implements IDisposable
    ''' <summary>
    ''' ToDefault gives each default-constructed item a new unique Id from DefaultProperties.
    ''' </summary>
    Friend Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then ToDefault(Me)
        Catch ex As Exception
            _Id = Guid.Empty
        End Try
    End Sub
    ''' <summary>
    ''' ToDefault runs first so that any field not copied below still gets a default. The source Id
    ''' then overwrites the generated one, so the copy shares its Id. A Nothing source leaves the Id
    ''' as Guid.Empty, which fails IsValid.
    ''' </summary>
    Friend Sub New(item As obj_OptimizeStockResultItem)
        Try
            If item Is Nothing Then
                _Id = Guid.Empty
                Return
            End If
            ToDefault(Me)
            _Id = item.Id
            _RX = item.RX
            _RY = item.RY
            _RZ = item.RZ
            _OrientationPlane = item.OrientationPlane

            _Minimum = item.Minimum
            _Average = item.Average
            _Maximum = item.Maximum
        Catch ex As Exception
            _Id = Guid.Empty
        End Try
    End Sub

#Region "IDisposable Support"

    ' Flag to detect redundant calls
    Private _disposed As Boolean = False

    ' Instantiate a SafeHandle instance.
    Private _handle As New SafeFileHandle(IntPtr.Zero, True)

    ' Public implementation of Dispose pattern callable by consumers.
    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Protected implementation of Dispose pattern.
    Protected Overloads Sub Dispose(disposing As Boolean)
        If _disposed Then Return

        If disposing Then
            ' Free any other managed objects here.
            _handle.Dispose()
        End If

        ' Note that this is not thread safe.
        _disposed = True
    End Sub
#End Region

    Private _Id As Guid
    Friend ReadOnly Property Id As Guid
        Get
            Return _Id
        End Get
    End Property
    Private _RX As Double
    Friend Property RX As Double
        Get
            Return _RX
        End Get
        Set(value As Double)
            _RX = value
        End Set
    End Property
    Private _RY As Double
    Friend Property RY As Double
        Get
            Return _RY
        End Get
        Set(value As Double)
            _RY = value
        End Set
    End Property
    Private _RZ As Double
    Friend Property RZ As Double
        Get
            Return _RZ
        End Get
        Set(value As Double)
            _RZ = value
        End Set
    End Property
    Private _OrientationPlane As Plane
    Friend Property OrientationPlane As Plane
        Get
            Return _OrientationPlane
        End Get
        Set(value As Plane)
            _OrientationPlane = value
        End Set
    End Property
    Private _Minimum As Double
    Friend Property Minimum As Double
        Get
            Return _Minimum
        End Get
        Set(value As Double)
            _Minimum = value
        End Set
    End Property
    Private _Maximum As Double
    Friend Property Maximum As Double
        Get
            Return _Maximum
        End Get
        Set(value As Double)
            _Maximum = value
        End Set
    End Property
    Private _Average As Double
    Friend Property Average As Double
        Get
            Return _Average
        End Get
        Set(value As Double)
            _Average = value
        End Set
    End Property
    ''' <summary>
    ''' Id is ignored. RX/RY/RZ are compared directly against the degree tolerance, while plane axes
    ''' use the radian conversion. Minimum, Average and Maximum use the millimetre tolerance. Each
    ''' limit is inclusive: a difference equal to the tolerance still matches.
    ''' </summary>
    Friend Function IsEqual(ByRef iovOtherObj As obj_OptimizeStockResultItem, ivToleranceMillimeters As Double, ivDegreesToleranceAngle As Double) As Boolean
        Try
            If iovOtherObj Is Nothing Then Return False
            Dim angleToleranceRad As Double = RhinoMath.ToRadians(ivDegreesToleranceAngle)
            If Math.Abs(_RX - iovOtherObj.RX) > ivDegreesToleranceAngle Then Return False
            If Math.Abs(_RY - iovOtherObj.RY) > ivDegreesToleranceAngle Then Return False
            If Math.Abs(_RZ - iovOtherObj.RZ) > ivDegreesToleranceAngle Then Return False
            If _OrientationPlane.Origin.DistanceTo(iovOtherObj.OrientationPlane.Origin) > ivToleranceMillimeters Then Return False
            If Vector3d.VectorAngle(_OrientationPlane.XAxis, iovOtherObj.OrientationPlane.XAxis) > angleToleranceRad Then Return False
            If Vector3d.VectorAngle(_OrientationPlane.YAxis, iovOtherObj.OrientationPlane.YAxis) > angleToleranceRad Then Return False
            If Vector3d.VectorAngle(_OrientationPlane.ZAxis, iovOtherObj.OrientationPlane.ZAxis) > angleToleranceRad Then Return False

            If Math.Abs(_Minimum - iovOtherObj.Minimum) > ivToleranceMillimeters Then Return False
            If Math.Abs(_Average - iovOtherObj.Average) > ivToleranceMillimeters Then Return False
            If Math.Abs(_Maximum - iovOtherObj.Maximum) > ivToleranceMillimeters Then Return False

            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' A default item fails here because its plane is Plane.Unset, so OrientationPlane must be
    ''' assigned before the item counts as valid.
    ''' </summary>
    Friend Function IsValid() As Boolean
        Try
            If _Id = Guid.Empty Then Return False
            If Not lib_Math.DoubleIsValid(_RX) Then Return False
            If Not lib_Math.DoubleIsValid(_RY) Then Return False
            If Not lib_Math.DoubleIsValid(_RZ) Then Return False
            If Not _OrientationPlane.IsValid Then Return False
            If Not lib_Math.DoubleIsValid(_Minimum) Then Return False
            If Not lib_Math.DoubleIsValid(_Average) Then Return False
            If Not lib_Math.DoubleIsValid(_Maximum) Then Return False
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' The False argument skips ToDefault. Without it, the constructor would call ToDefault, which
    ''' calls back here, and the calls would recurse with no end.
    ''' </summary>
    Friend Shared Function DefaultProperties() As obj_OptimizeStockResultItem
        Dim ovItem As New obj_OptimizeStockResultItem(False) With {
            ._Id = Guid.NewGuid,
            .RX = 0,
            .RY = 0,
            .RZ = 0,
            .OrientationPlane = Plane.Unset,
            .Minimum = 0,
            .Average = .Average,
            .Maximum = 0
        }
        Return ovItem
    End Function

    ''' <summary>
    ''' Copies a freshly generated default item into the target field by field, so each call also
    ''' replaces the target's Id with a new Guid.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_OptimizeStockResultItem)
        Dim def As obj_OptimizeStockResultItem = DefaultProperties()
        item._Id = def.Id
        item.RX = def.RX
        item.RY = def.RY
        item.RZ = def.RZ
        item.OrientationPlane = def.OrientationPlane
        item.Minimum = def.Maximum
        item.Average = def.Average
        item.Maximum = def.Maximum
    End Sub

End Class
End Namespace
