' Manages two white lists, excluded folders and excluded applications, which share one list box,
' and also fills the event-log grid and handles link-style labels and panel switching. The Tag
' values of PictureBox78 (folders) and PictureBox4 (applications) record which list is open.
' ShowWhitePaths and ShowWhiteApps load the open list from Settings. The add, remove and key
' handlers edit ListBox1, then call UpdatePlaceholder and SaveExceptions, which writes the open
' list back to Settings. RebuildEventsLog reads the application's event log into DataGridView1,
' and the LogRefs flag blocks both re-entry and selection updates while the grid is being
' refilled.
Imports callback.CBFSFilter
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.IO.Pipes
Imports System.Net.Mail
Imports System.IO
Imports System.ServiceProcess

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds one entry to whichever list is open. The application branch checks the drive and
    ''' rejects duplicates. The folder branch also rejects trap folders, asks before accepting a
    ''' drive root, and resolves overlaps with folders already listed. Each successful add ends with
    ''' UpdatePlaceholder, SaveExceptions and a log entry, in that order.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem1.Click
        ' A tag of "1" means the application list is open, set by ShowWhiteApps; otherwise the folder
        ' list is open.
        If PictureBox4.Tag = "1" Then
            Dim Ofd As New OpenFileDialog
            Ofd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            ' Each extension from MakeAppsList becomes a wildcard pattern. For example "exe" and
            ' "com" give the filter "Applications |*.exe;*.com;".
            Dim FTypes As String = "Applications |"
            For Each l As String In MakeAppsList()
                FTypes = FTypes & "*." & l & ";"
            Next
            Ofd.Filter = FTypes
            Ofd.Title = "Select an application"
            Ofd.RestoreDirectory = True
            If Ofd.ShowDialog = DialogResult.OK Then
                'ExclusionApps
                Try
                    Dim pt As String = Ofd.FileName
                    Dim drv As DriveInfo
                    Try
                        For Each drv In My.Computer.FileSystem.Drives
                            Try
                                If drv.DriveType = IO.DriveType.Fixed Then
                                    ' A selected file qualifies when its path starts with the root
                                    ' of a fixed drive, compared case-insensitively. For example
                                    ' "c:\tools\a.exe" matches drive "C:\" and jumps to label 11.
                                    If pt.ToLower.StartsWith(drv.Name.ToLower) Then GoTo 11
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Catch

                    End Try
                    ' Reached when no fixed drive matched, and also when enumerating the drives
                    ' threw, because those exceptions are swallowed above.
                    MessageBox.Show(Me, "Only applications from fixed drives can be selected!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
11:
                    For a As Integer = 0 To ListBox1.Items.Count - 1
                        ' The duplicate check ignores case and surrounding spaces, so "C:\A.EXE "
                        ' counts as the same entry as "c:\a.exe".
                        If pt.ToUpper.Trim = ListBox1.Items(a).ToString.ToUpper.Trim Then
                            ListBox1.Text = pt
                            MessageBox.Show(Me, pt & " is already excluded!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    Next
                    ListBox1.Items.Add(pt)
                    ListBox1.Text = pt
                    UpdatePlaceholder()
                    SaveExceptions()
                    CreateLog("App added to white list", "Application " & pt & " has been added to white list", EventLogEntryType.Warning, True, 1)
                Catch ex As Exception
                    MessageBox.Show(Me, "Error adding application: " & vbCrLf & vbCrLf & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Else
            If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then
                Try
                    Dim pth As String = FolderBrowserDialog1.SelectedPath
                    ' In a Like pattern "?" matches any single drive letter and "*" any suffix.
                    ' Any folder whose name starts with the trap-folder prefix at a drive root is
                    ' therefore refused, whatever follows the prefix.
                    If pth Like "?:\___IxlaLia_Trap_Folder*" Then
                        MessageBox.Show(Me, "Can't select own trap folders!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    Dim drv As DriveInfo
                    Try
                        For Each drv In My.Computer.FileSystem.Drives
                            Try
                                If drv.DriveType = IO.DriveType.Fixed Then
                                    ' Same fixed-drive test as the application branch, jumping to
                                    ' label 10 on a match.
                                    If pth.ToLower.StartsWith(drv.Name.ToLower) Then GoTo 10
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Catch

                    End Try
                    MessageBox.Show(Me, "Only fixed drives can be selected!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
10:
                    ' A selected path of length 3 is a bare drive root such as "D:\", so the whole
                    ' drive would be excluded and the user must confirm first.
                    If pth.Length = 3 Then
                        If MessageBox.Show(Me, "Are you sure you want to white list the entire drive " & pth & "?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
                            Exit Sub
                        End If
                    End If
                    Dim subx As String = ""
                    ' subx collects the existing entries that lie under the new folder, joined by
                    ' CrLf, and subxn counts them.
                    Dim subxn As Integer = 0
                    For a As Integer = 0 To ListBox1.Items.Count - 1
                        If pth.ToUpper.Trim = ListBox1.Items(a).ToString.ToUpper.Trim Then
                            ListBox1.Text = pth
                            MessageBox.Show(Me, pth & " is already excluded!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    Next
                    For x As Integer = 0 To ListBox1.Items.Count - 1
                        ' Any path that is an existing entry's folder or lies under it counts as
                        ' already covered.
                        If IsSubPath(pth, ListBox1.Items(x).ToString) Then
                            ' Selecting the covering entry makes ListBox1.Text name it in the
                            ' message that follows.
                            ListBox1.SelectedIndex = x
                            MessageBox.Show(Me, pth & " is already excluded as subfolder of " & ListBox1.Text, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                        If IsSubPath(ListBox1.Items(x).ToString, pth) Then
                            If subxn > 0 Then subx = subx & vbCrLf
                            subx = subx & ListBox1.Items(x).ToString
                            subxn += 1
                        End If
                    Next
                    If subxn > 0 Then
                        ' Splitting on vbCr alone leaves a leading line feed on every entry after
                        ' the first. The Trim calls in the removal loop below strip it before
                        ' comparing.
                        Dim opathto As New List(Of String)(subx.Split(vbCr))
                        If subxn = 1 Then
                            If MessageBox.Show(Me, opathto(0) & " is a subfolder of " & pth & " and needs to be removed from the list first!" & vbCrLf &
                       "Do you want to remove it?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
                        Else
                            If MessageBox.Show(Me, subxn & " subfolders of " & pth & " needs to be removed from the list first!" & vbCrLf &
                       "Do you want to remove the following entrys?" & vbCrLf & subx, "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
                        End If
                        ' The nested entries are removed before the new folder is added. This
                        ' keeps the list from holding both a parent folder and a folder inside it.
                        For Each pathto In opathto
                            If pathto.Trim <> "" Then
                                For i As Integer = 0 To ListBox1.Items.Count - 1
                                    If ListBox1.Items(i).ToString.ToUpper.Trim = pathto.ToUpper.Trim Then
                                        ListBox1.Items.RemoveAt(i)
                                        ' Only the first match is removed, since the duplicate
                                        ' checks keep each entry unique.
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ListBox1.Items.Add(pth)
                    ListBox1.Text = pth
                    UpdatePlaceholder()
                    SaveExceptions()
                    CreateLog("Path added to white list", "Folder " & pth & " has been added to white list", EventLogEntryType.Warning, True, 1)
                Catch ex As Exception
                    MessageBox.Show(Me, "Error adding folder: " & vbCrLf & vbCrLf & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End If
    End Sub

    Private Sub RemoveFolderToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RemoveFolderToolStripMenuItem.Click
        ' The log entry reads ListBox1.Text, so it is written before RemoveAt changes the
        ' selection.
        If MessageBox.Show(Me, "Do you want to remove " & ListBox1.Text & "?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
        If PictureBox4.Tag = "1" Then
            CreateLog("App deleted from white list", "Application " & ListBox1.Text & " has been removed from white list", EventLogEntryType.Warning, True, 1)
        Else
            CreateLog("Path deleted from white list", "Folder " & ListBox1.Text & " has been removed from white list", EventLogEntryType.Warning, True, 1)
        End If
        ListBox1.Items.RemoveAt(ListBox1.SelectedIndex)
        UpdatePlaceholder()
        SaveExceptions()
    End Sub

    Private Sub ContextMenuStrip3_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip3.Opening
        If ListBox1.SelectedItems.Count > 0 Then
            ' Which list is open is read from the menu text set by ShowWhitePaths or ShowWhiteApps.
            If ContextMenuStrip3.Items(0).Text = "Add new application" Then
                'App
                ContextMenuStrip3.Items(1).Text = "Remove " & ListBox1.Text.Substring(ListBox1.Text.LastIndexOf("\") + 1) & " from white list"
                ContextMenuStrip3.Items(3).Text = "Clear all applications from white list"
            Else
                'Path
                ContextMenuStrip3.Items(1).Text = "Remove " & ListBox1.Text & " from white list"
                ContextMenuStrip3.Items(3).Text = "Clear all paths from white list"
            End If
        End If
        ' With a single item, a backslash tells a real entry from the placeholder, because the
        ' placeholder texts contain none and stored folders and applications are full paths.
        Select Case ListBox1.Items.Count
            Case 1
                If ListBox1.Text.Contains("\") Then
                    RemoveFolderToolStripMenuItem.Visible = True
                Else
                    RemoveFolderToolStripMenuItem.Visible = False
                End If
                ClearToolStripMenuItem.Visible = False
                ToolStripSeparator2.Visible = False
            Case Else
                ' Remove acts on the selected entry, so it is offered only while one is selected.
                RemoveFolderToolStripMenuItem.Visible = ListBox1.SelectedItems.Count > 0
                ClearToolStripMenuItem.Visible = True
                ToolStripSeparator2.Visible = True
        End Select
    End Sub

    Private Sub ListBox1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ListBox1.KeyDown
        ' Unlike removal through the context menu, removing with Delete or Backspace writes no log
        ' entry.
        If e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Back Then
            If ListBox1.SelectedItems.Count < 1 Then Exit Sub
            If MessageBox.Show(Me, "Do you want to remove " & ListBox1.Text & "?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
            ListBox1.Items.RemoveAt(ListBox1.SelectedIndex)
            UpdatePlaceholder()
            SaveExceptions()
        End If
    End Sub

    Private Sub Form1_MouseEnter(sender As Object, e As System.EventArgs) Handles Me.MouseEnter
        ' Moving focus to the form takes it away from whichever child control held it while the
        ' pointer crosses the form and its panels.
        Me.Focus()
    End Sub

    Private Sub Panel1_MouseEnter(sender As Object, e As System.EventArgs) Handles Panel1.MouseEnter
        Me.Focus()
    End Sub

    Private Sub StatusPanelMain_MouseEnter(sender As Object, e As System.EventArgs) Handles StatusPanelMain.MouseEnter
        Me.Focus()
    End Sub

    Private Sub ActionsPanelMain_MouseEnter(sender As Object, e As System.EventArgs) Handles ActionsPanelMain.MouseEnter
        Me.Focus()
    End Sub

    Private Sub AdvancedPanelMain_MouseEnter(sender As Object, e As System.EventArgs) Handles AdvancedPanelMain.MouseEnter
        Me.Focus()
    End Sub

    Private Sub MailServerPanelMain_MouseEnter(sender As Object, e As System.EventArgs)
        Me.Focus()
    End Sub

    Private Sub GeneralSettingsPanelMain_MouseEnter(sender As Object, e As System.EventArgs) Handles GeneralSettingsPanelMain.MouseEnter
        Me.Focus()
    End Sub

    Private Sub Label56_TextChanged(sender As System.Object, e As System.EventArgs) Handles Label56.TextChanged
        If Label56.Text <> "Running" And Label56.Text <> "Stopped" Then Exit Sub
        ' SCStatus is updated only with "Running" or "Stopped", and only when the label differs
        ' from the stored value. Transitional texts are ignored.
        If Label56.Text = SCStatus Then Exit Sub
        SCStatus = Label56.Text
    End Sub

    Private Sub Label35_TextChanged(sender As System.Object, e As System.EventArgs) Handles Label35.TextChanged
    End Sub


    Private Sub Label1_MouseEnter(sender As Object, e As System.EventArgs) Handles Label1.MouseEnter
        ' Hovering switches the label to an underlined copy of its font, and leaving restores the
        ' regular style, so it reads as a link.
        Dim f As New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label1.Font = f
    End Sub

    Private Sub Label1_MouseLeave(sender As Object, e As System.EventArgs) Handles Label1.MouseLeave
        Dim f As New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)
        Label1.Font = f
    End Sub

    Private Sub Label64_Click(sender As System.Object, e As System.EventArgs) Handles Label64.Click
        SwitchPanels(LogPanelMain)
        RebuildEventsLog()
    End Sub
    Private Sub Label64_MouseEnter(sender As Object, e As System.EventArgs) Handles Label64.MouseEnter
        Dim f As New Font(Label64.Font.Name, Label64.Font.Size, FontStyle.Underline)
        Label64.Font = f
    End Sub

    Private Sub Label64_MouseLeave(sender As Object, e As System.EventArgs) Handles Label64.MouseLeave
        Dim f As New Font(Label64.Font.Name, Label64.Font.Size, FontStyle.Regular)
        Label64.Font = f
    End Sub

    Private Sub PictureBox91_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox91.Click
        SwitchPanels(LogPanelMain)
        RebuildEventsLog()
    End Sub

    Private Sub PictureBox91_MouseEnter(sender As System.Object, e As System.EventArgs) Handles PictureBox91.MouseEnter
        ' Hovering the picture underlines Label64 rather than itself, so the icon and the label
        ' act as one link to the log panel.
        Dim f As New Font(Label64.Font.Name, Label64.Font.Size, FontStyle.Underline)
        Label64.Font = f
    End Sub

    Private Sub PictureBox91_MouseLeave(sender As Object, e As System.EventArgs) Handles PictureBox91.MouseLeave
        Dim f As New Font(Label64.Font.Name, Label64.Font.Size, FontStyle.Regular)
        Label64.Font = f
    End Sub


    ''' <summary>
    ''' Refills DataGridView1 from the event log. A non-empty CeCaut becomes the search text in
    ''' TextBox1 and limits the rows to matching entries. An empty one clears TextBox1 and lists
    ''' everything. LogRefs makes a second call during a refill return at once.
    ''' </summary>
    Private Sub RebuildEventsLog(Optional ByVal CeCaut As String = "")
        If LogRefs Then Exit Sub
        LogRefs = True
        If CeCaut <> "" Then
            TextBox1.Text = CeCaut
        Else
            TextBox1.Text = ""
        End If
        Try
            ' When the EventLog service is stopped it is reconfigured and started before reading.
            ' When it is in any other state, control jumps straight to Ok. Failures here are
            ' swallowed, so reading is still attempted.
            Dim EventLogCS As New ServiceController("EventLog")
            If EventLogCS.Status = ServiceControllerStatus.Stopped Then
                CMDcuRSP("sc config ""EventLog"" start= auto")
                EventLogCS.Start()
            Else
                GoTo Ok
            End If
            EventLogCS = Nothing
        Catch ex As Exception

        End Try
Ok:

        Try
            If CeCaut = "" Then
                TextBox8.Text = "Loading..."
            Else
                TextBox8.Text = "Searching..."
            End If
            DataGridView1.Rows.Clear()
            ' DoEvents lets the "Loading..." or "Searching..." text paint before the potentially
            ' long loop.
            Application.DoEvents()
            DataGridView1.SuspendLayout()
            Using appLog As New EventLog("IxlaLia")
                For Each logEntry As EventLogEntry In appLog.Entries
                    Try
                        Dim ET As String = logEntry.EntryType.ToString
                        Try
                            ' Event IDs 0 to 8 map to the program's own category names. Any other
                            ' ID keeps the entry type's name, such as "Information".
                            If logEntry.EventID = 0 Then ET = "Engine status"
                            If logEntry.EventID = 1 Then ET = "Setting changed"
                            If logEntry.EventID = 2 Then ET = "Critical error"
                            If logEntry.EventID = 3 Then ET = "Threat detected"
                            If logEntry.EventID = 4 Then ET = "Application"
                            If logEntry.EventID = 5 Then ET = "File wiped"
                            If logEntry.EventID = 6 Then ET = "File restored"
                            If logEntry.EventID = 7 Then ET = "License changed"
                            If logEntry.EventID = 8 Then ET = "Proactivity applied"
                        Catch ex As Exception

                        End Try
                        If CeCaut <> "" Then
                            ' The search is a case-insensitive contains test on Source or Message.
                            ' An entry is skipped only when neither field contains TextBox1's
                            ' trimmed text.
                            If (Not logEntry.Source.ToLower Like "*" & TextBox1.Text.Trim.ToLower & "*") AndAlso (Not logEntry.Message.ToLower Like "*" & TextBox1.Text.Trim.ToLower & "*") Then Continue For
                        End If
                        Dim rowx() As String = Nothing
                        rowx = New String() {Nothing, ET,
                            Format(logEntry.TimeGenerated, "yyyy-MM-dd HH:mm:ss"), logEntry.Source, logEntry.Message}
                        DataGridView1.Rows.Add(rowx)
                        ' An event ID with no image in ImageList5 throws here. The row is already
                        ' added, so it stays with an empty icon cell and the outer Try moves on to
                        ' the next entry.
                        Dim ico As Image = ImageList5.Images(logEntry.EventID)
                        Try
                            DataGridView1.Item(0, DataGridView1.Rows.Count - 1).Value = ico
                        Catch exx As Exception

                        End Try
                    Catch ex As Exception

                    End Try
                Next
            End Using
            Try
                ' Column 2 holds "yyyy-MM-dd HH:mm:ss" text, which sorts by text in time order, so
                ' descending puts the newest entry first.
                DataGridView1.Sort(DataGridView1.Columns(2), System.ComponentModel.ListSortDirection.Descending)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
        TextBox8.Text = ""
        Try
            DataGridView1.ResumeLayout()
        Catch ex As Exception

        End Try
        Try
            ' Row 0 is selected and its message, column 4, shown in TextBox8. On an empty grid
            ' this throws and TextBox8 stays blank.
            DataGridView1.Rows(0).Selected = True
            TextBox8.Text = DataGridView1.Item(4, 0).Value
        Catch ex As Exception

        End Try
        ' LogRefs is cleared only at the end, so SelectionChanged ignores the row changes made
        ' during the refill.
        LogRefs = False
    End Sub

    Private Sub DataGridView1_RowEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.RowEnter

    End Sub

    Private Sub DataGridView1_SelectionChanged(sender As Object, e As System.EventArgs) Handles DataGridView1.SelectionChanged
        If LogRefs Then Exit Sub
        ' Shows the message column of the row holding the current cell in the detail box.
        TextBox8.Text = DataGridView1.Item(4, DataGridView1.CurrentCell.RowIndex).Value
    End Sub

    Private Sub DataGridView1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles DataGridView1.KeyDown
        ' F5 in the grid or in the detail box reloads the full log and drops any search text.
        If e.KeyCode = Keys.F5 Then
            RebuildEventsLog()
        End If
    End Sub

    Private Sub Button1_Click_2(sender As System.Object, e As System.EventArgs)
        RebuildEventsLog()
    End Sub

    Private Sub TextBox8_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        If e.KeyCode = Keys.F5 Then
            RebuildEventsLog()
        End If
    End Sub

    Private Sub Label5_Click(sender As System.Object, e As System.EventArgs) Handles Label5.Click
        SwitchPanels(ActionsPanelMain)
    End Sub

    Private Sub Label12_Click(sender As System.Object, e As System.EventArgs) Handles Label12.Click
        SwitchPanels(ActionsPanelMain)
    End Sub

    Private Sub Label10_Click(sender As System.Object, e As System.EventArgs) Handles Label10.Click
        SwitchPanels(ActionsPanelMain)
    End Sub

    Private Sub Label7_Click(sender As System.Object, e As System.EventArgs) Handles Label7.Click
        SwitchPanels(AdvancedPanelMain)
        ' Hiding Panel23 first fires Panel23_VisibleChanged, which resets both tags to "0".
        ' ShowWhitePaths then always opens the folder list instead of toggling it shut.
        Panel23.Visible = False
        ShowWhitePaths()
    End Sub

    Private Sub Label26_Click(sender As System.Object, e As System.EventArgs) Handles Label26.Click
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
        ShowWhitePaths()
    End Sub

    ''' <summary>
    ''' Both tags at "0" mean neither list is open, so the next ShowWhitePaths or ShowWhiteApps call
    ''' opens its list.
    ''' </summary>
    Private Sub Panel23_VisibleChanged(sender As Object, e As System.EventArgs) Handles Panel23.VisibleChanged
        If Not Panel23.Visible Then
            ' Restores the collapsed layout, with Panel35 at 15 and Panel4 at 94, and resets both
            ' list buttons to the inactive image 0.
            Panel35.Top = 15
            Panel4.Top = 94
            PictureBox78.Tag = "0"
            PictureBox4.Tag = "0"
            PictureBox78.Image = ImageList4.Images(0)
            PictureBox4.Image = ImageList4.Images(0)
        End If
    End Sub

    Private Sub Label43_Click(sender As System.Object, e As System.EventArgs) Handles Label43.Click
        ShowWhitePaths()
    End Sub

    Private Sub PictureBox78_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox78.Click
        ShowWhitePaths()
    End Sub

    ''' <summary>
    ''' Loads the folder list and toggles its panel. PictureBox4's tag is cleared first, so
    ''' switching from the application list opens the folder list instead of closing it.
    ''' </summary>
    Public Sub ShowWhitePaths()
        ' Image 1 marks the active list's button and image 0 the other one.
        PictureBox78.Image = ImageList4.Images(1)
        PictureBox4.Image = ImageList4.Images(0)
        ListBox1.Items.Clear()
        Try
            Dim Saved As String = Settings.ExclusionPaths
            ' Saved text such as "C:\A;D:\B;" splits into "C:\A", "D:\B" and a trailing empty
            ' part, which the Trim test skips.
            Dim Entries As New List(Of String)(Saved.Split(";"))
            If Entries.Count > 0 Then
                For x As Integer = 0 To Entries.Count - 1
                    If Entries.Item(x).Trim <> "" Then ListBox1.Items.Add(Entries.Item(x))
                Next
            End If
        Catch ex As Exception

        End Try
        ' ContextMenuStrip3_Opening later reads these texts to tell which list is open.
        ContextMenuStrip3.Items(0).Text = "Add new path"
        ContextMenuStrip3.Items(1).Text = "Remove path"
        ContextMenuStrip3.Items(2).Text = "Clear all"
        Placeholder = "Right click to add a path"
        PictureBox4.Tag = "0"
        ' A tag of "0" opens the panel directly below Panel35, with Panel4 moved 7 pixels below
        ' it. Otherwise hiding Panel23 closes it, and Panel23_VisibleChanged then resets both
        ' tags.
        If PictureBox78.Tag = "0" Then
            PictureBox78.Tag = "1"
            Panel35.Top = 15
            Panel23.Visible = True
            Panel23.Top = Panel35.Top + Panel35.Height
            Panel4.Top = Panel23.Top + Panel23.Height + 7
            UpdatePlaceholder()
        Else
            Panel23.Visible = False
        End If
    End Sub

    Private Sub PictureBox4_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox4.Click
        ShowWhiteApps()
    End Sub

    Private Sub Label3_Click_1(sender As System.Object, e As System.EventArgs) Handles Label3.Click
        ShowWhiteApps()
    End Sub

    ''' <summary>
    ''' Mirrors ShowWhitePaths for the application list. Panel23 opens below Panel4, which stays at
    ''' 94, instead of between Panel35 and Panel4.
    ''' </summary>
    Public Sub ShowWhiteApps()
        PictureBox78.Image = ImageList4.Images(0)
        PictureBox4.Image = ImageList4.Images(1)
        ListBox1.Items.Clear()
        Try
            Dim Saved As String = Settings.ExclusionApps
            Dim Entries As New List(Of String)(Saved.Split(";"))
            If Entries.Count > 0 Then
                For x As Integer = 0 To Entries.Count - 1
                    If Entries.Item(x).Trim <> "" Then ListBox1.Items.Add(Entries.Item(x))
                Next
            End If
        Catch ex As Exception

        End Try
        ContextMenuStrip3.Items(0).Text = "Add new application"
        ContextMenuStrip3.Items(1).Text = "Remove application"
        ContextMenuStrip3.Items(2).Text = "Clear all"
        Placeholder = "Right click to add an application"
        PictureBox78.Tag = "0"
        If PictureBox4.Tag = "0" Then
            PictureBox4.Tag = "1"
            Panel35.Top = 15
            Panel4.Top = 94
            Panel23.Visible = True
            Panel23.Top = Panel4.Top + Panel4.Height
            UpdatePlaceholder()
        Else
            Panel23.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The list holds either only the Placeholder (greyed, unselectable, Remove disabled) or
    ''' only real entries, never a mix. The placeholder is added when the list empties and dropped
    ''' once a real entry joins it.
    ''' </summary>
    Public Sub UpdatePlaceholder()
        ' An empty list gets the placeholder, greyed with the Control colour, with selection
        ' turned off so it cannot be picked or removed.
        If ListBox1.Items.Count = 0 Then
            ListBox1.Items.Add(Placeholder)
            ListBox1.ForeColor = Color.FromKnownColor(KnownColor.Control)
            RemoveFolderToolStripMenuItem.Enabled = False
            ListBox1.SelectionMode = SelectionMode.None
            Return
        End If
        If ListBox1.Items.Count = 1 Then
            If ListBox1.Items(0) = Placeholder Then
                ListBox1.ForeColor = Color.FromKnownColor(KnownColor.Control)
                RemoveFolderToolStripMenuItem.Enabled = False
                ListBox1.SelectionMode = SelectionMode.None
            Else
                ListBox1.ForeColor = Color.Black
                RemoveFolderToolStripMenuItem.Enabled = True
                ListBox1.SelectionMode = SelectionMode.One
            End If
        Else
            ' Walking backwards keeps RemoveAt from shifting items not yet visited. For example
            ' [placeholder, "C:\A"] drops index 0 and leaves "C:\A".
            For x As Integer = ListBox1.Items.Count - 1 To 0 Step -1
                If ListBox1.Items(x) = Placeholder Then
                    ListBox1.Items.RemoveAt(x)
                End If
            Next
            RemoveFolderToolStripMenuItem.Enabled = True
            ListBox1.SelectionMode = SelectionMode.One
            ListBox1.ForeColor = Color.Black
        End If
    End Sub

    Private Sub SaveExceptions()
        Try
            Dim AllSite As String = ""
            For Each s As String In ListBox1.Items
                ' Entries are joined with a trailing semicolon each, skipping the placeholder. For
                ' example two folders give "C:\A;D:\B;", which ShowWhitePaths splits back apart.
                If s <> Placeholder Then
                    AllSite = AllSite & s & ";"
                End If
            Next
            ' PictureBox78's tag of "1" writes the folder setting, and any other value writes the
            ' application setting.
            If PictureBox78.Tag = "1" Then
                Settings.ExclusionPaths = AllSite
            Else
                Settings.ExclusionApps = AllSite
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error saving list: " & vbCrLf & vbCrLf & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failed write shows the error and returns, so CountExceptions and CallService run
            ' only after the setting was stored.
            Exit Sub
        End Try
        CountExceptions()
        CallService()
    End Sub


End Class
