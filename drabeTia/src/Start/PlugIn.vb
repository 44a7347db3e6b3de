Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Rhino
Imports Rhino.FileIO
Imports Rhino.PlugIns

<Assembly: AssemblyTitle("drabeTia")>
<Assembly: AssemblyCopyright("Copyright © drabeTia")>
<Assembly: AssemblyVersion("5.0.0.0")>
<Assembly: AssemblyFileVersion("5.0.0.0")>
<Assembly: Guid("6f0b6c56-43a1-4e0a-9a7e-2f3a8c1d5b10")>
<Assembly: PlugInDescription(DescriptionType.Organization, "drabeTia")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Plugin.Tests")>

Namespace drabeTia

''' <summary>
''' The Rhino plug-in: each call of the host is handed on to md_Plugin.
''' </summary>
Public Class drabeTiaPlugIn
    Inherits PlugIn

    Protected Overrides Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
        Return md_Plugin.OnLoad(Me, errorMessage, New ApplicationServices.AssemblyInfo(Me.Assembly))
    End Function

    Protected Overrides Sub OnShutdown()
        md_Plugin.OnShutdown()
    End Sub

    Protected Overrides Sub ReadDocument(ByVal doc As RhinoDoc, ByVal archive As BinaryArchiveReader, ByVal options As FileReadOptions)
        Dim errorMessage As String = md_Plugin.ReadDocument(doc, archive, options)
        If errorMessage IsNot Nothing Then RhinoApp.WriteLine(errorMessage)
    End Sub

    Protected Overrides Sub WriteDocument(ByVal doc As RhinoDoc, ByVal archive As BinaryArchiveWriter, ByVal options As FileWriteOptions)
        md_Plugin.WriteDocument(doc, archive, options)
    End Sub

End Class

End Namespace
