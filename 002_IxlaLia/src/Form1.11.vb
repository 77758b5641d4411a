Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Delegate Sub VarOnWinTHREAD()

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure
End Class

Partial Public Class Form1
    Const UpdateServer As String = "https://www.synotor.ro/"

    ''' <summary>
    ''' Shows the given main panel and hides the other ones.
    ''' </summary>
    Public Sub SwitchPanels(Shown As Panel)
        For Each MainPanel As Panel In {StatusPanelMain, GeneralSettingsPanelMain, ActionsPanelMain, AdvancedPanelMain, SmartScanPanelMain, LogPanelMain}
            If MainPanel IsNot Nothing Then MainPanel.Visible = MainPanel Is Shown
        Next
    End Sub

    ''' <summary>
    ''' Saves the settings where the engine reads them and asks it to reload (command 201). A stopped
    ''' engine reads them at its next start.
    ''' </summary>
    Public Sub CallService()
        Try
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").SetValue("Settings", New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(Settings))
        Catch
        End Try
        Try
            Dim sc As New ServiceProcess.ServiceController("PrisaVex")
            sc.ExecuteCommand(201)
        Catch
        End Try
    End Sub

    Public Sub SliderClick(Slider As PictureBox)
        Dim Name As String
        Dim Enabled As Boolean
        If Slider Is PictureBox57 Then
            Settings.UseHeuristics = Not Settings.UseHeuristics
            Enabled = Settings.UseHeuristics
            Name = "Heuristics"
        ElseIf Slider Is PictureBox27 Then
            Settings.UseProactive = Not Settings.UseProactive
            Enabled = Settings.UseProactive
            Name = "Proactive protection"
        Else
            Exit Sub
        End If
        ShowSlider(Slider, Enabled)
        CreateLog("Setting changed", Name & If(Enabled, " has been enabled", " has been disabled"), EventLogEntryType.Warning, True, 1)
        CallService()
    End Sub

    Sub ShowSlider(Slider As PictureBox, Enabled As Boolean)
        Try
            UpdateIMG(Slider, ImageList1.Images(If(Enabled, 3, 4)))
        Catch
        End Try
    End Sub

    Public Sub databaseVersion()
        Dim Version As String = "Unknown"
        Try
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue - 3}
            Version = js.Deserialize(Of DB)(Decrypt(IO.File.ReadAllText(IO.Path.Combine(Application.StartupPath, "Database.cp")))).version
            If String.IsNullOrWhiteSpace(Version) Then Version = "Unknown"
        Catch
        End Try
        Label35.Text = "Definitions version: " & Version
    End Sub

    ''' <summary>
    ''' Reads the latest program version from the update server. Returns the text UpdaterClick shows.
    ''' </summary>
    Public Overloads Function Update(Force As Boolean, Silent As Boolean) As String
        Dim Message As String
        Try
            Using Client As New Net.WebClient
                ServerVer = Client.DownloadString(UpdateServer & "version.txt").Trim
            End Using
            DoUpdater = New Version(ServerVer) > New Version(Application.ProductVersion)
            If DoUpdater Then
                Label44.Text = "Update now"
                Message = "A new version of IxlaLia (" & ServerVer & ") is available."
            Else
                Message = "IxlaLia is up to date."
            End If
        Catch
            If Silent Then Return ""
            Message = "Can't check for updates!" & vbCrLf & "Please make sure you are connected to internet and try again."
        End Try
        If Force Then MessageBox.Show(Me, Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return Message
    End Function

    ''' <summary>
    ''' Item 0 is the number of quarantine records.
    ''' </summary>
    Public Function CountFiles() As List(Of Integer)
        Dim Counts As New List(Of Integer) From {0}
        Try
            Using VaultKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia\Vault")
                Counts(0) = VaultKey.ValueCount
            End Using
        Catch
        End Try
        Return Counts
    End Function

    Public Function GetIcon(item As Object) As Icon
        Dim FilePath As String = item.ToString
        Try
            Dim Info As New SHFILEINFO
            SHGetFileInfo0(FilePath, FILE_ATTRIBUTE_NORMAL, Info, CUInt(Runtime.InteropServices.Marshal.SizeOf(Info)), SHGFI_ICON Or SHGFI_SMALLICON Or SHGFI_USEFILEATTRIBUTES)
            If Info.hIcon <> IntPtr.Zero Then Return Icon.FromHandle(Info.hIcon)
        Catch
        End Try
        Try
            If IO.File.Exists(FilePath) Then Return Icon.ExtractAssociatedIcon(FilePath)
        Catch
        End Try
        Return If(IO.Directory.Exists(FilePath), SystemIcons.WinLogo, SystemIcons.Application)
    End Function
End Class
