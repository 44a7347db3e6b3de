Imports System.Windows.Forms
Imports drabeTia
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' The last commands: CreateLast through its window as a user fills it, LastTemplate and its
    ''' continue step.
    ''' </summary>
    <Collection("rhino")>
    Public Class LastJobsTests

        <Fact>
        Public Sub CreateLast_RecordsThePickedLast_AndTheNextRunStartsFromItsOptions_WithTheAddedParts()
            NewDoc()
            Dim last As Guid = AddBox(New Point3d(-130, -45, 0), New Point3d(130, 45, 90))
            Dim other As Guid = AddCurve(BottomPoints(New Point3d(0, 0, 0)))
            Dim heel As Guid = AddBox(New Point3d(-130, -45, 100), New Point3d(0, 45, 130))
            Dim heelMark As Guid = AddCurve({New Point3d(-60, 0, 140), New Point3d(-50, 0, 140)})
            Dim toe As Guid = AddBox(New Point3d(0, -45, 100), New Point3d(130, 45, 130))
            Dim toeMark As Guid = AddCurve({New Point3d(60, 0, 140), New Point3d(70, 0, 140)})
            Dim before As Integer = MyData.Lasts.Count
            ' The user picks the last and its other objects, then sets size 41, the foot and ChangeLayers, and presses OK.
            Dim user As Action(Of Form, Integer) =
                Sub(f, n)
                    If n = 1 Then
                        Click(f, "lbObjects_Last")
                    ElseIf n = 2 Then
                        Click(f, "lbObjects_Objects")
                    Else
                        Find(Of NumericUpDown)(f, "numLastInfo_Size").Value = 41
                        Find(Of ComboBox)(f, "cbLastInfo_Foot").SelectedIndex = 0
                        Find(Of CheckBox)(f, "cbOptions_ChangeLayers").Checked = True
                        Find(Of Button)(f, "btOK").PerformClick()
                    End If
                End Sub

            Dim output As String = RunWithDialogs($"lsCreateLast{vbLf}#{last}{vbLf}#{other}{vbLf}{vbLf}", user)

            Assert.DoesNotContain("lsCreateLast:", output)
            Assert.Equal(before + 1, MyData.Lasts.Count)
            Dim created As obj_lsLastItem = MyData.Lasts(MyData.Lasts.Count - 1)
            Assert.Equal(last, created.Last)
            Assert.Equal(41, created.Size)
            Assert.Equal([lib].rhino.net.eFootSide.Sx, created.Foot)

            ' The next run's window shows those options (no part was added, so none were saved); the user adds two
            ' parts, a solid and its mark each, and presses OK: a last of its own is recorded with them.
            Dim shown As String = Nothing
            Dim rows As New List(Of Integer)
            output = RunWithDialogs($"lsCreateLast{vbLf}#{heel}{vbLf}#{heelMark}{vbLf}{vbLf}#{toe}{vbLf}#{toeMark}{vbLf}{vbLf}",
                Sub(f, n)
                    If n = 1 Then shown = $"{Find(Of NumericUpDown)(f, "numLastInfo_Size").Value} {Find(Of CheckBox)(f, "cbOptions_ChangeLayers").Checked}"
                    rows.Add(Find(Of ListView)(f, "lvParts").Items.Count)
                    If n < 3 Then
                        CType(Find(Of ToolStrip)(f, "tsParts").Items("tsParts_Add"), ToolStripButton).PerformClick()
                    Else
                        Find(Of Button)(f, "btOK").PerformClick()
                    End If
                End Sub)

            Assert.DoesNotContain("lsCreateLast:", output)
            Assert.Equal("41 True", shown)
            Assert.Equal({0, 1, 2}, rows)
            Assert.Equal(before + 2, MyData.Lasts.Count)
            created = MyData.Lasts(MyData.Lasts.Count - 1)
            Assert.Equal({last, heel, heelMark, toe, toeMark}, {created.Last, created.Parts(0).Part, created.Parts(0).Objects.Single, created.Parts(1).Part, created.Parts(1).Objects.Single})
        End Sub

        <Fact>
        Public Sub LastList_Sorting_PutsALastOfAnotherFootSide_AfterTheSortedOnes()
            ' Three lasts of size 40: Rect, Sx (neither List nor Rect) and List; adding them sorts the list.
            Dim lasts As New obj_lsLastList
            Dim items As New List(Of obj_lsLastItem)
            For Each foot As [lib].rhino.net.eFootSide In {[lib].rhino.net.eFootSide.Rect, [lib].rhino.net.eFootSide.Sx, [lib].rhino.net.eFootSide.List}
                Dim item As New obj_lsLastItem
                item.LastTemplate.Size = 40
                item.LastTemplate.Foot = foot
                items.Add(item)
            Next

            Assert.True(Task.Run(Sub() lasts.AddRange(items, False)).Wait(TimeSpan.FromSeconds(20)))
            Dim expected As [lib].rhino.net.eFootSide() = {[lib].rhino.net.eFootSide.List, [lib].rhino.net.eFootSide.Rect, [lib].rhino.net.eFootSide.Sx}
            Assert.Equal(expected, Enumerable.Range(0, lasts.Count).Select(Function(i) lasts(i).LastTemplate.Foot).ToArray())
        End Sub

    End Class

End Namespace
