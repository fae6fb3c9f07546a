<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditExchange
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdAdd As System.Windows.Forms.Button
	Public WithEvents cmdEdit As System.Windows.Forms.Button
	Public WithEvents cmdDelete As System.Windows.Forms.Button
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdSave As System.Windows.Forms.Button
	Public WithEvents cmbDailyBarsInWeekend As System.Windows.Forms.ComboBox
	Public WithEvents cmbTimeZone As System.Windows.Forms.ComboBox
	Public WithEvents txtSymbolSuffix As System.Windows.Forms.TextBox
	Public WithEvents cmbCountry As System.Windows.Forms.ComboBox
	Public WithEvents txtName As System.Windows.Forms.TextBox
	Public WithEvents txtItemsTraded As System.Windows.Forms.TextBox
	Public WithEvents txtType As System.Windows.Forms.TextBox
	Public WithEvents txtDescription As System.Windows.Forms.TextBox
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents lblNumSessions As System.Windows.Forms.Label
	Public WithEvents lblTimeZone As System.Windows.Forms.Label
	Public WithEvents lblSessionCount As System.Windows.Forms.Label
	Public WithEvents lblItemsTraded As System.Windows.Forms.Label
	Public WithEvents lblExchangeType As System.Windows.Forms.Label
	Public WithEvents lblExchangeDescription As System.Windows.Forms.Label
	Public WithEvents lblExchangeName As System.Windows.Forms.Label
	Public WithEvents fraGeneralInformation As System.Windows.Forms.GroupBox
	Friend WithEvents tdbSessions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Public WithEvents txtTickSize As System.Windows.Forms.TextBox
	Public WithEvents txtPriceModifier As System.Windows.Forms.TextBox
	Public WithEvents Label6 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditExchange))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.cmbCountry = New System.Windows.Forms.ComboBox()
		Me.txtPriceModifier = New System.Windows.Forms.TextBox()
		Me.Frame1 = New System.Windows.Forms.GroupBox()
		Me.tdbSessions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.cmdAdd = New System.Windows.Forms.Button()
		Me.cmdEdit = New System.Windows.Forms.Button()
		Me.cmdDelete = New System.Windows.Forms.Button()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cmdSave = New System.Windows.Forms.Button()
		Me.fraGeneralInformation = New System.Windows.Forms.GroupBox()
		Me.txtTickSize = New System.Windows.Forms.TextBox()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.cmbDailyBarsInWeekend = New System.Windows.Forms.ComboBox()
		Me.cmbTimeZone = New System.Windows.Forms.ComboBox()
		Me.txtSymbolSuffix = New System.Windows.Forms.TextBox()
		Me.txtName = New System.Windows.Forms.TextBox()
		Me.txtItemsTraded = New System.Windows.Forms.TextBox()
		Me.txtType = New System.Windows.Forms.TextBox()
		Me.txtDescription = New System.Windows.Forms.TextBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.lblNumSessions = New System.Windows.Forms.Label()
		Me.lblTimeZone = New System.Windows.Forms.Label()
		Me.lblSessionCount = New System.Windows.Forms.Label()
		Me.lblItemsTraded = New System.Windows.Forms.Label()
		Me.lblExchangeType = New System.Windows.Forms.Label()
		Me.lblExchangeDescription = New System.Windows.Forms.Label()
		Me.lblExchangeName = New System.Windows.Forms.Label()
		Me.Frame1.SuspendLayout()
		CType(Me.tdbSessions, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.fraGeneralInformation.SuspendLayout()
		Me.SuspendLayout()
		'
		'cmbCountry
		'
		Me.cmbCountry.BackColor = System.Drawing.SystemColors.Window
		Me.cmbCountry.CausesValidation = False
		Me.cmbCountry.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbCountry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbCountry.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbCountry.Items.AddRange(New Object() {"AD - ANDORRA", "AE - UNITED ARAB EMIRATES", "AF - AFGHANISTAN", "AG - ANTIGUA AND BARBUDA", "AI - ANGUILLA", "AL - ALBANIA", "AM - ARMENIA", "AN - NETHERLANDS ANTILLES", "AO - ANGOLA", "AQ - ANTARCTICA", _
			"AR - ARGENTINA", "AS - AMERICAN SAMOA", "AT - AUSTRIA", "AU - AUSTRALIA", "AW - ARUBA", "AZ - AZERBAIJAN", "BA - BOSNIA AND HERZEGOWINA", "BB - BARBADOS", "BD - BANGLADESH", "BE - BELGIUM", _
			"BF - BURKINA FASO", "BG - BULGARIA", "BH - BAHRAIN", "BI - BURUNDI", "BJ - BENIN", "BM - BERMUDA", "BN - BRUNEI DARUSSALAM", "BO - BOLIVIA", "BR - BRAZIL", "BS - BAHAMAS", _
			"BT - BHUTAN", "BV - BOUVET ISLAND", "BW - BOTSWANA", "BY - BELARUS", "BZ - BELIZE", "CA - CANADA", "CC - COCOS (KEELING) ISLANDS", "CD - CONGO, THE DEMOCRATIC REPUBLIC OF THE", "CF - CENTRAL AFRICAN REPUBLIC", "CG - CONGO", _
			"CH - SWITZERLAND", "CI - COTE D'IVOIRE", "CK - COOK ISLANDS", "CL - CHILE", "CM - CAMEROON", "CN - CHINA", "CO - COLOMBIA", "CR - COSTA RICA", "CU - CUBA", "CV - CAPE VERDE", _
			"CX - CHRISTMAS ISLAND", "CY - CYPRUS", "CZ - CZECH REPUBLIC", "DE - GERMANY", "DJ - DJIBOUTI", "DK - DENMARK", "DM - DOMINICA", "DO - DOMINICAN REPUBLIC", "DZ - ALGERIA", "EC - ECUADOR", _
			"EE - ESTONIA", "EG - EGYPT", "EH - WESTERN SAHARA", "ER - ERITREA", "ES - SPAIN", "ET - ETHIOPIA", "FI - FINLAND", "FJ - FIJI", "FK - FALKLAND ISLANDS (MALVINAS)", "FM - MICRONESIA, FEDERATED STATES OF", _
			"FO - FAROE ISLANDS", "FR - FRANCE", "FX - FRANCE, METROPOLITAN", "GA - GABON", "GB - UNITED KINGDOM", "GD - GRENADA", "GE - GEORGIA", "GF - FRENCH GUIANA", "GH - GHANA", "GI - GIBRALTAR", _
			"GL - GREENLAND", "GM - GAMBIA", "GN - GUINEA", "GP - GUADELOUPE", "GQ - EQUATORIAL GUINEA", "GR - GREECE", "GS - SOUTH GEORGIA AND THE SOUTH SANDWICH ISLANDS", "GT - GUATEMALA", "GU - GUAM", "GW - GUINEA-BISSAU", _
			"GY - GUYANA", "HK - HONG KONG", "HM - HEARD AND MC DONALD ISLANDS", "HN - HONDURAS", "HR - CROATIA (local name: Hrvatska)", "HT - HAITI", "HU - HUNGARY", "ID - INDONESIA", "IE - IRELAND", "IL - ISRAEL", _
			"IN - INDIA", "IO - BRITISH INDIAN OCEAN TERRITORY", "IQ - IRAQ", "IR - IRAN (ISLAMIC REPUBLIC OF)", "IS - ICELAND", "IT - ITALY", "JM - JAMAICA", "JO - JORDAN", "JP - JAPAN", "KE - KENYA", _
			"KG - KYRGYZSTAN", "KH - CAMBODIA", "KI - KIRIBATI", "KM - COMOROS", "KN - SAINT KITTS AND NEVIS", "KP - KOREA, DEMOCRATIC PEOPLE'S REPUBLIC OF", "KR - KOREA, REPUBLIC OF", "KW - KUWAIT", "KY - CAYMAN ISLANDS", "KZ - KAZAKHSTAN", _
			"LA - LAO PEOPLE'S DEMOCRATIC REPUBLIC", "LB - LEBANON", "LC - SAINT LUCIA", "LI - LIECHTENSTEIN", "LK - SRI LANKA", "LR - LIBERIA", "LS - LESOTHO", "LT - LITHUANIA", "LU - LUXEMBOURG", "LV - LATVIA", _
			"LY - LIBYAN ARAB JAMAHIRIYA", "MA - MOROCCO", "MC - MONACO", "MD - MOLDOVA, REPUBLIC OF", "MG - MADAGASCAR", "MH - MARSHALL ISLANDS", "MK - MACEDONIA, THE FORMER YUGOSLAV REPUBLIC OF", "ML - MALI", "MM - MYANMAR", "MN - MONGOLIA", _
			"MO - MACAU", "MP - NORTHERN MARIANA ISLANDS", "MQ - MARTINIQUE", "MR - MAURITANIA", "MS - MONTSERRAT", "MT - MALTA", "MU - MAURITIUS", "MV - MALDIVES", "MW - MALAWI", "MX - MEXICO", _
			"MY - MALAYSIA", "MZ - MOZAMBIQUE", "NA - NAMIBIA", "NC - NEW CALEDONIA", "NE - NIGER", "NF - NORFOLK ISLAND", "NG - NIGERIA", "NI - NICARAGUA", "NL - NETHERLANDS", "NO - NORWAY", _
			"NP - NEPAL", "NR - NAURU", "NU - NIUE", "NZ - NEW ZEALAND", "OM - OMAN", "PA - PANAMA", "PE - PERU", "PF - FRENCH POLYNESIA", "PG - PAPUA NEW GUINEA", "PH - PHILIPPINES", _
			"PK - PAKISTAN", "PL - POLAND", "PM - ST. PIERRE AND MIQUELON", "PN - PITCAIRN", "PR - PUERTO RICO", "PS - PALESTINIAN TERRITORY, OCCUPIED", "PT - PORTUGAL", "PW - PALAU", "PY - PARAGUAY", "QA - QATAR", _
			"RE - REUNION", "RO - ROMANIA", "RU - RUSSIAN FEDERATION", "RW - RWANDA", "SA - SAUDI ARABIA", "SB - SOLOMON ISLANDS", "SC - SEYCHELLES", "SD - SUDAN", "SE - SWEDEN", "SG - SINGAPORE", _
			"SH - ST. HELENA", "SI - SLOVENIA", "SJ - SVALBARD AND JAN MAYEN ISLANDS", "SK - SLOVAKIA (Slovak Republic)", "SL - SIERRA LEONE", "SM - SAN MARINO", "SN - SENEGAL", "SO - SOMALIA", "SR - SURINAME", "ST - SAO TOME AND PRINCIPE", _
			"SV - EL SALVADOR", "SY - SYRIAN ARAB REPUBLIC", "SZ - SWAZILAND", "TC - TURKS AND CAICOS ISLANDS", "TD - CHAD", "TF - FRENCH SOUTHERN TERRITORIES", "TG - TOGO", "TH - THAILAND", "TJ - TAJIKISTAN", "TK - TOKELAU", _
			"TM - TURKMENISTAN", "TN - TUNISIA", "TO - TONGA", "TP - EAST TIMOR", "TR - TURKEY", "TT - TRINIDAD AND TOBAGO", "TV - TUVALU", "TW - TAIWAN, PROVINCE OF CHINA", "TZ - TANZANIA, UNITED REPUBLIC OF", "UA - UKRAINE", _
			"UG - UGANDA", "UM - UNITED STATES MINOR OUTLYING ISLANDS", "US - UNITED STATES", "UY - URUGUAY", "UZ - UZBEKISTAN", "VA - HOLY SEE (VATICAN CITY STATE)", "VC - SAINT VINCENT AND THE GRENADINES", "VE - VENEZUELA", "VG - VIRGIN ISLANDS (BRITISH)", "VI - VIRGIN ISLANDS (U.S.)", _
			"VN - VIET NAM", "VU - VANUATU", "WF - WALLIS AND FUTUNA ISLANDS", "WS - SAMOA", "YE - YEMEN", "YT - MAYOTTE", "YU - YUGOSLAVIA", "ZA - SOUTH AFRICA", "ZM - ZAMBIA", "ZW - ZIMBABWE"})
		Me.cmbCountry.Location = New System.Drawing.Point(160, 45)
		Me.cmbCountry.Name = "cmbCountry"
		Me.cmbCountry.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbCountry.Size = New System.Drawing.Size(135, 22)
		Me.cmbCountry.Sorted = True
		Me.cmbCountry.TabIndex = 4
		Me.ToolTip1.SetToolTip(Me.cmbCountry, "Please select the proper country")
		'
		'txtPriceModifier
		'
		Me.txtPriceModifier.AcceptsReturn = True
		Me.txtPriceModifier.BackColor = System.Drawing.SystemColors.Window
		Me.txtPriceModifier.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtPriceModifier.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtPriceModifier.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtPriceModifier.Location = New System.Drawing.Point(161, 216)
		Me.txtPriceModifier.MaxLength = 0
		Me.txtPriceModifier.Name = "txtPriceModifier"
		Me.txtPriceModifier.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtPriceModifier.Size = New System.Drawing.Size(135, 20)
		Me.txtPriceModifier.TabIndex = 18
		Me.ToolTip1.SetToolTip(Me.txtPriceModifier, "Please enter value between 0 and 1 Million. It cann't be 0. Maximum is 1 Million.")
		'
		'Frame1
		'
		Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.tdbSessions)
		Me.Frame1.Controls.Add(Me.cmdAdd)
		Me.Frame1.Controls.Add(Me.cmdEdit)
		Me.Frame1.Controls.Add(Me.cmdDelete)
		Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(320, 8)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(296, 335)
		Me.Frame1.TabIndex = 21
		Me.Frame1.TabStop = False
		Me.Frame1.Text = "Trading Sessions"
		'
		'tdbSessions
		'
		Me.tdbSessions.AllowColMove = False
		Me.tdbSessions.AllowColSelect = False
		Me.tdbSessions.AllowFilter = False
		Me.tdbSessions.AllowRowSelect = False
		Me.tdbSessions.AllowUpdate = False
		Me.tdbSessions.AllowUpdateOnBlur = False
		Me.tdbSessions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tdbSessions.ExtendRightColumn = True
		Me.tdbSessions.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbSessions.Images.Add(CType(resources.GetObject("tdbSessions.Images"), System.Drawing.Image))
		Me.tdbSessions.Location = New System.Drawing.Point(8, 16)
		Me.tdbSessions.Name = "tdbSessions"
		Me.tdbSessions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbSessions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbSessions.PreviewInfo.ZoomFactor = 75.0R
		Me.tdbSessions.PrintInfo.PageSettings = CType(resources.GetObject("tdbSessions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbSessions.RecordSelectors = False
		Me.tdbSessions.Size = New System.Drawing.Size(281, 273)
		Me.tdbSessions.TabIndex = 21
		Me.tdbSessions.Text = "Pending Alerts"
		Me.tdbSessions.PropBag = resources.GetString("tdbSessions.PropBag")
		'
		'cmdAdd
		'
		Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
		Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAdd.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAdd.Location = New System.Drawing.Point(48, 299)
		Me.cmdAdd.Name = "cmdAdd"
		Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAdd.Size = New System.Drawing.Size(67, 25)
		Me.cmdAdd.TabIndex = 18
		Me.cmdAdd.Text = "Add"
		Me.cmdAdd.UseVisualStyleBackColor = False
		'
		'cmdEdit
		'
		Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdEdit.BackColor = System.Drawing.SystemColors.Control
		Me.cmdEdit.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdEdit.Enabled = False
		Me.cmdEdit.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdEdit.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdEdit.Location = New System.Drawing.Point(120, 299)
		Me.cmdEdit.Name = "cmdEdit"
		Me.cmdEdit.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdEdit.Size = New System.Drawing.Size(67, 25)
		Me.cmdEdit.TabIndex = 19
		Me.cmdEdit.Text = "Edit"
		Me.cmdEdit.UseVisualStyleBackColor = False
		'
		'cmdDelete
		'
		Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdDelete.BackColor = System.Drawing.SystemColors.Control
		Me.cmdDelete.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdDelete.Enabled = False
		Me.cmdDelete.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdDelete.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdDelete.Location = New System.Drawing.Point(200, 299)
		Me.cmdDelete.Name = "cmdDelete"
		Me.cmdDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdDelete.Size = New System.Drawing.Size(67, 25)
		Me.cmdDelete.TabIndex = 20
		Me.cmdDelete.Text = "Delete"
		Me.cmdDelete.UseVisualStyleBackColor = False
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(536, 352)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(76, 25)
		Me.cmdCancel.TabIndex = 23
		Me.cmdCancel.Text = "&Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = False
		'
		'cmdSave
		'
		Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdSave.BackColor = System.Drawing.SystemColors.Control
		Me.cmdSave.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdSave.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.cmdSave.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdSave.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdSave.Location = New System.Drawing.Point(452, 352)
		Me.cmdSave.Name = "cmdSave"
		Me.cmdSave.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdSave.Size = New System.Drawing.Size(76, 25)
		Me.cmdSave.TabIndex = 22
		Me.cmdSave.Text = "&Save"
		Me.cmdSave.UseVisualStyleBackColor = False
		'
		'fraGeneralInformation
		'
		Me.fraGeneralInformation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraGeneralInformation.BackColor = System.Drawing.SystemColors.Control
		Me.fraGeneralInformation.Controls.Add(Me.txtPriceModifier)
		Me.fraGeneralInformation.Controls.Add(Me.txtTickSize)
		Me.fraGeneralInformation.Controls.Add(Me.Label6)
		Me.fraGeneralInformation.Controls.Add(Me.Label5)
		Me.fraGeneralInformation.Controls.Add(Me.cmbDailyBarsInWeekend)
		Me.fraGeneralInformation.Controls.Add(Me.cmbTimeZone)
		Me.fraGeneralInformation.Controls.Add(Me.txtSymbolSuffix)
		Me.fraGeneralInformation.Controls.Add(Me.cmbCountry)
		Me.fraGeneralInformation.Controls.Add(Me.txtName)
		Me.fraGeneralInformation.Controls.Add(Me.txtItemsTraded)
		Me.fraGeneralInformation.Controls.Add(Me.txtType)
		Me.fraGeneralInformation.Controls.Add(Me.txtDescription)
		Me.fraGeneralInformation.Controls.Add(Me.Label4)
		Me.fraGeneralInformation.Controls.Add(Me.Label3)
		Me.fraGeneralInformation.Controls.Add(Me.Label2)
		Me.fraGeneralInformation.Controls.Add(Me.Label1)
		Me.fraGeneralInformation.Controls.Add(Me.lblNumSessions)
		Me.fraGeneralInformation.Controls.Add(Me.lblTimeZone)
		Me.fraGeneralInformation.Controls.Add(Me.lblSessionCount)
		Me.fraGeneralInformation.Controls.Add(Me.lblItemsTraded)
		Me.fraGeneralInformation.Controls.Add(Me.lblExchangeType)
		Me.fraGeneralInformation.Controls.Add(Me.lblExchangeDescription)
		Me.fraGeneralInformation.Controls.Add(Me.lblExchangeName)
		Me.fraGeneralInformation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.fraGeneralInformation.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraGeneralInformation.Location = New System.Drawing.Point(8, 8)
		Me.fraGeneralInformation.Name = "fraGeneralInformation"
		Me.fraGeneralInformation.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraGeneralInformation.Size = New System.Drawing.Size(304, 335)
		Me.fraGeneralInformation.TabIndex = 0
		Me.fraGeneralInformation.TabStop = False
		Me.fraGeneralInformation.Text = "General Information"
		'
		'txtTickSize
		'
		Me.txtTickSize.AcceptsReturn = True
		Me.txtTickSize.BackColor = System.Drawing.SystemColors.Window
		Me.txtTickSize.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtTickSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtTickSize.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtTickSize.Location = New System.Drawing.Point(161, 192)
		Me.txtTickSize.MaxLength = 0
		Me.txtTickSize.Name = "txtTickSize"
		Me.txtTickSize.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtTickSize.Size = New System.Drawing.Size(135, 20)
		Me.txtTickSize.TabIndex = 16
		'
		'Label6
		'
		Me.Label6.BackColor = System.Drawing.SystemColors.Control
		Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label6.Location = New System.Drawing.Point(9, 218)
		Me.Label6.Name = "Label6"
		Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label6.Size = New System.Drawing.Size(146, 17)
		Me.Label6.TabIndex = 17
		Me.Label6.Text = "Price Modifier:"
		'
		'Label5
		'
		Me.Label5.BackColor = System.Drawing.SystemColors.Control
		Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label5.Location = New System.Drawing.Point(9, 194)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(73, 17)
		Me.Label5.TabIndex = 15
		Me.Label5.Text = "Tick Size:"
		'
		'cmbDailyBarsInWeekend
		'
		Me.cmbDailyBarsInWeekend.BackColor = System.Drawing.SystemColors.Window
		Me.cmbDailyBarsInWeekend.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbDailyBarsInWeekend.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbDailyBarsInWeekend.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbDailyBarsInWeekend.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbDailyBarsInWeekend.Location = New System.Drawing.Point(160, 167)
		Me.cmbDailyBarsInWeekend.Name = "cmbDailyBarsInWeekend"
		Me.cmbDailyBarsInWeekend.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbDailyBarsInWeekend.Size = New System.Drawing.Size(136, 22)
		Me.cmbDailyBarsInWeekend.TabIndex = 14
		'
		'cmbTimeZone
		'
		Me.cmbTimeZone.BackColor = System.Drawing.SystemColors.Window
		Me.cmbTimeZone.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbTimeZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbTimeZone.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbTimeZone.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbTimeZone.Location = New System.Drawing.Point(95, 71)
		Me.cmbTimeZone.Name = "cmbTimeZone"
		Me.cmbTimeZone.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbTimeZone.Size = New System.Drawing.Size(200, 22)
		Me.cmbTimeZone.TabIndex = 6
		'
		'txtSymbolSuffix
		'
		Me.txtSymbolSuffix.AcceptsReturn = True
		Me.txtSymbolSuffix.BackColor = System.Drawing.SystemColors.Window
		Me.txtSymbolSuffix.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtSymbolSuffix.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtSymbolSuffix.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtSymbolSuffix.Location = New System.Drawing.Point(160, 240)
		Me.txtSymbolSuffix.MaxLength = 0
		Me.txtSymbolSuffix.Name = "txtSymbolSuffix"
		Me.txtSymbolSuffix.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtSymbolSuffix.Size = New System.Drawing.Size(136, 20)
		Me.txtSymbolSuffix.TabIndex = 20
		'
		'txtName
		'
		Me.txtName.AcceptsReturn = True
		Me.txtName.BackColor = System.Drawing.SystemColors.Window
		Me.txtName.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtName.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtName.Location = New System.Drawing.Point(160, 20)
		Me.txtName.MaxLength = 0
		Me.txtName.Name = "txtName"
		Me.txtName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtName.Size = New System.Drawing.Size(135, 20)
		Me.txtName.TabIndex = 2
		'
		'txtItemsTraded
		'
		Me.txtItemsTraded.AcceptsReturn = True
		Me.txtItemsTraded.BackColor = System.Drawing.SystemColors.Window
		Me.txtItemsTraded.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtItemsTraded.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtItemsTraded.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtItemsTraded.Location = New System.Drawing.Point(160, 144)
		Me.txtItemsTraded.MaxLength = 0
		Me.txtItemsTraded.Name = "txtItemsTraded"
		Me.txtItemsTraded.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtItemsTraded.Size = New System.Drawing.Size(135, 20)
		Me.txtItemsTraded.TabIndex = 12
		'
		'txtType
		'
		Me.txtType.AcceptsReturn = True
		Me.txtType.BackColor = System.Drawing.SystemColors.Window
		Me.txtType.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtType.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtType.Location = New System.Drawing.Point(160, 120)
		Me.txtType.MaxLength = 0
		Me.txtType.Name = "txtType"
		Me.txtType.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtType.Size = New System.Drawing.Size(135, 20)
		Me.txtType.TabIndex = 10
		'
		'txtDescription
		'
		Me.txtDescription.AcceptsReturn = True
		Me.txtDescription.BackColor = System.Drawing.SystemColors.Window
		Me.txtDescription.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtDescription.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtDescription.Location = New System.Drawing.Point(160, 96)
		Me.txtDescription.MaxLength = 0
		Me.txtDescription.Name = "txtDescription"
		Me.txtDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtDescription.Size = New System.Drawing.Size(135, 20)
		Me.txtDescription.TabIndex = 8
		'
		'Label4
		'
		Me.Label4.BackColor = System.Drawing.SystemColors.Control
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label4.Location = New System.Drawing.Point(8, 170)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(129, 17)
		Me.Label4.TabIndex = 13
		Me.Label4.Text = "Daily Bars In Weekend?"
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.Control
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(8, 262)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(288, 44)
		Me.Label3.TabIndex = 21
		Me.Label3.Text = "Some data providers may require to add a suffix to the futures contracts, in order to specify certains international exchanges or to specify certain trading sessions"
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(8, 242)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(152, 17)
		Me.Label2.TabIndex = 19
		Me.Label2.Text = "Symbol Suffix (Futures Only):"
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(8, 46)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(73, 21)
		Me.Label1.TabIndex = 3
		Me.Label1.Text = "Country:"
		'
		'lblNumSessions
		'
		Me.lblNumSessions.BackColor = System.Drawing.SystemColors.Control
		Me.lblNumSessions.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblNumSessions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblNumSessions.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblNumSessions.Location = New System.Drawing.Point(144, 314)
		Me.lblNumSessions.Name = "lblNumSessions"
		Me.lblNumSessions.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblNumSessions.Size = New System.Drawing.Size(33, 13)
		Me.lblNumSessions.TabIndex = 23
		Me.lblNumSessions.Text = "0"
		'
		'lblTimeZone
		'
		Me.lblTimeZone.BackColor = System.Drawing.SystemColors.Control
		Me.lblTimeZone.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblTimeZone.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTimeZone.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblTimeZone.Location = New System.Drawing.Point(8, 74)
		Me.lblTimeZone.Name = "lblTimeZone"
		Me.lblTimeZone.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTimeZone.Size = New System.Drawing.Size(73, 17)
		Me.lblTimeZone.TabIndex = 5
		Me.lblTimeZone.Text = "Time Zone:"
		'
		'lblSessionCount
		'
		Me.lblSessionCount.BackColor = System.Drawing.SystemColors.Control
		Me.lblSessionCount.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblSessionCount.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblSessionCount.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblSessionCount.Location = New System.Drawing.Point(8, 313)
		Me.lblSessionCount.Name = "lblSessionCount"
		Me.lblSessionCount.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblSessionCount.Size = New System.Drawing.Size(120, 17)
		Me.lblSessionCount.TabIndex = 22
		Me.lblSessionCount.Text = "Number of Sessions:"
		'
		'lblItemsTraded
		'
		Me.lblItemsTraded.BackColor = System.Drawing.SystemColors.Control
		Me.lblItemsTraded.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblItemsTraded.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblItemsTraded.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblItemsTraded.Location = New System.Drawing.Point(8, 146)
		Me.lblItemsTraded.Name = "lblItemsTraded"
		Me.lblItemsTraded.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblItemsTraded.Size = New System.Drawing.Size(73, 17)
		Me.lblItemsTraded.TabIndex = 11
		Me.lblItemsTraded.Text = "Items Traded:"
		'
		'lblExchangeType
		'
		Me.lblExchangeType.BackColor = System.Drawing.SystemColors.Control
		Me.lblExchangeType.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblExchangeType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblExchangeType.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblExchangeType.Location = New System.Drawing.Point(8, 122)
		Me.lblExchangeType.Name = "lblExchangeType"
		Me.lblExchangeType.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblExchangeType.Size = New System.Drawing.Size(73, 17)
		Me.lblExchangeType.TabIndex = 9
		Me.lblExchangeType.Text = "Type:"
		'
		'lblExchangeDescription
		'
		Me.lblExchangeDescription.BackColor = System.Drawing.SystemColors.Control
		Me.lblExchangeDescription.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblExchangeDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblExchangeDescription.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblExchangeDescription.Location = New System.Drawing.Point(8, 98)
		Me.lblExchangeDescription.Name = "lblExchangeDescription"
		Me.lblExchangeDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblExchangeDescription.Size = New System.Drawing.Size(73, 17)
		Me.lblExchangeDescription.TabIndex = 7
		Me.lblExchangeDescription.Text = "Description:"
		'
		'lblExchangeName
		'
		Me.lblExchangeName.BackColor = System.Drawing.SystemColors.Control
		Me.lblExchangeName.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblExchangeName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblExchangeName.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblExchangeName.Location = New System.Drawing.Point(8, 22)
		Me.lblExchangeName.Name = "lblExchangeName"
		Me.lblExchangeName.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblExchangeName.Size = New System.Drawing.Size(81, 17)
		Me.lblExchangeName.TabIndex = 1
		Me.lblExchangeName.Text = "Name:"
		'
		'frmEditExchange
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(622, 386)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdSave)
		Me.Controls.Add(Me.fraGeneralInformation)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmEditExchange"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Edit Exchange"
		Me.Frame1.ResumeLayout(False)
		CType(Me.tdbSessions, System.ComponentModel.ISupportInitialize).EndInit()
		Me.fraGeneralInformation.ResumeLayout(False)
		Me.fraGeneralInformation.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
