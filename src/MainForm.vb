' Windows Forms front end that loads and saves settings, starts and stops a router object on a
' worker thread, and shows that router's counters and subscriptions. The settings live in an INI
' file, and the file's folder is kept in the per-user registry store through GetSetting and
' SaveSetting. When LoadSettings fills the combo boxes and text boxes, their change handlers copy
' the interfaces and the group address and mask into the router's RouterStatus, so those values
' are in place before an autostart. The UI thread and the router thread share MyIgmpRouterProcess.
' The timer reads its counters and takes CriticalBlockEnter/CriticalBlockExit around the
' subscription dictionaries.
Imports System.Threading
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports System
Imports System.Text
Imports System.ComponentModel
Imports System.Data


Public Class MainForm

    ''' <summary>
    ''' INI reader and writer used with the path in InifileLocation for every setting read or
    ''' written here.
    ''' </summary>
    Private IniFile As New DORLAFENIniFile
    ''' <summary>
    ''' Full INI path, built as the config folder plus APIgmpProxy.ini, with a backslash added only
    ''' when the folder lacks one. It stays empty until LoadSettings or SaveSettings builds it, so
    ''' CheckReadWriteRightsToConfigurationDirectory must run after that step.
    ''' </summary>
    Private InifileLocation As String

    ''' <summary>
    ''' Router state and control shared by the UI thread and the router thread; settings, counters
    ''' and log options all pass through its RouterStatus and RouterControl members.
    ''' </summary>
    Private MyIgmpRouterProcess As New APIgmpProuterProcess
    ''' <summary>
    ''' A new thread is created on each start, and ThisFormStopRouter joins or aborts the thread
    ''' from the latest start.
    ''' </summary>
    Private MyIgmpRouterProcessThread As System.Threading.Thread

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LabelVersion.Text = "v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.MinorRevision.ToString

        ' LoadSettings may already start the router here, before the timer begins updating the
        ' labels.
        LoadSettings()

        MainTimer.Enabled = True

        ' Minimizes only when autostart is on as well. The autostart box is read from the INI file
        ' only when both interfaces were selected, so otherwise it keeps its designer value.
        If CheckBoxAutoMinimizeWindow.Checked = True And AutoStartRouterCheckBox.Checked = True Then
            Me.WindowState = FormWindowState.Minimized
        End If
    End Sub

    Private Sub SaveAndExitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAndExitButton.Click
        ' Stops the router before saving so the wait loop and thread join finish first; End then
        ' ends the process without further form events.
        ThisFormStopRouter()
        SaveSettings()
        LabelRouterStatus.Refresh()
        ' The short pause lets the refreshed status label stay visible before the process ends.
        System.Threading.Thread.Sleep(200)
        End
    End Sub

    Public Sub LoadSettings()
        Dim index As Integer
        Dim DeviceList(0) As String
        Dim Interface1 As String
        Dim Interface2 As String
        Dim Timeout As Integer

        ' Fills DeviceList with the names of the available interfaces; these names are both the
        ' combo items and the values saved under Interface1/Interface2.
        APIgmpProxyLib.GetDeviceInterfaces(DeviceList)

        'Carica le opzioni di configurazione
        TextBoxConfigFolder.Text = GetSetting("APIgmpProxy", "APIgmpProxy", "ConfigFolder", System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\APIgmpProxy")
        ' A folder that cannot be created ends the program, because the INI file must live in this
        ' folder.
        If Not System.IO.Directory.Exists(TextBoxConfigFolder.Text) Then
            Try
                System.IO.Directory.CreateDirectory(TextBoxConfigFolder.Text)
            Catch ex As System.Exception
                MsgBox("The program need read/write permissions to save the configuration in the folder:" _
                    & vbCrLf & vbCrLf & TextBoxConfigFolder.Text & vbCrLf & vbCrLf & "The program will now exit", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                End
            End Try
        End If

        If TextBoxConfigFolder.Text.EndsWith("\") = True Then
            InifileLocation = TextBoxConfigFolder.Text + "APIgmpProxy.ini"
        Else
            InifileLocation = TextBoxConfigFolder.Text + "\" + "APIgmpProxy.ini"
        End If

        'Controlla i permessi di scrittura nella directory dei files di configurazione
        CheckReadWriteRightsToConfigurationDirectory()

        ' "N/A" is the fallback when no interface was saved; a name that matches no device leaves
        ' the selection at index 0.
        Interface1 = IniFile.GetString(InifileLocation, "APIgmpProxy", "Interface1", "N/A")
        Interface2 = IniFile.GetString(InifileLocation, "APIgmpProxy", "Interface2", "N/A")

        'Popola le ComboBox con le interfacce disponibili
        For index = 0 To DeviceList.Length - 1
            Interface1ComboBox.Items.Add(DeviceList(index))
            Interface2ComboBox.Items.Add(DeviceList(index))
            ' Index 0 is preselected, and a later exact name match overrides it. Each
            ' SelectedIndex change raises the combo handlers, which copy the name into
            ' RouterStatus.
            If index = 0 Then
                Interface1ComboBox.SelectedIndex = index
                Interface2ComboBox.SelectedIndex = index

            End If
            If Interface1 = DeviceList(index) Then Interface1ComboBox.SelectedIndex = index
            If Interface2 = DeviceList(index) Then Interface2ComboBox.SelectedIndex = index
        Next

        ' Setting Text raises GroupAddressTextBox_TextChanged, and the mask line below raises
        ' GroupMaskTextBox_TextChanged. The combined GroupAddressMask is computed by whichever
        ' handler finds the other address already set.
        GroupAddressTextBox.Text = IniFile.GetString(InifileLocation, "APIgmpProxy", "GroupAddressBase", "224.0.0.0")
        GroupMaskTextBox.Text = IniFile.GetString(InifileLocation, "APIgmpProxy", "GroupAddressMask", "15.255.255.255")

        'Legge il valore Timeout e carica l'eventuale valore salvato nel file di configurazione 
        'purchè sia valido (30sec. < Timeout < 60000sec)
        TextBoxSubscriptionTimeout.Text = IniFile.GetString(InifileLocation, "APIgmpProxy", "SubscriptionTimeout", "120")
        ' The text box keeps the INI value even when it is out of range. The router takes it only
        ' when it is strictly between 30 and 60000, so 30 is rejected and 31 is accepted;
        ' otherwise RouterStatus keeps its own value.
        Timeout = CType(TextBoxSubscriptionTimeout.Text, Integer)
        If (Timeout > 30 And Timeout < 60000) Then MyIgmpRouterProcess.RouterStatus.MembershipTimeout = Timeout
        CheckBoxFullUpdate.Checked = IniFile.GetBoolean(InifileLocation, "APIgmpProxy", "LittleStatistics", False)

        TextBoxLogFolder.Text = IniFile.GetString(InifileLocation, "APIgmpProxy", "LogFolder", System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\APIgmpProxy")
        CheckBoxLog.Checked = IniFile.GetBoolean(InifileLocation, "APIgmpProxy", "Log", False)

        'Legge il valore RouterRestartTimeout e carica l'eventuale valore salvato nel file di configurazione 
        'purchè sia valido (121sec. < Timeout < 100000sec)
        TextBoxRouterRestartTimeout.Text = IniFile.GetString(InifileLocation, "APIgmpProxy", "RouterRestartTimeout", "1800")
        Timeout = CType(TextBoxRouterRestartTimeout.Text, Integer)
        ' Strict bounds again: 121 is rejected and 122 is accepted.
        If (Timeout > 121 And Timeout < 100000) Then MyIgmpRouterProcess.RouterStatus.RouterRestartTimeout = Timeout

        'Impostazioni finestra del router
        CheckBoxAutoMinimizeWindow.Checked = IniFile.GetBoolean(InifileLocation, "APIgmpProxy", "IgmpRouterAutoMinimizeWindow", False)

        'Se entrambe le interfacce sono configurate starta il router
        If Interface1ComboBox.SelectedIndex > 0 And Interface2ComboBox.SelectedIndex > 0 Then
            AutoStartRouterCheckBox.Checked = IniFile.GetBoolean(InifileLocation, "APIgmpProxy", "IgmpRouterAutostart", False)
            If AutoStartRouterCheckBox.Checked = True Then ThisFormStartRouter()
        End If

    End Sub

    Public Sub SaveSettings()
        Dim Timeout As Integer
        Dim AddressOraMask As IPAddress

        'Salva l'impostazione del registro che indica dove si trovano i files di configurazione
        SaveSetting("APIgmpProxy", "APIgmpProxy", "ConfigFolder", TextBoxConfigFolder.Text)

        If Not System.IO.Directory.Exists(TextBoxConfigFolder.Text) Then
            Try
                System.IO.Directory.CreateDirectory(TextBoxConfigFolder.Text)
            Catch ex As System.Exception
                MsgBox("The program need read/write permissions to save the configuration in the folder:" _
                    & vbCrLf & vbCrLf & TextBoxConfigFolder.Text & vbCrLf & vbCrLf & "The program will now exit", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                End
            End Try
        End If
        If TextBoxConfigFolder.Text.EndsWith("\") = True Then
            InifileLocation = TextBoxConfigFolder.Text + "APIgmpProxy.ini"
        Else
            InifileLocation = TextBoxConfigFolder.Text + "\" + "APIgmpProxy.ini"
        End If

        'Se le directories dei files ini non esiste crearla, se non si hanno privilegi
        'sufficienti a crearla terminare l'applicazione
        CheckReadWriteRightsToConfigurationDirectory()

        'Imposta le interfaccie
        IniFile.WriteString(InifileLocation, "APIgmpProxy", "Interface1", CType(Interface1ComboBox.SelectedItem, String))
        IniFile.WriteString(InifileLocation, "APIgmpProxy", "Interface2", CType(Interface2ComboBox.SelectedItem, String))
        IniFile.WriteBoolean(InifileLocation, "APIgmpProxy", "IgmpRouterAutostart", AutoStartRouterCheckBox.Checked)
        IniFile.WriteBoolean(InifileLocation, "APIgmpProxy", "IgmpRouterAutoMinimizeWindow", CheckBoxAutoMinimizeWindow.Checked)

        'Salva l'opzione di aggiornamento automatico delle statistiche
        IniFile.WriteBoolean(InifileLocation, "APIgmpProxy", "LittleStatistics", CheckBoxFullUpdate.Checked)

        'Salva l'opzione LOG
        IniFile.WriteBoolean(InifileLocation, "APIgmpProxy", "log", CheckBoxLog.Checked)

        'Imposta il timeout della sottoscrizione dopo essersi assicurati che sia tra 30 e 60000
        ' Text that is not a whole number leaves Timeout at 0, so it gets the default below.
        Integer.TryParse(TextBoxSubscriptionTimeout.Text, Timeout)
        ' Out-of-range or non-numeric input is replaced by 120 in both the INI file and
        ' RouterStatus, so the two never disagree after a save.
        If (Timeout > 30 And Timeout < 60000) Then
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "SubscriptionTimeout", TextBoxSubscriptionTimeout.Text)
            MyIgmpRouterProcess.RouterStatus.MembershipTimeout = Timeout
        Else
            MsgBox("The SubscriptionTimeout must be between 30 and 60000. A default value of 120 has been set.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "SubscriptionTimeout", "120")
            MyIgmpRouterProcess.RouterStatus.MembershipTimeout = 120
        End If

        ' The log folder is passed to the router and saved only when it exists or could be
        ' created; on failure the previous LogFolderName and INI value stay.
        If Not System.IO.Directory.Exists(TextBoxLogFolder.Text) Then
            Try
                System.IO.Directory.CreateDirectory(TextBoxLogFolder.Text)
                MyIgmpRouterProcess.RouterControl.LogFolderName = TextBoxLogFolder.Text
                IniFile.WriteString(InifileLocation, "APIgmpProxy", "LogFolder", TextBoxLogFolder.Text)
            Catch ex As System.Exception
                MsgBox("The program need read/write permissions to save the log in the folder:" _
                    & vbCrLf & vbCrLf & TextBoxLogFolder.Text & vbCrLf & vbCrLf & "The program may crash ...", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End Try
        Else
            MyIgmpRouterProcess.RouterControl.LogFolderName = TextBoxLogFolder.Text
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "LogFolder", TextBoxLogFolder.Text)
        End If

        'Imposta il timeout di riavvio del router dopo essersi assicurati che sia tra 121 e 100000
        Integer.TryParse(TextBoxRouterRestartTimeout.Text, Timeout)
        If (Timeout > 121 And Timeout < 100000) Then
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "RouterRestartTimeout", TextBoxRouterRestartTimeout.Text)
            MyIgmpRouterProcess.RouterStatus.RouterRestartTimeout = Timeout
        Else
            MsgBox("The Router Restart Timeout must be between 300 and 100000 sec. A default value of 1800 has been set.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "RouterRestartTimeout", "1800")
            MyIgmpRouterProcess.RouterStatus.RouterRestartTimeout = 1800
        End If

        IniFile.WriteString(InifileLocation, "APIgmpProxy", "ConfigFolder(unused)", TextBoxConfigFolder.Text)

        ' Only a placeholder, because TryParse overwrites AddressOraMask; the parsed values
        ' themselves are unused here.
        AddressOraMask = IPAddress.Any

        'Imposta il GroupAddress
        If System.Net.IPAddress.TryParse(GroupAddressTextBox.Text, AddressOraMask) = True Then
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "GroupAddressBase", GroupAddressTextBox.Text)
        End If

        'Imposta il GroupMask
        If System.Net.IPAddress.TryParse(GroupMaskTextBox.Text, AddressOraMask) = True Then
            IniFile.WriteString(InifileLocation, "APIgmpProxy", "GroupAddressMask", GroupMaskTextBox.Text)
        End If
    End Sub

    Private Sub RouterBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Hands the calling thread to StartRouter; the form's own start path uses
        ' ThisFormStartRouter instead.
        MyIgmpRouterProcess.StartRouter()
    End Sub

    Private Sub Interface1ComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Interface1ComboBox.SelectedIndexChanged
        ' Called both by user selection and by LoadSettings, so RouterStatus gets the device name
        ' before any autostart.
        MyIgmpRouterProcess.RouterStatus.InterfaceIpTvDescription = CType(Interface1ComboBox.SelectedItem, String)
    End Sub

    Private Sub Interface2ComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Interface2ComboBox.SelectedIndexChanged

        ' Same as the first combo, for the second interface's description.
        MyIgmpRouterProcess.RouterStatus.InterfaceLan0Description = CType(Interface2ComboBox.SelectedItem, String)

    End Sub

    Private Sub GroupAddressTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupAddressTextBox.TextChanged
        Dim AddressOraMask As IPAddress

        ' Only a placeholder, because TryParse replaces it with the parsed address on success.
        AddressOraMask = IPAddress.Any

        'Imposta il GroupAddress
        If System.Net.IPAddress.TryParse(GroupAddressTextBox.Text, AddressOraMask) = True Then
            MyIgmpRouterProcess.RouterStatus.GroupAddressRouted = GroupAddressTextBox.Text
            MyIgmpRouterProcess.RouterStatus.GroupAddressRoutedIP = AddressOraMask
            If IsNothing(MyIgmpRouterProcess.RouterStatus.GroupAddressMaskRoutedIP) = False Then MyIgmpRouterProcess.RouterStatus.GroupAddressMask = (MyIgmpRouterProcess.RouterStatus.GroupAddressRoutedIP.Address And (Not MyIgmpRouterProcess.RouterStatus.GroupAddressMaskRoutedIP.Address))
        End If
    End Sub

    Private Sub GroupMaskTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupMaskTextBox.TextChanged
        Dim AddressOraMask As IPAddress

        AddressOraMask = IPAddress.Any

        'Imposta il GroupMask
        If System.Net.IPAddress.TryParse(GroupMaskTextBox.Text, AddressOraMask) = True Then
            MyIgmpRouterProcess.RouterStatus.GroupAddressMaskRouted = GroupMaskTextBox.Text
            MyIgmpRouterProcess.RouterStatus.GroupAddressMaskRoutedIP = AddressOraMask
            ' Same formula as the address handler. Recomputing here keeps GroupAddressMask current
            ' whichever of the two text boxes changes last.
            If IsNothing(MyIgmpRouterProcess.RouterStatus.GroupAddressRoutedIP) = False Then MyIgmpRouterProcess.RouterStatus.GroupAddressMask = (MyIgmpRouterProcess.RouterStatus.GroupAddressRoutedIP.Address And (Not MyIgmpRouterProcess.RouterStatus.GroupAddressMaskRoutedIP.Address))
        End If
    End Sub

    Private Sub StartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartButton.Click
        ThisFormStartRouter()
    End Sub

    Private Sub StopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopButton.Click
        ThisFormStopRouter()
    End Sub

    ''' <summary>
    ''' Runs StartRouter on its own thread, which ThisFormStopRouter later joins.
    ''' </summary>
    Private Sub ThisFormStartRouter()
        MyIgmpRouterProcessThread = New System.Threading.Thread(AddressOf MyIgmpRouterProcess.StartRouter)
        ' A background thread does not keep the process alive, so the program can exit even if the
        ' router thread is still running.
        MyIgmpRouterProcessThread.IsBackground = True
        MyIgmpRouterProcessThread.Start()
        ' Disabling Start while a thread runs keeps a second click from creating another thread
        ' over the same router object.
        StartButton.Enabled = False
        StopButton.Enabled = True
    End Sub

    Private Sub ThisFormStopRouter()
        ' When the router is not running, nothing is stopped and the buttons keep their state;
        ' only the labels are refreshed.
        If MyIgmpRouterProcess.RouterControl.RouterIsRunning = True Then
            LabelRouterStatus.Text = "Stopping Router for shutdown"
            ' The wait loop below holds the UI thread, so Refresh forces the label to paint before
            ' the loop starts.
            LabelRouterStatus.Refresh()
            MyIgmpRouterProcess.StopRouter()
            ' Polls every 200 ms until the router reports it has stopped, updating the labels on
            ' each pass so progress stays visible.
            Do While MyIgmpRouterProcess.RouterControl.RouterIsRunning = True
                UpdateStatsLabels(True)
                System.Threading.Thread.Sleep(200)
            Loop
            ' Gives the thread up to 4 seconds to end after RouterIsRunning turns false. Only a
            ' successful join re-enables Start; after an abort the buttons stay as they were.
            If MyIgmpRouterProcessThread.Join(4 * 1000) = True Then
                StartButton.Enabled = True
                StopButton.Enabled = False
            Else
                If MessageBox.Show("Failed to stop the router. Do you want to try to kill it ?", "AgmpProxy", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    MyIgmpRouterProcessThread.Abort()
                End If
            End If
        End If
        UpdateStatsLabels(True)
    End Sub

    Private Sub MainTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainTimer.Tick
        ' On ticks that fall in second zero of a minute, all counters are refreshed and the router
        ' log is flushed, even when light updates are selected.
        If Now.Second = 0 Then
            UpdateStatsLabels(True)
            MyIgmpRouterProcess.MyLogFlush()
        Else
            ' With CheckBoxFullUpdate checked, the other ticks update only the status label.
            UpdateStatsLabels(Not CheckBoxFullUpdate.Checked)
        End If
    End Sub

    Private Sub UpdateStatsLabels(ByVal AllLabelsFlag As Boolean)
        Dim ExpirationDate() As String
        Dim Subscriptions As String
        Dim Expirations As String
        Dim TimeInterval As Integer

        ' The status message is updated on every call, even when AllLabelsFlag is False.
        LabelRouterStatus.Text = MyIgmpRouterProcess.RouterControl.Message

        If AllLabelsFlag = True Then
            LabelReceivedIpTv.Text = MyIgmpRouterProcess.RouterStatus.PacketReceivedIpTv.ToString
            LabelReceivedLan.Text = MyIgmpRouterProcess.RouterStatus.PacketReceivedLan0.ToString
            LabelSentIpTv.Text = MyIgmpRouterProcess.RouterStatus.PacketSentIpTv.ToString
            LabelSentLan.Text = MyIgmpRouterProcess.RouterStatus.PacketSentLan0.ToString
            LabelFiltered.Text = MyIgmpRouterProcess.RouterStatus.PacketDropped.ToString
            ' Bytes per second divided by 1024, so 2048 is shown as "2.00 KB/s".
            LabelUDPStreamSpeed.Text = (MyIgmpRouterProcess.RouterStatus.BytePerSecSentUdpLan0 / 1024).ToString("0.00") & " KB/s"

            LabelQueries.Text = MyIgmpRouterProcess.RouterStatus.PacketQueryRequest.ToString
            LabelJoins.Text = MyIgmpRouterProcess.RouterStatus.PacketJoinRequest.ToString
            LabelLeaves.Text = MyIgmpRouterProcess.RouterStatus.PacketLeaveRequest.ToString
            LabelLostClient.Text = MyIgmpRouterProcess.RouterStatus.ClientLostRequest.ToString
            LabelUDPStream.Text = MyIgmpRouterProcess.RouterStatus.PacketSentUdpLan0.ToString
            ' Divided by 1024 twice, so 5,242,880 bytes is shown as "5.00 MB".
            LabelUDPStreamKb.Text = (MyIgmpRouterProcess.RouterStatus.ByteSentUdpLan0 / 1024 / 1024).ToString("0.00") & " MB"

            Subscriptions = ""
            Expirations = ""
            ' The router thread changes these dictionaries, so enumeration happens inside the
            ' critical block, and the block is left only after the loop over
            ' ClientSubscriptionsTime.
            MyIgmpRouterProcess.CriticalBlockEnter()
            If MyIgmpRouterProcess.RouterStatus.SubscribedMulticastGroups.Count = 0 Then
                Subscriptions = "No Active Subsctiptions"
            Else
                Subscriptions = ""
                For Each key As String In MyIgmpRouterProcess.RouterStatus.SubscribedMulticastGroups.Keys
                    ' Each value must be at least four characters long; the first four are
                    ' dropped, and the spaces in the rest become " and ".
                    Subscriptions = Subscriptions & key & " -> " & MyIgmpRouterProcess.RouterStatus.SubscribedMulticastGroups(key).Substring(4).Replace(" ", " and ") & vbCrLf
                Next
            End If

            Subscriptions = Subscriptions & vbCrLf
            If MyIgmpRouterProcess.RouterStatus.SubscribedMulticastGroups.Count > 0 Then Subscriptions = Subscriptions & "Subscription Expirations:" & vbCrLf

            For Each key As String In MyIgmpRouterProcess.RouterStatus.ClientSubscriptionsTime.Keys
                ' A single token is a tick count for an active subscription. Two tokens are a tick
                ' count plus a second field, for an expired one.
                ExpirationDate = MyIgmpRouterProcess.RouterStatus.ClientSubscriptionsTime(key).Split(" "c)
                If ExpirationDate.Length = 1 Then
                    'Se c'è un solo valore siamo nel caso di sottoscrizione
                    ' Val reads text that is no number as 0 where a cast would throw while the lock is held.
                    TimeInterval = Val(TextBoxSubscriptionTimeout.Text) - DateTime.Now.Subtract(New DateTime(UInt64.Parse(ExpirationDate(0)))).TotalSeconds
                    ' With a timeout of 120 s and a join 45 s ago, TimeInterval is 75 ("in 75
                    ' seconds"). With a join 130 s ago it is -10 ("expired 10 seconds ago").
                    If TimeInterval > 0 Then
                        Subscriptions = Subscriptions & key & " in " & TimeInterval.ToString("0") & " seconds" & vbCrLf
                    Else
                        Subscriptions = Subscriptions & key & " expired " & (-TimeInterval).ToString("0") & " seconds ago. Will be soon unsubscribed." & vbCrLf
                    End If
                Else
                    'Se ce ne sono 2 siamo nel caso di Expiration
                    Expirations = Expirations & key & " Last seen " & (New DateTime(UInt64.Parse(ExpirationDate(0)))).ToString("HH:mm:ss") & " (" & ExpirationDate(1) & ")" & vbCrLf
                End If
            Next
            MyIgmpRouterProcess.CriticalBlockExit()

            If IsNothing(MyIgmpRouterProcess.RouterStatus.InterfaceIpTv) = False Then
                If IsNothing(MyIgmpRouterProcess.RouterStatus.InterfaceIpTv.Filter) = False Then
                    Subscriptions = Subscriptions & vbCrLf & "IpTv Interface Filter: " & MyIgmpRouterProcess.RouterStatus.InterfaceIpTv.Filter.ToString & vbCrLf
                End If
            End If

            ' The warning appears once more than 120 s have passed since the last query time, and
            ' it shows the restart timeout for comparison.
            If Now.Subtract(MyIgmpRouterProcess.RouterStatus.LastIGMPQueryTime).TotalSeconds > 120 Then
                Subscriptions = Subscriptions & vbCrLf & "IpTv Interface is not receiving MembershipQueries since " & Now.Subtract(MyIgmpRouterProcess.RouterStatus.LastIGMPQueryTime).TotalSeconds.ToString("0") & " sec. At " & MyIgmpRouterProcess.RouterStatus.RouterRestartTimeout.ToString("0") & " sec the router will be restarted." & vbCrLf
            End If

            ' Expired entries are built in their own string during the loop, so they always appear
            ' after the active ones and the query warning.
            If Expirations.Length > 0 Then Subscriptions = Subscriptions & vbCrLf & "Expired Subscriptions:" & vbCrLf & Expirations
            TextBoxSubscriptions.Text = Subscriptions
        End If
    End Sub

    Private Sub CheckBoxLog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxLog.CheckedChanged
        ' LogActive follows the box at once, while the folder is updated only when logging is
        ' switched on.
        MyIgmpRouterProcess.RouterControl.LogActive = CheckBoxLog.Checked

        If CheckBoxLog.Checked = True Then
            If Not System.IO.Directory.Exists(TextBoxLogFolder.Text) Then
                Try
                    ' If the folder cannot be created, LogFolderName keeps its previous value.
                    System.IO.Directory.CreateDirectory(TextBoxLogFolder.Text)
                    MyIgmpRouterProcess.RouterControl.LogFolderName = TextBoxLogFolder.Text
                Catch ex As System.Exception
                    MsgBox("The program need read/write permissions to save the log in the folder:" _
                    & vbCrLf & vbCrLf & TextBoxLogFolder.Text & vbCrLf & vbCrLf & "The log will be written to the default documents directory", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                End Try
            Else
                MyIgmpRouterProcess.RouterControl.LogFolderName = TextBoxLogFolder.Text
            End If
        End If
    End Sub

    Public Sub CheckReadWriteRightsToConfigurationDirectory()

        'Scrive un valore di prova nel file di configurazione
        IniFile.WriteString(InifileLocation, "APIgmpProxy", "WriteTest", "Succeeded")

        If IniFile.GetString(InifileLocation, "APIgmpProxy", "WriteTest", "Failed") = "Succeeded" Then
            Return
        End If
        MsgBox("The program must be run with administrator privileges, or at least, with read/write permissions in the file:" _
               & vbCrLf & vbCrLf & InifileLocation & vbCrLf & vbCrLf & "The program will now exit", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End
    End Sub

    Private Sub ButtonViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonViewLog.Click
        ' The log is flushed first so the file on disk is current before it is shown.
        MyIgmpRouterProcess.MyLogFlush()
        ' The daily file name is LogFolderName\APIgmpProxy-yyyy-MM-dd.log; explorer /select
        ' highlights it, and without the file only the folder is opened.
        If System.IO.File.Exists(MyIgmpRouterProcess.RouterControl.LogFolderName & "\APIgmpProxy-" & Now.ToString("yyyy-MM-dd") & ".log") = True Then
            Shell("explorer.exe /select,""" & MyIgmpRouterProcess.RouterControl.LogFolderName & "\APIgmpProxy-" & Now.ToString("yyyy-MM-dd") & ".log""", AppWinStyle.NormalFocus)
        Else
            Shell("explorer.exe """ & MyIgmpRouterProcess.RouterControl.LogFolderName & """", AppWinStyle.NormalFocus)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Saves without stopping the router; the new timeouts and log folder go straight into the
        ' shared RouterStatus and RouterControl.
        SaveSettings()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim result As DialogResult
        FolderBrowserDialog1.ShowNewFolderButton = True
        FolderBrowserDialog1.Description = "Select the directory where you want to store the configuration file."
        ' An unusable path in the text box is ignored so that the dialog still opens.
        Try
            FolderBrowserDialog1.SelectedPath = TextBoxConfigFolder.Text
        Catch ex As Exception
        End Try

        result = FolderBrowserDialog1.ShowDialog()

        If result = DialogResult.OK Then
            ' Cancel leaves the text unchanged. The new folder takes effect only when SaveSettings
            ' next writes it to the registry.
            TextBoxConfigFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim result As DialogResult
        FolderBrowserDialog1.ShowNewFolderButton = True
        FolderBrowserDialog1.Description = "Select the directory where you want to store the log file."
        ' Same as the config folder picker; an unusable current path is ignored.
        Try
            FolderBrowserDialog1.SelectedPath = TextBoxLogFolder.Text
        Catch ex As Exception
        End Try

        result = FolderBrowserDialog1.ShowDialog()

        If result = DialogResult.OK Then
            ' The chosen folder reaches the router only through SaveSettings or by switching the
            ' log check box on.
            TextBoxLogFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub
End Class
