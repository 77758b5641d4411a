Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer4 As System.Windows.Forms.Timer
    Friend WithEvents PictureBox62 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox61 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox60 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox63 As System.Windows.Forms.PictureBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Panel27 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox64 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel25 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox53 As System.Windows.Forms.PictureBox
    Friend WithEvents Label52 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents PictureBox65 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel28 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox67 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel34 As System.Windows.Forms.Panel
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents PictureBox66 As System.Windows.Forms.PictureBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents PictureBox68 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel35 As System.Windows.Forms.Panel
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents ContextMenuStrip3 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ImageList4 As System.Windows.Forms.ImageList
    Friend WithEvents PictureBox78 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel36 As System.Windows.Forms.Panel
    Friend WithEvents Label64 As System.Windows.Forms.Label
    Friend WithEvents PictureBox91 As System.Windows.Forms.PictureBox
    Friend WithEvents LogPanelMain As System.Windows.Forms.Panel
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents ImageList5 As System.Windows.Forms.ImageList
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Panel13 As System.Windows.Forms.Panel
    Friend WithEvents Label10 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.PictureBox8 = New System.Windows.Forms.PictureBox()
        Me.StatusPanelMain = New System.Windows.Forms.Panel()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GeneralSettingsPanelMain = New System.Windows.Forms.Panel()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.PictureBox27 = New System.Windows.Forms.PictureBox()
        Me.ActionsPanelMain = New System.Windows.Forms.Panel()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.PictureBox30 = New System.Windows.Forms.PictureBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.PictureBox31 = New System.Windows.Forms.PictureBox()
        Me.Panel18 = New System.Windows.Forms.Panel()
        Me.PictureBox46 = New System.Windows.Forms.PictureBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.PictureBox47 = New System.Windows.Forms.PictureBox()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.PictureBox38 = New System.Windows.Forms.PictureBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.PictureBox39 = New System.Windows.Forms.PictureBox()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.PictureBox32 = New System.Windows.Forms.PictureBox()
        Me.PictureBox54 = New System.Windows.Forms.PictureBox()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel22 = New System.Windows.Forms.Panel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.PictureBox57 = New System.Windows.Forms.PictureBox()
        Me.ImageList3 = New System.Windows.Forms.ImageList(Me.components)
        Me.Label38 = New System.Windows.Forms.Label()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.Panel33 = New System.Windows.Forms.Panel()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.PictureBox77 = New System.Windows.Forms.PictureBox()
        Me.AdvancedPanelMain = New System.Windows.Forms.Panel()
        Me.Panel23 = New System.Windows.Forms.Panel()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.ContextMenuStrip4 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip5 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SmartScanPanelMain = New System.Windows.Forms.Panel()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ClearToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WipeAllFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Column1 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.Level = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.PictureBox9 = New System.Windows.Forms.PictureBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer4 = New System.Windows.Forms.Timer(Me.components)
        Me.PictureBox62 = New System.Windows.Forms.PictureBox()
        Me.PictureBox61 = New System.Windows.Forms.PictureBox()
        Me.PictureBox60 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox63 = New System.Windows.Forms.PictureBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Panel27 = New System.Windows.Forms.Panel()
        Me.PictureBox64 = New System.Windows.Forms.PictureBox()
        Me.Panel25 = New System.Windows.Forms.Panel()
        Me.PictureBox53 = New System.Windows.Forms.PictureBox()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.PictureBox65 = New System.Windows.Forms.PictureBox()
        Me.Panel28 = New System.Windows.Forms.Panel()
        Me.PictureBox67 = New System.Windows.Forms.PictureBox()
        Me.Panel34 = New System.Windows.Forms.Panel()
        Me.Label55 = New System.Windows.Forms.Label()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.PictureBox66 = New System.Windows.Forms.PictureBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.PictureBox68 = New System.Windows.Forms.PictureBox()
        Me.Panel35 = New System.Windows.Forms.Panel()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.ContextMenuStrip3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ImageList4 = New System.Windows.Forms.ImageList(Me.components)
        Me.PictureBox78 = New System.Windows.Forms.PictureBox()
        Me.Panel36 = New System.Windows.Forms.Panel()
        Me.Label64 = New System.Windows.Forms.Label()
        Me.PictureBox91 = New System.Windows.Forms.PictureBox()
        Me.LogPanelMain = New System.Windows.Forms.Panel()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.ImageList5 = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Text = "IxlaLia"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New ToolStripItem() {Me.OpenToolStripMenuItem, Me.ExitToolStripMenuItem})
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Text = "Open"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New Size(16, 16)
        Me.ImageList1.ColorDepth = ColorDepth.Depth32Bit
        For i As Integer = 1 To 5
            Me.ImageList1.Images.Add(New Bitmap(16, 16))
        Next
        '
        'ImageList2
        '
        Me.ImageList2.ImageSize = New Size(16, 16)
        Me.ImageList2.ColorDepth = ColorDepth.Depth32Bit
        For i As Integer = 1 To 3
            Me.ImageList2.Images.Add(New Bitmap(16, 16))
        Next
        '
        'ImageList3
        '
        Me.ImageList3.ImageSize = New Size(16, 16)
        Me.ImageList3.ColorDepth = ColorDepth.Depth32Bit
        For i As Integer = 1 To 3
            Me.ImageList3.Images.Add(New Bitmap(16, 16))
        Next
        '
        'Timer2
        '
        Me.Timer2.Interval = 3600000
        '
        'Timer3
        '
        Me.Timer3.Interval = 60000
        '
        'ContextMenuStrip4
        '
        Me.ContextMenuStrip4.Items.AddRange(New ToolStripItem() {Me.ToolStripMenuItem2, Me.ToolStripMenuItem3, Me.ToolStripSeparator1, Me.ToolStripMenuItem4, Me.WipeAllFilesToolStripMenuItem, Me.ToolStripSeparator3, Me.ToolStripMenuItem5})
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Text = "Restore"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Text = "Restore and add to white list"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Text = "Wipe"
        '
        'ContextMenuStrip5
        '
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Date"
        Me.DataGridViewTextBoxColumn2.ValueType = GetType(Date)
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "File"
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Method"
        '
        'ClearToolStripMenuItem
        '
        Me.ClearToolStripMenuItem.Text = "Clear all"
        '
        'WipeAllFilesToolStripMenuItem
        '
        Me.WipeAllFilesToolStripMenuItem.Text = "Wipe all files"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Text = "Show in event log"
        '
        'Column1
        '
        Me.Column1.HeaderText = ""
        Me.Column1.Width = 24
        '
        'Level
        '
        Me.Level.HeaderText = "Type"
        '
        'Column3
        '
        Me.Column3.HeaderText = "Date"
        Me.Column3.Width = 130
        '
        'Column2
        '
        Me.Column2.HeaderText = "Source"
        Me.Column2.Width = 150
        '
        'Column4
        '
        Me.Column4.HeaderText = "Message"
        Me.Column4.Width = 300
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New ToolStripItem() {Me.SelectAllToolStripMenuItem})
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Text = "Select all"
        '
        'Timer4
        '
        Me.Timer4.Interval = 1000
        '
        'ContextMenuStrip3
        '
        Me.ContextMenuStrip3.Items.AddRange(New ToolStripItem() {Me.ToolStripMenuItem1, Me.RemoveFolderToolStripMenuItem, Me.ToolStripSeparator2, Me.ClearToolStripMenuItem})
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Text = "Add new path"
        '
        'RemoveFolderToolStripMenuItem
        '
        Me.RemoveFolderToolStripMenuItem.Text = "Remove path"
        '
        'ImageList4
        '
        Me.ImageList4.ImageSize = New Size(16, 16)
        Me.ImageList4.ColorDepth = ColorDepth.Depth32Bit
        For i As Integer = 1 To 2
            Me.ImageList4.Images.Add(New Bitmap(16, 16))
        Next
        '
        'ImageList5
        '
        Me.ImageList5.ImageSize = New Size(16, 16)
        Me.ImageList5.ColorDepth = ColorDepth.Depth32Bit
        For i As Integer = 1 To 9
            Me.ImageList5.Images.Add(New Bitmap(16, 16))
        Next
        '
        'Timer1
        '
        Me.Timer1.Interval = 100
        '
        'Panel1
        '
        Me.Panel1.Dock = DockStyle.Top
        Me.Panel1.Height = 40
        Me.Panel1.BackColor = Color.FromArgb(32, 48, 64)
        Me.Panel1.Controls.AddRange(New Control() {Me.Label1, Me.PictureBox6, Me.PictureBox7, Me.PictureBox8})
        '
        'Panel2
        '
        Me.Panel2.Dock = DockStyle.Left
        Me.Panel2.Width = 170
        Me.Panel2.BackColor = Color.FromArgb(235, 240, 245)
        Me.Panel2.Controls.AddRange(New Control() {Me.PictureBox2, Me.Label5, Me.Label4, Me.Label2, Me.PictureBox3, Me.PictureBox5, Me.PictureBox32, Me.Label50, Me.PictureBox77, Me.Label64, Me.PictureBox91})
        '
        'Label1
        '
        Me.Label1.Location = New Point(12, 10)
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = Color.White
        Me.Label1.Text = "IxlaLia"
        '
        'PictureBox2
        '
        Me.PictureBox2.Location = New Point(12, 20)
        Me.PictureBox2.Size = New Size(20, 20)
        Me.PictureBox2.BackColor = Color.SteelBlue
        '
        'Panel3
        '
        Me.Panel3.Dock = DockStyle.Fill
        Me.Panel3.Controls.AddRange(New Control() {Me.StatusPanelMain, Me.GeneralSettingsPanelMain, Me.ActionsPanelMain, Me.AdvancedPanelMain, Me.SmartScanPanelMain, Me.LogPanelMain})
        '
        'Label5
        '
        Me.Label5.Location = New Point(40, 102)
        Me.Label5.AutoSize = True
        Me.Label5.Text = "Quarantine"
        '
        'Label4
        '
        Me.Label4.Location = New Point(40, 62)
        Me.Label4.AutoSize = True
        Me.Label4.Text = "Settings"
        '
        'Label2
        '
        Me.Label2.Location = New Point(40, 22)
        Me.Label2.AutoSize = True
        Me.Label2.Text = "Dashboard"
        '
        'PictureBox3
        '
        Me.PictureBox3.Location = New Point(12, 100)
        Me.PictureBox3.Size = New Size(20, 20)
        Me.PictureBox3.BackColor = Color.SteelBlue
        '
        'PictureBox5
        '
        Me.PictureBox5.Location = New Point(12, 240)
        Me.PictureBox5.Size = New Size(20, 20)
        '
        'PictureBox6
        '
        Me.PictureBox6.Location = New Point(840, 8)
        Me.PictureBox6.Size = New Size(24, 24)
        Me.PictureBox6.BackColor = Color.SlateGray
        '
        'PictureBox7
        '
        Me.PictureBox7.Location = New Point(870, 8)
        Me.PictureBox7.Size = New Size(24, 24)
        Me.PictureBox7.BackColor = Color.IndianRed
        '
        'PictureBox8
        '
        Me.PictureBox8.Location = New Point(100, 0)
        Me.PictureBox8.Size = New Size(720, 40)
        '
        'StatusPanelMain
        '
        Me.StatusPanelMain.Dock = DockStyle.Fill
        Me.StatusPanelMain.Controls.AddRange(New Control() {Me.PictureBox54, Me.Panel27, Me.Panel25, Me.Label55, Me.Label56, Me.PictureBox66, Me.Label35, Me.Panel6, Me.Panel8, Me.Panel13, Me.PictureBox62, Me.PictureBox61, Me.PictureBox60, Me.PictureBox63, Me.PictureBox9})
        '
        'GeneralSettingsPanelMain
        '
        Me.GeneralSettingsPanelMain.Dock = DockStyle.Fill
        Me.GeneralSettingsPanelMain.Visible = False
        Me.GeneralSettingsPanelMain.Controls.AddRange(New Control() {Me.Panel7, Me.Panel22})
        '
        'Panel7
        '
        Me.Panel7.Location = New Point(20, 70)
        Me.Panel7.Size = New Size(480, 40)
        Me.Panel7.Controls.AddRange(New Control() {Me.Label22, Me.PictureBox27})
        '
        'Label22
        '
        Me.Label22.Location = New Point(0, 10)
        Me.Label22.AutoSize = True
        Me.Label22.Text = "Proactive protection (block execution from AppData)"
        '
        'PictureBox27
        '
        Me.PictureBox27.Location = New Point(420, 5)
        Me.PictureBox27.Size = New Size(50, 26)
        Me.PictureBox27.BackColor = Color.LightGray
        '
        'ActionsPanelMain
        '
        Me.ActionsPanelMain.Dock = DockStyle.Fill
        Me.ActionsPanelMain.Visible = False
        Me.ActionsPanelMain.Controls.AddRange(New Control() {Me.DataGridView2, Me.Label15})
        '
        'Panel11
        '
        Me.Panel11.Location = New Point(10, 10)
        Me.Panel11.Size = New Size(180, 18)
        '
        'PictureBox30
        '
        Me.PictureBox30.Location = New Point(10, 30)
        Me.PictureBox30.Size = New Size(180, 18)
        '
        'Label24
        '
        Me.Label24.Location = New Point(10, 50)
        Me.Label24.Size = New Size(180, 18)
        Me.Label24.Text = "Label24"
        '
        'PictureBox31
        '
        Me.PictureBox31.Location = New Point(10, 70)
        Me.PictureBox31.Size = New Size(180, 18)
        '
        'Panel18
        '
        Me.Panel18.Location = New Point(10, 90)
        Me.Panel18.Size = New Size(180, 18)
        '
        'PictureBox46
        '
        Me.PictureBox46.Location = New Point(10, 110)
        Me.PictureBox46.Size = New Size(180, 18)
        '
        'Label33
        '
        Me.Label33.Location = New Point(10, 130)
        Me.Label33.Size = New Size(180, 18)
        Me.Label33.Text = "Label33"
        '
        'PictureBox47
        '
        Me.PictureBox47.Location = New Point(10, 150)
        Me.PictureBox47.Size = New Size(180, 18)
        '
        'Panel10
        '
        Me.Panel10.Location = New Point(10, 170)
        Me.Panel10.Size = New Size(180, 18)
        '
        'PictureBox38
        '
        Me.PictureBox38.Location = New Point(10, 190)
        Me.PictureBox38.Size = New Size(180, 18)
        '
        'Label29
        '
        Me.Label29.Location = New Point(10, 210)
        Me.Label29.Size = New Size(180, 18)
        Me.Label29.Text = "Label29"
        '
        'PictureBox39
        '
        Me.PictureBox39.Location = New Point(10, 230)
        Me.PictureBox39.Size = New Size(180, 18)
        '
        'Panel12
        '
        Me.Panel12.Location = New Point(10, 250)
        Me.Panel12.Size = New Size(180, 18)
        '
        'PictureBox32
        '
        Me.PictureBox32.Location = New Point(12, 60)
        Me.PictureBox32.Size = New Size(20, 20)
        Me.PictureBox32.BackColor = Color.SteelBlue
        '
        'PictureBox54
        '
        Me.PictureBox54.Location = New Point(20, 20)
        Me.PictureBox54.Size = New Size(64, 64)
        Me.PictureBox54.BackColor = Color.LightGreen
        '
        'Panel22
        '
        Me.Panel22.Location = New Point(20, 20)
        Me.Panel22.Size = New Size(480, 40)
        Me.Panel22.Controls.AddRange(New Control() {Me.Label6, Me.PictureBox57})
        '
        'Label6
        '
        Me.Label6.Location = New Point(0, 10)
        Me.Label6.AutoSize = True
        Me.Label6.Text = "Heuristics (trap folders, multirename, ransom notes)"
        '
        'PictureBox57
        '
        Me.PictureBox57.Location = New Point(420, 5)
        Me.PictureBox57.Size = New Size(50, 26)
        Me.PictureBox57.BackColor = Color.LightGray
        '
        'Label38
        '
        Me.Label38.Location = New Point(10, 270)
        Me.Label38.Size = New Size(180, 18)
        Me.Label38.Text = "Label38"
        '
        'Panel33
        '
        Me.Panel33.Location = New Point(10, 290)
        Me.Panel33.Size = New Size(180, 18)
        '
        'Label50
        '
        Me.Label50.Location = New Point(40, 142)
        Me.Label50.AutoSize = True
        Me.Label50.Text = "White lists"
        '
        'PictureBox77
        '
        Me.PictureBox77.Location = New Point(12, 140)
        Me.PictureBox77.Size = New Size(20, 20)
        Me.PictureBox77.BackColor = Color.SteelBlue
        '
        'AdvancedPanelMain
        '
        Me.AdvancedPanelMain.Dock = DockStyle.Fill
        Me.AdvancedPanelMain.Visible = False
        Me.AdvancedPanelMain.Controls.AddRange(New Control() {Me.Panel23, Me.Panel35, Me.Panel4})
        '
        'Panel23
        '
        Me.Panel23.Location = New Point(20, 45)
        Me.Panel23.Size = New Size(480, 200)
        Me.Panel23.Visible = False
        Me.Panel23.Controls.AddRange(New Control() {Me.ListBox1})
        '
        'Label26
        '
        Me.Label26.Location = New Point(8, 32)
        Me.Label26.AutoSize = True
        Me.Label26.Font = New Font("Microsoft Sans Serif", 14.0!)
        Me.Label26.Text = "0"
        '
        'Label23
        '
        Me.Label23.Location = New Point(8, 32)
        Me.Label23.AutoSize = True
        Me.Label23.Font = New Font("Microsoft Sans Serif", 14.0!)
        Me.Label23.Text = "0"
        '
        'Label12
        '
        Me.Label12.Location = New Point(8, 32)
        Me.Label12.AutoSize = True
        Me.Label12.Font = New Font("Microsoft Sans Serif", 14.0!)
        Me.Label12.Text = "0"
        '
        'Label14
        '
        Me.Label14.Location = New Point(10, 310)
        Me.Label14.Size = New Size(180, 18)
        Me.Label14.Text = "Label14"
        '
        'Label16
        '
        Me.Label16.Location = New Point(10, 330)
        Me.Label16.Size = New Size(180, 18)
        Me.Label16.Text = "Label16"
        '
        'Label18
        '
        Me.Label18.Location = New Point(10, 350)
        Me.Label18.Size = New Size(180, 18)
        Me.Label18.Text = "Label18"
        '
        'Label17
        '
        Me.Label17.Location = New Point(10, 370)
        Me.Label17.Size = New Size(180, 18)
        Me.Label17.Text = "Label17"
        '
        'DataGridView2
        '
        Me.DataGridView2.Dock = DockStyle.Fill
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.ReadOnly = True
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView2.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView2.ContextMenuStrip = Me.ContextMenuStrip4
        Me.DataGridView2.Columns.AddRange(New DataGridViewColumn() {Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn3})
        '
        'SmartScanPanelMain
        '
        Me.SmartScanPanelMain.Dock = DockStyle.Fill
        Me.SmartScanPanelMain.Visible = False
        Me.SmartScanPanelMain.Controls.AddRange(New Control() {Me.Panel11, Me.PictureBox30, Me.Label24, Me.PictureBox31, Me.Panel18, Me.PictureBox46, Me.Label33, Me.PictureBox47, Me.Panel10, Me.PictureBox38, Me.Label29, Me.PictureBox39, Me.Panel12, Me.Label38, Me.Panel33, Me.Label14, Me.Label16, Me.Label18, Me.Label17, Me.Panel5, Me.Label11, Me.PictureBox1, Me.Label8, Me.PictureBox65, Me.Panel28, Me.PictureBox67, Me.Panel34, Me.Label25, Me.PictureBox68, Me.Panel36})
        '
        'Label15
        '
        Me.Label15.Location = New Point(20, 20)
        Me.Label15.AutoSize = True
        Me.Label15.Text = "There are no files in quarantine"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New Point(70, 8)
        Me.TextBox1.Size = New Size(250, 22)
        '
        'Label19
        '
        Me.Label19.Location = New Point(10, 12)
        Me.Label19.AutoSize = True
        Me.Label19.Text = "Search:"
        '
        'Button2
        '
        Me.Button2.Location = New Point(410, 7)
        Me.Button2.Size = New Size(75, 24)
        Me.Button2.Text = "Clear"
        '
        'Button1
        '
        Me.Button1.Location = New Point(330, 7)
        Me.Button1.Size = New Size(75, 24)
        Me.Button1.Text = "Search"
        '
        'Panel5
        '
        Me.Panel5.Location = New Point(10, 390)
        Me.Panel5.Size = New Size(180, 18)
        '
        'PictureBox9
        '
        Me.PictureBox9.Location = New Point(420, 270)
        Me.PictureBox9.Size = New Size(90, 24)
        Me.PictureBox9.BackColor = Color.SteelBlue
        Me.ToolTip1.SetToolTip(Me.PictureBox9, "Donate")
        '
        'Label11
        '
        Me.Label11.Location = New Point(210, 30)
        Me.Label11.Size = New Size(180, 18)
        Me.Label11.Text = "Label11"
        '
        'PictureBox62
        '
        Me.PictureBox62.Location = New Point(20, 270)
        Me.PictureBox62.Size = New Size(90, 24)
        Me.PictureBox62.BackColor = Color.SteelBlue
        Me.ToolTip1.SetToolTip(Me.PictureBox62, "Product site")
        '
        'PictureBox61
        '
        Me.PictureBox61.Location = New Point(120, 270)
        Me.PictureBox61.Size = New Size(90, 24)
        Me.PictureBox61.BackColor = Color.SteelBlue
        Me.ToolTip1.SetToolTip(Me.PictureBox61, "Video channel")
        '
        'PictureBox60
        '
        Me.PictureBox60.Location = New Point(220, 270)
        Me.PictureBox60.Size = New Size(90, 24)
        Me.PictureBox60.BackColor = Color.SteelBlue
        Me.ToolTip1.SetToolTip(Me.PictureBox60, "Social page")
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New Point(210, 110)
        Me.PictureBox1.Size = New Size(180, 18)
        '
        'PictureBox63
        '
        Me.PictureBox63.Location = New Point(320, 270)
        Me.PictureBox63.Size = New Size(90, 24)
        Me.PictureBox63.BackColor = Color.SteelBlue
        Me.ToolTip1.SetToolTip(Me.PictureBox63, "Send feedback mail")
        '
        'Label8
        '
        Me.Label8.Location = New Point(210, 150)
        Me.Label8.Size = New Size(180, 18)
        Me.Label8.Text = "Label8"
        '
        'Panel27
        '
        Me.Panel27.Location = New Point(260, 130)
        Me.Panel27.Size = New Size(220, 30)
        Me.Panel27.Controls.AddRange(New Control() {Me.PictureBox64, Me.Label52})
        '
        'PictureBox64
        '
        Me.PictureBox64.Location = New Point(0, 5)
        Me.PictureBox64.Size = New Size(20, 20)
        '
        'Panel25
        '
        Me.Panel25.Location = New Point(20, 130)
        Me.Panel25.Size = New Size(220, 30)
        Me.Panel25.Controls.AddRange(New Control() {Me.PictureBox53, Me.Label44})
        '
        'PictureBox53
        '
        Me.PictureBox53.Location = New Point(0, 5)
        Me.PictureBox53.Size = New Size(20, 20)
        '
        'Label52
        '
        Me.Label52.Location = New Point(26, 7)
        Me.Label52.AutoSize = True
        Me.Label52.Text = "Contact support"
        '
        'Label44
        '
        Me.Label44.Location = New Point(26, 7)
        Me.Label44.AutoSize = True
        Me.Label44.Text = "Check for updates"
        '
        'PictureBox65
        '
        Me.PictureBox65.Location = New Point(210, 170)
        Me.PictureBox65.Size = New Size(180, 18)
        '
        'Panel28
        '
        Me.Panel28.Location = New Point(210, 190)
        Me.Panel28.Size = New Size(180, 18)
        '
        'PictureBox67
        '
        Me.PictureBox67.Location = New Point(210, 210)
        Me.PictureBox67.Size = New Size(180, 18)
        '
        'Panel34
        '
        Me.Panel34.Location = New Point(210, 230)
        Me.Panel34.Size = New Size(180, 18)
        '
        'Label55
        '
        Me.Label55.Location = New Point(100, 24)
        Me.Label55.AutoSize = True
        Me.Label55.Font = New Font("Microsoft Sans Serif", 14.0!)
        Me.Label55.Text = "You are at risk"
        '
        'Label56
        '
        Me.Label56.Location = New Point(100, 60)
        Me.Label56.AutoSize = True
        Me.Label56.Text = "Working"
        '
        'PictureBox66
        '
        Me.PictureBox66.Location = New Point(400, 30)
        Me.PictureBox66.Size = New Size(90, 30)
        Me.PictureBox66.BackColor = Color.LightGray
        Me.PictureBox66.Tag = "Working"
        '
        'Label25
        '
        Me.Label25.Location = New Point(210, 250)
        Me.Label25.Size = New Size(180, 18)
        Me.Label25.Text = "Label25"
        '
        'Label35
        '
        Me.Label35.Location = New Point(20, 100)
        Me.Label35.AutoSize = True
        Me.Label35.Text = "Definitions version: Unknown"
        '
        'PictureBox68
        '
        Me.PictureBox68.Location = New Point(210, 270)
        Me.PictureBox68.Size = New Size(180, 18)
        '
        'Panel35
        '
        Me.Panel35.Location = New Point(20, 15)
        Me.Panel35.Size = New Size(480, 30)
        Me.Panel35.Controls.AddRange(New Control() {Me.Label43, Me.PictureBox78})
        '
        'Label43
        '
        Me.Label43.Location = New Point(26, 7)
        Me.Label43.AutoSize = True
        Me.Label43.Text = "White listed paths"
        '
        'ListBox1
        '
        Me.ListBox1.Dock = DockStyle.Fill
        Me.ListBox1.DrawMode = DrawMode.OwnerDrawFixed
        Me.ListBox1.ItemHeight = 28
        Me.ListBox1.ContextMenuStrip = Me.ContextMenuStrip3
        '
        'PictureBox78
        '
        Me.PictureBox78.Location = New Point(0, 5)
        Me.PictureBox78.Size = New Size(20, 20)
        Me.PictureBox78.Tag = "0"
        '
        'Panel36
        '
        Me.Panel36.Location = New Point(210, 290)
        Me.Panel36.Size = New Size(180, 18)
        '
        'Label64
        '
        Me.Label64.Location = New Point(40, 182)
        Me.Label64.AutoSize = True
        Me.Label64.Text = "Event log"
        '
        'PictureBox91
        '
        Me.PictureBox91.Location = New Point(12, 180)
        Me.PictureBox91.Size = New Size(20, 20)
        Me.PictureBox91.BackColor = Color.SteelBlue
        '
        'LogPanelMain
        '
        Me.LogPanelMain.Dock = DockStyle.Fill
        Me.LogPanelMain.Visible = False
        Me.LogPanelMain.Controls.AddRange(New Control() {Me.TextBox1, Me.Label19, Me.Button2, Me.Button1, Me.DataGridView1, Me.TextBox8})
        '
        'DataGridView1
        '
        Me.DataGridView1.Location = New Point(10, 40)
        Me.DataGridView1.Size = New Size(530, 250)
        Me.DataGridView1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.ContextMenuStrip = Me.ContextMenuStrip5
        Me.DataGridView1.Columns.AddRange(New DataGridViewColumn() {Me.Column1, Me.Level, Me.Column3, Me.Column2, Me.Column4})
        '
        'TextBox8
        '
        Me.TextBox8.Location = New Point(10, 300)
        Me.TextBox8.Size = New Size(530, 110)
        Me.TextBox8.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.TextBox8.Multiline = True
        Me.TextBox8.ReadOnly = True
        Me.TextBox8.ScrollBars = ScrollBars.Vertical
        Me.TextBox8.ContextMenuStrip = Me.ContextMenuStrip2
        '
        'Panel4
        '
        Me.Panel4.Location = New Point(20, 94)
        Me.Panel4.Size = New Size(480, 30)
        Me.Panel4.Controls.AddRange(New Control() {Me.PictureBox4, Me.Label3})
        '
        'PictureBox4
        '
        Me.PictureBox4.Location = New Point(0, 5)
        Me.PictureBox4.Size = New Size(20, 20)
        Me.PictureBox4.Tag = "0"
        '
        'Label3
        '
        Me.Label3.Location = New Point(26, 7)
        Me.Label3.AutoSize = True
        Me.Label3.Text = "White listed applications"
        '
        'Panel6
        '
        Me.Panel6.Location = New Point(20, 180)
        Me.Panel6.Size = New Size(150, 70)
        Me.Panel6.BorderStyle = BorderStyle.FixedSingle
        Me.Panel6.Controls.AddRange(New Control() {Me.Label26, Me.Label7})
        '
        'Label7
        '
        Me.Label7.Location = New Point(8, 8)
        Me.Label7.AutoSize = True
        Me.Label7.Text = "White listed paths"
        '
        'Panel8
        '
        Me.Panel8.Location = New Point(180, 180)
        Me.Panel8.Size = New Size(150, 70)
        Me.Panel8.BorderStyle = BorderStyle.FixedSingle
        Me.Panel8.Controls.AddRange(New Control() {Me.Label23, Me.Label9})
        '
        'Label9
        '
        Me.Label9.Location = New Point(8, 8)
        Me.Label9.AutoSize = True
        Me.Label9.Text = "White listed apps"
        '
        'Panel13
        '
        Me.Panel13.Location = New Point(340, 180)
        Me.Panel13.Size = New Size(150, 70)
        Me.Panel13.BorderStyle = BorderStyle.FixedSingle
        Me.Panel13.Controls.AddRange(New Control() {Me.Label12, Me.Label10})
        '
        'Label10
        '
        Me.Label10.Location = New Point(8, 8)
        Me.Label10.AutoSize = True
        Me.Label10.Text = "Quarantined files"
        '
        'Form1
        '
        Me.ClientSize = New Size(900, 520)
        Me.Text = "IxlaLia"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Controls.AddRange(New Control() {Me.Panel3, Me.Panel2, Me.Panel1})
        Me.ResumeLayout(False)
    End Sub
End Class
