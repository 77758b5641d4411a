' Responds to a detection by killing the offending processes, moving their executables and the
' files they were started with into a vault folder, and reporting what was done. Quarantine and
' QuarantineAndWait run AsyncQuarantine on a worker thread that is aborted after 300 seconds.
' AsyncQuarantine builds the report text, walks from the flagged process up through its parents,
' and calls QuarantineFile for each unsigned file it finds. GetArgFiles supplies file paths from a
' process command line. The shared LastTextS field suppresses a report identical to the previous
' one.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Management
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Diagnostics
Imports System.Linq
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Web.Script.Serialization
Imports Heuristics
Partial Public Class PrisaVex
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Holds the text of the last report sent. AsyncQuarantine swaps it atomically so that
    ''' concurrent workers with the same text report only once.
    ''' </summary>
    Dim LastTextS As String
    ''' <summary>
    ''' Tip selects the detection kind (0 to 5), which sets the report wording and the log title.
    ''' The method first tries to open pid. If that fails it works on Proc's path directly. It then
    ''' walks P and its parents, and finally sends the report unless it is empty or repeated.
    ''' </summary>
    Public Sub AsyncQuarantine(pid As Integer, FileName As String, Proc As String, Tip As Integer, Optional AText As String = "", Optional log As String = "")
        Try
            ' A zero pid or an empty Proc leaves nothing to act on, so no report is produced.
            If pid = 0 OrElse Proc Is Nothing OrElse Proc = "" Then Exit Sub
            Dim mText As String = ""
            Select Case Tip
                Case 0
                    mText = "Heuristic engine detected suspicious file creation """ + FileName + """ done by process """ + Proc + """" + AText + "." + vbCrLf
                    ' Only Tip 0 acts on FileName itself, and it deletes the file outright rather
                    ' than sending it to the vault.
                    If IO.File.Exists(FileName) Then
                        Try
                            File.Delete(FileName)
                            ' The "Actions taken" header is appended once, on the first action.
                            ' Each later action only adds its own tab-indented line.
                            If Not mText Like "*Actions taken: *" Then
                                mText += "Actions taken: " + vbCrLf
                            End If
                            mText += vbTab + "- file """ + FileName + """ was deleted." + vbCrLf
                        Catch : End Try
                    End If
                Case 1
                    mText = "Heuristic engine detected multirename suspicious activity done by process """ + Proc + """." + vbCrLf
                    ' For Tip 1 the caller-supplied log text, when present, is listed in the
                    ' report.
                    If log <> "" Then mText += "Those are: " + log + vbCrLf
                Case 2
                    mText = "Heuristic engine detected suspicious activity on trap folders done by process """ + Proc + """." + vbCrLf
                Case 3
                    mText = "Heuristic engine detected suspicious activity on file """ + FileName + """ done by process """ + Proc + """." + vbCrLf
                Case 4
                    mText = "Scanning engine detected suspicious file rename attempted by process """ + Proc + """" + AText + "." + vbCrLf
                    ' Tips 4 and 5 always state that the attempt was blocked, which is why the
                    ' final check still reports them when no action line was added.
                    mText += "IxlaLia blocked this attempt" + vbCrLf
                Case 5
                    mText = "Scanning engine detected suspicious file creation """ + FileName + """ attempted by process """ + Proc + """" + AText + "." + vbCrLf
                    mText += "IxlaLia blocked this attempt" + vbCrLf
            End Select
            Dim P As Process = Nothing
            Try
                ' The ThreadAbortException handlers here and below end the method when the timeout
                ' in Quarantine aborts the thread, rather than letting the general Catch continue
                ' the work.
                P = Process.GetProcessById(pid)
                If P Is Nothing Then Throw New Exception
            Catch ex As ThreadAbortException
                Exit Sub
            Catch
                ' Process not found: the executable path in Proc is handled directly, but only
                ' when it is unsigned.
                If Proc <> "" Then
                    If Not IsSigned(Proc) Then
                        Try
                            ' Every running process is scanned for a loaded module whose file
                            ' equals Proc, ignoring case. Each match is killed, and Exit For stops
                            ' the module scan for that process only.
                            For Each P2 In Process.GetProcesses()
                                Try
                                    For Each M As ProcessModule In P2.Modules
                                        If String.Compare(M.FileName, Proc, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                                            Try
                                                P2.Kill()
                                                If Not mText Like "*Actions taken: *" Then
                                                    mText += "Actions taken: " + vbCrLf
                                                End If
                                                ' The lowercase pattern check keeps the same
                                                ' "process was killed" line from being added twice
                                                ' when several processes load Proc.
                                                If Proc.Trim <> "" AndAlso Not mText.ToLower() Like "*- process *""" & Proc.ToLower & "*"" was killed.*" Then
                                                    mText += vbTab + "- process """ & Proc & """ was killed." + vbCrLf
                                                End If
                                            Catch ex2 As ThreadAbortException
                                                Exit Sub
                                            Catch
                                            End Try
                                            Exit For
                                        End If
                                    Next
                                Catch ex2 As ThreadAbortException
                                    Exit Sub
                                Catch
                                End Try
                            Next
                            ' Process.Kill returns before the process has fully ended, so this
                            ' short pause gives the killed processes time to go before
                            ' QuarantineFile copies and deletes the file.
                            Thread.Sleep(100)
                        Catch ex2 As ThreadAbortException
                            Exit Sub
                        Catch
                        End Try
                        ' QuarantineFile returns 1 when the file went to the vault and 2 when it
                        ' stays on disk but was locked. It returns 3 when nothing was done, and
                        ' that adds no line to the report.
                        Select Case QuarantineFile(Proc, Tip)
                            Case 1
                                If Not mText Like "*Actions taken: *" Then
                                    mText += "Actions taken: " + vbCrLf
                                End If
                                mText += vbTab + "- file """ + Proc + """ was quarantined." + vbCrLf
                            Case 2
                                If Not mText Like "*Actions taken: *" Then
                                    mText += "Actions taken: " + vbCrLf
                                End If
                                mText += vbTab + "- file """ + Proc + """ was locked." + vbCrLf
                            Case 3
                        End Select
                    End If
                Else
                    ' Jumps past the process walk straight to reporting.
                    GoTo 123
                End If
            End Try
            Do
                ' A local declared without an initializer inside the Do block keeps its value
                ' between passes, so run counts the passes: 1, 2, 3 and so on.
                Dim run As Integer
                run += 1
                Dim MainFile As String
                Try
                    ' Falls back to P.MainModule.FileName when GetMainModuleFileName returns
                    ' nothing or throws.
                    MainFile = GetMainModuleFileName(P, 1024) ' get full path
                    If MainFile Is Nothing OrElse MainFile.Trim = "" Then
                        MainFile = P.MainModule.FileName
                    End If
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch ex As Exception
                    Try
                        MainFile = P.MainModule.FileName
                    Catch ex2 As ThreadAbortException
                        Exit Sub
                    Catch ex3 As Exception
                    End Try
                End Try
                ' Files named on the command line, found via WMI by GetArgFiles.
                Dim args As List(Of String) = GetArgFiles(pid) ' get all the files used as argument when running process
                Try
                    For Each arg As String In P.StartInfo.Arguments
                        Try
                            arg = arg.Trim.ToLower.Replace("""", "")
                            If arg = "" Then
                                Continue For
                            End If
                            ' Arguments that contain the main executable's path are skipped, so
                            ' the process never lists its own image as an argument.
                            If arg Like "*" + MainFile.Trim.ToLower + "*" Then
                                Continue For
                            End If
                            args.Add(arg)
                        Catch ex As ThreadAbortException
                            Exit Sub
                        Catch
                        End Try
                    Next
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch
                End Try
                Dim ParentP As Process = Nothing
                Dim ParentPID As Integer = 0
                Try
                    ' The parent is captured before P may be killed below. ParentPID stays 0 when
                    ' there is no parent or it cannot be read.
                    ParentP = P.Parent
                    If ParentP Is Nothing Then Throw New Exception
                    ParentPID = ParentP.Id
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch
                    ParentPID = 0
                End Try
                Try
                    ' Signature is checked once here, before any kill, and reused for the decision
                    ' below.
                    Dim isSignedMain As Boolean = IsSigned(MainFile)
                    ' With file arguments the main process is killed even if signed, as long as
                    ' CheckExceptions(0, MainFile, Nothing) returns False.
                    If args.Count > 0 Then
                        'kill main process
                        Try
                            Dim procName As String = ""
                            Try
                                procName = P.ProcessName
                            Catch
                                Try
                                    ' If ProcessName cannot be read, the text after the last
                                    ' backslash of MainFile names the process in the report.
                                    procName = MainFile.Substring(MainFile.LastIndexOf("\") + 1)
                                Catch ex As ThreadAbortException
                                    Exit Sub
                                Catch
                                End Try
                            End Try
                            If CheckExceptions(0, MainFile, Nothing) = False Then
                                P.Kill()
                                If Not mText Like "*Actions taken: *" Then
                                    mText += "Actions taken: " + vbCrLf
                                End If
                                If Not mText.ToLower Like "*- process " & procName.ToLower & " (""" & MainFile.ToLower & """) was killed.*" Then
                                    mText += vbTab + "- process " & procName & " (""" & MainFile & """) was killed." + vbCrLf
                                End If
                            End If
                        Catch ex As ThreadAbortException
                            Exit Sub
                        Catch
                        End Try
                    Else
                        ' With no file arguments, ParentPID is cleared. After this pass pid
                        ' becomes 0, so the loop ends at the end of the next pass.
                        ParentPID = 0
                    End If
                    ' An unsigned main executable is killed and sent to QuarantineFile whether or
                    ' not it had file arguments.
                    If Not isSignedMain Then
                        If CheckExceptions(0, MainFile, Nothing) = False Then
                            Try
                                P.Kill()
                                If Not mText Like "*Actions taken: *" Then
                                    mText += "Actions taken: " + vbCrLf
                                End If
                                If Not mText.ToLower Like "*- process *""" + MainFile.ToLower + "*"" was killed.*" Then
                                    mText += vbTab + "- process """ & MainFile & """ was killed." + vbCrLf
                                End If
                            Catch ex As ThreadAbortException
                                Exit Sub
                            Catch
                            End Try
                            ' Results 1 and 2 add a line only if that exact line is not already in
                            ' the report, and result 3 adds nothing.
                            Select Case QuarantineFile(MainFile, Tip)
                                Case 1
                                    If Not mText Like "*Actions taken: *" Then
                                        mText += "Actions taken: " + vbCrLf
                                    End If
                                    If Not mText.ToLower Like "*- file """ + MainFile.ToLower + """ was quarantined.*" Then
                                        mText += vbTab + "- file """ & MainFile & """ was quarantined." + vbCrLf
                                    End If
                                Case 2
                                    If Not mText Like "*Actions taken: *" Then
                                        mText += "Actions taken: " + vbCrLf
                                    End If
                                    If Not mText.ToLower Like "*- file """ + MainFile.ToLower + """ was locked.*" Then
                                        mText += vbTab + "- file """ & MainFile & """ was locked." + vbCrLf
                                    End If
                                Case 3
                            End Select
                        End If
                    End If
                    For Each Fil In args
                        Try
                            ' Files inside the trap folder are skipped and are never sent to
                            ' QuarantineFile.
                            If Fil.ToLower Like "*\___ixlalia_trap_folder\*" Then Continue For
                            ' The main executable was already handled above, so it is not
                            ' quarantined a second time as an argument.
                            If Fil.Trim.ToLower = MainFile.Trim.ToLower Then Continue For
                            If CheckExceptions(0, Fil, Nothing) = False Then
                                ' A file argument is quarantined only if CheckExceptions returns
                                ' False and it is unsigned.
                                If Not IsSigned(Fil) Then
                                    Select Case QuarantineFile(Fil, Tip)
                                        Case 1
                                            If Not mText Like "*Actions taken: *" Then
                                                mText += "Actions taken: " + vbCrLf
                                            End If
                                            If Not mText.ToLower Like "*- file """ + Fil.ToLower + """ was quarantined.*" Then
                                                mText += vbTab + "- file """ & Fil & """ was quarantined." + vbCrLf
                                            End If
                                        Case 2
                                            If Not mText Like "*Actions taken: *" Then
                                                mText += "Actions taken: " + vbCrLf
                                            End If
                                            If Not mText.ToLower Like "*- file """ + Fil.ToLower + """ was locked.*" Then
                                                mText += vbTab + "- file """ & Fil & """ was locked." + vbCrLf
                                            End If
                                        Case 3
                                    End Select
                                End If
                            End If
                        Catch ex As ThreadAbortException
                            Exit Sub
                        Catch
                        End Try
                    Next
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch
                End Try
                ' The walk climbs to the parent after each pass and stops once pid is 0 at the end
                ' of a pass or after the sixth pass (run = 6).
                If pid = 0 Then
                    Exit Do
                Else
                    P = ParentP
                    pid = ParentPID
                    If run > 5 Then Exit Do
                End If
            Loop
123:
            ' For Tips 0 to 3 a report with no action line is dropped. Tips 4 and 5 are reported
            ' regardless.
            If Not mText Like "*Actions taken: *" AndAlso Tip < 4 Then Exit Sub
            ' Exchange returns the previous text. If it equals this report, the report was just
            ' sent and is skipped.
            If Interlocked.Exchange(Of String)(LastTextS, mText) = mText Then Exit Sub
            ' The report goes to Mesaj and then to the event log under a title chosen by Tip.
            Mesaj("1", mText)
            Select Case Tip
                Case 0
                    CreateLog("Heuristics (possible ransom note)", mText, EventLogEntryType.Error, False, 3)
                Case 1
                    CreateLog("Heuristics (multirename)", mText, EventLogEntryType.Error, False, 3)
                Case 2
                    CreateLog("Heuristics (trap folders)", mText, EventLogEntryType.Error, False, 3)
                Case 3
                    CreateLog("Heuristics (mime type mismatch)", mText, EventLogEntryType.Error, False, 3)
                Case 4
                    CreateLog("Suspicious file rename attempt", mText, EventLogEntryType.Error, False, 3)
                Case 5
                    CreateLog("Suspicious file creation attempt", mText, EventLogEntryType.Error, False, 3)
            End Select
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns at once. An outer thread starts AsyncQuarantine on an inner thread and polls it
    ''' every 100 ms.
    ''' </summary>
    Public Sub Quarantine(pid As Integer, FileName As String, Proc As String, Tip As Integer, Optional AText As String = "", Optional log As String = "")
        Try
            ' The outer thread lets the caller return at once, while it watches the worker.
            ' AsyncQuarantine is aborted if it is still running after 300 seconds.
            Dim T As New Thread(Sub()
                                    Dim t2 As New Thread(Sub()
                                                             AsyncQuarantine(pid, FileName, Proc, Tip, AText, log)
                                                         End Sub)
                                    t2.Start()
                                    Dim now2 As Date = Now
                                    ' DateDiff counts whole seconds since the start. Math.Abs
                                    ' keeps the count positive if the clock moves back, so the
                                    ' wait still ends near 300 seconds of difference.
                                    While t2.IsAlive And Math.Abs(DateDiff(DateInterval.Second, now2, Now)) < 300
                                        System.Threading.Thread.Sleep(100)
                                    End While
                                    Try
                                        ' Abort is attempted whether the worker finished or timed
                                        ' out. Any exception from it is ignored.
                                        t2.Abort()
                                    Catch
                                    End Try
                                End Sub)
            T.Start()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Same start, poll and abort as Quarantine, but runs on the caller's thread, so the caller
    ''' blocks until the work ends or 300 seconds pass.
    ''' </summary>
    Public Sub QuarantineAndWait(pid As Integer, FileName As String, Proc As String, Tip As Integer, Optional AText As String = "", Optional log As String = "")
        Dim t2 As New Thread(Sub()
                                 AsyncQuarantine(pid, FileName, Proc, Tip, AText, log)
                             End Sub)
        t2.Start()
        Dim now2 As Date = Now
        While t2.IsAlive And Math.Abs(DateDiff(DateInterval.Second, now2, Now)) < 300
            System.Threading.Thread.Sleep(100)
        End While
        Try
            t2.Abort()
        Catch
        End Try
        Try
            t2.Suspend()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Copies FilePath into the Vault folder under a new GUID name, then deletes the original once
    ''' the copy exists. Returns 1 when a vault record was written, 2 when the file stayed on disk
    ''' but CreateSRP or Lock succeeded, and 3 otherwise.
    ''' </summary>
    Public Function QuarantineFile(ByVal FilePath As String, Tip As Integer) As Integer
        Dim VaultFolder As String = IO.Path.Combine(GetAppDirectory, "Vault")
        Try
            IO.Directory.CreateDirectory(VaultFolder)
        Catch
        End Try
        ' The braces and GUID give each vault copy a unique file name. That name is also the
        ' registry value name that records the copy.
        Dim VaultName As String = "{" + Guid.NewGuid().ToString() + "}"
        Dim VaultCopy As String = IO.Path.Combine(VaultFolder, VaultName)
        Dim Copied As Boolean = False
        Try
            If File.Exists(VaultCopy) Then
                File.Delete(VaultCopy)
            End If
        Catch
        End Try
        Try
            If File.Exists(FilePath) Then
                ' The copy is checked by File.Exists afterwards. A failed copy leaves Copied
                ' False, so the original is never deleted without a vault copy.
                File.Copy(FilePath, VaultCopy, True)
                Copied = File.Exists(VaultCopy)
            End If
        Catch
            Copied = False
        End Try
        If Copied Then
            Try
                File.Delete(FilePath)
            Catch
            End Try
        End If
        ' The original is still present when it did not exist only to be copied, or when deletion
        ' failed. CreateSRP is tried first, then Lock, before falling back to a vault record.
        If File.Exists(FilePath) Then
            If CreateSRP(FilePath, True, 0) Then
                ' After CreateSRP succeeds, KillExplorer(0) is called and the MSGV value is reset
                ' to "0" before returning 2.
                KillExplorer(0)
                Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSGV", "0")
                Return 2
            Else
                If Lock(FilePath) Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSGV", "0")
                    Return 2
                Else
                    If Copied Then
                        Try
                            ' The record is the encrypted text "path|ticks". For example,
                            ' "C:\x\a.exe|638000000000000000" is stored under the GUID name of its
                            ' vault copy.
                            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia\Vault", VaultName, Encrypt(FilePath & "|" & Now.Ticks))
                            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSGV", "0")
                            Return 1
                        Catch
                        End Try
                    End If
                End If
            End If
            ' Reached when the file is still present and neither blocking method worked, and
            ' either nothing was copied or the record write threw.
            Return 3
        Else
            If Copied Then
                Dim VaultKeyPath = "SOFTWARE\IxlaLia\Vault"
                Try
                    Using VaultKey As RegistryKey = Registry.LocalMachine.CreateSubKey(VaultKeyPath)
                        ' If an entry already starts with this path plus "|", no second record is
                        ' added for the same file: the new copy replaces that entry's copy, the
                        ' entry takes the new time and the code jumps to label 20.
                        For Each ValueName In VaultKey.GetValueNames
                            Try
                                ' Values that fail to decrypt, or whose record belongs to another
                                ' path, are skipped by the Catch and the scan moves on.
                                Dim Record As String = Decrypt(VaultKey.GetValue(ValueName))
                                If Record.StartsWith(FilePath + "|") Then
                                    ' The new copy overwrites the older vault file named by the
                                    ' existing value. The GUID-named copy is then deleted, so only
                                    ' one copy per path remains.
                                    File.Copy(VaultCopy, IO.Path.Combine(VaultFolder, ValueName), True)
                                    File.Delete(VaultCopy)
                                    VaultKey.SetValue(ValueName, Encrypt(FilePath & "|" & Now.Ticks))
                                    GoTo 20
                                End If
                            Catch
                            End Try
                        Next
                    End Using
                Catch
                End Try
                Try
                    ' No existing record matched, so a new value named after this copy's GUID is
                    ' written.
                    Registry.SetValue("HKEY_LOCAL_MACHINE\" & VaultKeyPath, VaultName, Encrypt(FilePath & "|" & Now.Ticks))
                Catch
                End Try
20:
                ' Both the new-record path and the replaced-record path reset MSGV to "0" and
                ' return 1.
                Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSGV", "0")
                Return 1
            End If
            ' The original is gone but nothing was copied, which happens when FilePath did not
            ' exist at the start.
            Return 3
        End If
    End Function
    ''' <summary>
    ''' Extracts existing file paths from a process command line read through WMI. Returns an empty
    ''' list when the query fails or the process is not found.
    ''' </summary>
    Public Function GetArgFiles(PID As Integer) As List(Of String)
        Dim lst As New List(Of String)
        Try
            ' The PID is an Integer, so only digits reach the WQL text. Name and CommandLine come
            ' from Win32_Process.
            Dim query = New ManagementObjectSearcher("root\CIMV2",
                                            "SELECT Name, CommandLine FROM WIN32_Process where ProcessID = '" & PID & "'")
            For Each mngtObj As ManagementObject In query.Get()
                Try
                    Dim procName As String = mngtObj.GetPropertyValue("Name")
                    Dim procArgs As String = mngtObj.GetPropertyValue("CommandLine")
                    ' CommandLine can be null, for example when the process is not accessible, and
                    ' such processes are skipped.
                    If procArgs Is Nothing Then
                        Continue For
                    End If
                    ' Splitting on double quotes separates quoted paths. For "C:\Tools\app.exe"
                    ' "D:\data\x.txt" the pieces are "", C:\Tools\app.exe, a space, D:\data\x.txt
                    ' and "".
                    For Each F In New List(Of String)(procArgs.Split(""""))
                        Try
                            F = F.Trim
                            ' Pieces under five characters cannot hold a drive path plus a file
                            ' name and are dropped.
                            If F.Length < 5 Then
                                Continue For
                            End If
                            ' Any piece containing the process's own name is skipped, which drops
                            ' the executable path. An unquoted command line that includes the name
                            ' is dropped as a whole.
                            If F.ToLower Like "*" + procName.Trim.ToLower + "*" Then
                                Continue For
                            End If
                            If F Like "*:\*" Then
                                ' Starts the path one character before the last ":\", at the drive
                                ' letter. For "open C:\docs\f.txt" the ":\" is at index 6, so the
                                ' substring starts at 5 and gives "C:\docs\f.txt".
                                F = F.Substring(F.LastIndexOf(":\") - 1)
                            Else
                                Continue For
                            End If
                            If F.Contains("/") Then
                                ' Text from the last "/" onward, such as a trailing switch, is cut
                                ' off.
                                F = F.Substring(0, F.LastIndexOf("/"))
                            End If
                            ' A colon beyond the first five characters is cut from the last one
                            ' onward. A piece shorter than five characters throws here and is
                            ' dropped by the Catch.
                            If F.Substring(5).Contains(":") Then
                                F = F.Substring(0, F.LastIndexOf(":"))
                            End If
                            ' Only paths that name an existing file are returned, trimmed.
                            If IO.File.Exists(F.Trim) Then
                                lst.Add(F.Trim)
                            End If
                        Catch
                        End Try
                    Next
                Catch
                End Try
            Next
        Catch : End Try
        Return lst
    End Function
End Class
