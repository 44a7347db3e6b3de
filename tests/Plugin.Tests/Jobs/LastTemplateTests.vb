Imports System.Windows.Forms
Imports drabeTia
Imports gartatro.Core
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' LastTemplate through its window (the last and the origin picked, the template chosen in the library
    ''' tree and imported at the origin) and its continue step (the last split by the template's cutters into
    ''' parts on the size's layer, the other booleans cut from them).
    ''' </summary>
    <Collection("rhino")>
    Public Class LastTemplateTests

        <Fact>
        Public Sub LastTemplate_ThroughItsWindow_SplitsTheLastIntoParts_OnTheLayerOfItsSizeAndFoot_AndCutsTheHeel()
            ' A template: the same closed outline twice, starting beside the last, flagged to split it, once keeping
            ' what lies inside the outline and once what lies outside; and a box standing on the last's bottom plane
            ' across its heel, flagged to cut that away. Saved as Template.3dm in its folder.
            Dim doc As Rhino.RhinoDoc = NewDoc()
            Dim flags As New List(Of (Id As Guid, Flag As eValuesFlag, Kind As eValuesBooleanType))
            For Each kind As eValuesBooleanType In {eValuesBooleanType.BooleanIntersection, eValuesBooleanType.BooleanDifference}
                flags.Add((AddCurve({New Point3d(0, -60, 0), New Point3d(200, -60, 0), New Point3d(200, 60, 0), New Point3d(0, 60, 0), New Point3d(0, -60, 0)}), eValuesFlag.SplitBoolean, kind))
            Next
            flags.Add((AddBox(New Point3d(-150, -20, 0), New Point3d(-100, 20, 120)), eValuesFlag.OtherBoolean, eValuesBooleanType.BooleanDifference))
            For Each f In flags
                Dim attributes As ObjectAttributes = doc.Objects.FindId(f.Id).Attributes.Duplicate
                attributes.SetUserString(eKeyNames.Flag.ToString, f.Flag.ToString)
                attributes.SetUserString(eKeyNames.BooleanType.ToString, f.Kind.ToString)
                doc.Objects.ModifyAttributes(f.Id, attributes, True)
            Next
            ' A milling mark on a layer of its own, which the model has too, is inserted with the parts.
            Dim mark As Guid = AddCurve({New Point3d(10, 0, 100), New Point3d(20, 0, 100)})
            Dim markAttributes As ObjectAttributes = doc.Objects.FindId(mark).Attributes.Duplicate
            markAttributes.SetUserString(eKeyNames.Flag.ToString, eValuesFlag.MillCrv.ToString)
            markAttributes.LayerIndex = doc.Layers.Add(New Layer With {.Name = "Marks"})
            doc.Objects.ModifyAttributes(mark, markAttributes, True)
            Dim folder As IO.DirectoryInfo = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "templates-" & Guid.NewGuid.ToString("N"), "Split"))
            RhinoStandIn.RhinoHost.Run("SaveAs" & vbLf & IO.Path.Combine(folder.FullName, pTemplateName & ".3dm") & vbLf)
            Try
                doc = NewDoc()
                Dim last As Guid = AddBox(New Point3d(-130, -45, 0), New Point3d(130, 45, 90))
                doc.Layers.Add(New Layer With {.Name = "Marks"})
                ' The library was chosen on an earlier run (in the folder browser), whose options the window starts from.
                My.MySettings.Default.obj_LastTemplate = New obj_LastTemplate(True) With {.LibraryPath = folder.Parent.FullName, .Last = Guid.NewGuid,
                    .InsertPlane = Plane.WorldXY, .Size = 40, .Foot = [lib].rhino.net.eFootSide.Sx, .Template = folder}.ToXML(3)
                Dim lasts As Integer = MyData.Lasts.Count
                ' The user picks the last, then the origin, chooses the template, size 38.5, the third foot, the split
                ' and other booleans without cutting the cone top, and presses OK.
                Dim output As String = RunWithDialogs($"lsLastTemplate{vbLf}#{last}{vbLf}0,0,0{vbLf}",
                    Sub(f, n)
                        If n = 1 Then
                            Click(f, "lbObjects_Last")
                        ElseIf n = 2 Then
                            Click(f, "lbObjects_TemplateOrigin")
                        Else
                            Dim tree As TreeView = Find(Of TreeView)(f, "tvTemplates")
                            tree.SelectedNode = tree.Nodes.Cast(Of TreeNode).Single(Function(x) x.Text = "Split")
                            Find(Of NumericUpDown)(f, "numLastInfo_Size").Value = 38.5D
                            Find(Of ComboBox)(f, "cbLastInfo_Foot").SelectedIndex = 2
                            Find(Of CheckBox)(f, "cbOptions_CutConeTop").Checked = False
                            Find(Of CheckBox)(f, "cbOptions_SplitBooleans").Checked = True
                            Find(Of CheckBox)(f, "cbOptions_OtherBooleans").Checked = True
                            Find(Of Button)(f, "btOK").PerformClick()
                        End If
                    End Sub)

                Assert.DoesNotContain("Failed", output)
                Dim layer As Integer = doc.Layers.FindByFullPath("38.5 R", -1)
                Assert.True(layer >= 0, String.Join(", ", doc.Layers.Select(Function(l) l.FullPath)))
                ' Inside the outline from x = 0 to the last's end at 130; outside, from the heel at -130, less the box's
                ' 30 x 40 across the heel over all the last's height (volumes in cm3).
                Dim parts = doc.Objects.Where(Function(o) o.Attributes.GetUserString(eKeyNames.Flag.ToString) = eValuesFlag.Part.ToString).
                    Select(Function(o) (Math.Round(o.Geometry.GetBoundingBox(True).Min.X, 3), Math.Round(o.Geometry.GetBoundingBox(True).Max.X, 3),
                                        Math.Round(VolumeMassProperties.Compute(CType(o.Geometry, Brep)).Volume / 1000))).OrderBy(Function(x) x.Item1)
                Assert.Equal({(-130.0, 0.0, 945.0), (0.0, 130.0, 1053.0)}, parts)
                Assert.Equal(lasts + 1, MyData.Lasts.Count)
                Assert.Single(doc.Objects.Where(Function(o) doc.Layers(o.Attributes.LayerIndex).FullPath = "38.5 R::Marks"))
            Finally
                folder.Parent.Delete(True)
            End Try
        End Sub

    End Class

End Namespace
