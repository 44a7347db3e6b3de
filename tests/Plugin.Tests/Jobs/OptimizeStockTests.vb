Imports drabeTia
Imports gartatro.Core
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' OptimizeStock's orientation search, as its worker window runs it per checked stock.
    ''' </summary>
    <Collection("rhino")>
    Public Class OptimizeStockTests

        <Fact>
        Public Sub OrientStock_TurnsTheStockSoThePartFitsInside_AndKeepsTheBestOrientation()
            NewDoc()
            ' A part 100 long in X, and a stock 120 long in Y: it holds the part only when turned 90 degrees about Z.
            Dim cp As New obj_OptimizeStock(True) With {.Part = AddBox(New Point3d(-50, -15, 0), New Point3d(50, 15, 30)),
                .MinimumStock = 1, .XAxis = 0, .YAxis = 0, .ZAxis = 90, .Increment = 90, .ControlStep = 10}
            Dim stockBrep As Brep = CType(Geometry(AddBox(New Point3d(200, 0, 0), New Point3d(240, 120, 40))), Brep)
            Dim stockMesh As New Mesh
            For Each m As Mesh In Mesh.CreateFromBrep(stockBrep, MeshingParameters.Default)
                stockMesh.Append(m)
            Next
            Dim stock As New obj_StockItem(True) With {.Id = Guid.NewGuid, .Name = "Block 40x120x40", .Brep = stockBrep, .Mesh = stockMesh,
                .MassProperties = New obj_SimpleMassProperties(VolumeMassProperties.Compute(stockBrep))}
            Dim part As Brep = Nothing, partMP As VolumeMassProperties = Nothing
            Dim onPart As List(Of Point3d) = Nothing, withOffset As List(Of Point3d) = Nothing
            Assert.Null(go_OptimizeStock.SetupPart(cp, part, partMP, onPart, withOffset))

            Dim results As obj_OptimizeStockResultList = go_OptimizeStock.OrientStock(cp, stock, part, partMP, onPart, withOffset, 0.01, 1)

            Assert.Equal(stock.Id, results.Id)
            Dim best As obj_OptimizeStockResultItem = results.GetBestResult(cp.MinimumStock, 0.01)
            Assert.NotNull(best)
            Assert.Equal(90, Math.Abs(best.RZ), 6)
            ' Turned, the stock's long side lies along the part's.
            Assert.Equal(0, Math.Abs(best.OrientationPlane.XAxis * Vector3d.XAxis), 6)
            Assert.InRange(best.Minimum, 0, 20)
        End Sub

    End Class

End Namespace
