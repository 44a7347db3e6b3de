Imports [lib].net
Imports drabeTia
Imports Rhino.Geometry
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' The eight licensed commands ask the vendor server, which always refuses, and stop before
    ''' their first prompt.
    ''' </summary>
    <Collection("rhino")>
    Public Class LicensedCommandsTests

        <Theory>
        <InlineData("lsOrientByBottom")>
        <InlineData("lsSurfaceFromBottom")>
        <InlineData("lsWrapConeTop")>
        <InlineData("lsBottomFlow")>
        <InlineData("lsBottomUnroll")>
        <InlineData("lsCurveMorph")>
        <InlineData("lsProjectMorph")>
        <InlineData("lsGrading")>
        Public Sub Command_RefusesWhileTheServerRefuses(ByVal ivCommand As String)
            Dim doc As Rhino.RhinoDoc = NewDoc()
            doc.Objects.AddCurve(New Rhino.Geometry.PolylineCurve({New Point3d(0, 0, 0), New Point3d(20, 0, 0), New Point3d(20, 20, 0), New Point3d(0, 0, 0)}))
            Dim shown As List(Of String) = Nothing

            Dim output As String = RunClosingDialogs("-" & ivCommand & vbLf & "0,20" & vbLf & vbLf, shown)

            Assert.Contains(ivCommand & ": Failure", output)
            Assert.DoesNotContain(MyPlugin.d.Get("Select"), output)
            Assert.Equal(obj_License.eValidationState.Refused, MyPlugin.License.ValidationState)
            Assert.All(shown, Sub(f) Assert.StartsWith("wf_About:", f))
            Assert.Equal(1, doc.Objects.Count)
        End Sub

    End Class

End Namespace
