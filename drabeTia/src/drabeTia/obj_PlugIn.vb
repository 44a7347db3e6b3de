' Holds the running state of a Rhino plug-in and the services built from it. The constructor fills
' app info from the plug-in assembly, loads a dictionary and a license, creates an update checker
' and starts a background timer. The timer handler refreshes downloaded campaign folders from a
' server manifest, asks the update checker for updates and uploads finished monthly log files;
' LogEvent writes those logs. Helper functions report the active Rhino document's tolerances,
' whether one of the plug-in's commands or windows is busy, and which module a command belongs to.
' Each instance starts from DefaultProperties, so LoadCode reads Error until the constructor
' finishes.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security
Imports Microsoft.Win32.SafeHandles
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects.Tables
Imports Rhino.PlugIns
Imports [lib].net
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Timers
Imports System.Windows.Forms

Namespace drabeTia
    Friend NotInheritable Class obj_PlugIn
        Implements IDisposable

        ''' <summary>
        ''' Set by the first Dispose call, so later calls do nothing.
        ''' </summary>
        Private _disposed As Boolean = False
        ''' <summary>
        ''' Wraps a zero handle with ownership set to True; it is the only resource Dispose
        ''' releases.
        ''' </summary>
        Private _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)

        ''' <summary>
        ''' Result of construction; it stays Error unless the public constructor runs to its last
        ''' step without an exception.
        ''' </summary>
        Friend LoadCode As eLoadCode
        Private _PlugIn As PlugIn
        Private _AppInfo As obj_AppInfo
        Private _License As obj_License = Nothing
        ''' <summary>
        ''' Dictionary loaded from the Data folder beside the plug-in assembly; the license parse
        ''' receives it, so it has to be loaded before the license.
        ''' </summary>
        Private _d As obj_Dictionary
        Private _AppUpdates As obj_AppUpdates
        Private _Display As cp_DisplayConduit = Nothing
        Private _Events As obj_Events = Nothing
        Private _LastCommand As String
        ''' <summary>
        ''' Collects messages from construction: a dictionary load error, or the exception that
        ''' stopped loading. ToDefault creates the list, so ToDefault must run before anything is
        ''' added.
        ''' </summary>
        Private _InitializationLog As List(Of String)

        ''' <summary>
        ''' DefaultProperties calls this with False; passing True there would call ToDefault, which
        ''' calls DefaultProperties again, without end. Any exception leaves LoadCode at Error.
        ''' </summary>
        Private Sub New(Optional optToDefault As Boolean = True)
            Try
                If optToDefault Then ToDefault(Me)
            Catch ex As Exception
                GoTo Fatal
            End Try
            Exit Sub
Fatal:      LoadCode = eLoadCode.Error
        End Sub

        Friend Sub New(ivPlugIn As PlugIn)
            Try
                ' A missing plug-in skips all setup, including ToDefault, so the fields keep their
                ' declared initial values and LoadCode is set to Error.
                If ivPlugIn Is Nothing Then GoTo Fatal
                ' Resets every field first, so _InitializationLog exists for the catch block below
                ' and a failure part way through leaves the remaining fields at their defaults.
                ToDefault(Me)

                _PlugIn = ivPlugIn
                ' The folder holding the plug-in assembly becomes the Location entry, which
                ' AppData() later uses to find the Data folder.
                Dim t As New FileInfo(_PlugIn.Assembly.Location)
                obj_AppInfo.TryParse({
                                     $"Type={obj_AppInfo.eAppType.plugIn.ToString}",
                                     $"Id={_PlugIn.Id.ToString}",
                                     $"Organization={Organization()}",
                                     $"Name={_PlugIn.Name}",
                                     $"Copyright={Copyright()}",
                                     $"AppVersion={Version().ToString}",
                                     $"Location={t.Directory.FullName}",
                                     $"AppData={_PlugIn.SettingsDirectoryAllUsers}",
                                     $"Website={Website()}"},
                                     _AppInfo
                                     )

                Dim errorMsg As String = Nothing
                ' Needs _AppInfo set above, because AppData() reads its Location. A load problem
                ' comes back in errorMsg rather than as an exception; it is only logged, and
                ' loading continues.
                _d = obj_Dictionary.Load(errorMsg, AppData(), Nothing)
                If Not String.IsNullOrWhiteSpace(errorMsg) Then _InitializationLog.Add(errorMsg)
                ' The license receives the current UTC ticks, the app info and the dictionary, in
                ' that order, so both objects must already be set.
                obj_License.TryParse(
                                    New List(Of Object)({DateTime.UtcNow.Ticks, _AppInfo, _d}),
                                    _License
                                    )

                _AppUpdates = New obj_AppUpdates(_AppInfo, _d)

                ' The first tick comes after 10000 ms; the Elapsed handler then replaces this
                ' timer with one that has a longer period.
                _BackgroundTimer = New Timers.Timer(10000)
                _BackgroundTimer.AutoReset = True
                _BackgroundTimer.Start()

                ' Reached only when every step above succeeded.
                LoadCode = eLoadCode.Success

            Catch ex As Exception
                ' The message is kept in the initialization log, and LoadCode becomes Error.
                _InitializationLog.Add(ex.Message)
                GoTo Fatal
            End Try
            Exit Sub
Fatal:      LoadCode = eLoadCode.Error

        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' Only the first call does anything. With disposing False nothing is released, but the
        ''' flag is still set.
        ''' </summary>
        Protected Sub Dispose(disposing As Boolean)

            If Not Me._disposed Then
                If disposing Then _handle.Dispose()
                Me._disposed = True
            End If
        End Sub

        Friend ReadOnly Property PlugIn As PlugIn
            Get
                Return _PlugIn
            End Get
        End Property

        Friend ReadOnly Property AppInfo As obj_AppInfo
            Get
                Return _AppInfo
            End Get
        End Property

        Friend ReadOnly Property License As obj_License
            Get
                Return _License
            End Get
        End Property

        Friend Property d As obj_Dictionary
            Get
                Return _d
            End Get
            Set(value As obj_Dictionary)
                _d = value
            End Set
        End Property

        Friend Property AppUpdates As obj_AppUpdates
            Get
                Return _AppUpdates
            End Get
            Set(value As obj_AppUpdates)
                _AppUpdates = value
            End Set
        End Property

        Friend Property Display As cp_DisplayConduit
            Get
                Return _Display
            End Get
            Set(value As cp_DisplayConduit)
                _Display = value
            End Set
        End Property

        Friend Property Events As obj_Events
            Get
                Return _Events
            End Get
            Set(value As obj_Events)
                _Events = value
            End Set
        End Property

        ''' <summary>
        ''' Use "InCommand()" instead if you want to verify if a LS command is running .
        ''' </summary>
        Friend Property LastCommand As String
            Get
                Return _LastCommand
            End Get
            Set(value As String)
                _LastCommand = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the field itself, so the constructor's messages and any later additions are
        ''' visible through it.
        ''' </summary>
        Friend ReadOnly Property InitializationLog As List(Of String)
            Get
                Return _InitializationLog
            End Get
        End Property

        ''' <summary>
        ''' Builds a blank instance through the private constructor with False, so no ToDefault
        ''' runs. Each call creates its own log list, display conduit and events object, so
        ''' instances reset from it do not share them.
        ''' </summary>
        Friend Shared Function DefaultProperties() As obj_PlugIn
            Return New obj_PlugIn(False) With {
                ._InitializationLog = New List(Of String),
                ._PlugIn = Nothing,
                ._AppInfo = Nothing,
                ._License = Nothing,
                ._d = Nothing,
                ._AppUpdates = Nothing,
                .Display = New cp_DisplayConduit With {
                        .Enabled = True,
                        .ShowOrigin = False
                    },
                .Events = New obj_Events,
                .LoadCode = eLoadCode.Error
            }
        End Function

        ''' <summary>
        ''' Copies every field from a freshly built default instance onto item. _LastCommand,
        ''' _LastShown, the timer and the dispose fields are left unchanged.
        ''' </summary>
        Friend Shared Sub ToDefault(ByRef item As obj_PlugIn)
            Dim dft As obj_PlugIn = DefaultProperties()

            item._InitializationLog = dft.InitializationLog
            item._PlugIn = dft.PlugIn
            item._AppInfo = dft.AppInfo
            item._License = dft.License
            item._d = dft.d
            item._AppUpdates = dft.AppUpdates
            item.Display = dft.Display
            item.Events = dft.Events
            item.LoadCode = dft.LoadCode
        End Sub

        ''' <summary>
        ''' Combines the assembly folder with Data, so a Location of &lt;folder&gt; gives
        ''' &lt;folder&gt;\Data; that folder need not exist. Returns Nothing when _AppInfo or its
        ''' Location is missing.
        ''' </summary>
        Friend Function AppData() As System.IO.DirectoryInfo
            Try
                Dim loc As String = System.IO.Path.Combine(_AppInfo.Location.FullName, "Data")
                Return New DirectoryInfo(loc)
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps a command name to one of the module names listed below, matching without regard to
        ''' case and after removing an optional ls prefix: LSBottomFlow becomes bottomflow and
        ''' returns Deformation_Tools. Unknown or blank names give Nothing.
        ''' </summary>
        Friend Function CommandModule(cmd As String) As String
            Try
                If String.IsNullOrWhiteSpace(cmd) Then Return Nothing

                Dim modules As String() = {
                  "System",
                  "Reverse_Engineering",
                  "Deformation_Tools",
                  "Transform",
                  "OLP"}

                cmd = cmd.ToLower

                ' Only a leading ls is removed, so lsgrading and grading both return Transform.
                If cmd.StartsWith("ls") Then
                    cmd = cmd.Substring(2)
                End If

                Select Case cmd
                    ' An empty Case does not fall through in Visual Basic, so help leaves the
                    ' Select and reaches the final Return Nothing.
                    Case "help"
                    Case "about"
                        Return modules(0)
                    Case "orientbybottom",
                         "surfacefrombottom",
                         "wrapconetop"
                        Return modules(1)
                    Case "bottomflow",
                         "bottomunroll",
                         "curvemorph",
                         "projectmorph"
                        Return modules(2)
                    Case "grading"
                        Return modules(3)
                    Case Else
                        Return Nothing
                End Select

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Decides whether the about window should appear. Any license user action other than
        ''' Nothing returns True; otherwise a plug-in shows it at most once per hour, tracked in
        ''' _LastShown. Errors also return True.
        ''' </summary>
        Friend Function ShowAbout() As Boolean
            Try
                Select Case MyPlugin.License.UserAction
                    Case obj_License.eUserAction.Nothing

                    Case Else
                        Return True
                End Select

                Select Case MyPlugin.AppInfo.Type
                    Case obj_AppInfo.eAppType.plugIn
                        ' _LastShown starts at Date.MinValue, so the first check passes; after
                        ' that, True comes only once a full hour has passed since the last show.
                        If Date.Now >= _LastShown.AddHours(1) Then
                            _LastShown = Date.Now
                            Return True
                        End If
                End Select

                Return False
            Catch ex As Exception

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Converts the active document's absolute tolerance to millimetres: 0.001 in a model
        ''' measured in inches gives 0.001 × 25.4 = 0.0254. With no open document, or on error, it
        ''' returns 0.01.
        ''' </summary>
        Friend Function ToleranceMillimeters() As Double
            Try
                If RhinoDoc.ActiveDoc IsNot Nothing Then
                    If RhinoDoc.ActiveDoc.ModelUnitSystem = UnitSystem.Millimeters Then
                        Return RhinoDoc.ActiveDoc.ModelAbsoluteTolerance
                    Else
                        Dim scale As Double = RhinoMath.UnitScale(RhinoDoc.ActiveDoc.ModelUnitSystem, UnitSystem.Millimeters)
                        Return RhinoDoc.ActiveDoc.ModelAbsoluteTolerance * scale
                    End If
                End If
            Catch ex As Exception

            End Try
            Return 0.01
        End Function

        ''' <summary>
        ''' With no open document, Rhino's default angle tolerance in radians is converted to
        ''' degrees.
        ''' </summary>
        Friend Function AngleToleranceDegrees() As Double
            Try
                If RhinoDoc.ActiveDoc IsNot Nothing Then
                    Return RhinoDoc.ActiveDoc.ModelAngleToleranceDegrees
                End If
            Catch ex As Exception

            End Try
            Return RhinoMath.ToDegrees(RhinoMath.DefaultAngleTolerance)
        End Function

        Friend Function AngleToleranceRadians() As Double
            Try
                If RhinoDoc.ActiveDoc IsNot Nothing Then
                    Return RhinoDoc.ActiveDoc.ModelAngleToleranceRadians
                End If
            Catch ex As Exception

            End Try
            Return RhinoMath.DefaultAngleTolerance
        End Function

        ''' <summary>
        ''' Returns 0 when the tolerance fails lib_Math's validity check or either call throws.
        ''' </summary>
        Friend Function ToleranceMillimetersResolution() As Integer
            Try
                If lib_Math.DoubleIsValid(ToleranceMillimeters) Then Return lib_Math.DoubleResolution(ToleranceMillimeters)
            Catch ex As Exception

            End Try
            Return 0
        End Function

        Friend Function AngleToleranceDegreesResolution() As Integer
            Try
                If lib_Math.DoubleIsValid(AngleToleranceDegrees) Then Return lib_Math.DoubleResolution(AngleToleranceDegrees)
            Catch ex As Exception

            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Compares the id with each command this plug-in registered. A missing plug-in throws
        ''' inside the Try and gives False.
        ''' </summary>
        Friend Function IsMyCommand(ivCommandId As Guid) As Boolean
            Try
                Dim l As List(Of Command) = _PlugIn.GetCommands.ToList
                For i As Integer = 0 To l.Count - 1
                    If l(i).Id = ivCommandId Then Return True
                Next
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' True when any id on Rhino's running command stack belongs to this plug-in, or when a
        ''' form of one of three listed types is open. An open window of these types counts as busy
        ''' even when no command is running.
        ''' </summary>
        Friend Function InCommand() As Boolean
            Try
                If Command.InCommand Then
                    Dim command_ids As Guid() = Command.GetCommandStack
                    Dim l As List(Of Command) = _PlugIn.GetCommands.ToList
                    For i As Integer = 0 To l.Count - 1
                        For o As Integer = 0 To command_ids.Length - 1
                            If l(i).Id = command_ids(o) Then Return True
                        Next
                    Next
                End If

                ' One open form of a listed type is enough; each loop returns on its first match.
                For Each window In Application.OpenForms.OfType(Of wf_OptimizeStock_Worker)
                    Return True
                Next
                For Each window In Application.OpenForms.OfType(Of wf_SurfaceFromBottom_Preview)
                    Return True
                Next
                For Each window In Application.OpenForms.OfType(Of wf_WrapConeTop_Preview)
                    Return True
                Next
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Exact, case-sensitive match on English command names; any other name, including Nothing,
        ''' gives False.
        ''' </summary>
        Friend Function IsTransparent(ivCommandEnglishName As String) As Boolean
            Try
                Select Case ivCommandEnglishName
                    Case "Zoom" : Return True
                    Case "Pan" : Return True
                    Case "RotateView" : Return True
                    Case "SetView" : Return True
                    Case "SetDisplayMode" : Return True
                End Select
            Catch ex As Exception

            End Try
            Return False
        End Function

        Friend Function RhinoWindow() As lib_Forms.IntPrtToIWin32Window
            Return New lib_Forms.IntPrtToIWin32Window(RhinoApp.MainWindowHandle)
        End Function

#Region "Telemetry"

        ''' <summary>
        ''' WithEvents lets the Handles clause on the Elapsed handler follow whatever timer is
        ''' assigned here, including the replacement created inside that handler.
        ''' </summary>
        Private WithEvents _BackgroundTimer As System.Timers.Timer

        ''' <summary>
        ''' Appends one line to a monthly file in AppInfo's AppData folder, creating the folder if
        ''' needed. Each line holds a bracketed UTC time with milliseconds, a tab, the calling
        ''' member's name supplied by CallerMemberName, a tab and the description. Failures are
        ''' swallowed, so logging never throws to the caller.
        ''' </summary>
        Public Sub LogEvent(Optional optDescription As String = Nothing,
                        <CallerMemberName> Optional ivMethodName As String = "")
            Try
                If Not _AppInfo.AppData.Exists Then _AppInfo.AppData.Create()
                ' The yyyyMM stamp starts the file name; UploadLogsAsync uses the same stamp to
                ' skip the month still being written.
                Dim timestamp As String = DateTime.UtcNow.ToString("yyyyMM")
                Dim file As String = System.IO.Path.Combine(
                        _AppInfo.AppData.FullName,
                        $"{timestamp}_telemetry.alog"
                    )
                Dim userTimestamp As String = "[" & DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff") & "]"
                lib_FileIO.WriteTextFile(
                    $"{userTimestamp}" & vbTab & ivMethodName & vbTab & optDescription & Environment.NewLine,
                    file, True, System.Text.Encoding.Default)

            Catch ex As Exception

            End Try
        End Sub

#End Region

#Region "Shared"

        ''' <summary>
        ''' Takes the first Organization description attribute on the plug-in assembly; if there is
        ''' none, reading .Value on Nothing throws.
        ''' </summary>
        Private Function Organization() As String
            Return _PlugIn.Assembly.GetCustomAttributes(Of PlugInDescriptionAttribute)().FirstOrDefault(Function(a) a.DescriptionType = DescriptionType.Organization).Value
        End Function

        Private Function Copyright() As String
            Return CType(Attribute.GetCustomAttribute(
                    _PlugIn.Assembly,
                    GetType(AssemblyCopyrightAttribute)
                        ), AssemblyCopyrightAttribute).Copyright
        End Function
        ''' <summary>
        ''' Parses the plug-in's version string, which must have two to four numeric parts.
        ''' </summary>
        Private Function Version() As Version
            Return New Version(_PlugIn.Version)
        End Function
        Private Function Website() As String
            Return "https://www.vendor.example"
        End Function

#End Region

#Region "Updates"

        ''' <summary>
        ''' Nothing here means Date.MinValue, so ShowAbout's first hourly check succeeds.
        ''' </summary>
        Private _LastShown As Date = Nothing

        ''' <summary>
        ''' The same period applies to the published-content refresh and to the update check.
        ''' </summary>
        Friend Const UpdateTimeSpan_Days As Integer = 15

        ''' <summary>
        ''' Stops the timer and swaps in one with a 21600000 ms (six hour) period, then runs the
        ''' three background tasks in order and starts the new timer. The new timer starts only
        ''' after all tasks finish, so ticks cannot overlap. Start sits outside the Try, so the
        ''' cycle continues even when a task throws.
        ''' </summary>
        Private Async Sub _BackgroundTimer_Elapsed(sender As Object,
                                           e As ElapsedEventArgs
                                           ) Handles _BackgroundTimer.Elapsed
            Try
                _BackgroundTimer.Stop()
                _BackgroundTimer = New Timers.Timer(21600000)

                Await UpdatePubAsync()
                Await _AppUpdates.CheckUpdates(UpdateTimeSpan_Days)
                Await UploadLogsAsync()

            Catch ex As Exception

            End Try
            _BackgroundTimer.Start()
        End Sub

        ''' <summary>
        ''' Sends each finished .alog, .llog or .wlog file in the AppData folder through
        ''' License.Command and deletes it when that call returns True. Files for the current month
        ''' are skipped, and empty finished files are deleted without being sent. Nothing happens
        ''' when the connectivity check fails.
        ''' </summary>
        Private Async Function UploadLogsAsync() As Task
            Try
                If Await lib_Remote.IsInternetAvailableAsync("1.1.1.1") Then

                    Dim logsDirectory As String = _AppInfo.AppData.FullName
                    If Directory.Exists(logsDirectory) Then
                        Dim logFiles As List(Of String) = Directory.GetFiles(logsDirectory, "*.*").
                            Where(Function(f) f.EndsWith(".alog") OrElse
                                          f.EndsWith(".llog") OrElse
                                          f.EndsWith(".wlog")).ToList
                        Dim currentLogFileName As String = Date.UtcNow.ToString("yyyyMM")
                        For Each logFile In logFiles
                            ' A file counts as current when its name begins with this month's
                            ' yyyyMM stamp, matching LogEvent's file naming.
                            Dim isCurrentLogFile As Boolean = New FileInfo(logFile).Name.StartsWith(currentLogFileName)
                            If Not isCurrentLogFile Then
                                Dim content As String = Nothing
                                content = lib_FileIO.ReadTextFile(logFile, content)
                                If String.IsNullOrWhiteSpace(content) Then
                                    If Not isCurrentLogFile Then File.Delete(logFile)
                                Else
                                    Dim cmd As New List(Of Object) From {DateTime.UtcNow.Ticks, "upload file", logFile, content}
                                    ' A file is deleted only on True; any other result leaves it
                                    ' to be tried again on the next cycle.
                                    Select Case License.Command(cmd)
                                        Case True
                                            File.Delete(logFile)
                                    End Select
                                End If
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                ' Failures go through LogEvent into the current month's file, which this method
                ' skips until the month changes.
                LogEvent(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Keeps the Pub folder under AppData in step with the server manifest. Without contacting
        ''' the server, it returns True when the saved LastCheck is less than UpdateTimeSpan_Days
        ''' old. Otherwise it downloads the manifest, removes campaign folders no longer listed,
        ''' downloads and unzips listed ones not on disk, and saves the manifest with a new
        ''' LastCheck. Returns False on a failed request or an error.
        ''' </summary>
        Friend Async Function UpdatePubAsync() As Task(Of Boolean)
            Try
                ' The await makes the method hand a pending task back to its caller before any
                ' file or network work starts.
                Await Task.Delay(10)

                Dim rootPath As String = IO.Path.Combine(MyPlugin.AppInfo.AppData.FullName, "Pub")
                If Not Directory.Exists(rootPath) Then Directory.CreateDirectory(rootPath)
                Dim manifestPath As String = IO.Path.Combine(rootPath, "manifest.xml")
                If File.Exists(manifestPath) Then
                    ' A manifest or timestamp that cannot be read is ignored, and the refresh then
                    ' goes ahead.
                    Try
                        Dim existingDoc As XDocument = XDocument.Load(manifestPath)
                        Dim manifestTimestamp As String = existingDoc.Root.Element("LastCheck")?.Value
                        If Not String.IsNullOrEmpty(manifestTimestamp) Then
                            Dim manifestCreated As DateTime = DateTime.Parse(manifestTimestamp)

                            ' With the 15-day span, a LastCheck 10 days old returns True here,
                            ' while one 15 days old goes on to download.
                            Dim doUpdate As Boolean = (DateTime.UtcNow - manifestCreated).TotalDays >= UpdateTimeSpan_Days
                            If Not doUpdate Then Return True
                        End If
                    Catch
                    End Try
                End If

                ' Requests go to action.php under the product files address from AppInfo. A
                ' trailing slash is removed first so the path has a single separator.
                Dim url As String = $"{MyPlugin.AppInfo.ProductFiles().AbsoluteUri.TrimEnd("/"c)}/action.php"
                Dim params As New Dictionary(Of String, String) From {
                    {"Action", "FILE_DOWNLOAD"},
                    {"AccessId", MyPlugin.AppInfo.Id.ToString()},
                    {"Timestamp", DateTime.UtcNow.Ticks.ToString()},
                    {"FileFolder", "/pub"},
                    {"FileName", "manifest.xml"}
                }
                Dim responseText As String = Nothing
                Dim result As lib_Remote.eDownloadResult = lib_Remote.PostRequest(url, params, 10000, responseText)
                Select Case result
                    Case lib_Remote.eDownloadResult.Success_NewContent
                        Dim xmlDoc As XDocument = XDocument.Parse(responseText)
                        Dim campaignsText As String = xmlDoc.Root.Element("Campaigns")?.Value
                        If campaignsText Is Nothing Then campaignsText = ""
                        ' Campaign names are split on commas, trimmed and lower-cased. A missing
                        ' Campaigns element gives an empty list, so the loop below removes every
                        ' folder under Pub.
                        Dim campaigns As List(Of String) = campaignsText.Split({","c}, StringSplitOptions.RemoveEmptyEntries).
                            Select(Function(c) c.Trim.ToLower).ToList

                        For Each themeDirectory In Directory.GetDirectories(rootPath)
                            Dim themeDirectoryName As String = New DirectoryInfo(themeDirectory).Name.ToLower
                            ' Folder names are lower-cased to match the lower-cased campaign list.
                            ' A failed delete is ignored and tried again on a later run.
                            If Not campaigns.Contains(themeDirectoryName) Then
                                Try
                                    Directory.Delete(themeDirectory, True)
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        Dim rootFullPath As String = IO.Path.GetFullPath(rootPath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
                        For Each campaign In campaigns
                            Dim path As String = IO.Path.GetFullPath(IO.Path.Combine(rootPath, campaign))
                            ' A campaign must resolve to a direct child of Pub: summer gives
                            ' Pub\summer and is kept, while names such as ..\x or a\b resolve
                            ' elsewhere and are logged and skipped.
                            If Not String.Equals(IO.Path.GetDirectoryName(path), rootFullPath, StringComparison.OrdinalIgnoreCase) Then
                                MyPlugin.LogEvent($"Campaign ignored: {campaign}")
                                Continue For
                            End If
                            ' Existing folders are not refreshed; a campaign is downloaded only
                            ' while its folder is missing.
                            If Not Directory.Exists(path) Then
                                params = New Dictionary(Of String, String) From {
                                    {"Action", "PUB_DOWNLOAD"},
                                    {"AccessId", MyPlugin.AppInfo.Id.ToString()},
                                    {"Timestamp", DateTime.UtcNow.Ticks.ToString()},
                                    {"Theme", campaign}
                                }
                                Dim bytes() As Byte = Nothing
                                result = lib_Remote.PostRequest(url, params, 10000, bytes)
                                If result = lib_Remote.eDownloadResult.Success_NewContent Then
                                    Dim zipPath As String = IO.Path.Combine(rootPath, campaign & ".zip")
                                    File.WriteAllBytes(zipPath, bytes)
                                    Dim directoryInfo As New DirectoryInfo(path)
                                    If Not directoryInfo.Exists Then
                                        directoryInfo.Create()
                                    End If
                                    Using zip As Compression.ZipArchive = Compression.ZipFile.OpenRead(zipPath)
                                        For Each entry As Compression.ZipArchiveEntry In zip.Entries
                                            Dim target As String = IO.Path.Combine(directoryInfo.FullName, entry.FullName)
                                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                                            ' Entries with an empty Name are folders, and only
                                            ' their directory is created; file entries overwrite
                                            ' any existing copy.
                                            If entry.Name <> "" Then Compression.ZipFileExtensions.ExtractToFile(entry, target, True)
                                        Next
                                    End Using
                                    ' The zip is removed after extraction; if extraction throws,
                                    ' the outer catch logs it and the zip remains.
                                    File.Delete(zipPath)
                                End If
                            End If
                        Next

                        ' The downloaded manifest, not the old local one, is saved with LastCheck
                        ' in the sortable s format, so the parse above can read it on the next
                        ' run.
                        Dim lastCheckElement = xmlDoc.Root.Element("LastCheck")
                        If lastCheckElement Is Nothing Then
                            xmlDoc.Root.Add(New XElement("LastCheck", DateTime.UtcNow.ToString("s")))
                        Else
                            lastCheckElement.Value = DateTime.UtcNow.ToString("s")
                        End If
                        xmlDoc.Save(manifestPath)

                        Return True

                    Case Else
                        ' Any result other than new content is logged together with the response
                        ' text, and the method returns False.
                        MyPlugin.LogEvent($"Server response: {result.ToString}: {responseText}")
                End Select

            Catch ex As Exception
                LogEvent(ex.Message)
            End Try
            Return False
        End Function

#End Region

        ''' <summary>
        ''' Error is 0, the default for a new Integer field, and DefaultProperties also sets it
        ''' explicitly.
        ''' </summary>
        Friend Enum eLoadCode As Integer
            [Error] = 0
            Success = 1
        End Enum

    End Class
End Namespace
