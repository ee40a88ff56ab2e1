' Command-line tool that lists, starts, or closes Windows processes by name, process ID, or file
' path, and writes every result to the console. Main first calls getCommandLine, which fills the
' module fields cmdLine, ArgArray, FullPath, KillProcess and valRun. Main then reads those fields
' and either starts a file, lists processes, or calls one of the three close functions. The last
' space-separated token is taken as the target, and the first recognised switch token decides the
' action. The close functions and the listing share the module fields processes and proc, and the
' close functions read KillProcess to choose between killing a process and asking its main window
' to close.
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Module PRITEVIK_CloseC_Module
    ''' <summary>
    ''' The assembly version, shown in the startup banner.
    ''' </summary>
    Dim CurVersion As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    Dim InvalidInput As String = " *** Invalid Input - you must provide input."
    Dim ArgArray() As String
    Dim valRun As Boolean
    Dim cmdLine As String
    Dim FullPath As String
    ''' <summary>
    ''' runList keeps the listing from running twice; runClose and runPIDC make the /c and /i cases
    ''' skip their close when the other flag is already set.
    ''' </summary>
    Dim runClose, runList, runOpen, runCloseA As Boolean
    Dim ProcName As String
    Dim runPIDC As Boolean
    ''' <summary>
    ''' Set by getCommandLine when /k appears, so every close path calls Kill instead of
    ''' CloseMainWindow.
    ''' </summary>
    Dim KillProcess As Boolean
    ''' <summary>
    ''' Shared by the listing, ClosePName and ClosePIDA, which each overwrite them, so their
    ''' contents only reflect the latest call.
    ''' </summary>
    Dim processes() As Process
    Dim proc As Process

    <STAThread()> _
    Sub Main()
        System.Console.WriteLine("PRITEVIK Process v" & CurVersion & Chr(13) & Chr(10) & _
            "  Copyright 2003 Sample Software Co. - http://sample-software.example")
        ' Must run first, because every check below reads fields that getCommandLine fills.
        getCommandLine()
        Dim runCPID As Boolean
        Dim iArg As Short
        Dim ubArg As Short

        If valRun = True Then
            runCPID = True
            ' For "/c notepad", ArgArray is {"/c","notepad"}, so ubArg is 1 and ProcName is
            ' "notepad".
            ubArg = UBound(ArgArray)
            ProcName = ArgArray(ubArg)
            ' A lone token such as "/help" shows the help, while a lone "notepad" closes by name
            ' exactly as /c would.
            If ubArg = 0 Then 'only a PID/name parameter was given

                If Mid(ArgArray(ubArg), 1, 1) = "/" Then
                    displayHelp()
                Else : ClosePName(ProcName) : End If
                Exit Sub
            End If
            ' The trailing space means /o must be followed by a target, and because this test
            ' comes before the switch loop, /o wins wherever it appears on the line.
            If InStr(LCase(cmdLine), "/o ") Then
                ' A quoted path found by getCommandLine is preferred; otherwise the last token is
                ' used.
                If FullPath = "" Then FullPath = ProcName
                ' A path with no dot is rejected as a filename without an extension.
                If InStr(FullPath, ".") = 0 Then
                    System.Console.Write(FullPath & " *** Invalid path/filename." & Chr(13) & Chr(10))
                    displayHelp()
                    Exit Sub
                End If
                System.Console.WriteLine(Chr(9) & "Attempting to open:")
                System.Console.WriteLine(FullPath)
                FullPath = Replace(FullPath, Chr(34), "")
                Try
                    Dim appRunning As New System.Diagnostics.Process()
                    Dim exName As String
                    Dim fnSplit() As String
                    ' For "C:\Tools\app.exe", exName becomes "app.exe" and the working directory
                    ' becomes "C:\Tools".
                    If InStr(FullPath, "\") Then
                        fnSplit = Split(FullPath, "\")
                        exName = fnSplit(UBound(fnSplit))
                        appRunning.StartInfo.WorkingDirectory = Replace(FullPath, "\" & exName, "")
                    End If
                    ' With no backslash, exName is still Nothing, which VB compares equal to "",
                    ' so the whole path becomes the file name and no working directory is set.
                    If exName = "" Then exName = FullPath
                    appRunning.StartInfo.FileName = exName
                    appRunning.Start()
                    System.Console.WriteLine(Chr(9) & "...was successfully opened.")
                Catch ex As Exception
                    System.Console.WriteLine(Chr(9) & "Error: " & ex.Message & Chr(13) & Chr(10))
                End Try

                Exit Sub
            End If
            ' Each case ends with Exit For, so only the first recognised switch is acted on.
            For iArg = 0 To ubArg
                Select Case LCase(ArgArray(iArg))
                    Case "/l"
                        runCPID = False
                        If runList = False Then
                            Dim i As Short
                            runList = True
                            ' "*" as the target lists every process instead of those matching a
                            ' name.
                            If ProcName = "*" Then
                                processes = System.Diagnostics.Process.GetProcesses()
                            Else
                                processes = System.Diagnostics.Process.GetProcessesByName(ProcName)
                            End If
                            If InStr(cmdLine, "/n") Then System.Console.WriteLine(Chr(9) & "Process ID" & Chr(9) & Chr(9) & "Image Name") _
                            Else System.Console.WriteLine(Chr(9) & "Process ID" & Chr(9) & Chr(9) & "Title")
                            Dim strPList As String
                            Dim strPID As String
                            Dim lngPID As Long
                            Dim found As Boolean
                            Dim intFound As Short
                            ' Each entry is stored as "id text" followed by the two-character
                            ' literal "/r", which later serves as the split separator.
                            For Each proc In processes
                                found = True
                                intFound += 1
                                Try
                                    lngPID = proc.Id
                                    Dim strTest As String
                                    ' The replacements strip the type name and the parentheses
                                    ' from the module's string form, leaving the module text to
                                    ' print under /n.
                                    strTest = proc.MainModule.ToString
                                    strTest = Replace(strTest, "System.Diagnostics.ProcessModule", "")
                                    strTest = Replace(strTest, ")", "")
                                    strTest = Replace(strTest, "(", "")
                                    If InStr(cmdLine, "/n ") Then
                                        strPList = strPList & proc.Id.ToString & " " & strTest & "/r"
                                    Else
                                        strPList = strPList & proc.Id.ToString & " " & proc.MainWindowTitle & "/r"
                                    End If
                                Catch ex As Exception
                                    ' If reading the main module throws, for example on a process
                                    ' this account cannot inspect, the window title is used
                                    ' instead.
                                    strPList = strPList & proc.Id.ToString & " " & proc.MainWindowTitle & "/r"
                                End Try
                                strPID = strPID & proc.Id.ToString & "/r"
                                lngPID = proc.Id
                            Next
                            ' With no matches, intFound is 0 and PidArr is empty, so nothing
                            ' prints and "No Processes Found." follows.
                            Dim PidArr(intFound - 1) As Integer
                            Dim curProc() As String = Split(strPList, "/r")
                            Dim curPID() As String = Split(strPID, "/r")
                            strPList = ""
                            For i = 0 To UBound(PidArr)
                                PidArr(i) = Convert.ToInt32(curPID(i))
                            Next
                            ' The IDs are sorted and then matched back to their text, so the
                            ' output comes out in ascending ID order.
                            Array.Sort(PidArr)
                            For i = 0 To UBound(PidArr)
                                Dim curP As Integer = PidArr(i)
                                Dim curPP As String = curP.ToString & " "
                                For j As Short = 0 To UBound(curProc)
                                    ' The trailing space in the prefix stops ID 12 from matching
                                    ' an entry for 123.
                                    If Left(curProc(j), Len(curPP)) = curPP Then
                                        ' Mid is 1-based, so starting at Len(curPP) keeps the
                                        ' separating space: "1234 notepad" with the prefix "1234 "
                                        ' prints " notepad".
                                        System.Console.WriteLine(Chr(9) & curP.ToString & Chr(9) & Chr(9) & Mid(curProc(j), Len(curPP)))
                                    End If
                                Next
                            Next
                            If found = False Then
                                System.Console.WriteLine(Chr(9) & "No Processes Found.")
                            Else : System.Console.WriteLine(Chr(9) & intFound & " " & ProcName & " Processes Found.")
                            End If
                        End If
                        Exit For
                    Case "/c"
                        runClose = True
                        runCPID = False
                        ' /c closes by name unless an ID close has already run.
                        If runPIDC = False Then ClosePName(ProcName)
                        Exit For
                    Case "/a"
                        ClosePIDA(ProcName)
                        runCPID = False
                        Exit For
                    Case "/i"
                        runPIDC = True
                        ' /i treats the target as a numeric process ID.
                        If runClose = False Then ClosePID(ProcName)
                        Exit For
                End Select
            Next
        End If
    End Sub
    ''' <summary>
    ''' Closes a process only when exactly one matches the name; it prints every matching ID first,
    ''' and with several matches it only reports the count and suggests /l, /a or /i.
    ''' </summary>
    Function ClosePName(ByVal pIDName As String)
        Try
            processes = System.Diagnostics.Process.GetProcessesByName(pIDName)
            Dim cPID As Short
            For Each proc In processes
                cPID = cPID + 1
                System.Console.WriteLine(proc.Id)
            Next
            If cPID = 0 Then
                System.Console.WriteLine(Chr(9) & "No processes matching " & pIDName & " found.")
                Exit Function
            End If
            If cPID > 1 And cPID <> 0 Then
                System.Console.WriteLine(Chr(9) & cPID & " " & pIDName & " Processes were found.")
                System.Console.WriteLine(Chr(9) & "Use /l to list the processes, /a to close them all, or /i to close a specific one.")
            Else
                For Each proc In processes
                    System.Console.WriteLine("Attempting to close Process..." & pIDName)
                    ' /k chooses Kill; otherwise CloseMainWindow asks the process to close through
                    ' its main window, and one with no main window is left running and not waited for.
                    If KillProcess = True Then proc.Kill() Else : If Not proc.CloseMainWindow() Then System.Console.WriteLine(Chr(9) & "Error: " & pIDName & " has no main window to close; use /k to kill it.") : Continue For

                    ' WaitForExit has no timeout, so this blocks until the process actually ends.
                    proc.WaitForExit()
                    System.Console.WriteLine(Chr(9) & "..." & pIDName & " successfully closed.")
                Next
            End If
        Catch ex As Exception
            System.Console.WriteLine(Chr(9) & "Error: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Closes the single process whose ID is the given text, using a local proc that hides the
    ''' module field.
    ''' </summary>
    Function ClosePID(ByVal pIDName As String)
        Try
            Dim intPid As Integer
            ' Non-numeric text makes Convert.ToInt32 throw, and an ID with no running process
            ' makes GetProcessById throw; both are caught below and printed as errors.
            intPid = Convert.ToInt32(pIDName)
            Dim proc As Process
            proc = System.Diagnostics.Process.GetProcessById(intPid)
            System.Console.WriteLine("Attempting to close Process..." & pIDName)
            ' Without a main window, the function returns without waiting.
            If KillProcess = True Then proc.Kill() Else : If Not proc.CloseMainWindow() Then System.Console.WriteLine(Chr(9) & "Error: " & pIDName & " has no main window to close; use /k to kill it.") : Exit Function
            proc.WaitForExit()
            System.Console.WriteLine(Chr(9) & "..." & pIDName & " successfully closed.")
        Catch ex As Exception
            System.Console.WriteLine(Chr(9) & "Error: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Used by /a, which closes every process with the given name instead of stopping at a count
    ''' like ClosePName.
    ''' </summary>
    Function ClosePIDA(ByVal PIDName As String)
        Try
            processes = System.Diagnostics.Process.GetProcessesByName(PIDName)
            ' Every match is closed in turn, each waiting for exit, and one with no main window is
            ' skipped; no match prints nothing.
            For Each proc In processes
                System.Console.WriteLine("Attempting to close Process..." & PIDName)
                If KillProcess = True Then proc.Kill() Else : If Not proc.CloseMainWindow() Then System.Console.WriteLine(Chr(9) & "Error: " & PIDName & " has no main window to close; use /k to kill it.") : Continue For
                proc.WaitForExit()
                System.Console.WriteLine(Chr(9) & "..." & PIDName & " successfully closed.")
            Next
        Catch ex As Exception
            System.Console.WriteLine(Chr(9) & "Error: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Parses the raw arguments into the module fields Main reads; it returns ArgArray only on the
    ''' final branch, and Main ignores the return value.
    ''' </summary>
    Function getCommandLine() As String()
        Dim i As Short = 0
        Dim valParams As Boolean = False
        cmdLine = Command()
        Dim iLen, ii As Short
        iLen = Len(cmdLine)
        ' The text between the first pair of quotes becomes FullPath, so `/o "C:\My
        ' Tools\app.exe"` keeps its space intact even though ArgArray is split on spaces; with no
        ' closing quote, everything after the opening quote is taken.
        ii = InStr(cmdLine, Chr(34))
        If ii > 0 Then
            FullPath = Mid(cmdLine, ii + 1)
            Dim iii As Short = InStr(FullPath, Chr(34))
            If iii > 0 Then FullPath = Mid(FullPath, 1, iii - 1)
        End If
        If cmdLine <> "" Then
            valRun = True
            ' /k is removed before splitting, so it is neither the target nor a switch; the match
            ' needs a trailing space, so a final "/k" is not recognised.
            If InStr(LCase(cmdLine), "/k ") <> 0 Then
                KillProcess = True
                cmdLine = Replace(cmdLine, "/k ", "")
                cmdLine = Replace(cmdLine, "/K ", "")
            End If
            ArgArray = Split(cmdLine, " ")
        End If
        ' A two-character line such as "/?" or "/x" is handled here: "/?" gets the help alone, any
        ' other slash pair also gets the invalid-input notice, and valRun is cleared so Main does
        ' nothing further.
        If cmdLine = "" Or Len(cmdLine) = 2 Then
            If Left(cmdLine, 1) = "/" Then
                If cmdLine <> "/?" Then System.Console.WriteLine(InvalidInput)
                valRun = False
                displayHelp()
            Else
                If cmdLine = "" Then
                    displayHelp()
                End If
            End If
        Else : Return ArgArray
        End If
    End Function
    Function displayHelp()
        Dim assemblyLoc As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim fnApp As String = Dir(assemblyLoc)
        ' Dropping the last four characters removes ".exe", so "tool.exe" is shown as "tool".
        fnApp = Left(fnApp, Len(fnApp) - 4)
        System.Console.WriteLine("   Usage: " & LCase(fnApp) & " parameter <name/path/id of process>")
        System.Console.WriteLine(Chr(9) & "/c or none = Close process by name.")
        System.Console.WriteLine(Chr(9) & "/o = Open/Run path/process to open/run.")
        System.Console.WriteLine(Chr(9) & "/i = Close a process by process ID.")
        System.Console.WriteLine(Chr(9) & "/l = List all running processes of process name by title.")
        System.Console.WriteLine(Chr(9) & Chr(9) & "/n = Used with /l to list by process name.")
        System.Console.WriteLine(Chr(9) & Chr(9) & "*  = Used with /l to list all processes.")
        System.Console.WriteLine(Chr(9) & "/a = Close all running processes of process name.")
        System.Console.WriteLine(Chr(9) & "/k = Use Kill Process vs Close.")
        System.Console.WriteLine(Chr(9) & "/? = Display this help.")
    End Function
End Module
