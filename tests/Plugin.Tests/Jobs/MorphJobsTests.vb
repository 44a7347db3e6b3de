Imports drabeTia
Imports gartatro.Core
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' The licensed morph commands' work, from behind the licence check: bottom flow and unroll
    ''' add morphed copies, curve and project morph deform the objects in place.
    ''' </summary>
    <Collection("rhino")>
    Public Class MorphJobsTests

        ''' <summary>A side view in the plane y = 0: the bottom's profile, rising 20 towards heel and toe.</summary>
        Private Shared Function SideView() As List(Of Point3d)
            Return Enumerable.Range(0, 15).Select(Function(i) New Point3d(-140 + 20 * i, 0, 20 * ((-140 + 20 * i) / 140.0) ^ 2)).ToList
        End Function

        <Fact>
        Public Sub BottomFlow_AddsACopyOfTheBottomFollowingTheSideView()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            Dim cp As New obj_BottomFlow(True) With {
                .Bottom = AddCurve(BottomPoints(New Point3d(0, 0, 0)), True), .BottomDir = Vector3d.ZAxis,
                .SideView = AddCurve(SideView(), True), .SideViewDir = Vector3d.YAxis}
            Dim err As String = Nothing

            Assert.Equal(Result.Success, go_BottomFlow.BottomFlow(cp, 0.01, 1, err))

            Assert.Equal(3, doc.Objects.Count)
            Dim flowed As Curve = CType(doc.Objects.Last.Geometry, Curve)
            ' Each point of the copy lies on the side view's height at its X; the original stays flat.
            For k As Integer = 0 To 23
                Dim pt As Point3d = flowed.PointAt(flowed.Domain.ParameterAt(k / 24.0))
                Assert.Equal(20 * (pt.X / 140) ^ 2, pt.Z, 0.05)
            Next
            Assert.Equal(0, Geometry(cp.Bottom).GetBoundingBox(True).Max.Z, 6)
        End Sub

        <Fact>
        Public Sub BottomUnroll_AddsAFlatCopyOfTheBottom_AsLongAsItsProfile()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            ' A bottom with its toe along +Y, curved across its width as the profile across it (plane y = 0) shows.
            Dim curved As List(Of Point3d) = BottomPoints(New Point3d(0, 0, 0), 90).Select(Function(p) New Point3d(p.X, p.Y, Across(p.X))).ToList
            Dim profile As List(Of Point3d) = Enumerable.Range(0, 13).Select(Function(i) New Point3d(-60 + 10 * i, 0, Across(-60 + 10 * i))).ToList
            Dim cp As New obj_BottomUnroll(True) With {
                .Bottom = AddCurve(curved, True), .SideView = AddCurve(profile, True), .SideViewDir = Vector3d.YAxis}
            Dim err As String = Nothing

            Assert.True(go_BottomUnroll.BottomUnroll(cp, 0.01, 1, err) = Result.Success, err)

            Assert.Equal(3, doc.Objects.Count)
            Dim unrolled As Curve = CType(doc.Objects.Last.Geometry, Curve)
            ' Flat, as long as before, and as wide as the profile's arc across the bottom's 88.4 (91.95).
            Dim box As BoundingBox = unrolled.GetBoundingBox(True)
            Assert.InRange(box.Max.Z - box.Min.Z, 0, 0.1)
            Assert.Equal(260, box.Max.Y - box.Min.Y, 0.1)
            Assert.Equal(91.95, box.Max.X - box.Min.X, 0.5)
        End Sub

        <Fact>
        Public Sub CurveMorph_DeformsTheObjectsInPlace_FromTheOriginToTheDestinationCurve()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            Dim origin As List(Of Point3d) = BottomPoints(New Point3d(0, 0, 0))
            Dim destination As Guid = AddCurve(origin.Select(Function(p) New Point3d(p.X * 1.1, p.Y * 1.05, 0)), True)
            Dim cp As New obj_CurveMorph(True) With {.Destination = destination, .Origin = AddCurve(origin, True), .ControlStep = 20, .Tolerance = 0.5}
            ' The object: the origin's own outline, drawn again.
            Dim shape As Guid = AddCurve(origin, True)
            cp.ObjsToMorph.Add(shape)
            Dim err As String = Nothing

            Assert.True(gartatro.Core.go_CurveMorph.MorphObjects(cp, 0.01, err) = Result.Success, err)

            Dim target As Curve = CType(Geometry(destination), Curve), morphed As Curve = CType(Geometry(shape), Curve)
            Dim worst As Double = 0
            For k As Integer = 0 To 47
                Dim pt As Point3d = morphed.PointAt(morphed.Domain.ParameterAt(k / 48.0)), t As Double
                target.ClosestPoint(pt, t)
                worst = Math.Max(worst, pt.DistanceTo(target.PointAt(t)))
            Next
            Assert.InRange(worst, 0, 1)
            ' The cage is gone and the names are back.
            Assert.Equal(3, doc.Objects.Count)
            Assert.DoesNotContain(doc.Objects, Function(o) o.Name.Contains("@"))
        End Sub

        <Fact>
        Public Sub ProjectMorph_LiftsTheObjectsInPlace_ByTheHeightFromOriginToDestination()
            NewDoc()
            ' Origin: a block whose top is z = 0. Destination: a ball whose cap rises to z = 10.
            Dim cp As New obj_ProjectMorph(True) With {.Direction = obj_ProjectMorph.eMorphDirection.Project, .ControlStep = 10, .Tolerance = 0.5}
            cp.Origin.Add(AddBox(New Point3d(-60, -60, -20), New Point3d(60, 60, 0)))
            cp.Destination.Add(AddSphere(New Point3d(0, 0, -90), 100))
            ' A zigzag standing on the origin: its lowest points at x = -40 and 40, its highest (z = 2) at x = -30, -10, 10, 30.
            Dim zigzag As Guid = AddCurve(Enumerable.Range(0, 9).Select(Function(i) New Point3d(-40 + 10 * i, 4 * (i Mod 2), 2 * (i Mod 2))))
            cp.ObjsToMorph.Add(zigzag)
            Dim err As String = Nothing

            Assert.True(go_ProjectMorph.MorphObjects(cp, 0.01, err) = Result.Success, err)

            ' Each point rises by the cap's height above it: 1.65 at x = 40, 9.42 at x = 10, y = 4.
            Dim box As BoundingBox = Geometry(zigzag).GetBoundingBox(True)
            Assert.Equal(1.65, box.Min.Z, 0.5)
            Assert.Equal(2 + 9.42, box.Max.Z, 0.5)
            Assert.Equal(80, box.Max.X - box.Min.X, 0.01)
        End Sub

        Private Shared Function Across(ByVal ivX As Double) As Double
            Return 20 * (ivX / 60) ^ 2
        End Function

    End Class

End Namespace
