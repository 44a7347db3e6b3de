Imports drabeTia
Imports gartatro.Core
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' LastTemplate's work after its window (the template imported at the insert point) and its
    ''' continue step (the last split by the template's cutters into parts on the size's layer).
    ''' </summary>
    <Collection("rhino")>
    Public Class LastTemplateTests

        <Fact>
        Public Sub LastTemplate_AndContinue_SplitTheLastIntoParts_OnTheLayerOfItsSizeAndFoot()
            ' A template: the same closed outline twice, flagged to split the last, once keeping what
            ' lies inside it and once what lies outside; saved as Template.3dm in its folder.
            Dim doc As Rhino.RhinoDoc = NewDoc()
            For Each kind As eValuesBooleanType In {eValuesBooleanType.BooleanIntersection, eValuesBooleanType.BooleanDifference}
                Dim cutter As Guid = AddCurve({New Point3d(0, -40, 0), New Point3d(200, -40, 0), New Point3d(200, 40, 0), New Point3d(0, 40, 0), New Point3d(0, -40, 0)})
                Dim attributes As ObjectAttributes = doc.Objects.FindId(cutter).Attributes.Duplicate
                attributes.SetUserString(eKeyNames.Flag.ToString, eValuesFlag.SplitBoolean.ToString)
                attributes.SetUserString(eKeyNames.BooleanType.ToString, kind.ToString)
                doc.Objects.ModifyAttributes(cutter, attributes, True)
            Next
            Dim folder As IO.DirectoryInfo = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "templates-" & Guid.NewGuid.ToString("N"), "Split"))
            RhinoStandIn.RhinoHost.Run("SaveAs" & vbLf & IO.Path.Combine(folder.FullName, pTemplateName & ".3dm") & vbLf)
            Try
                doc = NewDoc()
                Dim cp As New obj_LastTemplate(True) With {.Last = AddBox(New Point3d(-130, -45, 0), New Point3d(130, 45, 90)),
                    .InsertPlane = Plane.WorldXY, .Size = 40, .Foot = [lib].rhino.net.eFootSide.Sx, .SplitBoolean = True, .CutConeTop = False, .Template = folder}
                Dim lasts As Integer = MyData.Lasts.Count
                Dim err As String = Nothing

                Assert.Null(go_LastTemplate.go_LastTemplate_ImportTemplate(cp, err))
                Assert.Equal(1, doc.Objects.Count)
                Assert.Null(go_LastTemplate.go_LastTemplate_Continue(err))

                Dim layer As Integer = doc.Layers.FindByFullPath("40.0 S", -1)
                Assert.True(layer >= 0, String.Join(", ", doc.Layers.Select(Function(l) l.FullPath)))
                Dim parts As List(Of RhinoObject) = doc.Objects.Where(Function(o) o.Attributes.GetUserString(eKeyNames.Flag.ToString) = eValuesFlag.Part.ToString).ToList
                Assert.Equal(2, parts.Count)
                ' Inside the outline from x = 0 to the last's end at 130; outside, from the heel at -130.
                Assert.Equal({130.0, 130.0}, parts.Select(Function(o) Math.Round(o.Geometry.GetBoundingBox(True).Max.X, 3)))
                Assert.Equal({-130.0, 0.0}, parts.Select(Function(o) Math.Round(o.Geometry.GetBoundingBox(True).Min.X, 3)).OrderBy(Function(x) x))
                Assert.Equal(lasts + 1, MyData.Lasts.Count)
            Finally
                folder.Parent.Delete(True)
            End Try
        End Sub

    End Class

End Namespace
