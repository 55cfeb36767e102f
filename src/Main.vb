Imports System.Windows.Forms

''' <summary>
''' Runs the whole update from the command line: checks the process ID, waits for that process to
''' end, moves files and then folders into place, and finally restarts the application.
''' </summary>
Module Main


    Sub main()
        InstallUpdate()
    End Sub

    Private Sub RestartUpdatedApplication(ByVal UpdateAppPath As String, ByVal Args As String)
        Try
            Process.Start(UpdateAppPath, Args)
        Catch ex As Exception
            MsgBox("An error occured while trying to launch the application!", MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Positional arguments: 0 is the process ID to wait for, 1 is the executable to restart, 2 is
    ''' the argument string passed to it, 3 is the file list and 4 is the folder list. Missing
    ''' trailing arguments leave their empty defaults.
    ''' </summary>
    Private Sub InstallUpdate()

        'Example:
        'update.exe 1234 "installpath.exe" "InstallFilePath;InstallFolderPath" "InstallTo;FolderTo"
        '(dest path's are combined with install path)

        'get arguments
        Dim commandArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

        'for debugging
        Dim ii As Integer
        For ii = 0 To commandArgs.Count - 1
            Debug.WriteLine("'" & commandArgs.Item(ii) & "'")
        Next

        'pass args To variables
        Dim RawRestartArgs As String
        Dim RawRestartApp As String
        Dim RawFiles As String
        Dim RawFolders As String
        Dim AppID As Integer

        'set defaults for safety
        AppID = -1
        ' -1 marks "no usable ID". If the first argument is absent or not numeric, nothing is
        ' moved or restarted and only a message is shown.
        RawRestartApp = ""
        RawRestartArgs = ""
        RawFiles = ""
        RawFolders = ""

        'assign command line args
        If commandArgs.Count >= 1 Then
            If IsNumeric(commandArgs.Item(0)) Then
                AppID = CInt(commandArgs.Item(0))
            End If
        End If
        If commandArgs.Count >= 2 Then
            RawRestartApp = commandArgs.Item(1)
        End If
        If commandArgs.Count >= 3 Then
            RawRestartArgs = commandArgs.Item(2)
        End If
        If commandArgs.Count >= 4 Then
            RawFiles = commandArgs.Item(3)
        End If
        If commandArgs.Count >= 5 Then
            RawFolders = commandArgs.Item(4)
        End If


        'continue...
        If AppID <> -1 Then
            ' A False result means the process was still running after the timeout, so the sub
            ' returns before any file is moved.
            If WaitUntillProcessKilled(AppID) = True Then
                'do nothing
            Else
                MsgBox("Process didn't terminate within the timeout period!", MsgBoxStyle.Exclamation, "Update")
                Exit Sub
            End If

            'sleep a little extra sure
            Dim StartTime As Date = Now()
            ' Busy-waits about 500 ms, pumping messages, so the closed process has time to release
            ' its files before they are overwritten.
            While (Now() - StartTime).TotalMilliseconds < 500
                Application.DoEvents()
            End While

            ' Files are moved before folders. Each list is handled by its own call, so a failure
            ' while moving files does not stop the folder pass.
            ParseItems(RawFiles, 1)
            ParseItems(RawFolders, 2)

            ' The restart only happens when a path was given and that file exists after the moves.
            ' Otherwise the sub ends without starting anything.
            If RawRestartApp <> "" Then
                If My.Computer.FileSystem.FileExists(RawRestartApp) Then
                    RestartUpdatedApplication(RawRestartApp, RawRestartArgs)
                Else
                    MsgBox("Application path not found!" & vbCrLf & """" & RawRestartApp & """", MsgBoxStyle.Exclamation, "Error")
                    'File not found (files should be set up outside the updater)
                End If


            End If


        Else
            MsgBox("No processID found!")
        End If


    End Sub

    ''' <summary>
    ''' Returns True when the process has exited or could not be found. Returns False only when it
    ''' is still alive after roughly 10 seconds of polling.
    ''' </summary>
    Private Function WaitUntillProcessKilled(ByVal ProcessId As Integer) As Boolean

        'get a process object
        Dim tmpProcess As Process = Nothing
        ' GetProcessById throws when no process has that ID. tmpProcess then stays Nothing and the
        ' wait is skipped.
        Try
            'returns an object that points to the process
            '(we don't care if it throws an error,
            'if it errors the process isn't found anyway)
            tmpProcess = Process.GetProcessById(ProcessId)
        Catch ex As Exception
            Debug.WriteLine(tmpProcess)
        End Try

        WaitUntillProcessKilled = True

        If Not (tmpProcess Is Nothing) Then
            'DONE WITH GETTING PROCESSOBJECT

            'wait untill process terminated
            Dim StartTime As Date = Now()
            ' Polls HasExited in a tight loop, with DoEvents keeping the message queue serviced,
            ' until the process ends or the timeout hits.
            While tmpProcess.HasExited = False
                Application.DoEvents()

                'if taking too long, cancel
                If (Now() - StartTime).TotalSeconds > 10 Then
                    WaitUntillProcessKilled = False
                    Exit While
                End If
            End While

        Else
            'Process not found, do nothing and continue
        End If

        Return WaitUntillProcessKilled

    End Function

    ''' <summary>
    ''' Expects "sources;destinations", where each side is a comma-separated list paired by index.
    ''' For example, "a.tmp,b.tmp;a.dll,b.dll" moves a.tmp to a.dll and b.tmp to b.dll. Segments
    ''' after the second semicolon are ignored. A string with no semicolon, including an empty one,
    ''' installs nothing. Type 1 means files, 2 means folders, and any other value sends the same
    ''' lists to both passes.
    ''' </summary>
    Private Sub ParseItems(ByVal RawArguments As String, ByVal Type As Integer)
        Dim InstallList() As String = RawArguments.Split(";")

        If InstallList.Length >= 2 Then
            Dim ArrayListA() As String = InstallList(0).Split(",")
            Dim ArrayListB() As String = InstallList(1).Split(",")

            If Type = 1 Then
                InstallFilesAndFolders(ArrayListA, ArrayListB, Nothing, Nothing)
            ElseIf Type = 2 Then
                InstallFilesAndFolders(Nothing, Nothing, ArrayListA, ArrayListB)
            Else
                InstallFilesAndFolders(ArrayListA, ArrayListB, ArrayListA, ArrayListB)
            End If

        End If


    End Sub


    ''' <summary>
    ''' Either pass is skipped when its source or destination array is Nothing. Split always yields
    ''' at least one element, so parsed lists always pass the Length check.
    ''' </summary>
    Private Sub InstallFilesAndFolders(ByVal SourceFiles() As String, ByVal DestFiles() As String, _
                                       ByVal SourceFolders() As String, ByVal DestFolders() As String)
        'install files

        If Not (SourceFiles Is Nothing) And Not (DestFiles Is Nothing) Then
            If SourceFiles.Length > 0 And DestFiles.Length > 0 Then

                Dim i As Integer
                For i = 0 To SourceFiles.Length - 1
                    'install each file by itself

                    If My.Computer.FileSystem.FileExists(SourceFiles(i)) Then
                        Try
                            ' Moves with overwrite enabled, so an existing destination file is
                            ' replaced. A missing source is skipped and only noted in debug
                            ' output.
                            My.Computer.FileSystem.MoveFile(SourceFiles(i), DestFiles(i), True)
                        Catch ex As Exception
                            MsgBox("Could not install one or more files!" & vbCrLf & "File: " & SourceFiles(i) & vbCrLf & "Msg: " & ex.Message & vbCrLf & "StackTrace: " & ex.StackTrace.ToString, MsgBoxStyle.Critical, "Error while installing update")
                            ' Returning here abandons every remaining item in this call, including
                            ' the whole folder pass when both lists were given.
                            Exit Sub
                        End Try
                    Else
                        Debug.WriteLine("File does not exist: '" & SourceFiles(i) & "'")
                    End If

                Next
            End If
        End If

        'install folders: 
        If Not (SourceFolders Is Nothing) And Not (DestFolders Is Nothing) Then
            If SourceFolders.Length > 0 And DestFolders.Length > 0 Then

                'install folders (all files inside)

                Dim i As Integer
                For i = 0 To SourceFolders.Length - 1
                    If My.Computer.FileSystem.DirectoryExists(SourceFolders(i)) Then
                        Try
                            ' Moves the whole directory with overwrite enabled, merging into the
                            ' destination if it already exists.
                            My.Computer.FileSystem.MoveDirectory(SourceFolders(i), DestFolders(i), True)
                        Catch ex As Exception
                            MsgBox("Could not install one or more folders!" & vbCrLf & "Folder: " & SourceFolders(i) & vbCrLf & _
                                   "StackTrace: " & ex.StackTrace.ToString, MsgBoxStyle.Critical, "Error while installing update")
                            Exit Sub
                        End Try
                    Else
                        Debug.WriteLine("Folder does not exist: '" & SourceFolders(i) & "'")
                    End If

                Next
            End If
        End If

    End Sub




End Module
