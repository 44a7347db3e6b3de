Imports System.Windows.Forms
Imports drabeTia
Imports gartatro.Core
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' OptimizeStock's orientation search, as its worker window runs it per checked stock, and the
    ''' command through its windows, with stocks picked from wf_Stock_Edit over wf_OptimizeStock.
    ''' </summary>
    <Collection("rhino")>
    Public Class OptimizeStockTests

        <Fact>
        Public Sub OrientStock_TurnsTheStockSoThePartFitsInside_AndKeepsTheBestOrientation()
            NewDoc()
            ' A part 100 long in X, and a stock 120 long in Y: it holds the part only when turned 90 degrees about Z.
            Dim cp As New obj_OptimizeStock(True) With {.Part = AddBox(New Point3d(-50, -15, 0), New Point3d(50, 15, 30)),
                .MinimumStock = 1, .XAxis = 0, .YAxis = 0, .ZAxis = 90, .Increment = 90, .ControlStep = 10}
            Dim stock As obj_StockItem = NewStock("Block 40x120x40", New Point3d(200, 0, 0), New Point3d(240, 120, 40))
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

            ' Of the orientations that keep the minimum stock, the least turned one is kept, the first one found too.
            Dim found As New obj_OptimizeStockResultList(True)
            found.Add(New obj_OptimizeStockResultItem(True) With {.Minimum = 5})
            found.Add(New obj_OptimizeStockResultItem(True) With {.RZ = 90, .Minimum = 8})
            Assert.Equal(0.0, found.GetBestResult(1, 0.01).RZ)
        End Sub


        <Fact>
        Public Sub OptimizeStock_AddsTwoPickedStocks_AndTheBestOrientedOneOnOk()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            Dim library As IO.DirectoryInfo = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N")))
            ' The part lies along X; stock A (40 x 120 x 40) holds it only turned about Z, stock B (30 x 30 x 30) never.
            Dim part As Guid = AddBox(New Point3d(-50, -15, 0), New Point3d(50, 15, 30))
            Dim stockA As Guid = AddBox(New Point3d(200, 0, 0), New Point3d(240, 120, 40))
            Dim stockB As Guid = AddBox(New Point3d(300, 0, 0), New Point3d(330, 30, 30))
            ' The options of an earlier run: the part, its plane and the (empty) stock library.
            My.Settings.obj_OptimizeStock = New obj_OptimizeStock(True) With {.LibraryPath = library.FullName, .Part = part,
                .OrientationPlane = Plane.WorldXY, .MinimumStock = 1, .XAxis = 0, .YAxis = 0, .ZAxis = 90, .Increment = 90, .ControlStep = 10}.ToXML(3)
            pStocksLibrary = Nothing
            Dim user As Action(Of Form, Integer) =
                Sub(f, n)
                    If TypeOf f Is wf_Stock_Edit Then
                        If n Mod 2 = 1 AndAlso n < 5 Then
                            ' A new stock: the pick of its object.
                            Click(f, "lbObjects_Object")
                        Else
                            ' Back from the pick (its volume is worked out first) it is named; stock A is renamed.
                            WaitFor(Function() Find(Of GroupBox)(f, "gbProperties").Enabled)
                            Find(Of TextBox)(f, "tbProperties_Name").Text = {"Stock A", "Stock B", "Stock C"}((n - 1) \ 2)
                            Find(Of Button)(f, "btOK").PerformClick()
                        End If
                        Return
                    End If
                    Dim tools As ToolStrip = Find(Of ToolStrip)(f, "tsStocks")
                    Dim stocks As ListView = Find(Of ListView)(f, "lvStocks")
                    WaitFor(Function() Find(Of SplitContainer)(f, "scMain").Enabled)
                    ' Twice a stock is added; then stock A is renamed, both are checked and OK pressed.
                    If n < 3 Then
                        tools.Items("tsStocks_Add").PerformClick()
                    Else
                        stocks.SelectedItems.Clear()
                        stocks.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "Stock A").Selected = True
                        tools.Items("tsStocks_Edit").PerformClick()
                        ' The mouse over the check boxes, then a click on each.
                        GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(stocks, {New MouseEventArgs(MouseButtons.None, 0, 8, 2, 0)})
                        For Each i As ListViewItem In stocks.Items
                            i.Checked = True
                        Next
                        Find(Of Button)(f, "btOK").PerformClick()
                    End If
                End Sub

            Dim output As String = RunWithDialogs($"lsOptimizeStock{vbLf}#{stockA}{vbLf}#{stockB}{vbLf}", user)

            Try
                Assert.DoesNotContain("Failed", output)
                Assert.Equal({"Stock B.xml", "Stock C.xml"}, library.GetFiles("*.xml").Select(Function(x) x.Name).OrderBy(Function(x) x))
                ' The worker orients both; the user keeps stock C (the renamed stock A) and presses OK.
                Dim worker As wf_OptimizeStock_Worker = Application.OpenForms.OfType(Of wf_OptimizeStock_Worker).Single
                Dim rows As ListView = Find(Of ListView)(worker, "lvStocks")
                WaitFor(Function() rows.Items.Cast(Of ListViewItem).All(Function(i) TypeOf i.Tag Is obj_OptimizeStockResultList))
                rows.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "Stock C").Selected = True
                Dim before As Integer = doc.Objects.Count
                Find(Of Button)(worker, "btOK").PerformClick()

                Assert.Equal(before + 1, doc.Objects.Count)
                Dim added As Rhino.DocObjects.RhinoObject = doc.Objects.Last
                Assert.Equal(doc.Layers(doc.Objects.FindId(stockA).Attributes.LayerIndex).Name, doc.Layers(added.Attributes.LayerIndex).Name)
                Dim box As BoundingBox = added.Geometry.GetBoundingBox(True)
                ' Turned about Z, the stock's long side lies along the part's.
                Assert.Equal(120, box.Max.X - box.Min.X, 3)
                Assert.Equal(40, box.Max.Y - box.Min.Y, 3)
            Finally
                library.Delete(True)
            End Try
        End Sub

        <Fact>
        Public Sub OrientStock_CentresTheStockOnThePart_WithTheMinimumStockAllRound()
            NewDoc()
            ' A part 80 x 25 x 20 in a stock 95 x 40 x 30, not turned: there is room for 2 of stock on every side.
            Dim cp As New obj_OptimizeStock(True) With {.Part = AddBox(New Point3d(0, 0, 0), New Point3d(80, 25, 20)),
                .MinimumStock = 2, .XAxis = 0, .YAxis = 0, .ZAxis = 0, .Increment = 90, .ControlStep = 10}
            Dim stock As obj_StockItem = NewStock("Blank", New Point3d(600, 0, 0), New Point3d(695, 40, 30))
            Dim part As Brep = Nothing, partMP As VolumeMassProperties = Nothing
            Dim onPart As List(Of Point3d) = Nothing, withOffset As List(Of Point3d) = Nothing
            Assert.Null(go_OptimizeStock.SetupPart(cp, part, partMP, onPart, withOffset))

            Dim results As obj_OptimizeStockResultList = go_OptimizeStock.OrientStock(cp, stock, part, partMP, onPart, withOffset, 0.01, 1)

            Assert.Equal(obj_OptimizeStockResultList.eResultType.Success, results.ResultType)
            ' Centred on the part: the least stock is half the height's room.
            Assert.Equal(5, results.GetBestResult(cp.MinimumStock, 0.01).Minimum, 1)
        End Sub

        ''' <summary>A stock as wf_Stock_Edit makes it from a picked box: its brep, mesh and mass properties.</summary>
        Private Function NewStock(ByVal ivName As String, ByVal ivMin As Point3d, ByVal ivMax As Point3d) As obj_StockItem
            Dim stockBrep As Brep = CType(Geometry(AddBox(ivMin, ivMax)), Brep)
            Dim stockMesh As New Mesh
            For Each m As Mesh In Mesh.CreateFromBrep(stockBrep, MeshingParameters.Default)
                stockMesh.Append(m)
            Next
            Return New obj_StockItem(True) With {.Id = Guid.NewGuid, .Name = ivName, .Brep = stockBrep, .Mesh = stockMesh,
                .MassProperties = New obj_SimpleMassProperties(VolumeMassProperties.Compute(stockBrep))}
        End Function

    End Class

End Namespace
