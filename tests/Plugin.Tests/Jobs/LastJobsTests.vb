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
        Public Sub CreateLast_RecordsThePickedLast_WithItsSizeAndFoot()
            NewDoc()
            Dim last As Guid = AddBox(New Point3d(-130, -45, 0), New Point3d(130, 45, 90))
            Dim other As Guid = AddCurve(BottomPoints(New Point3d(0, 0, 0)))
            Dim before As Integer = MyData.Lasts.Count
            ' The user picks the last and its other objects, then sets size 41 and the foot, and presses OK.
            Dim user As Action(Of Form, Integer) =
                Sub(f, n)
                    If n = 1 Then
                        Click(f, "lbObjects_Last")
                    ElseIf n = 2 Then
                        Click(f, "lbObjects_Objects")
                    Else
                        Find(Of NumericUpDown)(f, "numLastInfo_Size").Value = 41
                        Find(Of ComboBox)(f, "cbLastInfo_Foot").SelectedIndex = 0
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
        End Sub

    End Class

End Namespace
