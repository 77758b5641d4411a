' Builds the right-click menu for the event log grid each time it opens, choosing actions from the
' first selected row: column 1 holds the event kind, column 3 a sub-kind and column 4 the detail
' text. Plain event kinds map to fixed navigation, repair or settings items. Threat events are
' parsed line by line: double-quoted values are pulled from each line and become white list,
' restore and wipe items. White list state comes from IsInWhiteApp and IsInWhitePath, quarantine
' membership from column 1 of DataGridView2, and shown paths pass through OrigCase. Any exception
' ends the build with the items added so far, and an empty menu is cancelled.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on every opening before the menu appears, so the items reflect the selected row,
    ''' Label56, DataGridView2 and the file system at that moment.
    ''' </summary>
    Private Sub ContextMenuStrip5_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip5.Opening
        ' The Try spans the whole build. No selected row, a null cell, or a detail line with fewer
        ' quoted values than an index below expects all throw into the empty Catch, which keeps
        ' whatever items were already added.
        Try
            ' Items from the previous opening are discarded so the menu is rebuilt from scratch
            ' for the row now selected.
            ContextMenuStrip5.Items.Clear()
            ' Each event kind is tested in its own If block against column 1 of SelectedRows(0),
            ' so only the first selected row drives the menu even when several rows are selected.
            If DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "File restored" Then
                ' Strips the fixed wording around the path in the detail cell: "File C:\Data\a.doc
                ' has been restored." becomes "C:\Data\a.doc". The Replace and Trim calls are late
                ' bound on the cell's Object value.
                Dim file As String = DataGridView1.Item(4, DataGridView1.SelectedRows(0).Index).Value.replace("File ", "").replace(" has been restored.", "").trim
                ' A wipe item is offered only while the restored file is still on disk; otherwise
                ' this event kind adds nothing.
                If IO.File.Exists(file) Then
                    ' The existence test uses the parsed text, while the OrigCase result is what
                    ' is shown and stored in Tag.
                    file = OrigCase(file)
                    Dim item1 As New ToolStripMenuItem
                    ' All items share item_Click; items with no Tag, such as the navigation
                    ' entries, differ from one another only by their Text.
                    AddHandler item1.Click, AddressOf item_Click
                    If file.Contains("\") Then
                        ' The label keeps only what follows the last backslash, so "C:\Data\a.doc"
                        ' is shown as "Wipe a.doc" while Tag keeps the full path.
                        item1.Text = "Wipe " & file.Substring(file.LastIndexOf("\") + 1)
                    Else
                        item1.Text = file
                    End If
                    item1.Tag = file
                    ContextMenuStrip5.Items.Add(item1)
                End If
            End If

            ' Critical errors branch on column 3: license errors lead to the dashboard, while
            ' missing files and driver problems offer a repair action only when Label56 does not
            ' read "Running".
            If DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "Critical error" Then
                If DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value = "License error" Then
                    Dim item1 As New ToolStripMenuItem
                    AddHandler item1.Click, AddressOf item_Click
                    item1.Text = "Go to dashboard"
                    ContextMenuStrip5.Items.Add(item1)
                ElseIf DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value = "Files missing" Then
                    ' When Label56 reads "Running", the dashboard item is offered in place of the
                    ' reinstall item.
                    If Not Label56.Text = "Running" Then
                        Dim item1 As New ToolStripMenuItem
                        AddHandler item1.Click, AddressOf item_Click
                        item1.Text = "Reinstall IxlaLia"
                        ContextMenuStrip5.Items.Add(item1)
                    Else
                        Dim item1 As New ToolStripMenuItem
                        AddHandler item1.Click, AddressOf item_Click
                        item1.Text = "Go to dashboard"
                        ContextMenuStrip5.Items.Add(item1)
                    End If
                ElseIf DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value = "Driver error" Then
                    Dim data As String = DataGridView1.Item(4, DataGridView1.SelectedRows(0).Index).Value
                    If Not Label56.Text = "Running" Then
                        Dim comment As String = DataGridView1.Item(4, DataGridView1.SelectedRows(0).Index).Value
                        ' A detail that begins with the fixed driver reboot sentence gets a reboot
                        ' item; any other driver error text gets the reinstall item.
                        If comment.StartsWith("IxlaLia's CBFS driver needs a reboot to install properly!") Then
                            Dim item1 As New ToolStripMenuItem
                            AddHandler item1.Click, AddressOf item_Click
                            item1.Text = "Reboot computer"
                            ContextMenuStrip5.Items.Add(item1)
                        Else
                            Dim item1 As New ToolStripMenuItem
                            AddHandler item1.Click, AddressOf item_Click
                            item1.Text = "Reinstall IxlaLia"
                            ContextMenuStrip5.Items.Add(item1)
                        End If
                    Else
                        ' With Label56 reading "Running", driver errors also fall back to the
                        ' dashboard item.
                        Dim item1 As New ToolStripMenuItem
                        AddHandler item1.Click, AddressOf item_Click
                        item1.Text = "Go to dashboard"
                        ContextMenuStrip5.Items.Add(item1)
                    End If
                End If
            End If

            ' Engine status, license change and application events each reduce to a single
            ' dashboard item.
            If DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "Engine status" OrElse DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "License changed" Then
                Dim item1 As New ToolStripMenuItem
                AddHandler item1.Click, AddressOf item_Click
                item1.Text = "Go to dashboard"
                ContextMenuStrip5.Items.Add(item1)
            ElseIf DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "Application" Then
                Dim item1 As New ToolStripMenuItem
                AddHandler item1.Click, AddressOf item_Click
                item1.Text = "Go to dashboard"
                ContextMenuStrip5.Items.Add(item1)
            End If

            ' Proactivity events offer only a jump to the settings page.
            If DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "Proactivity applied" Then
                Dim item1 As New ToolStripMenuItem
                AddHandler item1.Click, AddressOf item_Click
                item1.Text = "Go to settings"
                ContextMenuStrip5.Items.Add(item1)
            End If

            If DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "Setting changed" Then
                ' Column 3 names the changed setting. A name ending in " white list", or starting
                ' with "Path white list" or "App white list", leads to a white list page; any
                ' other name leads to settings.
                If DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value.endswith(" white list") OrElse DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value.startswith("Path white list") OrElse DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value.startswith("App white list") Then
                    ' Only names starting with "Path " go to the path page. Every other white list
                    ' name goes to the application page, including one such as "Custom white list"
                    ' that only matched by its ending.
                    If DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value.startswith("Path ") Then
                        Dim item1 As New ToolStripMenuItem
                        AddHandler item1.Click, AddressOf item_Click
                        item1.Text = "Go to white listed paths"
                        ContextMenuStrip5.Items.Add(item1)
                    Else
                        Dim item1 As New ToolStripMenuItem
                        AddHandler item1.Click, AddressOf item_Click
                        item1.Text = "Go to white listed applications"
                        ContextMenuStrip5.Items.Add(item1)
                    End If
                ElseIf DataGridView1.Item(3, DataGridView1.SelectedRows(0).Index).Value = "File wiped" Then

                Else
                    Dim item1 As New ToolStripMenuItem
                    AddHandler item1.Click, AddressOf item_Click
                    item1.Text = "Go to settings"
                    ContextMenuStrip5.Items.Add(item1)
                End If
            End If

            ' Threat events carry a multi-line report in column 4. Each line is recognised by its
            ' leading or trailing wording, and its double-quoted values are mined for paths.
            If DataGridView1.Item(1, DataGridView1.SelectedRows(0).Index).Value = "Threat detected" Then
                Dim data As String = DataGridView1.Item(4, DataGridView1.SelectedRows(0).Index).Value
                ' Each line is trimmed before its wording is tested, so whitespace left around it
                ' by the split does not prevent a match.
                Dim list As New List(Of String)(data.Split(vbCrLf))
                For Each line As String In list
                    ' Multirename and trap-folder lines treat every quote-separated segment as a
                    ' possible process path; only segments containing a backslash enter the white
                    ' list step.
                    If line.Trim.StartsWith("Heuristic engine detected multirename suspicious activity ") OrElse line.Trim.StartsWith("Heuristic engine detected suspicious activity on trap folders done by process") Then
                        ' Splitting on the double-quote character puts quoted text at odd indexes:
                        ' a "X" b "Y" gives "a ", "X", " b ", "Y", "". The wording segments are
                        ' walked too.
                        Dim list2 As New List(Of String)(line.Split(Chr(34)))
                        For Each line2 As String In list2
                            ' OrigCase runs before both the white list test and the labels, so
                            ' IsInWhiteApp receives the adjusted path.
                            line2 = OrigCase(line2)
                            ' found becomes True once the process is known to be white listed,
                            ' either from a remove item already in the menu or from one just
                            ' added. It decides whether the combined restore-and-white-list item
                            ' is offered.
                            Dim found As Boolean = False
                            If line2.Contains("\") Then
                                ' A process not yet white listed gets an add item only if its file
                                ' exists and no item with the same label is already in the menu.
                                If Not IsInWhiteApp(line2) Then
                                    ' Items are matched by label, and the label holds only the
                                    ' file name. Two processes with the same file name in
                                    ' different folders therefore yield one item, and the first
                                    ' path seen supplies the Tag.
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If line2.Contains("\") Then
                                            If tst.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1) Then
                                                ' A duplicate label skips the rest of the white list
                                                ' step and goes straight to the quarantine checks
                                                ' for this segment; found stays False.
                                                GoTo 11
                                            End If
                                        Else
                                            If tst.Text = "Add to white list application " & line2 Then
                                                GoTo 11
                                            End If
                                        End If
                                    Next
                                    ' The add item requires the process file to still exist.
                                    If IO.File.Exists(line2) Then
                                        Dim item1 As New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        If line2.Contains("\") Then
                                            item1.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1)
                                        Else
                                            item1.Text = "Add to white list application " & line2
                                        End If
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    ' A white listed process gets a remove item, offered once per
                                    ' label. Both the duplicate and the new-item paths set found
                                    ' to True.
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If line2.Contains("\") Then
                                            If tst.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list" Then
                                                found = True
                                                GoTo 11
                                            End If
                                        Else
                                            If tst.Text = "Remove application " & line2 & " from white list" Then
                                                found = True
                                                GoTo 11
                                            End If
                                        End If
                                    Next
                                    ' Unlike the add item, the remove item is created without
                                    ' checking that the file exists.
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list"
                                    Else
                                        item1.Text = "Remove application " & line2 & " from white list"
                                    End If
                                    item1.Tag = line2
                                    found = True
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
11:
                            ' Quarantine step: if a restore item for this file name already
                            ' exists, the segment counts as handled and control jumps to label 21,
                            ' which moves to the next segment.
                            For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                If line2.Contains("\") Then
                                    If tst.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine" Then
                                        GoTo 21
                                    End If
                                Else
                                    If tst.Text = "Restore " & line2 & " from quarantine" Then
                                        GoTo 21
                                    End If
                                End If
                            Next
                            ' Column 1 of DataGridView2 is compared with the segment, ignoring
                            ' case and surrounding spaces. Each match adds a restore item, then
                            ' the combined item if found is False, then a wipe item, all tagged
                            ' with the segment. Wording segments reach this loop too but add
                            ' nothing unless a row equals them.
                            For i = 0 To DataGridView2.Rows.Count - 1
                                If DataGridView2.Item(1, i).Value.ToString.Trim.ToLower = line2.Trim.ToLower Then
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine"
                                    Else
                                        item1.Text = "Restore " & line2 & " from quarantine"
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                    ' The combined restore-and-white-list item is left out when
                                    ' the step above found the process already white listed.
                                    If found = False Then
                                        ' item1 is reused for each new item; the earlier instance
                                        ' remains in the menu because it has already been added.
                                        item1 = New ToolStripMenuItem

                                        AddHandler item1.Click, AddressOf item_Click
                                        If line2.Contains("\") Then
                                            item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine and add it to white list"
                                        Else
                                            item1.Text = "Restore " & line2 & " from quarantine and add it to white list"
                                        End If
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)

                                    End If

                                    ' The wipe item is added for every quarantine match,
                                    ' regardless of found.
                                    item1 = New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Wipe " & line2.Substring(line2.LastIndexOf("\") + 1)
                                    Else
                                        item1.Text = "Wipe " & line2
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            Next
21:
                        Next
                    ElseIf line.Trim.StartsWith("Scanning engine detected suspicious file rename attempted by process") Then
                        ' Rename lines need at least three quoted values. Index 1 is handled as
                        ' the application and index 5 as the file whose folder may be white
                        ' listed: x "A" y "B" z "C" gives list2(1) = A and list2(5) = C. Fewer
                        ' quotes make list2(5) throw, and the Catch ends the build.
                        Dim list2 As New List(Of String)(line.Split(Chr(34)))
                        ' Re-splitting a segment that came from a quote split yields just that one
                        ' string, so the loop below runs once.
                        Dim list3 As New List(Of String)(list2(5).Split(Chr(34)))
                        For Each line2 As String In list3
                            If line2.Contains("\") Then
                                ' The folder is everything before the last backslash:
                                ' "C:\Docs\new.txt" gives "C:\Docs". IsInWhitePath and
                                ' Directory.Exists see the folder as parsed, while the label and
                                ' Tag get its OrigCase form.
                                If Not IsInWhitePath(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        ' Folder items are deduplicated by their full label, which
                                        ' holds the whole folder path rather than only its last
                                        ' part.
                                        If tst.Text = "Add to white list path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                            GoTo 16
                                        End If
                                    Next
                                    ' The add-path item requires the folder to exist.
                                    If IO.Directory.Exists(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                        Dim item1 As New ToolStripMenuItem

                                        AddHandler item1.Click, AddressOf item_Click
                                        item1.Text = "Add to white list path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                        item1.Tag = OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    ' A folder that is already white listed gets a remove item
                                    ' instead, offered once per label and without any existence
                                    ' check.
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Remove path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) & " from white list" Then
                                            GoTo 16
                                        End If
                                    Next

                                    Dim item1 As New ToolStripMenuItem

                                    AddHandler item1.Click, AddressOf item_Click
                                    item1.Text = "Remove path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) & " from white list"
                                    item1.Tag = OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
16:
                        Next
                        ' The application value at index 1 goes through the same per-process steps
                        ' as the multirename lines: an add or remove white list item, then
                        ' restore, combined and wipe items if it is quarantined.
                        Dim list4 As New List(Of String)(list2(1).Split(Chr(34)))
                        For Each line2 As String In list4
                            Dim found As Boolean = False
                            If line2 Is Nothing Then
                                GoTo 27
                            End If
                            ' OrigCase is applied before IsInWhiteApp and before building labels,
                            ' as in the multirename branch.
                            line2 = OrigCase(line2)
                            If line2.Contains("\") Then
                                If Not IsInWhiteApp(line2) Then
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        ' Labels here always take the part after the last
                                        ' backslash, since the enclosing test guarantees one is
                                        ' present.
                                        If tst.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1) Then
                                            GoTo 17
                                        End If
                                    Next
                                    If IO.File.Exists(line2) Then
                                        Dim item1 As New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        item1.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1)
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list" Then
                                            found = True
                                            GoTo 17
                                        End If
                                    Next
                                    Dim item1 As New ToolStripMenuItem

                                    AddHandler item1.Click, AddressOf item_Click
                                    item1.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list"
                                    item1.Tag = line2
                                    found = True
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
17:
                            ' An existing restore item for this file name ends work on the segment
                            ' via label 27.
                            For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                If line2.Contains("\") Then
                                    If tst.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine" Then
                                        GoTo 27
                                    End If
                                Else
                                    If tst.Text = "Restore " & line2 & " from quarantine" Then
                                        GoTo 27
                                    End If
                                End If
                            Next
                            ' Matching against DataGridView2 is case-insensitive and trimmed, so
                            ' the OrigCase form still matches a row stored in another case.
                            For i = 0 To DataGridView2.Rows.Count - 1
                                If DataGridView2.Item(1, i).Value.ToString.Trim.ToLower = line2.Trim.ToLower Then
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine"
                                    Else
                                        item1.Text = "Restore " & line2 & " from quarantine"
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                    If found = False Then
                                        item1 = New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        If line2.Contains("\") Then
                                            item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine and add it to white list"
                                        Else
                                            item1.Text = "Restore " & line2 & " from quarantine and add it to white list"
                                        End If
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                    item1 = New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Wipe " & line2.Substring(line2.LastIndexOf("\") + 1)
                                    Else
                                        item1.Text = "Wipe " & line2
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            Next
27:
                        Next
                    ElseIf line.Trim.StartsWith("Heuristic engine detected suspicious file creation") OrElse line.Trim.StartsWith("Scanning engine detected suspicious file creation") OrElse line.Trim.StartsWith("Heuristic engine detected suspicious activity on file ") Then
                        ' Creation and file-activity lines use list2(1) as the file whose folder
                        ' is handled and list2(3) as the application. Replacing " done by process
                        ' " changes wording but not the number of quote characters, so these
                        ' indexes hold for either phrasing.
                        Dim list2 As New List(Of String)(line.Replace(" done by process ", " attempted by process ").Split(Chr(34)))
                        ' This split yields the single value at index 1, so the folder loop runs
                        ' once.
                        Dim list3 As New List(Of String)(list2(1).Split(Chr(34)))
                        For Each line2 As String In list3
                            If line2.Contains("\") Then
                                ' Same folder logic as the rename branch: an add item for a folder
                                ' that exists and is not white listed, otherwise a remove item,
                                ' each offered once per label.
                                If Not IsInWhitePath(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Add to white list path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                            GoTo 12
                                        End If
                                    Next
                                    If IO.Directory.Exists(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                        Dim item1 As New ToolStripMenuItem

                                        AddHandler item1.Click, AddressOf item_Click
                                        item1.Text = "Add to white list path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                        item1.Tag = OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Remove path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) & " from white list" Then
                                            GoTo 12
                                        End If
                                    Next

                                    Dim item1 As New ToolStripMenuItem

                                    AddHandler item1.Click, AddressOf item_Click
                                    item1.Text = "Remove path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) & " from white list"
                                    item1.Tag = OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
12:
                        Next
                        ' A line with fewer than two quoted values makes list2(3) throw, and the
                        ' Catch ends the build with the items added so far.
                        Dim list4 As New List(Of String)(list2(3).Split(Chr(34)))
                        For Each line2 As String In list4
                            Dim found As Boolean = False
                            If line2 Is Nothing Then
                                GoTo 24
                            End If
                            line2 = OrigCase(line2)
                            If line2.Contains("\") Then
                                ' The application at index 3 gets an add item if it is not white
                                ' listed and its file exists, or a remove item if it is white
                                ' listed; either way the label is checked first for duplicates.
                                If Not IsInWhiteApp(line2) Then
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1) Then
                                            GoTo 14
                                        End If
                                    Next
                                    If IO.File.Exists(line2) Then
                                        Dim item1 As New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        item1.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1)
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list" Then
                                            found = True
                                            GoTo 14
                                        End If
                                    Next
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    item1.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list"
                                    item1.Tag = line2
                                    found = True
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
14:
                            ' A restore item already present for this file name sends control to
                            ' label 24 and the next segment.
                            For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                If line2.Contains("\") Then
                                    If tst.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine" Then
                                        GoTo 24
                                    End If
                                Else
                                    If tst.Text = "Restore " & line2 & " from quarantine" Then
                                        GoTo 24
                                    End If
                                End If
                            Next
                            ' Each quarantine row matching the path adds restore, optional
                            ' combined and wipe items, in that order.
                            For i = 0 To DataGridView2.Rows.Count - 1
                                If DataGridView2.Item(1, i).Value.ToString.Trim.ToLower = line2.Trim.ToLower Then
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine"
                                    Else
                                        item1.Text = "Restore " & line2 & " from quarantine"
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                    If found = False Then
                                        item1 = New ToolStripMenuItem

                                        AddHandler item1.Click, AddressOf item_Click
                                        If line2.Contains("\") Then
                                            item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine and add it to white list"
                                        Else
                                            item1.Text = "Restore " & line2 & " from quarantine and add it to white list"
                                        End If
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)

                                    End If

                                    item1 = New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Wipe " & line2.Substring(line2.LastIndexOf("\") + 1)
                                    Else
                                        item1.Text = "Wipe " & line2
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            Next
24:
                        Next
                    ElseIf line.Trim.StartsWith("from ") Then
                        ' Lines starting with "from " offer folder white list items for every
                        ' quote segment containing a backslash, using the same add-or-remove
                        ' choice as above.
                        Dim list4 As New List(Of String)(line.Split(Chr(34)))
                        For Each line2 As String In list4
                            If line2.Contains("\") Then
                                If Not IsInWhitePath(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Add to white list path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                            GoTo 10
                                        End If
                                    Next
                                    ' The add item needs the folder to exist, and its label must
                                    ' not already be in the menu.
                                    If IO.Directory.Exists(line2.Substring(0, line2.LastIndexOf("\"))) Then
                                        Dim item1 As New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        item1.Text = "Add to white list path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\")))
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    ' For a white listed folder, an existing "Remove path" label
                                    ' with the same folder skips to the next segment.
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Remove path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) & " from white list" Then
                                            GoTo 10
                                        End If
                                    Next
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    item1.Text = "Remove path " & OrigCase(line2.Substring(0, line2.LastIndexOf("\"))) & " from white list"
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
10:
                        Next
                    ElseIf line.Trim.EndsWith(" was locked.") OrElse line.Trim.EndsWith(" was quarantined.") OrElse line.Trim.EndsWith(" was killed.") Then
                        ' Lines ending in locked, quarantined or killed treat every segment with a
                        ' backslash as an application and run the full white list, restore and
                        ' wipe steps.
                        Dim list2 As New List(Of String)(line.Split(Chr(34)))
                        For Each line2 As String In list2
                            Dim found As Boolean = False
                            If line2 Is Nothing Then
                                GoTo 25
                            End If
                            ' OrigCase is applied to each segment before any test or label.
                            line2 = OrigCase(line2)
                            If line2.Contains("\") Then
                                ' A segment that is not white listed gets an add item only when
                                ' the file exists and the label is new.
                                If Not IsInWhiteApp(line2) Then
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1) Then
                                            GoTo 15
                                        End If
                                    Next
                                    If IO.File.Exists(line2) Then
                                        Dim item1 As New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        item1.Text = "Add to white list application " & line2.Substring(line2.LastIndexOf("\") + 1)
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                Else
                                    ' A white listed segment sets found to True, whether its
                                    ' remove item already existed or is added here.
                                    For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                        If tst.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list" Then
                                            found = True
                                            GoTo 15
                                        End If
                                    Next
                                    Dim item1 As New ToolStripMenuItem

                                    AddHandler item1.Click, AddressOf item_Click
                                    item1.Text = "Remove application " & line2.Substring(line2.LastIndexOf("\") + 1) & " from white list"
                                    item1.Tag = line2
                                    found = True
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            End If
15:
                            ' An existing restore item for this file name ends handling of the
                            ' segment via label 25.
                            For Each tst As ToolStripItem In ContextMenuStrip5.Items
                                If line2.Contains("\") Then
                                    If tst.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine" Then
                                        GoTo 25
                                    End If
                                Else
                                    If tst.Text = "Restore " & line2 & " from quarantine" Then
                                        GoTo 25
                                    End If
                                End If
                            Next
                            ' Each quarantine row whose column 1 matches the segment adds restore,
                            ' optional restore-and-white-list, and wipe items, each tagged with
                            ' the full path.
                            For i = 0 To DataGridView2.Rows.Count - 1
                                If DataGridView2.Item(1, i).Value.ToString.Trim.ToLower = line2.Trim.ToLower Then
                                    Dim item1 As New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine"
                                    Else
                                        item1.Text = "Restore " & line2 & " from quarantine"
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                    If found = False Then
                                        item1 = New ToolStripMenuItem
                                        AddHandler item1.Click, AddressOf item_Click
                                        If line2.Contains("\") Then
                                            item1.Text = "Restore " & line2.Substring(line2.LastIndexOf("\") + 1) & " from quarantine and add it to white list"
                                        Else
                                            item1.Text = "Restore " & line2 & " from quarantine and add it to white list"
                                        End If
                                        item1.Tag = line2
                                        ContextMenuStrip5.Items.Add(item1)
                                    End If
                                    item1 = New ToolStripMenuItem
                                    AddHandler item1.Click, AddressOf item_Click
                                    If line2.Contains("\") Then
                                        item1.Text = "Wipe " & line2.Substring(line2.LastIndexOf("\") + 1)
                                    Else
                                        item1.Text = "Wipe " & line2
                                    End If
                                    item1.Tag = line2
                                    ContextMenuStrip5.Items.Add(item1)
                                End If
                            Next
25:
                        Next
                    End If
                Next
            End If

        Catch ex As Exception
        End Try
        ' Cancelling keeps an empty menu from opening, for example with no selected row, an event
        ' kind with no actions, or a build that failed before adding anything.
        If ContextMenuStrip5.Items.Count = 0 Then e.Cancel = True
    End Sub
End Class
