Imports drabeTia
Imports [lib].rhino.net
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' The options a command keeps in My.Settings between runs: written with ToXML under the
    ''' plug-in's version, read back by ParseXML, and refused from another major version.
    ''' </summary>
    <Collection("rhino")>
    Public Class SettingsXmlTests

        Private Shared Sub AssertRoundTrip(Of T)(ByVal ivXml As String, ByVal ivParse As Func(Of String, T), ByVal ivToXml As Func(Of T, String))
            Assert.Contains("<Version>5.0.0.0</Version>", ivXml)
            Dim parsed As T = ivParse(ivXml)
            Assert.NotNull(parsed)
            Assert.Equal(ivXml, ivToXml(parsed))
            Assert.Null(ivParse(ivXml.Replace("<Version>5.", "<Version>4.")))
            Assert.Null(ivParse(ivXml.Replace("<Version>5.", "<Version>6.")))
        End Sub

        <Fact>
        Public Sub Options_RoundTripThroughXml_AndOtherMajorVersionsAreRefused()
            Dim morph As New obj_CurveMorph(True) With {.Destination = Guid.NewGuid, .Origin = Guid.NewGuid, .ControlStep = 7.5, .Tolerance = 0.05, .AccurateDeformation = False}
            morph.ObjsToMorph.Add(Guid.NewGuid)
            AssertRoundTrip(morph.ToXML(3), Function(x) If(obj_CurveMorph.ParseXML(x, morph), morph, Nothing), Function(o) o.ToXML(3))

            Dim stock As New obj_OptimizeStock(True) With {.LibraryPath = "/stocks", .Part = Guid.NewGuid, .MinimumStock = 2.5,
                .XAxis = 10, .YAxis = 0, .ZAxis = 45, .Increment = 5, .ControlStep = 4,
                .OrientationPlane = New Plane(New Point3d(1, 2, 3), Vector3d.YAxis, -Vector3d.XAxis)}
            stock.CheckedStocks.Add(Guid.NewGuid)
            AssertRoundTrip(stock.ToXML(3), Function(x) If(obj_OptimizeStock.ParseXML(x, stock), stock, Nothing), Function(o) o.ToXML(3))

            Dim grading As New obj_Grading(True) With {.Type = obj_GradingIO.eGradingType.LengthBall, .LibraryPath = "/systems",
                .Origin = New Point3d(0, -130, 0), .CopyVector = New Vector3d(0, 170, 0), .Bottom = Guid.NewGuid, .Ball = Guid.NewGuid,
                .Dimensions = New obj_LWH(260, 240, 0), .Range = New obj_GradingRange With {.Reference = 40, .Start = 38, .End = 42, .Step = 0.5}}
            grading.ObjsToGrade.Add(Guid.NewGuid)
            AssertRoundTrip(grading.ToXML(3), Function(x) If(obj_Grading.ParseXML(x, grading), grading, Nothing), Function(o) o.ToXML(3))

            Dim last As New obj_CreateLast(True) With {.Id = Guid.NewGuid, .Size = 41, .Foot = eFootSide.Sx, .Last = Guid.NewGuid, .ChangeLayers = True}
            last.Objects.Add(Guid.NewGuid)
            last.Parts.Add(New obj_LastPartItem(True) With {.Id = Guid.NewGuid, .Name = "Heel", .Part = Guid.NewGuid})
            ' CreateLast's options come back with the last, its size, foot and objects and ChangeLayers.
            Dim lastXml As String = last.ToXML(3)
            Dim parsedLast As obj_CreateLast = Nothing
            Assert.True(obj_CreateLast.ParseXML(lastXml, parsedLast))
            Assert.Equal({last.Last, CObj(last.Size), last.Foot, last.Objects(0), True}, {parsedLast.Last, CObj(parsedLast.Size), parsedLast.Foot, parsedLast.Objects(0), parsedLast.ChangeLayers})
            Assert.False(obj_CreateLast.ParseXML(lastXml.Replace("<Version>5.", "<Version>4."), parsedLast))
        End Sub

    End Class

End Namespace
