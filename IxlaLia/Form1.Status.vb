' Keeps the window and tray icon in step with the state of the Windows service "PrisaVex" and
' carries one-shot messages that arrive through the registry. Timer1 drives the loop: its Tick
' handler switches the timer off and calls StatusCheck, which queries the service, sets the label,
' picture box and tray icon state, and switches the timer back on at the end. When the service is
' stopped or cannot be queried, StatusCheck starts TryStartService on a new thread, and that
' thread may clear EngineBusy. StatusCheck and the Tick handler each read a value under
' HKLM\SOFTWARE\IxlaLia, clear it right away, and act on it. Tag values on PictureBox66, Label56
' and NotifyIcon1 carry state from one step to the next. The rest are helpers for running cmd,
' opening links and mail, trimming memory and setting tooltip titles.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports Microsoft.Win32
Imports callback.CBFSFilter
Imports System.Threading.Thread
Imports System.ServiceProcess

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that Timer1_Tick can be bound with Handles. The polling loop depends
    ''' on StatusCheck turning the timer back on, because the tick handler switches it off first.
    ''' </summary>
    Private WithEvents Timer1 As Timer

    Private Sub PictureBox3_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox3.MouseLeave
        ' A Font cannot be changed in place, so a new one is built from the current name and size
        ' with only the style set back to Regular.
        Label5.Font = New Font(Label5.Font.Name, Label5.Font.Size, FontStyle.Regular)
    End Sub
    ''' <summary>
    ''' Sets the image on the UI thread. When called from another thread, Invoke runs the assignment
    ''' through a VarOnWinTHREAD delegate and blocks until it is done. Any exception, such as one
    ''' from a box that has already been disposed, is swallowed, so a failed update leaves the old
    ''' image in place.
    ''' </summary>
    Public Sub UpdateIMG(Box As PictureBox, ByVal value As Image)
        Try
            If Box.InvokeRequired Then
                Box.Invoke(New VarOnWinTHREAD(Sub() Box.Image = value))
            Else
                Box.Image = value
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Switching the timer off before the work means no tick can fire while StatusCheck runs,
        ' even though StatusCheck pumps messages with DoEvents when it brings the window forward.
        Timer1.Enabled = False
        ' Reset on every tick, so after the first tick polling runs about once a second whatever
        ' interval the timer started with.
        Timer1.Interval = 1000
        StatusCheck()
        Try
            ' GetValue returns the default "" when the value is missing and Nothing when the key
            ' is missing, and both compare unequal to "0". The value is cleared straight after
            ' reading, so each "0" that is written causes exactly one RefreshQuarantine. If the
            ' write fails, the exception skips the refresh as well.
            Dim msg As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSGV", "")
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSGV", "")
            If msg = "0" Then
                RefreshQuarantine()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs on its own thread, started by StatusCheck. It does nothing while StoppedByUser is True.
    ''' If the launch throws, for example because the executable is not found, EngineBusy is set to
    ''' False.
    ''' </summary>
    Public Sub TryStartService()
        Try
            If StoppedByUser Then Exit Sub
            ' UseShellExecute is False because stdin and stdout redirection require it, so
            ' prisavex.exe is found by a normal process search and not through shell associations.
            Dim systemproc As New Process
            systemproc.StartInfo = New ProcessStartInfo With {
                .FileName = "prisavex.exe",
                .RedirectStandardInput = True,
                .RedirectStandardOutput = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .Arguments = "+911"}
            systemproc.Start()
            ' Waits at most 5 seconds. Dispose only releases this Process object and does not end
            ' the launched program if it is still running.
            systemproc.WaitForExit(5000)
            systemproc.Dispose()
        Catch ex As Exception
            EngineBusy = False
        End Try
    End Sub
#Region "Check status and change icons"
    '*************************** Check status and change icons
    '############################  Check status sub
    Sub StatusCheck()
        ' Switched off again here so that StatusCheck is also safe to call outside the tick
        ' handler.
        Timer1.Enabled = False

        ' While EngineBusy is True the whole check is skipped, but the timer is still re-enabled at
        ' the end, so checking goes on every tick.
        If Not EngineBusy Then
            Try
                Try
                    ' Reading Status throws when no service by this name is installed. That case,
                    ' and any other failure inside this block, lands in the Catch below and is
                    ' treated as a service error.
                    Using sc As New ServiceProcess.ServiceController("PrisaVex")

                        ' Label56.Tag holds the text that is copied into Label56.Text further
                        ' down. For example, a running service gives "Running".
                        Label56.Tag = sc.Status.ToString()

                        Dim TSV As System.Threading.Thread
                        Select Case sc.Status
                            ' For a running service the toggle button is tagged "Stop". The icons
                            ' use index 0 of ImageList2 and index 0 for the tray icon.
                            Case ServiceProcess.ServiceControllerStatus.Running
                                ' Clearing the user-stop flag here means that a later unexpected
                                ' stop will again trigger automatic start attempts.
                                StoppedByUser = False
                                Label55.Text = "You are protected"
                                PictureBox66.Tag = "Stop"
                                PictureBox54.Image = ImageList2.Images(0)
                                ChangeIcon(0)
                            ' A stopped service is shown as at risk, and a start attempt runs on a
                            ' separate thread so the UI thread never waits for the launch.
                            Case ServiceProcess.ServiceControllerStatus.Stopped
                                Label55.Text = "You are at risk"
                                PictureBox66.Tag = "Start"
                                PictureBox54.Image = ImageList2.Images(1)
                                ChangeIcon(1)
                                ' A new thread starts on every check that finds the service
                                ' stopped, roughly once a second. The StoppedByUser test inside
                                ' TryStartService is what stops these repeated launches after a
                                ' manual stop.
                                TSV = New System.Threading.Thread(AddressOf TryStartService)
                                TSV.Start()
                            ' Covers the pending and paused states. Here both tags become
                            ' "Working", which selects image 2 and tray icon 2.
                            Case Else
                                StoppedByUser = False
                                Label56.Tag = "Working"
                                PictureBox66.Tag = "Working"
                                Label55.Text = "You are at risk"
                                PictureBox54.Image = ImageList2.Images(2)
                                ChangeIcon(2)
                        End Select
                    End Using
                Catch ex As Exception
                    ' Reached when the service is missing or cannot be queried. The button is
                    ' tagged "Start" and a start attempt follows, just as for a stopped service.
                    Label56.Tag = "Service error"
                    Label55.Text = "You are at risk"

                    Dim TSV As System.Threading.Thread
                    TSV = New System.Threading.Thread(AddressOf TryStartService)

                    TSV.Start()

                    PictureBox66.Tag = "Start"
                    Label56.Text = "Service error"
                    PictureBox54.Image = ImageList2.Images(1)

                    ChangeIcon(1)
                End Try

                ' Maps the button tag to an ImageList1 index: "Stop" gives 0, "Start" gives 1, and
                ' anything else, including "Working", gives 2. UpdateIMG is used so the assignment
                ' also works off the UI thread.
                Select Case PictureBox66.Tag
                    Case "Stop"
                        UpdateIMG(PictureBox66, ImageList1.Images(0))
                    Case "Start"
                        UpdateIMG(PictureBox66, ImageList1.Images(1))
                    Case Else
                        UpdateIMG(PictureBox66, ImageList1.Images(2))
                End Select

                ' Label56.Text is overwritten only when a tag was set in the status branch above.
                If Not Label56.Tag Is Nothing Then
                    Label56.Text = Label56.Tag
                End If

                Try
                Catch ex As Exception
                End Try
                Try
                    ' The "MSG" value works as a one-shot mailbox: it is read, cleared, then acted
                    ' on. "UP" brings the window forward. Any other text is a one-digit type
                    ' followed by the message.
                    Dim msg As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSG", "")
                    If msg <> "" Then
                        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSG", "")
                        If msg = "UP" Then
                            ' A position of 0,0 is taken to mean the window was never placed, so
                            ' it is centred. The same check runs again after the window is
                            ' restored, because restoring from minimized can change the position.
                            If Me.Top = 0 And Me.Left = 0 Then CenterToScreen()
                            ' The view switches to the status panel only when the window was
                            ' minimized, so a window that is already open keeps its current panel.
                            If Me.WindowState = FormWindowState.Minimized Then
                                SwitchPanels(StatusPanelMain)
                            End If
                            Refresh()
                            Me.Visible = True
                            Me.WindowState = FormWindowState.Normal
                            If Me.Top = 0 And Me.Left = 0 Then CenterToScreen()
                            Me.TopMost = True
                            Application.DoEvents()
                            Me.TopMost = True

                        Else
                            Try
                                ' Val reads the leading digit. For example, "2Scan failed" gives
                                ' type 2 and the text "Scan failed", shown with the Error icon. A
                                ' first character that is not a digit gives 0 (Info). A
                                ' one-character value leaves empty text, and ShowBalloonTip then
                                ' throws, which the Catch below absorbs.
                                Dim msgtype As Integer = Val(msg.Substring(0, 1))
                                msg = msg.Substring(1)
                                ' Reset before every balloon. BalloonTipClicked reads this tag to
                                ' decide between the log panel and the status panel.
                                NotifyIcon1.Tag = "0"
                                Select Case msgtype
                                    Case 0
                                        NotifyIcon1.ShowBalloonTip(30000, "IxlaLia", msg, ToolTipIcon.Info)
                                    Case 1
                                        NotifyIcon1.ShowBalloonTip(30000, "IxlaLia", msg, ToolTipIcon.Warning)
                                    Case 2
                                        NotifyIcon1.ShowBalloonTip(30000, "IxlaLia", msg, ToolTipIcon.[Error])
                                        ' Only error messages, type 2, mark the balloon so that
                                        ' clicking it opens the log.
                                        NotifyIcon1.Tag = "1" 'log
                                    Case Else
                                        NotifyIcon1.ShowBalloonTip(30000, "IxlaLia", msg, ToolTipIcon.Warning)

                                End Select
                                ' Tested after the type digit is removed, so the prefix must
                                ' follow the digit directly, as in "0Ransomware definitions ...".
                                ' A match makes databaseVersion run again.
                                If msg.StartsWith("Ransomware definitions ") Then databaseVersion()
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        End If
        ' Switched back on in every case, including when EngineBusy skipped the checks, so polling
        ' never stops for good.
        Timer1.Enabled = True
    End Sub
#End Region


    Private Sub PictureBox57_Click(sender As Object, e As EventArgs) Handles PictureBox57.Click
        SliderClick(PictureBox57)
    End Sub
#Region "Windows Calls (CMD etc)"
    ''' <summary>
    ''' Runs the text as input to an interactive cmd and returns everything cmd printed, including
    ''' its banner and prompts. Any exception gives "ERROR", and the starting value "" is what is
    ''' returned if no output is read.
    ''' </summary>
    Public Shared Function CMDcuRSP(ByVal Comanda As String) As String
        CMDcuRSP = ""
        Try
            Dim systemproc As New Process
            systemproc.StartInfo = New ProcessStartInfo With {
                .FileName = "cmd",
                .RedirectStandardInput = True,
                .RedirectStandardOutput = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .CreateNoWindow = True,
                .UseShellExecute = False}
            systemproc.Start()

            Dim streamOutput As StreamReader = systemproc.StandardOutput
            Dim streamInput As StreamWriter = systemproc.StandardInput

            streamInput.WriteLine(Comanda)
            ' The second input line ends the cmd session so that standard output reaches its end.
            ' WriteLine adds its own newline after the vbCr.
            streamInput.WriteLine("exit" & vbCr)

            ' Waits at most 3 seconds, but ReadToEnd below still blocks until cmd closes its
            ' output.
            systemproc.WaitForExit(3000)

            CMDcuRSP = streamOutput.ReadToEnd()
            streamInput.Close()
            streamOutput.Close()
            systemproc.Dispose()

        Catch ex As Exception
            CMDcuRSP = "ERROR"
        End Try

        Return CMDcuRSP

    End Function

    'Browse to pro version of the web site
    Private Sub Label37_Click(sender As Object, e As EventArgs)
        ' Any failure to open the page is ignored without a message.
        Try
            Process.Start("http://www.product-site.example/index.html#buy")
        Catch
        End Try
    End Sub
#End Region

#Region "NotifyIcon"
    ''' <summary>
    ''' Skips work when the index has not changed, so the icon is not rebuilt every second.
    ''' LastIconID starts at 0, so a first call with 0 leaves the tray icon as it was.
    ''' </summary>
    Public Sub ChangeIcon(IconIndex)
        ' IconIndex is untyped, so this is a late-bound comparison with LastIconID.
        If IconIndex = LastIconID Then Exit Sub

        Try
            Using sc As New ServiceProcess.ServiceController("PrisaVex")
                If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then

                Else

                End If
            End Using
        Catch ex As Exception
        End Try

        Try
            ' LastIconID is updated before the icon is built. If building fails, for example when
            ' the index is out of range, the form icon is used and that same index is not retried.
            LastIconID = IconIndex
            ' GetHicon creates a native icon handle from the ImageList bitmap, and Icon.FromHandle
            ' wraps that handle for the tray.
            NotifyIcon1.Icon = Icon.FromHandle(ImageList3.Images.Item(IconIndex).GetHicon())
        Catch
            NotifyIcon1.Icon = Me.Icon

        End Try
        ' Only index 0 is reported as protected. Indexes 1 and 2 both show "Not protected".
        Select Case IconIndex
            Case 0 'ok
                NotifyIcon1.Text = "IxlaLia v" & Me.ProductVersion.ToString() & vbCrLf & "Status: Protected"
            Case Else
                NotifyIcon1.Text = "IxlaLia v" & Me.ProductVersion.ToString() & vbCrLf & "Status: Not protected"
        End Select
    End Sub
#End Region


    Private Sub Label8_Click(sender As Object, e As EventArgs)
        Update(True, False)

    End Sub


    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Update(False, True)
        If Me.WindowState = FormWindowState.Minimized Then

        End If
    End Sub

    ''' <summary>
    ''' Forces a full garbage collection and waits for finalizers. Passing -1 for both sizes to
    ''' SetProcessWorkingSetSize asks Windows to trim as many pages as it can from this process's
    ''' working set.
    ''' </summary>
    Public Sub ClearMem()
        Try
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            SetProcessWorkingSetSize(Process.GetCurrentProcess.Handle, -1, -1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Periodic upkeep: refreshes the definitions version, trims memory and, only while minimized,
    ''' warns with an error balloon when the service is not running.
    ''' </summary>
    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
        databaseVersion()
        ClearMem()
        If Me.WindowState = FormWindowState.Minimized Then
            Try
                ' When the service is not installed, Status throws and the Catch suppresses the
                ' warning, so no balloon appears in that case.
                Dim sc As New ServiceProcess.ServiceController("PrisaVex")
                If sc.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    NotifyIcon1.ShowBalloonTip(30000, "IxlaLia", "IxlaLia Engine is not running!" & vbCrLf & "You should enable it ASAP!", ToolTipIcon.[Error])
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Label50_Click(sender As Object, e As EventArgs) Handles Label50.Click
        ' Label50 and PictureBox77 act as one link. A click on either one opens the advanced panel
        ' and hides Panel23.
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
    End Sub

    Private Sub PictureBox77_Click(sender As Object, e As EventArgs) Handles PictureBox77.Click
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
    End Sub

    Private Sub Label50_MouseEnter(sender As Object, e As EventArgs) Handles Label50.MouseEnter
        ' Hovering over either the label or its picture underlines Label50, and leaving either one
        ' sets it back to Regular in the handlers below.
        Label50.Font = New Font(Label50.Font.Name, Label50.Font.Size, FontStyle.Underline)
    End Sub

    Private Sub PictureBox77_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox77.MouseEnter
        Label50.Font = New Font(Label50.Font.Name, Label50.Font.Size, FontStyle.Underline)
    End Sub

    Private Sub Label50_MouseLeave(sender As Object, e As EventArgs) Handles Label50.MouseLeave
        Label50.Font = New Font(Label50.Font.Name, Label50.Font.Size, FontStyle.Regular)
    End Sub

    Private Sub PictureBox77_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox77.MouseLeave
        Label50.Font = New Font(Label50.Font.Name, Label50.Font.Size, FontStyle.Regular)
    End Sub
    Public Sub MakeFilterList()
        Dim Llist As New List(Of String)
        Dim LlistLike As New List(Of String)
        Try
            ' An exception while enumerating DBMartor.Likes or DBMartor.Standard ends the copying
            ' without any notice.
            For Each st As String In DBMartor.Likes
                LlistLike.Add(st)
            Next
            For Each st As String In DBMartor.Standard
                Llist.Add(st)
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Function MakeAppsList() As List(Of String)
        ' Builds a new list on each call, so callers can change it freely. It holds 52 upper-case
        ' extensions with no leading dot, so a file's ".exe" only matches after the dot is removed
        ' and the case is made upper.
        Dim Extlist As New List(Of String)

        Extlist.Add("ADE")
        Extlist.Add("ADP")
        Extlist.Add("BAS")

        Extlist.Add("CHM")
        Extlist.Add("CRT")

        Extlist.Add("HLP")
        Extlist.Add("HTA")

        Extlist.Add("ISP")

        Extlist.Add("MDB")
        Extlist.Add("MDE")

        Extlist.Add("OCX")

        Extlist.Add("PCD")

        Extlist.Add("URL")

        Extlist.Add("WSC")
        ''Executables
        Extlist.Add("BAT")
        Extlist.Add("CMD")
        Extlist.Add("COM")
        Extlist.Add("CPL")
        Extlist.Add("EXE")
        Extlist.Add("GADGET")

        Extlist.Add("INF")
        Extlist.Add("INS")
        Extlist.Add("INX")
        Extlist.Add("ISU")
        Extlist.Add("JOB")
        Extlist.Add("JSE")
        Extlist.Add("MSC")
        Extlist.Add("MSI")
        Extlist.Add("MSP")
        Extlist.Add("MST")

        Extlist.Add("PAF")
        Extlist.Add("PIF")
        Extlist.Add("PS1")

        Extlist.Add("REG")
        Extlist.Add("RGS")

        Extlist.Add("SCR")
        Extlist.Add("SCT")
        Extlist.Add("SHB")
        Extlist.Add("SHS")

        Extlist.Add("U3P")

        Extlist.Add("VB")
        Extlist.Add("VBE")
        Extlist.Add("VBS")
        Extlist.Add("VBSCRIPT")

        Extlist.Add("WS")
        Extlist.Add("WSF")
        Extlist.Add("WSH")

        Extlist.Add("BIN")

        Extlist.Add("JS")

        Extlist.Add("DOCM")
        Extlist.Add("XLSM")
        Extlist.Add("PPSM")
        Return Extlist
    End Function
    Private Sub PictureBox60_Click(sender As Object, e As EventArgs) Handles PictureBox60.Click
        Try
            ' Passing the URL to Process.Start lets the shell open the default browser. If that
            ' fails, Internet Explorer is tried, and only when both fail is the address shown in a
            ' message box.
            Process.Start("https://www.facebook.com/exampleproductpage")
        Catch ex As Exception
            Try
                Process.Start("iexplore.exe", "https://www.facebook.com/exampleproductpage")
            Catch
                MessageBox.Show(Me, "Can't open your browser!" & vbCrLf & "Please visit https://www.facebook.com/exampleproductpage", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try
        End Try
    End Sub

    Private Sub PictureBox61_Click(sender As Object, e As EventArgs) Handles PictureBox61.Click
        Try
            ' Uses the same three-step fallback as the other link handlers: default browser, then
            ' Internet Explorer, then a message box with the address.
            Process.Start("https://www.youtube.com/channel/EXAMPLE_CHANNEL_ID")
        Catch ex As Exception
            Try
                Process.Start("iexplore.exe", "https://www.youtube.com/channel/EXAMPLE_CHANNEL_ID")
            Catch
                MessageBox.Show(Me, "Can't open your browser!" & vbCrLf & "Please visit https://www.youtube.com/channel/EXAMPLE_CHANNEL_ID", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try
        End Try
    End Sub

    Private Sub PictureBox62_Click(sender As Object, e As EventArgs) Handles PictureBox62.Click
        Try
            ' The same fallback chain again, here for the product web site.
            Process.Start("http://product-site.example/")
        Catch ex As Exception
            Try
                Process.Start("iexplore.exe", "http://product-site.example/")
            Catch
                MessageBox.Show(Me, "Can't open your browser!" & vbCrLf & "Please visit http://product-site.example/", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try
        End Try
    End Sub

    Private Sub PictureBox63_Click(sender As Object, e As EventArgs) Handles PictureBox63.Click
        Try
            ' OpenEmail catches its own errors and returns False, so the first message box covers
            ' a failed mail launch. The Catch covers anything else that throws here.
            If Not OpenEmail("feedback@product-site.example", "IxlaLia feedback message", "") Then
                MessageBox.Show(Me, "Can't send mail!" & vbCrLf & "Please manually send a mail to feedback@product-site.example", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception

            MessageBox.Show(Me, "Can't open your default mail program!" & vbCrLf & "Please manually send a mail to feedback@product-site.example", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub
    ''Email programmly
    Function OpenEmail(EmailAddress As String, Optional Subject As String = "", Optional Body As String = "") As Boolean
        Dim nRet As Boolean = True

        Try
            Dim strTemp As String
            strTemp = EmailAddress
            ' The prefix check ignores case, so an address that already begins with "MailTo:" is
            ' not given a second prefix.
            If LCase(Strings.Left(strTemp, 7)) <> "mailto:" Then
                strTemp = "mailto:" & strTemp
            End If
            If Subject <> "" Then
                strTemp = strTemp & "?subject=" & Subject
            End If
            If Body <> "" Then
                ' The body uses "?" when it is the first parameter and "&" when a subject already
                ' came before it.
                strTemp = strTemp & IIf(Subject = "", "?", "&") & "body=" & Body
            End If
            Process.Start(strTemp)
        Catch ex As Exception
            nRet = False
        End Try
        Return nRet
    End Function
    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        CreateLog("Application stopped", "Application stopped", EventLogEntryType.Information, True, 4)
        ' Hiding the tray icon while the form closes keeps a stale icon from staying in the
        ' notification area.
        NotifyIcon1.Visible = False
    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
        Application.DoEvents()
        ' From here on, any statement that fails is skipped and the next one runs, so a problem
        ' with the window still leaves the rest of the restore sequence running.
        On Error Resume Next
        ' Only a left click restores the window, using the same steps as the "UP" registry
        ' message.
        If e.Button = MouseButtons.Left Then
            If Me.Top = 0 And Me.Left = 0 Then CenterToScreen()
            Me.Visible = True
            If Me.WindowState = FormWindowState.Minimized Then
                SwitchPanels(StatusPanelMain)
            End If
            Me.WindowState = FormWindowState.Normal
            If Me.Top = 0 And Me.Left = 0 Then CenterToScreen()
            Me.TopMost = True
            Application.DoEvents()
            Me.TopMost = True
        End If
    End Sub

    Private Sub NotifyIcon1_BalloonTipClicked(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipClicked
        Application.DoEvents()
        Me.Visible = True
        If Me.WindowState = FormWindowState.Minimized Then

        End If
        If Me.Top = 0 And Me.Left = 0 Then CenterToScreen()
        Me.WindowState = FormWindowState.Normal
        If Me.Top = 0 And Me.Left = 0 Then CenterToScreen()
        ' The tag is "1" only after an error balloon. Clicking it opens the log panel and rebuilds
        ' the event list with an empty argument, and any other balloon opens the status panel.
        If NotifyIcon1.Tag = "1" Then
            SwitchPanels(LogPanelMain)
            RebuildEventsLog("")
        Else
            SwitchPanels(StatusPanelMain)
        End If
        Me.TopMost = True
        Application.DoEvents()
        Me.TopMost = True
    End Sub

#Region "Tooltips"

    Private Sub PictureBox33_MouseEnter(sender As Object, e As EventArgs)
        ' ToolTip1 is one component shared by many controls, so each MouseEnter handler sets the
        ' title just before its control's tip appears. The title stays as the last hovered control
        ' left it.
        ToolTip1.ToolTipTitle = "Advanced - Exclusions"
    End Sub

    Private Sub PictureBox73_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Advanced - Watch filter list"
    End Sub

    Private Sub PictureBox71_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Advanced - Archives executable extensions list"
    End Sub

    Private Sub PictureBox69_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Advanced - %APPDATA% folders executable extensions list"
    End Sub

    Private Sub PictureBox58_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Advanced - Find shutter filter by filename"
    End Sub

    Private Sub PictureBox36_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Show alert message"
    End Sub

    Private Sub PictureBox34_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Create log file on public desktop"
    End Sub

    Private Sub PictureBox42_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Sound alert"
    End Sub

    Private Sub PictureBox40_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub PictureBox40_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Send mail"
    End Sub
    'Actions

    Private Sub PictureBox38_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Disable network connections"
    End Sub

    Private Sub PictureBox48_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Log off and disable local users account"
    End Sub

    Private Sub PictureBox30_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Delete OS entry in BCD and reboot"
    End Sub

    Private Sub PictureBox46_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Actions - Shutdown computer"
    End Sub

    'Email setup
    Private Sub PictureBox25_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Validation and saving settings"
    End Sub

    Private Sub PictureBox23_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Password"
    End Sub

    Private Sub PictureBox24_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Authentication is required"
    End Sub

    Private Sub PictureBox21_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Encryption"
    End Sub

    Private Sub PictureBox19_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - SMTP Server"
    End Sub

    Private Sub PictureBox18_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - E-mail"
    End Sub

    Private Sub PictureBox17_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Recipient(s)"
    End Sub

    Private Sub PictureBox22_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Username"
    End Sub

    Private Sub PictureBox20_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Mail setup - Port"
    End Sub

    'Settings
    Private Sub PictureBox15_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Settings - Start when I login"
    End Sub

    Private Sub PictureBox16_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Settings - Mute all sounds"
    End Sub

    Private Sub PictureBox26_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Settings - Activate trap folders"
    End Sub

    Private Sub PictureBox28_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Settings - Enable check based on fast multiple file renames"
    End Sub

    Private Sub PictureBox56_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Settings - Block execution from archives"
    End Sub

    Private Sub PictureBox51_MouseEnter(sender As Object, e As EventArgs)
        ToolTip1.ToolTipTitle = "Settings - Block execution from %APPDATA% folders"
    End Sub
#End Region

    Private Sub Label51_Click(sender As Object, e As EventArgs)
        Try
            ' As with Label37, a failure to open the page is ignored without a message, unlike the
            ' picture-box links, which fall back to Internet Explorer.
            Process.Start("http://www.product-site.example/index.html#buy")
        Catch
        End Try
    End Sub

End Class
