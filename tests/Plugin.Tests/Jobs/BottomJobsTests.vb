Imports drabeTia
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' The work of the licensed bottom commands, from behind the licence check: their workers
    ''' with the options their dialogs collect.
    ''' </summary>
    <Collection("rhino")>
    Public Class BottomJobsTests

        <Fact>
        Public Sub OrientByBottom_LaysTheBottomOnXY_CentredAlongX_WithItsObjects_AndAddsTheAxis()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            Dim bottom As Guid = AddCurve(BottomPoints(New Point3d(50, 30, 10), 30))
            Dim onAxis As Guid = AddCurve({New Point3d(50, 30, 10), New Point3d(50 + 100 * Math.Cos(Math.PI / 6), 30 + 50, 10)})
            Dim cp As New obj_OrientByBottom(True) With {.Bottom = bottom, .AxisType = [lib].rhino.net.eAxisType.HeelAxis,
                                                        .OrientAxis = obj_OrientByBottom.eOrientAxis.X}
            cp.ObjsToOrient.Add(onAxis)
            Dim err As String = Nothing

            Assert.Equal(Result.Success, gartatro.Core.go_OrientByBottom.OrientByBottom(cp, 0.01, 1, err))

            Dim curves As List(Of Curve) = doc.Objects.Select(Function(o) CType(o.Geometry, Curve)).ToList
            Assert.Equal(3, curves.Count)
            Dim box As BoundingBox = curves.Single(Function(c) c.IsClosed).GetBoundingBox(True)
            Assert.Equal(0, box.Center.X, 6)
            Assert.Equal(0, box.Center.Y, 6)
            Assert.Equal(0, box.Max.Z, 6)
            Assert.Equal(260, box.Max.X - box.Min.X, 1)
            ' The object went with the bottom: its start, the outline's centre, is at the origin.
            Assert.Equal(0, Geometry(cp.ObjsToOrient(0)).GetBoundingBox(True).Min.DistanceTo(New Point3d(0, 0, 0)), 1)
            ' The axis line runs heel to toe along +X.
            Dim axis As Curve = curves.Single(Function(c) Not c.IsClosed AndAlso c.GetLength > 200)
            Assert.Equal(260, axis.PointAtEnd.X - axis.PointAtStart.X, 1)
            Assert.Equal(0, axis.PointAtEnd.Y, 6)
        End Sub

        <Fact>
        Public Sub SurfaceFromBottom_PatchesTheLastsBottomInsideTheCurve()
            NewDoc()
            ' A last whose bottom face is the plane z = 5, and a bottom curve lying on it.
            Dim last As Guid = AddBox(New Point3d(-160, -70, 5), New Point3d(160, 70, 45))
            Dim cp As New obj_SurfaceFromBottom(True) With {.Bottom = AddCurve(BottomPoints(New Point3d(0, 0, 5)), True)}
            cp.ObjsToEnclosure.Add(last)

            Dim patch As Brep = go_SurfaceFromBottom.SurfaceFromBottom(cp, 0.01, 1)

            Assert.NotNull(patch)
            Dim box As BoundingBox = patch.GetBoundingBox(True)
            Assert.Equal(5, box.Min.Z, 1)
            Assert.Equal(5, box.Max.Z, 1)
            Assert.InRange(box.Max.X - box.Min.X, 250, 262)
            Assert.InRange(box.Max.Y - box.Min.Y, 80, 98)
        End Sub

        <Fact>
        Public Sub WrapConeTop_BuildsRingsBetweenTheConeCurves_AndLoftsThem()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            ' The last's top: a ball; the cone top ring near its pole, the cone bottom ring lower down.
            Dim last As Guid = AddSphere(New Point3d(0, 0, 0), 100)
            Dim cp As New obj_WrapConeTop(True) With {.ConeTop = AddCurve(Ring(40, 30), True), .ConeBottom = AddCurve(Ring(80, 65), True), .ControlStep = 10}
            cp.ObjsToEnclosure.Add(last)
            Dim before As Integer = doc.Objects.Count

            Dim wrap As Brep = go_WrapConeTop.BlendStart_Cone_End_Transform_Cylinder(cp, 0.01, 1)

            Assert.NotNull(wrap)
            ' The wrap lies on the last, where the user sees it, and spans the band between the rings
            ' (from z 60 at the bottom ring's ends to z 95 at the top ring's sides).
            Dim face As Surface = wrap.Faces(0)
            For Each u As Double In {0.1, 0.5, 0.9}
                For Each v As Double In {0.1, 0.5, 0.9}
                    Dim pt As Point3d = face.PointAt(face.Domain(0).ParameterAt(u), face.Domain(1).ParameterAt(v))
                    Assert.InRange(Math.Abs(pt.DistanceTo(Point3d.Origin) - 100), 0, 2)
                Next
            Next
            Dim box As BoundingBox = wrap.GetBoundingBox(True)
            Assert.InRange(box.Min.Z, 60, 95)
            Assert.InRange(box.Max.Z, 60, 95)
            ' The construction geometry stays in the document: the mesh, the wall, the rings.
            Assert.True(doc.Objects.Count > before + 3)
        End Sub

        ''' <summary>A ring on the ball of radius 100 about the origin, with half-axes ivA along X and ivB along Y.</summary>
        Private Shared Function Ring(ByVal ivA As Double, ByVal ivB As Double) As List(Of Point3d)
            Dim pts As New List(Of Point3d)
            For i As Integer = 0 To 36
                Dim t As Double = 2 * Math.PI * (i Mod 36) / 36
                Dim x As Double = ivA * Math.Cos(t), y As Double = ivB * Math.Sin(t)
                pts.Add(New Point3d(x, y, Math.Sqrt(100 * 100 - x * x - y * y)))
            Next
            Return pts
        End Function

        <Fact>
        Public Sub OrientByBottom_WithTheDefaultOptions_AlignsTheBottomAlongX_AndAddsTheAxis()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            ' The options a new user starts with (no saved settings), and a bottom turned 50 degrees.
            Dim cp As New obj_OrientByBottom(True) With {.Bottom = AddCurve(BottomPoints(New Point3d(-20, 40, 0), 50))}
            Dim err As String = Nothing

            Assert.Equal(Result.Success, gartatro.Core.go_OrientByBottom.OrientByBottom(cp, 0.01, 1, err))

            Dim curves As List(Of Curve) = doc.Objects.Select(Function(o) CType(o.Geometry, Curve)).ToList
            Dim box As BoundingBox = curves.Single(Function(c) c.IsClosed).GetBoundingBox(True)
            Assert.Equal(260, box.Max.X - box.Min.X, 1)
            Assert.Equal(260, curves.Single(Function(c) Not c.IsClosed).GetLength, 1)
        End Sub

    End Class

End Namespace
