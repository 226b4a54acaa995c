<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.Interface1ComboBox = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.AutoStartRouterCheckBox = New System.Windows.Forms.CheckBox
        Me.LabelRouterStatus = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.GroupAddressTextBox = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupMaskTextBox = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label27 = New System.Windows.Forms.Label
        Me.LabelUDPStreamKb = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.LabelUDPStreamSpeed = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.LabelLostClient = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.LabelFiltered = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.LabelSentLan = New System.Windows.Forms.Label
        Me.LabelSentIpTv = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.TextBoxSubscriptions = New System.Windows.Forms.TextBox
        Me.LabelUDPStream = New System.Windows.Forms.Label
        Me.LabelLeaves = New System.Windows.Forms.Label
        Me.LabelJoins = New System.Windows.Forms.Label
        Me.LabelQueries = New System.Windows.Forms.Label
        Me.LabelReceivedLan = New System.Windows.Forms.Label
        Me.LabelReceivedIpTv = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.ShapeContainer1 = New Microsoft.VisualBasic.PowerPacks.ShapeContainer
        Me.LineShape1 = New Microsoft.VisualBasic.PowerPacks.LineShape
        Me.Label10 = New System.Windows.Forms.Label
        Me.Interface2ComboBox = New System.Windows.Forms.ComboBox
        Me.SaveAndExitButton = New System.Windows.Forms.Button
        Me.StartButton = New System.Windows.Forms.Button
        Me.StopButton = New System.Windows.Forms.Button
        Me.Label11 = New System.Windows.Forms.Label
        Me.TextBoxSubscriptionTimeout = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.MainTimer = New System.Windows.Forms.Timer(Me.components)
        Me.CheckBoxFullUpdate = New System.Windows.Forms.CheckBox
        Me.LabelVersion = New System.Windows.Forms.Label
        Me.CheckBoxLog = New System.Windows.Forms.CheckBox
        Me.ButtonViewLog = New System.Windows.Forms.Button
        Me.TextBoxLogFolder = New System.Windows.Forms.TextBox
        Me.TextBoxConfigFolder = New System.Windows.Forms.TextBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.TextBoxRouterRestartTimeout = New System.Windows.Forms.TextBox
        Me.Label28 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.CheckBoxAutoMinimizeWindow = New System.Windows.Forms.CheckBox
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Interface1ComboBox
        '
        Me.Interface1ComboBox.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Interface1ComboBox.FormattingEnabled = True
        Me.Interface1ComboBox.Location = New System.Drawing.Point(10, 47)
        Me.Interface1ComboBox.Name = "Interface1ComboBox"
        Me.Interface1ComboBox.Size = New System.Drawing.Size(287, 23)
        Me.Interface1ComboBox.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(228, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Interface 1 - where IPTV service is multicasting"
        '
        'AutoStartRouterCheckBox
        '
        Me.AutoStartRouterCheckBox.AutoSize = True
        Me.AutoStartRouterCheckBox.Location = New System.Drawing.Point(373, 155)
        Me.AutoStartRouterCheckBox.Name = "AutoStartRouterCheckBox"
        Me.AutoStartRouterCheckBox.Size = New System.Drawing.Size(253, 17)
        Me.AutoStartRouterCheckBox.TabIndex = 2
        Me.AutoStartRouterCheckBox.Text = "Start router automatically when application starts"
        Me.AutoStartRouterCheckBox.UseVisualStyleBackColor = True
        '
        'LabelRouterStatus
        '
        Me.LabelRouterStatus.AutoSize = True
        Me.LabelRouterStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelRouterStatus.Location = New System.Drawing.Point(6, 16)
        Me.LabelRouterStatus.Name = "LabelRouterStatus"
        Me.LabelRouterStatus.Size = New System.Drawing.Size(92, 13)
        Me.LabelRouterStatus.TabIndex = 3
        Me.LabelRouterStatus.Text = "Running status"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 123)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(131, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Active Subscription Table:"
        '
        'GroupAddressTextBox
        '
        Me.GroupAddressTextBox.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupAddressTextBox.Location = New System.Drawing.Point(174, 78)
        Me.GroupAddressTextBox.Name = "GroupAddressTextBox"
        Me.GroupAddressTextBox.Size = New System.Drawing.Size(123, 21)
        Me.GroupAddressTextBox.TabIndex = 8
        Me.GroupAddressTextBox.Text = "224.0.0.0"
        Me.GroupAddressTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(54, 39)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(90, 13)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Recv on IpTv"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(7, 81)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(161, 13)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Allowed multicast group address:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(7, 104)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(149, 13)
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "Allowed multicast group mask:"
        '
        'GroupMaskTextBox
        '
        Me.GroupMaskTextBox.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupMaskTextBox.Location = New System.Drawing.Point(174, 101)
        Me.GroupMaskTextBox.Name = "GroupMaskTextBox"
        Me.GroupMaskTextBox.Size = New System.Drawing.Size(123, 21)
        Me.GroupMaskTextBox.TabIndex = 13
        Me.GroupMaskTextBox.Text = "15.255.255.255"
        Me.GroupMaskTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(301, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(288, 69)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = resources.GetString("Label2.Text")
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label27)
        Me.GroupBox2.Controls.Add(Me.LabelUDPStreamKb)
        Me.GroupBox2.Controls.Add(Me.Label26)
        Me.GroupBox2.Controls.Add(Me.LabelUDPStreamSpeed)
        Me.GroupBox2.Controls.Add(Me.Label23)
        Me.GroupBox2.Controls.Add(Me.LabelLostClient)
        Me.GroupBox2.Controls.Add(Me.Label20)
        Me.GroupBox2.Controls.Add(Me.LabelFiltered)
        Me.GroupBox2.Controls.Add(Me.Label24)
        Me.GroupBox2.Controls.Add(Me.LabelSentLan)
        Me.GroupBox2.Controls.Add(Me.LabelSentIpTv)
        Me.GroupBox2.Controls.Add(Me.Label21)
        Me.GroupBox2.Controls.Add(Me.Label22)
        Me.GroupBox2.Controls.Add(Me.Label18)
        Me.GroupBox2.Controls.Add(Me.TextBoxSubscriptions)
        Me.GroupBox2.Controls.Add(Me.LabelUDPStream)
        Me.GroupBox2.Controls.Add(Me.LabelLeaves)
        Me.GroupBox2.Controls.Add(Me.LabelJoins)
        Me.GroupBox2.Controls.Add(Me.LabelQueries)
        Me.GroupBox2.Controls.Add(Me.LabelReceivedLan)
        Me.GroupBox2.Controls.Add(Me.LabelReceivedIpTv)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.LabelRouterStatus)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.ShapeContainer1)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 224)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(628, 344)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "IGMP Multicast router status"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(8, 98)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(46, 13)
        Me.Label27.TabIndex = 43
        Me.Label27.Text = "Packets"
        Me.Label27.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabelUDPStreamKb
        '
        Me.LabelUDPStreamKb.Location = New System.Drawing.Point(524, 98)
        Me.LabelUDPStreamKb.Name = "LabelUDPStreamKb"
        Me.LabelUDPStreamKb.Size = New System.Drawing.Size(100, 13)
        Me.LabelUDPStreamKb.TabIndex = 42
        Me.LabelUDPStreamKb.Text = "UDP Stream"
        Me.LabelUDPStreamKb.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label26
        '
        Me.Label26.Location = New System.Drawing.Point(524, 80)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(100, 13)
        Me.Label26.TabIndex = 41
        Me.Label26.Text = "UDP Stream"
        Me.Label26.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelUDPStreamSpeed
        '
        Me.LabelUDPStreamSpeed.Location = New System.Drawing.Point(524, 57)
        Me.LabelUDPStreamSpeed.Name = "LabelUDPStreamSpeed"
        Me.LabelUDPStreamSpeed.Size = New System.Drawing.Size(100, 13)
        Me.LabelUDPStreamSpeed.TabIndex = 40
        Me.LabelUDPStreamSpeed.Text = "UDP Stream"
        Me.LabelUDPStreamSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label23
        '
        Me.Label23.Location = New System.Drawing.Point(524, 39)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(100, 13)
        Me.Label23.TabIndex = 39
        Me.Label23.Text = "UDP Stream speed"
        Me.Label23.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelLostClient
        '
        Me.LabelLostClient.Location = New System.Drawing.Point(324, 98)
        Me.LabelLostClient.Name = "LabelLostClient"
        Me.LabelLostClient.Size = New System.Drawing.Size(90, 13)
        Me.LabelLostClient.TabIndex = 38
        Me.LabelLostClient.Text = "Lost Client"
        Me.LabelLostClient.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label20
        '
        Me.Label20.Location = New System.Drawing.Point(324, 80)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(90, 13)
        Me.Label20.TabIndex = 37
        Me.Label20.Text = "Lost Client"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelFiltered
        '
        Me.LabelFiltered.Location = New System.Drawing.Point(414, 57)
        Me.LabelFiltered.Name = "LabelFiltered"
        Me.LabelFiltered.Size = New System.Drawing.Size(90, 13)
        Me.LabelFiltered.TabIndex = 36
        Me.LabelFiltered.Text = "Packet Sent"
        Me.LabelFiltered.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label24
        '
        Me.Label24.Location = New System.Drawing.Point(414, 39)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(90, 13)
        Me.Label24.TabIndex = 35
        Me.Label24.Text = "Filtered"
        Me.Label24.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelSentLan
        '
        Me.LabelSentLan.Location = New System.Drawing.Point(324, 57)
        Me.LabelSentLan.Name = "LabelSentLan"
        Me.LabelSentLan.Size = New System.Drawing.Size(90, 13)
        Me.LabelSentLan.TabIndex = 34
        Me.LabelSentLan.Text = "Packet Sent"
        Me.LabelSentLan.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelSentIpTv
        '
        Me.LabelSentIpTv.Location = New System.Drawing.Point(234, 57)
        Me.LabelSentIpTv.Name = "LabelSentIpTv"
        Me.LabelSentIpTv.Size = New System.Drawing.Size(90, 13)
        Me.LabelSentIpTv.TabIndex = 33
        Me.LabelSentIpTv.Text = "Packet Received"
        Me.LabelSentIpTv.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label21
        '
        Me.Label21.Location = New System.Drawing.Point(324, 39)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(90, 13)
        Me.Label21.TabIndex = 32
        Me.Label21.Text = "Sent to Lan"
        Me.Label21.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label22
        '
        Me.Label22.Location = New System.Drawing.Point(234, 39)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(90, 13)
        Me.Label22.TabIndex = 31
        Me.Label22.Text = "Sent to IpTv"
        Me.Label22.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(8, 57)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(46, 13)
        Me.Label18.TabIndex = 30
        Me.Label18.Text = "Packets"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxSubscriptions
        '
        Me.TextBoxSubscriptions.Location = New System.Drawing.Point(9, 139)
        Me.TextBoxSubscriptions.Multiline = True
        Me.TextBoxSubscriptions.Name = "TextBoxSubscriptions"
        Me.TextBoxSubscriptions.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxSubscriptions.Size = New System.Drawing.Size(608, 199)
        Me.TextBoxSubscriptions.TabIndex = 29
        Me.TextBoxSubscriptions.Text = "No subscriptions"
        '
        'LabelUDPStream
        '
        Me.LabelUDPStream.Location = New System.Drawing.Point(414, 98)
        Me.LabelUDPStream.Name = "LabelUDPStream"
        Me.LabelUDPStream.Size = New System.Drawing.Size(90, 13)
        Me.LabelUDPStream.TabIndex = 28
        Me.LabelUDPStream.Text = "UDP Stream"
        Me.LabelUDPStream.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelLeaves
        '
        Me.LabelLeaves.Location = New System.Drawing.Point(234, 98)
        Me.LabelLeaves.Name = "LabelLeaves"
        Me.LabelLeaves.Size = New System.Drawing.Size(90, 13)
        Me.LabelLeaves.TabIndex = 27
        Me.LabelLeaves.Text = "IGMP Leaves"
        Me.LabelLeaves.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelJoins
        '
        Me.LabelJoins.Location = New System.Drawing.Point(144, 98)
        Me.LabelJoins.Name = "LabelJoins"
        Me.LabelJoins.Size = New System.Drawing.Size(90, 13)
        Me.LabelJoins.TabIndex = 26
        Me.LabelJoins.Text = "IGMP Joins"
        Me.LabelJoins.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelQueries
        '
        Me.LabelQueries.Location = New System.Drawing.Point(54, 98)
        Me.LabelQueries.Name = "LabelQueries"
        Me.LabelQueries.Size = New System.Drawing.Size(90, 13)
        Me.LabelQueries.TabIndex = 25
        Me.LabelQueries.Text = "IGMP Queries"
        Me.LabelQueries.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelReceivedLan
        '
        Me.LabelReceivedLan.Location = New System.Drawing.Point(144, 57)
        Me.LabelReceivedLan.Name = "LabelReceivedLan"
        Me.LabelReceivedLan.Size = New System.Drawing.Size(90, 13)
        Me.LabelReceivedLan.TabIndex = 24
        Me.LabelReceivedLan.Text = "Packet Sent"
        Me.LabelReceivedLan.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelReceivedIpTv
        '
        Me.LabelReceivedIpTv.Location = New System.Drawing.Point(54, 57)
        Me.LabelReceivedIpTv.Name = "LabelReceivedIpTv"
        Me.LabelReceivedIpTv.Size = New System.Drawing.Size(90, 13)
        Me.LabelReceivedIpTv.TabIndex = 23
        Me.LabelReceivedIpTv.Text = "Packet Received"
        Me.LabelReceivedIpTv.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(414, 80)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 13)
        Me.Label6.TabIndex = 22
        Me.Label6.Text = "UDP Stream"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(234, 80)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(90, 13)
        Me.Label15.TabIndex = 15
        Me.Label15.Text = "IGMP Leaves"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(144, 80)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(90, 13)
        Me.Label14.TabIndex = 14
        Me.Label14.Text = "IGMP Joins"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(54, 80)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(90, 13)
        Me.Label13.TabIndex = 13
        Me.Label13.Text = "IGMP Queries"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(144, 39)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(90, 13)
        Me.Label12.TabIndex = 12
        Me.Label12.Text = "Recv on Lan"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ShapeContainer1
        '
        Me.ShapeContainer1.Location = New System.Drawing.Point(3, 16)
        Me.ShapeContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.ShapeContainer1.Name = "ShapeContainer1"
        Me.ShapeContainer1.Shapes.AddRange(New Microsoft.VisualBasic.PowerPacks.Shape() {Me.LineShape1})
        Me.ShapeContainer1.Size = New System.Drawing.Size(622, 325)
        Me.ShapeContainer1.TabIndex = 44
        Me.ShapeContainer1.TabStop = False
        '
        'LineShape1
        '
        Me.LineShape1.Name = "LineShape1"
        Me.LineShape1.X1 = 511
        Me.LineShape1.X2 = 511
        Me.LineShape1.Y1 = 16
        Me.LineShape1.Y2 = 92
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(356, 31)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(177, 13)
        Me.Label10.TabIndex = 18
        Me.Label10.Text = "Interface 2 - connected to yout LAN"
        '
        'Interface2ComboBox
        '
        Me.Interface2ComboBox.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Interface2ComboBox.FormattingEnabled = True
        Me.Interface2ComboBox.Location = New System.Drawing.Point(331, 47)
        Me.Interface2ComboBox.Name = "Interface2ComboBox"
        Me.Interface2ComboBox.Size = New System.Drawing.Size(287, 23)
        Me.Interface2ComboBox.TabIndex = 17
        '
        'SaveAndExitButton
        '
        Me.SaveAndExitButton.Location = New System.Drawing.Point(510, 4)
        Me.SaveAndExitButton.Name = "SaveAndExitButton"
        Me.SaveAndExitButton.Size = New System.Drawing.Size(123, 23)
        Me.SaveAndExitButton.TabIndex = 0
        Me.SaveAndExitButton.Text = "Save and Exit"
        Me.SaveAndExitButton.UseVisualStyleBackColor = True
        '
        'StartButton
        '
        Me.StartButton.Location = New System.Drawing.Point(11, 196)
        Me.StartButton.Name = "StartButton"
        Me.StartButton.Size = New System.Drawing.Size(86, 23)
        Me.StartButton.TabIndex = 17
        Me.StartButton.Text = "Start Router"
        Me.StartButton.UseVisualStyleBackColor = True
        '
        'StopButton
        '
        Me.StopButton.Enabled = False
        Me.StopButton.Location = New System.Drawing.Point(101, 196)
        Me.StopButton.Name = "StopButton"
        Me.StopButton.Size = New System.Drawing.Size(86, 23)
        Me.StopButton.TabIndex = 18
        Me.StopButton.Text = "Stop Router"
        Me.StopButton.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(7, 9)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(458, 13)
        Me.Label11.TabIndex = 19
        Me.Label11.Text = "Forward multicast traffic from interface 1 to 2 and rewrite IGMP packets between " & _
            "both interfaces"
        '
        'TextBoxSubscriptionTimeout
        '
        Me.TextBoxSubscriptionTimeout.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxSubscriptionTimeout.Location = New System.Drawing.Point(174, 124)
        Me.TextBoxSubscriptionTimeout.Name = "TextBoxSubscriptionTimeout"
        Me.TextBoxSubscriptionTimeout.Size = New System.Drawing.Size(34, 21)
        Me.TextBoxSubscriptionTimeout.TabIndex = 20
        Me.TextBoxSubscriptionTimeout.Text = "90"
        Me.TextBoxSubscriptionTimeout.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 128)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(148, 13)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "Multicast subsctiption timeout:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(304, 49)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(21, 16)
        Me.Label16.TabIndex = 22
        Me.Label16.Text = "->"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(214, 128)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(50, 13)
        Me.Label17.TabIndex = 23
        Me.Label17.Text = "seconds."
        '
        'MainTimer
        '
        Me.MainTimer.Interval = 990
        '
        'CheckBoxFullUpdate
        '
        Me.CheckBoxFullUpdate.AutoSize = True
        Me.CheckBoxFullUpdate.Location = New System.Drawing.Point(373, 133)
        Me.CheckBoxFullUpdate.Name = "CheckBoxFullUpdate"
        Me.CheckBoxFullUpdate.Size = New System.Drawing.Size(204, 17)
        Me.CheckBoxFullUpdate.TabIndex = 24
        Me.CheckBoxFullUpdate.Text = "Display statistics only once per minute"
        Me.CheckBoxFullUpdate.UseVisualStyleBackColor = True
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Location = New System.Drawing.Point(602, 124)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(28, 13)
        Me.LabelVersion.TabIndex = 25
        Me.LabelVersion.Text = "v1.0"
        Me.LabelVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckBoxLog
        '
        Me.CheckBoxLog.AutoSize = True
        Me.CheckBoxLog.Location = New System.Drawing.Point(373, 199)
        Me.CheckBoxLog.Name = "CheckBoxLog"
        Me.CheckBoxLog.Size = New System.Drawing.Size(90, 17)
        Me.CheckBoxLog.TabIndex = 26
        Me.CheckBoxLog.Text = "Log Event to:"
        Me.CheckBoxLog.UseVisualStyleBackColor = True
        '
        'ButtonViewLog
        '
        Me.ButtonViewLog.Location = New System.Drawing.Point(191, 196)
        Me.ButtonViewLog.Name = "ButtonViewLog"
        Me.ButtonViewLog.Size = New System.Drawing.Size(86, 23)
        Me.ButtonViewLog.TabIndex = 27
        Me.ButtonViewLog.Text = "View Log"
        Me.ButtonViewLog.UseVisualStyleBackColor = True
        '
        'TextBoxLogFolder
        '
        Me.TextBoxLogFolder.Location = New System.Drawing.Point(458, 198)
        Me.TextBoxLogFolder.Name = "TextBoxLogFolder"
        Me.TextBoxLogFolder.Size = New System.Drawing.Size(145, 20)
        Me.TextBoxLogFolder.TabIndex = 28
        '
        'TextBoxConfigFolder
        '
        Me.TextBoxConfigFolder.Location = New System.Drawing.Point(174, 170)
        Me.TextBoxConfigFolder.Name = "TextBoxConfigFolder"
        Me.TextBoxConfigFolder.Size = New System.Drawing.Size(163, 20)
        Me.TextBoxConfigFolder.TabIndex = 29
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(214, 151)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(50, 13)
        Me.Label19.TabIndex = 32
        Me.Label19.Text = "seconds."
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(7, 151)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(111, 13)
        Me.Label25.TabIndex = 31
        Me.Label25.Text = "Router restart timeout:"
        '
        'TextBoxRouterRestartTimeout
        '
        Me.TextBoxRouterRestartTimeout.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxRouterRestartTimeout.Location = New System.Drawing.Point(174, 147)
        Me.TextBoxRouterRestartTimeout.Name = "TextBoxRouterRestartTimeout"
        Me.TextBoxRouterRestartTimeout.Size = New System.Drawing.Size(34, 21)
        Me.TextBoxRouterRestartTimeout.TabIndex = 30
        Me.TextBoxRouterRestartTimeout.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(7, 173)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(128, 13)
        Me.Label28.TabIndex = 33
        Me.Label28.Text = "Configuration file location:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(281, 196)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(86, 23)
        Me.Button1.TabIndex = 34
        Me.Button1.Text = "Save Config"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(343, 170)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(24, 20)
        Me.Button2.TabIndex = 35
        Me.Button2.Text = "..."
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(609, 197)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(24, 20)
        Me.Button3.TabIndex = 36
        Me.Button3.Text = "..."
        Me.Button3.UseVisualStyleBackColor = True
        '
        'CheckBoxAutoMinimizeWindow
        '
        Me.CheckBoxAutoMinimizeWindow.AutoSize = True
        Me.CheckBoxAutoMinimizeWindow.Location = New System.Drawing.Point(373, 177)
        Me.CheckBoxAutoMinimizeWindow.Name = "CheckBoxAutoMinimizeWindow"
        Me.CheckBoxAutoMinimizeWindow.Size = New System.Drawing.Size(188, 17)
        Me.CheckBoxAutoMinimizeWindow.TabIndex = 37
        Me.CheckBoxAutoMinimizeWindow.Text = "Auto minimize window after startup"
        Me.CheckBoxAutoMinimizeWindow.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(641, 574)
        Me.Controls.Add(Me.CheckBoxAutoMinimizeWindow)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.Label19)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.TextBoxRouterRestartTimeout)
        Me.Controls.Add(Me.TextBoxConfigFolder)
        Me.Controls.Add(Me.TextBoxLogFolder)
        Me.Controls.Add(Me.ButtonViewLog)
        Me.Controls.Add(Me.CheckBoxLog)
        Me.Controls.Add(Me.LabelVersion)
        Me.Controls.Add(Me.CheckBoxFullUpdate)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBoxSubscriptionTimeout)
        Me.Controls.Add(Me.StartButton)
        Me.Controls.Add(Me.StopButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.AutoStartRouterCheckBox)
        Me.Controls.Add(Me.SaveAndExitButton)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Interface2ComboBox)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupMaskTextBox)
        Me.Controls.Add(Me.Interface1ComboBox)
        Me.Controls.Add(Me.GroupAddressTextBox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.Text = "APIgmpProxy - An IGMP proxy router"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Interface1ComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents AutoStartRouterCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents LabelRouterStatus As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupAddressTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupMaskTextBox As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Interface2ComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents SaveAndExitButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents StopButton As System.Windows.Forms.Button
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSubscriptions As System.Windows.Forms.TextBox
    Friend WithEvents LabelUDPStream As System.Windows.Forms.Label
    Friend WithEvents LabelLeaves As System.Windows.Forms.Label
    Friend WithEvents LabelJoins As System.Windows.Forms.Label
    Friend WithEvents LabelQueries As System.Windows.Forms.Label
    Friend WithEvents LabelReceivedLan As System.Windows.Forms.Label
    Friend WithEvents LabelReceivedIpTv As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSubscriptionTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents LabelUDPStreamKb As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents LabelUDPStreamSpeed As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents LabelLostClient As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents LabelFiltered As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents LabelSentLan As System.Windows.Forms.Label
    Friend WithEvents LabelSentIpTv As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents ShapeContainer1 As Microsoft.VisualBasic.PowerPacks.ShapeContainer
    Friend WithEvents LineShape1 As Microsoft.VisualBasic.PowerPacks.LineShape
    Friend WithEvents MainTimer As System.Windows.Forms.Timer
    Friend WithEvents CheckBoxFullUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents CheckBoxLog As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonViewLog As System.Windows.Forms.Button
    Friend WithEvents TextBoxLogFolder As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxConfigFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents TextBoxRouterRestartTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents CheckBoxAutoMinimizeWindow As System.Windows.Forms.CheckBox

End Class
