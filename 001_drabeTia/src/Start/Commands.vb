Imports Rhino
Imports Rhino.Commands

Namespace drabeTia

''' <summary>
''' The plug-in's commands: one Rhino command per name md_Plugin.RunCommand knows, each handing
''' its English name to md_Plugin as the command.
''' </summary>
Public MustInherit Class cmd_Forward
    Inherits Command

    Protected Overrides Function RunCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result
        Return md_Plugin.RunCommand(EnglishName, doc, mode, Nothing)
    End Function

    Protected Overrides Sub OnHelp()
        md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub

End Class

Public Class lsHelp : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsHelp)
        End Get
    End Property
End Class
Public Class lsAbout : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsAbout)
        End Get
    End Property
End Class
Public Class lsOrientByBottom : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsOrientByBottom)
        End Get
    End Property
End Class
Public Class lsSurfaceFromBottom : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsSurfaceFromBottom)
        End Get
    End Property
End Class
Public Class lsWrapConeTop : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsWrapConeTop)
        End Get
    End Property
End Class
Public Class lsBottomFlow : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsBottomFlow)
        End Get
    End Property
End Class
Public Class lsBottomUnroll : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsBottomUnroll)
        End Get
    End Property
End Class
Public Class lsLastMeasurement : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsLastMeasurement)
        End Get
    End Property
End Class
Public Class lsCurveMorph : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsCurveMorph)
        End Get
    End Property
End Class
Public Class lsProjectMorph : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsProjectMorph)
        End Get
    End Property
End Class
Public Class lsGrading : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsGrading)
        End Get
    End Property
End Class
Public Class lsProductionHub : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsProductionHub)
        End Get
    End Property
End Class
Public Class lsOptions : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsOptions)
        End Get
    End Property
End Class
Public Class lsCreateLast : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsCreateLast)
        End Get
    End Property
End Class
Public Class lsLastTemplate : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsLastTemplate)
        End Get
    End Property
End Class
Public Class lsLastTemplateContinue : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsLastTemplateContinue)
        End Get
    End Property
End Class
Public Class lsAssignStock : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsAssignStock)
        End Get
    End Property
End Class
Public Class lsOptimizeStock : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsOptimizeStock)
        End Get
    End Property
End Class
Public Class lsAddStation : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsAddStation)
        End Get
    End Property
End Class
Public Class lsImportTemplate : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsImportTemplate)
        End Get
    End Property
End Class
Public Class lsExportTemplate : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsExportTemplate)
        End Get
    End Property
End Class
Public Class lsMOpsWorkPlane : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOpsWorkPlane)
        End Get
    End Property
End Class
Public Class lsMOps2xFaceTop : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xFaceTop)
        End Get
    End Property
End Class
Public Class lsMOps2xFacing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xFacing)
        End Get
    End Property
End Class
Public Class lsMOps2xPocketing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xPocketing)
        End Get
    End Property
End Class
Public Class lsMOps2xProfiling : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xProfiling)
        End Get
    End Property
End Class
Public Class lsMOps2xEngraving : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xEngraving)
        End Get
    End Property
End Class
Public Class lsMOps2xHolePocketing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xHolePocketing)
        End Get
    End Property
End Class
Public Class lsMOps2xHoleProfiling : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xHoleProfiling)
        End Get
    End Property
End Class
Public Class lsMOps2xKnifeCutting : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xKnifeCutting)
        End Get
    End Property
End Class
Public Class lsMOps2xSawing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps2xSawing)
        End Get
    End Property
End Class
Public Class lsMOps3xHorizontalRoughing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps3xHorizontalRoughing)
        End Get
    End Property
End Class
Public Class lsMOps3xParallelFinishing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps3xParallelFinishing)
        End Get
    End Property
End Class
Public Class lsMOps3xProjectionPocketing : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps3xProjectionPocketing)
        End Get
    End Property
End Class
Public Class lsMOps3xSpiralMachining : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOps3xSpiralMachining)
        End Get
    End Property
End Class
Public Class lsMOpsHolesDrill : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOpsHolesDrill)
        End Get
    End Property
End Class
Public Class lsMOpsHolesTap : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOpsHolesTap)
        End Get
    End Property
End Class
Public Class lsMOpsTools : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsMOpsTools)
        End Get
    End Property
End Class
Public Class lsROpsInsertHelicoids : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsROpsInsertHelicoids)
        End Get
    End Property
End Class
Public Class lsROpsFusion : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsROpsFusion)
        End Get
    End Property
End Class
Public Class lsROpsResurface : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsROpsResurface)
        End Get
    End Property
End Class
Public Class lsROpsScrewPlate : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsROpsScrewPlate)
        End Get
    End Property
End Class
Public Class lsROpsSawConeTop : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsROpsSawConeTop)
        End Get
    End Property
End Class
Public Class lsROpsLaserEngraving : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsROpsLaserEngraving)
        End Get
    End Property
End Class
Public Class lsIOpsInspect : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsIOpsInspect)
        End Get
    End Property
End Class
Public Class lsRegenerate : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsRegenerate)
        End Get
    End Property
End Class
Public Class lsRegenerateAll : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsRegenerateAll)
        End Get
    End Property
End Class
Public Class lsPost : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(lsPost)
        End Get
    End Property
End Class
Public Class dortatecRhCAM : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(dortatecRhCAM)
        End Get
    End Property
End Class
Public Class dortatecCAMTemplate : Inherits cmd_Forward
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return NameOf(dortatecCAMTemplate)
        End Get
    End Property
End Class

End Namespace
