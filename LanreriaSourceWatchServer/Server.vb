' Server brings a local working folder up to date from a SourceSafe project, records what changed,
' and runs a configured build command. All settings come from appSettings: the SourceSafe INI,
' project, credentials, WorkingFolder and the build command. Each public SourceSafe method opens
' the database and then walks the project tree recursively, one private walker per task, with file
' names joined onto a growing folder path. GetLatestVersionAndBuild is the full cycle: it reserves
' a build number, gets, stamps and labels the files, and then calls Build. Progress text is
' reported throughout by the Working event.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices
Imports Lanreria.SourceWatch.Shared
Imports SourceSafeTypeLib

Public Class Server
    ''' <summary>
    ''' RaiseEvent calls handlers synchronously, so a slow handler slows the SourceSafe walk.
    ''' </summary>
    Public Event Working(ByVal sender As Object, ByVal e As ServerWorkingEventArgs)

    ''' <summary>
    ''' Set only by GetLatestVersionAndBuild, once the new number is reserved; it stays Nothing
    ''' until that runs.
    ''' </summary>
    Private _latestBuild As LatestBuild

    Public Property LatestBuild() As LatestBuild
        Get
            Return Me._latestBuild
        End Get
        Set(ByVal Value As LatestBuild)
            Me._latestBuild = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs BuildCommand with BuildCommandArguments in WorkingFolder. Success means exit code 0,
    ''' and standard output is returned either way. Standard error isn't redirected, so it is absent
    ''' from the result.
    ''' </summary>
    Public Function Build() As BuildResult
        Dim process As New Process
        With process
            .StartInfo.CreateNoWindow = True
            .StartInfo.RedirectStandardOutput = True
            .StartInfo.UseShellExecute = False
            .StartInfo.Arguments = System.Configuration.ConfigurationSettings.AppSettings.Get("BuildCommandArguments")
            .StartInfo.WorkingDirectory = System.Configuration.ConfigurationSettings.AppSettings.Get("WorkingFolder")
            .StartInfo.FileName = System.Configuration.ConfigurationSettings.AppSettings.Get("BuildCommand")
        End With

        Try
            ' A start failure, such as a command that can't be found, is wrapped in an
            ' ApplicationException that keeps the original as its inner exception.
            process.Start()
        Catch e As Exception
            Throw New ApplicationException("Error while building.", e)
        End Try

        Try
            ' The output is read before the wait: a build that writes more than the pipe holds
            ' would otherwise block, and the wait with it.
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            If process.ExitCode = 0 Then
                Return New BuildResult(True, output)
            Else
                Return New BuildResult(False, output)
            End If
        Finally
            ' In Finally, so the process handle is released even when reading the output throws.
            process.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any file in the project differs from its local copy. It stops at the first
    ''' difference, so no files are fetched.
    ''' </summary>
    Public Function GetLatestVersionNeeded() As Boolean
        Dim iniFile As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeINI")
        Dim project As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeProject")
        Dim username As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeUsername")
        Dim password As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafePassword")
        ' The working folder is joined to item names with no separator, so it must end in a
        ' backslash: "C:\Work\" and "Form1.vb" give "C:\Work\Form1.vb".
        Dim path As String = System.Configuration.ConfigurationSettings.AppSettings.Get("WorkingFolder")

        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionNeeded entered..."))

        Dim db As New VSSDatabaseClass()
        db.Open(iniFile, username, password)

        Dim changes As New ArrayList

        Dim item As VSSItem
        ' Only the project's direct children are looped over here; ItemsChanged recurses into the
        ' subfolders.
        For Each item In db.VSSItem(project, False).Items(False)
            If ItemsChanged(item, path, changes) Then
                RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionNeeded finished, returned True."))
                Return True
            End If
        Next

        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionNeeded finished, returned False."))
        Return False
    End Function

    ''' <summary>
    ''' Gets every file in the project, not only the changed ones, and returns a record for each one
    ''' that was modified or new.
    ''' </summary>
    Public Function GetLatestVersion() As SourceSafeItemChange()
        Dim iniFile As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeINI")
        Dim project As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeProject")
        Dim username As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeUsername")
        Dim password As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafePassword")
        Dim path As String = System.Configuration.ConfigurationSettings.AppSettings.Get("WorkingFolder")

        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersion entered."))

        Dim db As New VSSDatabaseClass()
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Opening database..."))
        db.Open(iniFile, username, password)

        RaiseEvent Working(Me, New ServerWorkingEventArgs("Entering loop..."))
        Dim changes As New ArrayList
        Dim item As VSSItem
        For Each item In db.VSSItem(project, False).Items(False)
            GetItems(item, path, changes)
        Next
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Loop finished."))

        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersion finished."))
        ' ToArray(Type) yields a typed array, but its declared return is Array, so Option Strict
        ' requires the CType.
        Return CType(changes.ToArray(GetType(SourceSafeItemChange)), SourceSafeItemChange())
    End Function

    ''' <summary>
    ''' The order matters. The database is opened before a number is reserved, so a failed Open uses
    ''' up no number. The number is reserved before the walk because the walk writes it into
    ''' AssemblyInfo.vb and labels with it. The build runs only after every file is fetched.
    ''' </summary>
    Public Function GetLatestVersionAndBuild() As BuildInfo
        Dim iniFile As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeINI")
        Dim project As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeProject")
        Dim username As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafeUsername")
        Dim password As String = System.Configuration.ConfigurationSettings.AppSettings.Get("SourceSafePassword")
        Dim path As String = System.Configuration.ConfigurationSettings.AppSettings.Get("WorkingFolder")

        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionAndBuild entered."))

        Dim db As New VSSDatabaseClass()
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Opening database..."))
        db.Open(iniFile, username, password)

        RaiseEvent Working(Me, New ServerWorkingEventArgs("Getting new buildnumber..."))
        ' This writes LatestBuild.xml at once, so the number stays used even if the walk or the
        ' build fails afterwards.
        Dim newBuild As LatestBuild = LatestBuildEngine.GetNewBuild()
        RaiseEvent Working(Me, New ServerWorkingEventArgs("New buildnumber " & newBuild.ToString))

        RaiseEvent Working(Me, New ServerWorkingEventArgs("Entering loop..."))
        Dim changes As New ArrayList
        Dim item As VSSItem
        For Each item In db.VSSItem(project, False).Items(False)
            GetItemsForBuild(item, path, changes, newBuild)
        Next
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Loop finished."))

        RaiseEvent Working(Me, New ServerWorkingEventArgs("Latest version fetched, and updating build numbers finished."))

        Me.LatestBuild = newBuild

        RaiseEvent Working(Me, New ServerWorkingEventArgs("Startin build..."))
        Dim result As BuildResult = Build()
        RaiseEvent Working(Me, New ServerWorkingEventArgs("Build finished build..."))

        RaiseEvent Working(Me, New ServerWorkingEventArgs("GetLatestVersionAndBuild finished."))
        Dim buildInfo As New BuildInfo
        buildInfo.BuildResult = result
        ' The changes come from the walk, not from the build, so they are reported even when the
        ' build fails.
        buildInfo.ItemChanges = CType(changes.ToArray(GetType(SourceSafeItemChange)), SourceSafeItemChange())
        Return buildInfo
    End Function

    ''' <summary>
    ''' Type 1 is a file and any other type is walked as a folder. Any COMException from IsDifferent
    ''' counts as a change. A folder with no changed files runs off the end of the function and
    ''' returns False, the Boolean default.
    ''' </summary>
    Private Function ItemsChanged(ByVal item As VSSItem, ByVal path As String, ByVal changes As ArrayList) As Boolean
        If item.Type = 1 Then 'File
            Try
                If item.IsDifferent(path & item.Name) Then
                    Return True
                End If
            Catch e As COMException
                Return True
            Catch e As Exception
                Throw New ApplicationException("Error while checking IsDifferent.", e)
            End Try

            Return False
        Else 'Directory
            Dim subItem As VSSItem
            For Each subItem In item.Items(False)
                ' The subfolder name extends the path: "C:\Work\" with folder "Forms" gives
                ' "C:\Work\Forms\".
                If ItemsChanged(subItem, path & item.Name & "\", changes) Then
                    Return True
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Same walk as ItemsChanged, but it visits every item, records modified files and treats a
    ''' COMException as a new file.
    ''' </summary>
    Private Sub GetItems(ByVal item As VSSItem, ByVal path As String, ByVal changes As ArrayList)
        If item.Type = 1 Then 'File
            Try
                If item.IsDifferent(path & item.Name) Then
                    RaiseEvent Working(Me, New ServerWorkingEventArgs("Found difference: " & item.Name))
                    Dim change As New SourceSafeItemChange(item.Name, path, SourceSafeItemChange.SourceSafeItemChangeReason.Modified, "")
                    changes.Add(change)
                End If
            Catch e As COMException
                RaiseEvent Working(Me, New ServerWorkingEventArgs("Found new item: " & item.Name))
                ' Pauses only when a debugger is attached and has no effect otherwise.
                If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
                Dim change As New SourceSafeItemChange(item.Name, path, SourceSafeItemChange.SourceSafeItemChangeReason.Added, "")
                changes.Add(change)
            Catch e As Exception
                Throw New ApplicationException("Error while checking IsDifferent.", e)
            End Try

            ' Get runs for every file, changed or not, so the working folder ends up matching the
            ' project.
            item.Get(path & item.Name, 0)
        Else ' Directory
            Dim subItem As VSSItem
            For Each subItem In item.Items(False)
                GetItems(subItem, path & item.Name & "\", changes)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Like GetItems, except that a new file's record also gets a version comment. Every file
    ''' except an AssemblyInfo.vb that it checks out is labelled "Build N" with the build time.
    ''' </summary>
    Private Sub GetItemsForBuild(ByVal item As VSSItem, ByVal path As String, ByVal changes As ArrayList, ByVal currentBuild As LatestBuild)
        If item.Type = 1 Then 'File
            Try
                If item.IsDifferent(path & item.Name) Then
                    RaiseEvent Working(Me, New ServerWorkingEventArgs("Found difference: " & item.Name))
                    Dim change As New SourceSafeItemChange(item.Name, path, SourceSafeItemChange.SourceSafeItemChangeReason.Modified, "")
                    changes.Add(change)
                End If
            Catch e As COMException
                RaiseEvent Working(Me, New ServerWorkingEventArgs("Found new item: " & item.Name))

                Dim firstVersion As VSSVersion = Nothing
                Dim itemVersion As VSSVersion
                ' Keeps the first version the enumeration yields and uses its comment as the
                ' description of the added file.
                For Each itemVersion In item.Versions(0)
                    If firstVersion Is Nothing Then
                        firstVersion = itemVersion
                    End If
                Next

                Dim change As New SourceSafeItemChange(item.Name, path, SourceSafeItemChange.SourceSafeItemChangeReason.Added, firstVersion.Comment)
                changes.Add(change)
            Catch e As Exception
                Throw New ApplicationException("Error while checking IsDifferent.", e)
            End Try

            ' The name is compared case-insensitively, so any AssemblyInfo.vb at any depth gets
            ' the build number.
            If LCase(item.Name) = "assemblyinfo.vb" Then
                If item.IsCheckedOut = 0 Then 'Not CheckedOut
                    ' The check-out also writes the file to the local path, which is the copy the
                    ' next lines read and rewrite.
                    item.Checkout("Checked out by SourceWatch for updating build number.", path & item.Name, 0)

                    Dim sr As New StreamReader(path & item.Name)
                    Dim content As String = sr.ReadToEnd()
                    sr.Close()

                    Dim i As Integer
                    Dim s As Integer
                    Dim e As Integer

                    If content.IndexOf("<Assembly: AssemblyVersion") > 0 Then
                        s = content.IndexOf(vbLf, content.IndexOf("<Assembly: AssemblyVersion"))

                        For i = s To 0 Step -1
                            If content.Substring(i, 1) = "." Then
                                s = i
                                e = content.IndexOf("""", s)
                                content = content.Remove(s + 1, e - s - 1)
                                content = content.Insert(s + 1, currentBuild.Number.ToString())

                                Dim sw As New StreamWriter(path & item.Name)
                                sw.Write(content)
                                sw.Close()

                                ' Checking in the rewritten file before labelling it puts the new
                                ' build number in the labelled version.
                                item.Checkin("Checked in by SourceWatch for updating build number.", path & item.Name, 0)
                                item.Label("Build " & currentBuild.Number.ToString(), "Labeled by SourceWatch. Build time " & CType(currentBuild.Date, String))
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' An AssemblyInfo.vb that is already checked out is left unchanged; it is only
                    ' labelled and fetched like any other file.
                    item.Label("Build " & currentBuild.Number.ToString(), "Labeled by SourceWatch. Build time " & CStr(currentBuild.Date))
                    item.Get(path & item.Name, 0)
                End If
            Else
                item.Label("Build " & currentBuild.Number.ToString(), "Labeled by SourceWatch. Build time " & CStr(currentBuild.Date))
                item.Get(path & item.Name, 0)
            End If
        Else ' Directory
            Dim subItem As VSSItem
            For Each subItem In item.Items(False)
                GetItemsForBuild(subItem, path & item.Name & "\", changes, currentBuild)
            Next
        End If
    End Sub
End Class
