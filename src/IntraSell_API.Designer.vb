<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class IntraSell_API
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IntraSell_API))
        Me.chkAPIAutomStarten = New System.Windows.Forms.CheckBox()
        Me.TextBoxMessages = New System.Windows.Forms.TextBox()
        Me.TextBoxMandant = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.TestsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListeRechnungenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GetDokumentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TagesberichtToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HilfeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UcMqttSubscriberAPI = New IntraSell_MQTT.ucMqttSubscriber()
        Me.GetRechnungToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkAPIAutomStarten
        '
        Me.chkAPIAutomStarten.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAPIAutomStarten.AutoSize = True
        Me.chkAPIAutomStarten.Location = New System.Drawing.Point(855, 36)
        Me.chkAPIAutomStarten.Name = "chkAPIAutomStarten"
        Me.chkAPIAutomStarten.Size = New System.Drawing.Size(141, 17)
        Me.chkAPIAutomStarten.TabIndex = 6
        Me.chkAPIAutomStarten.Text = "API Automatisch Starten"
        Me.chkAPIAutomStarten.UseVisualStyleBackColor = True
        '
        'TextBoxMessages
        '
        Me.TextBoxMessages.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxMessages.Location = New System.Drawing.Point(12, 82)
        Me.TextBoxMessages.Multiline = True
        Me.TextBoxMessages.Name = "TextBoxMessages"
        Me.TextBoxMessages.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxMessages.Size = New System.Drawing.Size(984, 356)
        Me.TextBoxMessages.TabIndex = 5
        '
        'TextBoxMandant
        '
        Me.TextBoxMandant.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxMandant.Location = New System.Drawing.Point(708, 34)
        Me.TextBoxMandant.Name = "TextBoxMandant"
        Me.TextBoxMandant.Size = New System.Drawing.Size(141, 20)
        Me.TextBoxMandant.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(653, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Mandant"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestsToolStripMenuItem, Me.HilfeToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1008, 24)
        Me.MenuStrip1.TabIndex = 9
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TestsToolStripMenuItem
        '
        Me.TestsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ListeRechnungenToolStripMenuItem, Me.GetDokumentToolStripMenuItem, Me.TagesberichtToolStripMenuItem, Me.GetRechnungToolStripMenuItem})
        Me.TestsToolStripMenuItem.Name = "TestsToolStripMenuItem"
        Me.TestsToolStripMenuItem.Size = New System.Drawing.Size(45, 20)
        Me.TestsToolStripMenuItem.Text = "Tests"
        '
        'ListeRechnungenToolStripMenuItem
        '
        Me.ListeRechnungenToolStripMenuItem.Name = "ListeRechnungenToolStripMenuItem"
        Me.ListeRechnungenToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.ListeRechnungenToolStripMenuItem.Text = "Rechnungen auflisten"
        '
        'GetDokumentToolStripMenuItem
        '
        Me.GetDokumentToolStripMenuItem.Name = "GetDokumentToolStripMenuItem"
        Me.GetDokumentToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.GetDokumentToolStripMenuItem.Text = "GetDokument"
        '
        'TagesberichtToolStripMenuItem
        '
        Me.TagesberichtToolStripMenuItem.Name = "TagesberichtToolStripMenuItem"
        Me.TagesberichtToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.TagesberichtToolStripMenuItem.Text = "Tagesbericht"
        '
        'HilfeToolStripMenuItem
        '
        Me.HilfeToolStripMenuItem.Name = "HilfeToolStripMenuItem"
        Me.HilfeToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HilfeToolStripMenuItem.Text = "Hilfe"
        '
        'UcMqttSubscriberAPI
        '
        Me.UcMqttSubscriberAPI.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcMqttSubscriberAPI.Location = New System.Drawing.Point(12, 36)
        Me.UcMqttSubscriberAPI.Name = "UcMqttSubscriberAPI"
        Me.UcMqttSubscriberAPI.Size = New System.Drawing.Size(635, 29)
        Me.UcMqttSubscriberAPI.TabIndex = 4
        '
        'GetRechnungToolStripMenuItem
        '
        Me.GetRechnungToolStripMenuItem.Name = "GetRechnungToolStripMenuItem"
        Me.GetRechnungToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.GetRechnungToolStripMenuItem.Text = "GetVorgang"
        '
        'IntraSell_API
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 450)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxMandant)
        Me.Controls.Add(Me.chkAPIAutomStarten)
        Me.Controls.Add(Me.TextBoxMessages)
        Me.Controls.Add(Me.UcMqttSubscriberAPI)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "IntraSell_API"
        Me.Text = "IntraSell API, Version 2026.09.22"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkAPIAutomStarten As CheckBox
    Friend WithEvents TextBoxMessages As TextBox
    Friend WithEvents UcMqttSubscriberAPI As IntraSell_MQTT.ucMqttSubscriber
    Friend WithEvents TextBoxMandant As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents TestsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListeRechnungenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GetDokumentToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HilfeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TagesberichtToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GetRechnungToolStripMenuItem As ToolStripMenuItem
End Class
