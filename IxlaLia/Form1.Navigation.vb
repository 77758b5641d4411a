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
                ServerVer = Client.DownloadString(My.Settings.UpdateServer & "version.txt").Trim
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

Partial Public Class Form1
    Public Sub New()
        mQuarantineBusy = New HashSet(Of String)
        mQuarantineBusySync = New Object
        InitializeComponent()
        HiLiteBrush = New SolidBrush(Color.FromArgb(204, 228, 247))
        HiLiteBrush2 = New SolidBrush(Color.Black)
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Settings = ReadSettings()
        ShowSlider(PictureBox57, Settings.UseHeuristics)
        ShowSlider(PictureBox27, Settings.UseProactive)
        databaseVersion()
        RefreshQuarantine()
        CountExceptions()
        SwitchPanels(StatusPanelMain)
        Timer1.Start()
        Timer2.Start()
        Timer3.Start()
    End Sub

    Private Sub ShowStatus(sender As Object, e As EventArgs) Handles Label1.Click, Label2.Click, PictureBox2.Click
        SwitchPanels(StatusPanelMain)
    End Sub

    Private Sub ShowSettings(sender As Object, e As EventArgs) Handles Label4.Click, PictureBox32.Click
        SwitchPanels(GeneralSettingsPanelMain)
    End Sub

    Private Sub PictureBox3_Click(sender As Object, e As EventArgs) Handles PictureBox3.Click
        SwitchPanels(ActionsPanelMain)
    End Sub

    Private Sub PictureBox27_Click(sender As Object, e As EventArgs) Handles PictureBox27.Click
        SliderClick(PictureBox27)
    End Sub

    Private Sub NavigationEnter(sender As Object, e As EventArgs) Handles Label2.MouseEnter, PictureBox2.MouseEnter, Label4.MouseEnter, PictureBox32.MouseEnter, Label5.MouseEnter, PictureBox3.MouseEnter
        Dim Link As Label = NavigationLabel(sender)
        Link.Font = New Font(Link.Font.Name, Link.Font.Size, FontStyle.Underline)
    End Sub

    Private Sub NavigationLeave(sender As Object, e As EventArgs) Handles Label2.MouseLeave, PictureBox2.MouseLeave, Label4.MouseLeave, PictureBox32.MouseLeave, Label5.MouseLeave
        Dim Link As Label = NavigationLabel(sender)
        Link.Font = New Font(Link.Font.Name, Link.Font.Size, FontStyle.Regular)
    End Sub

    Private Function NavigationLabel(sender As Object) As Label
        If sender Is PictureBox2 Then Return Label2
        If sender Is PictureBox32 Then Return Label4
        If sender Is PictureBox3 Then Return Label5
        Return sender
    End Function

    Private Sub PictureBox6_Click(sender As Object, e As EventArgs) Handles PictureBox6.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub PictureBox7_Click(sender As Object, e As EventArgs) Handles PictureBox7.Click
        Me.WindowState = FormWindowState.Minimized
        Me.Visible = False
    End Sub

    Private Sub PictureBox8_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox8.MouseMove
        If e.Button <> MouseButtons.Left Then Exit Sub
        Try
            ReleaseCapture()
            SendMessage(Me.Handle.ToInt32, WM_NCLBUTTONDOWN, HTCAPTION, 0)
        Catch
        End Try
    End Sub

    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        SwitchPanels(StatusPanelMain)
        Me.Activate()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub
End Class
