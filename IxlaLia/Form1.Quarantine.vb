' Manages the quarantine list shown in DataGridView2 and the restore and wipe actions on it.
' RefreshQuarantine reads every value under the vault registry key, decodes it with Decrypt into
' one of three record formats and rebuilds the grid, while CountExceptions only counts the
' exclusion lists for labels. A restore or wipe request reads a row into a path, method and tag,
' claims a busy slot through TryBeginQuarantineBusy, and then runs RestoreQCore or WipeQCore on a
' background thread. A shared busy set and an in-flight counter, guarded by mQuarantineBusySync,
' allow one operation at a time. When the counter returns to zero, SetQuarantineUiBusy reloads the
' grid on the UI thread.
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Splits the semicolon-separated exclusion settings, drops blank entries and writes the counts
    ''' into the labels. A setting that fails to split, for example one that is Nothing, counts as
    ''' zero. Example: "a.exe;;b.exe;" splits into four items, the two blank ones are removed, and
    ''' Label3 reads "White listed applications (2)".
    ''' </summary>
    Public Sub CountExceptions()
        Dim apps As New List(Of String)
        Dim paths As New List(Of String)
        Try
            apps = New List(Of String)(Settings.ExclusionApps.Split(CChar(";")))
11:
            If apps.Count > 0 Then
                For i As Integer = 0 To apps.Count - 1
                    ' After each RemoveAt, the GoTo restarts the scan from index 0, because the
                    ' For bound was fixed before the removal and the list has since shrunk. The
                    ' scan ends only when a full pass finds no blank item.
                    If apps.Item(i).Trim = "" Then apps.RemoveAt(i) : GoTo 11
                Next
            End If
        Catch
            apps = New List(Of String)
        End Try
        Try
            paths = New List(Of String)(Settings.ExclusionPaths.Split(CChar(";")))
110:
            If paths.Count > 0 Then
                For i As Integer = 0 To paths.Count - 1
                    ' Same restart-after-removal scan as for the application list.
                    If paths.Item(i).Trim = "" Then paths.RemoveAt(i) : GoTo 110
                Next
            End If
        Catch
            paths = New List(Of String)
        End Try
        ' The headings get a count suffix only when the count is non-zero, while Label26 and
        ' Label23 always show the bare count, including 0.
        Label43.Text = "White listed paths"
        If paths.Count > 0 Then Label43.Text = Label43.Text & " (" & paths.Count & ")"
        Label3.Text = "White listed applications"
        If apps.Count > 0 Then Label3.Text = Label3.Text & " (" & apps.Count & ")"
        Label26.Text = paths.Count
        Label23.Text = apps.Count
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch. Column 0 holds the record date, column 1 the file path and
    ''' column 2 the method text. Each row's Tag keeps the registry value name, which restore and
    ''' wipe later use both as the vault file name and as the record to delete.
    ''' </summary>
    Public Sub RefreshQuarantine()
        DataGridView2.SuspendLayout()
        DataGridView2.Rows.Clear()
        Try
            Dim vaultKeyPath As String = "SOFTWARE\IxlaLia\Vault"
            ' CreateSubKey opens the key and creates it when it is absent, so a first run lists
            ' nothing instead of failing. Any error while opening it leaves the grid empty.
            Using vaultKey As RegistryKey = Registry.LocalMachine.CreateSubKey(vaultKeyPath)
                Dim data As String
                For Each valueName As String In vaultKey.GetValueNames()
                    Try
                        ' A value whose decoding or parsing throws is skipped by the surrounding
                        ' Catch and stays in the registry.
                        data = Decrypt(vaultKey.GetValue(valueName))
                        If data.Trim <> "" Then
                            Dim ticks As Long
                            Dim method As String, filePath As String, tag As String
                            Dim rowIndex As Integer
                            Dim row As DataGridViewRow
                            ' There are three record formats: "LOCK|<ticks>" with the path stored
                            ' encoded in the value name itself, "SRP|<ticks>|<path>", and
                            ' "<path>|<ticks>" for quarantined files. Example: "SRP|100|C:\a.exe"
                            ' gives ticks 100 and path C:\a.exe, and "C:\a.exe|100" gives the same
                            ' values through parts(1) and parts(0).
                            If data.StartsWith("LOCK|") Then
                                method = "Security locked"
                                ' The text after "LOCK|" is converted implicitly to Long, so
                                ' non-numeric text throws and the record is skipped.
                                ticks = data.Substring(5)
                                filePath = Decrypt(valueName)
                                tag = valueName
                            ElseIf data.StartsWith("SRP|") Then
                                method = "Execution blocked"
                                tag = valueName
                                Dim parts As New List(Of String)(data.Split("|"c))
                                ticks = parts(1)
                                filePath = parts(2)
                            Else
                                method = "Quarantined"
                                tag = valueName
                                Dim parts As New List(Of String)(data.Split("|"c))
                                ticks = parts(1)
                                filePath = parts(0)
                            End If
                            ' Deduplicates by path, ignoring case and surrounding spaces. If a row
                            ' for the same file is already "Quarantined", the new record is
                            ' dropped by jumping to the end of the outer loop. Otherwise the first
                            ' matching row is removed and replaced by this record. A blank cell
                            ' throws inside the inner Try, and that row is simply passed over.
                            Try
                                For i As Integer = 0 To DataGridView2.Rows.Count - 1
                                    Try
                                        If DataGridView2(1, i).Value.ToString.Trim.ToLower = filePath.Trim.ToLower Then
                                            If DataGridView2(2, i).Value.ToString.Trim = "Quarantined" Then GoTo 10
                                            DataGridView2.Rows.RemoveAt(i)
                                            Exit For
                                        End If
                                    Catch
                                    End Try
                                Next
                            Catch
                            End Try
                            ' Rows.Add creates an empty row and returns its index, and the cells
                            ' are filled through that row.
                            rowIndex = DataGridView2.Rows.Add()
                            row = New DataGridViewRow
                            row = DataGridView2.Rows(rowIndex)
                            ' New Date(ticks) turns the stored tick count into the value that the
                            ' descending sort on column 0 orders by.
                            row.Cells(0).Value = New Date(ticks)
                            row.Cells(1).Value = filePath
                            row.Cells(2).Value = method
                            DataGridView2.Rows(rowIndex).Tag = tag
                        Else
                            ' A value that decodes to blank text is treated as dead and deleted
                            ' from the key.
                            Try
                                Registry.LocalMachine.CreateSubKey(vaultKeyPath).DeleteValue(valueName)
                            Catch
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
10:
                Next
            End Using
        Catch
        End Try
        ' The row count is taken after deduplication, so it can be lower than the number of
        ' registry values.
        Label12.Text = DataGridView2.Rows.Count
        If Val(Label12.Text) > 0 Then
            Try
                ' Newest records come first.
                DataGridView2.Sort(DataGridView2.Columns(0), System.ComponentModel.ListSortDirection.Descending)
            Catch ex As Exception
            End Try
            ' ResumeLayout pairs with the SuspendLayout at the start on both branches. Label15 is
            ' shown in place of the grid when there are no rows.
            DataGridView2.Visible = True
            DataGridView2.ResumeLayout()
            Label15.Visible = False
        Else
            DataGridView2.Visible = False
            DataGridView2.ResumeLayout()
            Label15.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Prepares the row context menu for the current row. The menu is cancelled when there is no
    ''' row, when the path cell is empty, or when any check throws. The row index is stored in the
    ''' menu's Tag for the click handlers.
    ''' </summary>
    Private Sub ContextMenuStrip4_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip4.Opening
        Try
            If DataGridView2 Is Nothing OrElse DataGridView2.CurrentRow Is Nothing OrElse DataGridView2.CurrentRow.Index < 0 Then
                e.Cancel = True
                Exit Sub
            End If
            Dim rowIdx As Integer = DataGridView2.CurrentRow.Index

            ' Auto-selected rows after RefreshQuarantine can briefly expose blank cells while the grid settles.
            ' Cancel the menu instead of restoring/wiping an empty row.
            Dim fn = DataGridView2(1, rowIdx).Value
            If fn Is Nothing Then
                e.Cancel = True
                Exit Sub
            End If
            Dim fs As String = fn.ToString()
            If String.IsNullOrWhiteSpace(fs) Then
                e.Cancel = True
                Exit Sub
            End If

            ' Do not show multi-wipe when there is only one row.
            WipeAllFilesToolStripMenuItem.Visible = DataGridView2.Rows.Count > 1

            ' The menu text uses only the file name. Example: "C:\dir\a.exe" has its last
            ' backslash at index 6, giving "a.exe". A path with no backslash, or one ending in a
            ' backslash, is shown whole.
            Dim lastSlash = fs.LastIndexOf("\"c)
            Dim fileName As String = If(lastSlash >= 0 AndAlso lastSlash < fs.Length - 1, fs.Substring(lastSlash + 1), fs)
            ContextMenuStrip4.Tag = rowIdx

            ' When another file's operation is running, the three per-row items say so and are
            ' disabled. When this file itself is busy, they keep their normal text but are
            ' disabled too. Wipe-all is disabled while any operation runs.
            Dim anyBusy As Boolean = IsAnyQuarantineBusy()
            Dim thisBusy As Boolean = IsQuarantineBusy(fs)
            Dim itemsLocked As Boolean = anyBusy OrElse thisBusy

            If anyBusy AndAlso Not thisBusy Then
                ToolStripMenuItem2.Text = "Busy — wait for current restore/wipe"
                ToolStripMenuItem3.Text = "Busy — wait for current restore/wipe"
                ToolStripMenuItem4.Text = "Busy — wait for current restore/wipe"
            Else
                ToolStripMenuItem2.Text = "Restore " & fileName
                ToolStripMenuItem3.Text = "Restore " & fileName & " and add to white list"
                ToolStripMenuItem4.Text = "Wipe " & fileName
            End If
            ToolStripMenuItem2.Enabled = Not itemsLocked
            ToolStripMenuItem3.Enabled = Not itemsLocked
            ToolStripMenuItem4.Enabled = Not itemsLocked
            WipeAllFilesToolStripMenuItem.Enabled = Not anyBusy
        Catch
            e.Cancel = True
        End Try
    End Sub

    ''' <summary>
    ''' Makes the clicked cell current on a right click, so that CurrentRow, which the context menu
    ''' reads, points at the clicked row. The selection is cleared, pending messages are processed
    ''' with DoEvents, and then the cell is selected again.
    ''' </summary>
    Private Sub DataGridView2_CellMouseDown(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView2.CellMouseDown
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            DataGridView2.CurrentCell = DataGridView2(e.ColumnIndex, e.RowIndex)
            DataGridView2.CurrentCell.Selected = False
            Application.DoEvents()
            DataGridView2.CurrentCell.Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Normalises a path for the busy set by trimming it and lower-casing it with the invariant
    ''' culture, so " C:\A.EXE" and "c:\a.exe" share one key. Null or empty gives "", which
    ''' IsQuarantineBusy treats as not busy and TryBeginQuarantineBusy refuses.
    ''' </summary>
    Private Function QuarantineBusyKey(path As String) As String
        If String.IsNullOrEmpty(path) Then Return ""
        Return path.Trim().ToLowerInvariant()
    End Function

    Private Function IsQuarantineBusy(path As String) As Boolean
        Dim key As String = QuarantineBusyKey(path)
        If key = "" Then Return False
        SyncLock mQuarantineBusySync
            Return mQuarantineBusy.Contains(key)
        End SyncLock
    End Function

    ''' <summary>
    ''' Counts operations rather than paths, so it reports busy from a successful
    ''' TryBeginQuarantineBusy until the matching EndQuarantineBusy.
    ''' </summary>
    Private Function IsAnyQuarantineBusy() As Boolean
        SyncLock mQuarantineBusySync
            Return mQuarantineOpsInFlight > 0
        End SyncLock
    End Function

    Private Sub SetQuarantineUiBusy(busy As Boolean) ' explicitly DO NOT touch DataGridView2.Enabled: users need to still be able to click
        ' Callable from any thread. Off the UI thread, it re-posts itself with BeginInvoke,
        ' returns at once and ignores any exception from the post.
        If InvokeRequired Then                       ' and open context menus while one is running.
            Try : BeginInvoke(Sub() SetQuarantineUiBusy(busy)) : Catch : End Try
            Exit Sub
        End If
        Try
            Me.UseWaitCursor = busy
            DataGridView2.Cursor = If(busy, Cursors.WaitCursor, Cursors.Default)
            ' A finished restore or wipe shows in the list.
            If Not busy Then RefreshQuarantine()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Claims the single operation slot for a path. It refuses when any operation is in flight or
    ''' the key is already in the busy set, so at most one restore or wipe runs at a time across all
    ''' files. The wait cursor is turned on outside the lock, and only when the claim succeeded.
    ''' Each True result must be paired with one EndQuarantineBusy.
    ''' </summary>
    Private Function TryBeginQuarantineBusy(path As String) As Boolean
        Dim key As String = QuarantineBusyKey(path)
        If key = "" Then Return False
        Dim started As Boolean = False
        SyncLock mQuarantineBusySync
            If mQuarantineOpsInFlight > 0 Then Return False
            If mQuarantineBusy.Contains(key) Then Return False
            mQuarantineBusy.Add(key)
            mQuarantineOpsInFlight += 1
            started = True
        End SyncLock
        If started Then SetQuarantineUiBusy(True)
        Return started
    End Function

    ''' <summary>
    ''' Releases a claim by removing the key and decrementing the counter, never below zero. Only
    ''' the call that brings the counter to zero turns the busy UI off, which also reloads the grid.
    ''' It runs on the worker thread, so the UI work goes through SetQuarantineUiBusy's BeginInvoke.
    ''' </summary>
    Private Sub EndQuarantineBusy(path As String)
        Dim key As String = QuarantineBusyKey(path)
        Dim finished As Boolean = False
        SyncLock mQuarantineBusySync
            If key <> "" Then mQuarantineBusy.Remove(key)
            If mQuarantineOpsInFlight > 0 Then mQuarantineOpsInFlight -= 1
            finished = (mQuarantineOpsInFlight = 0)
        End SyncLock
        If finished Then SetQuarantineUiBusy(False)
    End Sub

    ''' <summary>
    ''' Copies one row's path, method and tag into the ByRef arguments, which are reset to "" first
    ''' so that a False result never leaves stale values. A null path or method cell throws inside
    ''' the Try and yields False, and a null Tag becomes "". Success requires only a non-empty path.
    ''' </summary>
    Private Function TryReadQuarantineRow(rowIndex As Integer, ByRef fn As String, ByRef method As String, ByRef tag As String) As Boolean
        fn = "" : method = "" : tag = ""
        Try
            If rowIndex < 0 OrElse rowIndex >= DataGridView2.Rows.Count Then Return False
            fn = DataGridView2(1, rowIndex).Value.ToString()
            method = DataGridView2(2, rowIndex).Value.ToString()
            Dim tagObj = DataGridView2.Rows(rowIndex).Tag
            tag = If(tagObj Is Nothing, "", tagObj.ToString())
            Return Not String.IsNullOrEmpty(fn)
        Catch
            Return False
        End Try
    End Function

    ' Performs the actual restore work for one quarantined file.
    ' Returns True on success.
    Private Function RestoreQCore(fn As String, method As String, tag As String, addToExceptions As Boolean) As Boolean
        ' The vault copy of a quarantined file is named after the row's tag, inside a Vault folder
        ' beside the executable.
        Dim vaultFile As String = Path.Combine(Application.StartupPath, "Vault", tag)
        Dim restored As Boolean = False

        Dim lockWasRemoved As Boolean = False
        Dim srpWasCleared As Boolean = False

        ' UnLock's result records whether a lock was lifted. A "Security locked" entry can count
        ' as restored on that alone.
        If UnLock(fn) Then lockWasRemoved = True

        Dim needExplorerRestart As Boolean = False
        Try
            ' DeleteSRP is repeated until it returns False, first for the tag and then for the
            ' path, so each rule it keeps finding for either is removed. An exception ends only
            ' the loop it occurs in. Any removal marks Explorer for a restart.
            While DeleteSRP(tag)
                needExplorerRestart = True
                srpWasCleared = True
            End While
        Catch
        End Try
        Try
            While DeleteSRP(fn)
                needExplorerRestart = True
                srpWasCleared = True
            End While
        Catch
        End Try

        Try
            ' Also deletes a software restriction path rule whose subkey is named by the tag, but
            ' only when that rule's ItemData is non-empty.
            If Not String.IsNullOrEmpty(tag) AndAlso Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\0\Paths\" & tag, "ItemData", "") <> "" Then
                Registry.LocalMachine.DeleteSubKey("SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\0\Paths\" & tag, False)
                needExplorerRestart = True
                srpWasCleared = True
            End If
        Catch
        End Try

        ' Explorer is restarted once, after all rules are gone, rather than once per rule.
        If needExplorerRestart Then KillExplorer()

        ' Success is judged per method. A "Quarantined" entry needs its vault file. Its directory
        ' is recreated, the copy overwrites any file at the path, and the vault copy is deleted
        ' only after the target exists. Returning False anywhere leaves the registry records
        ' untouched, so the entry stays listed.
        If method = "Quarantined" Then
            If Not File.Exists(vaultFile) Then Return False
            Try
                Dim directoryPath As String = Path.GetDirectoryName(fn)
                If Not String.IsNullOrEmpty(directoryPath) Then Directory.CreateDirectory(directoryPath)
                File.Copy(vaultFile, fn, True)
                restored = File.Exists(fn)
            Catch
                Return False
            End Try
            If Not restored Then Return False
            Try : File.Delete(vaultFile) : Catch : End Try
        ElseIf method = "Security locked" Then
            ' Locked or blocked entries need no copy. They count as restored when the lock or rule
            ' was removed, or when the file is present anyway.
            restored = lockWasRemoved OrElse File.Exists(fn)
            If Not restored Then Return False
        ElseIf method = "Execution blocked" Then
            restored = srpWasCleared OrElse File.Exists(fn)
            If Not restored Then Return False
        Else
            ' Any other method text uses the vault copy if there is one. Without a vault copy, it
            ' counts as restored only when a lock or rule was removed.
            If File.Exists(vaultFile) Then
                Try
                    File.Copy(vaultFile, fn, True)
                    restored = File.Exists(fn)
                    If restored Then
                        Try : File.Delete(vaultFile) : Catch : End Try
                    End If
                Catch
                    Return False
                End Try
            Else
                restored = lockWasRemoved OrElse srpWasCleared
            End If
            If Not restored Then Return False
        End If

        ' Drop just this entry's quarantine record.
        Try
            ' The record named by the tag is removed first, and a missing value is ignored.
            Dim dbKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\IxlaLia\Vault", True)
            If Not dbKey Is Nothing AndAlso Not String.IsNullOrEmpty(tag) Then
                dbKey.DeleteValue(tag, False)
                dbKey.Close()
            End If
        Catch
        End Try
        Try
            ' Then every other record pointing at the same file is removed, in any of the three
            ' formats, so no duplicate entry for the restored file reappears on the next refresh.
            ' Example: for fn "C:\a.exe", both "C:\a.exe|100" and "SRP|100|C:\a.exe" match, and a
            ' LOCK record matches when its decoded value name equals fn, ignoring case.
            Dim dbKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\IxlaLia\Vault", True)
            If Not dbKey2 Is Nothing Then
                For Each orphan In dbKey2.GetValueNames()
                    Try
                        Dim orphanValue As Object = dbKey2.GetValue(orphan)
                        ' Non-string values are treated as empty text.
                        Dim orphanData As String = If(TryCast(orphanValue, String), "")

                        Dim storedPath As String = ""
                        Try : storedPath = Decrypt(orphanData) : Catch : End Try

                        Dim sameFile As Boolean
                        If storedPath.StartsWith(fn & "|", StringComparison.OrdinalIgnoreCase) Then
                            sameFile = True
                        ElseIf storedPath.StartsWith("SRP|", StringComparison.OrdinalIgnoreCase) AndAlso storedPath.EndsWith("|" & fn, StringComparison.OrdinalIgnoreCase) Then
                            sameFile = True
                        ElseIf storedPath.StartsWith("LOCK|", StringComparison.OrdinalIgnoreCase) Then
                            sameFile = String.Equals(Decrypt(orphan), fn, StringComparison.OrdinalIgnoreCase)
                        Else
                            sameFile = False
                        End If
                        If sameFile Then dbKey2.DeleteValue(orphan, False)
                    Catch
                    End Try
                Next
                dbKey2.Close()
            End If
        Catch
        End Try

        ' The log entry and the optional white-listing happen only after a successful restore.
        CreateLog("File restored", "File " & fn & " has been restored.", EventLogEntryType.Warning, True, 6)

        If addToExceptions Then
            ' RestoreQCore runs on a worker thread, so AddExcept is run on the UI thread with
            ' Invoke, and the worker waits for it to finish.
            If InvokeRequired Then Invoke(Sub() AddExcept(fn)) Else AddExcept(fn)
        End If
        Return True
    End Function

    ' Performs the actual wipe work for one quarantined file.
    Private Sub WipeQCore(fn As String, method As String, tag As String)
        ' Wipe repeats the restore's unlock and rule removal, then deletes the vault copy, the
        ' file at the original path and the records. Each file and registry step catches its own
        ' errors, so one failed delete does not stop the later steps.
        Dim u As String = Path.Combine(Application.StartupPath, "Vault", tag)
        ' The UnLock result is not needed here, because the file is deleted either way.
        UnLock(fn)
        Dim needExplorerRestart As Boolean = False
        Try
            While DeleteSRP(tag)
                needExplorerRestart = True
            End While
        Catch
        End Try
        Try
            While DeleteSRP(fn)
                needExplorerRestart = True
            End While
        Catch
        End Try
        Try
            If Not String.IsNullOrEmpty(tag) AndAlso Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\0\Paths\" & tag, "ItemData", "") <> "" Then
                Registry.LocalMachine.DeleteSubKey("SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\0\Paths\" & tag, False)
                needExplorerRestart = True
            End If
        Catch
        End Try
        If needExplorerRestart Then KillExplorer()
        ' The vault copy is removed whenever it exists, whatever the method.
        If method = "Quarantined" OrElse File.Exists(u) Then
            Try
                If File.Exists(u) Then File.Delete(u)
            Catch
            End Try
        End If
        Try
            ' The file at the original path is deleted for every method.
            If File.Exists(fn) Then File.Delete(fn)
        Catch
        End Try
        Try
            ' The Using blocks close the key even when a delete throws.
            Using DbKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\IxlaLia\Vault", True)
                If DbKey IsNot Nothing AndAlso Not String.IsNullOrEmpty(tag) Then DbKey.DeleteValue(tag, False)
            End Using
        Catch
        End Try
        ' Drop every quarantine record pointing at this file regardless of how the entry was stored
        ' ("<path>|<date>" for quarantined(encrypted) files, "SRP|<date>|<path>" for execution-blocked,
        ' or "LOCK|<date>" with the path in the key name for security-locked). Without this, the
        ' wiped file may keep being reported as "Security locked" on the next refresh.
        Try
            Using DbKey2 As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\IxlaLia\Vault", True)
                If DbKey2 IsNot Nothing Then
                    For Each Entry In DbKey2.GetValueNames()
                        Try
                            Dim EntryData As String = If(TryCast(DbKey2.GetValue(Entry), String), "")

                            Dim StoredPath As String = ""
                            Try : StoredPath = Decrypt(EntryData) : Catch : End Try

                            Dim SameFile As Boolean
                            If StoredPath.StartsWith(fn & "|", StringComparison.OrdinalIgnoreCase) Then
                                SameFile = True
                            ElseIf StoredPath.StartsWith("SRP|", StringComparison.OrdinalIgnoreCase) AndAlso StoredPath.EndsWith("|" & fn, StringComparison.OrdinalIgnoreCase) Then
                                SameFile = True
                            ElseIf StoredPath.StartsWith("LOCK|", StringComparison.OrdinalIgnoreCase) Then
                                SameFile = String.Equals(Decrypt(Entry), fn, StringComparison.OrdinalIgnoreCase)
                            Else
                                SameFile = False
                            End If
                            If SameFile Then DbKey2.DeleteValue(Entry, False)
                        Catch
                        End Try
                    Next
                End If
            End Using
        Catch
        End Try
        CreateLog("File wiped", "File " & fn & " has been permanently deleted.", EventLogEntryType.Warning, True, 5)
    End Sub

    ''' <summary>
    ''' Returns True as soon as the background restore starts, not when it succeeds. It returns
    ''' False when the row cannot be read or an operation is already running.
    ''' </summary>
    Public Function RestoreQ(RowIndex As Integer, Optional AddToExceptions As Boolean = False) As Boolean
        Dim fn As String = "", method As String = "", tag As String = ""
        If Not TryReadQuarantineRow(RowIndex, fn, method, tag) Then Return False
        Return StartRestoreAsync(fn, method, tag, AddToExceptions, Nothing)
    End Function

    ' Launches an asynchronous restore for a specific quarantine entry identified by (fn,method,tag).
    ' The grid reloads when the last running operation ends (SetQuarantineUiBusy).
    Private Function StartRestoreAsync(fn As String, method As String, tag As String, addToExceptions As Boolean, onDone As Action(Of Boolean)) As Boolean
        ' The claim is taken on the calling thread, under the lock, before the worker starts, so
        ' two quick requests cannot both start.
        If Not TryBeginQuarantineBusy(fn) Then Return False
        Dim t As New Thread(Sub()
                                Dim ok As Boolean = False
                                Try : ok = RestoreQCore(fn, method, tag, addToExceptions) : Catch : ok = False : End Try
                                ' The claim is released even when RestoreQCore throws, and it is
                                ' released before onDone runs, so the callback sees the slot free.
                                ' onDone runs on the worker thread and receives the result.
                                EndQuarantineBusy(fn)
                                If onDone IsNot Nothing Then
                                    Dim r As Boolean = ok
                                    Try : onDone(r) : Catch : End Try
                                End If
                            End Sub)
        ' A background thread does not keep the process alive after the form closes.
        t.IsBackground = True
        t.Start()
        Return True
    End Function

    ''' <summary>
    ''' Follows the same pattern as StartRestoreAsync. onDone gets no result because WipeQCore
    ''' reports none.
    ''' </summary>
    Private Function StartWipeAsync(fn As String, method As String, tag As String, onDone As Action) As Boolean
        If Not TryBeginQuarantineBusy(fn) Then Return False
        Dim t As New Thread(Sub()
                                Try : WipeQCore(fn, method, tag) : Catch : End Try
                                EndQuarantineBusy(fn)
                                If onDone IsNot Nothing Then
                                    Try : onDone() : Catch : End Try
                                End If
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return True
    End Function

    ''' <summary>
    ''' Restores the first row whose path equals the given path, ignoring case and surrounding
    ''' spaces, then writes the first item of CountFiles into Label12. Nothing happens when no
    ''' readable row matches or when that file is busy.
    ''' </summary>
    Private Sub RestoreMatchingPathAsync(path As String, addToExceptions As Boolean)
        Dim matchedFn As String = "", matchedMethod As String = "", matchedTag As String = ""
        Dim found As Boolean = False
        For ictr As Integer = 0 To DataGridView2.Rows.Count - 1
            Try
                If String.Equals(DataGridView2(1, ictr).Value.ToString().Trim(), path.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    If TryReadQuarantineRow(ictr, matchedFn, matchedMethod, matchedTag) Then
                        found = True
                        Exit For
                    End If
                End If
            Catch
            End Try
        Next
        If Not found Then Exit Sub
        If IsQuarantineBusy(matchedFn) Then Exit Sub
        StartRestoreAsync(matchedFn, matchedMethod, matchedTag, addToExceptions,
                          Sub(ok As Boolean)
                              Try
                                  ' The callback runs on the worker thread, so the label update is
                                  ' marshalled with Invoke, and any failure is ignored.
                                  Invoke(Sub()
                                             ' The file count is updated whether or not the restore
                                             ' succeeded.
                                             Dim s = CountFiles()
                                             Label12.Text = s.Item(0)
                                         End Sub)
                              Catch
                              End Try
                          End Sub)
    End Sub

    ''' <summary>
    ''' The wipe counterpart of RestoreMatchingPathAsync, with the same path matching and label
    ''' update.
    ''' </summary>
    Private Sub WipeMatchingPathAsync(path As String)
        Dim matchedFn As String = "", matchedMethod As String = "", matchedTag As String = ""
        Dim found As Boolean = False
        For ictr As Integer = 0 To DataGridView2.Rows.Count - 1
            Try
                If String.Equals(DataGridView2(1, ictr).Value.ToString().Trim(), path.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    If TryReadQuarantineRow(ictr, matchedFn, matchedMethod, matchedTag) Then
                        found = True
                        Exit For
                    End If
                End If
            Catch
            End Try
        Next
        If Not found Then Exit Sub
        If IsQuarantineBusy(matchedFn) Then Exit Sub
        StartWipeAsync(matchedFn, matchedMethod, matchedTag,
                       Sub()
                           Try
                               Invoke(Sub()
                                          Dim s = CountFiles()
                                          Label12.Text = s.Item(0)
                                      End Sub)
                           Catch
                           End Try
                       End Sub)
    End Sub

    ''' <summary>
    ''' Snapshots every readable row into path, method and tag tuples on the calling thread before
    ''' any wipe runs, so later grid reloads do not change the work list. Unreadable rows are
    ''' skipped.
    ''' </summary>
    Private Sub WipeAllQuarantineAsync()
        Dim files As New List(Of Tuple(Of String, String, String))
        For ictr As Integer = 0 To DataGridView2.Rows.Count - 1
            Dim pfn As String = "", pm As String = "", pt As String = ""
            If TryReadQuarantineRow(ictr, pfn, pm, pt) Then files.Add(Tuple.Create(pfn, pm, pt))
        Next
        ' WipeQueueNext receives the whole list together with the starting index 0.
        WipeQueueNext(files, 0)
    End Sub
End Class
