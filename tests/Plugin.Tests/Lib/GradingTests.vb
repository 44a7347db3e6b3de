Imports Rhino.Geometry
Imports [lib].rhino.net
Imports Xunit

Namespace LibTests

    ''' <summary>
    ''' The grading systems shipped in Data, as wf_Grading loads them, and the sizes and scale
    ''' factors the grading computes from them.
    ''' </summary>
    <Collection("rhino")>
    Public Class GradingTests

        Private Shared Function Library() As obj_GradingSystemList
            Return obj_GradingSystemList.ParseDirectory(LibDataFolder.Data, True, Nothing)
        End Function

        Private Shared Function Range(ByVal ivReference As Double, ByVal ivStart As Double, ByVal ivEnd As Double) As obj_GradingRange
            Return New obj_GradingRange With {.Reference = ivReference, .Start = ivStart, .End = ivEnd, .Step = 1}
        End Function

        <Fact>
        Public Sub ConstantSystem_GivesSizesByIncrements_AndScaleFactors()
            Dim systems As obj_GradingSystemList = Library()
            Dim paris As obj_GradingSystemItem = systems(systems.IndexOf("Paris point"))
            Assert.Equal(obj_GradingSystemItem.eType.Increment, paris.Type)

            Dim sizes As obj_SizeList = lib_Grading.Grading_Compute(Range(40, 38, 42), New obj_LWH(260, 95, 60), paris.Increments, 0.01)

            Assert.Equal({38.0, 39.0, 40.0, 41.0, 42.0}, sizes.Select(Function(s) s.Size))
            ' The reference size is the model: listed, not graded.
            Assert.False(sizes(sizes.IndexOf(40, 2)).Enabled)
            Dim s42 As obj_SizeItem = sizes(sizes.IndexOf(42, 2))
            Assert.True(s42.Enabled)
            Assert.Equal(260 + 2 * 6.667, s42.Dimensions.Length, 6)
            Assert.Equal(99, s42.Dimensions.Width, 6)
            Assert.Equal(57, sizes(sizes.IndexOf(38, 2)).Dimensions.Height, 6)
        End Sub

        <Fact>
        Public Sub VariableSystem_FollowsItsTable_BetweenAndBeyondItsSizes()
            Dim systems As obj_GradingSystemList = Library()
            Dim table As obj_GradingSystemItem = systems(systems.IndexOf("Size table 36-46"))
            Assert.Equal(obj_GradingSystemItem.eType.SizeTable, table.Type)

            Dim r As obj_GradingRange = Range(40, 39.5, 48)
            r.Step = 0.5
            Dim sizes As obj_SizeList = lib_Grading.Grading_Compute(r, New obj_LWH(266.668, 96.8, 61.6), table.Sizes, 0.01)

            ' Size 42 in the table is 0.3 longer than the constant step would give.
            Assert.Equal(280.302, sizes(sizes.IndexOf(42, 2)).Dimensions.Length, 3)
            ' Half sizes are interpolated, sizes past the table extrapolated from its last two.
            Assert.Equal(97.9, sizes(sizes.IndexOf(40.5, 2)).Dimensions.Width, 6)
            Assert.Equal(96.8 + 8 * 2.2, sizes(sizes.IndexOf(48, 2)).Dimensions.Width, 6)
        End Sub

        <Fact>
        Public Sub SystemFile_WrittenByTheEditor_ReadsBack_AndBadFilesAreSkipped()
            Dim folder As New IO.DirectoryInfo(IO.Path.Combine(IO.Path.GetTempPath(), "gs-" & Guid.NewGuid.ToString("N")))
            folder.Create()
            Try
                Dim item As New obj_GradingSystemItem(True) With {.Name = "Mine", .Group = "Tests", .Type = obj_GradingSystemItem.eType.Constant}
                item.Increments = New obj_LWH(5, 1.25, 0.5)
                IO.File.WriteAllText(IO.Path.Combine(folder.FullName, item.Name & obj_GradingSystemItem.FileExtension), item.ToXML(6))
                ' A file of another major version is not read.
                IO.File.WriteAllText(IO.Path.Combine(folder.FullName, "Old" & obj_GradingSystemItem.FileExtension),
                                     item.ToXML(6).Replace("<Version>5.", "<Version>4."))

                Dim systems As obj_GradingSystemList = obj_GradingSystemList.ParseDirectory(folder, False, Nothing)

                Assert.Equal(1, systems.Count)
                Assert.Equal(item.Id, systems(0).Id)
                Assert.True(systems(0).IsEqual(item, 0.000001))
            Finally
                folder.Delete(True)
            End Try
        End Sub

        <Fact>
        Public Sub LengthBall_ScaleFactors_AreMeasuredOnTheBottomAndBallCurves()
            RhinoStandIn.RhinoHost.NewDocument()
            Dim objects = Global.Rhino.RhinoDoc.ActiveDoc.Objects
            ' A bottom 260 long and a ball girth of 240, graded to 273 and 252: 5% larger.
            Dim bottom As Guid = objects.AddCurve(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(260, 0, 0)}))
            Dim ball As Guid = objects.AddCurve(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(60, 0, 0), New Point3d(60, 60, 0), New Point3d(0, 60, 0), New Point3d(0, 0, 0)}))

            Dim factors As obj_LWH = lib_Grading.Grading_ComputeScaleFactors(objects.FindId(bottom), 273, objects.FindId(ball), 252, 0.01)

            Assert.Equal(1.05, factors.Length, 9)
            Assert.Equal(1.05, factors.Width, 9)
            Assert.Equal(1.05, factors.Height, 9)
            ' Without a ball curve nothing can be measured, and Grading_Size refuses the size.
            Assert.False(lib_Grading.Grading_ComputeScaleFactors(objects.FindId(bottom), 273, Nothing, 252, 0.01).IsValid)
        End Sub

    End Class

End Namespace
