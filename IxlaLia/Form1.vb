Imports System.Runtime.InteropServices
Imports callback.CBFSFilter

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Dim F2 As Form2

#Region "Declarations"


    ''' <summary>
    ''' After ReleaseCapture, sending WM_NCLBUTTONDOWN with HTCAPTION makes Windows treat the click
    ''' as a press on the title bar, so a borderless form can be dragged.
    ''' </summary>
    Public Const WM_NCLBUTTONDOWN As Integer = &HA1
    Public Const HTCAPTION As Integer = &H2

    ''' <summary>
    ''' For WM_APPCOMMAND the command sits in the high word of lParam, so volume up is sent as
    ''' &amp;HA &lt;&lt; 16 = &amp;HA0000.
    ''' </summary>
    Private Const WM_APPCOMMAND As UInt32 = &H319
    Private Const APPCOMMAND_VOLUME_UP As UInt32 = &HA
    Private Const APPCOMMAND_VOLUME_DOWN As UInt32 = &H9
    Private Const APPCOMMAND_VOLUME_MUTE As UInt32 = &H8

    Public Settings As SettingsStruct

    ''' <summary>
    ''' HashSet is not thread-safe, so every read or write of the set, and of
    ''' mQuarantineOpsInFlight, should hold mQuarantineBusySync. Both ReadOnly fields can only be
    ''' assigned in a constructor.
    ''' </summary>
    Private ReadOnly mQuarantineBusy As HashSet(Of String)
    Private ReadOnly mQuarantineBusySync As Object
    Private mQuarantineOpsInFlight As Integer

    Private Const SHGFI_ICON As UInt32 = &H100
    Private Const SHGFI_LARGEICON As UInt32 = &H0
    Private Const SHGFI_SMALLICON As UInt32 = &H1
    ''' <summary>
    ''' With this flag the shell uses dwFileAttributes and the path's extension without touching the
    ''' file, so the path need not exist.
    ''' </summary>
    Private Const SHGFI_USEFILEATTRIBUTES As UInt32 = &H10
    Private Const SHGFI_ICONLOCATION As UInt32 = &H1000
    Private Const SHGFI_SYSICONINDEX As UInt32 = &H4000
    ''' <summary>
    ''' These are system image list sizes: jumbo is 256x256 pixels and extra large is 48x48.
    ''' </summary>
    Private Const SHIL_JUMBO As UInt32 = &H4
    Private Const SHIL_EXTRALARGE As UInt32 = &H2
    Private Const ILD_TRANSPARENT As UInt32 = &H1
    Private Const ILD_IMAGE As UInt32 = &H20
    Private Const FILE_ATTRIBUTE_NORMAL As UInt32 = &H80

    Private pFilter As Cbprocess

    Private Declare Sub ReleaseCapture Lib "user32" ()

    Private Declare Sub SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer)

    ''' <summary>
    ''' freq is in hertz and duration in milliseconds. The call blocks the calling thread until the
    ''' tone ends.
    ''' </summary>
    Declare Function Beep Lib "kernel32.dll" (ByVal freq As Integer, ByVal duration As Integer) As Boolean

    ''' <summary>
    ''' Nothing for either string matches any class or title. The result is IntPtr.Zero when no
    ''' window matches.
    ''' </summary>
    Private Declare Auto Function FindWindow Lib "user32.dll" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

    Private Declare Auto Function FindWindowEx Lib "user32.dll" Alias "FindWindowEx" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr


    Declare Function ShowWindow Lib "user32" (ByVal hwnd As Long, ByVal nCmdShow As Integer) As Long


    ''' <summary>
    ''' cbSizeFileInfo must be the marshalled size of SHFILEINFO. With SHGFI_ICON the returned hIcon
    ''' belongs to the caller and must be released with DestroyIcon.
    ''' </summary>
    Private Declare Unicode Function SHGetFileInfo0 Lib "Shell32.dll" Alias "SHGetFileInfoW" (ByVal pszPath As String,
                                   ByVal dwFileAttributes As UInteger,
                                   ByRef psfi As SHFILEINFO,
                                   ByVal cbSizeFileInfo As UInteger,
                                   ByVal uFlags As UInteger) As IntPtr

    ''' <summary>
    ''' Passing -1 for both min and max asks Windows to trim the process's working set.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetProcessWorkingSetSize(
            ByVal procHandle As IntPtr,
            ByVal min As Integer, ByVal max As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns IntPtr.Zero on failure, with the reason in Marshal.GetLastWin32Error. A non-zero
    ''' handle must be closed with CloseHandle.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function OpenProcess(
        ByVal dwDesiredAccess As AccessMask, <MarshalAs(UnmanagedType.Bool)> ByVal bInheritHandle As Boolean, ByVal dwProcessId As UInteger) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(
        ByVal hHandle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns an NTSTATUS, which is zero on success, and LsaNtStatusToWinError turns a failure
    ''' into a Win32 error code. Each call raises every thread's suspend count by one, so each
    ''' suspend needs a matching NtResumeProcess.
    ''' </summary>
    <DllImport("ntdll.dll")>
    Private Shared Function NtSuspendProcess(ByVal hProcess As IntPtr) As Integer
    End Function

    <DllImport("ntdll.dll")>
    Private Shared Function NtResumeProcess(ByVal hProcess As IntPtr) As Integer
    End Function

    <DllImport("Advapi32.dll")>
    Private Shared Function LsaNtStatusToWinError(
    ByVal Status As Integer
) As Integer
    End Function

    ''' <summary>
    ''' With the thread flag, the snapshot lists the threads of every process whatever th32ProcessID
    ''' holds, so each entry must be filtered by its owner PID. On failure the result is
    ''' INVALID_HANDLE_VALUE (-1), not zero. A valid handle must be closed with CloseHandle.
    ''' </summary>
    <DllImport("kernel32", SetLastError:=True)>
    Private Shared Function CreateToolhelp32Snapshot(
        ByVal dwFlags As UInteger, ByVal th32ProcessID As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' THREADENTRY32.dwSize must hold the structure size before this call, or the call fails and
    ''' the walk yields nothing.
    ''' </summary>
    <DllImport("kernel32", SetLastError:=True)>
    Private Shared Function Thread32First(
        ByVal hSnapshot As IntPtr, ByRef lpte As THREADENTRY32) As Boolean
    End Function

    <DllImport("kernel32", SetLastError:=True)>
    Private Shared Function Thread32Next(
        ByVal hSnapshot As IntPtr, ByRef lpte As THREADENTRY32) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function OpenThread(
        ByVal dwDesiredAccess As AccessMask, <MarshalAs(UnmanagedType.Bool)> ByVal bInheritHandle As Boolean, ByVal dwThreadId As UInteger) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function TerminateThread(
        ByVal hThread As IntPtr, ByVal dwExitCode As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' The shutdown privilege must be enabled in the caller's token. A null machine name means the
    ''' local machine and dwTimeout is in seconds. The last two Integers act as Booleans where
    ''' non-zero means true, and a zero return means failure.
    ''' </summary>
    <DllImport("advapi32.dll")>
    Private Shared Function InitiateSystemShutdown(
        ByVal lpMachineName As String, ByVal lpMessage As String, ByVal dwTimeout As Integer, ByVal bForceAppsClosed As Integer, ByVal bRebootAfterShutdown As Integer) As Integer
    End Function

    Const UnprotectSignalFile As String = ".ixlalia_unprotect"
    Const UnprotectAckFile As String = ".ixlalia_unprotect_ack"
    Const ReprotectSignalFile As String = ".ixlalia_reprotect"
    Const ShutdownSignalFile As String = ".ixlalia_shutdown"

    ''' <summary>
    ''' These are bit flags meant to be combined with Or, so each must stay a distinct single bit.
    ''' </summary>
    Const PROC_EVT_PROCESS_HANDLE_OPERATION As Integer = &H4
    Const PROC_EVT_THREAD_HANDLE_OPERATION As Integer = &H20


    Const UseStasherStyleProcessProtect As Boolean = True
    Const EnableCbProcessAntiKill As Boolean = True

    Private mProcessProtectionEnabled As Boolean
    Private mSelfProcessId As Integer
    Private mBoundFilterPids() As Integer


    Const ProcessRuntimeLicense As String = "YOUR_CBFSFILTER_RUNTIME_LICENSE"
    Const mProductGuid As String = "{713CC6CE-B3E2-4fd9-838D-E28F558F6867}"
    Const INSTALL_REMOVE_OLD_VERSIONS As Integer = 1


    ''' <summary>
    ''' GetTickCount64 counts milliseconds since boot as a 64-bit value. It does not wrap the way
    ''' the 32-bit GetTickCount does after 2^32 ms, about 49.7 days.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetTickCount64")>
    Private Shared Function GetTickCount() As ULong
    End Function


    Dim DBMartor As DB

    Public DoDatabaseVersion As Boolean
    Public ServerVer As String

    Dim OneTime As Boolean
    Dim StoppedByUser As Boolean

    Dim LastIconID As Integer

#End Region


#Region "Training / Random"

    Public EngineBusy As Boolean


    Public DoUpdater As Boolean
    Public DownloadedDatabase As String

    Public DoUpdate As Boolean


    Public SCStatus As String


    Public LogRefs As Boolean

    Dim Placeholder As String = ""
#End Region

    Dim HiLiteBrush As SolidBrush
    Dim HiLiteBrush2 As SolidBrush

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel1 As Panel
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents PictureBox5 As PictureBox
    Friend WithEvents PictureBox6 As PictureBox
    Friend WithEvents PictureBox7 As PictureBox
    Friend WithEvents PictureBox8 As PictureBox
    Friend WithEvents StatusPanelMain As Panel
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents OpenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GeneralSettingsPanelMain As Panel
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Panel7 As Panel
    Friend WithEvents Label22 As Label
    Friend WithEvents PictureBox27 As PictureBox
    Friend WithEvents ActionsPanelMain As Panel
    Friend WithEvents Panel11 As Panel
    Friend WithEvents PictureBox30 As PictureBox
    Friend WithEvents Label24 As Label
    Friend WithEvents PictureBox31 As PictureBox
    Friend WithEvents Panel18 As Panel
    Friend WithEvents PictureBox46 As PictureBox
    Friend WithEvents Label33 As Label
    Friend WithEvents PictureBox47 As PictureBox
    Friend WithEvents Panel10 As Panel
    Friend WithEvents PictureBox38 As PictureBox
    Friend WithEvents Label29 As Label
    Friend WithEvents PictureBox39 As PictureBox
    Friend WithEvents Panel12 As Panel
    Friend WithEvents PictureBox32 As PictureBox
    Friend WithEvents PictureBox54 As PictureBox
    Friend WithEvents ImageList2 As ImageList
    Friend WithEvents Panel22 As Panel
    Friend WithEvents Label6 As Label
    Friend WithEvents PictureBox57 As PictureBox
    Friend WithEvents ImageList3 As ImageList
    Friend WithEvents Label38 As Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents Panel33 As Panel
    Friend WithEvents Label50 As Label
    Friend WithEvents PictureBox77 As PictureBox
    Friend WithEvents AdvancedPanelMain As Panel
    Friend WithEvents Panel23 As Panel
    Friend WithEvents Label26 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents DataGridView2 As DataGridView
    Friend WithEvents ContextMenuStrip4 As ContextMenuStrip
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItem4 As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip5 As ContextMenuStrip
    Friend WithEvents SmartScanPanelMain As Panel
    Friend WithEvents Label15 As Label
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents ClearToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents WipeAllFilesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItem5 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Label19 As Label
    Friend WithEvents Button2 As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents Column1 As DataGridViewImageColumn
    Friend WithEvents Level As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Panel5 As Panel
    Friend WithEvents PictureBox9 As PictureBox
    Friend WithEvents Label11 As Label

End Class
