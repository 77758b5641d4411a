' Watches file creations and renames for ransomware-like activity and manages Windows software
' restriction policy (SRP) path rules from a service. InitSpeedS and InitSpeedL compile pattern
' lists into match modes that MakeCondition tests; IsSuspiciousCreation and IsSuspiciousRename
' call it on the full lowercased path and again on the bare file name. The rename check also
' counts qualifying same-folder renames into Renames and RenamesLog. TimerSec_Tick acts on that
' count, drains queued ransom-note candidates, and resets the counters. The SRP helpers write rule
' keys, optionally with an encrypted vault record from Encrypt, and KillExplorer restarts the
' shell and reports policy changes through the MSG value and the event log.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Partial Public Class PrisaVex
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Number of counted renames in one folder since the last reset. IsSuspiciousRename zeroes it
    ''' when a rename breaks the chain, and TimerSec_Tick zeroes it on every tick.
    ''' </summary>
    Public Renames As Integer
    ''' <summary>
    ''' One tab-indented "from ... to ..." line per counted rename, handed to Quarantine as the
    ''' detail text.
    ''' </summary>
    Public RenamesLog As String
    ''' <summary>
    ''' Folder, with its trailing backslash, of the last rename that reached the folder check. A
    ''' rename in a different folder only records the new folder, so the first rename in any folder
    ''' is never counted.
    ''' </summary>
    Public LastRenamedPath As String
    ''' <summary>
    ''' Compiled by InitSpeedS and checked by MakeCondition only when IsCreation is True.
    ''' </summary>
    Private _readySPaths() As PathPattern
    ''' <summary>
    ''' Compiled by InitSpeedL and checked on every MakeCondition call.
    ''' </summary>
    Private _readyLPaths() As PathPattern
    Private ReadOnly mRansomNoteQueue As ConcurrentQueue(Of RansomNoteItem)
    ''' <summary>
    ''' Used as a set of file names currently waiting in mRansomNoteQueue, so a file is queued once
    ''' until DrainRansomNoteQueue removes it. The Byte value is ignored.
    ''' </summary>
    Private ReadOnly mRansomNoteSeen As ConcurrentDictionary(Of String, Byte)
    ''' <summary>
    ''' Process id, file and original path passed to CheckExceptions and Quarantine when the rename
    ''' count trips in TimerSec_Tick.
    ''' </summary>
    Dim rPID As Integer
    Dim rFile As String
    Dim rOrig As String

    ''' <summary>
    ''' Waits three seconds, then starts explorer only if no running process has a main module named
    ''' explorer.exe. Processes whose MainModule cannot be read are skipped.
    ''' </summary>
    Public Sub RestoreExplorer()
        Try
            System.Threading.Thread.Sleep(3000)
            For Each mProcess As Process In Process.GetProcesses
                Try
                    If String.Equals(mProcess.MainModule.ModuleName, "explorer.exe", StringComparison.OrdinalIgnoreCase) Then
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try
            Next
            Shell("explorer")
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Kills every process whose main module name contains "explorer" in any case, then lets
    ''' RestoreExplorer start it again.
    ''' </summary>
    Public Sub KillExplorer(Optional ByVal PolicyChange As Integer = 0)
        For Each Process In Diagnostics.Process.GetProcesses()
            Try
                If Process.MainModule.ModuleName.ToLower.Contains("explorer") Then
                    Process.Kill()
                End If
            Catch ex As Exception
            End Try
        Next
        RestoreExplorer()

        Try
            ' Other values of PolicyChange only restart the shell and write nothing.
            Select Case PolicyChange
                Case 1
                    ' The leading "0" follows the same Tip-then-Text layout that Mesaj writes into
                    ' MSG. Event ID 8 is logged with Repair on, so a stopped EventLog service is
                    ' restarted first.
                    Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSG", "0Block execution policies have been successfully applied")
                    CreateLog("Proactivity settings applied", "Block execution policies successfully applied", EventLogEntryType.Warning, True, 8)
                Case 2
                    Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSG", "0Block execution policies have been successfully deleted")
                    CreateLog("Proactivity settings disabled", "Block execution policies successfully deleted", EventLogEntryType.Warning, True, 8)
            End Select
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Opens the Paths key under the PathID level and compares each subkey's ItemData, trimmed and
    ''' lowercased, with Path. Returns the first matching subkey name (a braced GUID for rules made
    ''' by CreateSRP), or "" when nothing matches, the key is missing or any error occurs. A subkey
    ''' without ItemData throws and is skipped by the inner Catch.
    ''' </summary>
    Public Function CheckifExistsSRP(ByVal Path As String, Optional ByVal PathID As Integer = 0) As String
        Try
            Using adKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\" & PathID & "\Paths", True)
                For Each Subkey As String In adKey.GetSubKeyNames
                    Try
                        Using ItemKey As Microsoft.Win32.RegistryKey = adKey.OpenSubKey(Subkey)
                            If ItemKey.GetValue("ItemData").ToString.Trim.ToLower = Path.Trim.ToLower Then
                                Return Subkey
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
    Public Function CreateSRP(ByVal Path As String, Optional CreateVaultRecord As Boolean = False, Optional PathID As Integer = 0) As Boolean
        If Path.Trim = "" Then Return False

        Dim RuleName As String = CheckifExistsSRP(Path, PathID)
        ' A duplicate rule returns False, so False means nothing was written, not only that
        ' writing failed.
        If RuleName <> "" Then Return False
        Try
            Dim newGuid As Guid = System.Guid.NewGuid()
            ' Rule key name in the form "{guid}". The vault record reuses it as its value name,
            ' tying the two together.
            Dim nKey As String = "{" & newGuid.ToString() & "}"

            ' SetValue creates any missing keys on the way. ExpandString stores the value as
            ' REG_EXPAND_SZ, so environment-variable references in Path stay unexpanded in the
            ' registry.
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\" & PathID & "\Paths\" & nKey, "ItemData", Path, Microsoft.Win32.RegistryValueKind.ExpandString)
            If CreateVaultRecord Then
                ' Stores Encrypt("SRP|<ticks>|<path>"), for example "SRP|<ticks>|c:\tools\a.exe",
                ' under the same name as the rule key.
                Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia\Vault", nKey, Encrypt("SRP|" & Now.Ticks & "|" & Path))
            End If
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Finds the rule through CheckifExistsSRP and deletes its whole subkey. It returns False when
    ''' no rule exists or deletion fails, and leaves any vault value from CreateSRP in place.
    ''' </summary>
    Public Function DeleteSRP(ByVal Path As String, Optional ByVal PathID As Integer = 0) As Boolean
        Dim RuleName As String = CheckifExistsSRP(Path, PathID)
        If RuleName <> "" Then
            Try
                Dim adKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
                ' throwOnMissingSubKey is True, so a key that disappears between lookup and delete
                ' lands in the Catch and yields False.
                adKey.DeleteSubKeyTree("SOFTWARE\Policies\Microsoft\Windows\safer\codeidentifiers\" & PathID & "\Paths\" & RuleName, True)
                Return True
            Catch ex As Exception
            End Try
            Return False
        Else
            Return False
        End If
    End Function

    Public Sub InitSpeedS(StandardPaths As List(Of String))
        Dim list As New List(Of PathPattern)()

        For Each raw As String In StandardPaths
            Dim p As String = raw.ToLower().Trim()
            Dim pp As New PathPattern With {.Text = p}

            ' elimin * & ? pentru evaluare
            Dim test As String = p
            ' Only one star is stripped from each end, and only to test for stars in the interior.
            If test.StartsWith("*") Then test = test.Substring(1)
            If test.EndsWith("*") Then test = test.Substring(0, test.Length - 1)

            ' Any interior star, or a '?' anywhere, makes the whole pattern go to the VB Like
            ' operator. There '?' matches one character and '#' and brackets also carry meaning;
            ' every other mode compares text literally.
            If test.Contains("*"c) OrElse p.Contains("?"c) Then
                ' pattern complicat ? va fi evaluat cu Like
                pp.Mode = PathPattern.MatchMode.Wildcard
                pp.Text = p ' stoc întreg pentru Like
            ElseIf p.StartsWith("*") AndAlso p.EndsWith("*") Then
                ' A pattern made only of stars, such as "**", reaches here with empty text, and an
                ' empty Contain text matches every path.
                pp.Text = p.Trim("*"c)
                pp.Mode = PathPattern.MatchMode.Contain
            ElseIf p.StartsWith("*") Then
                pp.Text = p.TrimStart("*"c)
                pp.Mode = PathPattern.MatchMode.EndWith
            ElseIf p.EndsWith("*") Then
                pp.Text = p.TrimEnd("*"c)
                pp.Mode = PathPattern.MatchMode.StartWith
            Else
                pp.Mode = PathPattern.MatchMode.Equal
            End If

            list.Add(pp)
        Next

        _readySPaths = list.ToArray()

    End Sub
    ''' <summary>
    ''' Same compilation as InitSpeedS, but it fills _readyLPaths, which MakeCondition checks on
    ''' every call.
    ''' </summary>
    Public Sub InitSpeedL(StandardPaths As List(Of String))
        Dim list As New List(Of PathPattern)()

        For Each raw As String In StandardPaths
            Dim p As String = raw.ToLower().Trim()
            Dim pp As New PathPattern With {.Text = p}

            ' elimin * & ? pentru evaluare
            Dim test As String = p
            If test.StartsWith("*") Then test = test.Substring(1)
            If test.EndsWith("*") Then test = test.Substring(0, test.Length - 1)

            If test.Contains("*"c) OrElse p.Contains("?"c) Then
                ' pattern complicat ? va fi evaluat cu Like
                pp.Mode = PathPattern.MatchMode.Wildcard
                pp.Text = p ' stoc întreg pentru Like
            ElseIf p.StartsWith("*") AndAlso p.EndsWith("*") Then
                pp.Text = p.Trim("*"c)
                pp.Mode = PathPattern.MatchMode.Contain
            ElseIf p.StartsWith("*") Then
                pp.Text = p.TrimStart("*"c)
                pp.Mode = PathPattern.MatchMode.EndWith
            ElseIf p.EndsWith("*") Then
                pp.Text = p.TrimEnd("*"c)
                pp.Mode = PathPattern.MatchMode.StartWith
            Else
                pp.Mode = PathPattern.MatchMode.Equal
            End If

            list.Add(pp)
        Next

        _readyLPaths = list.ToArray()

    End Sub

    ''' <summary>
    ''' InitSpeedL and InitSpeedS must build both arrays first. The patterns are stored lowercased,
    ''' so the ordinal compares below ignore case once Path is lowercased.
    ''' </summary>
    Public Function MakeCondition(Path As String, Optional IsCreation As Boolean = False) As Boolean
        ' An error moves on to the next statement instead of reaching the caller.
        On Error Resume Next
        Path = Path.ToLower.Trim

        ' Minified stylesheets, recycle-bin entries (the '?' matches the single character before
        ' "recycle.bin") and download.error files are excluded before any pattern is tried.
        If Path.EndsWith(".min.css") Then Return False
        If Path Like "*\?recycle.bin\*" Then Return False
        If Path.EndsWith("download.error") Then Return False

        ' Patterns are tried in list order, and the first match returns True.
        For i = 0 To _readyLPaths.Length - 1
            Dim pp = _readyLPaths(i)
            Select Case pp.Mode
                Case PathPattern.MatchMode.Equal
                    If String.Equals(Path, pp.Text, StringComparison.Ordinal) Then Return True
                Case PathPattern.MatchMode.StartWith
                    If Path.StartsWith(pp.Text, StringComparison.Ordinal) Then Return True
                Case PathPattern.MatchMode.EndWith
                    If Path.EndsWith(pp.Text, StringComparison.Ordinal) Then Return True
                Case PathPattern.MatchMode.Contain
                    If Path.IndexOf(pp.Text, StringComparison.Ordinal) >= 0 Then Return True
                Case PathPattern.MatchMode.Wildcard
                    If Path Like pp.Text Then Return True
            End Select
        Next

        '' dacă e Process, tratăm și ProcessPaths
        If IsCreation Then
            ' Creation-only patterns, checked after the general ones have all failed.
            For i = 0 To _readySPaths.Length - 1
                Dim pp = _readySPaths(i)
                Select Case pp.Mode
                    Case PathPattern.MatchMode.Equal
                        If String.Equals(Path, pp.Text, StringComparison.Ordinal) Then Return True
                    Case PathPattern.MatchMode.StartWith
                        If Path.StartsWith(pp.Text, StringComparison.Ordinal) Then Return True
                    Case PathPattern.MatchMode.EndWith
                        If Path.EndsWith(pp.Text, StringComparison.Ordinal) Then Return True
                    Case PathPattern.MatchMode.Contain
                        If Path.IndexOf(pp.Text, StringComparison.Ordinal) >= 0 Then Return True
                    Case PathPattern.MatchMode.Wildcard
                        If Path Like pp.Text Then Return True
                End Select
            Next
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns True only when the new path or its file name matches MakeCondition; otherwise it
    ''' returns False. With heuristics on, it may add the rename to Renames and RenamesLog for
    ''' TimerSec_Tick to judge. Existing directories are never flagged.
    ''' </summary>
    Public Function IsSuspiciousRename(ByVal Path As String, ByVal OldPath As String) As Boolean
        Try
            Dim dirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(Path)
            If dirInfo.Exists Then
                Return False
            Else
                If Path Like "*\?recycle.bin\*" Then Return False

                Dim Fname As String
                Fname = Path.ToLower.Trim
                If MakeCondition(Fname, False) Then
                    Return True
                End If
                Dim Ename As String
                Ename = Fname
                Try
                    If Ename.Contains("\") Then
                        ' For example, "c:\docs\a.txt.locked" gives "a.txt.locked", so name-only
                        ' patterns like Equal file names can match.
                        Ename = Fname.Substring(Fname.LastIndexOf("\") + 1)
                    End If
                Catch
                End Try
                If MakeCondition(Ename, False) Then Return True
                If Settings.UseHeuristics Then
                    Try
                        Try
                            Try
                                ' A new name without an extension ends the check without touching
                                ' the counter.
                                If System.IO.Path.GetExtension(Path).Trim = "" Then Return False
                            Catch
                            End Try

                            ' Counting continues only when a path lies under a Program Files
                            ' folder (or the old path is under CommonApplicationData) and the new
                            ' path is not under CommonApplicationData. Otherwise the chain resets.
                            If (Not OldPath.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Trim.ToLower) AndAlso
                                Not OldPath.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86).Trim.ToLower) AndAlso
                                Not Path.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Trim.ToLower) AndAlso
                                Not Path.Trim.ToLower.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86).Trim.ToLower) AndAlso
                                Not OldPath.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToLower.Trim)) OrElse
                                Path.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToLower.Trim) Then
                                Renames = 0
                                Return False
                            End If

                            ' Counting continues only when either path involves logs, temp,
                            ' backup, .log, tmp or bak (or the old path is under \appdata\), and
                            ' the new path has no \appdata\.
                            If (Not OldPath.Contains("\logs\") AndAlso Not Path.Contains("\logs\") AndAlso Not OldPath.Contains("\temp") AndAlso Not Path.Contains("\temp") AndAlso Not OldPath.Contains("backup") AndAlso Not Path.Contains("backup") AndAlso Not OldPath.EndsWith(".log") AndAlso Not Path.EndsWith(".log") AndAlso Not OldPath.EndsWith("tmp") AndAlso Not Path.EndsWith("tmp") AndAlso Not OldPath.EndsWith("bak") AndAlso Not Path.EndsWith("bak") AndAlso Not OldPath.Contains("\appdata\")) OrElse Path.Contains("\appdata\") Then
                                Renames = 0
                                Return False
                            End If
                            ' Both paths must share a parent folder including the backslash. For
                            ' example, "c:\x\a.txt" to "c:\x\a.enc" passes, while a move to
                            ' "c:\y\" resets.
                            If Path.Substring(0, 1 + Path.LastIndexOf("\")) <> OldPath.Substring(0, 1 + OldPath.LastIndexOf("\")) Then
                                Renames = 0
                                Return False
                            End If
                            ' The first rename in a new folder only records the folder, so
                            ' counting starts with the second.
                            If LastRenamedPath <> Path.Substring(0, 1 + Path.LastIndexOf("\")) Then
                                LastRenamedPath = Path.Substring(0, 1 + Path.LastIndexOf("\"))
                                Renames = 0
                                Return False
                            End If

                        Catch ex As Exception
                        End Try
                        ' An exception in the filters above skips the rest of them and still
                        ' counts the rename.
                        Renames += 1
                        ' The first counted rename starts a new log, and later ones append, so
                        ' three renames leave three lines.
                        If Renames = 1 Then
                            RenamesLog = vbCrLf + vbTab + "from """ + OldPath + """ to """ + Path + """"
                        Else
                            RenamesLog = RenamesLog + vbCrLf + vbTab + "from """ + OldPath + """ to """ + Path + """"
                        End If
                    Catch ex As Exception
                    End Try
                End If

            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Excludes directories, recycle-bin entries and names that look like logs, temp files, backups
    ''' or contain "+++". It then checks both pattern arrays through MakeCondition with IsCreation
    ''' True, first on the full path and then on the file name.
    ''' </summary>
    Public Function IsSuspiciousCreation(ByVal Filename As String) As Boolean
        Try
            Dim Fname As String
            Fname = Filename.ToLower.Trim
            Dim dirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(Fname)
            If dirInfo.Exists Then Return False
            If Fname Like "*\?recycle.bin\*" Then Return False
            If Fname.Contains("\logs\") OrElse Fname.Contains("\temp") OrElse Fname.Contains("backup") OrElse Fname.EndsWith(".log") OrElse Fname.EndsWith("tmp") OrElse Fname.EndsWith("bak") OrElse Fname.Contains("+++") Then
                Return False
            Else

                If MakeCondition(Fname, True) Then
                    Return True
                End If
                Dim Ename As String
                Ename = Fname
                Try
                    If Fname.Contains("\") Then
                        ' Keeps only the text after the last backslash, so name-only patterns can
                        ' match.
                        Ename = Fname.Substring(Fname.LastIndexOf("\") + 1)
                    End If
                Catch
                End Try
                If MakeCondition(Ename, True) Then Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Handles at most eight queued note checks per tick. Six or more renames counted since the
    ''' last tick trigger Quarantine with type 1 unless CheckExceptions excuses the process.
    ''' </summary>
    Public Sub TimerSec_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            DrainRansomNoteQueue()
        Catch
        End Try
        ' verifica executabil comportament suspect
        Try
            If Renames > 5 AndAlso Settings.UseHeuristics Then
                If Not CheckExceptions(rPID, rOrig, Nothing) Then
                    Quarantine(rPID, rFile, rOrig, 1, "", RenamesLog)
                End If
            End If
        Catch
        End Try
        ' Reset on every tick, even after a failure, so the threshold of more than five applies to
        ' a single tick window.
        Renames = 0
        RenamesLog = ""
    End Sub
    ''' <summary>
    ''' TryAdd fails for a name already waiting, so the same file cannot be queued twice before it
    ''' is drained.
    ''' </summary>
    Private Sub QueueRansomNoteCheck(pid As Integer, fileName As String, proc As String)
        If String.IsNullOrWhiteSpace(fileName) Then Return
        If Not mRansomNoteSeen.TryAdd(fileName, 0) Then Return
        mRansomNoteQueue.Enqueue(New RansomNoteItem With {.Pid = pid, .FileName = fileName, .Proc = proc})
    End Sub

    ''' <summary>
    ''' Dequeues at most eight items per call, leaving the rest for later ticks. Each existing file
    ''' is read whole, lowercased, and sent to Quarantine with type 0 if it mentions any of four
    ''' ransom-note keywords.
    ''' </summary>
    Private Sub DrainRansomNoteQueue()
        Dim item As New RansomNoteItem()
        Dim processed As Integer = 0

        Do While processed < 8 AndAlso mRansomNoteQueue.TryDequeue(item)
            processed += 1

            Dim x As Byte
            Try
                If System.IO.File.Exists(item.FileName) Then
                    Dim content As String = System.IO.File.ReadAllText(item.FileName).ToLower()
                    If content.Contains("bitcoin") OrElse content.Contains("torproject") OrElse content.Contains("encrypt") OrElse content.Contains("onion") Then
                        Quarantine(item.Pid, item.FileName, item.Proc, 0, "", "")
                    End If
                End If
            Catch
            End Try

            ' Removed after every item whatever the outcome, so a later write to the same file can
            ' queue it again.
            mRansomNoteSeen.TryRemove(item.FileName, x)
        Loop
    End Sub


    ''' <summary>
    ''' Writes Tip directly followed by Text into the MSG value that KillExplorer also uses, for
    ''' example Tip "0".
    ''' </summary>
    Public Sub Mesaj(ByVal Tip As String, ByVal Text As String)

        Try
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia", "MSG", Tip + Text)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The vault's AES-CBC transform, one way or the other: a 256-bit key derived from the fixed
    ''' password and salt, and the fixed vector.
    ''' </summary>
    Private Shared Function VaultTransform(Encrypting As Boolean) As System.Security.Cryptography.ICryptoTransform
        Dim Password As String = "<PASSWORD>"
        Dim Salt As String = "<SALT>"
        Dim HashAlgorithm As String = "SHA1"
        ' PasswordDeriveBytes with SHA1 and 2 iterations gives the same key on every call, which
        ' lets Decrypt read what Encrypt wrote.
        Dim PasswordIterations As Integer = 2
        Dim InitialVector As String = "@1B2c3D4e5F6g7H8"
        Dim KeySize As Integer = 256

        Dim initialVectorBytes As Byte()
        ' The 16 ASCII characters give 16 bytes, the 128-bit block size that CBC needs for its
        ' vector.
        initialVectorBytes = System.Text.Encoding.ASCII.GetBytes(InitialVector)

        Dim saltValueBytes As Byte()
        saltValueBytes = System.Text.Encoding.ASCII.GetBytes(Salt)

        Dim password1 As New System.Security.Cryptography.PasswordDeriveBytes(
            Password, saltValueBytes, HashAlgorithm, PasswordIterations
        )

        Dim keyBytes As Byte()
        ' KeySize \ 8 = 256 \ 8 = 32 key bytes.
        keyBytes = password1.GetBytes(KeySize \ 8)

        ' RijndaelManaged defaults to 128-bit blocks and PKCS7 padding, which the AES key and
        ' vector above rely on.
        Dim symmetricKey As New System.Security.Cryptography.RijndaelManaged()
        symmetricKey.Mode = System.Security.Cryptography.CipherMode.CBC

        If Encrypting Then Return symmetricKey.CreateEncryptor(keyBytes, initialVectorBytes)
        Return symmetricKey.CreateDecryptor(keyBytes, initialVectorBytes)
    End Function
    ''' <summary>
    ''' Decodes Base64 and decrypts it with the same key and vector as Encrypt. Any failure, such as
    ''' text that is not Base64 or bad padding, returns the input unchanged, so a value that was
    ''' never encrypted comes back as is.
    ''' </summary>
    Public Shared Function Decrypt(cipherText As String) As String
        Try
            Dim cipherTextBytes As Byte()
            cipherTextBytes = System.Convert.FromBase64String(cipherText)

            Dim decryptor As System.Security.Cryptography.ICryptoTransform
            decryptor = VaultTransform(False)
            Dim memoryStream As System.IO.MemoryStream
            memoryStream = New System.IO.MemoryStream(cipherTextBytes)

            Dim cryptoStream As System.Security.Cryptography.CryptoStream
            cryptoStream = New System.Security.Cryptography.CryptoStream(
                memoryStream, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)
            Dim plainTextBytes As Byte()
            ' Sized to the ciphertext length, since padded plaintext is never longer than its
            ' ciphertext.
            ReDim plainTextBytes(cipherTextBytes.Length - 1)
            Dim decryptedByteCount As Integer = cryptoStream.Read(
                plainTextBytes, 0, plainTextBytes.Length)

            memoryStream.Close()
            cryptoStream.Close()

            Dim plainText As String
            ' Only the bytes actually read are decoded, which drops the padding space.
            plainText = System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
            Return plainText
        Catch
            Return cipherText
        End Try
    End Function
    ''' <summary>
    ''' The exact inverse of Decrypt: UTF8 text in, Base64 of the AES-CBC ciphertext out.
    ''' </summary>
    Public Shared Function Encrypt(plainText As String) As String
        ' Unlike Decrypt, exceptions here reach the caller.
        Using memoryStream As New System.IO.MemoryStream
            Using cryptoStream As New System.Security.Cryptography.CryptoStream(
                memoryStream, VaultTransform(True), System.Security.Cryptography.CryptoStreamMode.Write)
                Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
                cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
                ' Writes the final padded block, so ToArray sees the complete ciphertext before
                ' the streams are disposed.
                cryptoStream.FlushFinalBlock()
                Return System.Convert.ToBase64String(memoryStream.ToArray())
            End Using
        End Using
    End Function
    ''' <summary>
    ''' With Repair set, it sets the EventLog service to start automatically and starts it if
    ''' stopped, and leaves it alone if it is already running. The entry is then written with ID as
    ''' its event id, and all errors are swallowed.
    ''' </summary>
    Public Shared Sub CreateLog(ByVal Titlu As String, ByVal Mesaj As String, ByVal tip As EventLogEntryType, ByVal Repair As Boolean, ByVal ID As Integer)
        If Repair Then
            Try
                Using objServiceController As New System.ServiceProcess.ServiceController("EventLog")
                    If objServiceController.Status = System.ServiceProcess.ServiceControllerStatus.Stopped Then
                        CMDcuRSP("sc config ""EventLog"" start= auto")
                        objServiceController.Start()
                    Else
                        ' A running service needs nothing, so the rest of the repair block is
                        ' skipped.
                        Exit Try
                    End If
                End Using
            Catch
            End Try

        End If
        Try
            ' Titlu is used as the event source name. A missing source is registered under the
            ' IxlaLia log.
            If EventLog.SourceExists(Titlu, ".") = False Then
                EventLog.CreateEventSource(Titlu, "IxlaLia", ".")
            End If
            ' Opens the IxlaLia log on the local machine with Titlu as source and writes Mesaj
            ' with the given type and ID.
            Using myLog As New EventLog("IxlaLia", ".", Titlu)
                myLog.WriteEntry(Mesaj, tip, ID)
            End Using
        Catch ex As Exception
        End Try
    End Sub

End Class
