Imports System.IO
Imports System.Drawing
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32
Imports callback

Partial Public Class PrisaVex
    Inherits System.ServiceProcess.ServiceBase

    Dim pFilter As callback.CBFSFilter.Cbprocess
    Dim mProcessProtectionEnabled As Boolean

    Public FWatchers As List(Of FileSystemWatcher)
    Public TimerSettings As System.Timers.Timer
    Public TimerTraps As System.Timers.Timer

    Public Settings As SettingsStruct

    Public AppdataExecList As List(Of String)
    Dim AppDataFolders As List(Of String)
    Dim AppDataPaths As List(Of String)

    Dim mSrpCancel As Integer

    Public StandardPaths As List(Of String)
    Public LikePaths As List(Of String)
    Dim DBMartor As DB

    Public mFilter As CBFS_Filter.CBFSFilter
    Public mFilterH As CBFS_Filter.CBFSFilter
    Public mFilterC As CBFS_Filter.CBFSFilter

    Sub DeleteTraps()
        'SUPER SECRET FOLDERS TO CATCH RANSOMWARE LIKE A BAW!

        Try
            For Each FWatcher In FWatchers
                Try
                    FWatcher.EnableRaisingEvents = False
                    FWatcher.Dispose()
                Catch : End Try
            Next
        Catch : End Try
        FWatchers = New List(Of FileSystemWatcher)
        Try
            For Each _Drive As DriveInfo In My.Computer.FileSystem.Drives
                Try
                    If _Drive.DriveType = DriveType.Fixed Then

                        Try
                            StergeX(_Drive.Name & "___IxlaLia_Trap_Folder")
                        Catch : End Try
                        System.IO.Directory.Delete(_Drive.Name & "___IxlaLia_Trap_Folder", True)
                    End If

                Catch ex As Exception
                End Try
            Next
        Catch : End Try

        Try
            StergeX(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) & "\___IxlaLia_Trap_Folder")
        Catch : End Try
        Try
            System.IO.Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) & "\___IxlaLia_Trap_Folder", True)
        Catch ex As Exception

        End Try
        Try
            StergeX(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\___IxlaLia_Trap_Folder")
        Catch : End Try
        Try
            System.IO.Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\___IxlaLia_Trap_Folder", True)
        Catch ex As Exception

        End Try
        Try
            StergeX(Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures) & "\___IxlaLia_Trap_Folder")
        Catch : End Try
        Try
            System.IO.Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures) & "\___IxlaLia_Trap_Folder", True)
        Catch ex As Exception

        End Try
    End Sub

    Sub TrapFolder(Folder As String)
        Try
            StergeX(Folder & "___IxlaLia_Trap_Folder")
            If Not System.IO.Directory.Exists(Folder & "___IxlaLia_Trap_Folder") Then
                IO.Directory.CreateDirectory(Folder & "___IxlaLia_Trap_Folder")

            End If
            Try
                Dim dinfo As New DirectoryInfo(Folder & "___IxlaLia_Trap_Folder")
                dinfo.Attributes = FileAttributes.Hidden
            Catch : End Try
            Try
                Using myBitmap As New Bitmap(250, 250)

                    ' Get the Graphics object from myBitmap.
                    Using gr_dest As Graphics = Graphics.FromImage(myBitmap)

                        ' Draw image1 at (0, 0) on gr_dest.
                        gr_dest.DrawImage(My.Resources.Idummy, New Point(0, 0))
                    End Using

                    myBitmap.Save(Folder & "___IxlaLia_Trap_Folder\dummy.bmp", Imaging.ImageFormat.Bmp)
                End Using
            Catch ex As Exception
            End Try
            Try
                Using sr As StreamWriter = File.CreateText(Folder & "___IxlaLia_Trap_Folder\dummy.txt")
                    sr.WriteLine("Please DO NOT edit, save or delete this file as this might result in a false positive ransomware activity!")
                    sr.Close()
                End Using
            Catch ex As Exception

            End Try
            Try
                Try
                    File.WriteAllBytes(Folder & "___IxlaLia_Trap_Folder\dummy.docx", My.Resources.Wdummy)
                Catch
                End Try
            Catch ex As Exception

            End Try
            Try

                Dim Watcher As New FileSystemWatcher
                FWatchers.Add(Watcher)
                Watcher.Path = Folder & "___IxlaLia_Trap_Folder"
                Watcher.IncludeSubdirectories = True
                AddHandler Watcher.Deleted, Sub()
                                                ResetTrapsDelayer()
                                            End Sub
                AddHandler Watcher.Error, Sub()
                                              ResetTrapsDelayer()
                                          End Sub

                Watcher.EnableRaisingEvents = False
            Catch
            End Try

        Catch ex As Exception
        End Try

    End Sub
    Sub ResetTrapsDelayer()
        TimerTraps.Enabled = False
        TimerTraps.Enabled = True
    End Sub
    Sub ResetTraps()

        DeleteTraps()
        If Settings.UseHeuristics Then
            AddTraps()
        End If


    End Sub
    Sub AddTraps()
        Try
            For Each _Drive As DriveInfo In My.Computer.FileSystem.Drives
                Try
                    If _Drive.DriveType = DriveType.Fixed Then
                        TrapFolder(_Drive.Name)
                    End If

                Catch ex As Exception
                End Try
            Next
        Catch

        End Try
        Try
            Using CfaKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows Defender\Windows Defender Exploit Guard\Controlled Folder Access", RegistryKeyPermissionCheck.ReadSubTree)
                If CfaKey.GetValue("EnableControlledFolderAccess", "0") <> "0" Then GoTo 10
            End Using
        Catch
        End Try
        Try
            TrapFolder(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) & "\")
        Catch
        End Try

        Try
            TrapFolder(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\")
        Catch ex As Exception
        End Try
        Try
            TrapFolder(Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures) & "\")
        Catch ex As Exception
        End Try

10:
        Try

            For Each FWatcher In FWatchers
                Try
                    FWatcher.EnableRaisingEvents = True
                Catch : End Try
            Next
        Catch
        End Try


    End Sub
    Function Lock(Path As String) As Boolean
        Try
            Dim dInfo As New FileInfo(Path)

            Dim fSecurity As FileSecurity = dInfo.GetAccessControl()

            fSecurity.AddAccessRule(
                New FileSystemAccessRule(
                    New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing),
                    FileSystemRights.FullControl,
                    InheritanceFlags.None,
                    PropagationFlags.None,
                    AccessControlType.Deny))

            dInfo.SetAccessControl(fSecurity)
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IxlaLia\Vault", Encrypt(Path), Encrypt("LOCK|" & Now.Ticks))
            Lock = True
        Catch ex As Exception
            Lock = False
        End Try
    End Function

    Sub StergeX(FolderLocation As String) 'Folder with Files
        Try
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(FolderLocation)
                Try
                    Dim fleInfo As New IO.FileInfo(foundFile)
                    fleInfo.Attributes = 0
                    fleInfo.Delete()
                Catch : End Try
            Next
            Dim myInfoDir As New IO.DirectoryInfo(FolderLocation)
            Try
                myInfoDir.Attributes = 0
                myInfoDir.Delete()
            Catch : End Try
            For Each Directory As String In My.Computer.FileSystem.GetDirectories(FolderLocation)
                Try
                    StergeX(Directory)
                Catch : End Try
            Next
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        If command = 201 Then
            TimerSettings.Enabled = False
            TimerSettings.Enabled = True
        End If
        If command = 202 Then
            LoadExceptions()
        End If
    End Sub

    Protected Overrides Sub OnStop()
        Try
            Threading.Thread.VolatileWrite(mSrpCancel, 1)
        Catch
        End Try
        Try
            mProcessProtectionEnabled = False
            CancelReprotectTimer()
            If pFilter IsNot Nothing Then
                Try
                    pFilter.RemoveFilteredProcessById(-1)
                Catch : End Try
                Try
                    If pFilter.Active Then
                        pFilter.StopFilter()
                    End If
                Catch : End Try
            End If
        Catch : End Try

        DetachFilters()
        Try
            mFilter.DetachFilterEx(True)
        Catch
        End Try
        Try
            mFilterC.DetachFilterEx(True)
        Catch
        End Try
        Try
            mFilterH.DetachFilterEx(True)
        Catch
        End Try
        Try
            CreateLog("Engine stopped", "Engine stopped gracefully.", EventLogEntryType.Information, True, 0)
        Catch
        End Try
    End Sub
    Sub DetachFilters()
        Try
            mFilter.DetachFilter()

        Catch ex As Exception
            'if OnStop is called before Property Filter is initialized. Exception: Object reference not set to an instance of an object.
        End Try
        Try
            mFilterH.DetachFilter()
        Catch ex As Exception

        End Try
        Try
            mFilterC.DetachFilter()
        Catch

        End Try

    End Sub
    Sub MakeLikePathsList()
        LikePaths = New List(Of String)
        Try
            For Each singlePath As String In DBMartor.Likes
                LikePaths.Add(singlePath)
            Next
        Catch ex As Exception

        End Try
        Try
            Dim Exceptions As New List(Of String)(Settings.DisabledFilters.Split(";"c))
            For Each PathX In Exceptions
Restart:
                For i As Integer = 0 To LikePaths.Count - 1
                    If PathX = LikePaths(i) Then
                        LikePaths.RemoveAt(i)
                        GoTo Restart
                    End If
                Next
            Next
        Catch ex As Exception

        End Try

    End Sub
    Sub MakeStandardPathsList()
        StandardPaths = New List(Of String)
        Try
            For Each singlePath As String In DBMartor.Standard
                StandardPaths.Add(singlePath)

            Next
        Catch ex As Exception

        End Try
        Try
            Dim Exceptions As New List(Of String)(Settings.DisabledFilters.Split(";"c))
            For Each PathX In Exceptions
Restart:
                For i As Integer = 0 To StandardPaths.Count - 1
                    If PathX = StandardPaths(i) Then
                        StandardPaths.RemoveAt(i)
                        GoTo Restart
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    Sub MakeAppsList()
        AppdataExecList = New List(Of String)
        AppdataExecList.Add("ADE")
        AppdataExecList.Add("ADP")
        AppdataExecList.Add("BAS")
        AppdataExecList.Add("CHM")
        AppdataExecList.Add("CRT")
        AppdataExecList.Add("HLP")
        AppdataExecList.Add("HTA")
        AppdataExecList.Add("ISP")
        AppdataExecList.Add("MDB")
        AppdataExecList.Add("MDE")
        AppdataExecList.Add("OCX")
        AppdataExecList.Add("PCD")
        AppdataExecList.Add("URL")
        AppdataExecList.Add("WSC")
        AppdataExecList.Add("BAT")
        AppdataExecList.Add("CMD")
        AppdataExecList.Add("COM")
        AppdataExecList.Add("CPL")
        AppdataExecList.Add("EXE")
        AppdataExecList.Add("GADGET")
        AppdataExecList.Add("INF")
        AppdataExecList.Add("INS")
        AppdataExecList.Add("INX")
        AppdataExecList.Add("ISU")
        AppdataExecList.Add("JOB")
        AppdataExecList.Add("JSE")
        AppdataExecList.Add("LNK")
        AppdataExecList.Add("MSC")
        AppdataExecList.Add("MSI")
        AppdataExecList.Add("MSP")
        AppdataExecList.Add("MST")
        AppdataExecList.Add("PAF")
        AppdataExecList.Add("PIF")
        AppdataExecList.Add("PS1")
        AppdataExecList.Add("REG")
        AppdataExecList.Add("RGS")
        AppdataExecList.Add("SCR")
        AppdataExecList.Add("SCT")
        AppdataExecList.Add("SHB")
        AppdataExecList.Add("SHS")
        AppdataExecList.Add("U3P")
        AppdataExecList.Add("VB")
        AppdataExecList.Add("VBE")
        AppdataExecList.Add("VBS")
        AppdataExecList.Add("VBSCRIPT")
        AppdataExecList.Add("WS")
        AppdataExecList.Add("WSF")
        AppdataExecList.Add("WSH")
        AppdataExecList.Add("BIN")
        AppdataExecList.Add("JS")
        AppdataExecList.Add("DOCM")
        AppdataExecList.Add("XLSM")
        AppdataExecList.Add("PPSM")
        AppdataExecList.Add("DOCB")
        AppdataExecList.Add("XLSB")
        AppdataExecList.Add("PPSB")

    End Sub
    Sub RMakeFoldersList()
        AppDataFolders = New List(Of String)
        Try
            AppDataFolders.Add(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "\")
        Catch ex As Exception

        End Try
        Try
            AppDataFolders.Add(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86) & "\")
        Catch ex As Exception

        End Try
        Try
            AppDataFolders.Add(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\")
        Catch ex As Exception

        End Try
        Try
            AppDataFolders.Add(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\")
        Catch ex As Exception

        End Try
        Try
            AppDataFolders.Add(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\")
        Catch ex As Exception

        End Try
        With Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList")
            Dim SubKeys() As String = .GetSubKeyNames
            For i As Integer = 0 To SubKeys.Length - 1
                Try
                    Using subkey As Microsoft.Win32.RegistryKey = .OpenSubKey(SubKeys(i))


                        'available extension folders
                        Dim iPath As String = CStr(subkey.GetValue("ProfileImagePath"))
                        If Not iPath.ToLower.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.Windows).ToLower) Then
                            iPath = iPath & "\"

                            AppDataFolders.Add(iPath & "AppData\")
                            AppDataFolders.Add(iPath & "AppData\Local\")
                            AppDataFolders.Add(iPath & "AppData\Roaming\")
                            AppDataFolders.Add(iPath & "AppData\Local\*\")
                            AppDataFolders.Add(iPath & "AppData\Roaming\*\")
                            AppDataFolders.Add(iPath & "AppData\Local\Temp\Rar*\")
                            AppDataFolders.Add(iPath & "AppData\Local\Temp\7z*\")
                            AppDataFolders.Add(iPath & "AppData\Local\Temp\wz*\")
                            AppDataFolders.Add(iPath & "AppData\Local\Temp\*.zip\")
                        End If
                    End Using
                Catch ex As Exception
                End Try
            Next
            .Close()
        End With
    End Sub
    Sub RMakePathList()
        AppDataPaths = New List(Of String)
        Try
            For Each FolderPath As String In AppDataFolders
                If Not FolderPath Like "?:\*" Then Continue For
                Try
                    For Each ExtensionPath As String In AppdataExecList
                        Try
                            If ExtensionPath.Trim = "" Then Continue For
                            AppDataPaths.Add(FolderPath & "*." & ExtensionPath)

                        Catch

                        End Try
                    Next
                Catch

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub
End Class
