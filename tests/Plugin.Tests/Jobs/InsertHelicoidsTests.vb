Imports drabeTia
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' ROpsInsertHelicoids' output, from the screw task its window collects: the .snc program
    ''' of the screwing station and the text dots of its moves.
    ''' </summary>
    <Collection("rhino")>
    Public Class InsertHelicoidsTests

        <Fact>
        Public Sub ScrewTask_WritesTheSncProgram_AndMarksTheMoves()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            ' The station shipped in Data, read as the command reads it.
            Dim devices As New obj_ScrewDeviceList(True)
            devices.Add(obj_ScrewDeviceItem.ParseFile(New IO.FileInfo(IO.Path.Combine(MyPlugin.AppData.FullName, "Screw station.sd.xml"))))
            Dim group As New obj_ScrewTaskToolGroupItem(True) With {.Tool = devices(0).Tools(0),
                .Safe = New obj_FeedSpindle(3000, 0), .Approach = New obj_FeedSpindle(1000, 800), .Engage = New obj_FeedSpindle(200, 800),
                .Thread = New obj_FeedSpindle(100, 1200), .Retract = New obj_FeedSpindle(2000, 0)}
            group.ScrewPositions.Add(New obj_ScrewPositionItem(True) With {.Name = "P1", .Top = New Point3d(10, 20, 0), .Head = 2, .Thread = 8})
            Dim task As New obj_InsertHelicoids(True) With {.PostId = devices(0).Id, .WorkPlane = Plane.WorldXY, .SafeLevel = 50,
                .OutputFile = New IO.FileInfo(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".snc"))}
            task.ToolGroups.Add(group)

            Try
                Assert.Null(go_ROpsInsertHelicoids.go_ScrewTask(task, devices))

                Dim program As String() = IO.File.ReadAllLines(task.OutputFile.FullName)
                Assert.Equal("'M3", program.First(Function(l) l.StartsWith("'")))
                Assert.Equal("SAFE", program.Last)
                ' Safe above the top, then approach, engage (the head, 2, lower) and thread (the thread, 8, lower).
                Assert.Contains("X10.000 Y20.000 Z50.000 F3000", program)
                Dim z As List(Of Double) = program.Where(Function(l) l.StartsWith("Z")).Select(Function(l) Double.Parse(l.Split(" "c)(0).Substring(1), Globalization.CultureInfo.InvariantCulture)).ToList
                Assert.Equal(4, z.Count)
                Assert.Equal(2, z(0) - z(1), 6)
                Assert.Equal(8, z(1) - z(2), 6)
                Assert.Equal(50, z(3), 6)
                Dim dots As List(Of String) = doc.Objects.Select(Function(o) TryCast(o.Geometry, TextDot)).Where(Function(t) t IsNot Nothing).Select(Function(t) t.Text).ToList
                Assert.Equal({"Safe", "Approach", "Engage", "Thread"}, dots.Distinct)
            Finally
                task.OutputFile.Delete()
            End Try
        End Sub

    End Class

End Namespace
