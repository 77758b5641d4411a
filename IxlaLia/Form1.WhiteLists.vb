' Manages the application and folder white lists, which are saved as semicolon-separated strings
' in Settings.ExclusionApps and Settings.ExclusionPaths. It also dispatches context-menu clicks
' that switch panels, wipe or restore files, reboot, or reinstall. Each add or remove method first
' reloads ListBox1 from the saved string and edits the list box as a working copy. It then
' rebuilds the string from the items, skipping Placeholder, and saves it; CountExceptions and
' CallService run after a successful save. IsInWhitePath and IsInWhiteApp read the saved strings
' directly, while the mouse handlers select grid rows for a menu and show tooltips for list items
' too wide to read.
Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles clicks from many menu items by matching the item's Text; sender is late-bound, so
    ''' any object with Text and Tag works. Application, wipe, restore and remove-application items
    ''' carry their file path in Tag, while path items embed the folder in the text, which is
    ''' stripped to get it. Branches that only switch panels, reboot or reinstall leave with Exit
    ''' Sub; every other branch, and text matching no branch, falls through to RebuildEventsLog.
    ''' </summary>
    Sub item_Click(sender As Object, e As EventArgs)
        Dim str As String = sender.text
        If str.StartsWith("Add to white list application ") Then
            AddWhiteApp(sender.tag)

        ElseIf str = "Reboot computer" Then
            ' Restarts Windows at once (-r restart, -f force-close applications, -t 0 no delay);
            ' Wait is True, so the call blocks until the shutdown command returns.
            Shell("Shutdown -r -f -t 0", AppWinStyle.Hide, True)
            Exit Sub

        ElseIf str = "Reinstall IxlaLia" Then
            Try
                ' StartUpdate runs on a worker thread while this loop polls every 50 ms and pumps
                ' messages with DoEvents, so the form keeps repainting, yet the handler does not
                ' return until the thread ends.
                Dim thr As New Thread(AddressOf StartUpdate)
                thr.Start()
                While thr.IsAlive
                    System.Threading.Thread.Sleep(50)
                    Application.DoEvents()
                End While
            Catch
                ' Reached when creating or starting the thread throws; the download page is then
                ' opened in the default browser instead.
                Process.Start("http://www.vendor.example/index.html#download")
            End Try
            Exit Sub

        ElseIf str = "Go to dashboard" Then
            SwitchPanels(StatusPanelMain)
            Exit Sub

        ElseIf str = "Go to white listed applications" Then
            SwitchPanels(AdvancedPanelMain)
            Panel23.Visible = False
            ShowWhiteApps()
            Exit Sub

        ElseIf str = "Go to white listed paths" Then
            SwitchPanels(AdvancedPanelMain)
            Panel23.Visible = False
            ShowWhitePaths()
            Exit Sub

        ElseIf str = "Go to settings" Then
            SwitchPanels(GeneralSettingsPanelMain)
            Exit Sub

        ElseIf str.StartsWith("Add to white list path ") Then
            ' For text "Add to white list path C:\Data" the folder passed on is "C:\Data".
            AddWhitePath(str.Replace("Add to white list path ", "").Trim)

        ElseIf str.StartsWith("Remove application ") AndAlso str.EndsWith(" from white list") Then
            RemoveWhiteApp(sender.tag)

        ElseIf str.StartsWith("Remove path ") AndAlso str.EndsWith(" from white list") Then
            ' "Remove path C:\Data from white list" yields "C:\Data" once both phrases are
            ' removed.
            RemoveWhitePath(str.Replace("Remove path ", "").Replace(" from white list", "").Trim)

        ElseIf str.StartsWith("Wipe ") Then
            ' The file path comes from Tag, not from the menu text.
            str = CStr(sender.tag)
            Dim isinwhite As Boolean = False
            ' Looks the path up in column 1 of DataGridView2, ignoring case and surrounding
            ' spaces; a row whose cell value is Nothing throws on ToString and is skipped by the
            ' empty Catch.
            For i As Integer = 0 To DataGridView2.Rows.Count - 1
                Try
                    If String.Equals(DataGridView2.Item(1, i).Value.ToString.Trim, str.Trim, StringComparison.OrdinalIgnoreCase) Then
                        isinwhite = True
                        Exit For
                    End If
                Catch
                End Try
            Next
            ' A path found in the grid goes to WipeMatchingPathAsync. Any other file is passed to
            ' UnLock and Kill, then deleted here if it still exists, with a log entry on success
            ' and a message box on failure.
            If isinwhite Then
                WipeMatchingPathAsync(str)
            Else
                UnLock(str)
                Kill(str)
                Try
                    If File.Exists(str) Then File.Delete(str)
                    CreateLog("File wiped", "File " & str & " has been permanently deleted.", EventLogEntryType.Warning, True, 5)
                Catch ex As Exception
                    MessageBox.Show(Me, "Error wiping file: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

        ElseIf str.StartsWith("Restore ") Then
            ' DoLists becomes True only when the text ends with the suffix that also asks to add
            ' the file to the white list; the plain " from quarantine" suffix sets it back to
            ' False.
            Dim DoLists As Boolean = False
            If str.EndsWith(" from quarantine and add it to white list") Then
                str = str.Replace(" from quarantine and add it to white list", "")
                DoLists = True
            End If
            If str.EndsWith(" from quarantine") Then
                str = str.Replace(" from quarantine", "")
                DoLists = False
            End If
            ' Only DoLists is taken from the text; the path actually restored is read from Tag.
            str = CStr(sender.tag)
            RestoreMatchingPathAsync(str, DoLists)
        End If
        ' Reached after add, remove, wipe and restore actions, and when no branch matched the
        ' text.
        RebuildEventsLog("")
    End Sub

    ''' <summary>
    ''' Removes one folder from the path white list by reloading ListBox1, selecting the entry and
    ''' deleting it, then rewriting Settings.ExclusionPaths from the items that remain.
    ''' </summary>
    Sub RemoveWhitePath(path As String)
        ' ListBox1 is rebuilt from the saved string each time, so earlier content is discarded; if
        ' reading or splitting the setting throws, the list stays empty.
        ListBox1.Items.Clear()
        Try
            Dim arr = Settings.ExclusionPaths
            ' The saved format ends every entry with ";". For example, "C:\A;D:\B;" splits into
            ' "C:\A", "D:\B" and "", and the Trim test drops the blank piece.
            Dim array As New List(Of String)(arr.Split(";"c))
            If array.Count > 0 Then
                For i = 0 To array.Count - 1
                    If array(i).Trim <> "" Then
                        ListBox1.Items.Add(array(i))
                    End If
                Next
            End If
        Catch
        End Try
        Try
            Dim choice As String = path
            ' In Like, "?" matches any single character, so trap folders on every drive letter are
            ' refused; the underscores are literal.
            If choice Like "?:\___IxlaLia_Trap_Folder*" Then
                MessageBox.Show(Me, "Can't select own trap folders!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            ' Setting Text selects the item whose text matches. When none does, SelectedIndex
            ' stays -1, RemoveAt throws, and the outer Catch reports "Error deleting folder".
            ListBox1.Text = choice
            ListBox1.Items.RemoveAt(ListBox1.SelectedIndex)
            UpdatePlaceholder()
            Try
                Dim newstr As String = ""
                For Each element As String In ListBox1.Items
                    ' An entry equal to Placeholder is never written back into the saved string.
                    If element <> Placeholder Then
                        newstr &= element & ";"
                    End If
                Next
                ' Written only after the list box edit succeeds; on a save failure the method
                ' returns before CountExceptions and CallService run.
                Settings.ExclusionPaths = newstr
                CreateLog("Path deleted from white list", "Folder " & ListBox1.Text & " has been removed from white list", EventLogEntryType.Warning, True, 1)
            Catch ex As Exception
                MessageBox.Show(Me, "Error saving list: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            CountExceptions()
            CallService()
        Catch ex As Exception
            MessageBox.Show(Me, "Error deleting folder: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Adds a folder to the path white list after a chain of checks, each of which can end the
    ''' method with a message. The folder must not be a trap folder and must be on a fixed drive; a
    ''' whole drive needs confirmation. It must also not be listed already and not lie inside a
    ''' listed folder.
    ''' </summary>
    Public Sub AddWhitePath(path As String)
        ListBox1.Items.Clear()
        Try
            Dim arr = Settings.ExclusionPaths
            Dim array As New List(Of String)(arr.Split(";"c))
            If array.Count > 0 Then
                For i = 0 To array.Count - 1
                    If array(i).Trim <> "" Then
                        ListBox1.Items.Add(array(i))
                    End If
                Next
            End If
        Catch
        End Try
        Try
            Dim choice As String = path
            If choice Like "?:\___IxlaLia_Trap_Folder*" Then
                MessageBox.Show(Me, "Can't select own trap folders!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            Dim foundit As Boolean = False
            ' Drives whose properties throw, such as ones that are not ready, are skipped. The
            ' choice must begin with a fixed drive's root; for example, "c:\data" matches drive
            ' "C:\" once both are lower-cased.
            For Each vi As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                Try
                    If vi.DriveType = System.IO.DriveType.Fixed Then
                        If choice.ToLower.StartsWith(vi.Name.ToLower) Then foundit = True : Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            If Not foundit Then
                MessageBox.Show(Me, "Only fixed drives can be selected!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' A length of 3 is a bare root such as "D:\", so the user must confirm before the
            ' whole drive is listed.
            If choice.Length = 3 Then
                If MessageBox.Show(Me, "Are you sure you want to white list the entire drive " & choice & "?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            End If
            Dim matchchildstring As String = ""
            Dim matchchild As Integer = 0
            For i = 0 To ListBox1.Items.Count - 1
                If choice.ToUpper.Trim = ListBox1.Items(i).ToString.ToUpper.Trim Then
                    ListBox1.Text = choice
                    MessageBox.Show(Me, choice & " is already excluded!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            Next
            For i = 0 To ListBox1.Items.Count - 1
                ' An existing entry whose folder holds choice already covers it, so nothing is
                ' added.
                If IsSubPath(choice, ListBox1.Items(i).ToString) Then
                    ListBox1.SelectedIndex = i
                    MessageBox.Show(Me, choice & " is already excluded as subfolder of " & ListBox1.Text, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                ElseIf IsSubPath(ListBox1.Items(i).ToString, choice) Then
                    If matchchild > 0 Then matchchildstring &= vbNewLine
                    matchchildstring &= ListBox1.Items(i).ToString
                    matchchild += 1
                End If
            Next

            If matchchild > 0 Then
                ' Matches were joined with vbNewLine (CR LF) but are split on CR only, so each
                ' match after the first begins with LF, which the Trim calls below remove. For
                ' "C:\A\B" and "C:\A\C" the pieces are "C:\A\B" and LF & "C:\A\C".
                Dim listofmatches As New List(Of String)(matchchildstring.Split(ChrW(13)))
                If matchchild = 1 Then
                    If MessageBox.Show(Me, listofmatches(0) & " is a subfolder of " & choice & " and needs to be removed from the list first!" & vbNewLine & "Do you want to remove it?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                        Exit Sub
                    End If
                Else
                    If MessageBox.Show(Me, matchchild & " subfolders of " & choice & " needs to be removed from the list first!" & vbNewLine & "Do you want to remove the following entrys?" & vbNewLine & matchchildstring, "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                        Exit Sub
                    End If
                End If
                For Each stringtoremove As String In listofmatches
                    If stringtoremove.Trim <> "" Then
                        For i = 0 To ListBox1.Items.Count - 1
                            If ListBox1.Items(i).ToString.ToUpper.Trim = stringtoremove.ToUpper.Trim Then
                                ' Exit For after RemoveAt matters: removing an item shifts later
                                ' indices down, while the loop bound was fixed when the loop
                                ' began.
                                ListBox1.Items.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            ' Reached only after any subfolders found above were removed with the user's consent.
            ListBox1.Items.Add(choice)
            ListBox1.Text = choice
            UpdatePlaceholder()


            Try
                Dim newstr As String = ""
                For Each element As String In ListBox1.Items
                    If element <> Placeholder Then
                        newstr &= element & ";"
                    End If
                Next
                Settings.ExclusionPaths = newstr
                CreateLog("Path added to white list", "Folder " & ListBox1.Text & " has been added to white list", EventLogEntryType.Warning, True, 1)
            Catch ex As Exception
                MessageBox.Show(Me, "Error saving list: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            CountExceptions()
            CallService()

        Catch ex As Exception
            MessageBox.Show(Me, "Error adding folder: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Adds an application path to the app white list. Unlike folders, it is only checked for lying
    ''' on a fixed drive and for an exact duplicate ignoring case; there is no trap-folder or
    ''' parent/child check.
    ''' </summary>
    Public Sub AddWhiteApp(app As String)
        ListBox1.Items.Clear()
        Try
            ' If reading the setting fails, the list box stays empty, so the duplicate check below
            ' sees no entries.
            Dim arr = Settings.ExclusionApps
            Dim array As New List(Of String)(arr.Split(";"c))
            If array.Count > 0 Then
                For i = 0 To array.Count - 1
                    If array(i).Trim <> "" Then
                        ListBox1.Items.Add(array(i))
                    End If
                Next
            End If
        Catch
        End Try
        Try

            Dim choice As String = app

            Dim foundit As Boolean = False
            For Each vi As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                Try
                    If vi.DriveType = System.IO.DriveType.Fixed Then
                        If choice.ToLower.StartsWith(vi.Name.ToLower) Then foundit = True : Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            If Not foundit Then
                MessageBox.Show(Me, "Only applications from fixed drives can be selected!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If


            For i = 0 To ListBox1.Items.Count - 1
                If choice.ToUpper.Trim = ListBox1.Items(i).ToString.ToUpper.Trim Then
                    ListBox1.Text = choice
                    MessageBox.Show(Me, choice & " is already excluded!", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            Next
            ListBox1.Items.Add(choice)
            ListBox1.Text = choice
            UpdatePlaceholder()
            Try
                Dim newstr As String = ""
                For Each element As String In ListBox1.Items
                    If element <> Placeholder Then
                        newstr &= element & ";"
                    End If
                Next
                ' Same format as the path list: each entry is followed by ";".
                Settings.ExclusionApps = newstr
                CreateLog("App added to white list", "Application " & ListBox1.Text & " has been added to white list", EventLogEntryType.Warning, True, 1)
            Catch ex As Exception
                MessageBox.Show(Me, "Error saving list: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            CountExceptions()
            CallService()
        Catch ex As Exception
            MessageBox.Show(Me, "Error adding application: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Removes one application from the app white list, mirroring RemoveWhitePath but without the
    ''' trap-folder check.
    ''' </summary>
    Sub RemoveWhiteApp(app As String)
        ListBox1.Items.Clear()
        Try
            Dim arr = Settings.ExclusionApps
            Dim array As New List(Of String)(arr.Split(";"c))
            If array.Count > 0 Then
                For i = 0 To array.Count - 1
                    If array(i).Trim <> "" Then
                        ListBox1.Items.Add(array(i))
                    End If
                Next
            End If
        Catch
        End Try
        Try
            Dim choice As String = app
            ' As in RemoveWhitePath, an app that is not in the list leaves SelectedIndex at -1, and RemoveAt
            ' throws into the outer Catch.
            ListBox1.Text = choice
            ListBox1.Items.RemoveAt(ListBox1.SelectedIndex)
            UpdatePlaceholder()
            Try
                Dim newstr As String = ""
                For Each element As String In ListBox1.Items
                    If element <> Placeholder Then
                        newstr &= element & ";"
                    End If
                Next
                Settings.ExclusionApps = newstr
                CreateLog("App deleted from white list", "Application " & ListBox1.Text & " has been deleted from white list", EventLogEntryType.Warning, True, 1)
            Catch ex As Exception
                MessageBox.Show(Me, "Error saving list: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            CountExceptions()
            CallService()
        Catch ex As Exception
            MessageBox.Show(Me, "Error deleting application: " & vbNewLine & vbNewLine & ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the file name unchanged; callers get back exactly the string they passed.
    ''' </summary>
    Function OrigCase(ByVal filename As String) As String
        Return filename
    End Function

    ''' <summary>
    ''' Reads Settings.ExclusionPaths afresh on each call, so it sees the last saved list rather
    ''' than ListBox1.
    ''' </summary>
    Function IsInWhitePath(path As String) As Boolean
        Dim arr = Settings.ExclusionPaths
        Dim array As New List(Of String)(arr.Split(";"c))
        If array.Count > 0 Then
            For i = 0 To array.Count - 1
                If array(i).Trim <> "" Then
                    ' Path matches when it is an entry's folder or lies under it. For example,
                    ' entry "C:\Data" covers "C:\Data\Sub" but neither "C:\" nor "C:\Data2".
                    If IsSubPath(path, array(i)) Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches only an exact path, ignoring case and outer spaces. For example, entry
    ''' "C:\Tools\a.exe" matches " c:\tools\A.EXE" but not another file in the same folder.
    ''' </summary>
    Function IsInWhiteApp(path As String) As Boolean
        Dim arr = Settings.ExclusionApps
        Dim array As New List(Of String)(arr.Split(";"c))
        If array.Count > 0 Then
            For i = 0 To array.Count - 1
                If array(i).Trim <> "" Then
                    If array(i).Trim.ToLower = path.Trim.ToLower Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Right-clicking a cell makes it current and selects its whole row before ContextMenuStrip5
    ''' opens, so the menu acts on the row under the pointer.
    ''' </summary>
    Private Sub DataGridView1_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseDown
        ' A header has row or column index -1 and no cell to act on.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            DataGridView1.CurrentCell = DataGridView1(e.ColumnIndex, e.RowIndex)
            DataGridView1.CurrentCell.Selected = False
            ' Pumps pending messages so the cell's deselection is processed before the row is
            ' selected.
            Application.DoEvents()
            ' The whole row, as the menu reads SelectedRows (Mono selects only the cell otherwise).
            DataGridView1.Rows(e.RowIndex).Selected = True
            ' Show is skipped while the menu is already open, so a second right-click does not
            ' reopen it.
            If ContextMenuStrip5.Visible = False Then ContextMenuStrip5.Show()
        End If
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets any failing statement, such as reading Items(0) from an empty
    ''' list, be skipped rather than raise.
    ''' </summary>
    Private Sub ListBox1_MouseMove(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseMove
        On Error Resume Next
        ' When the first item starts with "Right ", selection is cleared and turned off; otherwise
        ' single selection is restored.
        If ListBox1.Items(0).trim.startswith("Right ") Then
            ListBox1.SelectedIndex = -1
            ListBox1.SelectionMode = SelectionMode.None
        Else
            ListBox1.SelectionMode = SelectionMode.One
            Dim pos As Point = ListBox1.PointToClient(Control.MousePosition)
            Dim index = ListBox1.IndexFromPoint(pos)

            If index > -1 Then
                Dim item = ListBox1.Items(index).ToString
                Dim g = ListBox1.CreateGraphics()

                ' A tooltip with the full text appears only when the item under the pointer is
                ' wider than the list's client area; narrower items clear it.
                If g.MeasureString(item, ListBox1.Font).Width > ListBox1.ClientRectangle.Width Then
                    ToolTip1.SetToolTip(ListBox1, item)
                Else
                    ToolTip1.SetToolTip(ListBox1, "")
                End If
                g.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does the same as the "Go to white listed applications" menu branch.
    ''' </summary>
    Private Sub Label23_Click(sender As Object, e As EventArgs) Handles Label23.Click 'white listed apps
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
        ShowWhiteApps()
    End Sub
    ''' <summary>
    ''' Same as Label23_Click.
    ''' </summary>
    Private Sub Label9_Click(sender As Object, e As EventArgs) Handles Label9.Click
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
        ShowWhiteApps()
    End Sub

End Class
