<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmSymbol
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(Disposing As Boolean)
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
	Public WithEvents cmbExchange As System.Windows.Forms.ComboBox
	Public WithEvents cmbCountry As System.Windows.Forms.ComboBox
	Public WithEvents cmbSymbolType As System.Windows.Forms.ComboBox
	Public WithEvents txtName As System.Windows.Forms.TextBox
	Public WithEvents txtSymbol As System.Windows.Forms.TextBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents lblName As System.Windows.Forms.Label
    Public WithEvents lblType As System.Windows.Forms.Label
    Public WithEvents lblExchange As System.Windows.Forms.Label
    Public WithEvents lblCountry As System.Windows.Forms.Label
    Public WithEvents cmbBaseSymbol As System.Windows.Forms.ComboBox
    Public WithEvents lblBaseSymbol As System.Windows.Forms.Label
    Public WithEvents txtGroup As System.Windows.Forms.TextBox
    Public WithEvents lblGroup As System.Windows.Forms.Label
    Public WithEvents lblSymbol As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSymbol))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbExchange = New System.Windows.Forms.ComboBox
        Me.cmbCountry = New System.Windows.Forms.ComboBox
        Me.cmbSymbolType = New System.Windows.Forms.ComboBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.txtSymbol = New System.Windows.Forms.TextBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblName = New System.Windows.Forms.Label
        Me.lblType = New System.Windows.Forms.Label
        Me.lblExchange = New System.Windows.Forms.Label
        Me.lblCountry = New System.Windows.Forms.Label
        Me.lblSymbol = New System.Windows.Forms.Label
        Me.cmbBaseSymbol = New System.Windows.Forms.ComboBox
        Me.lblBaseSymbol = New System.Windows.Forms.Label
        Me.txtGroup = New System.Windows.Forms.TextBox
        Me.lblGroup = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmbExchange
        '
        Me.cmbExchange.BackColor = System.Drawing.SystemColors.Window
        Me.cmbExchange.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbExchange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExchange.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbExchange.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbExchange.Location = New System.Drawing.Point(128, 107)
        Me.cmbExchange.Name = "cmbExchange"
        Me.cmbExchange.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbExchange.Size = New System.Drawing.Size(200, 22)
        Me.cmbExchange.TabIndex = 4
        '
        'cmbCountry
        '
        Me.cmbCountry.BackColor = System.Drawing.SystemColors.Window
        Me.cmbCountry.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCountry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCountry.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbCountry.Items.AddRange(New Object() {"AD - ANDORRA", "AE - UNITED ARAB EMIRATES", "AF - AFGHANISTAN", "AG - ANTIGUA AND BARBUDA", "AI - ANGUILLA", "AL - ALBANIA", "AM - ARMENIA", "AN - NETHERLANDS ANTILLES", "AO - ANGOLA", "AQ - ANTARCTICA", "AR - ARGENTINA", "AS - AMERICAN SAMOA", "AT - AUSTRIA", "AU - AUSTRALIA", "AW - ARUBA", "AZ - AZERBAIJAN", "BA - BOSNIA AND HERZEGOWINA", "BB - BARBADOS", "BD - BANGLADESH", "BE - BELGIUM", "BF - BURKINA FASO", "BG - BULGARIA", "BH - BAHRAIN", "BI - BURUNDI", "BJ - BENIN", "BM - BERMUDA", "BN - BRUNEI DARUSSALAM", "BO - BOLIVIA", "BR - BRAZIL", "BS - BAHAMAS", "BT - BHUTAN", "BV - BOUVET ISLAND", "BW - BOTSWANA", "BY - BELARUS", "BZ - BELIZE", "CA - CANADA", "CC - COCOS (KEELING) ISLANDS", "CD - CONGO, THE DEMOCRATIC REPUBLIC OF THE", "CF - CENTRAL AFRICAN REPUBLIC", "CG - CONGO", "CH - SWITZERLAND", "CI - COTE D'IVOIRE", "CK - COOK ISLANDS", "CL - CHILE", "CM - CAMEROON", "CN - CHINA", "CO - COLOMBIA", "CR - COSTA RICA", "CU - CUBA", "CV - CAPE VERDE", "CX - CHRISTMAS ISLAND", "CY - CYPRUS", "CZ - CZECH REPUBLIC", "DE - GERMANY", "DJ - DJIBOUTI", "DK - DENMARK", "DM - DOMINICA", "DO - DOMINICAN REPUBLIC", "DZ - ALGERIA", "EC - ECUADOR", "EE - ESTONIA", "EG - EGYPT", "EH - WESTERN SAHARA", "ER - ERITREA", "ES - SPAIN", "ET - ETHIOPIA", "FI - FINLAND", "FJ - FIJI", "FK - FALKLAND ISLANDS (MALVINAS)", "FM - MICRONESIA, FEDERATED STATES OF", "FO - FAROE ISLANDS", "FR - FRANCE", "FX - FRANCE, METROPOLITAN", "GA - GABON", "GB - UNITED KINGDOM", "GD - GRENADA", "GE - GEORGIA", "GF - FRENCH GUIANA", "GH - GHANA", "GI - GIBRALTAR", "GL - GREENLAND", "GM - GAMBIA", "GN - GUINEA", "GP - GUADELOUPE", "GQ - EQUATORIAL GUINEA", "GR - GREECE", "GS - SOUTH GEORGIA AND THE SOUTH SANDWICH ISLANDS", "GT - GUATEMALA", "GU - GUAM", "GW - GUINEA-BISSAU", "GY - GUYANA", "HK - HONG KONG", "HM - HEARD AND MC DONALD ISLANDS", "HN - HONDURAS", "HR - CROATIA (local name: Hrvatska)", "HT - HAITI", "HU - HUNGARY", "ID - INDONESIA", "IE - IRELAND", "IL - ISRAEL", "IN - INDIA", "IO - BRITISH INDIAN OCEAN TERRITORY", "IQ - IRAQ", "IR - IRAN (ISLAMIC REPUBLIC OF)", "IS - ICELAND", "IT - ITALY", "JM - JAMAICA", "JO - JORDAN", "JP - JAPAN", "KE - KENYA", "KG - KYRGYZSTAN", "KH - CAMBODIA", "KI - KIRIBATI", "KM - COMOROS", "KN - SAINT KITTS AND NEVIS", "KP - KOREA, DEMOCRATIC PEOPLE'S REPUBLIC OF", "KR - KOREA, REPUBLIC OF", "KW - KUWAIT", "KY - CAYMAN ISLANDS", "KZ - KAZAKHSTAN", "LA - LAO PEOPLE'S DEMOCRATIC REPUBLIC", "LB - LEBANON", "LC - SAINT LUCIA", "LI - LIECHTENSTEIN", "LK - SRI LANKA", "LR - LIBERIA", "LS - LESOTHO", "LT - LITHUANIA", "LU - LUXEMBOURG", "LV - LATVIA", "LY - LIBYAN ARAB JAMAHIRIYA", "MA - MOROCCO", "MC - MONACO", "MD - MOLDOVA, REPUBLIC OF", "MG - MADAGASCAR", "MH - MARSHALL ISLANDS", "MK - MACEDONIA, THE FORMER YUGOSLAV REPUBLIC OF", "ML - MALI", "MM - MYANMAR", "MN - MONGOLIA", "MO - MACAU", "MP - NORTHERN MARIANA ISLANDS", "MQ - MARTINIQUE", "MR - MAURITANIA", "MS - MONTSERRAT", "MT - MALTA", "MU - MAURITIUS", "MV - MALDIVES", "MW - MALAWI", "MX - MEXICO", "MY - MALAYSIA", "MZ - MOZAMBIQUE", "NA - NAMIBIA", "NC - NEW CALEDONIA", "NE - NIGER", "NF - NORFOLK ISLAND", "NG - NIGERIA", "NI - NICARAGUA", "NL - NETHERLANDS", "NO - NORWAY", "NP - NEPAL", "NR - NAURU", "NU - NIUE", "NZ - NEW ZEALAND", "OM - OMAN", "PA - PANAMA", "PE - PERU", "PF - FRENCH POLYNESIA", "PG - PAPUA NEW GUINEA", "PH - PHILIPPINES", "PK - PAKISTAN", "PL - POLAND", "PM - ST. PIERRE AND MIQUELON", "PN - PITCAIRN", "PR - PUERTO RICO", "PS - PALESTINIAN TERRITORY, OCCUPIED", "PT - PORTUGAL", "PW - PALAU", "PY - PARAGUAY", "QA - QATAR", "RE - REUNION", "RO - ROMANIA", "RU - RUSSIAN FEDERATION", "RW - RWANDA", "SA - SAUDI ARABIA", "SB - SOLOMON ISLANDS", "SC - SEYCHELLES", "SD - SUDAN", "SE - SWEDEN", "SG - SINGAPORE", "SH - ST. HELENA", "SI - SLOVENIA", "SJ - SVALBARD AND JAN MAYEN ISLANDS", "SK - SLOVAKIA (Slovak Republic)", "SL - SIERRA LEONE", "SM - SAN MARINO", "SN - SENEGAL", "SO - SOMALIA", "SR - SURINAME", "ST - SAO TOME AND PRINCIPE", "SV - EL SALVADOR", "SY - SYRIAN ARAB REPUBLIC", "SZ - SWAZILAND", "TC - TURKS AND CAICOS ISLANDS", "TD - CHAD", "TF - FRENCH SOUTHERN TERRITORIES", "TG - TOGO", "TH - THAILAND", "TJ - TAJIKISTAN", "TK - TOKELAU", "TM - TURKMENISTAN", "TN - TUNISIA", "TO - TONGA", "TP - EAST TIMOR", "TR - TURKEY", "TT - TRINIDAD AND TOBAGO", "TV - TUVALU", "TW - TAIWAN, PROVINCE OF CHINA", "TZ - TANZANIA, UNITED REPUBLIC OF", "UA - UKRAINE", "UG - UGANDA", "UM - UNITED STATES MINOR OUTLYING ISLANDS", "US - UNITED STATES", "UY - URUGUAY", "UZ - UZBEKISTAN", "VA - HOLY SEE (VATICAN CITY STATE)", "VC - SAINT VINCENT AND THE GRENADINES", "VE - VENEZUELA", "VG - VIRGIN ISLANDS (BRITISH)", "VI - VIRGIN ISLANDS (U.S.)", "VN - VIET NAM", "VU - VANUATU", "WF - WALLIS AND FUTUNA ISLANDS", "WS - SAMOA", "YE - YEMEN", "YT - MAYOTTE", "YU - YUGOSLAVIA", "ZA - SOUTH AFRICA", "ZM - ZAMBIA", "ZW - ZIMBABWE"})
        Me.cmbCountry.Location = New System.Drawing.Point(128, 82)
        Me.cmbCountry.Name = "cmbCountry"
        Me.cmbCountry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbCountry.Size = New System.Drawing.Size(200, 22)
        Me.cmbCountry.Sorted = True
        Me.cmbCountry.TabIndex = 3
        '
        'cmbSymbolType
        '
        Me.cmbSymbolType.BackColor = System.Drawing.SystemColors.Window
        Me.cmbSymbolType.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbSymbolType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSymbolType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbSymbolType.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbSymbolType.Location = New System.Drawing.Point(128, 56)
        Me.cmbSymbolType.Name = "cmbSymbolType"
        Me.cmbSymbolType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbSymbolType.Size = New System.Drawing.Size(200, 22)
        Me.cmbSymbolType.TabIndex = 2
        '
        'txtName
        '
        Me.txtName.AcceptsReturn = True
        Me.txtName.BackColor = System.Drawing.SystemColors.Window
        Me.txtName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtName.Location = New System.Drawing.Point(128, 32)
        Me.txtName.MaxLength = 0
        Me.txtName.Name = "txtName"
        Me.txtName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtName.Size = New System.Drawing.Size(200, 20)
        Me.txtName.TabIndex = 1
        '
        'txtSymbol
        '
        Me.txtSymbol.AcceptsReturn = True
        Me.txtSymbol.BackColor = System.Drawing.SystemColors.Window
        Me.txtSymbol.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSymbol.Location = New System.Drawing.Point(128, 8)
        Me.txtSymbol.MaxLength = 0
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSymbol.Size = New System.Drawing.Size(200, 20)
        Me.txtSymbol.TabIndex = 0
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(176, 190)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(255, 190)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(73, 25)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.SystemColors.Control
        Me.lblName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblName.Location = New System.Drawing.Point(8, 35)
        Me.lblName.Name = "lblName"
        Me.lblName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblName.Size = New System.Drawing.Size(105, 17)
        Me.lblName.TabIndex = 9
        Me.lblName.Text = "Name:"
        '
        'lblType
        '
        Me.lblType.BackColor = System.Drawing.SystemColors.Control
        Me.lblType.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblType.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblType.Location = New System.Drawing.Point(8, 59)
        Me.lblType.Name = "lblType"
        Me.lblType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblType.Size = New System.Drawing.Size(105, 17)
        Me.lblType.TabIndex = 10
        Me.lblType.Text = "Type:"
        '
        'lblExchange
        '
        Me.lblExchange.BackColor = System.Drawing.SystemColors.Control
        Me.lblExchange.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExchange.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExchange.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExchange.Location = New System.Drawing.Point(8, 110)
        Me.lblExchange.Name = "lblExchange"
        Me.lblExchange.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExchange.Size = New System.Drawing.Size(105, 17)
        Me.lblExchange.TabIndex = 12
        Me.lblExchange.Text = "Exchange:"
        '
        'lblCountry
        '
        Me.lblCountry.BackColor = System.Drawing.SystemColors.Control
        Me.lblCountry.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCountry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCountry.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCountry.Location = New System.Drawing.Point(8, 85)
        Me.lblCountry.Name = "lblCountry"
        Me.lblCountry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCountry.Size = New System.Drawing.Size(105, 17)
        Me.lblCountry.TabIndex = 11
        Me.lblCountry.Text = "Country:"
        '
        'lblSymbol
        '
        Me.lblSymbol.BackColor = System.Drawing.SystemColors.Control
        Me.lblSymbol.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSymbol.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSymbol.Location = New System.Drawing.Point(8, 11)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSymbol.Size = New System.Drawing.Size(105, 17)
        Me.lblSymbol.TabIndex = 8
        Me.lblSymbol.Text = "Symbol:"
        '
        'cmbBaseSymbol
        '
        Me.cmbBaseSymbol.BackColor = System.Drawing.SystemColors.Window
        Me.cmbBaseSymbol.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbBaseSymbol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBaseSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbBaseSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbBaseSymbol.Location = New System.Drawing.Point(128, 135)
        Me.cmbBaseSymbol.Name = "cmbBaseSymbol"
        Me.cmbBaseSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbBaseSymbol.Size = New System.Drawing.Size(200, 22)
        Me.cmbBaseSymbol.TabIndex = 5
        '
        'lblBaseSymbol
        '
        Me.lblBaseSymbol.BackColor = System.Drawing.SystemColors.Control
        Me.lblBaseSymbol.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblBaseSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBaseSymbol.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBaseSymbol.Location = New System.Drawing.Point(8, 138)
        Me.lblBaseSymbol.Name = "lblBaseSymbol"
        Me.lblBaseSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBaseSymbol.Size = New System.Drawing.Size(114, 21)
        Me.lblBaseSymbol.TabIndex = 13
        Me.lblBaseSymbol.Text = "Commodity/Crossrate:"
        '
        'txtGroup
        '
        Me.txtGroup.AcceptsReturn = True
        Me.txtGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtGroup.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtGroup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGroup.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtGroup.Location = New System.Drawing.Point(128, 160)
        Me.txtGroup.MaxLength = 0
        Me.txtGroup.Name = "txtGroup"
        Me.txtGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtGroup.Size = New System.Drawing.Size(200, 20)
        Me.txtGroup.TabIndex = 14
        '
        'lblGroup
        '
        Me.lblGroup.BackColor = System.Drawing.SystemColors.Control
        Me.lblGroup.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblGroup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGroup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblGroup.Location = New System.Drawing.Point(8, 163)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblGroup.Size = New System.Drawing.Size(114, 17)
        Me.lblGroup.TabIndex = 15
        Me.lblGroup.Text = "Group Name:"
        '
        'frmSymbol
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(340, 223)
        Me.Controls.Add(Me.txtGroup)
        Me.Controls.Add(Me.lblGroup)
        Me.Controls.Add(Me.cmbBaseSymbol)
        Me.Controls.Add(Me.lblBaseSymbol)
        Me.Controls.Add(Me.cmbExchange)
        Me.Controls.Add(Me.cmbCountry)
        Me.Controls.Add(Me.cmbSymbolType)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.txtSymbol)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.lblExchange)
        Me.Controls.Add(Me.lblCountry)
        Me.Controls.Add(Me.lblSymbol)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSymbol"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Text = "Add Symbol To Database"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
