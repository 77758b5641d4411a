' Decides, inside file-system filter callbacks, whether a process may create or open a path that
' does not exist yet, and also holds helper types and the service entry point. Both callbacks find
' the originating process, pass it to CheckExceptions, and deny only untrusted requests that hit
' the trap folder or that IsSuspiciousCreation flags, quarantining in those cases. The exclusion
' lists, trust patterns and signer cache are shared instance state and must be assigned before
' callbacks arrive: a Nothing cache or ExclusionApps list throws, and the callback's catch then
' allows the request. Main either runs the service or performs one install, uninstall or
' driver-setup action and exits.
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Threading
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.ServiceProcess.ServiceController
Imports System.Collections.Generic
Imports System.Runtime

Partial Public Class PrisaVex
    Inherits ServiceBase

    ''' <summary>
    ''' Compared whole and case-insensitively with the originator path; entries of three characters
    ''' or fewer are ignored.
    ''' </summary>
    Dim ExclusionApps As List(Of String)
    ''' <summary>
    ''' Each entry covers itself and everything beneath it through IsSubPath; entries shorter than
    ''' three characters are ignored.
    ''' </summary>
    Dim ExclusionPaths As List(Of String)
    ''' <summary>
    ''' Patterns for the VB Like operator, matched against the lowercased originator path, so * and
    ''' ? act as wildcards.
    ''' </summary>
    Public Trusts As List(Of String)
    Public TrustsPaths As List(Of String)
    ''' <summary>
    ''' Maps an originator path to its signer result; only a cached True grants trust, and the
    ''' concurrent dictionary lets these reads run without a lock.
    ''' </summary>
    Public WhiteSignedCache As System.Collections.Concurrent.ConcurrentDictionary(Of String, Boolean)
    ''' <summary>
    ''' Joined into the Like pattern that lets the service's own executables through both callbacks.
    ''' </summary>
    Dim MYPath As String
    Private components As IContainer

#Disable Warning IDE1006
    <Flags()>
    Private Enum SnapshotFlags As UInteger
        HeapList = &H1
        Process = &H2
        Thread = &H4
        [Module] = &H8
        Module32 = &H10
        Inherit = &H80000000UI
        ''' <summary>
        ''' All is the union of the five lower flags: 1 + 2 + 4 + 8 + &amp;H10 = &amp;H1F.
        ''' </summary>
        All = &H1F
        NoHeaps = &H40000000
    End Enum
#Enable Warning IDE1006

    ''' <summary>
    ''' Values run from NotInstalled = 0, so Stopped through Paused take 1 to 7, the same numbers
    ''' ServiceControllerStatus uses.
    ''' </summary>
    Public Enum DriverStatus
        NotInstalled
        Stopped
        StartPending
        StopPending
        Running
        ContinuePending
        PausePending
        Paused
    End Enum

    ''' <summary>
    ''' True when Path is Folder or lies under it, ignoring case and surrounding spaces; a prefix
    ''' counts only when it ends at a path separator.
    ''' </summary>
    Public Shared Function IsSubPath(Path As String, Folder As String) As Boolean
        ' Both sides are trimmed and uppercased before comparing, which makes the test
        ' case-insensitive.
        Dim P As String = Path.Trim.ToUpper, F As String = Folder.Trim.ToUpper
        If Not P.StartsWith(F) Then Return False
        ' For Folder "c:\data", Path "C:\Data\x.txt" gives P(7) = "\" and passes, while
        ' "C:\Database" gives P(7) = "B" and fails; the length check admits the folder itself.
        Return P.Length = F.Length OrElse F.EndsWith("\") OrElse F.EndsWith("/") OrElse P(F.Length) = "\"c OrElse P(F.Length) = "/"c
    End Function
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Returning nothing leaves the Boolean default, so the function yields False unless one of the
    ''' checks returns True. PID is not read.
    ''' </summary>
    Public Function CheckExceptions(PID As Integer, App As String, Path As String) As Boolean
        If IsNothing(App) = False AndAlso App.Trim.Length > 3 Then

            Dim isSigned As Boolean
            ' An uncached app gets a signer check queued and carries on with the pattern lists, so
            ' a first request cannot benefit from a signer result.
            If WhiteSignedCache.TryGetValue(App, isSigned) Then
                If isSigned Then Return True
            Else
                QueueSignerCheck(App)
            End If

            ' One Try wraps the whole loop, so an exception on any pattern skips the patterns
            ' after it.
            Try
                For Each Valoare2 As String In Trusts
                    If App.Trim.ToLower Like Valoare2.Trim.ToLower Then
                        Return True
                    End If
                Next
            Catch
            End Try

            For Each Valoare2 As String In ExclusionApps
                ' Here the Try is per entry, so one bad entry is skipped and the rest are still
                ' checked.
                Try
                    If Valoare2.Trim.Length > 3 AndAlso App.Trim.ToUpper = Valoare2.ToUpper.Trim Then Return True
                Catch
                End Try
            Next

        End If

        ' Reached even when App is blank or too short, so a path rule alone can exempt a request.
        If IsNothing(Path) = False AndAlso Path.Trim.Length > 3 Then
            Try
                For Each Valoare2 As String In TrustsPaths
                    If Path.Trim.ToLower Like Valoare2.Trim.ToLower Then
                        Return True
                    End If
                Next
            Catch
            End Try

            For Each Valoare2 As String In ExclusionPaths
                Try
                    If Valoare2.Trim.Length >= 3 Then
                        ' An exclusion path also covers everything beneath it, but not a sibling
                        ' that only starts with its name.
                        If IsSubPath(Path, Valoare2) Then Return True
                    End If
                Catch
                End Try
            Next
        End If
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Private Sub CBFSFltCreateFileC(Sender As Object, FileName As String, ByRef DesiredAccess As UInteger, ByRef FileAttributes As UInteger, ByRef ShareMode As UShort, ByRef CreateOptions As UInteger, ByRef CreateDisposition As UShort, ByRef VirtualFile As Boolean, ByRef ProcessRequest As Boolean)
        Try
            ' Creating over a target that already exists is always allowed, through the
            ' fall-through below.
            If System.IO.File.Exists(FileName) OrElse System.IO.Directory.Exists(FileName) Then Exit Try
            Dim Originator As String = GetOrig(Sender)
            ' The pattern uses MYPath as it stands, while the originator is lowercased.
            If Originator.Trim.ToLower Like (MYPath & "\ixlalia*.exe") Then Exit Try
            Dim OriginatorPid As Integer
            ' Sender is late-bound; if it reports no originator ID, 0 is passed on.
            If Not Sender.GetOriginatorProcessId(OriginatorPid) Then OriginatorPid = 0
            If Not CheckExceptions(OriginatorPid, Originator, FileName) Then
                ' Denial is set first so that it still stands when Quarantine returns; the
                ' quarantine call gets 2 for the trap folder and 5 for a suspicious creation.
                ProcessRequest = False
                If FileName.ToLower Like "*\___ixlalia_trap_folder\*" Then
                    Quarantine(OriginatorPid, FileName, Originator, 2, "", "")
                    Return
                ElseIf IsSuspiciousCreation(FileName.ToLower) Then
                    Try
                        Quarantine(OriginatorPid, FileName, Originator, 5, "", "")
                    Catch
                    End Try
                    Return
                End If
            Else
                ProcessRequest = True
                ' A trusted process touching the trap folder triggers ResetTrapsDelayer rather
                ' than a quarantine.
                If FileName.ToLower Like "*\___ixlalia_trap_folder\*" Then ResetTrapsDelayer()
                Return
            End If
        Catch
        End Try
        ' Reached by every path that does not return: existing targets, the service's own
        ' executable, any exception, and untrusted requests that match neither the trap folder
        ' nor IsSuspiciousCreation. Denial therefore only sticks after a quarantine.
        ProcessRequest = True
    End Sub

    Private Sub CBFSFltOpenFileC(Sender As Object, FileName As String, ByRef DesiredAccess As UInteger, ByRef FileAttributes As UInteger, ByRef ShareMode As UShort, ByRef CreateOptions As UInteger, ByRef CreateDisposition As UShort, ByRef VirtualFile As Boolean, ByRef ProcessRequest As Boolean)
        Try
            ' Only dispositions 1, 2 and 4 on a target that does not exist go on to the checks;
            ' any other value, or an existing target, is allowed.
            Select Case CreateDisposition
                Case 1, 2, 4
                    If System.IO.File.Exists(FileName) OrElse System.IO.Directory.Exists(FileName) Then Exit Try
                Case Else
                    Exit Try
            End Select
            Dim Originator As String = GetOrig(Sender)
            If Originator.Trim.ToLower Like (MYPath & "\ixlalia*.exe") Then Exit Try
            Dim OriginatorPid As Integer = 0
            If Not Sender.GetOriginatorProcessId(OriginatorPid) Then OriginatorPid = 0
            If Not CheckExceptions(OriginatorPid, Originator, FileName) Then
                ProcessRequest = False
                If FileName.ToLower Like "*\___ixlalia_trap_folder\*" Then
                    Quarantine(OriginatorPid, FileName, Originator, 2, "", "")
                    Return
                ElseIf IsSuspiciousCreation(FileName.ToLower) Then
                    ' Unlike the create handler, this Quarantine call has no own Try, so if it
                    ' throws, the outer catch runs and the request ends up allowed.
                    Quarantine(OriginatorPid, FileName, Originator, 5, "", "")
                    Return
                End If
            Else
                ProcessRequest = True
                If FileName.ToLower Like "*\___ixlalia_trap_folder\*" Then ResetTrapsDelayer()
                Return
            End If
        Catch
        End Try
        ' Same fall-through as the create handler: only trap-folder or IsSuspiciousCreation
        ' matches keep the request denied.
        ProcessRequest = True
    End Sub

#Disable Warning IDE0006 ' Missing Member Documentation
    <Flags()>
    Public Enum AccessMask As Integer
#Enable Warning IDE0006 ' Missing Member Documentation
#Disable Warning IDE1006 ' Naming Styles
        StandardRightsRequired = &HF0000 ' WinNT.h
        Synchronize = &H100000 ' WinNT.h
#Enable Warning IDE1006 ' Naming Styles
        ProcessTerminate = &H1
        ProcessCreateThread = &H2
        ProcessSetSessionId = &H4
        ProcessVmOperation = &H8
        ProcessVmRead = &H10
        ProcessVmWrite = &H20
        ProcessDupHandle = &H40
        ProcessCreateProcess = &H80
        ProcessSetQuota = &H100
        ProcessSetInformation = &H200
        ProcessQueryInformation = &H400

        ' Windows Vista and above only
        ProcessSuspendResume = &H800
        ProcessQueryLimitedInformation = &H1000

        ''' <summary>
        ''' StandardRightsRequired, Synchronize and &amp;HFFFF combine to &amp;H1FFFFF;
        ''' ThreadAllAccess has the same value.
        ''' </summary>
        ProcessAllAccess = StandardRightsRequired Or Synchronize Or &HFFFF

        ''' <summary>
        ''' Thread rights reuse the low bits of the process rights, so a value's meaning depends on
        ''' whether it is applied to a process or a thread handle.
        ''' </summary>
        ThreadTerminate = &H1
        ThreadSuspendResume = &H2
        ThreadAlert = &H4
        ThreadGetContext = &H8
        ThreadSetContext = &H10
        ThreadSetInformation = &H20
        ThreadSetLimitedInformation = &H400
        ThreadQueryLimitedInformation = &H800
        ThreadAllAccess = StandardRightsRequired Or Synchronize Or &HFFFF
    End Enum
    Private Function IsRightAllowed(access As Integer, right As AccessMask) As Boolean


        ' True when any bit of right appears in access: access &H1010 with ProcessVmRead (&H10)
        ' gives True, and a composite right passes if just one of its bits is present.
        Return (access And right) <> 0

    End Function
    ''' <summary>
    ''' Fields follow the order of the Win32 THREADENTRY32 structure; VB structures use sequential
    ''' layout, so reordering them would break marshaling.
    ''' </summary>
    Public Structure THREADENTRY32
        Friend dwSize As UInteger
        Friend cntUsage As UInteger
        Friend th32ThreadID As UInteger
        Friend th32OwnerProcessID As UInteger
        Friend tpBasePri As Integer
        Friend tpDeltaPri As Integer
        Friend dwFlags As UInteger
    End Structure
    Private Structure RansomNoteItem
        Dim Pid As Integer
        Dim FileName As String
        Dim Proc As String

    End Structure

    Private Structure PathPattern
        Public Text As String
        Public Mode As Byte
        Public Enum MatchMode As Byte
            Equal
            StartWith
            EndWith
            Contain
            Wildcard
        End Enum
    End Structure
    Public Structure SettingsStruct
        Public UseHeuristics As Boolean
        Public UseProactive As Boolean
        Public ExclusionApps As String
        Public ExclusionPaths As String
        Public DisabledFilters As String

    End Structure
    Public Structure DB
        Public version As String
        Public Standard As List(Of String)
        Public Likes As List(Of String)
        Public Trusted As List(Of String)
        Public TrustedPaths As List(Of String)

        Public Signers As List(Of String)
        Public WhiteSigners As List(Of String)
    End Structure
    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only the designer container is disposed here; the base class then releases the
            ' service itself, in the Finally block even if this throws.
            If disposing AndAlso (Not (components) Is Nothing) Then
                components.Dispose()
            End If

        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    <MTAThread()>
    <DebuggerNonUserCode()>
    Public Shared Sub Main(ByVal args As String())
        Try
            ' Any argument selects a one-shot command; End terminates the process right after it,
            ' and an unknown argument just exits.
            If args.Length > 0 Then
                Select Case args(0)
                    Case "-911"
                        Try
                            ' "/u" makes the installer helper unregister this assembly; failures
                            ' are swallowed, and the service is still stopped and deleted
                            ' afterwards.
                            ManagedInstallerClass.InstallHelper(New String() {"/u", System.Reflection.Assembly.GetExecutingAssembly.Location})
                        Catch ex As Exception
                        End Try
                        Threading.Thread.Sleep(100)
                        Try
                            Dim ServiceController1 As New ServiceController("PrisaVex")
                            ServiceController1.Stop()
                            CreateLog("Engine stopped", "Engine has been stopped", EventLogEntryType.Warning, True, 0)
                        Catch
                        End Try
                        CMDcuRSP("sc delete PrisaVex")
                        End
                    Case "+911"
                        Try
                            ManagedInstallerClass.InstallHelper(New String() {System.Reflection.Assembly.GetExecutingAssembly.Location})
                        Catch ex As Exception
                        End Try
                        ' The service is made to depend on Winmgmt and to start automatically,
                        ' then started at once.
                        CMDcuRSP("sc.exe config PrisaVex depend= Winmgmt")
                        CMDcuRSP("sc.exe config PrisaVex start= auto")
                        CMDcuRSP("net start PrisaVex")
                        End
                    Case "/installdrivers", "-installdrivers"
                        ' The result of InstallDriversForSetup becomes the process exit code for
                        ' whoever runs this.
                        Environment.ExitCode = InstallDriversForSetup()
                        End
                    Case Else
                        End
                End Select
            Else
                Dim servicesToRun() As ServiceBase
                servicesToRun = New ServiceBase() {New PrisaVex()}
                ' Without arguments the executable runs as the service under the service control
                ' manager.
                ServiceBase.Run(servicesToRun)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs one command in a hidden cmd.exe through redirected standard input and returns
    ''' everything it printed, or "ERROR" if starting or talking to the process throws.
    ''' </summary>
    Public Shared Function CMDcuRSP(ByVal Comanda As String) As String
        Dim Rezultat As String = ""
        Try
            Dim Proces1 As New Process()
            Proces1.StartInfo = New ProcessStartInfo() With {
            .FileName = "cmd",
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .WindowStyle = ProcessWindowStyle.Hidden,
            .CreateNoWindow = True,
            .UseShellExecute = False
            }
            Proces1.Start()
            Dim OutputReader As StreamReader = Proces1.StandardOutput
            Dim InputWriter As StreamWriter = Proces1.StandardInput
            InputWriter.WriteLine(Comanda)
            ' The exit line ends the shell after the command, so ReadToEnd reaches end of stream;
            ' WaitForExit gives it up to three seconds first.
            InputWriter.WriteLine("exit" & vbCr)
            Proces1.WaitForExit(3000)
            Rezultat = OutputReader.ReadToEnd()
            InputWriter.Close()
            OutputReader.Close()
            Proces1.Dispose()
        Catch ex As Exception
            Rezultat = "ERROR"
        End Try
        Return Rezultat
    End Function 'FOR CMD.EXE HIDDEN

    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        ' 
        ' PrisaVex
        ' 
        Me.ServiceName = "PrisaVex"
    End Sub
End Class
