Imports System.Windows.Forms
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

        <Fact>
        Public Sub ScrewTask_ThroughItsWindows_TakesThePickedPlaneAndTwoPickedPositions()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            Dim snc As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".snc")
            ' The user picks the work plane (upright, facing -Y), adds a tool group with two positions
            ' (the first typed, the head of the second measured from its top along +Y), sets safe level 40 and saves.
            Dim user As Action(Of Form, Integer) =
                Sub(f, n)
                    If TypeOf f Is wf_ScrewTask_ScrewPosition Then
                        If n = 1 OrElse n = 3 Then
                            Click(f, "lbLevels_Top")
                        ElseIf n = 4 Then
                            Click(f, "pbLevels_Head")
                        Else
                            If n = 2 Then Find(Of NumericUpDown)(f, "numLevels_Head").Value = 2
                            Find(Of NumericUpDown)(f, "numLevels_Thread").Value = 8
                            Find(Of Button)(f, "btOK").PerformClick()
                        End If
                    ElseIf TypeOf f Is wf_ScrewTask_ToolGroup Then
                        If n < 3 Then
                            Find(Of ToolStrip)(f, "tsScrewPositions").Items("tsScrewPositions_Add").PerformClick()
                        Else
                            Find(Of Button)(f, "btOK").PerformClick()
                        End If
                    ElseIf TypeOf f Is wf_ScrewTask Then
                        If n = 1 Then
                            Click(f, "lbWorkPlane_WorkPlane")
                        ElseIf n = 2 Then
                            Find(Of ToolStrip)(f, "tsToolGroups").Items("tsToolGroups_Add").PerformClick()
                        Else
                            Find(Of NumericUpDown)(f, "numWorkPlane_SafeLevel").Value = 40
                            Find(Of Button)(f, "btOK").PerformClick()
                        End If
                    Else
                        ' The save window: the file's name, then Save.
                        Dim save As FileDialog = CType(f.GetType.GetField("owner", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f), FileDialog)
                        CType(GetType(FileDialog).GetField("fileNameComboBox", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(save), ComboBox).Text = snc
                        CType(GetType(FileDialog).GetField("openSaveButton", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(save), Button).PerformClick()
                    End If
                End Sub

            Dim output As String = RunWithDialogs(String.Join(vbLf, {"lsROpsInsertHelicoids", "0,0,0", "10,0,0", "0,0,10", "10,0,5", "30,0,5", "30,3,5", ""}), user)

            Try
                Assert.Contains("File successfully saved", output)
                Dim program As String() = IO.File.ReadAllLines(snc)
                ' Safe: 40 out of each picked top along the plane's normal (-Y); only what changes is written.
                Assert.Contains(program, Function(l) l.StartsWith("X10.000 Y-40.000 Z5.000 "))
                Assert.Contains("X30.000", program)
                ' Engage goes in by the head, typed (2) and measured (3).
                Dim dots As List(Of TextDot) = doc.Objects.Select(Function(o) TryCast(o.Geometry, TextDot)).Where(Function(d) d IsNot Nothing).ToList
                Dim approach As List(Of Point3d) = dots.Where(Function(d) d.Text = "Approach").Select(Function(d) d.Point).ToList
                Dim engage As List(Of Point3d) = dots.Where(Function(d) d.Text = "Engage").Select(Function(d) d.Point).ToList
                Assert.Equal({2.0, 3.0}, approach.Zip(engage, Function(a, e) Math.Round(e.Y - a.Y, 6)))
            Finally
                IO.File.Delete(snc)
            End Try
        End Sub

        <Fact>
        Public Sub ToolGroup_OK_KeepsThePositions_OfAGroupWhoseStoredSpindleLiesBelowTheStations()
            NewDoc()
            Dim devices As New obj_ScrewDeviceList(True)
            devices.Add(obj_ScrewDeviceItem.ParseFile(New IO.FileInfo(IO.Path.Combine(MyPlugin.AppData.FullName, "Screw station.sd.xml"))))
            ' The station's spindle goes from 500; the safe move keeps spindle 0.
            Dim group As New obj_ScrewTaskToolGroupItem(True) With {.Tool = devices(0).Tools(0), .Safe = New obj_FeedSpindle(3000, 0)}
            group.ScrewPositions.Add(New obj_ScrewPositionItem(True) With {.Name = "P1", .Top = New Point3d(10, 20, 0), .Head = 2, .Thread = 8})

            Using f As New wf_ScrewTask_ToolGroup(group, devices(0), Plane.WorldXY, Drawing.Point.Empty)
                AddHandler f.Shown, Sub()
                                        Find(Of Button)(f, "btOK").PerformClick()
                                        If f.DialogResult <> DialogResult.OK Then f.Close()
                                    End Sub
                Assert.Equal(DialogResult.OK, f.ShowDialog())
                Assert.Equal(1, f.ToolGroup.ScrewPositions.Count)
                Assert.Equal("P1", f.ToolGroup.ScrewPositions(0).Name)
            End Using
        End Sub

    End Class

End Namespace
