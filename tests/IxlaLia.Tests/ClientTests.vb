<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ClientTests
    <Fact>
    Public Sub SwitchPanelsShowsExactlyOneMainPanel()
        Using Window As New Global.IxlaLia.Form1
            Window.Show()
            Dim MainPanels As Panel() = {Window.StatusPanelMain, Window.GeneralSettingsPanelMain, Window.ActionsPanelMain, Window.AdvancedPanelMain, Window.SmartScanPanelMain, Window.LogPanelMain}
            For Each Shown As Panel In MainPanels
                Window.SwitchPanels(Shown)
                Assert.Equal({Shown}, MainPanels.Where(Function(P) P.Visible).ToArray())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ASecondStartsUpBringsTheWindowToNormal()
        Using Window As New Global.IxlaLia.Form1
            Window.Show()
            Window.WindowState = FormWindowState.Minimized
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").SetValue("MSG", "UP")
            Window.StatusCheck()
            Assert.Equal(FormWindowState.Normal, Window.WindowState)
            Assert.Equal("", Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("MSG", "x"))
        End Using
    End Sub
End Class

Public Class ServiceControlTests
    Private Shared ReadOnly Record As String = IO.Path.Combine(IO.Path.GetTempPath(), "scm", "PrisaVex.svc")
    Private Shared ReadOnly Control As String = IO.Path.Combine(IO.Path.GetTempPath(), "scm", "PrisaVex.ctl")

    ' Runs Check with the service control record of a host whose pid is HostPid, then puts the record back.
    Private Shared Sub WithHost(HostPid As Integer, Check As Action(Of Global.IxlaLia.Form1))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Record))
        Dim Saved As String = If(IO.File.Exists(Record), IO.File.ReadAllText(Record), Nothing)
        Try
            IO.File.WriteAllLines(Record, {HostPid.ToString(), "/nowhere/PrisaVex.exe", "/nowhere/scm.exe"})
            IO.File.Delete(Control)
            Using Window As New Global.IxlaLia.Form1
                Check(Window)
            End Using
        Finally
            IO.File.Delete(Control)
            If Saved Is Nothing Then IO.File.Delete(Record) Else IO.File.WriteAllText(Record, Saved)
        End Try
    End Sub

    <Fact>
    Public Sub StatusCheckShowsARunningEngine()
        WithHost(Process.GetCurrentProcess().Id, Sub(Window)
                                                     Window.StatusCheck()
                                                     Assert.Equal("Running", Window.Label56.Text)
                                                     Assert.Equal("You are protected", Window.Label55.Text)
                                                     Assert.Equal("Stop", Window.PictureBox66.Tag)
                                                 End Sub)
    End Sub

    <Fact>
    Public Sub StatusCheckShowsAStoppedEngine()
        Dim Gone As Process = Process.Start(New ProcessStartInfo("true") With {.UseShellExecute = False})
        Gone.WaitForExit()
        WithHost(Gone.Id, Sub(Window)
                              Window.StatusCheck()
                              Assert.Equal("Stopped", Window.Label56.Text)
                              Assert.Equal("You are at risk", Window.Label55.Text)
                              Assert.Equal("Start", Window.PictureBox66.Tag)
                          End Sub)
    End Sub

    <Fact>
    Public Sub CallServiceSavesTheSettingsAndSendsCommand201()
        KeepingSettings(Sub() WithHost(Process.GetCurrentProcess().Id, Sub(Window)
                                                                           Window.Settings.ExclusionPaths = "/srv/data;"
                                                                           Window.CallService()
                                                                           Assert.Equal({"201"}, IO.File.ReadAllLines(Control))
                                                                           Assert.Contains("""ExclusionPaths"":""/srv/data;""", SavedSettings())
                                                                       End Sub))
    End Sub
End Class

Public Class QuarantineListTests
    <Fact>
    Public Sub RefreshQuarantineListsTheThreeRecordFormatsOncePerFile()
        Dim Id As String = Guid.NewGuid().ToString("N")
        Dim Quarantined As String = "c:\q" & Id & "\a.exe", Locked As String = "c:\q" & Id & "\b.exe", Blocked As String = "c:\q" & Id & "\c.exe"
        Dim Records As New Dictionary(Of String, String) From {
            {"{" & Id & "-1}", PrisaVex.PrisaVex.Encrypt(Quarantined & "|" & New Date(2026, 1, 1).Ticks)},
            {PrisaVex.PrisaVex.Encrypt(Quarantined), PrisaVex.PrisaVex.Encrypt("LOCK|" & New Date(2026, 1, 2).Ticks)},
            {PrisaVex.PrisaVex.Encrypt(Locked), PrisaVex.PrisaVex.Encrypt("LOCK|" & New Date(2026, 1, 3).Ticks)},
            {"{" & Id & "-2}", PrisaVex.PrisaVex.Encrypt("SRP|" & New Date(2026, 1, 4).Ticks & "|" & Blocked)}}
        Dim Vault As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\Vault")
        Try
            For Each Record In Records
                Vault.SetValue(Record.Key, Record.Value)
            Next
            Using Window As New Global.IxlaLia.Form1
                Window.RefreshQuarantine()
                Dim Rows = Window.DataGridView2.Rows.Cast(Of DataGridViewRow)().Where(Function(R) R.Cells(1).Value.ToString().Contains(Id)).Select(Function(R) R.Cells(1).Value & "|" & R.Cells(2).Value).ToList()
                Assert.Equal(New List(Of String) From {Blocked & "|Execution blocked", Locked & "|Security locked", Quarantined & "|Quarantined"}, Rows)
            End Using
        Finally
            Using Fresh As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\Vault")
                For Each Record In Records
                    Fresh.DeleteValue(Record.Key, False)
                Next
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub WhiteListChecksMatchPathsUnderAnEntryAndApplicationsExactly()
        Using Window As New Global.IxlaLia.Form1
            Window.Settings.ExclusionPaths = "D:\Work\;"
            Window.Settings.ExclusionApps = "c:\tools\backup.exe;"
            Assert.True(Window.IsInWhitePath("d:\work\sub"))
            Assert.False(Window.IsInWhitePath("D:\"))
            Assert.False(Window.IsInWhitePath("d:\workshop\sub"))
            Assert.False(Window.IsInWhitePath("e:\work"))
            Assert.True(Window.IsInWhiteApp("C:\Tools\Backup.exe"))
            Assert.False(Window.IsInWhiteApp("c:\tools"))
        End Using
    End Sub
End Class

Public Class EventLogMenuTests
    ' The items ContextMenuStrip5 builds when it opens on a log row holding Message.
    Private Shared Function MenuFor(Window As Global.IxlaLia.Form1, Source As String, Message As String) As String()
        Window.DataGridView1.Rows.Clear()
        Window.DataGridView1.Rows.Add(New Object() {Nothing, "Threat detected", "2026-12-16 10:00:00", Source, Message})
        Window.DataGridView1.CurrentCell = Window.DataGridView1(1, 0)
        GetType(Global.IxlaLia.Form1).GetMethod("ContextMenuStrip5_Opening", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Window, {Window.ContextMenuStrip5, New ComponentModel.CancelEventArgs()})
        Return Window.ContextMenuStrip5.Items.Cast(Of ToolStripItem)().Select(Function(I) I.Text).ToArray()
    End Function

    <Fact>
    Public Sub ARenameAttemptOffersItsFolderAndProgramAndAMultirenameItsQuarantinedProgram()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "menu-" & Guid.NewGuid().ToString("N")).Replace("/", "\")
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(Folder & "\tool.exe", "x")
        Using Window As New Global.IxlaLia.Form1
            Window.Show()
            Window.Settings.ExclusionPaths = ""
            Window.Settings.ExclusionApps = ""
            Assert.Equal({"Add to white list path " & Folder, "Add to white list application tool.exe"},
                         MenuFor(Window, "Suspicious file rename attempt", "Scanning engine detected suspicious file rename attempted by process """ & Folder & "\tool.exe"" from """ & Folder & "\a.doc"" to """ & Folder & "\a.doc.locky""." & vbCrLf & "IxlaLia blocked this attempt" & vbCrLf))
            Window.Settings.ExclusionApps = Folder & "\tool.exe;"
            Window.DataGridView2.Rows.Add(New Object() {"2026-12-16", "c:\q\evil.exe", "Quarantined"})
            Assert.Equal({"Restore evil.exe from quarantine", "Restore evil.exe from quarantine and add it to white list", "Wipe evil.exe", "Remove application tool.exe from white list"},
                         MenuFor(Window, "Heuristics (multirename)", "Heuristic engine detected multirename suspicious activity done by process ""c:\q\evil.exe""." & vbCrLf & "Those are: " & vbCrLf & vbTab & "from ""c:\q\a.doc"" to ""c:\q\a.enc""" & vbCrLf & "Actions taken: " & vbCrLf & vbTab & "- process """ & Folder & "\tool.exe"" was killed." & vbCrLf))
            ' A right click on a header opens no menu.
            GetType(Global.IxlaLia.Form1).GetMethod("DataGridView1_CellMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Window, {Window.DataGridView1, New DataGridViewCellMouseEventArgs(-1, -1, 0, 0, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))})
            Assert.False(Window.ContextMenuStrip5.Visible)
        End Using
    End Sub
End Class

Friend Module Dialogs
    Friend Function SavedSettings() As String
        Return CStr(Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("Settings", ""))
    End Function

    ' Runs Check, then puts the saved settings back through a fresh key: Mono drops changes made through a
    ' key that another handle has closed since, and the test host ends without writing the registry out.
    Friend Sub KeepingSettings(Check As Action)
        Dim Saved As Object = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("Settings")
        Try
            Check()
        Finally
            Using Fresh As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia")
                If Saved Is Nothing Then Fresh.DeleteValue("Settings", False) Else Fresh.SetValue("Settings", Saved)
            End Using
        End Try
    End Sub

    ' Runs Action on Window while a timer closes every message box it opens, as a user pressing OK would.
    Friend Sub Answering(Window As Global.IxlaLia.Form1, Action As Action)
        Using Closer As New Timer With {.Interval = 100}
            AddHandler Closer.Tick, Sub()
                                        For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(F) F IsNot Window).ToList()
                                            Box.Close()
                                        Next
                                    End Sub
            Closer.Start()
            Action()
        End Using
    End Sub
End Module

Public Class WhiteListTests
    <Fact>
    Public Sub WhiteListsTakeNewEntriesOnceRefuseSubfoldersAndRemoveAnEntry()
        Dim Folder As String = "/tmp/wl-" & Guid.NewGuid().ToString("N")
        KeepingSettings(Sub()
                            Using Window As New Global.IxlaLia.Form1
                                Window.Show()
                                Window.Settings.ExclusionPaths = ""
                                Window.Settings.ExclusionApps = ""
                                Answering(Window, Sub()
                                                      Window.AddWhiteApp(Folder & "/tool")
                                                      Window.AddWhiteApp(Folder & "/tool")
                                                      Window.AddWhitePath(Folder)
                                                      Window.AddWhitePath(Folder & "/sub")
                                                      Window.AddWhitePath(Folder.ToUpper())
                                                      Window.AddWhitePath(Folder & "-b")
                                                  End Sub)
                                Assert.Equal(Folder & ";" & Folder & "-b;", Window.Settings.ExclusionPaths)
                                ' With nothing selected the list's menu offers no Remove.
                                Window.ListBox1.SelectedIndex = -1
                                GetType(Global.IxlaLia.Form1).GetMethod("ContextMenuStrip3_Opening", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Window, {Window.ContextMenuStrip3, New ComponentModel.CancelEventArgs()})
                                Assert.False(Window.RemoveFolderToolStripMenuItem.Available)
                                Assert.Equal(Folder & "/tool;", Window.Settings.ExclusionApps)
                                Assert.Contains("""ExclusionApps"":""" & Folder & "/tool;""", SavedSettings())
                                Window.RemoveWhiteApp(Folder & "/tool")
                                Assert.Equal("", Window.Settings.ExclusionApps)
                                Assert.Equal(Folder & ";" & Folder & "-b;", Window.Settings.ExclusionPaths)
                            End Using
                        End Sub)
    End Sub
End Class

Public Class QuarantineActionTests
    Private Shared Function Core(Window As Global.IxlaLia.Form1, Name As String, ParamArray Args As Object()) As Object
        Return GetType(Global.IxlaLia.Form1).GetMethod(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Window, Args)
    End Function

    <Fact>
    Public Sub RestoreBringsTheVaultCopyBackAndWipeDeletesFileCopyAndRecords()
        Dim Source As String = IO.Path.Combine(IO.Path.GetTempPath(), "vault-" & Guid.NewGuid().ToString("N") & ".exe")
        Dim VaultFolder As String = IO.Path.Combine(Application.StartupPath, "Vault")
        IO.Directory.CreateDirectory(VaultFolder)
        Dim Records As Func(Of Microsoft.Win32.RegistryKey) = Function() Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\Vault")
        Dim Tag As String = "{" & Guid.NewGuid().ToString() & "}"
        Records().SetValue(Tag, PrisaVex.PrisaVex.Encrypt(Source & "|" & Now.Ticks))
        Records().SetValue(PrisaVex.PrisaVex.Encrypt(Source), PrisaVex.PrisaVex.Encrypt("LOCK|" & Now.Ticks))
        Using Window As New Global.IxlaLia.Form1
            ' Without its vault copy nothing is restored and the record stays.
            Assert.False(Core(Window, "RestoreQCore", Source, "Quarantined", Tag, False))
            Assert.NotNull(Records().GetValue(Tag))
            IO.File.WriteAllText(IO.Path.Combine(VaultFolder, Tag), "sample")
            Assert.True(Core(Window, "RestoreQCore", Source, "Quarantined", Tag, False))
            Assert.Equal("sample", IO.File.ReadAllText(Source))
            Assert.False(IO.File.Exists(IO.Path.Combine(VaultFolder, Tag)))
            Assert.Equal(0, Records().GetValueNames().Count(Function(N) N = Tag OrElse N = PrisaVex.PrisaVex.Encrypt(Source)))

            Tag = "{" & Guid.NewGuid().ToString() & "}"
            IO.File.WriteAllText(IO.Path.Combine(VaultFolder, Tag), "sample")
            Records().SetValue(Tag, PrisaVex.PrisaVex.Encrypt(Source & "|" & Now.Ticks))
            Core(Window, "WipeQCore", Source, "Quarantined", Tag)
            Assert.False(IO.File.Exists(Source))
            Assert.False(IO.File.Exists(IO.Path.Combine(VaultFolder, Tag)))
            Assert.Null(Records().GetValue(Tag))
        End Using
    End Sub
End Class

Public Class UpdateTests
    Private Shared Function SourceFolder(<Runtime.CompilerServices.CallerFilePath> Optional File As String = "") As String
        Return IO.Path.GetDirectoryName(File)
    End Function

    <Fact>
    Public Sub CheckingForUpdatesReplacesOlderDefinitionsFromTheServer()
        Dim Served As String = IO.Path.GetFullPath(IO.Path.Combine(SourceFolder(), "../../stubs/update-server"))
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Dim Server As Process = Process.Start(New ProcessStartInfo("python3", "-m http.server " & Port & " --bind 127.0.0.1 --directory " & Served) With {.UseShellExecute = False})
        Dim CurrentFolder As String = Environment.CurrentDirectory
        Dim Local As String = IO.Path.Combine(IO.Path.GetTempPath(), "update-" & Guid.NewGuid().ToString("N"), "Database.cp")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Local))
        IO.File.WriteAllText(Local, "{""version"":""2026.01.01""}")
        Try
            Environment.CurrentDirectory = IO.Path.GetDirectoryName(Local)
            Global.IxlaLia.My.MySettings.Default("UpdateServer") = "http://127.0.0.1:" & Port & "/"
            Using Probe As New Net.Sockets.TcpClient
                For i As Integer = 1 To 50
                    Try
                        Probe.Connect(Net.IPAddress.Loopback, Port)
                        Exit For
                    Catch
                        Threading.Thread.Sleep(100)
                    End Try
                Next
            End Using
            Using Window As New Global.IxlaLia.Form1
                Window.Show()
                Answering(Window, Sub() Window.UpdaterClick())
                Assert.Equal(IO.File.ReadAllText(IO.Path.Combine(Served, "Database.cp")).Trim(), IO.File.ReadAllText(Local).Trim())
                Assert.Equal("Update now", Window.Label44.Text)
            End Using
        Finally
            Environment.CurrentDirectory = CurrentFolder
            Server.Kill()
        End Try
    End Sub
End Class
