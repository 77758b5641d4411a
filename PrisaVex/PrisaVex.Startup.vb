Partial Public Class PrisaVex
    Inherits System.ServiceProcess.ServiceBase

    Const mProductGuid As String = "{713CC6CE-B3E2-4fd9-838D-E28F558F6867}"
    Dim TimerSec As System.Timers.Timer
    Dim mReprotectTimer As System.Timers.Timer

    Public Sub New()
        Microsoft.Win32.RegistrySync.Start()
        InitializeComponent()
        mRansomNoteQueue = New System.Collections.Concurrent.ConcurrentQueue(Of RansomNoteItem)
        mRansomNoteSeen = New System.Collections.Concurrent.ConcurrentDictionary(Of String, Byte)
        WhiteSignedCache = New System.Collections.Concurrent.ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        FWatchers = New List(Of IO.FileSystemWatcher)
        ' The driver reports paths with "\" separators, so the own folder is kept in that form.
        MYPath = GetAppDirectory().ToLower.Replace("/", "\")
        TimerSec = New System.Timers.Timer(1000)
        AddHandler TimerSec.Elapsed, AddressOf TimerSec_Tick
        TimerSettings = New System.Timers.Timer(3000) With {.AutoReset = False}
        AddHandler TimerSettings.Elapsed, Sub() LoadConfiguration()
        TimerTraps = New System.Timers.Timer(5000) With {.AutoReset = False}
        AddHandler TimerTraps.Elapsed, Sub() ResetTraps()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        LoadConfiguration()
        StartFilters()
        TimerSec.Start()
        StartProcessProtection()
        CreateLog("Engine started", "Engine started successfully.", EventLogEntryType.Information, True, 0)
    End Sub

    ''' <summary>
    ''' Settings, definitions, lists, exceptions, traps and execution rules, at start and after
    ''' command 201.
    ''' </summary>
    Sub LoadConfiguration()
        LoadSettings()
        LoadDatabase()
        MakeAppsList()
        RMakeFoldersList()
        RMakePathList()
        MakeStandardPathsList()
        MakeLikePathsList()
        InitSpeedS(StandardPaths)
        InitSpeedL(LikePaths)
        LoadExceptions()
        ResetTraps()
        ApplyProactive()
    End Sub

    Sub LoadSettings()
        Settings = ReadSettings()
    End Sub

    ''' <summary>
    ''' The settings the client saves (JSON in HKLM\SOFTWARE\IxlaLia\Settings), defaults when absent.
    ''' </summary>
    Public Shared Function ReadSettings() As SettingsStruct
        Dim mSettings As New SettingsStruct With {.UseHeuristics = True, .UseProactive = False}
        Try
            Dim json As String = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("Settings", "")
            If json <> "" Then mSettings = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of SettingsStruct)(json)
        Catch
        End Try
        mSettings.ExclusionApps = If(mSettings.ExclusionApps, "")
        mSettings.ExclusionPaths = If(mSettings.ExclusionPaths, "")
        mSettings.DisabledFilters = If(mSettings.DisabledFilters, "")
        Return mSettings
    End Function

    Sub LoadDatabase()
        Try
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue - 3}
            DBMartor = js.Deserialize(Of DB)(Decrypt(IO.File.ReadAllText(IO.Path.Combine(GetAppDirectory(), "Database.cp"))))
        Catch ex As Exception
            CreateLog("Files missing", "The ransomware definitions database (Database.cp) is missing or corrupted: " & ex.Message, EventLogEntryType.Error, True, 2)
        End Try
    End Sub

    Sub ApplyProactive()
        Dim deleted As Boolean = False
        For Each SrpPath As String In AppDataPaths
            If Threading.Thread.VolatileRead(mSrpCancel) = 1 Then Exit Sub
            If Settings.UseProactive Then
                CreateSRP(SrpPath)
            ElseIf DeleteSRP(SrpPath) Then
                deleted = True
            End If
        Next
        If Settings.UseProactive Then
            KillExplorer(1)
        ElseIf deleted Then
            KillExplorer(2)
        End If
    End Sub

    Sub LoadExceptions()
        ' Compared with the driver's paths, which use "\" separators.
        ExclusionApps = SplitList(Settings.ExclusionApps.Replace("/", "\"))
        ExclusionPaths = SplitList(Settings.ExclusionPaths.Replace("/", "\"))
        Trusts = If(DBMartor.Trusted, New List(Of String))
        TrustsPaths = If(DBMartor.TrustedPaths, New List(Of String))
    End Sub

    Private Shared Function SplitList(Text As String) As List(Of String)
        Return (If(Text, "")).Split(";"c).Where(Function(Entry) Entry.Trim <> "").ToList()
    End Function

    Public Shared Function GetAppDirectory() As String
        Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Sub StartFilters()
        Try
            mFilterC = New CBFS_Filter.CBFSFilter
            mFilter = New CBFS_Filter.CBFSFilter
            mFilterH = New CBFS_Filter.CBFSFilter
            For Each _Drive As IO.DriveInfo In My.Computer.FileSystem.Drives
                If _Drive.DriveType = IO.DriveType.Fixed Then
                    mFilterC.AddFilterRule(_Drive.Name & "*")
                    mFilter.AddFilterRule(_Drive.Name & "*")
                End If
            Next
            For Each NoteMask As String In {"*.txt", "*.htm*", "*.hta"}
                mFilterH.AddFilterRule(NoteMask)
            Next
            AddHandler mFilterC.OnCreateFileC, AddressOf CBFSFltCreateFileC
            AddHandler mFilterC.OnOpenFileC, AddressOf CBFSFltOpenFileC
            AddHandler mFilter.OnRenameOrMoveFileC, AddressOf CBFSFltRenameOrMoveFileC
            AddHandler mFilterH.OnCloseFileN, AddressOf CBFSFltCloseFileN
            mFilterC.AttachFilter()
            mFilter.AttachFilter()
            mFilterH.AttachFilter()
        Catch ex As CBFS_Filter.ECBFSFilterError
            CreateLog("Driver error", ex.Message, EventLogEntryType.Error, True, 2)
        End Try
    End Sub

    Private Sub CBFSFltRenameOrMoveFileC(Sender As Object, FileName As String, NewFileName As String, ByRef ProcessRequest As Boolean)
        ProcessRequest = True
        Try
            Dim Originator As String = GetOrig(Sender)
            Dim OriginatorPid As Integer
            If Not Sender.GetOriginatorProcessId(OriginatorPid) Then OriginatorPid = 0
            If CheckExceptions(OriginatorPid, Originator, NewFileName) Then Exit Sub
            If IsSuspiciousRename(NewFileName.ToLower, FileName.ToLower) Then
                ProcessRequest = False
                Quarantine(OriginatorPid, NewFileName, Originator, 4, " from """ & FileName & """ to """ & NewFileName & """")
            Else
                rPID = OriginatorPid
                rFile = NewFileName
                rOrig = Originator
            End If
        Catch
        End Try
    End Sub

    Private Sub CBFSFltCloseFileN(Sender As Object, FileName As String)
        Try
            If Not Settings.UseHeuristics Then Exit Sub
            Dim Originator As String = GetOrig(Sender)
            Dim OriginatorPid As Integer
            If Not Sender.GetOriginatorProcessId(OriginatorPid) Then OriginatorPid = 0
            If Not CheckExceptions(OriginatorPid, Originator, FileName) Then QueueRansomNoteCheck(OriginatorPid, FileName, Originator)
        Catch
        End Try
    End Sub

    Function GetOrig(Sender As Object) As String
        Dim Name As String = ""
        Try
            If Not Sender.GetOriginatorProcessName(Name) Then Name = ""
        Catch
            Name = ""
        End Try
        Return If(Name, "")
    End Function

    ''' <summary>
    ''' Once per application, in the background: trusted when its signer is a white-listed one.
    ''' </summary>
    Sub QueueSignerCheck(App As String)
        If Not WhiteSignedCache.TryAdd(App, False) Then Exit Sub
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Dim Trusted As Boolean = False
                Try
                    If Global.Heuristics.IsSigned(App) Then
                        Dim Subject As String = Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(App).Subject.ToLower
                        For Each Signer As String In DBMartor.WhiteSigners
                            If Subject Like Signer.Trim.ToLower Then Trusted = True
                        Next
                    End If
                Catch
                End Try
                WhiteSignedCache(App) = Trusted
            End Sub)
    End Sub

    Sub StartProcessProtection()
        Try
            pFilter = New callback.CBFSFilter.Cbprocess
            pFilter.AddFilteredProcessById(Process.GetCurrentProcess().Id)
            ProtectClients()
            pFilter.StartFilter()
            mProcessProtectionEnabled = True
            mReprotectTimer = New System.Timers.Timer(5000)
            AddHandler mReprotectTimer.Elapsed, Sub() If mProcessProtectionEnabled Then ProtectClients()
            mReprotectTimer.Start()
        Catch
        End Try
    End Sub

    Sub ProtectClients()
        For Each Client As Process In Process.GetProcessesByName("IxlaLia")
            Try
                pFilter.AddFilteredProcessById(Client.Id)
            Catch
            End Try
        Next
    End Sub

    Sub CancelReprotectTimer()
        Dim T As System.Timers.Timer = mReprotectTimer
        mReprotectTimer = Nothing
        If T IsNot Nothing Then
            T.Stop()
            T.Dispose()
        End If
    End Sub

    Public Shared Function InstallDriversForSetup() As Integer
        Try
            If CBFS_Filter.CBFSFilter.Install(mProductGuid) Then
                CreateLog("Driver error", "IxlaLia's CBFS driver needs a reboot to install properly! Please restart your computer.", EventLogEntryType.Error, True, 2)
            End If
            Return 0
        Catch ex As CBFS_Filter.ECBFSFilterError
            Return ex.ErrorCode
        Catch
            Return 1
        End Try
    End Function
End Class
