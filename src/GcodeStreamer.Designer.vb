<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GcodeStreamer
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GcodeStreamer))
        Me.btScan = New System.Windows.Forms.Button()
        Me.cbPorts = New System.Windows.Forms.ComboBox()
        Me.btConnect = New System.Windows.Forms.Button()
        Me.rtbConsole = New System.Windows.Forms.RichTextBox()
        Me.btSend = New System.Windows.Forms.Button()
        Me.txtCommand = New System.Windows.Forms.TextBox()
        Me.lbxGcode = New System.Windows.Forms.ListBox()
        Me.btRun = New System.Windows.Forms.Button()
        Me.btStop = New System.Windows.Forms.Button()
        Me.pic3d = New System.Windows.Forms.PictureBox()
        Me.lbWireLength = New System.Windows.Forms.Label()
        Me.lbWingLength = New System.Windows.Forms.Label()
        Me.tmrStatus = New System.Windows.Forms.Timer(Me.components)
        Me.btSetZero = New System.Windows.Forms.Button()
        Me.btXminus = New System.Windows.Forms.Button()
        Me.btXplus = New System.Windows.Forms.Button()
        Me.btYplus = New System.Windows.Forms.Button()
        Me.btYminus = New System.Windows.Forms.Button()
        Me.tmrJog = New System.Windows.Forms.Timer(Me.components)
        Me.txtDroX = New System.Windows.Forms.TextBox()
        Me.txtDroY = New System.Windows.Forms.TextBox()
        Me.txtDroZ = New System.Windows.Forms.TextBox()
        Me.txtDroA = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btYZminus = New System.Windows.Forms.Button()
        Me.btYZplus = New System.Windows.Forms.Button()
        Me.btXAplus = New System.Windows.Forms.Button()
        Me.btXAminus = New System.Windows.Forms.Button()
        Me.btZminus = New System.Windows.Forms.Button()
        Me.btZplus = New System.Windows.Forms.Button()
        Me.btAplus = New System.Windows.Forms.Button()
        Me.btAminus = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFeedrate = New System.Windows.Forms.TextBox()
        Me.txtDistance = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btGotoZero = New System.Windows.Forms.Button()
        Me.btHotWire = New System.Windows.Forms.Button()
        Me.txtHotWire = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.txtVerticalAngle = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtWireLength = New System.Windows.Forms.TextBox()
        Me.txtWingLength = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.txtFeed = New System.Windows.Forms.TextBox()
        Me.MainMenuStripControl = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuOpenSwap = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuSpecialMoves = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuAction1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LanguageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btFind = New System.Windows.Forms.Button()
        CType(Me.pic3d, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.MainMenuStripControl.SuspendLayout()
        Me.SuspendLayout()
        '
        'btScan
        '
        resources.ApplyResources(Me.btScan, "btScan")
        Me.btScan.Name = "btScan"
        Me.btScan.UseVisualStyleBackColor = True
        '
        'cbPorts
        '
        Me.cbPorts.FormattingEnabled = True
        resources.ApplyResources(Me.cbPorts, "cbPorts")
        Me.cbPorts.Name = "cbPorts"
        '
        'btConnect
        '
        resources.ApplyResources(Me.btConnect, "btConnect")
        Me.btConnect.Name = "btConnect"
        Me.btConnect.UseVisualStyleBackColor = True
        '
        'rtbConsole
        '
        resources.ApplyResources(Me.rtbConsole, "rtbConsole")
        Me.rtbConsole.Name = "rtbConsole"
        '
        'btSend
        '
        resources.ApplyResources(Me.btSend, "btSend")
        Me.btSend.Name = "btSend"
        Me.btSend.UseVisualStyleBackColor = True
        '
        'txtCommand
        '
        resources.ApplyResources(Me.txtCommand, "txtCommand")
        Me.txtCommand.Name = "txtCommand"
        '
        'lbxGcode
        '
        Me.lbxGcode.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbxGcode.FormattingEnabled = True
        resources.ApplyResources(Me.lbxGcode, "lbxGcode")
        Me.lbxGcode.Name = "lbxGcode"
        '
        'btRun
        '
        resources.ApplyResources(Me.btRun, "btRun")
        Me.btRun.Name = "btRun"
        Me.btRun.UseVisualStyleBackColor = True
        '
        'btStop
        '
        Me.btStop.ForeColor = System.Drawing.Color.Crimson
        resources.ApplyResources(Me.btStop, "btStop")
        Me.btStop.Name = "btStop"
        Me.btStop.UseVisualStyleBackColor = True
        '
        'pic3d
        '
        resources.ApplyResources(Me.pic3d, "pic3d")
        Me.pic3d.Name = "pic3d"
        Me.pic3d.TabStop = False
        '
        'lbWireLength
        '
        resources.ApplyResources(Me.lbWireLength, "lbWireLength")
        Me.lbWireLength.Name = "lbWireLength"
        '
        'lbWingLength
        '
        resources.ApplyResources(Me.lbWingLength, "lbWingLength")
        Me.lbWingLength.Name = "lbWingLength"
        '
        'btSetZero
        '
        resources.ApplyResources(Me.btSetZero, "btSetZero")
        Me.btSetZero.Name = "btSetZero"
        Me.btSetZero.UseVisualStyleBackColor = True
        '
        'btXminus
        '
        resources.ApplyResources(Me.btXminus, "btXminus")
        Me.btXminus.Name = "btXminus"
        Me.btXminus.UseVisualStyleBackColor = True
        '
        'btXplus
        '
        resources.ApplyResources(Me.btXplus, "btXplus")
        Me.btXplus.Name = "btXplus"
        Me.btXplus.UseVisualStyleBackColor = True
        '
        'btYplus
        '
        resources.ApplyResources(Me.btYplus, "btYplus")
        Me.btYplus.Name = "btYplus"
        Me.btYplus.UseVisualStyleBackColor = True
        '
        'btYminus
        '
        resources.ApplyResources(Me.btYminus, "btYminus")
        Me.btYminus.Name = "btYminus"
        Me.btYminus.UseVisualStyleBackColor = True
        '
        'txtDroX
        '
        resources.ApplyResources(Me.txtDroX, "txtDroX")
        Me.txtDroX.Name = "txtDroX"
        '
        'txtDroY
        '
        resources.ApplyResources(Me.txtDroY, "txtDroY")
        Me.txtDroY.Name = "txtDroY"
        '
        'txtDroZ
        '
        resources.ApplyResources(Me.txtDroZ, "txtDroZ")
        Me.txtDroZ.Name = "txtDroZ"
        '
        'txtDroA
        '
        resources.ApplyResources(Me.txtDroA, "txtDroA")
        Me.txtDroA.Name = "txtDroA"
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.TextBox1, "TextBox1")
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.btSetZero)
        Me.Panel1.Controls.Add(Me.TextBox1)
        Me.Panel1.Controls.Add(Me.txtDroZ)
        Me.Panel1.Controls.Add(Me.txtDroA)
        Me.Panel1.Controls.Add(Me.txtDroY)
        Me.Panel1.Controls.Add(Me.txtDroX)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'btYZminus
        '
        resources.ApplyResources(Me.btYZminus, "btYZminus")
        Me.btYZminus.Name = "btYZminus"
        Me.btYZminus.UseVisualStyleBackColor = True
        '
        'btYZplus
        '
        resources.ApplyResources(Me.btYZplus, "btYZplus")
        Me.btYZplus.Name = "btYZplus"
        Me.btYZplus.UseVisualStyleBackColor = True
        '
        'btXAplus
        '
        resources.ApplyResources(Me.btXAplus, "btXAplus")
        Me.btXAplus.Name = "btXAplus"
        Me.btXAplus.UseVisualStyleBackColor = True
        '
        'btXAminus
        '
        resources.ApplyResources(Me.btXAminus, "btXAminus")
        Me.btXAminus.Name = "btXAminus"
        Me.btXAminus.UseVisualStyleBackColor = True
        '
        'btZminus
        '
        resources.ApplyResources(Me.btZminus, "btZminus")
        Me.btZminus.Name = "btZminus"
        Me.btZminus.UseVisualStyleBackColor = True
        '
        'btZplus
        '
        resources.ApplyResources(Me.btZplus, "btZplus")
        Me.btZplus.Name = "btZplus"
        Me.btZplus.UseVisualStyleBackColor = True
        '
        'btAplus
        '
        resources.ApplyResources(Me.btAplus, "btAplus")
        Me.btAplus.Name = "btAplus"
        Me.btAplus.UseVisualStyleBackColor = True
        '
        'btAminus
        '
        resources.ApplyResources(Me.btAminus, "btAminus")
        Me.btAminus.Name = "btAminus"
        Me.btAminus.UseVisualStyleBackColor = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtFeedrate
        '
        resources.ApplyResources(Me.txtFeedrate, "txtFeedrate")
        Me.txtFeedrate.Name = "txtFeedrate"
        '
        'txtDistance
        '
        resources.ApplyResources(Me.txtDistance, "txtDistance")
        Me.txtDistance.Name = "txtDistance"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'btGotoZero
        '
        resources.ApplyResources(Me.btGotoZero, "btGotoZero")
        Me.btGotoZero.Name = "btGotoZero"
        Me.btGotoZero.UseVisualStyleBackColor = True
        '
        'btHotWire
        '
        resources.ApplyResources(Me.btHotWire, "btHotWire")
        Me.btHotWire.Name = "btHotWire"
        Me.btHotWire.UseVisualStyleBackColor = True
        '
        'txtHotWire
        '
        resources.ApplyResources(Me.txtHotWire, "txtHotWire")
        Me.txtHotWire.Name = "txtHotWire"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Controls.Add(Me.txtCommand)
        Me.Panel2.Controls.Add(Me.btSend)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.txtVerticalAngle)
        Me.Panel3.Controls.Add(Me.Label9)
        Me.Panel3.Controls.Add(Me.Label5)
        Me.Panel3.Controls.Add(Me.btGotoZero)
        Me.Panel3.Controls.Add(Me.txtDistance)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Controls.Add(Me.txtFeedrate)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.btZminus)
        Me.Panel3.Controls.Add(Me.btZplus)
        Me.Panel3.Controls.Add(Me.btAplus)
        Me.Panel3.Controls.Add(Me.btAminus)
        Me.Panel3.Controls.Add(Me.btYZminus)
        Me.Panel3.Controls.Add(Me.btYZplus)
        Me.Panel3.Controls.Add(Me.btXAplus)
        Me.Panel3.Controls.Add(Me.btXAminus)
        Me.Panel3.Controls.Add(Me.btYminus)
        Me.Panel3.Controls.Add(Me.btYplus)
        Me.Panel3.Controls.Add(Me.btXplus)
        Me.Panel3.Controls.Add(Me.btXminus)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'txtVerticalAngle
        '
        resources.ApplyResources(Me.txtVerticalAngle, "txtVerticalAngle")
        Me.txtVerticalAngle.Name = "txtVerticalAngle"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'Panel4
        '
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel4.Controls.Add(Me.Label6)
        Me.Panel4.Controls.Add(Me.txtHotWire)
        Me.Panel4.Controls.Add(Me.Label3)
        Me.Panel4.Controls.Add(Me.btHotWire)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Panel5
        '
        Me.Panel5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel5.Controls.Add(Me.Label7)
        Me.Panel5.Controls.Add(Me.btStop)
        Me.Panel5.Controls.Add(Me.btRun)
        Me.Panel5.Controls.Add(Me.lbxGcode)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'Panel6
        '
        Me.Panel6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel6.Controls.Add(Me.Label8)
        Me.Panel6.Controls.Add(Me.btConnect)
        Me.Panel6.Controls.Add(Me.cbPorts)
        Me.Panel6.Controls.Add(Me.btScan)
        resources.ApplyResources(Me.Panel6, "Panel6")
        Me.Panel6.Name = "Panel6"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'txtWireLength
        '
        resources.ApplyResources(Me.txtWireLength, "txtWireLength")
        Me.txtWireLength.Name = "txtWireLength"
        '
        'txtWingLength
        '
        resources.ApplyResources(Me.txtWingLength, "txtWingLength")
        Me.txtWingLength.Name = "txtWingLength"
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'Panel7
        '
        Me.Panel7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel7.Controls.Add(Me.txtFeed)
        Me.Panel7.Controls.Add(Me.Label10)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'txtFeed
        '
        resources.ApplyResources(Me.txtFeed, "txtFeed")
        Me.txtFeed.Name = "txtFeed"
        Me.txtFeed.ReadOnly = True
        '
        'MainMenuStripControl
        '
        Me.MainMenuStripControl.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.menuSpecialMoves, Me.HelpToolStripMenuItem})
        resources.ApplyResources(Me.MainMenuStripControl, "MainMenuStripControl")
        Me.MainMenuStripControl.Name = "MainMenuStripControl"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuOpen, Me.menuOpenSwap})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        '
        'menuOpen
        '
        Me.menuOpen.Name = "menuOpen"
        resources.ApplyResources(Me.menuOpen, "menuOpen")
        '
        'menuOpenSwap
        '
        Me.menuOpenSwap.Name = "menuOpenSwap"
        resources.ApplyResources(Me.menuOpenSwap, "menuOpenSwap")
        '
        'menuSpecialMoves
        '
        Me.menuSpecialMoves.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuAction1})
        Me.menuSpecialMoves.Name = "menuSpecialMoves"
        resources.ApplyResources(Me.menuSpecialMoves, "menuSpecialMoves")
        '
        'menuAction1
        '
        Me.menuAction1.Name = "menuAction1"
        resources.ApplyResources(Me.menuAction1, "menuAction1")
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LanguageToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        resources.ApplyResources(Me.HelpToolStripMenuItem, "HelpToolStripMenuItem")
        '
        'LanguageToolStripMenuItem
        '
        Me.LanguageToolStripMenuItem.Name = "LanguageToolStripMenuItem"
        resources.ApplyResources(Me.LanguageToolStripMenuItem, "LanguageToolStripMenuItem")
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        resources.ApplyResources(Me.AboutToolStripMenuItem, "AboutToolStripMenuItem")
        '
        'btFind
        '
        resources.ApplyResources(Me.btFind, "btFind")
        Me.btFind.Name = "btFind"
        Me.btFind.UseVisualStyleBackColor = True
        '
        'GcodeStreamer
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btFind)
        Me.Controls.Add(Me.Panel7)
        Me.Controls.Add(Me.txtWingLength)
        Me.Controls.Add(Me.txtWireLength)
        Me.Controls.Add(Me.Panel6)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lbWingLength)
        Me.Controls.Add(Me.lbWireLength)
        Me.Controls.Add(Me.pic3d)
        Me.Controls.Add(Me.rtbConsole)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.MainMenuStripControl)
        Me.MainMenuStrip = Me.MainMenuStripControl
        Me.Name = "GcodeStreamer"
        CType(Me.pic3d, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.MainMenuStripControl.ResumeLayout(False)
        Me.MainMenuStripControl.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btScan As Button
    Friend WithEvents cbPorts As ComboBox
    Friend WithEvents btConnect As Button
    Friend WithEvents rtbConsole As RichTextBox
    Friend WithEvents btSend As Button
    Friend WithEvents txtCommand As TextBox
    Friend WithEvents lbxGcode As ListBox
    Friend WithEvents btRun As Button
    Friend WithEvents btStop As Button
    Friend WithEvents pic3d As PictureBox
    Friend WithEvents lbWireLength As Label
    Friend WithEvents lbWingLength As Label
    Friend WithEvents tmrStatus As Timer
    Friend WithEvents btSetZero As Button
    Friend WithEvents btXminus As Button
    Friend WithEvents btXplus As Button
    Friend WithEvents btYplus As Button
    Friend WithEvents btYminus As Button
    Friend WithEvents tmrJog As Timer
    'axis values
    Friend WithEvents txtDroX As TextBox
    Friend WithEvents txtDroY As TextBox
    Friend WithEvents txtDroZ As TextBox
    Friend WithEvents txtDroA As TextBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btYZminus As Button
    Friend WithEvents btYZplus As Button
    Friend WithEvents btXAplus As Button
    Friend WithEvents btXAminus As Button
    Friend WithEvents btZminus As Button
    Friend WithEvents btZplus As Button
    Friend WithEvents btAplus As Button
    Friend WithEvents btAminus As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtFeedrate As TextBox
    Friend WithEvents txtDistance As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents btGotoZero As Button
    Friend WithEvents btHotWire As Button
    Friend WithEvents txtHotWire As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label5 As Label
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Label6 As Label
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Label7 As Label
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Label8 As Label
    Friend WithEvents txtWireLength As TextBox
    Friend WithEvents txtWingLength As TextBox
    Friend WithEvents txtVerticalAngle As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Panel7 As Panel
    Friend WithEvents txtFeed As TextBox
    Friend WithEvents MainMenuStripControl As MenuStrip
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents menuSpecialMoves As ToolStripMenuItem
    Friend WithEvents menuAction1 As ToolStripMenuItem
    Friend WithEvents menuOpen As ToolStripMenuItem
    Friend WithEvents menuOpenSwap As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LanguageToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents btFind As Button
End Class
