Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Appearance22 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance23 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance24 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance25 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance26 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance27 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance28 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance43 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance44 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance45 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance46 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance17 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Me.PANEL = New System.Windows.Forms.Panel()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Lable5 = New System.Windows.Forms.Label()
        Me.lblcountry = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Lblstate = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CmdConsolidate = New Infragistics.Win.Misc.UltraButton()
        Me.cmdVatsummary = New Infragistics.Win.Misc.UltraButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbMonth = New System.Windows.Forms.ComboBox()
        Me.picWebSite = New System.Windows.Forms.PictureBox()
        Me.picVat = New System.Windows.Forms.PictureBox()
        Me.pbMain = New System.Windows.Forms.ProgressBar()
        Me.cmdVatSettings = New Infragistics.Win.Misc.UltraButton()
        Me.PgAnneX = New System.Windows.Forms.ProgressBar()
        Me.DtGrid = New Infragistics.Win.UltraWinGrid.UltraGrid()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmdClose = New Infragistics.Win.Misc.UltraButton()
        Me.dtpTo = New System.Windows.Forms.DateTimePicker()
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker()
        Me.cmdExport = New Infragistics.Win.Misc.UltraButton()
        Me.grd = New Infragistics.Win.UltraWinGrid.UltraGrid()
        Me.UGExcelExporter = New Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter(Me.components)
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlhqlogin = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmdhqlogin = New System.Windows.Forms.Button()
        Me.txthqpassword = New System.Windows.Forms.TextBox()
        Me.txthqusername = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbvatarea = New System.Windows.Forms.ComboBox()
        Me.cmbgroup = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.dtphqfrom = New System.Windows.Forms.DateTimePicker()
        Me.dtphqto = New System.Windows.Forms.DateTimePicker()
        Me.cmbhqmonth = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.cmdproceed = New System.Windows.Forms.Button()
        Me.pnldownload = New System.Windows.Forms.Panel()
        Me.lblprogress = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PANEL.SuspendLayout()
        CType(Me.picWebSite, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DtGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlhqlogin.SuspendLayout()
        Me.pnldownload.SuspendLayout()
        Me.SuspendLayout()
        '
        'PANEL
        '
        Me.PANEL.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PANEL.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer))
        Me.PANEL.Controls.Add(Me.Label19)
        Me.PANEL.Controls.Add(Me.Lable5)
        Me.PANEL.Controls.Add(Me.lblcountry)
        Me.PANEL.Controls.Add(Me.Label4)
        Me.PANEL.Controls.Add(Me.Lblstate)
        Me.PANEL.Controls.Add(Me.Label2)
        Me.PANEL.Controls.Add(Me.CmdConsolidate)
        Me.PANEL.Controls.Add(Me.cmdVatsummary)
        Me.PANEL.Controls.Add(Me.Label1)
        Me.PANEL.Controls.Add(Me.cmbMonth)
        Me.PANEL.Controls.Add(Me.picWebSite)
        Me.PANEL.Controls.Add(Me.picVat)
        Me.PANEL.Controls.Add(Me.pbMain)
        Me.PANEL.Controls.Add(Me.cmdVatSettings)
        Me.PANEL.Controls.Add(Me.PgAnneX)
        Me.PANEL.Controls.Add(Me.DtGrid)
        Me.PANEL.Controls.Add(Me.Label3)
        Me.PANEL.Controls.Add(Me.Label6)
        Me.PANEL.Controls.Add(Me.cmdClose)
        Me.PANEL.Controls.Add(Me.dtpTo)
        Me.PANEL.Controls.Add(Me.dtpFrom)
        Me.PANEL.Controls.Add(Me.cmdExport)
        Me.PANEL.Controls.Add(Me.grd)
        Me.PANEL.Location = New System.Drawing.Point(12, 12)
        Me.PANEL.Name = "PANEL"
        Me.PANEL.Size = New System.Drawing.Size(730, 393)
        Me.PANEL.TabIndex = 0
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(225, 10)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(17, 16)
        Me.Label19.TabIndex = 54
        Me.Label19.Text = "a"
        Me.Label19.Visible = False
        '
        'Lable5
        '
        Me.Lable5.AutoSize = True
        Me.Lable5.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lable5.Location = New System.Drawing.Point(330, 11)
        Me.Lable5.Name = "Lable5"
        Me.Lable5.Size = New System.Drawing.Size(38, 14)
        Me.Lable5.TabIndex = 53
        Me.Lable5.Text = "From"
        '
        'lblcountry
        '
        Me.lblcountry.AutoSize = True
        Me.lblcountry.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblcountry.Location = New System.Drawing.Point(145, 357)
        Me.lblcountry.Name = "lblcountry"
        Me.lblcountry.Size = New System.Drawing.Size(0, 14)
        Me.lblcountry.TabIndex = 52
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(80, 357)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 14)
        Me.Label4.TabIndex = 51
        Me.Label4.Text = "Country :"
        '
        'Lblstate
        '
        Me.Lblstate.AutoSize = True
        Me.Lblstate.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lblstate.Location = New System.Drawing.Point(146, 373)
        Me.Lblstate.Name = "Lblstate"
        Me.Lblstate.Size = New System.Drawing.Size(0, 14)
        Me.Lblstate.TabIndex = 50
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(80, 374)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(66, 14)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "State     :"
        '
        'CmdConsolidate
        '
        Me.CmdConsolidate.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CmdConsolidate.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdConsolidate.Location = New System.Drawing.Point(348, 358)
        Me.CmdConsolidate.Name = "CmdConsolidate"
        Me.CmdConsolidate.Size = New System.Drawing.Size(210, 31)
        Me.CmdConsolidate.TabIndex = 48
        Me.CmdConsolidate.Text = "&Consolidated VAT report"
        '
        'cmdVatsummary
        '
        Me.cmdVatsummary.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdVatsummary.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVatsummary.Location = New System.Drawing.Point(236, 358)
        Me.cmdVatsummary.Name = "cmdVatsummary"
        Me.cmdVatsummary.Size = New System.Drawing.Size(106, 31)
        Me.cmdVatsummary.TabIndex = 50
        Me.cmdVatsummary.Text = "VAT &Summary"
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 21)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Select Month"
        '
        'cmbMonth
        '
        Me.cmbMonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMonth.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbMonth.FormattingEnabled = True
        Me.cmbMonth.Location = New System.Drawing.Point(102, 5)
        Me.cmbMonth.Name = "cmbMonth"
        Me.cmbMonth.Size = New System.Drawing.Size(179, 24)
        Me.cmbMonth.TabIndex = 0
        '
        'picWebSite
        '
        Me.picWebSite.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picWebSite.Image = My.Resources.Resources.Web
        Me.picWebSite.Location = New System.Drawing.Point(693, 0)
        Me.picWebSite.Name = "picWebSite"
        Me.picWebSite.Size = New System.Drawing.Size(32, 32)
        Me.picWebSite.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picWebSite.TabIndex = 44
        Me.picWebSite.TabStop = False
        '
        'picVat
        '
        Me.picVat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picVat.Image = My.Resources.Resources.VAT1
        Me.picVat.Location = New System.Drawing.Point(655, 0)
        Me.picVat.Name = "picVat"
        Me.picVat.Size = New System.Drawing.Size(32, 32)
        Me.picVat.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVat.TabIndex = 43
        Me.picVat.TabStop = False
        '
        'pbMain
        '
        Me.pbMain.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pbMain.Location = New System.Drawing.Point(2, 341)
        Me.pbMain.Name = "pbMain"
        Me.pbMain.Size = New System.Drawing.Size(719, 12)
        Me.pbMain.TabIndex = 42
        Me.pbMain.Visible = False
        '
        'cmdVatSettings
        '
        Me.cmdVatSettings.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdVatSettings.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVatSettings.Location = New System.Drawing.Point(-1, 358)
        Me.cmdVatSettings.Name = "cmdVatSettings"
        Me.cmdVatSettings.Size = New System.Drawing.Size(77, 31)
        Me.cmdVatSettings.TabIndex = 6
        Me.cmdVatSettings.Text = "Setup"
        '
        'PgAnneX
        '
        Me.PgAnneX.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PgAnneX.Location = New System.Drawing.Point(2, 340)
        Me.PgAnneX.Name = "PgAnneX"
        Me.PgAnneX.Size = New System.Drawing.Size(716, 12)
        Me.PgAnneX.TabIndex = 40
        Me.PgAnneX.Visible = False
        '
        'DtGrid
        '
        Me.DtGrid.Anchor = System.Windows.Forms.AnchorStyles.None
        Appearance22.BackColor = System.Drawing.SystemColors.Window
        Appearance22.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.DtGrid.DisplayLayout.Appearance = Appearance22
        Me.DtGrid.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.DtGrid.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance23.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance23.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance23.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance23.BorderColor = System.Drawing.SystemColors.Window
        Me.DtGrid.DisplayLayout.GroupByBox.Appearance = Appearance23
        Appearance24.ForeColor = System.Drawing.SystemColors.GrayText
        Me.DtGrid.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance24
        Me.DtGrid.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance25.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance25.BackColor2 = System.Drawing.SystemColors.Control
        Appearance25.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance25.ForeColor = System.Drawing.SystemColors.GrayText
        Me.DtGrid.DisplayLayout.GroupByBox.PromptAppearance = Appearance25
        Me.DtGrid.DisplayLayout.MaxColScrollRegions = 1
        Me.DtGrid.DisplayLayout.MaxRowScrollRegions = 1
        Appearance26.BackColor = System.Drawing.SystemColors.Window
        Appearance26.ForeColor = System.Drawing.SystemColors.ControlText
        Me.DtGrid.DisplayLayout.Override.ActiveCellAppearance = Appearance26
        Appearance27.BackColor = System.Drawing.SystemColors.Highlight
        Appearance27.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.DtGrid.DisplayLayout.Override.ActiveRowAppearance = Appearance27
        Me.DtGrid.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.DtGrid.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance28.BackColor = System.Drawing.SystemColors.Window
        Me.DtGrid.DisplayLayout.Override.CardAreaAppearance = Appearance28
        Appearance1.BorderColor = System.Drawing.Color.Silver
        Appearance1.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.DtGrid.DisplayLayout.Override.CellAppearance = Appearance1
        Me.DtGrid.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.DtGrid.DisplayLayout.Override.CellPadding = 0
        Appearance2.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(156, Byte), Integer), CType(CType(10, Byte), Integer))
        Me.DtGrid.DisplayLayout.Override.FixedHeaderAppearance = Appearance2
        Appearance3.BackColor = System.Drawing.SystemColors.Control
        Appearance3.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance3.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance3.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance3.BorderColor = System.Drawing.SystemColors.Window
        Me.DtGrid.DisplayLayout.Override.GroupByRowAppearance = Appearance3
        Appearance43.BackColor = System.Drawing.Color.LightSteelBlue
        Appearance43.BackColor2 = System.Drawing.Color.LightSlateGray
        Appearance43.TextHAlignAsString = "Left"
        Me.DtGrid.DisplayLayout.Override.HeaderAppearance = Appearance43
        Me.DtGrid.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.DtGrid.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance44.BackColor = System.Drawing.SystemColors.Window
        Appearance44.BorderColor = System.Drawing.Color.Silver
        Me.DtGrid.DisplayLayout.Override.RowAppearance = Appearance44
        Me.DtGrid.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance45.BackColor = System.Drawing.Color.White
        Me.DtGrid.DisplayLayout.Override.SelectedRowAppearance = Appearance45
        Me.DtGrid.DisplayLayout.Override.SelectTypeCell = Infragistics.Win.UltraWinGrid.SelectType.[Single]
        Me.DtGrid.DisplayLayout.Override.SelectTypeCol = Infragistics.Win.UltraWinGrid.SelectType.None
        Me.DtGrid.DisplayLayout.Override.SelectTypeRow = Infragistics.Win.UltraWinGrid.SelectType.None
        Appearance46.BackColor = System.Drawing.SystemColors.ControlLight
        Me.DtGrid.DisplayLayout.Override.TemplateAddRowAppearance = Appearance46
        Me.DtGrid.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.DtGrid.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.DtGrid.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.DtGrid.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtGrid.Location = New System.Drawing.Point(1, 37)
        Me.DtGrid.Name = "DtGrid"
        Me.DtGrid.Size = New System.Drawing.Size(723, 301)
        Me.DtGrid.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label3.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(499, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(19, 21)
        Me.Label3.TabIndex = 39
        Me.Label3.Text = "To"
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label6.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label6.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(287, 10)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(43, 21)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "Period"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdClose.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.Location = New System.Drawing.Point(651, 358)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(77, 31)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "&Close"
        '
        'dtpTo
        '
        Me.dtpTo.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dtpTo.CustomFormat = "dd-MM-yyyy"
        Me.dtpTo.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.Location = New System.Drawing.Point(524, 7)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(124, 23)
        Me.dtpTo.TabIndex = 2
        '
        'dtpFrom
        '
        Me.dtpFrom.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dtpFrom.CustomFormat = "dd-MM-yyyy"
        Me.dtpFrom.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.Location = New System.Drawing.Point(368, 7)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(125, 23)
        Me.dtpFrom.TabIndex = 1
        '
        'cmdExport
        '
        Me.cmdExport.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdExport.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdExport.Location = New System.Drawing.Point(564, 358)
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(77, 31)
        Me.cmdExport.TabIndex = 4
        Me.cmdExport.Text = "&Generate"
        '
        'grd
        '
        Me.grd.Anchor = System.Windows.Forms.AnchorStyles.None
        Appearance4.BackColor = System.Drawing.SystemColors.Window
        Appearance4.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.grd.DisplayLayout.Appearance = Appearance4
        Me.grd.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.grd.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance5.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance5.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance5.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance5.BorderColor = System.Drawing.SystemColors.Window
        Me.grd.DisplayLayout.GroupByBox.Appearance = Appearance5
        Appearance6.ForeColor = System.Drawing.SystemColors.GrayText
        Me.grd.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance6
        Me.grd.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance7.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance7.BackColor2 = System.Drawing.SystemColors.Control
        Appearance7.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance7.ForeColor = System.Drawing.SystemColors.GrayText
        Me.grd.DisplayLayout.GroupByBox.PromptAppearance = Appearance7
        Me.grd.DisplayLayout.MaxColScrollRegions = 1
        Me.grd.DisplayLayout.MaxRowScrollRegions = 1
        Appearance8.BackColor = System.Drawing.SystemColors.Window
        Appearance8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.grd.DisplayLayout.Override.ActiveCellAppearance = Appearance8
        Appearance9.BackColor = System.Drawing.SystemColors.Highlight
        Appearance9.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.DisplayLayout.Override.ActiveRowAppearance = Appearance9
        Me.grd.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.grd.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance10.BackColor = System.Drawing.SystemColors.Window
        Me.grd.DisplayLayout.Override.CardAreaAppearance = Appearance10
        Appearance11.BorderColor = System.Drawing.Color.Silver
        Appearance11.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.grd.DisplayLayout.Override.CellAppearance = Appearance11
        Me.grd.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.grd.DisplayLayout.Override.CellPadding = 0
        Appearance12.BackColor = System.Drawing.Color.FromArgb(CType(CType(211, Byte), Integer), CType(CType(156, Byte), Integer), CType(CType(10, Byte), Integer))
        Me.grd.DisplayLayout.Override.FixedHeaderAppearance = Appearance12
        Appearance13.BackColor = System.Drawing.SystemColors.Control
        Appearance13.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance13.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance13.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance13.BorderColor = System.Drawing.SystemColors.Window
        Me.grd.DisplayLayout.Override.GroupByRowAppearance = Appearance13
        Appearance14.BackColor = System.Drawing.Color.LightSteelBlue
        Appearance14.BackColor2 = System.Drawing.Color.LightSlateGray
        Appearance14.TextHAlignAsString = "Left"
        Me.grd.DisplayLayout.Override.HeaderAppearance = Appearance14
        Me.grd.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.grd.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance15.BackColor = System.Drawing.SystemColors.Window
        Appearance15.BorderColor = System.Drawing.Color.Silver
        Me.grd.DisplayLayout.Override.RowAppearance = Appearance15
        Me.grd.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance16.BackColor = System.Drawing.Color.White
        Me.grd.DisplayLayout.Override.SelectedRowAppearance = Appearance16
        Me.grd.DisplayLayout.Override.SelectTypeCell = Infragistics.Win.UltraWinGrid.SelectType.[Single]
        Me.grd.DisplayLayout.Override.SelectTypeCol = Infragistics.Win.UltraWinGrid.SelectType.None
        Me.grd.DisplayLayout.Override.SelectTypeRow = Infragistics.Win.UltraWinGrid.SelectType.None
        Appearance17.BackColor = System.Drawing.SystemColors.ControlLight
        Me.grd.DisplayLayout.Override.TemplateAddRowAppearance = Appearance17
        Me.grd.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.grd.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.grd.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.grd.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grd.Location = New System.Drawing.Point(159, 177)
        Me.grd.Name = "grd"
        Me.grd.Size = New System.Drawing.Size(220, 122)
        Me.grd.TabIndex = 46
        Me.grd.Visible = False
        '
        'pnlhqlogin
        '
        Me.pnlhqlogin.Controls.Add(Me.Label5)
        Me.pnlhqlogin.Controls.Add(Me.Label10)
        Me.pnlhqlogin.Controls.Add(Me.cmdhqlogin)
        Me.pnlhqlogin.Controls.Add(Me.txthqpassword)
        Me.pnlhqlogin.Controls.Add(Me.txthqusername)
        Me.pnlhqlogin.Controls.Add(Me.Label9)
        Me.pnlhqlogin.Controls.Add(Me.Label8)
        Me.pnlhqlogin.Location = New System.Drawing.Point(13, 9)
        Me.pnlhqlogin.Name = "pnlhqlogin"
        Me.pnlhqlogin.Size = New System.Drawing.Size(726, 392)
        Me.pnlhqlogin.TabIndex = 5
        Me.pnlhqlogin.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(171, 88)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(386, 16)
        Me.Label5.TabIndex = 63
        Me.Label5.Text = "Please enter the Head Quarters user name and password"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(260, 42)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(195, 18)
        Me.Label10.TabIndex = 62
        Me.Label10.Text = "Centralized Vat Report"
        '
        'cmdhqlogin
        '
        Me.cmdhqlogin.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdhqlogin.Location = New System.Drawing.Point(318, 240)
        Me.cmdhqlogin.Name = "cmdhqlogin"
        Me.cmdhqlogin.Size = New System.Drawing.Size(100, 31)
        Me.cmdhqlogin.TabIndex = 5
        Me.cmdhqlogin.Text = "Login"
        Me.cmdhqlogin.UseVisualStyleBackColor = True
        '
        'txthqpassword
        '
        Me.txthqpassword.AccessibleRole = System.Windows.Forms.AccessibleRole.Pane
        Me.txthqpassword.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txthqpassword.Location = New System.Drawing.Point(309, 179)
        Me.txthqpassword.MaxLength = 250
        Me.txthqpassword.Name = "txthqpassword"
        Me.txthqpassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txthqpassword.Size = New System.Drawing.Size(185, 23)
        Me.txthqpassword.TabIndex = 3
        '
        'txthqusername
        '
        Me.txthqusername.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txthqusername.Location = New System.Drawing.Point(309, 137)
        Me.txthqusername.MaxLength = 50
        Me.txthqusername.Name = "txthqusername"
        Me.txthqusername.Size = New System.Drawing.Size(185, 23)
        Me.txthqusername.TabIndex = 2
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(219, 181)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(70, 16)
        Me.Label9.TabIndex = 1
        Me.Label9.Text = "Password"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(219, 139)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(78, 16)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "User Name"
        '
        'cmbvatarea
        '
        Me.cmbvatarea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbvatarea.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbvatarea.FormattingEnabled = True
        Me.cmbvatarea.Location = New System.Drawing.Point(143, 131)
        Me.cmbvatarea.Name = "cmbvatarea"
        Me.cmbvatarea.Size = New System.Drawing.Size(150, 24)
        Me.cmbvatarea.TabIndex = 1
        '
        'cmbgroup
        '
        Me.cmbgroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbgroup.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbgroup.FormattingEnabled = True
        Me.cmbgroup.Location = New System.Drawing.Point(143, 202)
        Me.cmbgroup.Name = "cmbgroup"
        Me.cmbgroup.Size = New System.Drawing.Size(150, 24)
        Me.cmbgroup.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(30, 134)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(107, 16)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "Vat Area Name"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(30, 202)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(87, 16)
        Me.Label12.TabIndex = 3
        Me.Label12.Text = "Group Name"
        '
        'dtphqfrom
        '
        Me.dtphqfrom.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dtphqfrom.CustomFormat = "dd-MM-yyyy"
        Me.dtphqfrom.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtphqfrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtphqfrom.Location = New System.Drawing.Point(452, 180)
        Me.dtphqfrom.Name = "dtphqfrom"
        Me.dtphqfrom.Size = New System.Drawing.Size(125, 23)
        Me.dtphqfrom.TabIndex = 4
        '
        'dtphqto
        '
        Me.dtphqto.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dtphqto.CustomFormat = "dd-MM-yyyy"
        Me.dtphqto.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtphqto.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtphqto.Location = New System.Drawing.Point(452, 218)
        Me.dtphqto.Name = "dtphqto"
        Me.dtphqto.Size = New System.Drawing.Size(124, 23)
        Me.dtphqto.TabIndex = 5
        '
        'cmbhqmonth
        '
        Me.cmbhqmonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbhqmonth.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbhqmonth.FormattingEnabled = True
        Me.cmbhqmonth.Location = New System.Drawing.Point(449, 139)
        Me.cmbhqmonth.Name = "cmbhqmonth"
        Me.cmbhqmonth.Size = New System.Drawing.Size(179, 24)
        Me.cmbhqmonth.TabIndex = 3
        '
        'Label14
        '
        Me.Label14.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label14.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label14.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(395, 145)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(47, 21)
        Me.Label14.TabIndex = 57
        Me.Label14.Text = "Month"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(392, 186)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(38, 14)
        Me.Label13.TabIndex = 58
        Me.Label13.Text = "From"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(391, 221)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(22, 14)
        Me.Label15.TabIndex = 59
        Me.Label15.Text = "To"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(391, 109)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(124, 16)
        Me.Label16.TabIndex = 60
        Me.Label16.Text = "Select Tax Period"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(253, 27)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(195, 18)
        Me.Label17.TabIndex = 61
        Me.Label17.Text = "Centralized Vat Report"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(30, 72)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(352, 16)
        Me.Label18.TabIndex = 62
        Me.Label18.Text = "Select below details to download the data  from HQ"
        '
        'cmdproceed
        '
        Me.cmdproceed.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdproceed.Location = New System.Drawing.Point(452, 306)
        Me.cmdproceed.Name = "cmdproceed"
        Me.cmdproceed.Size = New System.Drawing.Size(100, 31)
        Me.cmdproceed.TabIndex = 6
        Me.cmdproceed.Text = "Proceed"
        Me.cmdproceed.UseVisualStyleBackColor = True
        '
        'pnldownload
        '
        Me.pnldownload.Controls.Add(Me.lblprogress)
        Me.pnldownload.Controls.Add(Me.cmdproceed)
        Me.pnldownload.Controls.Add(Me.Label18)
        Me.pnldownload.Controls.Add(Me.Label17)
        Me.pnldownload.Controls.Add(Me.Label16)
        Me.pnldownload.Controls.Add(Me.Label15)
        Me.pnldownload.Controls.Add(Me.Label13)
        Me.pnldownload.Controls.Add(Me.Label14)
        Me.pnldownload.Controls.Add(Me.cmbhqmonth)
        Me.pnldownload.Controls.Add(Me.dtphqto)
        Me.pnldownload.Controls.Add(Me.dtphqfrom)
        Me.pnldownload.Controls.Add(Me.Label12)
        Me.pnldownload.Controls.Add(Me.Label11)
        Me.pnldownload.Controls.Add(Me.cmbgroup)
        Me.pnldownload.Controls.Add(Me.cmbvatarea)
        Me.pnldownload.Location = New System.Drawing.Point(13, 9)
        Me.pnldownload.Name = "pnldownload"
        Me.pnldownload.Size = New System.Drawing.Size(725, 373)
        Me.pnldownload.TabIndex = 6
        Me.pnldownload.Visible = False
        '
        'lblprogress
        '
        Me.lblprogress.AutoSize = True
        Me.lblprogress.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblprogress.Location = New System.Drawing.Point(30, 276)
        Me.lblprogress.Name = "lblprogress"
        Me.lblprogress.Size = New System.Drawing.Size(0, 16)
        Me.lblprogress.TabIndex = 63
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(243, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(743, 412)
        Me.Controls.Add(Me.PANEL)
        Me.Controls.Add(Me.pnlhqlogin)
        Me.Controls.Add(Me.pnldownload)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Vat forms & E-filing"
        Me.PANEL.ResumeLayout(False)
        Me.PANEL.PerformLayout()
        CType(Me.picWebSite, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DtGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlhqlogin.ResumeLayout(False)
        Me.pnlhqlogin.PerformLayout()
        Me.pnldownload.ResumeLayout(False)
        Me.pnldownload.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
