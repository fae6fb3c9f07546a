<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFileImportData
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents lblCountry As System.Windows.Forms.Label
    Friend WithEvents lblExchange As System.Windows.Forms.Label
    Friend WithEvents lblSymbolType As System.Windows.Forms.Label
    Friend WithEvents lblPeriodicity As System.Windows.Forms.Label
    Friend WithEvents lblCompression As System.Windows.Forms.Label
    Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
    Friend WithEvents cmbCountry As System.Windows.Forms.ComboBox
    Friend WithEvents cmbSymbolType As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPeriodicity As System.Windows.Forms.ComboBox
    Friend WithEvents txtCompression As System.Windows.Forms.TextBox
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdAdvanced As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdResolveSymbol As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents frmFolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkCombineFiles As System.Windows.Forms.CheckBox
    Friend WithEvents cmdBrowseDirectory As System.Windows.Forms.Button
    Friend WithEvents txtDirectoryName As System.Windows.Forms.TextBox
    Friend WithEvents optMultipleFiles As System.Windows.Forms.RadioButton
    Friend WithEvents optSingleFile As System.Windows.Forms.RadioButton
    Friend WithEvents cmdBrowseFile As System.Windows.Forms.Button
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optPartialFile As System.Windows.Forms.RadioButton
    Friend WithEvents optWholeFile As System.Windows.Forms.RadioButton
    Friend WithEvents dtFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbTimeZone As System.Windows.Forms.ComboBox
    Friend WithEvents lblTimeZone As System.Windows.Forms.Label
    Friend WithEvents cmbExchange As System.Windows.Forms.ComboBox
    Friend WithEvents dtTo As System.Windows.Forms.DateTimePicker

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblSymbol = New System.Windows.Forms.Label()
        Me.txtSymbol = New System.Windows.Forms.TextBox()
        Me.lblCountry = New System.Windows.Forms.Label()
        Me.lblExchange = New System.Windows.Forms.Label()
        Me.lblSymbolType = New System.Windows.Forms.Label()
        Me.lblPeriodicity = New System.Windows.Forms.Label()
        Me.lblCompression = New System.Windows.Forms.Label()
        Me.cmbCountry = New System.Windows.Forms.ComboBox()
        Me.cmbSymbolType = New System.Windows.Forms.ComboBox()
        Me.cmbPeriodicity = New System.Windows.Forms.ComboBox()
        Me.txtCompression = New System.Windows.Forms.TextBox()
        Me.cmdAdvanced = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdResolveSymbol = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.frmFolderBrowser = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkCombineFiles = New System.Windows.Forms.CheckBox()
        Me.cmdBrowseDirectory = New System.Windows.Forms.Button()
        Me.txtDirectoryName = New System.Windows.Forms.TextBox()
        Me.optMultipleFiles = New System.Windows.Forms.RadioButton()
        Me.optSingleFile = New System.Windows.Forms.RadioButton()
        Me.cmdBrowseFile = New System.Windows.Forms.Button()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.dtTo = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtFrom = New System.Windows.Forms.DateTimePicker()
        Me.optPartialFile = New System.Windows.Forms.RadioButton()
        Me.optWholeFile = New System.Windows.Forms.RadioButton()
        Me.cmbTimeZone = New System.Windows.Forms.ComboBox()
        Me.lblTimeZone = New System.Windows.Forms.Label()
        Me.cmbExchange = New System.Windows.Forms.ComboBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSymbol
        '
        Me.lblSymbol.Location = New System.Drawing.Point(8, 16)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(112, 16)
        Me.lblSymbol.TabIndex = 0
        Me.lblSymbol.Text = "Symbol :"
        '
        'txtSymbol
        '
        Me.txtSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSymbol.Location = New System.Drawing.Point(160, 12)
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.Size = New System.Drawing.Size(184, 20)
        Me.txtSymbol.TabIndex = 1
        '
        'lblCountry
        '
        Me.lblCountry.Location = New System.Drawing.Point(8, 41)
        Me.lblCountry.Name = "lblCountry"
        Me.lblCountry.Size = New System.Drawing.Size(112, 16)
        Me.lblCountry.TabIndex = 3
        Me.lblCountry.Text = "Country : "
        '
        'lblExchange
        '
        Me.lblExchange.Location = New System.Drawing.Point(8, 69)
        Me.lblExchange.Name = "lblExchange"
        Me.lblExchange.Size = New System.Drawing.Size(112, 16)
        Me.lblExchange.TabIndex = 5
        Me.lblExchange.Text = "Exchange : "
        '
        'lblSymbolType
        '
        Me.lblSymbolType.Location = New System.Drawing.Point(8, 96)
        Me.lblSymbolType.Name = "lblSymbolType"
        Me.lblSymbolType.Size = New System.Drawing.Size(112, 16)
        Me.lblSymbolType.TabIndex = 7
        Me.lblSymbolType.Text = "SymbolType : "
        '
        'lblPeriodicity
        '
        Me.lblPeriodicity.Location = New System.Drawing.Point(8, 123)
        Me.lblPeriodicity.Name = "lblPeriodicity"
        Me.lblPeriodicity.Size = New System.Drawing.Size(112, 16)
        Me.lblPeriodicity.TabIndex = 9
        Me.lblPeriodicity.Text = "Data Periodicity : "
        '
        'lblCompression
        '
        Me.lblCompression.Location = New System.Drawing.Point(8, 149)
        Me.lblCompression.Name = "lblCompression"
        Me.lblCompression.Size = New System.Drawing.Size(112, 16)
        Me.lblCompression.TabIndex = 11
        Me.lblCompression.Text = "Data Compression : "
        '
        'cmbCountry
        '
        Me.cmbCountry.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCountry.Items.AddRange(New Object() {"AD - ANDORRA", "AE - UNITED ARAB EMIRATES", "AF - AFGHANISTAN", "AG - ANTIGUA AND BARBUDA", "AI - ANGUILLA", "AL - ALBANIA", "AM - ARMENIA", "AN - NETHERLANDS ANTILLES", "AO - ANGOLA", "AQ - ANTARCTICA", "AR - ARGENTINA", "AS - AMERICAN SAMOA", "AT - AUSTRIA", "AU - AUSTRALIA", "AW - ARUBA", "AZ - AZERBAIJAN", "BA - BOSNIA AND HERZEGOWINA", "BB - BARBADOS", "BD - BANGLADESH", "BE - BELGIUM", "BF - BURKINA FASO", "BG - BULGARIA", "BH - BAHRAIN", "BI - BURUNDI", "BJ - BENIN", "BM - BERMUDA", "BN - BRUNEI DARUSSALAM", "BO - BOLIVIA", "BR - BRAZIL", "BS - BAHAMAS", "BT - BHUTAN", "BV - BOUVET ISLAND", "BW - BOTSWANA", "BY - BELARUS", "BZ - BELIZE", "CA - CANADA", "CC - COCOS (KEELING) ISLANDS", "CD - CONGO, THE DEMOCRATIC REPUBLIC OF THE", "CF - CENTRAL AFRICAN REPUBLIC", "CG - CONGO", "CH - SWITZERLAND", "CI - COTE D'IVOIRE", "CK - COOK ISLANDS", "CL - CHILE", "CM - CAMEROON", "CN - CHINA", "CO - COLOMBIA", "CR - COSTA RICA", "CU - CUBA", "CV - CAPE VERDE", "CX - CHRISTMAS ISLAND", "CY - CYPRUS", "CZ - CZECH REPUBLIC", "DE - GERMANY", "DJ - DJIBOUTI", "DK - DENMARK", "DM - DOMINICA", "DO - DOMINICAN REPUBLIC", "DZ - ALGERIA", "EC - ECUADOR", "EE - ESTONIA", "EG - EGYPT", "EH - WESTERN SAHARA", "ER - ERITREA", "ES - SPAIN", "ET - ETHIOPIA", "FI - FINLAND", "FJ - FIJI", "FK - FALKLAND ISLANDS (MALVINAS)", "FM - MICRONESIA, FEDERATED STATES OF", "FO - FAROE ISLANDS", "FR - FRANCE", "FX - FRANCE, METROPOLITAN", "GA - GABON", "GB - UNITED KINGDOM", "GD - GRENADA", "GE - GEORGIA", "GF - FRENCH GUIANA", "GH - GHANA", "GI - GIBRALTAR", "GL - GREENLAND", "GM - GAMBIA", "GN - GUINEA", "GP - GUADELOUPE", "GQ - EQUATORIAL GUINEA", "GR - GREECE", "GS - SOUTH GEORGIA AND THE SOUTH SANDWICH ISLANDS", "GT - GUATEMALA", "GU - GUAM", "GW - GUINEA-BISSAU", "GY - GUYANA", "HK - HONG KONG", "HM - HEARD AND MC DONALD ISLANDS", "HN - HONDURAS", "HR - CROATIA (local name: Hrvatska)", "HT - HAITI", "HU - HUNGARY", "ID - INDONESIA", "IE - IRELAND", "IL - ISRAEL", "IN - INDIA", "IO - BRITISH INDIAN OCEAN TERRITORY", "IQ - IRAQ", "IR - IRAN (ISLAMIC REPUBLIC OF)", "IS - ICELAND", "IT - ITALY", "JM - JAMAICA", "JO - JORDAN", "JP - JAPAN", "KE - KENYA", "KG - KYRGYZSTAN", "KH - CAMBODIA", "KI - KIRIBATI", "KM - COMOROS", "KN - SAINT KITTS AND NEVIS", "KP - KOREA, DEMOCRATIC PEOPLE'S REPUBLIC OF", "KR - KOREA, REPUBLIC OF", "KW - KUWAIT", "KY - CAYMAN ISLANDS", "KZ - KAZAKHSTAN", "LA - LAO PEOPLE'S DEMOCRATIC REPUBLIC", "LB - LEBANON", "LC - SAINT LUCIA", "LI - LIECHTENSTEIN", "LK - SRI LANKA", "LR - LIBERIA", "LS - LESOTHO", "LT - LITHUANIA", "LU - LUXEMBOURG", "LV - LATVIA", "LY - LIBYAN ARAB JAMAHIRIYA", "MA - MOROCCO", "MC - MONACO", "MD - MOLDOVA, REPUBLIC OF", "MG - MADAGASCAR", "MH - MARSHALL ISLANDS", "MK - MACEDONIA, THE FORMER YUGOSLAV REPUBLIC OF", "ML - MALI", "MM - MYANMAR", "MN - MONGOLIA", "MO - MACAU", "MP - NORTHERN MARIANA ISLANDS", "MQ - MARTINIQUE", "MR - MAURITANIA", "MS - MONTSERRAT", "MT - MALTA", "MU - MAURITIUS", "MV - MALDIVES", "MW - MALAWI", "MX - MEXICO", "MY - MALAYSIA", "MZ - MOZAMBIQUE", "NA - NAMIBIA", "NC - NEW CALEDONIA", "NE - NIGER", "NF - NORFOLK ISLAND", "NG - NIGERIA", "NI - NICARAGUA", "NL - NETHERLANDS", "NO - NORWAY", "NP - NEPAL", "NR - NAURU", "NU - NIUE", "NZ - NEW ZEALAND", "OM - OMAN", "PA - PANAMA", "PE - PERU", "PF - FRENCH POLYNESIA", "PG - PAPUA NEW GUINEA", "PH - PHILIPPINES", "PK - PAKISTAN", "PL - POLAND", "PM - ST. PIERRE AND MIQUELON", "PN - PITCAIRN", "PR - PUERTO RICO", "PS - PALESTINIAN TERRITORY, OCCUPIED", "PT - PORTUGAL", "PW - PALAU", "PY - PARAGUAY", "QA - QATAR", "RE - REUNION", "RO - ROMANIA", "RU - RUSSIAN FEDERATION", "RW - RWANDA", "SA - SAUDI ARABIA", "SB - SOLOMON ISLANDS", "SC - SEYCHELLES", "SD - SUDAN", "SE - SWEDEN", "SG - SINGAPORE", "SH - ST. HELENA", "SI - SLOVENIA", "SJ - SVALBARD AND JAN MAYEN ISLANDS", "SK - SLOVAKIA (Slovak Republic)", "SL - SIERRA LEONE", "SM - SAN MARINO", "SN - SENEGAL", "SO - SOMALIA", "SR - SURINAME", "ST - SAO TOME AND PRINCIPE", "SV - EL SALVADOR", "SY - SYRIAN ARAB REPUBLIC", "SZ - SWAZILAND", "TC - TURKS AND CAICOS ISLANDS", "TD - CHAD", "TF - FRENCH SOUTHERN TERRITORIES", "TG - TOGO", "TH - THAILAND", "TJ - TAJIKISTAN", "TK - TOKELAU", "TM - TURKMENISTAN", "TN - TUNISIA", "TO - TONGA", "TP - EAST TIMOR", "TR - TURKEY", "TT - TRINIDAD AND TOBAGO", "TV - TUVALU", "TW - TAIWAN, PROVINCE OF CHINA", "TZ - TANZANIA, UNITED REPUBLIC OF", "UA - UKRAINE", "UG - UGANDA", "UM - UNITED STATES MINOR OUTLYING ISLANDS", "US - UNITED STATES", "UY - URUGUAY", "UZ - UZBEKISTAN", "VA - HOLY SEE (VATICAN CITY STATE)", "VC - SAINT VINCENT AND THE GRENADINES", "VE - VENEZUELA", "VG - VIRGIN ISLANDS (BRITISH)", "VI - VIRGIN ISLANDS (U.S.)", "VN - VIET NAM", "VU - VANUATU", "WF - WALLIS AND FUTUNA ISLANDS", "WS - SAMOA", "YE - YEMEN", "YT - MAYOTTE", "YU - YUGOSLAVIA", "ZA - SOUTH AFRICA", "ZM - ZAMBIA", "ZW - ZIMBABWE"})
        Me.cmbCountry.Location = New System.Drawing.Point(160, 38)
        Me.cmbCountry.Name = "cmbCountry"
        Me.cmbCountry.Size = New System.Drawing.Size(240, 21)
        Me.cmbCountry.TabIndex = 4
        '
        'cmbSymbolType
        '
        Me.cmbSymbolType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSymbolType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSymbolType.Location = New System.Drawing.Point(160, 91)
        Me.cmbSymbolType.Name = "cmbSymbolType"
        Me.cmbSymbolType.Size = New System.Drawing.Size(240, 21)
        Me.cmbSymbolType.TabIndex = 8
        '
        'cmbPeriodicity
        '
        Me.cmbPeriodicity.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbPeriodicity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPeriodicity.Location = New System.Drawing.Point(160, 118)
        Me.cmbPeriodicity.Name = "cmbPeriodicity"
        Me.cmbPeriodicity.Size = New System.Drawing.Size(240, 21)
        Me.cmbPeriodicity.TabIndex = 10
        '
        'txtCompression
        '
        Me.txtCompression.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCompression.Location = New System.Drawing.Point(160, 145)
        Me.txtCompression.Name = "txtCompression"
        Me.txtCompression.Size = New System.Drawing.Size(240, 20)
        Me.txtCompression.TabIndex = 12
        '
        'cmdAdvanced
        '
        Me.cmdAdvanced.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdvanced.Location = New System.Drawing.Point(132, 400)
        Me.cmdAdvanced.Name = "cmdAdvanced"
        Me.cmdAdvanced.Size = New System.Drawing.Size(84, 24)
        Me.cmdAdvanced.TabIndex = 28
        Me.cmdAdvanced.Text = "&Advanced"
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.Location = New System.Drawing.Point(316, 400)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(84, 24)
        Me.cmdOk.TabIndex = 30
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(224, 400)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(84, 24)
        Me.cmdCancel.TabIndex = 29
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdResolveSymbol
        '
        Me.cmdResolveSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdResolveSymbol.Location = New System.Drawing.Point(344, 12)
        Me.cmdResolveSymbol.Name = "cmdResolveSymbol"
        Me.cmdResolveSymbol.Size = New System.Drawing.Size(56, 20)
        Me.cmdResolveSymbol.TabIndex = 2
        Me.cmdResolveSymbol.Text = "Resolve"
        '
        'frmFolderBrowser
        '
        Me.frmFolderBrowser.Description = "Select the Folder to Import the Data From"
        Me.frmFolderBrowser.ShowNewFolderButton = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkCombineFiles)
        Me.GroupBox1.Controls.Add(Me.cmdBrowseDirectory)
        Me.GroupBox1.Controls.Add(Me.txtDirectoryName)
        Me.GroupBox1.Controls.Add(Me.optMultipleFiles)
        Me.GroupBox1.Controls.Add(Me.optSingleFile)
        Me.GroupBox1.Controls.Add(Me.cmdBrowseFile)
        Me.GroupBox1.Controls.Add(Me.txtFileName)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 204)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(392, 100)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "File(s) To Import"
        '
        'chkCombineFiles
        '
        Me.chkCombineFiles.Location = New System.Drawing.Point(12, 74)
        Me.chkCombineFiles.Name = "chkCombineFiles"
        Me.chkCombineFiles.Size = New System.Drawing.Size(240, 16)
        Me.chkCombineFiles.TabIndex = 22
        Me.chkCombineFiles.Text = "Export Data to Standard Format"
        '
        'cmdBrowseDirectory
        '
        Me.cmdBrowseDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseDirectory.Location = New System.Drawing.Point(360, 46)
        Me.cmdBrowseDirectory.Name = "cmdBrowseDirectory"
        Me.cmdBrowseDirectory.Size = New System.Drawing.Size(24, 20)
        Me.cmdBrowseDirectory.TabIndex = 21
        Me.cmdBrowseDirectory.Text = "..."
        '
        'txtDirectoryName
        '
        Me.txtDirectoryName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDirectoryName.Location = New System.Drawing.Point(132, 46)
        Me.txtDirectoryName.Name = "txtDirectoryName"
        Me.txtDirectoryName.Size = New System.Drawing.Size(224, 20)
        Me.txtDirectoryName.TabIndex = 20
        '
        'optMultipleFiles
        '
        Me.optMultipleFiles.Location = New System.Drawing.Point(12, 50)
        Me.optMultipleFiles.Name = "optMultipleFiles"
        Me.optMultipleFiles.Size = New System.Drawing.Size(128, 16)
        Me.optMultipleFiles.TabIndex = 19
        Me.optMultipleFiles.Text = "Import Multiple Files"
        '
        'optSingleFile
        '
        Me.optSingleFile.Location = New System.Drawing.Point(12, 18)
        Me.optSingleFile.Name = "optSingleFile"
        Me.optSingleFile.Size = New System.Drawing.Size(104, 24)
        Me.optSingleFile.TabIndex = 16
        Me.optSingleFile.Text = "Import One File:"
        '
        'cmdBrowseFile
        '
        Me.cmdBrowseFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseFile.Location = New System.Drawing.Point(360, 18)
        Me.cmdBrowseFile.Name = "cmdBrowseFile"
        Me.cmdBrowseFile.Size = New System.Drawing.Size(24, 20)
        Me.cmdBrowseFile.TabIndex = 18
        Me.cmdBrowseFile.Text = "..."
        '
        'txtFileName
        '
        Me.txtFileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFileName.Location = New System.Drawing.Point(132, 18)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(224, 20)
        Me.txtFileName.TabIndex = 17
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.dtTo)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.dtFrom)
        Me.GroupBox2.Controls.Add(Me.optPartialFile)
        Me.GroupBox2.Controls.Add(Me.optWholeFile)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 308)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(392, 80)
        Me.GroupBox2.TabIndex = 23
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Interval To Import"
        '
        'dtTo
        '
        Me.dtTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtTo.Location = New System.Drawing.Point(276, 48)
        Me.dtTo.Name = "dtTo"
        Me.dtTo.Size = New System.Drawing.Size(108, 20)
        Me.dtTo.TabIndex = 27
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(248, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 16)
        Me.Label1.TabIndex = 29
        Me.Label1.Text = "To"
        '
        'dtFrom
        '
        Me.dtFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtFrom.Location = New System.Drawing.Point(132, 48)
        Me.dtFrom.Name = "dtFrom"
        Me.dtFrom.Size = New System.Drawing.Size(108, 20)
        Me.dtFrom.TabIndex = 26
        '
        'optPartialFile
        '
        Me.optPartialFile.Location = New System.Drawing.Point(12, 50)
        Me.optPartialFile.Name = "optPartialFile"
        Me.optPartialFile.Size = New System.Drawing.Size(128, 16)
        Me.optPartialFile.TabIndex = 25
        Me.optPartialFile.Text = "Import Data From:"
        '
        'optWholeFile
        '
        Me.optWholeFile.Location = New System.Drawing.Point(12, 18)
        Me.optWholeFile.Name = "optWholeFile"
        Me.optWholeFile.Size = New System.Drawing.Size(128, 24)
        Me.optWholeFile.TabIndex = 24
        Me.optWholeFile.Text = "Import Whole File"
        '
        'cmbTimeZone
        '
        Me.cmbTimeZone.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTimeZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeZone.Location = New System.Drawing.Point(160, 171)
        Me.cmbTimeZone.Name = "cmbTimeZone"
        Me.cmbTimeZone.Size = New System.Drawing.Size(240, 21)
        Me.cmbTimeZone.TabIndex = 14
        '
        'lblTimeZone
        '
        Me.lblTimeZone.Location = New System.Drawing.Point(8, 174)
        Me.lblTimeZone.Name = "lblTimeZone"
        Me.lblTimeZone.Size = New System.Drawing.Size(128, 16)
        Me.lblTimeZone.TabIndex = 13
        Me.lblTimeZone.Text = "Data TimeZone :"
        '
        'cmbExchange
        '
        Me.cmbExchange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExchange.FormattingEnabled = True
        Me.cmbExchange.Location = New System.Drawing.Point(160, 64)
        Me.cmbExchange.Name = "cmbExchange"
        Me.cmbExchange.Size = New System.Drawing.Size(239, 21)
        Me.cmbExchange.Sorted = True
        Me.cmbExchange.TabIndex = 31
        '
        'frmFileImportData
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(408, 434)
        Me.Controls.Add(Me.cmbExchange)
        Me.Controls.Add(Me.cmbTimeZone)
        Me.Controls.Add(Me.lblTimeZone)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdResolveSymbol)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdAdvanced)
        Me.Controls.Add(Me.txtCompression)
        Me.Controls.Add(Me.cmbPeriodicity)
        Me.Controls.Add(Me.cmbSymbolType)
        Me.Controls.Add(Me.cmbCountry)
        Me.Controls.Add(Me.lblCompression)
        Me.Controls.Add(Me.lblPeriodicity)
        Me.Controls.Add(Me.lblSymbolType)
        Me.Controls.Add(Me.lblExchange)
        Me.Controls.Add(Me.lblCountry)
        Me.Controls.Add(Me.txtSymbol)
        Me.Controls.Add(Me.lblSymbol)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFileImportData"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "File Import Data"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
