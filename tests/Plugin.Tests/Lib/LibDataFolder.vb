Imports System.IO

Namespace LibTests

    ''' <summary>
    ''' The plug-in's Data folder as the build lays it out beside the plug-in (out/rhino/Data),
    ''' found by walking up from the test assembly to the folder holding drabeTia.slnx.
    ''' </summary>
    Friend Module LibDataFolder

        Friend Function Data() As DirectoryInfo
            Dim dir As DirectoryInfo = New FileInfo(GetType(LibDataFolder).Assembly.Location).Directory
            While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "drabeTia.slnx"))
                dir = dir.Parent
            End While
            Return New DirectoryInfo(Path.Combine(dir.FullName, "out", "rhino", "Data"))
        End Function

    End Module

End Namespace
