Public Class EngineTests
    <Fact>
    Public Sub EncryptIsTheInverseOfDecrypt()
        Dim Secret As String = "C:\Users\ana\dosar ă.docx|638700000000000000"
        Dim Cipher As String = PrisaVex.PrisaVex.Encrypt(Secret)
        Assert.NotEqual(Secret, Cipher)
        Convert.FromBase64String(Cipher)
        Assert.Equal(Secret, PrisaVex.PrisaVex.Decrypt(Cipher))
    End Sub

    <Fact>
    Public Sub DecryptHandsBackTextThatIsNotBase64()
        Assert.Equal("{""version"":""1""}", PrisaVex.PrisaVex.Decrypt("{""version"":""1""}"))
    End Sub

    <Fact>
    Public Sub MakeConditionMatchesEachModeOfTheLikeList()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.InitSpeedS(New List(Of String))
        Engine.InitSpeedL(New List(Of String) From {"*.LOCKY", "c:\temp\*", "*\decrypt*", "readme.txt", "*\how?to*.html"})
        Assert.True(Engine.MakeCondition("D:\Poze\vara.jpg.locky"))
        Assert.True(Engine.MakeCondition("C:\Temp\x.bin"))
        Assert.True(Engine.MakeCondition("e:\a\Decrypt_files\b.doc"))
        Assert.True(Engine.MakeCondition("README.TXT"))
        Assert.True(Engine.MakeCondition("c:\x\how_to_restore.html"))
        Assert.False(Engine.MakeCondition("c:\x\readme.txt"))
        Assert.False(Engine.MakeCondition("c:\x\how_to_restore.htm"))
    End Sub

    <Fact>
    Public Sub MakeConditionChecksTheStandardListOnlyForCreations()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.InitSpeedS(New List(Of String) From {"*.wncry"})
        Engine.InitSpeedL(New List(Of String))
        Assert.False(Engine.MakeCondition("c:\a\b.wncry", False))
        Assert.True(Engine.MakeCondition("c:\a\b.wncry", True))
    End Sub

    <Fact>
    Public Sub MakeConditionNeverFlagsMinifiedCssRecycleBinOrFailedDownloads()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.InitSpeedS(New List(Of String) From {"*"})
        Engine.InitSpeedL(New List(Of String) From {"*"})
        Assert.True(Engine.MakeCondition("c:\a\b.txt", True))
        Assert.False(Engine.MakeCondition("c:\site\app.min.css", True))
        Assert.False(Engine.MakeCondition("c:\$Recycle.Bin\S-1-5\x.doc", True))
        Assert.False(Engine.MakeCondition("c:\downloads\setup.exe.download.error", True))
    End Sub
End Class

Public Class EngineJobTests
    <Fact>
    Public Sub ACreationMatchingAStandardPatternIsDeniedAndTheFileGoes()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.LoadSettings()
        Engine.LoadExceptions()
        Engine.InitSpeedS(New List(Of String) From {"*.locky"})
        Engine.InitSpeedL(New List(Of String))
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "engine-create-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim Filter As New CBFS_Filter.CBFSFilter
        Filter.AddFilterRule(Folder & "/*")
        Join(Engine, Filter, "OnCreateFileC", "CBFSFltCreateFileC")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "photo.jpg.locky"), "x")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "photo.jpg"), "x")
        Filter.Dispatch(&H100UI, 0, IO.Path.Combine(Folder, "photo.jpg.locky"))
        Filter.Dispatch(&H100UI, 0, IO.Path.Combine(Folder, "photo.jpg"))
        Assert.Equal({"photo.jpg"}, IO.Directory.GetFiles(Folder).Select(Function(F) IO.Path.GetFileName(F)).ToArray())
    End Sub
End Class

Public Class EngineRuleTests
    Private Shared Function NewEngine(Optional Exclusions As String = "") As PrisaVex.PrisaVex
        Dim Engine As New PrisaVex.PrisaVex
        Engine.Settings = New PrisaVex.PrisaVex.SettingsStruct With {.UseHeuristics = True, .ExclusionApps = "c:\tools\backup.exe;", .ExclusionPaths = Exclusions, .DisabledFilters = ""}
        Engine.LoadExceptions()
        Engine.InitSpeedS(New List(Of String) From {"*.wncry"})
        Engine.InitSpeedL(New List(Of String) From {"*.locky"})
        Return Engine
    End Function

    Friend Shared Function Logged(Source As String) As Integer
        Using Log As New EventLog("IxlaLia")
            Return Log.Entries.Cast(Of EventLogEntry)().Count(Function(E) E.Source = Source)
        End Using
    End Function

    <Fact>
    Public Sub WithoutTheDriverTheFiltersLogADriverErrorUntilSetupInstallsIt()
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\CBFSFilterStandIn").DeleteValue("Driver", False)
        Dim Before As Integer = Logged("Driver error")
        NewEngine().StartFilters()
        Assert.Equal(Before + 1, Logged("Driver error"))
        Assert.Equal(0, PrisaVex.PrisaVex.InstallDriversForSetup())
        Assert.Equal(CInt(PrisaVex.PrisaVex.DriverStatus.Running), CBFS_Filter.CBFSFilter.GetDriverStatus("{713CC6CE-B3E2-4fd9-838D-E28F558F6867}"))
    End Sub

    <Fact>
    Public Sub CheckExceptionsTrustsSignersTrustedPatternsAndWhiteLists()
        Dim Engine As PrisaVex.PrisaVex = NewEngine("D:\Work\;")
        Engine.Trusts = New List(Of String) From {"c:\windows\*"}
        Engine.TrustsPaths = New List(Of String) From {"*\appdata\local\temp\*"}
        Engine.WhiteSignedCache.TryAdd("c:\signed\tool.exe", True)
        Assert.True(Engine.CheckExceptions(1, "c:\signed\tool.exe", "e:\x.locky"))
        Assert.True(Engine.CheckExceptions(1, "C:\Windows\System32\cmd.exe", "e:\x.locky"))
        Assert.True(Engine.CheckExceptions(1, "C:\TOOLS\BACKUP.EXE", "e:\x.locky"))
        Assert.True(Engine.CheckExceptions(1, "e:\evil.exe", "d:\work\sub\x.locky"))
        Assert.True(Engine.CheckExceptions(1, "e:\evil.exe", "C:\Users\a\AppData\Local\Temp\x.locky"))
        Assert.False(Engine.CheckExceptions(1, "e:\evil.exe", "d:\workers\x.locky"))
        Assert.True(NewEngine("D:\Work;").CheckExceptions(1, "e:\evil.exe", "d:\work\x.locky"))
        Assert.False(NewEngine("D:\Work;").CheckExceptions(1, "e:\evil.exe", "d:\workers\x.locky"))
        Assert.False(Engine.CheckExceptions(1, "c:\tools\backup.exe.bak", Nothing))
    End Sub

    <Fact>
    Public Sub IsSuspiciousCreationNeverFlagsLogTempBackupOrPlusNames()
        Dim Engine As PrisaVex.PrisaVex = NewEngine()
        Assert.True(Engine.IsSuspiciousCreation("c:\docs\a.doc.wncry"))
        Assert.True(Engine.IsSuspiciousCreation("c:\docs\a.doc.locky"))
        For Each Name As String In {"c:\logs\a.wncry", "c:\temp\a.wncry", "c:\backup\a.wncry", "c:\a.wncry.log", "c:\a.wncry.tmp", "c:\a.wncry.bak", "c:\a+++.wncry", "c:\$recycle.bin\a.wncry"}
            Assert.False(Engine.IsSuspiciousCreation(Name), Name)
        Next
    End Sub

    <Fact>
    Public Sub IsSuspiciousRenameFlagsLikePatternsAndCountsRenamesInOneFolder()
        Dim Engine As PrisaVex.PrisaVex = NewEngine()
        Assert.True(Engine.IsSuspiciousRename("c:\docs\a.doc.locky", "c:\docs\a.doc"))
        Assert.False(Engine.IsSuspiciousRename("c:\temp\x\a0.enc", "c:\temp\x\a0.doc"))
        Assert.Equal(0, Engine.Renames)
        For i As Integer = 1 To 6
            Assert.False(Engine.IsSuspiciousRename("c:\temp\x\a" & i & ".enc", "c:\temp\x\a" & i & ".doc"))
        Next
        Assert.Equal(6, Engine.Renames)
        Assert.Contains("from ""c:\temp\x\a6.doc"" to ""c:\temp\x\a6.enc""", Engine.RenamesLog)
        ' A move to another folder, a name without extension and a rename without markers reset the count.
        Assert.False(Engine.IsSuspiciousRename("c:\temp\y\a7.enc", "c:\temp\x\a7.doc"))
        Assert.Equal(0, Engine.Renames)
        Engine.Renames = 3
        Assert.False(Engine.IsSuspiciousRename("c:\docs\a8.enc", "c:\docs\a8.doc"))
        Assert.Equal(0, Engine.Renames)
        Engine.Settings = New PrisaVex.PrisaVex.SettingsStruct With {.UseHeuristics = False}
        Engine.Renames = 3
        Assert.False(Engine.IsSuspiciousRename("c:\temp\x\a9.enc", "c:\temp\x\a9.doc"))
        Assert.Equal(3, Engine.Renames)
    End Sub
End Class

Public Class EngineServiceTests
    <Fact>
    Public Sub MissingDefinitionsAreLoggedCommand202ReloadsTheWhiteListsAndAStopIsLogged()
        Dim Engine As New PrisaVex.PrisaVex
        Dim Before As Integer = EngineRuleTests.Logged("Files missing")
        Engine.LoadDatabase()
        Assert.Equal(Before + 1, EngineRuleTests.Logged("Files missing"))
        Engine.Settings = New PrisaVex.PrisaVex.SettingsStruct With {.ExclusionApps = "", .ExclusionPaths = "", .DisabledFilters = ""}
        Engine.LoadExceptions()
        Engine.Settings.ExclusionApps = "c:\tools\backup.exe;"
        Assert.False(Engine.CheckExceptions(1, "c:\tools\backup.exe", "e:\x.locky"))
        Service(Engine, "OnCustomCommand", 202)
        Assert.True(Engine.CheckExceptions(1, "c:\tools\backup.exe", "e:\x.locky"))
        Before = EngineRuleTests.Logged("Engine stopped")
        Service(Engine, "OnStop")
        Assert.Equal(Before + 1, EngineRuleTests.Logged("Engine stopped"))
    End Sub

    ' Calls a service entry point as the service control manager does.
    Private Shared Sub Service(Engine As PrisaVex.PrisaVex, Name As String, ParamArray Args As Object())
        GetType(PrisaVex.PrisaVex).GetMethod(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Engine, Args)
    End Sub
End Class

Public Class EngineFilterTests
    <Fact>
    Public Sub ARenameToALikePatternIsUndoneAndATrapFolderCreationDenied()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.Settings = New PrisaVex.PrisaVex.SettingsStruct With {.UseHeuristics = True, .ExclusionApps = "", .ExclusionPaths = "", .DisabledFilters = ""}
        Engine.LoadExceptions()
        Engine.InitSpeedS(New List(Of String))
        Engine.InitSpeedL(New List(Of String) From {"*.locky"})
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "engine-rename-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "___IxlaLia_Trap_Folder"))
        Dim Filter As New CBFS_Filter.CBFSFilter
        Filter.AddFilterRule(Folder & "/*")
        Join(Engine, Filter, "OnRenameOrMoveFileC", "CBFSFltRenameOrMoveFileC")
        Join(Engine, Filter, "OnCreateFileC", "CBFSFltCreateFileC")
        IO.File.WriteAllText(IO.Path.Combine(Folder, "a.doc.locky"), "x")
        Filter.Dispatch(&H10000000UI, 0, IO.Path.Combine(Folder, "a.doc"), IO.Path.Combine(Folder, "a.doc.locky"))
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "a.doc")))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "a.doc.locky")))
        Dim Bait As String = IO.Path.Combine(Folder, "___IxlaLia_Trap_Folder", "note.txt")
        IO.File.WriteAllText(Bait, "x")
        Filter.Dispatch(&H100UI, 0, Bait)
        Assert.False(IO.File.Exists(Bait))
    End Sub
End Class

Public Class EngineQuarantineTests
    Private Shared Function GonePid() As Integer
        Dim Gone As Process = Process.Start(New ProcessStartInfo("true") With {.UseShellExecute = False})
        Gone.WaitForExit()
        Return Gone.Id
    End Function

    Private Shared Function Message() As String
        Return Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("MSG", "")
    End Function

    <Fact>
    Public Sub QuarantineFileMovesAFileIntoTheVaultOrReportsNothingDone()
        Dim Engine As New PrisaVex.PrisaVex
        Dim Sample As String = IO.Path.Combine(IO.Path.GetTempPath(), "q-" & Guid.NewGuid().ToString("N") & ".exe")
        IO.File.WriteAllText(Sample, "sample")
        Assert.Equal(1, Engine.QuarantineFile(Sample, 5))
        Assert.False(IO.File.Exists(Sample))
        Using Vault As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\Vault")
            Dim Record As String = Vault.GetValueNames().Single(Function(N) PrisaVex.PrisaVex.Decrypt(Vault.GetValue(N)).StartsWith(Sample & "|"))
            Assert.Equal("sample", IO.File.ReadAllText(IO.Path.Combine(PrisaVex.PrisaVex.GetAppDirectory(), "Vault", Record)))
            Vault.DeleteValue(Record)
            IO.File.Delete(IO.Path.Combine(PrisaVex.PrisaVex.GetAppDirectory(), "Vault", Record))
        End Using
        Assert.Equal(3, Engine.QuarantineFile(Sample, 5))
    End Sub

    <Fact>
    Public Sub AsyncQuarantineReportsBlockedAttemptsAndDeletedNotes()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.LoadSettings()
        Engine.LoadExceptions()
        Dim Missing As String = "/nowhere/" & Guid.NewGuid().ToString("N") & ".exe"
        Engine.AsyncQuarantine(GonePid(), "c:\d\a.wncry", Missing, 5)
        Assert.Equal("1Scanning engine detected suspicious file creation ""c:\d\a.wncry"" attempted by process """ & Missing & """." & vbCrLf & "IxlaLia blocked this attempt" & vbCrLf, Message())
        Engine.AsyncQuarantine(GonePid(), "c:\d\b.locky", Missing, 4, " from ""c:\d\b"" to ""c:\d\b.locky""")
        Assert.StartsWith("1Scanning engine detected suspicious file rename attempted by process """ & Missing & """ from ""c:\d\b"" to ""c:\d\b.locky"".", Message())
        Dim Note As String = IO.Path.Combine(IO.Path.GetTempPath(), "note-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(Note, "send bitcoin")
        Engine.AsyncQuarantine(GonePid(), Note, Missing, 0)
        Assert.False(IO.File.Exists(Note))
        Assert.Contains("Actions taken: " & vbCrLf & vbTab & "- file """ & Note & """ was deleted.", Message())
    End Sub
End Class

Public Class EngineHeuristicsTests
    ' A copy of sleep in a folder of its own: the program the engine kills and quarantines.
    Private Shared Function StartSuspect(Folder As String) As Process
        Dim Image As String = IO.Path.Combine(Folder, "suspect")
        IO.File.Copy("/bin/sleep", Image)
        Dim Suspect As Process = Process.Start(New ProcessStartInfo(Image, "30") With {.UseShellExecute = False})
        Threading.Thread.Sleep(200)
        Return Suspect
    End Function


    Private Shared Sub WaitFor(Done As Func(Of Boolean))
        For i As Integer = 1 To 100
            If Done() Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Private Shared Sub ForgetVaultRecords(Image As String)
        Using Vault As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\Vault")
            For Each Name As String In Vault.GetValueNames()
                If PrisaVex.PrisaVex.Decrypt(Vault.GetValue(Name)).StartsWith(Image & "|") Then Vault.DeleteValue(Name)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ARansomNoteAndAMultirenameGetTheWriterKilledAndQuarantined()
        Dim Engine As New PrisaVex.PrisaVex
        Engine.LoadSettings()
        Engine.Settings = New PrisaVex.PrisaVex.SettingsStruct With {.UseHeuristics = True, .ExclusionApps = "", .ExclusionPaths = "", .DisabledFilters = ""}
        Engine.LoadExceptions()
        Engine.InitSpeedS(New List(Of String))
        Engine.InitSpeedL(New List(Of String))
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "temp-heuristics-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim Filter As New CBFS_Filter.CBFSFilter
        Filter.AddFilterRule("*.txt")
        Filter.AddFilterRule(Folder & "/*")
        Join(Engine, Filter, "OnCloseFileN", "CBFSFltCloseFileN")
        Join(Engine, Filter, "OnRenameOrMoveFileC", "CBFSFltRenameOrMoveFileC")

        Dim Suspect As Process = StartSuspect(Folder)
        Dim Note As String = IO.Path.Combine(Folder, "READ_ME.txt")
        IO.File.WriteAllText(Note, "Your files are encrypted. Pay in Bitcoin.")
        Filter.Dispatch(&H8UI, Suspect.Id, Note)
        Engine.TimerSec_Tick(Nothing, EventArgs.Empty)
        WaitFor(Function() Suspect.HasExited AndAlso Not IO.File.Exists(Note))
        Assert.True(Suspect.HasExited)
        Assert.False(IO.File.Exists(Note))
        WaitFor(Function() CStr(Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("MSG", "")).Contains("- file """ & Note & """ was deleted."))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "suspect")))
        ForgetVaultRecords(IO.Path.Combine(Folder, "suspect"))

        Suspect = StartSuspect(Folder)
        For i As Integer = 0 To 6
            IO.File.WriteAllText(IO.Path.Combine(Folder, "photo" & i & ".jpg.enc"), "x")
            Filter.Dispatch(&H10000000UI, Suspect.Id, IO.Path.Combine(Folder, "photo" & i & ".jpg"), IO.Path.Combine(Folder, "photo" & i & ".jpg.enc"))
        Next
        Assert.Equal(6, Engine.Renames)
        Engine.TimerSec_Tick(Nothing, EventArgs.Empty)
        WaitFor(Function() Suspect.HasExited)
        Assert.True(Suspect.HasExited)
        WaitFor(Function() CStr(Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("MSG", "")).Contains("multirename"))
        Assert.Contains("Heuristic engine detected multirename suspicious activity", CStr(Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("MSG", "")))
        ForgetVaultRecords(IO.Path.Combine(Folder, "suspect"))
    End Sub

    <Fact>
    Public Sub ExecutionRulesAreCreatedFoundAndDeleted()
        Dim Engine As New PrisaVex.PrisaVex
        Dim Rule As String = "C:\Users\" & Guid.NewGuid().ToString("N") & "\AppData\*.exe"
        Assert.True(Engine.CreateSRP(Rule))
        Assert.False(Engine.CreateSRP(Rule))
        Assert.NotEqual("", Engine.CheckifExistsSRP(Rule.ToUpper))
        Assert.True(Engine.DeleteSRP(Rule))
        Assert.Equal("", Engine.CheckifExistsSRP(Rule))
        Assert.False(Engine.DeleteSRP(Rule))
    End Sub

    <Fact>
    Public Sub OnlyADeletionInATrapFolderRestartsTheTrapReset()
        Dim Engine As New PrisaVex.PrisaVex
        Dim Drive As String = IO.Path.Combine(IO.Path.GetTempPath(), "traps-" & Guid.NewGuid().ToString("N")) & "/"
        IO.Directory.CreateDirectory(Drive)
        IO.File.WriteAllText(Drive & "other.txt", "x")
        Engine.TrapFolder(Drive)
        Try
            Engine.FWatchers(0).EnableRaisingEvents = True
            IO.File.Delete(Drive & "other.txt")
            Threading.Thread.Sleep(1500)
            Assert.False(Engine.TimerTraps.Enabled)
            IO.File.Delete(Drive & "___IxlaLia_Trap_Folder/dummy.txt")
            WaitFor(Function() Engine.TimerTraps.Enabled)
            Assert.True(Engine.TimerTraps.Enabled)
        Finally
            Engine.TimerTraps.Enabled = False
            Engine.FWatchers(0).Dispose()
        End Try
    End Sub
End Class

Friend Module StandIn
    ' Joins one of the engine's private filter handlers to an event of the filter stand-in, as StartFilters does.
    Friend Sub Join(Engine As PrisaVex.PrisaVex, Filter As CBFS_Filter.CBFSFilter, EventName As String, Handler As String)
        Dim Info As Reflection.EventInfo = Filter.GetType().GetEvent(EventName)
        Info.AddEventHandler(Filter, [Delegate].CreateDelegate(Info.EventHandlerType, Engine, Handler))
    End Sub
End Module
