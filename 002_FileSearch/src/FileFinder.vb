Imports System
Imports System.Management
Imports System.IO
Imports System.Environment
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Scans every local hard drive breadth-first on a background thread. It collects candidate folders
''' for each configured application whose recorded path is empty or no longer holds the file, and
''' raises SearchComplete with that list.
''' </summary>
Public Class FileFinder
    <DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")>
    Private Shared Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal lpszPath As System.Text.StringBuilder) As Integer
    End Function

    Friend Const WindowsFolderId As Integer = 36
    Friend Const RecycleBinFolderId As Integer = 10
    Friend Configuration As Config
    Friend StopRequested As Boolean
    Friend CurrentLocation As String
    Friend SearchThread As Thread
    Friend OemCatalog As OEMData

    Public Event SearchComplete(ByRef apps As ArrayList)
    Public Event SearchUpdate(ByVal location As String)

    Public Sub New(ByVal config As Config, ByVal oem As OEMData)
        Configuration = config
        OemCatalog = oem
    End Sub

    Public Property Location() As String
        Get
            Return CurrentLocation
        End Get
        Set(ByVal Value As String)
            ' Setting this raises SearchUpdate on whichever thread sets it, which during a search
            ' is the search thread.
            CurrentLocation = Value
            RaiseEvent SearchUpdate(CurrentLocation)
        End Set
    End Property
    ''' <summary>
    ''' This is also true before any search has started, because StopRequested starts out False.
    ''' </summary>
    Public ReadOnly Property Searching() As Boolean
        Get
            Return Not StopRequested
        End Get
    End Property
    Private Sub Search()
        Dim pathDir As String
        Dim searchQueue As New Queue
        Dim pointerToDir As String
        Dim apps As ArrayList
        Dim exemptDirectories As New ArrayList

        Try

            exemptDirectories = GetExemptionList()
            Dim allSearchedFor As Boolean
            Dim searchDrive As System.Management.ManagementObject
            Dim driveClass As New ManagementClass("Win32_LogicalDisk")
            For Each searchDrive In driveClass.GetInstances()
                'only search local drives (type 3)
                If searchDrive.GetPropertyValue("DriveType").ToString = "3" Then
                    'get the name of the drive
                    pathDir = searchDrive.GetPropertyValue("deviceid")
                    ' A device id such as "C:" becomes "C:\", so an application name can be
                    ' appended directly.
                    If Not pathDir.EndsWith("\"c) Then pathDir &= "\"c
                    ' The drive's own Temp folder, in the form Directory.GetDirectories returns.
                    exemptDirectories.Add(System.IO.Path.Combine(pathDir, "Temp"))
                    Trace.WriteLine("Enqueueing local hard drive: " & pathDir)
                    'enqueue the drive path for future searching
                    searchQueue.Enqueue(pathDir)
                End If
            Next

            apps = New ArrayList
            ' Adds one PathlessApp per configured application lacking a valid path. Calling it
            ' also clears Path on those configuration entries.
            GetConfigData(apps, allSearchedFor)

            Trace.WriteLine("Starting search at: " + Now.ToString)
            'search starting at root of each local hard drive
            While Not StopRequested And searchQueue.Count > 0

                'will be using directory stored in pathDir variable, so it needs to be initialized before use if this line is removed
                pointerToDir = searchQueue.Dequeue

                'display what is being searched to program UI
                Location = "Searching " + pointerToDir
                Trace.WriteLine("Searching " + pointerToDir)

                Dim thisApp As PathlessApp
                ' Every dequeued directory is checked against every pathless application, so the
                ' cost grows as directories times applications.
                For Each thisApp In apps
                    pathDir = pointerToDir
                    If Not pathDir.EndsWith("\"c) Then
                        pathDir = pathDir & "\"c
                    End If
                    ' An empty Exclude means no exclusion. Otherwise a directory whose path
                    ' contains that text (case-sensitive) is skipped for this application only,
                    ' and its subdirectories are still queued.
                    If thisApp.Exclude = String.Empty Or (Not pathDir.Contains(thisApp.Exclude)) Then
                        Try
                            ' Errors are caught per application, so one bad path does not stop the
                            ' check for the others.
                            If File.Exists(pathDir + thisApp.Name) Then
                                thisApp.PotentialPaths.Add(pathDir)
                                Trace.WriteLine("...found a path for " + thisApp.Name + " in " + pointerToDir)
                            End If
                        Catch ex As Exception
                            Trace.Write(ex)
                        End Try
                    End If
                Next

                ' This folder is still checked for application files above, but it is neither
                ' scanned for guides nor descended into.
                If Not pointerToDir.Contains("System Volume Information") Then
                    If Not OemCatalog Is Nothing Then
                        Try
                            Dim dirinfo As New DirectoryInfo(pointerToDir)
                            ' Every file name in every scanned directory is offered to the
                            ' catalog. A later match overwrites the stored path for the same model
                            ' row.
                            For Each file As FileInfo In dirinfo.GetFiles
                                OemCatalog.MatchTSGuide(file.Name, dirinfo.FullName)
                            Next
                        Catch ex As Exception
                            Trace.Write(ex)
                        End Try
                    End If
                    Dim dirs As String()
                    dirs = Nothing
                    'check all sub directories of the pointerToDir value
                    Try
                        ' If listing fails, dirs stays Nothing and only this branch is pruned; the
                        ' search goes on with the queue.
                        dirs = Directory.GetDirectories(pointerToDir)
                    Catch ex As Exception
                        Trace.Write(ex)
                    End Try

                    If Not dirs Is Nothing Then
                        ' Exemption entries are compared to the full subdirectory path as whole
                        ' strings, case-sensitive. An exempt directory is never queued, so its
                        ' whole subtree is skipped.
                        For Each sDir As String In dirs
                            'check that this directory is not in the exemption list
                            If Not exemptDirectories.Contains(sDir) Then
                                'checking the rest of the subdirectories
                                searchQueue.Enqueue(sDir)
                            End If
                        Next
                    End If
                End If

            End While

            ' Try to clear this to resolve memory leak issue...
            searchQueue.Clear()


            ' When several paths were found, only those containing Hint are kept; for example,
            ' "C:\A\" and "D:\Tools\A\" with hint "Tools" leave only the second. If none match,
            ' all are kept unless HintRequired, which empties the list.
            For Each thisApp As PathlessApp In apps
                If thisApp.Hint <> "" Then
                    Dim newPotPathList As New ArrayList
                    For Each p As String In thisApp.PotentialPaths
                        If p.Contains(thisApp.Hint) Then newPotPathList.Add(p)
                    Next
                    If newPotPathList.Count > 0 Then
                        If thisApp.PotentialPaths.Count > 1 Then thisApp.PotentialPaths = newPotPathList
                    ElseIf thisApp.HintRequired Then
                        thisApp.PotentialPaths.Clear()
                    End If
                End If
            Next

            Trace.WriteLine("Ending search at: " + Now.ToString)

            ' This runs after hint filtering, so it sees only the paths that survived it.
            GetDriverStatus(apps)

            ' A shortcut keeps only its first found path: drives in WMI order, then breadth-first
            ' order.
            RemoveDupLNKs(apps)

            ' A stopped search discards its results without raising the event.
            If Not Me.StopRequested Then RaiseEvent SearchComplete(apps)

        Catch threxcept As ThreadAbortException
            Trace.WriteLine("RECEIVED THREAD ABORT EXCEPTION!")
            ' Without ResetAbort the abort would be raised again at the end of this catch.
            Thread.ResetAbort()
        Catch exception As Exception
            Trace.Write(exception)
        End Try
    End Sub

    ''' <summary>
    ''' If saint.exe has any candidate path, every md_ml.exe entry loses its paths. Names are
    ''' compared in lower case.
    ''' </summary>
    Private Sub GetDriverStatus(ByRef Apps As ArrayList)
        Try
            Dim saintFound As Boolean = False
            For Each thisApp As PathlessApp In Apps
                Try
                    If thisApp.Name.ToLower = "saint.exe" And thisApp.PotentialPaths.Count > 0 Then
                        saintFound = True
                        Exit For
                    End If
                Catch ex As Exception
                    Trace.Write(ex)
                End Try
            Next
            If saintFound Then  'if saint.exe was found, don't use md_ml.exe
                For Each thisApp As PathlessApp In Apps
                    Try
                        If thisApp.Name.ToLower = "md_ml.exe" Then thisApp.PotentialPaths.Clear()
                    Catch ex As Exception
                        Trace.Write(ex)
                    End Try
                Next
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Private Sub RemoveDupLNKs(ByRef Apps As ArrayList)
        Dim thisApp As PathlessApp
        Try
            For Each thisApp In Apps
                If thisApp.Name.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) And thisApp.PotentialPaths.Count > 1 Then
                    ' Keeps index 0 only; three paths remove two.
                    thisApp.PotentialPaths.RemoveRange(1, thisApp.PotentialPaths.Count - 1)
                End If
            Next
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Any running search is stopped first. Passing Nothing makes GetConfigData only report, but it
    ''' still clears Path on missing entries. Search's later call therefore sees those entries as
    ''' having no recorded path.
    ''' </summary>
    Public Sub BeginSearch()
        Dim err As String
        Try
            If Not StopRequested Then StopSearching()
            Dim allSearchedFor As Boolean = False
            err = GetConfigData(Nothing, allSearchedFor)
            ' The message is empty only when every application exists at its recorded path, and
            ' then no search starts.
            If Not err.Equals(String.Empty) Then
                'search here
                If Not allSearchedFor Then
                    DoSearch()
                    RaiseEvent SearchUpdate(CurrentLocation)
                Else
                    If Not OemCatalog Is Nothing Then
                        DoSearch()
                        RaiseEvent SearchUpdate(CurrentLocation)
                    Else
                        'no csv data loaded
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Private Sub DoSearch()
        Try

            SearchThread = Nothing
            ' The flag must be reset before the thread starts, or a prior StopSearching would end
            ' the new loop at once.
            StopRequested = False
            SearchThread = New System.Threading.Thread(AddressOf Search)

            SearchThread.Name = "SP Search Thread"
            SearchThread.Start()  'runs search sub in separate thread

        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub
    Public Sub StopSearching()
        Try
            Dim timedOut As Boolean = False
            Dim count As Integer = 0
            Trace.WriteLine("Stopping search thread")
            StopRequested = True     'stop the search thread
            If Not SearchThread Is Nothing Then
                ' Waits at most 101 polls of 10 ms, about one second, then aborts the thread, so
                ' that it cannot run on once a new search resets the flag.
                While SearchThread.IsAlive  'make sure it is dead before continuing
                    Thread.Sleep(10)
                    count += 1
                    If count > 100 Then
                        timedOut = True
                        Exit While
                    End If
                End While
            End If
            If timedOut Then
                SearchThread.Abort()
                Trace.WriteLine("Thread Aborted in Stop()")
            End If
            SearchThread = Nothing
        Catch ex As Exception
            Trace.Write(ex)
        End Try
    End Sub

    'this function builds a list of exempt directory prefixes.
    'If the current directory begins with any one from the
    'list, it will not be searched
    Private Function GetExemptionList() As ArrayList
        Dim exemptDirectories As ArrayList = Nothing
        Try

            exemptDirectories = New ArrayList
            exemptDirectories.AddRange(GetNormalizedPathList(GetFolderPath(System.Environment.SpecialFolder.InternetCache)))
            exemptDirectories.AddRange(GetNormalizedPathList(GetFolderPath(System.Environment.SpecialFolder.Cookies)))
            exemptDirectories.AddRange(GetNormalizedPathList(GetFolderPath(System.Environment.SpecialFolder.History)))
            exemptDirectories.AddRange(GetNormalizedPathList(GetFolderPath(System.Environment.SpecialFolder.Favorites)))
            exemptDirectories.AddRange(GetNormalizedPathList(System.Environment.SystemDirectory))
            exemptDirectories.AddRange(GetNormalizedPathList(System.IO.Path.GetTempPath))
            ' SHGetFolderPath needs a buffer of at least MAX_PATH (260) characters.
            Dim folderPath As New System.Text.StringBuilder(300)
            ' A zero return means success; on failure that folder simply is not exempted.
            If SHGetFolderPath(IntPtr.Zero, WindowsFolderId, IntPtr.Zero, 0, folderPath) = 0 Then
                exemptDirectories.AddRange(GetNormalizedPathList(folderPath.ToString))
            End If
            If SHGetFolderPath(IntPtr.Zero, RecycleBinFolderId, IntPtr.Zero, 0, folderPath) = 0 Then
                exemptDirectories.AddRange(GetNormalizedPathList(folderPath.ToString))
            End If
            exemptDirectories.Add("\Temp")

        Catch ex As Exception
            Trace.Write(ex)
        End Try
        ' An exception leaves the list with whatever was added before it.
        Return exemptDirectories
    End Function


    'Returns an arraylist containing all variations of the path that may
    'be returned due to multiple users sharing the same computer
    Private Function GetNormalizedPathList(ByVal root As String) As ArrayList
        Dim pathsFound As New ArrayList
        Dim currentWinUser As String = Environment.UserName
        Try
            ' Only one trailing backslash is removed, matching the form Directory.GetDirectories
            ' returns.
            If root.EndsWith("\"c) Then root = root.Remove(root.LastIndexOf("\"c), 1)
            'adding the path from the search manager (current user's directory)
            pathsFound.Add(root)
            If root.Contains(currentWinUser) Then
                'checking to see if the call back path is for the current user
                'if so, then we will find and add the call back path for everyone
                Dim root2 As String = root.Substring(0, root.IndexOf(currentWinUser))
                Dim tail As String = root.Substring(root.IndexOf(currentWinUser) + currentWinUser.Length)
                'ok, remove any user names from the beginning of the root string
                'grab all of the sub directiories matching the root minus the user name
                Dim directories() As String = Directory.GetDirectories(root2)
                Dim newPath As String
                'now search the directory for the string tail extending from the user name found in the call back
                'this includes the All Users, Default User and any other user that has previously logged on to the machine
                For Each dir As String In directories
                    newPath = dir + tail
                    'for each path found, make sure that directory actually exists on the file system
                    'if it does add it to the paths list
                    If Directory.Exists(newPath) Then
                        pathsFound.Add(newPath)
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.Write(ex)
        End Try
        Return pathsFound
    End Function
    ''' <summary>
    ''' Returns one line per application lacking a valid path, or an empty string when all are
    ''' found.
    ''' </summary>
    Private Function GetConfigData(ByRef Apps As ArrayList, ByRef allSearchedFor As Boolean) As String
        Dim tempStr As String = ""
        Try
            allSearchedFor = True
            For g As Integer = 0 To Configuration.Count - 1
                For a As Integer = 0 To Configuration(g).Count - 1
                    Dim App As String = Configuration(g)(a).Application
                    Dim DisplayName As String = Configuration(g)(a).Tooltip & " (" & App & ")"
                    Dim App_ReportedPath As String = Configuration(g)(a).Path
                    Dim App_Exclude As String = Configuration(g)(a).ExcludeFromPath
                    Dim App_Hint As String = Configuration(g)(a).Hint
                    Dim App_HintRequired As Boolean = Configuration(g)(a).HintRequired
                    If App_ReportedPath = "" Or Not File.Exists(App_ReportedPath & "\" & App) Then
                        ' A stale recorded path resets SearchedFor; an entry with no path keeps
                        ' its flag.
                        If Not App_ReportedPath = "" Then Configuration(g)(a).SearchedFor = False
                        If Not Configuration(g)(a).SearchedFor Then
                            allSearchedFor = False
                        End If

                        If App_ReportedPath Is Nothing Then App_ReportedPath = ""
                        If Not App_ReportedPath = "" Then
                            tempStr = tempStr & DisplayName & " was not found at path " & App_ReportedPath & vbCrLf

                        Else
                            tempStr = tempStr & "The location of " & DisplayName & " is not known." & vbCrLf
                        End If
                        ' Path is cleared even when Apps is Nothing.
                        Configuration(g)(a).Path = Nothing
                        If Not Apps Is Nothing Then
                            Dim Pathless As New PathlessApp(App, App_Hint, App_HintRequired, App_Exclude, g, a)
                            Apps.Add(Pathless)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            Trace.Write(ex)
        End Try
        Return tempStr
    End Function
End Class

Public Class PathlessApp
    Friend AppName As String
    Friend HintText As String
    Friend HintRequiredFlag As Boolean
    Friend ExcludeText As String
    Friend GroupPosition As Integer
    Friend AppPosition As Integer
    Friend PotentialPathList As ArrayList
    ''' <summary>
    ''' name, hint and excl must not be Nothing, or Clone throws and the caller's catch stops the
    ''' scan of remaining entries.
    ''' </summary>
    Public Sub New(ByRef name As String, ByRef hint As String, ByVal hintRequired As Boolean, ByRef excl As String, ByVal group As Integer, ByVal app As Integer)
        AppName = CStr(name.Clone)
        HintText = CStr(hint.Clone)
        HintRequiredFlag = hintRequired
        ExcludeText = CStr(excl.Clone)
        GroupPosition = group
        AppPosition = app
        PotentialPathList = New ArrayList
    End Sub
    ReadOnly Property Name() As String
        Get
            Return AppName
        End Get
    End Property
    Property Hint() As String
        Get
            Return HintText
        End Get
        Set(ByVal Value As String)
            HintText = Value  'Strings are passed by reference.  Make a copy outside of this class before passing by reference.
        End Set
    End Property
    ReadOnly Property HintRequired() As Boolean
        Get
            Return HintRequiredFlag
        End Get
    End Property
    ReadOnly Property Exclude() As String
        Get
            Return ExcludeText
        End Get
    End Property
    ReadOnly Property GroupIndex() As Integer
        Get
            Return GroupPosition
        End Get
    End Property
    ReadOnly Property AppIndex() As Integer
        Get
            Return AppPosition
        End Get
    End Property
    ''' <summary>
    ''' Search replaces the list through this setter when applying hint filtering.
    ''' </summary>
    Property PotentialPaths() As ArrayList
        Get
            Return PotentialPathList
        End Get
        Set(ByVal Value As ArrayList)
            PotentialPathList = Value
        End Set
    End Property
End Class
