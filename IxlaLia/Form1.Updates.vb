Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Security.Cryptography
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Security
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Web.Script.Serialization
Imports System.ServiceProcess
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub CreateLog(Titlu As String, Mesaj As String, tip As System.Diagnostics.EventLogEntryType, Repair As Boolean, ID As Integer)
        If Repair Then
            Try
                Dim slo As New ServiceProcess.ServiceController("EventLog")
                If slo.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    CMDcuRSP("sc config " + Chr(34) + "EventLog" + Chr(34) + " start= auto") 'Incercam sa setam pornirea serviciului 
                    slo.Start()
                End If
                slo = Nothing
            Catch
            End Try
        End If
        Try
            If Not EventLog.SourceExists(Titlu, ".") Then
                EventLog.CreateEventSource(Titlu, "IxlaLia", ".")
            End If
            Dim myLog As New EventLog("IxlaLia", ".", Titlu)
            myLog.WriteEntry(Mesaj, tip, ID)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PictureBox66_Click(sender As Object, e As EventArgs) Handles PictureBox66.Click
        If DoUpdate Or EngineBusy Then Exit Sub
        If PictureBox66.Tag <> "Start" And PictureBox66.Tag <> "Stop" Then Exit Sub
        If Label56.Text = "Working" Then Exit Sub
        UpdateIMG(PictureBox66, ImageList1.Images(2))
        Label56.Text = "Working"
        Application.DoEvents()
        EngineBusy = True
        Select Case PictureBox66.Tag
            Case "Stop"
                StoppedByUser = True
                Try
                    Dim sc As New ServiceProcess.ServiceController("PrisaVex")
                    sc.Stop()
                    Threading.Thread.Sleep(100)
                    If sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Or sc.Status = ServiceProcess.ServiceControllerStatus.StopPending Then
                        CreateLog("Engine stopped", "Engine has been stopped", EventLogEntryType.Warning, True, 0)
                    End If
                Catch
                End Try

                Application.DoEvents()
                StatusCheck()
            Case "Start"
                Try
                    If File.Exists("PrisaVex.exe") = False Then
                        If MessageBox.Show(Me, "Service is missing or corrupted! You need to reinstall IxlaLia!" + vbCrLf + "Do you want to download it now?", "IxlaLia", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                            Try
                                Dim T As New Thread(AddressOf StartUpdate)
                                T.Start()
                                While T.IsAlive
                                    Thread.Sleep(50)
                                    Application.DoEvents()
                                End While
                            Catch
                                Process.Start("http://www.synotor.ro/index.html#download")
                            End Try
                        Else
                            Exit Select
                        End If
                    End If
                Catch hit As Exception
                End Try

                Try
                    Dim sc As New ServiceProcess.ServiceController("PrisaVex")
                    sc.Start()
                    Application.DoEvents()
                Catch ex As Exception
                    Try
                        Try
                            Dim sc As New ServiceProcess.ServiceController("PrisaVex")
                            sc.Stop()
                            Thread.Sleep(100)
                        Catch
                        End Try

                        Try
                            CMDcuRSP("sc delete PrisaVex")
                        Catch

                        End Try
                        Try
                            Dim S As New Process
                            S.StartInfo = New ProcessStartInfo() With {
                                .FileName = "prisavex.exe",
                                .RedirectStandardInput = True,
                                .RedirectStandardOutput = True,
                                .WindowStyle = ProcessWindowStyle.Hidden,
                                .CreateNoWindow = True,
                                .UseShellExecute = False,
                                .Arguments = "+911"
                                }
                            S.Start()
                            S.WaitForExit(5000)
                            S.Dispose()

                        Catch ex2 As Exception
                        End Try
                    Catch
                    End Try
                    Application.DoEvents()
                End Try
        End Select

        EngineBusy = False
    End Sub
    Private Sub Panel27_MouseClick(sender As Object, e As MouseEventArgs) Handles Panel27.MouseClick
        Try
            If OpenEmail("feedback@synotor.ro", "IxlaLia support request", "") Then Exit Sub
        Catch ex As Exception
        End Try
        Try
            Process.Start("http://www.synotor.ro/#contact")
        Catch ex As Exception
            Try
                Process.Start("iexplore.exe", "http://www.synotor.ro/#contact")
            Catch
                MessageBox.Show(Me, "Can't open your default mail program!" + vbCrLf + "Please manually send a mail to feedback@synotor.ro", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End Try
    End Sub

    Private Sub Panel27_MouseEnter(sender As Object, e As EventArgs) Handles Panel27.MouseEnter
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label52.Font = aFont
    End Sub
    Private Sub Panel27_MouseLeave(sender As Object, e As EventArgs) Handles Panel27.MouseLeave
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)

        Label52.Font = aFont
    End Sub

    Private Sub PictureBox64_Click(sender As Object, e As EventArgs) Handles PictureBox64.Click
        Try
            If OpenEmail("feedback@synotor.ro", "IxlaLia support request", "") Then Exit Sub
        Catch ex As Exception
        End Try
        Try
            Process.Start("http://www.synotor.ro/#contact")
        Catch ex As Exception
            Try
                Process.Start("iexplore.exe", "http://www.synotor.ro/#contact")
            Catch
                MessageBox.Show(Me, "Can't open your default mail program!" + vbCrLf + "Please manually send a mail to feedback@synotor.ro", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Try
    End Sub

    Private Sub Label52_Click(sender As Object, e As EventArgs) Handles Label52.Click
        Try
            If OpenEmail("feedback@synotor.ro", "IxlaLia support request", "") Then Exit Sub
        Catch ex As Exception
        End Try
        Try
            Process.Start("http://www.synotor.ro/#contact")
        Catch ex As Exception
            Try
                Process.Start("iexplore.exe", "http://www.synotor.ro/#contact")
            Catch
                MessageBox.Show(Me, "Can't open your default mail program!" + vbCrLf + "Please manually send a mail to feedback@synotor.ro", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Try
    End Sub

    Private Sub PictureBox64_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox64.MouseEnter
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label52.Font = aFont
    End Sub
    Private Sub PictureBox64_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox64.MouseLeave
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)

        Label52.Font = aFont
    End Sub
    Private Sub Label52_MouseEnter(sender As Object, e As EventArgs) Handles Label52.MouseEnter
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label52.Font = aFont
    End Sub

    Private Sub Label52_MouseLeave(sender As Object, e As EventArgs) Handles Label52.MouseLeave
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)

        Label52.Font = aFont
    End Sub
    Private Sub PictureBox50_Click(sender As Object, e As EventArgs)
        Try
            Process.Start("http://www.synotor.ro/index.html#buy")
        Catch
        End Try
    End Sub

    Private Sub Panel26_MouseClick(sender As Object, e As MouseEventArgs)
        Try
            Process.Start("http://www.synotor.ro/index.html#buy")
        Catch
        End Try
    End Sub

    Private Sub Panel25_MouseClick(sender As Object, e As MouseEventArgs) Handles Panel25.MouseClick
        UpdaterClick()
    End Sub

    Private Sub PictureBox53_Click(sender As Object, e As EventArgs) Handles PictureBox53.Click
        UpdaterClick()
    End Sub

    Private Sub Label44_Click(sender As Object, e As EventArgs) Handles Label44.Click
        UpdaterClick()
    End Sub
    Private Sub Panel25_MouseEnter(sender As Object, e As EventArgs) Handles Panel25.MouseEnter
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label44.Font = aFont
    End Sub

    Private Sub PictureBox53_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox53.MouseEnter
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label44.Font = aFont
    End Sub

    Private Sub Label44_MouseEnter(sender As Object, e As EventArgs) Handles Label44.MouseEnter
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Underline)
        Label44.Font = aFont
    End Sub

    Private Sub Panel25_MouseLeave(sender As Object, e As EventArgs) Handles Panel25.MouseLeave
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)
        Label44.Font = aFont
    End Sub

    Private Sub PictureBox53_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox53.MouseLeave
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)
        Label44.Font = aFont
    End Sub

    Private Sub Label44_MouseLeave(sender As Object, e As EventArgs) Handles Label44.MouseLeave
        Dim aFont As Font = New Font(Label1.Font.Name, Label1.Font.Size, FontStyle.Regular)
        Label44.Font = aFont
    End Sub

    Public Sub ReadDatabase()
        Try
            DownloadedDatabase = ""
            Dim links As String() = {My.Settings.UpdateServer & "Database.cp"}

            For Each U As String In links
                Try
                    Using Client As New WebClient
                        DownloadedDatabase = Client.DownloadString(U)
                        If Not String.IsNullOrEmpty(DownloadedDatabase) Then
                            Exit Sub
                        End If
                    End Using
                Catch
                End Try
            Next

            DownloadedDatabase = "Error"
        Catch
            DownloadedDatabase = "Error"
        End Try
    End Sub

    Public Sub UpdateEnabled(Target As Control, value As Boolean)
        Try
            If Target.InvokeRequired Then
                Target.Invoke(Sub()
                                 Target.Enabled = value
                             End Sub)
            Else
                Target.Enabled = value
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub StartUpdate()
        doUpdate = True
        UpdateEnabled(Panel25, False)
        Try
            Try
                File.Delete(Application.StartupPath + "\Setup.exe")
            Catch ex As Exception
            End Try
            Dim downloadOK As Boolean = False
            Dim links As String() = {My.Settings.UpdateServer & "CPSetup.exe"}

            For Each U As String In links
                Try
                    Using Client As New WebClient
                        Client.DownloadFile(U, Application.StartupPath + "\Setup.exe")
                        downloadOK = True
                        Exit For
                    End Using
                Catch
                End Try
            Next
            If downloadOK = False Then Throw New Exception("download failed")
            CreateLog("Updating IxlaLia", "IxlaLia is being updated", EventLogEntryType.Information, True, 4)
            Process.Start(Application.StartupPath + "\Setup.exe")
            Application.Exit()
            End
        Catch ex As Exception
            Me.Invoke(Sub()
                          MessageBox.Show(Me, "Unable to update. Please check your internet connection", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                      End Sub)
        End Try
        UpdateEnabled(Panel25, True)
        doUpdate = False
    End Sub
    Public Sub UpdaterClick()
        Panel25.Enabled = False
        If Label44.Text = "Update now" Then
            Try
                Dim T As New Thread(AddressOf StartUpdate)
                T.Start()
                While T.IsAlive
                    Thread.Sleep(50)
                    Application.DoEvents()
                End While
            Catch
                Process.Start("http://www.synotor.ro/index.html#download")
            End Try
        Else


            Dim aMesaj As String = Update(False, False)
            Try
                Dim vDB As String = ""
                Dim rDB As String = ""
                Try
                    Dim SR As New StreamReader("Database.cp", True)
                    vDB = SR.ReadToEnd
                    SR.Close()
                Catch
                End Try

                Try
                    DownloadedDatabase = "Error"
                    Dim T As New Thread(AddressOf ReadDatabase)
                    T.Start()
                    While T.IsAlive
                        Thread.Sleep(50)
                        Application.DoEvents()
                    End While

                    If DownloadedDatabase = "Error" Then
                        MessageBox.Show(Me, "Can't check for updates!" + vbCrLf + "Please make sure you are connected to internet and try again.", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Panel25.Enabled = True
                        Exit Sub
                    End If
                    rDB = DownloadedDatabase
                Catch
                    MessageBox.Show(Me, "Can't check for updates!" + vbCrLf + "Please make sure you are connected to internet and try again.", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Panel25.Enabled = True
                    Exit Sub
                End Try
                Dim JSONFinal As DB
                Dim JSONRead As DB
                Try
                    Dim js As New JavaScriptSerializer
                    js.MaxJsonLength = Int32.MaxValue - 3

                    JSONFinal = js.Deserialize(Of DB)(Decrypt(vDB))
                Catch
                    Dim path As String = "Database.cp"
                    Dim wrt As New StreamWriter(path, False)
                    wrt.WriteLine(rDB)
                    wrt.Close()
                    CallService()
                    databaseVersion()
                    Panel25.Enabled = True
                    MessageBox.Show(Me, "Ransomware definitions local database was restored", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CreateLog("Definitions database", "Ransomware definitions local database was restored", EventLogEntryType.Information, True, 4)
                    Exit Sub
                End Try
                Dim js2 As New JavaScriptSerializer
                js2.MaxJsonLength = Int32.MaxValue - 3
                JSONRead = js2.Deserialize(Of DB)(Decrypt(rDB))

                DBMartor = JSONRead
                If JSONFinal.version <> JSONRead.version Then
                    Dim path As String = "Database.cp"
                    Dim wrt As New StreamWriter(path, False)
                    wrt.WriteLine(rDB)
                    wrt.Close()
                    CallService()
                    MessageBox.Show(Me, "Ransomware definitions updated", "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    CreateLog("Definitions database", "Ransomware definitions updated", EventLogEntryType.Information, True, 4)
                Else
                    MessageBox.Show(Me, aMesaj, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                databaseVersion()
            Catch ex As Exception
                MessageBox.Show(Me, "Can't update ransomware definitions!" + vbCrLf + ex.Message, "IxlaLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        Panel25.Enabled = True
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening

    End Sub
End Class
