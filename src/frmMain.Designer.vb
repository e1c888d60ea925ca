Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.DGWDiscription = New System.Windows.Forms.DataGridView()
        Me.clmChannelAdd = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmSensorName = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmsensorUnit = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmZeroing = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmFactor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmOffset = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.txttotalchannel = New System.Windows.Forms.TextBox()
        Me.label8 = New System.Windows.Forms.Label()
        Me.txtserial = New System.Windows.Forms.TextBox()
        Me.label7 = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.label5 = New System.Windows.Forms.Label()
        Me.btnRead = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtStatus = New System.Windows.Forms.RichTextBox()
        Me.btnSaveconfig = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.LabelLogCount = New System.Windows.Forms.Label()
        Me.lblstatus = New System.Windows.Forms.Label()
        Me.btncancel = New System.Windows.Forms.Button()
        Me.btnclearlogs = New System.Windows.Forms.Button()
        Me.txtReadlogStatus = New System.Windows.Forms.TextBox()
        Me.btnreadlog = New System.Windows.Forms.Button()
        Me.DGRD = New System.Windows.Forms.DataGridView()
        Me.ChannelName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SensorValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MeasurementUnit = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LastValueUpdatedDateTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.DataGridViewDL400 = New System.Windows.Forms.DataGridView()
        Me.DataGridViewComboBoxColumn1 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewComboBoxColumn2 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewComboBoxColumn3 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewComboBoxColumn4 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Formula = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OutputType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OutputID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OutputFormula = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ChannelStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CheckBoxsynchdatetime = New System.Windows.Forms.CheckBox()
        Me.DateTimePickerSynch = New System.Windows.Forms.DateTimePicker()
        Me.txtscan = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtModel = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtvendor = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtadress = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtLoggerversion = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboInterval = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnImportConfig = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.btnNow = New System.Windows.Forms.Button()
        Me.txtdt = New System.Windows.Forms.TextBox()
        Me.btnReadEDT = New System.Windows.Forms.Button()
        Me.txtwmocode = New System.Windows.Forms.TextBox()
        Me.btnCancelread = New System.Windows.Forms.Button()
        Me.btnReadlogs = New System.Windows.Forms.Button()
        Me.txtstatusREad = New System.Windows.Forms.TextBox()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog2 = New System.Windows.Forms.FolderBrowserDialog()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.DGWDiscription, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.DGRD, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        CType(Me.DataGridViewDL400, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGWDiscription
        '
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DGWDiscription.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.DGWDiscription.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGWDiscription.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmChannelAdd, Me.clmSensorName, Me.clmsensorUnit, Me.clmZeroing, Me.clmFactor, Me.clmOffset})
        Me.DGWDiscription.Location = New System.Drawing.Point(9, 82)
        Me.DGWDiscription.Name = "DGWDiscription"
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DGWDiscription.RowsDefaultCellStyle = DataGridViewCellStyle7
        Me.DGWDiscription.Size = New System.Drawing.Size(922, 220)
        Me.DGWDiscription.TabIndex = 133
        '
        'clmChannelAdd
        '
        Me.clmChannelAdd.HeaderText = "channel address"
        Me.clmChannelAdd.Items.AddRange(New Object() {"00", "01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"})
        Me.clmChannelAdd.Name = "clmChannelAdd"
        Me.clmChannelAdd.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmChannelAdd.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.clmChannelAdd.Width = 120
        '
        'clmSensorName
        '
        Me.clmSensorName.HeaderText = "Sensor Name"
        Me.clmSensorName.Items.AddRange(New Object() {"Precipitation", "Temperature", "Humidity", "Wind direction", "Wind speed", "Air Pressure", "Radiation", "Evaporation", "Soil Temp", "Soil Moisture", "Snow Level", "Water Level", "Surface Temp", "Battery Voltage", "Latitude", "Longitude", "Altitude", "Radiation RSG"})
        Me.clmSensorName.Name = "clmSensorName"
        Me.clmSensorName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmSensorName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.clmSensorName.Width = 200
        '
        'clmsensorUnit
        '
        Me.clmsensorUnit.HeaderText = "Unit"
        Me.clmsensorUnit.Items.AddRange(New Object() {"Celcius(C)", "Percent(%)", "Mili meter(mm)", "Meter per second(m/s)", "Degree(D)", "Hecto Pascal(hPa)", "Knot(Kt)", "Centi Meter(cm)", "Meter(m)", "Watt. Per Sqr. Meter(W/M2)", "Salinity(PSU)", "Second(S)", "Minute(M)", "Hour(H)", "Voltage(V)"})
        Me.clmsensorUnit.Name = "clmsensorUnit"
        Me.clmsensorUnit.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmsensorUnit.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.clmsensorUnit.Width = 150
        '
        'clmZeroing
        '
        Me.clmZeroing.HeaderText = "Zero Mode"
        Me.clmZeroing.Items.AddRange(New Object() {"0", "1"})
        Me.clmZeroing.Name = "clmZeroing"
        Me.clmZeroing.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.clmZeroing.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'clmFactor
        '
        Me.clmFactor.HeaderText = "Factor"
        Me.clmFactor.Name = "clmFactor"
        '
        'clmOffset
        '
        Me.clmOffset.HeaderText = "Offset"
        Me.clmOffset.Name = "clmOffset"
        '
        'btnWrite
        '
        Me.btnWrite.BackColor = System.Drawing.Color.Silver
        Me.btnWrite.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnWrite.ForeColor = System.Drawing.Color.Black
        Me.btnWrite.Location = New System.Drawing.Point(808, 308)
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Size = New System.Drawing.Size(121, 33)
        Me.btnWrite.TabIndex = 129
        Me.btnWrite.Text = "Write to Datalogger"
        Me.btnWrite.UseVisualStyleBackColor = False
        '
        'txttotalchannel
        '
        Me.txttotalchannel.Location = New System.Drawing.Point(537, 10)
        Me.txttotalchannel.Name = "txttotalchannel"
        Me.txttotalchannel.Size = New System.Drawing.Size(124, 20)
        Me.txttotalchannel.TabIndex = 128
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.ForeColor = System.Drawing.Color.Black
        Me.label8.Location = New System.Drawing.Point(461, 13)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(73, 14)
        Me.label8.TabIndex = 127
        Me.label8.Text = "Total Channel"
        '
        'txtserial
        '
        Me.txtserial.Location = New System.Drawing.Point(312, 10)
        Me.txtserial.MaxLength = 6
        Me.txtserial.Name = "txtserial"
        Me.txtserial.Size = New System.Drawing.Size(121, 20)
        Me.txtserial.TabIndex = 126
        '
        'label7
        '
        Me.label7.AutoSize = True
        Me.label7.ForeColor = System.Drawing.Color.Black
        Me.label7.Location = New System.Drawing.Point(248, 13)
        Me.label7.Name = "label7"
        Me.label7.Size = New System.Drawing.Size(60, 14)
        Me.label7.TabIndex = 125
        Me.label7.Text = "Serial Num."
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(80, 10)
        Me.txtName.MaxLength = 20
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(124, 20)
        Me.txtName.TabIndex = 124
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.ForeColor = System.Drawing.Color.Black
        Me.label5.Location = New System.Drawing.Point(6, 13)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(69, 14)
        Me.label5.TabIndex = 123
        Me.label5.Text = "Logger Name"
        '
        'btnRead
        '
        Me.btnRead.BackColor = System.Drawing.Color.Silver
        Me.btnRead.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRead.ForeColor = System.Drawing.Color.Black
        Me.btnRead.Location = New System.Drawing.Point(683, 308)
        Me.btnRead.Name = "btnRead"
        Me.btnRead.Size = New System.Drawing.Size(121, 33)
        Me.btnRead.TabIndex = 130
        Me.btnRead.Text = "Read from Datalogger"
        Me.btnRead.UseVisualStyleBackColor = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(945, 24)
        Me.MenuStrip1.TabIndex = 136
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(57, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(50, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'txtStatus
        '
        Me.txtStatus.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStatus.ForeColor = System.Drawing.Color.Black
        Me.txtStatus.Location = New System.Drawing.Point(9, 356)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(917, 144)
        Me.txtStatus.TabIndex = 137
        Me.txtStatus.Text = ""
        '
        'btnSaveconfig
        '
        Me.btnSaveconfig.BackColor = System.Drawing.Color.Silver
        Me.btnSaveconfig.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveconfig.ForeColor = System.Drawing.Color.Black
        Me.btnSaveconfig.Location = New System.Drawing.Point(9, 308)
        Me.btnSaveconfig.Name = "btnSaveconfig"
        Me.btnSaveconfig.Size = New System.Drawing.Size(121, 33)
        Me.btnSaveconfig.TabIndex = 139
        Me.btnSaveconfig.Text = "Export Config"
        Me.btnSaveconfig.UseVisualStyleBackColor = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TabControl1.Location = New System.Drawing.Point(0, 29)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(945, 536)
        Me.TabControl1.TabIndex = 140
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.WhiteSmoke
        Me.TabPage2.Controls.Add(Me.LabelLogCount)
        Me.TabPage2.Controls.Add(Me.lblstatus)
        Me.TabPage2.Controls.Add(Me.btncancel)
        Me.TabPage2.Controls.Add(Me.btnclearlogs)
        Me.TabPage2.Controls.Add(Me.txtReadlogStatus)
        Me.TabPage2.Controls.Add(Me.btnreadlog)
        Me.TabPage2.Controls.Add(Me.DGRD)
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(937, 509)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Station View"
        '
        'LabelLogCount
        '
        Me.LabelLogCount.AutoSize = True
        Me.LabelLogCount.Location = New System.Drawing.Point(805, 492)
        Me.LabelLogCount.Name = "LabelLogCount"
        Me.LabelLogCount.Size = New System.Drawing.Size(0, 14)
        Me.LabelLogCount.TabIndex = 31
        '
        'lblstatus
        '
        Me.lblstatus.AutoSize = True
        Me.lblstatus.Location = New System.Drawing.Point(293, 488)
        Me.lblstatus.Name = "lblstatus"
        Me.lblstatus.Size = New System.Drawing.Size(0, 14)
        Me.lblstatus.TabIndex = 29
        '
        'btncancel
        '
        Me.btncancel.BackColor = System.Drawing.Color.Silver
        Me.btncancel.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btncancel.ForeColor = System.Drawing.Color.Black
        Me.btncancel.Location = New System.Drawing.Point(786, 415)
        Me.btncancel.Name = "btncancel"
        Me.btncancel.Size = New System.Drawing.Size(143, 33)
        Me.btncancel.TabIndex = 28
        Me.btncancel.Text = "Cancel Read Logs"
        Me.btncancel.UseVisualStyleBackColor = False
        '
        'btnclearlogs
        '
        Me.btnclearlogs.BackColor = System.Drawing.Color.Silver
        Me.btnclearlogs.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnclearlogs.ForeColor = System.Drawing.Color.Black
        Me.btnclearlogs.Location = New System.Drawing.Point(786, 451)
        Me.btnclearlogs.Name = "btnclearlogs"
        Me.btnclearlogs.Size = New System.Drawing.Size(143, 33)
        Me.btnclearlogs.TabIndex = 27
        Me.btnclearlogs.Text = "Clear Logs"
        Me.btnclearlogs.UseVisualStyleBackColor = False
        '
        'txtReadlogStatus
        '
        Me.txtReadlogStatus.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReadlogStatus.Location = New System.Drawing.Point(8, 379)
        Me.txtReadlogStatus.Multiline = True
        Me.txtReadlogStatus.Name = "txtReadlogStatus"
        Me.txtReadlogStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtReadlogStatus.Size = New System.Drawing.Size(769, 105)
        Me.txtReadlogStatus.TabIndex = 26
        '
        'btnreadlog
        '
        Me.btnreadlog.BackColor = System.Drawing.Color.Silver
        Me.btnreadlog.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnreadlog.ForeColor = System.Drawing.Color.Black
        Me.btnreadlog.Location = New System.Drawing.Point(786, 379)
        Me.btnreadlog.Name = "btnreadlog"
        Me.btnreadlog.Size = New System.Drawing.Size(143, 33)
        Me.btnreadlog.TabIndex = 25
        Me.btnreadlog.Text = "Read Logs"
        Me.btnreadlog.UseVisualStyleBackColor = False
        '
        'DGRD
        '
        Me.DGRD.AllowUserToAddRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DGRD.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DGRD.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGRD.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ChannelName, Me.SensorValue, Me.MeasurementUnit, Me.LastValueUpdatedDateTime})
        Me.DGRD.Dock = System.Windows.Forms.DockStyle.Top
        Me.DGRD.Location = New System.Drawing.Point(3, 3)
        Me.DGRD.Name = "DGRD"
        Me.DGRD.ReadOnly = True
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DGRD.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DGRD.ShowCellErrors = False
        Me.DGRD.ShowCellToolTips = False
        Me.DGRD.ShowRowErrors = False
        Me.DGRD.Size = New System.Drawing.Size(931, 369)
        Me.DGRD.TabIndex = 23
        '
        'ChannelName
        '
        Me.ChannelName.HeaderText = "Channel Name"
        Me.ChannelName.Name = "ChannelName"
        Me.ChannelName.ReadOnly = True
        Me.ChannelName.Width = 230
        '
        'SensorValue
        '
        Me.SensorValue.HeaderText = "Sensor Value"
        Me.SensorValue.Name = "SensorValue"
        Me.SensorValue.ReadOnly = True
        Me.SensorValue.Width = 150
        '
        'MeasurementUnit
        '
        Me.MeasurementUnit.HeaderText = "Measurement Unit"
        Me.MeasurementUnit.Name = "MeasurementUnit"
        Me.MeasurementUnit.ReadOnly = True
        Me.MeasurementUnit.Width = 200
        '
        'LastValueUpdatedDateTime
        '
        Me.LastValueUpdatedDateTime.HeaderText = "Last Value Updated DateTime"
        Me.LastValueUpdatedDateTime.Name = "LastValueUpdatedDateTime"
        Me.LastValueUpdatedDateTime.ReadOnly = True
        Me.LastValueUpdatedDateTime.Width = 300
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.DataGridViewDL400)
        Me.TabPage1.Controls.Add(Me.CheckBoxsynchdatetime)
        Me.TabPage1.Controls.Add(Me.DateTimePickerSynch)
        Me.TabPage1.Controls.Add(Me.txtscan)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.txtModel)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.txtvendor)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.txtadress)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.txtLoggerversion)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.cboInterval)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.btnImportConfig)
        Me.TabPage1.Controls.Add(Me.txtName)
        Me.TabPage1.Controls.Add(Me.btnSaveconfig)
        Me.TabPage1.Controls.Add(Me.btnRead)
        Me.TabPage1.Controls.Add(Me.label5)
        Me.TabPage1.Controls.Add(Me.txtStatus)
        Me.TabPage1.Controls.Add(Me.label7)
        Me.TabPage1.Controls.Add(Me.txtserial)
        Me.TabPage1.Controls.Add(Me.DGWDiscription)
        Me.TabPage1.Controls.Add(Me.label8)
        Me.TabPage1.Controls.Add(Me.txttotalchannel)
        Me.TabPage1.Controls.Add(Me.btnWrite)
        Me.TabPage1.ForeColor = System.Drawing.Color.Black
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(937, 509)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Logger Config"
        '
        'DataGridViewDL400
        '
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DataGridViewDL400.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewDL400.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewDL400.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewComboBoxColumn1, Me.DataGridViewComboBoxColumn2, Me.DataGridViewComboBoxColumn3, Me.DataGridViewComboBoxColumn4, Me.Formula, Me.OutputType, Me.OutputID, Me.OutputFormula, Me.ChannelStatus})
        Me.DataGridViewDL400.Location = New System.Drawing.Point(12, 82)
        Me.DataGridViewDL400.Name = "DataGridViewDL400"
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DataGridViewDL400.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewDL400.Size = New System.Drawing.Size(917, 220)
        Me.DataGridViewDL400.TabIndex = 159
        '
        'DataGridViewComboBoxColumn1
        '
        Me.DataGridViewComboBoxColumn1.HeaderText = "channel address"
        Me.DataGridViewComboBoxColumn1.Items.AddRange(New Object() {"00", "01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"})
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        Me.DataGridViewComboBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewComboBoxColumn1.Width = 120
        '
        'DataGridViewComboBoxColumn2
        '
        Me.DataGridViewComboBoxColumn2.HeaderText = "Sensor Name"
        Me.DataGridViewComboBoxColumn2.Items.AddRange(New Object() {"Precipitation", "Temperature", "Humidity", "Wind direction", "Wind speed", "Air Pressure", "Radiation", "Evaporation", "Soil Temp", "Soil Moisture", "Snow Level", "Water Level", "Surface Temp", "Battery Voltage", "Latitude", "Longitude", "Altitude", "Radiation RSG"})
        Me.DataGridViewComboBoxColumn2.Name = "DataGridViewComboBoxColumn2"
        Me.DataGridViewComboBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewComboBoxColumn2.Width = 200
        '
        'DataGridViewComboBoxColumn3
        '
        Me.DataGridViewComboBoxColumn3.HeaderText = "Unit"
        Me.DataGridViewComboBoxColumn3.Items.AddRange(New Object() {"Celcius(C)", "Percent(%)", "Mili meter(mm)", "Meter per second(m/s)", "Degree(D)", "Hecto Pascal(hPa)", "Knot(Kt)", "Centi Meter(cm)", "Meter(m)", "Watt. Per Sqr. Meter(W/M2)", "Salinity(PSU)", "Second(S)", "Minute(M)", "Hour(H)", "Voltage(V)"})
        Me.DataGridViewComboBoxColumn3.Name = "DataGridViewComboBoxColumn3"
        Me.DataGridViewComboBoxColumn3.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewComboBoxColumn3.Width = 150
        '
        'DataGridViewComboBoxColumn4
        '
        Me.DataGridViewComboBoxColumn4.HeaderText = "Zero Mode"
        Me.DataGridViewComboBoxColumn4.Items.AddRange(New Object() {"0", "1"})
        Me.DataGridViewComboBoxColumn4.Name = "DataGridViewComboBoxColumn4"
        Me.DataGridViewComboBoxColumn4.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'Formula
        '
        Me.Formula.HeaderText = "Formula"
        Me.Formula.Name = "Formula"
        '
        'OutputType
        '
        Me.OutputType.HeaderText = "Output Type"
        Me.OutputType.Name = "OutputType"
        '
        'OutputID
        '
        Me.OutputID.HeaderText = "Output ID"
        Me.OutputID.Name = "OutputID"
        '
        'OutputFormula
        '
        Me.OutputFormula.HeaderText = "Output Formula"
        Me.OutputFormula.Name = "OutputFormula"
        '
        'ChannelStatus
        '
        Me.ChannelStatus.HeaderText = "Channel Status"
        Me.ChannelStatus.Name = "ChannelStatus"
        '
        'CheckBoxsynchdatetime
        '
        Me.CheckBoxsynchdatetime.AutoSize = True
        Me.CheckBoxsynchdatetime.Checked = True
        Me.CheckBoxsynchdatetime.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxsynchdatetime.Location = New System.Drawing.Point(684, 13)
        Me.CheckBoxsynchdatetime.Name = "CheckBoxsynchdatetime"
        Me.CheckBoxsynchdatetime.Size = New System.Drawing.Size(100, 18)
        Me.CheckBoxsynchdatetime.TabIndex = 158
        Me.CheckBoxsynchdatetime.Text = "PC Synchronize"
        Me.CheckBoxsynchdatetime.UseVisualStyleBackColor = True
        '
        'DateTimePickerSynch
        '
        Me.DateTimePickerSynch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DateTimePickerSynch.CustomFormat = "yyyy/MM/dd HH:mm:ss"
        Me.DateTimePickerSynch.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerSynch.Location = New System.Drawing.Point(785, 11)
        Me.DateTimePickerSynch.Name = "DateTimePickerSynch"
        Me.DateTimePickerSynch.Size = New System.Drawing.Size(142, 20)
        Me.DateTimePickerSynch.TabIndex = 157
        '
        'txtscan
        '
        Me.txtscan.Location = New System.Drawing.Point(720, 50)
        Me.txtscan.Name = "txtscan"
        Me.txtscan.Size = New System.Drawing.Size(43, 20)
        Me.txtscan.TabIndex = 156
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(517, 53)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(36, 14)
        Me.Label12.TabIndex = 154
        Me.Label12.Text = "Model"
        '
        'txtModel
        '
        Me.txtModel.Location = New System.Drawing.Point(555, 50)
        Me.txtModel.Name = "txtModel"
        Me.txtModel.Size = New System.Drawing.Size(66, 20)
        Me.txtModel.TabIndex = 155
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(371, 53)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(39, 14)
        Me.Label10.TabIndex = 152
        Me.Label10.Text = "Vendor"
        '
        'txtvendor
        '
        Me.txtvendor.Enabled = False
        Me.txtvendor.Location = New System.Drawing.Point(411, 50)
        Me.txtvendor.MaxLength = 6
        Me.txtvendor.Name = "txtvendor"
        Me.txtvendor.Size = New System.Drawing.Size(77, 20)
        Me.txtvendor.TabIndex = 153
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(838, 53)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(42, 14)
        Me.Label9.TabIndex = 150
        Me.Label9.Text = "Address"
        '
        'txtadress
        '
        Me.txtadress.Location = New System.Drawing.Point(880, 50)
        Me.txtadress.Name = "txtadress"
        Me.txtadress.Size = New System.Drawing.Size(47, 20)
        Me.txtadress.TabIndex = 151
        Me.txtadress.Text = "01"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(766, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(51, 14)
        Me.Label4.TabIndex = 149
        Me.Label4.Text = "Second(s)"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(651, 53)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 14)
        Me.Label6.TabIndex = 147
        Me.Label6.Text = "Scan interval"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(179, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(76, 14)
        Me.Label3.TabIndex = 144
        Me.Label3.Text = "Logger Version"
        '
        'txtLoggerversion
        '
        Me.txtLoggerversion.Enabled = False
        Me.txtLoggerversion.Location = New System.Drawing.Point(258, 50)
        Me.txtLoggerversion.MaxLength = 6
        Me.txtLoggerversion.Name = "txtLoggerversion"
        Me.txtLoggerversion.Size = New System.Drawing.Size(95, 20)
        Me.txtLoggerversion.TabIndex = 145
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(117, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 14)
        Me.Label2.TabIndex = 143
        Me.Label2.Text = "Min(s)"
        '
        'cboInterval
        '
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.FormattingEnabled = True
        Me.cboInterval.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "15", "20", "30", "40", "50", "60"})
        Me.cboInterval.Location = New System.Drawing.Point(72, 49)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(44, 22)
        Me.cboInterval.TabIndex = 142
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(6, 53)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 14)
        Me.Label1.TabIndex = 141
        Me.Label1.Text = "Log interval"
        '
        'btnImportConfig
        '
        Me.btnImportConfig.BackColor = System.Drawing.Color.Silver
        Me.btnImportConfig.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnImportConfig.ForeColor = System.Drawing.Color.Black
        Me.btnImportConfig.Location = New System.Drawing.Point(134, 308)
        Me.btnImportConfig.Name = "btnImportConfig"
        Me.btnImportConfig.Size = New System.Drawing.Size(121, 33)
        Me.btnImportConfig.TabIndex = 140
        Me.btnImportConfig.Text = "Import Config"
        Me.btnImportConfig.UseVisualStyleBackColor = False
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.btnNow)
        Me.TabPage3.Controls.Add(Me.txtdt)
        Me.TabPage3.Controls.Add(Me.btnReadEDT)
        Me.TabPage3.Controls.Add(Me.txtwmocode)
        Me.TabPage3.Controls.Add(Me.btnCancelread)
        Me.TabPage3.Controls.Add(Me.btnReadlogs)
        Me.TabPage3.Controls.Add(Me.txtstatusREad)
        Me.TabPage3.Location = New System.Drawing.Point(4, 23)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(937, 509)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Only Read log"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'btnNow
        '
        Me.btnNow.Location = New System.Drawing.Point(404, 476)
        Me.btnNow.Name = "btnNow"
        Me.btnNow.Size = New System.Drawing.Size(43, 23)
        Me.btnNow.TabIndex = 6
        Me.btnNow.Text = "Now"
        Me.btnNow.UseVisualStyleBackColor = True
        '
        'txtdt
        '
        Me.txtdt.Location = New System.Drawing.Point(235, 478)
        Me.txtdt.Name = "txtdt"
        Me.txtdt.Size = New System.Drawing.Size(163, 20)
        Me.txtdt.TabIndex = 5
        '
        'btnReadEDT
        '
        Me.btnReadEDT.Location = New System.Drawing.Point(132, 477)
        Me.btnReadEDT.Name = "btnReadEDT"
        Me.btnReadEDT.Size = New System.Drawing.Size(97, 23)
        Me.btnReadEDT.TabIndex = 4
        Me.btnReadEDT.Text = "Read Logs from"
        Me.btnReadEDT.UseVisualStyleBackColor = True
        '
        'txtwmocode
        '
        Me.txtwmocode.Location = New System.Drawing.Point(8, 23)
        Me.txtwmocode.Name = "txtwmocode"
        Me.txtwmocode.Size = New System.Drawing.Size(100, 20)
        Me.txtwmocode.TabIndex = 3
        '
        'btnCancelread
        '
        Me.btnCancelread.Location = New System.Drawing.Point(854, 479)
        Me.btnCancelread.Name = "btnCancelread"
        Me.btnCancelread.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelread.TabIndex = 2
        Me.btnCancelread.Text = "Cancel"
        Me.btnCancelread.UseVisualStyleBackColor = True
        '
        'btnReadlogs
        '
        Me.btnReadlogs.Location = New System.Drawing.Point(8, 477)
        Me.btnReadlogs.Name = "btnReadlogs"
        Me.btnReadlogs.Size = New System.Drawing.Size(75, 23)
        Me.btnReadlogs.TabIndex = 1
        Me.btnReadlogs.Text = "Read Logs"
        Me.btnReadlogs.UseVisualStyleBackColor = True
        '
        'txtstatusREad
        '
        Me.txtstatusREad.Location = New System.Drawing.Point(8, 49)
        Me.txtstatusREad.Multiline = True
        Me.txtstatusREad.Name = "txtstatusREad"
        Me.txtstatusREad.Size = New System.Drawing.Size(921, 413)
        Me.txtstatusREad.TabIndex = 0
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(945, 565)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Galridex V2.6"
        CType(Me.DGWDiscription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.DGRD, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.DataGridViewDL400, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
