' Implements a Rhino command that reports whether the offline programming panel is visible or
' hidden and lets the user pick a float mode for it. It stops early with a message for application
' types other than the two Rhino ones, reads the panel's GUID from the GuidAttribute on
' uc_ProductionHub, then prompts with one option per FloatPanelMode name and applies the chosen
' mode. Errors are logged and written to the command line. The result is Success only when the
' prompt finishes without an exception.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports System.Guid
Imports System.Runtime.InteropServices

Namespace drabeTia
Module go_ProductionHub

    Friend Function cmd_OLP() As Result
        Dim IsSelectedTab As Boolean
        ' Stays Failure on the early exit for unsupported application types and whenever an
        ' exception is caught.
        Dim rc As Rhino.Commands.Result = Rhino.Commands.Result.Failure

        Dim ErrMsg As String = MyPlugin.d.Get("Failed to execute the command. Unable to proceed.")

        Try

            If MyPlugin.AppInfo.Type <> [lib].net.obj_AppInfo.eAppType.Rhino AndAlso MyPlugin.AppInfo.Type <> [lib].net.obj_AppInfo.eAppType.Rhino8 Then
                Rhino.RhinoApp.WriteLine(String.Format(MyPlugin.d.Get("{0}: Offline programming is not available for the {1} version."),
                                                       MyPlugin.PlugIn.Name,
                                                       MyPlugin.AppInfo.Type))
                Exit Try
            End If

            'Gets the GUID from the corresponding Attribute of the UserControl
            Dim GuidAsString As String =
                DirectCast(
                    Attribute.GetCustomAttribute(
                        GetType(uc_ProductionHub), GetType(GuidAttribute)), GuidAttribute)?.Value
            ' If the attribute is absent, GuidAsString is Nothing, the Guid constructor throws,
            ' and the outer Catch logs it.
            Dim GUID_olpPanel As New [Guid](GuidAsString)

            Dim IsVisible As Boolean = Rhino.UI.Panels.IsPanelVisible(GUID_olpPanel, IsSelectedTab)

            Dim IsVisible_Str As String = MyPlugin.d.Get("visible")
            If Not IsVisible Then
                IsVisible_Str = MyPlugin.d.Get("hidden")
            End If

            Dim gInput As GetOption = Nothing

            Try

                gInput = New GetOption
                With gInput
                    .EnableTransparentCommands(False)
                    .SetCommandPrompt(String.Format(MyPlugin.d.Get("{0} Offline Programming panel is {1}. New value"), MyPlugin.PlugIn.Name, IsVisible_Str))
                    ' Pressing Enter returns GetResult.Nothing, which leaves the panel unchanged
                    ' but still yields Success.
                    .AcceptNothing(True)
                    .AcceptNumber(False, False)

                    .ClearCommandOptions()

                    Dim PanelModes() As String = System.Enum.GetNames(GetType(Rhino.UI.Panels.FloatPanelMode))
                    For i As Integer = 0 To PanelModes.Length - 1
                        ' The English name is the enum member name, so TryParse below can map the
                        ' choice back; only the displayed text is localized.
                        Dim CustomLocalizedOption As New LocalizeStringPair(PanelModes(i), MyPlugin.d.Get(PanelModes(i)))
                        .AddOption(CustomLocalizedOption)
                    Next

                    Dim rPanelMode As Rhino.UI.Panels.FloatPanelMode
                    ' Any result other than a parsable option skips FloatPanel.
                    If .Get() = GetResult.Option AndAlso System.Enum.TryParse(Of Rhino.UI.Panels.FloatPanelMode)(.Option().EnglishName, rPanelMode) Then
                        Rhino.UI.Panels.FloatPanel(GUID_olpPanel, rPanelMode)
                    End If

                End With 'gInput

                rc = Rhino.Commands.Result.Success

            Catch ex As Exception

                MyPlugin.LogEvent(ex.Message, NameOf(cmd_OLP))
                Rhino.RhinoApp.WriteLine(ErrMsg)

            End Try

            ' Placed after the inner Try so disposal also runs when the prompt throws.
            If gInput IsNot Nothing Then gInput.Dispose()

        Catch ex As Exception

            MyPlugin.LogEvent(ex.Message, NameOf(cmd_OLP))
            Rhino.RhinoApp.WriteLine(ErrMsg)

        End Try

        Return rc

    End Function

End Module
End Namespace
