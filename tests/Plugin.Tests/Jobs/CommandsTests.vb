Imports drabeTia
Imports Xunit

Namespace JobsTests

    ''' <summary>
    ''' The commands without a licence check, run through the host as typed at Rhino's command line.
    ''' </summary>
    <Collection("rhino")>
    Public Class CommandsTests

        <Fact>
        Public Sub About_AsksTheLicenceAgain_AndShowsItsState()
            NewDoc()
            Dim shown As List(Of String) = Nothing

            Dim output As String = RunClosingDialogs("lsAbout" & vbLf, shown)

            Assert.DoesNotContain("lsAbout:", output)
            Dim about As String = Assert.Single(shown)
            Assert.StartsWith("wf_About:", about)
            Assert.Contains($"{MyPlugin.d.Get("License")}: {MyPlugin.d.Get("Refused")}", about)
            Assert.Contains(MyPlugin.AppInfo.Name & " 5.0.0.0", about)
        End Sub

        <Fact>
        Public Sub ProductionHub_IsNotAvailableToThePlugInVersion()
            NewDoc()

            Dim output As String = RhinoStandIn.RhinoHost.Run("lsProductionHub" & vbLf)

            Assert.Contains(String.Format(MyPlugin.d.Get("{0}: Offline programming is not available for the {1} version."), MyPlugin.PlugIn.Name, "plugIn"), output)
            Assert.Contains("lsProductionHub: Failure", output)
        End Sub

        <Fact>
        Public Sub CAMTemplate_AsksForThePartsRootLayer()
            Dim doc As Rhino.RhinoDoc = NewDoc()
            doc.Layers.Add("Part 40", Drawing.Color.Black)

            Dim output As String = RhinoStandIn.RhinoHost.Run("dortatecCAMTemplate" & vbLf & "Part 40" & vbLf)
            Dim cancelled As String = RhinoStandIn.RhinoHost.Run("dortatecCAMTemplate" & vbLf & "*cancel*" & vbLf)

            Assert.Contains(MyPlugin.d.Get("Select part root layer."), output)
            Assert.DoesNotContain("dortatecCAMTemplate:", output)
            Assert.Contains("dortatecCAMTemplate: Failure", cancelled)
        End Sub

        <Theory>
        <InlineData("lsMOpsTools", "The command go_MOpsTools is under development")>
        <InlineData("dortatecRhCAM", "")>
        Public Sub Command_EndsWithoutChangingTheDocument(ByVal ivCommand As String, ByVal ivMessage As String)
            Dim doc As Rhino.RhinoDoc = NewDoc()
            AddSphere(New Rhino.Geometry.Point3d(0, 0, 0), 10)

            Dim output As String = RhinoStandIn.RhinoHost.Run(ivCommand & vbLf)

            Assert.Contains(ivMessage, output)
            Assert.DoesNotContain(ivCommand & ":", output)
            Assert.Equal(1, doc.Objects.Count)
        End Sub

    End Class

End Namespace
