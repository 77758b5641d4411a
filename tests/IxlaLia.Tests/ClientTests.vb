Public Class ClientTests
    <Fact>
    Public Sub SwitchPanelsShowsExactlyOneMainPanel()
        Using Window As New Global.IxlaLia.Form1
            Window.Show()
            Dim MainPanels As Panel() = {Window.StatusPanelMain, Window.GeneralSettingsPanelMain, Window.ActionsPanelMain, Window.AdvancedPanelMain, Window.SmartScanPanelMain, Window.LogPanelMain}
            For Each Shown As Panel In MainPanels
                Window.SwitchPanels(Shown)
                Assert.Equal({Shown}, MainPanels.Where(Function(P) P.Visible).ToArray())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ASecondStartsUpBringsTheWindowToNormal()
        Using Window As New Global.IxlaLia.Form1
            Window.Show()
            Window.WindowState = FormWindowState.Minimized
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").SetValue("MSG", "UP")
            Window.StatusCheck()
            Assert.Equal(FormWindowState.Normal, Window.WindowState)
            Assert.Equal("", Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\IxlaLia").GetValue("MSG", "x"))
        End Using
    End Sub
End Class
