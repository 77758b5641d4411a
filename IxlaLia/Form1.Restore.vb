' Undoes quarantine measures and drives the quarantine grid's context menu. It removes
' software-restriction path rules from the registry, opens a file's ACL to Everyone and drops its
' vault registry entry, and kills processes by executable name. It also restarts Explorer and
' appends names to the exclusion list. Wipes run one at a time: each start is handed a callback
' that starts the next item. Every menu handler here returns early while IsAnyQuarantineBusy
' reports True.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Tuples hold path, hash and name in the order StartWipeAsync takes them. Example with three
    ''' items: index 0 starts, and its callback later starts index 1.
    ''' </summary>
    Private Sub WipeQueueNext(items As List(Of Tuple(Of String, String, String)), index As Integer)
        If items Is Nothing OrElse index >= items.Count Then
            Return
        End If

        Dim it = items(index)
        If Not StartWipeAsync(it.Item1, it.Item2, it.Item3, Sub()
                                                               WipeQueueNext(items, index + 1)
                                                           End Sub) Then
            ' If a wipe does not start, the next item begins at once, so one refused item does not
            ' stop the rest.
            WipeQueueNext(items, index + 1)
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when CheckifExistsSRP finds a matching rule and its whole subkey tree is
    ''' deleted. A missing rule or any exception gives False.
    ''' </summary>
    Public Function DeleteSRP(ByVal Path As String) As Boolean
        Dim Value As String = CheckifExistsSRP(Path)
        If Value <> "" Then
            Try
                ' Passing True means a subkey that vanished after the lookup throws into the
                ' Catch, so the result is False.
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\0\Paths\" + Value, True)
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the name of the first rule subkey whose ItemData equals Path, ignoring case and
    ''' outer spaces. Returns an empty string when the key is absent, nothing matches or reading
    ''' fails.
    ''' </summary>
    Public Function CheckifExistsSRP(ByVal Path As String) As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\0\Paths", False)
                If key Is Nothing Then Return ""
                For Each subKeyName As String In key.GetSubKeyNames()
                    ' Each subkey has its own Try, so one unreadable entry does not end the scan.
                    Try
                        Using subKey As RegistryKey = key.OpenSubKey(subKeyName, False)
                            If subKey Is Nothing Then Continue For
                            Dim itemData = subKey.GetValue("ItemData")
                            If itemData IsNot Nothing AndAlso String.Equals(itemData.ToString().Trim(), Path.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                Return subKeyName
                            End If
                        End Using
                    Catch
                    End Try
                Next
            End Using
        Catch
        End Try
        Return ""
    End Function
    Public Function UnLock(ByVal Path As String) As Boolean
        If String.IsNullOrWhiteSpace(Path) Then Return False
        ' Inputs like "{...}" or "notepad.exe" are rejected before any disk access.
        If Path.StartsWith("{") OrElse Not Path.Contains("\") Then Return False
        Try
            Dim info As New IO.FileInfo(Path)
            If Not info.Exists Then
                Return False
            End If
            Dim ac As FileSecurity = info.GetAccessControl()
            Try
                ' A failed removal is ignored, so a file with no such deny rule still gets the
                ' allow rule below.
                ac.RemoveAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Deny))
            Catch
            End Try
            ac.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow))
            info.SetAccessControl(ac)
            Try
                Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\IxlaLia\Vault", True)
                    If Key IsNot Nothing Then
                        ' The value name is the encrypted path. False makes a missing value a
                        ' no-op.
                        Key.DeleteValue(Encrypt(Path), False)
                    End If
                End Using
            Catch ex As Exception

            End Try
            ' True once the ACL is written, even if the registry step failed.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub KillExplorer()
        For Each p As Process In Process.GetProcessesByName("explorer")
            Try
                p.Kill()
            Catch
            End Try
        Next
        RestoreExplorer()
    End Sub


    Public Sub RestoreExplorer()
        Try
            ' The wait lets Explorer come back on its own first. The check below then avoids
            ' starting a second copy.
            Thread.Sleep(3000)
            If Process.GetProcessesByName("explorer").Length > 0 Then Exit Sub
            ' Wait is False, so this returns without waiting for Explorer.
            Shell("explorer", AppWinStyle.MinimizedFocus, False, -1)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Example: "a.exe;b.exe" plus "c.exe" becomes "a.exe;b.exe;c.exe". An empty list becomes
    ''' "c.exe", and "a.exe;" gets no extra separator. A duplicate exits before saving, so
    ''' CallService and CountExceptions are skipped.
    ''' </summary>
    Sub AddExcept(filename)
        Dim Opt As String = Settings.ExclusionApps
        ' Each entry of the list is compared whole, ignoring case and surrounding spaces.
        If Opt.ToUpper().Split(";"c).Any(Function(Entry) Entry.Trim = filename.ToUpper().Trim) Then
            Exit Sub
        Else
            If Opt.Trim().Length > 0 Then
                If Not Opt.EndsWith(";") Then Opt = Opt & ";"
            End If
            Opt = Opt & filename
        End If
        Settings.ExclusionApps = Opt
        CallService()
        CountExceptions()
    End Sub

    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem2.Click
        If IsAnyQuarantineBusy() Then Exit Sub
        RestoreQ(ContextMenuStrip4.Tag, False)
    End Sub

    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        If IsAnyQuarantineBusy() Then Exit Sub
        RestoreQ(ContextMenuStrip4.Tag, True)
    End Sub
    Public Sub Kill(ByVal Path As String)
        Try
            Dim ProcName As String = System.IO.Path.GetFileName(Path)
            ' "C:\x\app.exe" gives "app". A name with no dot makes Substring throw, and the outer
            ' Catch leaves every process running.
            Dim Processes As Process() = Process.GetProcessesByName(ProcName.Substring(0, ProcName.LastIndexOf("."c)))
            If Processes.Length > 0 Then
                For Each i As Process In Processes
                    Try
                        i.Kill()
                    Catch
                    End Try
                Next
            Else
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Uses the grid's current row, or else the menu's Tag. If neither yields an index, nothing
    ''' happens. The single wipe gets no continuation.
    ''' </summary>
    Private Sub ToolStripMenuItem4_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem4.Click
        If IsAnyQuarantineBusy() Then Exit Sub
        Dim pathQ As String = ""
        Dim HashQ As String = ""
        Dim NameQ As String = ""
        Dim rowIndex As Integer = -1
        Try
            rowIndex = DataGridView2.CurrentRow.Index
        Catch ex As Exception
            Try
                rowIndex = CInt(ContextMenuStrip4.Tag)
            Catch
                Exit Sub
            End Try
        End Try
        If Not TryReadQuarantineRow(rowIndex, pathQ, HashQ, NameQ) Then Exit Sub
        StartWipeAsync(pathQ, HashQ, NameQ, Nothing)
    End Sub

End Class
