Imports System.IO
Imports Xunit

''' <summary>
''' The main window as the program opens it: settings, status display and event log.
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' Runs the form's private MainTimer_Tick handler through reflection, with the timer as sender,
    ''' so a test gets one tick at once and in its own order instead of waiting on the timer's
    ''' interval. If the handler is renamed, GetMethod returns Nothing and the Invoke fails with a
    ''' NullReferenceException.
    ''' </summary>
    Private Sub Tick(ByVal Form As MainForm)
        GetType(MainForm).GetMethod("MainTimer_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, New Object() {Form.MainTimer, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub MainWindowOpensWithResourcesAndInterfaces()
        ' The interfaces are made before ShowForm, so that the LAN entry asserted below can be
        ' among the items that the interface boxes hold.
        MakeInterfaces()
        Dim Form As MainForm = ShowForm(NewFolder())
        Assert.True(Form.Visible)
        Assert.Equal(16, Form.Icon.Width)
        Assert.Contains("239.255.255.255", Form.Label2.Text)
        Assert.Equal("Select a network interface", Form.Interface1ComboBox.Items(0))
        Assert.Contains(Entry(LanName, LanIp), Form.Interface2ComboBox.Items.Cast(Of String))
        Assert.Equal("v1.0", Form.LabelVersion.Text)
        Form.Close()
    End Sub

    <Fact>
    Public Sub DeviceInterfacesListPromptThenIpAndMac()
        MakeInterfaces()
        Dim Interfaces(0) As String
        ' The array goes in with one slot and comes back holding the prompt and every device
        ' entry, so GetDeviceInterfaces must replace the caller's array rather than fill it.
        APIgmpProxyLib.GetDeviceInterfaces(Interfaces)
        Assert.Equal("Select a network interface", Interfaces(0))
        Assert.Contains(IpTvIp.PadRight(16) & PacketDotNet.Utils.HexPrinter.PrintMACAddress(Mac(IpTvName)).PadRight(17), Interfaces)
    End Sub

    <Fact>
    Public Sub IniFileKeepsItsRules()
        Dim IniFile As String = Path.Combine(NewFolder(), "Rules.ini")
        Dim Ini As New DORLAFENIniFile
        Ini.WriteString(IniFile, "[Main]", "Name", "First")
        ' Keys match without regard to case: "NAME" replaces the value of "Name" instead of adding
        ' a second key, so "name" reads back "Value".
        Ini.WriteString(IniFile, "[Main]", "NAME", "Value")
        ' A section given as "[Main]" is written into the file as "[-Main-]".
        Assert.Contains("[-Main-]", File.ReadAllText(IniFile))
        Assert.Equal("Value", Ini.GetString(IniFile, "[main]", "name", "Default"))
        Ini.WriteBoolean(IniFile, "Main", "Flag", True)
        ' A boolean True is stored as the digit 1.
        Assert.Contains("Flag=1", File.ReadAllText(IniFile))
        Assert.True(Ini.GetBoolean(IniFile, "Main", "Flag", False))
        Assert.Equal("Default", Ini.GetString(IniFile, "Main", "Missing", "Default"))
        ' A value with no leading number reads as 0, as Windows reads it; a missing key as the default.
        Assert.Equal(0, Ini.GetInteger(IniFile, "[Main]", "Name", 7))
        Assert.Equal(7, Ini.GetInteger(IniFile, "Main", "Missing", 7))
    End Sub

    <Fact>
    Public Sub SavedConfigIsLoadedByTheNextWindow()
        MakeInterfaces()
        Dim Folder As String = NewFolder()
        Dim LogFolder As String = NewFolder()
        Dim Form As MainForm = ShowForm(Folder)
        ChooseInterfaces(Form)
        Form.TextBoxSubscriptionTimeout.Text = "45"
        Form.TextBoxRouterRestartTimeout.Text = "600"
        Form.GroupAddressTextBox.Text = "239.0.0.0"
        Form.GroupMaskTextBox.Text = "0.255.255.255"
        Form.TextBoxLogFolder.Text = LogFolder
        Form.CheckBoxLog.Checked = True
        Form.CheckBoxFullUpdate.Checked = True
        ' The first save writes every field set above into the ini file in Folder, which the new
        ' window then reads.
        Form.Button1.PerformClick()
        ' An address that does not parse is not saved.
        Form.GroupAddressTextBox.Text = "no address"
        Form.Button1.PerformClick()
        Form.Close()

        Dim Loaded As MainForm = ShowForm(Folder)
        Assert.Equal(Entry(IpTvName, IpTvIp), Loaded.Interface1ComboBox.SelectedItem)
        Assert.Equal(Entry(LanName, LanIp), Loaded.Interface2ComboBox.SelectedItem)
        Assert.Equal("45", Loaded.TextBoxSubscriptionTimeout.Text)
        ' The saved timeout reaches the router's status when the window loads, not only the text
        ' box.
        Assert.Equal(45, Router(Loaded).RouterStatus.MembershipTimeout)
        Assert.Equal("600", Loaded.TextBoxRouterRestartTimeout.Text)
        Assert.Equal("239.0.0.0", Loaded.GroupAddressTextBox.Text)
        Assert.Equal("0.255.255.255", Loaded.GroupMaskTextBox.Text)
        Assert.Equal(LogFolder, Loaded.TextBoxLogFolder.Text)
        Assert.True(Loaded.CheckBoxLog.Checked)
        Assert.True(Loaded.CheckBoxFullUpdate.Checked)
        ' Autostart was never checked, so the loaded window shows the settings with the router
        ' still stopped.
        Assert.False(Router(Loaded).RouterControl.RouterIsRunning)
        Loaded.Close()
    End Sub

    <Fact>
    Public Sub OutOfRangeTimeoutsAreSavedAsDefaults()
        Dim Folder As String = NewFolder()
        Dim Form As MainForm = ShowForm(Folder)
        Form.TextBoxSubscriptionTimeout.Text = "30"
        Form.TextBoxRouterRestartTimeout.Text = "121"
        ' The clicker presses OK on any dialog the save raises for the bad values; PerformClick
        ' returns only once such a dialog is closed, so the timer must be running before the
        ' click.
        Dim Clicker As Timer = OkClicker(Form)
        Form.Button1.PerformClick()
        Clicker.Stop()
        Dim Saved As String = File.ReadAllText(Path.Combine(Folder, "APIgmpProxy.ini"))
        ' Out of range values are replaced on save: a subscription timeout of 30 is written as 120
        ' and a restart timeout of 121 as 1800.
        Assert.Contains("SubscriptionTimeout=120", Saved)
        Assert.Contains("RouterRestartTimeout=1800", Saved)
        Assert.Equal(120, Router(Form).RouterStatus.MembershipTimeout)
        ' A timeout that is no number gets the default too, and the rest is still saved.
        Form.TextBoxSubscriptionTimeout.Text = "abc"
        Form.TextBoxRouterRestartTimeout.Text = "600"
        Clicker = OkClicker(Form)
        Form.Button1.PerformClick()
        Clicker.Stop()
        Saved = File.ReadAllText(Path.Combine(Folder, "APIgmpProxy.ini"))
        ' "abc" is saved as 120 while the valid 600 beside it is kept as typed.
        Assert.Contains("SubscriptionTimeout=120", Saved)
        Assert.Contains("RouterRestartTimeout=600", Saved)
        Form.Close()
    End Sub

    <Fact>
    Public Sub SaveAndExitSavesAndEndsTheProgram()
        ' The program runs on its own, since End ends the process; xdotool clicks its button, whose
        ' left part lies at x 615 whether or not the window is scaled to its font.
        Dim Folder As String = NewFolder()
        ' The stored ConfigFolder setting points the separately started program at this test's
        ' folder, which is where its ini file is looked for afterwards.
        SaveSetting("APIgmpProxy", "APIgmpProxy", "ConfigFolder", Folder)
        Dim Program As Process = Process.Start("mono", GetType(MainForm).Assembly.Location)
        ' With --sync, xdotool waits until a window with exactly this title exists and prints its
        ' id, so the following ReadLine blocks until the program's window is up.
        Dim Search As New ProcessStartInfo("xdotool", "search --sync --name ""^APIgmpProxy - An IGMP proxy router$""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim Window As String = Process.Start(Search).StandardOutput.ReadLine()
        ' The pause gives the window time to finish its layout, so that the click lands on the
        ' button.
        Threading.Thread.Sleep(1000)
        Process.Start("xdotool", "mousemove --window " & Window & " 615 15 click 1").WaitForExit()
        ' The program must end by itself within 10 seconds of the click, and the ini file it
        ' leaves holds the default subscription timeout of 120.
        Assert.True(Program.WaitForExit(10000))
        Assert.Contains("SubscriptionTimeout=120", File.ReadAllText(Path.Combine(Folder, "APIgmpProxy.ini")))
    End Sub

    <Fact>
    Public Sub TimerTickShowsCountersAndSubscriptions()
        Dim Form As MainForm = ShowForm(NewFolder())
        Dim r As APIgmpProuterProcess = Router(Form)
        r.RouterStatus.PacketReceivedIpTv = 7
        ' 5242880 bytes is 5 × 1048576, which is shown as "5.00 MB".
        r.RouterStatus.ByteSentUdpLan0 = 5242880
        ' A table value is a three digit client count followed by the client addresses, and the
        ' display turns it into "group -> client" lines.
        r.RouterStatus.SubscribedMulticastGroups("239.1.1.1") = "001 203.0.113.2"
        ' Second 0 refreshes everything whatever the option, so the ticks keep clear of it.
        WaitUntil(Function() Now.Second > 0 And Now.Second < 58, 3000)
        r.RouterStatus.ClientSubscriptionsTime("239.1.1.1->203.0.113.2") = Now.Ticks.ToString
        ' A time value with " Expired" after the ticks is shown as "Last seen" and marked
        ' "(Expired)", while the other client gets a remaining time.
        r.RouterStatus.ClientSubscriptionsTime("239.1.1.9->203.0.113.3") = Now.Ticks.ToString & " Expired"
        Tick(Form)
        Assert.Equal("7", Form.LabelReceivedIpTv.Text)
        Assert.Equal("5.00 MB", Form.LabelUDPStreamKb.Text)
        Assert.Contains("239.1.1.1 -> 203.0.113.2", Form.TextBoxSubscriptions.Text)
        Assert.Contains("239.1.1.1->203.0.113.2 in 12", Form.TextBoxSubscriptions.Text)
        Assert.Contains("239.1.1.9->203.0.113.3 Last seen", Form.TextBoxSubscriptions.Text)
        Assert.Contains("(Expired)", Form.TextBoxSubscriptions.Text)
        ' Once per minute: the other ticks leave the counters as they are.
        Form.CheckBoxFullUpdate.Checked = True
        r.RouterStatus.PacketReceivedIpTv = 8
        Tick(Form)
        ' With full update checked and the tick outside second 0, the counter label keeps its old
        ' 7, although the status already holds 8.
        Assert.Equal("7", Form.LabelReceivedIpTv.Text)
        ' A cleared timeout box still lets the table be shown.
        Form.TextBoxSubscriptionTimeout.Text = ""
        Form.CheckBoxFullUpdate.Checked = False
        Tick(Form)
        ' An empty timeout box must not stop the tick; the counters are refreshed again once full
        ' update is off.
        Assert.Equal("8", Form.LabelReceivedIpTv.Text)
        Form.Close()
    End Sub

    <Fact>
    Public Sub LogLinesGoToTheDayFileOnlyWhileLogging()
        Dim Form As MainForm = ShowForm(NewFolder())
        Dim r As APIgmpProuterProcess = Router(Form)
        Dim LogFile As String = LogTo(Form)
        r.MyLogStringLN("Line while logging")
        ' The non-ASCII text and the CRLF after it check that a line reaches the file unchanged
        ' and ended by vbCrLf.
        r.MyLogStringLN("Größe")
        r.MyLogFlush()
        Form.CheckBoxLog.Checked = False
        r.MyLogStringLN("Line while not logging")
        ' A line logged after the box is cleared never reaches the day file, not even at the
        ' flush.
        r.MyLogFlush()
        Dim Text As String = File.ReadAllText(LogFile)
        ' Each line is written after a bracketed stamp, hence the "] " before the text.
        Assert.Contains("] Line while logging", Text)
        Assert.Contains("] Größe" & vbCrLf, Text)
        Assert.DoesNotContain("Line while not logging", Text)
        Form.Close()
    End Sub

    <Fact>
    Public Sub ViewLogOpensTheLogFolderWithTodaysFileSelected()
        ' A script named explorer.exe first on PATH records what View Log asks of it.
        Dim Bin As String = NewFolder()
        ' The script writes all its arguments to the file "asked" in Bin, so the test can read
        ' back the command line that View Log used.
        File.WriteAllText(Path.Combine(Bin, "explorer.exe"), "#!/bin/sh" & vbLf & "echo ""$@"" > " & Bin & "/asked" & vbLf)
        Process.Start("chmod", "+x " & Bin & "/explorer.exe").WaitForExit()
        ' Prepending Bin to PATH makes this script the explorer.exe found when View Log starts it.
        Environment.SetEnvironmentVariable("PATH", Bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim Form As MainForm = ShowForm(NewFolder())
        Dim LogFolder As String = NewFolder()
        Form.TextBoxLogFolder.Text = LogFolder
        Form.CheckBoxLog.Checked = True
        Router(Form).MyLogStringLN("Line to view")
        Form.ButtonViewLog.PerformClick()
        ' View Log starts the program without waiting for it, so the test polls for up to 5
        ' seconds until the file appears.
        Assert.True(WaitUntil(Function() File.Exists(Bin & "/asked"), 5000))
        ' The log folder is joined to the file name with a backslash, and the file is named after
        ' today's date, for example APIgmpProxy-2024-01-31.log.
        Assert.Equal("/select," & LogFolder & "\APIgmpProxy-" & Now.ToString("yyyy-MM-dd") & ".log", File.ReadAllText(Bin & "/asked").Trim)
        Form.Close()
    End Sub

    <Fact>
    Public Sub BrowseSetsTheChosenLogFolder()
        Dim Form As MainForm = ShowForm(NewFolder())
        Dim LogFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Logs")
        IO.Directory.CreateDirectory(Path.Combine(LogFolder, "Chosen"))
        ' The text box is set before Browse, so the dialog opens with Logs as the selected node,
        ' whose first child the clicker then picks.
        Form.TextBoxLogFolder.Text = LogFolder
        ' The dialog opens with the folder selected; the timer chooses its subfolder and clicks OK.
        Dim Clicker As Timer = OkClicker(Form)
        Form.Button3.PerformClick()
        Clicker.Stop()
        Assert.Equal(Path.Combine(LogFolder, "Chosen"), Form.TextBoxLogFolder.Text)
        Form.Close()
    End Sub

    ''' <summary>
    ''' A timer that clicks OK on the dialogs opened over the window, choosing first the first
    ''' subfolder in a folder tree.
    ''' </summary>
    Private Function OkClicker(ByVal Form As MainForm) As Timer
        ' A Windows Forms timer ticks on the UI thread, so it still fires while a modal dialog
        ' runs its own message loop over the window.
        Dim Clicker As New Timer With {.Interval = 500}
        AddHandler Clicker.Tick, Sub()
                                     ' The open forms are copied to an array first, because
                                     ' pressing OK closes a dialog and changes
                                     ' Application.OpenForms during the loop.
                                     For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                         If Dialog IsNot Form Then ClickOk(Dialog)
                                     Next
                                 End Sub
        Clicker.Start()
        Return Clicker
    End Function

    Private Sub ClickOk(ByVal Parent As Control)
        ' Controls are copied before walking them, since a click can change the collection; each
        ' child is then searched in turn, to any depth.
        For Each Child As Control In Parent.Controls.Cast(Of Control).ToArray()
            If TypeOf Child Is TreeView Then
                CType(Child, TreeView).SelectedNode.Expand()
                ' This needs a selected node that has children: without one, SelectedNode is
                ' Nothing, and with no children Nodes(0) throws.
                CType(Child, TreeView).SelectedNode = CType(Child, TreeView).SelectedNode.Nodes(0)
            End If
            ' Only a button whose text is exactly "OK" is clicked; Cancel or any other caption is
            ' left alone.
            If TypeOf Child Is Button AndAlso Child.Text = "OK" Then CType(Child, Button).PerformClick()
            ClickOk(Child)
        Next
    End Sub
End Class

