Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.addCon = New System.Windows.Forms.Button
        Me.fName = New System.Windows.Forms.TextBox
        Me.Results = New System.Windows.Forms.TextBox
        Me.lName = New System.Windows.Forms.TextBox
        Me.eMail = New System.Windows.Forms.TextBox
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.cmdGetOrders = New System.Windows.Forms.Button
        Me.cmdGetGroup = New System.Windows.Forms.Button
        Me.cmdJustin = New System.Windows.Forms.Button
        Me.txtContactID = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtOutFFn = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtDate = New System.Windows.Forms.TextBox
        Me.cmdGetProducts = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtGeneralId = New System.Windows.Forms.TextBox
        Me.cmdGetAffiliates = New System.Windows.Forms.Button
        Me.cmdClear = New System.Windows.Forms.Button
        Me.lblMsg = New System.Windows.Forms.Label
        Me.txtKeyRaw = New System.Windows.Forms.TextBox
        Me.txtKey = New System.Windows.Forms.TextBox
        Me.txtCompany = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblCopyright = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtPth = New System.Windows.Forms.TextBox
        Me.cmdGetInvoicePayments = New System.Windows.Forms.Button
        Me.txtSynced = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.chkMonitor = New System.Windows.Forms.CheckBox
        Me.txtInactiveCloseTime = New System.Windows.Forms.TextBox
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label8 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.cboSort = New System.Windows.Forms.ComboBox
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'addCon
        '
        Me.addCon.Location = New System.Drawing.Point(438, 123)
        Me.addCon.Name = "addCon"
        Me.addCon.Size = New System.Drawing.Size(110, 37)
        Me.addCon.TabIndex = 0
        Me.addCon.Text = "Add Contact"
        Me.addCon.UseVisualStyleBackColor = True
        Me.addCon.Visible = False
        '
        'fName
        '
        Me.fName.Location = New System.Drawing.Point(438, 45)
        Me.fName.Name = "fName"
        Me.fName.Size = New System.Drawing.Size(120, 20)
        Me.fName.TabIndex = 1
        Me.fName.Text = "Jane"
        Me.fName.Visible = False
        '
        'Results
        '
        Me.Results.Location = New System.Drawing.Point(33, 235)
        Me.Results.Name = "Results"
        Me.Results.Size = New System.Drawing.Size(524, 20)
        Me.Results.TabIndex = 2
        Me.Results.Visible = False
        '
        'lName
        '
        Me.lName.Location = New System.Drawing.Point(438, 71)
        Me.lName.Name = "lName"
        Me.lName.Size = New System.Drawing.Size(120, 20)
        Me.lName.TabIndex = 5
        Me.lName.Text = "Doe"
        Me.lName.Visible = False
        '
        'eMail
        '
        Me.eMail.Location = New System.Drawing.Point(437, 97)
        Me.eMail.Name = "eMail"
        Me.eMail.Size = New System.Drawing.Size(120, 20)
        Me.eMail.TabIndex = 6
        Me.eMail.Text = "jane.doe@example.com"
        Me.eMail.Visible = False
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(11, 307)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(892, 212)
        Me.ListBox1.TabIndex = 7
        '
        'cmdGetOrders
        '
        Me.cmdGetOrders.Location = New System.Drawing.Point(726, 68)
        Me.cmdGetOrders.Name = "cmdGetOrders"
        Me.cmdGetOrders.Size = New System.Drawing.Size(135, 41)
        Me.cmdGetOrders.TabIndex = 10
        Me.cmdGetOrders.Text = "Get Orders"
        Me.cmdGetOrders.UseVisualStyleBackColor = True
        '
        'cmdGetGroup
        '
        Me.cmdGetGroup.Location = New System.Drawing.Point(285, 119)
        Me.cmdGetGroup.Name = "cmdGetGroup"
        Me.cmdGetGroup.Size = New System.Drawing.Size(135, 41)
        Me.cmdGetGroup.TabIndex = 11
        Me.cmdGetGroup.Text = "GetGrp"
        Me.cmdGetGroup.UseVisualStyleBackColor = True
        Me.cmdGetGroup.Visible = False
        '
        'cmdJustin
        '
        Me.cmdJustin.Location = New System.Drawing.Point(163, 119)
        Me.cmdJustin.Name = "cmdJustin"
        Me.cmdJustin.Size = New System.Drawing.Size(122, 29)
        Me.cmdJustin.TabIndex = 12
        Me.cmdJustin.Text = "Sam"
        Me.cmdJustin.UseVisualStyleBackColor = True
        Me.cmdJustin.Visible = False
        '
        'txtContactID
        '
        Me.txtContactID.Location = New System.Drawing.Point(65, 155)
        Me.txtContactID.Name = "txtContactID"
        Me.txtContactID.Size = New System.Drawing.Size(115, 20)
        Me.txtContactID.TabIndex = 13
        Me.txtContactID.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(60, 137)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "ContactID"
        Me.Label1.Visible = False
        '
        'txtOutFFn
        '
        Me.txtOutFFn.Location = New System.Drawing.Point(9, 210)
        Me.txtOutFFn.Name = "txtOutFFn"
        Me.txtOutFFn.Size = New System.Drawing.Size(807, 20)
        Me.txtOutFFn.TabIndex = 15
        Me.txtOutFFn.Text = "z:\InfusionSoft.valbevo"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(579, 137)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(30, 13)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Date"
        '
        'txtDate
        '
        Me.txtDate.Location = New System.Drawing.Point(582, 155)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(234, 20)
        Me.txtDate.TabIndex = 16
        '
        'cmdGetProducts
        '
        Me.cmdGetProducts.Location = New System.Drawing.Point(563, 24)
        Me.cmdGetProducts.Name = "cmdGetProducts"
        Me.cmdGetProducts.Size = New System.Drawing.Size(135, 41)
        Me.cmdGetProducts.TabIndex = 18
        Me.cmdGetProducts.Text = "Get Products"
        Me.cmdGetProducts.UseVisualStyleBackColor = True
        Me.cmdGetProducts.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(723, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(23, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "IDs"
        '
        'txtGeneralId
        '
        Me.txtGeneralId.Location = New System.Drawing.Point(726, 40)
        Me.txtGeneralId.Name = "txtGeneralId"
        Me.txtGeneralId.Size = New System.Drawing.Size(115, 20)
        Me.txtGeneralId.TabIndex = 19
        '
        'cmdGetAffiliates
        '
        Me.cmdGetAffiliates.Location = New System.Drawing.Point(563, 68)
        Me.cmdGetAffiliates.Name = "cmdGetAffiliates"
        Me.cmdGetAffiliates.Size = New System.Drawing.Size(135, 41)
        Me.cmdGetAffiliates.TabIndex = 21
        Me.cmdGetAffiliates.Text = "Get Afflicates"
        Me.cmdGetAffiliates.UseVisualStyleBackColor = True
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(815, 260)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(88, 41)
        Me.cmdClear.TabIndex = 22
        Me.cmdClear.Text = "Clear"
        Me.cmdClear.UseVisualStyleBackColor = True
        '
        'lblMsg
        '
        Me.lblMsg.AutoSize = True
        Me.lblMsg.Location = New System.Drawing.Point(12, 548)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(39, 13)
        Me.lblMsg.TabIndex = 23
        Me.lblMsg.Text = "Label4"
        '
        'txtKeyRaw
        '
        Me.txtKeyRaw.Location = New System.Drawing.Point(11, 260)
        Me.txtKeyRaw.Name = "txtKeyRaw"
        Me.txtKeyRaw.Size = New System.Drawing.Size(524, 20)
        Me.txtKeyRaw.TabIndex = 24
        Me.txtKeyRaw.Visible = False
        '
        'txtKey
        '
        Me.txtKey.Location = New System.Drawing.Point(11, 79)
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(349, 20)
        Me.txtKey.TabIndex = 25
        '
        'txtCompany
        '
        Me.txtCompany.Location = New System.Drawing.Point(11, 35)
        Me.txtCompany.Name = "txtCompany"
        Me.txtCompany.Size = New System.Drawing.Size(274, 20)
        Me.txtCompany.TabIndex = 26
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 13)
        Me.Label4.TabIndex = 27
        Me.Label4.Text = "User"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 63)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(48, 13)
        Me.Label5.TabIndex = 28
        Me.Label5.Text = "PassKey"
        '
        'lblCopyright
        '
        Me.lblCopyright.AutoSize = True
        Me.lblCopyright.Location = New System.Drawing.Point(9, 576)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(370, 13)
        Me.lblCopyright.TabIndex = 29
        Me.lblCopyright.Text = "Copyright 2008 LorveTor Corp. Springfield, USA - All Rights Reserved"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 195)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(139, 13)
        Me.Label6.TabIndex = 30
        Me.Label6.Text = "Output File Name (Full Path)"
        '
        'txtPth
        '
        Me.txtPth.Location = New System.Drawing.Point(14, 286)
        Me.txtPth.Name = "txtPth"
        Me.txtPth.Size = New System.Drawing.Size(774, 20)
        Me.txtPth.TabIndex = 31
        Me.txtPth.Visible = False
        '
        'cmdGetInvoicePayments
        '
        Me.cmdGetInvoicePayments.Location = New System.Drawing.Point(726, 113)
        Me.cmdGetInvoicePayments.Name = "cmdGetInvoicePayments"
        Me.cmdGetInvoicePayments.Size = New System.Drawing.Size(135, 41)
        Me.cmdGetInvoicePayments.TabIndex = 32
        Me.cmdGetInvoicePayments.Text = "Get Payments"
        Me.cmdGetInvoicePayments.UseVisualStyleBackColor = True
        '
        'txtSynced
        '
        Me.txtSynced.Location = New System.Drawing.Point(615, 187)
        Me.txtSynced.Name = "txtSynced"
        Me.txtSynced.Size = New System.Drawing.Size(114, 20)
        Me.txtSynced.TabIndex = 33
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(579, 187)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(43, 13)
        Me.Label7.TabIndex = 34
        Me.Label7.Text = "Synced"
        '
        'chkMonitor
        '
        Me.chkMonitor.AutoSize = True
        Me.chkMonitor.Location = New System.Drawing.Point(827, 180)
        Me.chkMonitor.Name = "chkMonitor"
        Me.chkMonitor.Size = New System.Drawing.Size(61, 17)
        Me.chkMonitor.TabIndex = 35
        Me.chkMonitor.Text = "Monitor"
        Me.chkMonitor.UseVisualStyleBackColor = True
        '
        'txtInactiveCloseTime
        '
        Me.txtInactiveCloseTime.Location = New System.Drawing.Point(699, 253)
        Me.txtInactiveCloseTime.Name = "txtInactiveCloseTime"
        Me.txtInactiveCloseTime.Size = New System.Drawing.Size(79, 20)
        Me.txtInactiveCloseTime.TabIndex = 36
        Me.txtInactiveCloseTime.Text = "300"
        '
        'FileSystemWatcher1
        '
        Me.FileSystemWatcher1.EnableRaisingEvents = True
        Me.FileSystemWatcher1.SynchronizingObject = Me
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TabControl1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1002, 647)
        Me.GroupBox1.TabIndex = 37
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "GroupBox1"
        Me.GroupBox1.Visible = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(6, 19)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(942, 622)
        Me.TabControl1.TabIndex = 37
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.cboSort)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.txtInactiveCloseTime)
        Me.TabPage1.Controls.Add(Me.txtGeneralId)
        Me.TabPage1.Controls.Add(Me.addCon)
        Me.TabPage1.Controls.Add(Me.cmdGetAffiliates)
        Me.TabPage1.Controls.Add(Me.chkMonitor)
        Me.TabPage1.Controls.Add(Me.cmdGetProducts)
        Me.TabPage1.Controls.Add(Me.fName)
        Me.TabPage1.Controls.Add(Me.cmdClear)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Results)
        Me.TabPage1.Controls.Add(Me.txtDate)
        Me.TabPage1.Controls.Add(Me.txtSynced)
        Me.TabPage1.Controls.Add(Me.txtKeyRaw)
        Me.TabPage1.Controls.Add(Me.lName)
        Me.TabPage1.Controls.Add(Me.txtOutFFn)
        Me.TabPage1.Controls.Add(Me.cmdGetInvoicePayments)
        Me.TabPage1.Controls.Add(Me.txtKey)
        Me.TabPage1.Controls.Add(Me.eMail)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.txtPth)
        Me.TabPage1.Controls.Add(Me.txtCompany)
        Me.TabPage1.Controls.Add(Me.ListBox1)
        Me.TabPage1.Controls.Add(Me.txtContactID)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.cmdJustin)
        Me.TabPage1.Controls.Add(Me.cmdGetOrders)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.cmdGetGroup)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(934, 596)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(696, 237)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(98, 13)
        Me.Label8.TabIndex = 37
        Me.Label8.Text = "Close Time In Secs"
        '
        'TabPage2
        '
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(934, 596)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'cboSort
        '
        Me.cboSort.FormattingEnabled = True
        Me.cboSort.Location = New System.Drawing.Point(849, 208)
        Me.cboSort.Name = "cboSort"
        Me.cboSort.Size = New System.Drawing.Size(53, 21)
        Me.cboSort.Sorted = True
        Me.cboSort.TabIndex = 38
        Me.cboSort.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ClientSize = New System.Drawing.Size(1196, 671)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblMsg)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "LorveTor Infusionsoft Downloader"
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents addCon As System.Windows.Forms.Button
    Friend WithEvents fName As System.Windows.Forms.TextBox
    Friend WithEvents Results As System.Windows.Forms.TextBox
    Friend WithEvents lName As System.Windows.Forms.TextBox
    Friend WithEvents eMail As System.Windows.Forms.TextBox
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents cmdGetOrders As System.Windows.Forms.Button
    Friend WithEvents cmdGetGroup As System.Windows.Forms.Button
    Friend WithEvents cmdJustin As System.Windows.Forms.Button
    Friend WithEvents txtContactID As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtOutFFn As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetProducts As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtGeneralId As System.Windows.Forms.TextBox
    Friend WithEvents cmdGetAffiliates As System.Windows.Forms.Button
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents txtKeyRaw As System.Windows.Forms.TextBox
    Friend WithEvents txtKey As System.Windows.Forms.TextBox
End Class
