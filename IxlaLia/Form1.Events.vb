' Handles user interaction on the main form: drawing and right-click selection in the list box
' that holds white-listed entries, panel clicks that switch views and reload apps or paths,
' clearing a white list or wiping quarantine after confirmation, and filtering the events log.
' Handlers pass work to form-level helpers such as SwitchPanels, SaveExceptions and
' RebuildEventsLog. State moves through control Tags: PictureBox4.Tag picks which white list a
' clear applies to, and ContextMenuStrip4.Tag holds the DataGridView2 row used as a log filter.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Text
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports callback.CBFSFilter
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Net.Mail


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Owner-draws each row in one of two styles, chosen by the first item rather than by the row
    ''' being drawn.
    ''' </summary>
    Private Sub ListBox1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles ListBox1.DrawItem
        ' Any error while painting skips the failing statement and carries on, so a bad index or
        ' an empty list does not raise from the paint event.
        On Error Resume Next

        ListBox1.SuspendLayout()

        ' A leading entry starting with "Right " switches the whole list to gray, non-selectable
        ' text.
        If ListBox1.Items(0).trim.startswith("Right ") Then
            ListBox1.SelectionMode = SelectionMode.None
            ListBox1.SelectedIndex = -1

            e.DrawBackground()
            ' Selected rows are filled white, so no highlight shows in this mode.
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                e.Graphics.FillRectangle(Brushes.White, e.Bounds)
            End If

            Using Brush As New SolidBrush(Color.LightGray)
                e.Graphics.DrawString(ListBox1.GetItemText(ListBox1.Items(e.Index)), e.Font, Brush, e.Bounds)
            End Using

            e.DrawFocusRectangle()
            ListBox1.ResumeLayout()

        Else

            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                ' The highlight is drawn 5 pixels taller than the item bounds.
                e.Graphics.FillRectangle(HiLiteBrush, e.Bounds.Left, e.Bounds.Top,
            e.Bounds.Width, e.Bounds.Height + 5)
            End If

            Dim sText As Object = ListBox1.Items(e.Index)
            Dim iconRect As New Rectangle

            iconRect = e.Bounds
            ' The square icon rectangle is used only to shorten the text width. The icon itself is
            ' drawn at a fixed 15 by 15 size, 7 pixels down.
            iconRect.Width = e.Bounds.Height

            e.Graphics.DrawIcon(GetIcon(sText), New Rectangle(e.Bounds.Left, e.Bounds.Top + 7, 15, 15))

            ' Text starts 18 pixels in, which clears the 15 pixel icon with a 3 pixel gap, and 5
            ' pixels down. Its width shrinks by the row height, so a row 200 wide and 30 high
            ' gives 170.
            Dim txtRect As New Rectangle(e.Bounds.X + 18, e.Bounds.Y + 5, e.Bounds.Width - (iconRect.Width), e.Bounds.Height)

            e.Graphics.DrawString(sText.ToString, e.Font, HiLiteBrush2, txtRect, StringFormat.GenericDefault)

            e.DrawFocusRectangle()
            ListBox1.ResumeLayout()

        End If
    End Sub

    Private Sub ListBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDown
        On Error Resume Next

        ' Makes a right click select the row under the pointer, as a left click would.
        If e.Button = Windows.Forms.MouseButtons.Right Then

            Dim NewSelection As ListBox = CType(sender, ListBox)
            Dim loc As New Point(e.X, e.Y)

            ' Get the index of the item the user is pointing to
            Dim index As Integer = NewSelection.IndexFromPoint(loc)

            ' Check if the index is valid (0 to Max)
            If (index >= 0) Then
                ' Select the item your mouse is pointing to
                ListBox1.SelectedItem = ListBox1.Items(index)
            End If
        End If
    End Sub

    Private Sub Panel8_Click(sender As Object, e As EventArgs) Handles Panel8.Click
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
        ShowWhiteApps()
    End Sub

    Private Sub Panel6_Click(sender As Object, e As EventArgs) Handles Panel6.Click
        SwitchPanels(AdvancedPanelMain)
        Panel23.Visible = False
        ShowWhitePaths()
    End Sub

    Private Sub Panel13_Click(sender As Object, e As EventArgs) Handles Panel13.Click
        SwitchPanels(ActionsPanelMain)
    End Sub

    ''' <summary>
    ''' PictureBox4.Tag "1" means the application list is shown, and any other value means the path
    ''' list. Answering No leaves everything unchanged. Answering Yes writes a warning log entry
    ''' first.
    ''' </summary>
    Private Sub ClearToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearToolStripMenuItem.Click
        If PictureBox4.Tag = "1" Then
            If System.Windows.Forms.MessageBox.Show(Me, "Are you sure want to remove all white listed applications?", "IxlaLia", System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
                Return
            Else
                CreateLog("App white list cleared", "The application white list has been cleared", EventLogEntryType.Warning, True, 1)
            End If
        Else
            If System.Windows.Forms.MessageBox.Show(Me, "Are you sure want to remove all white listed paths?", "IxlaLia", System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
                Return
            Else
                CreateLog("Path white list cleared", "The path white list has been cleared", EventLogEntryType.Warning, True, 1)
            End If
        End If

        ' The list is cleared before it is saved, so the saved exceptions are the empty list.
        ListBox1.Items.Clear()
        UpdatePlaceholder()
        SaveExceptions()
    End Sub

    Private Sub WipeAllFilesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WipeAllFilesToolStripMenuItem.Click
        ' While any quarantine operation is busy, the handler returns without asking.
        If IsAnyQuarantineBusy() Then Return
        If System.Windows.Forms.MessageBox.Show(Me, "Are you sure you want to permanently delete all quarantined items?", "IxlaLia", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Warning) = System.Windows.Forms.DialogResult.No Then Return
        WipeAllQuarantineAsync()
    End Sub


    Private Sub ToolStripMenuItem5_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem5.Click
        SwitchPanels(LogPanelMain)
        ' Errors are ignored only after the switch to the log panel, so the panel still opens if
        ' the row lookup fails.
        On Error Resume Next
        ' Column 1 of the row whose index is in ContextMenuStrip4.Tag becomes the log filter.
        RebuildEventsLog(DataGridView2.Item(1, ContextMenuStrip4.Tag).Value)
    End Sub

    Private Sub Button2_Click_1(sender As Object, e As EventArgs) Handles Button2.Click
        TextBox1.Text = ""
        RebuildEventsLog("")
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress

        ' Enter runs the same filter as Button1.
        If e.KeyChar = vbCr Then
            RebuildEventsLog(TextBox1.Text)
        End If
    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        RebuildEventsLog(TextBox1.Text)
    End Sub

    Private Function IsRightAllowed(ByVal access As Integer, _
                                    ByVal right As AccessMask) As Boolean
        ' True when any bit of right is set in access. For example, access 5 with right 4 gives 4,
        ' so True. With right 2 it gives 0, so False.
        Return (access And right) <> 0
    End Function


    Private Sub PictureBox9_Click(sender As Object, e As EventArgs) Handles PictureBox9.Click

        ' Opens the donation page with the shell's default handler.
        Process.Start("https://www.paypal.com/donate/?hosted_button_id=YOUR_BUTTON_ID")


    End Sub


    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose sits in Finally, so it runs even when disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
