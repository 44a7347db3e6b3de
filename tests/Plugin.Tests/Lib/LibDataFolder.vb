Imports System.IO

Namespace LibTests

    ''' <summary>
    ''' The plug-in's Data folder as the build lays it out beside the plug-in (out/rhino/Data),
    ''' found by walking up from the test assembly's original folder (xunit may run a shadow copy)
    ''' to the folder holding drabeTia.slnx.
    ''' </summary>
    Friend Module LibDataFolder

        Friend Function Data() As DirectoryInfo
            Dim asm As Reflection.Assembly = GetType(LibDataFolder).Assembly
            For Each start As String In {New Uri(asm.CodeBase).LocalPath, asm.Location, Directory.GetCurrentDirectory}
                Dim dir As DirectoryInfo = New FileInfo(start).Directory
                While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "drabeTia.slnx"))
                    dir = dir.Parent
                End While
                If dir IsNot Nothing Then Return New DirectoryInfo(Path.Combine(dir.FullName, "out", "rhino", "Data"))
            Next
            Return Nothing
        End Function

    End Module

End Namespace
