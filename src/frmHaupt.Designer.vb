<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHaupt
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.toolLeiste = New System.Windows.Forms.ToolStrip
        Me.btnHinzufuegen = New System.Windows.Forms.ToolStripButton
        Me.btnEntfernen = New System.Windows.Forms.ToolStripButton
        Me.btnLeeren = New System.Windows.Forms.ToolStripButton
        Me.sepUmwandeln = New System.Windows.Forms.ToolStripSeparator
        Me.btnUmwandeln = New System.Windows.Forms.ToolStripButton
        Me.btnAbbrechen = New System.Windows.Forms.ToolStripButton
        Me.statusLeiste = New System.Windows.Forms.StatusStrip
        Me.lblStand = New System.Windows.Forms.ToolStripStatusLabel
        Me.prgFortschritt = New System.Windows.Forms.ToolStripProgressBar
        Me.splitMain = New System.Windows.Forms.SplitContainer
        Me.gridDateien = New System.Windows.Forms.DataGridView
        Me.colDatei = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colGroesse = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colGroesseZiel = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colZustand = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colErgebnis = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colOrdner = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.gridHinweise = New System.Windows.Forms.DataGridView
        Me.colHinweisDatei = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colHinweisText = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.toolLeiste.SuspendLayout()
        Me.statusLeiste.SuspendLayout()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        CType(Me.gridDateien, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridHinweise, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'toolLeiste
        '
        Me.toolLeiste.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.toolLeiste.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnHinzufuegen, Me.btnEntfernen, Me.btnLeeren, Me.sepUmwandeln, Me.btnUmwandeln, Me.btnAbbrechen})
        Me.toolLeiste.Location = New System.Drawing.Point(0, 0)
        Me.toolLeiste.Name = "toolLeiste"
        Me.toolLeiste.Size = New System.Drawing.Size(900, 25)
        Me.toolLeiste.TabIndex = 0
        Me.toolLeiste.AccessibleName = "Werkzeugleiste"
        '
        'btnHinzufuegen
        '
        Me.btnHinzufuegen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnHinzufuegen.Name = "btnHinzufuegen"
        Me.btnHinzufuegen.Text = "Dateien &hinzufügen"
        Me.btnHinzufuegen.ToolTipText = "Austauschdateien zur Arbeitsliste hinzufügen (Strg+O)"
        '
        'btnEntfernen
        '
        Me.btnEntfernen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnEntfernen.Name = "btnEntfernen"
        Me.btnEntfernen.Text = "&Entfernen"
        Me.btnEntfernen.ToolTipText = "Die ausgewählten Dateien aus der Liste nehmen (Entf)"
        '
        'btnLeeren
        '
        Me.btnLeeren.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnLeeren.Name = "btnLeeren"
        Me.btnLeeren.Text = "Liste &leeren"
        Me.btnLeeren.ToolTipText = "Alle Dateien aus der Liste nehmen"
        '
        'sepUmwandeln
        '
        Me.sepUmwandeln.Name = "sepUmwandeln"
        '
        'btnUmwandeln
        '
        Me.btnUmwandeln.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnUmwandeln.Name = "btnUmwandeln"
        Me.btnUmwandeln.Text = "&Umwandeln"
        Me.btnUmwandeln.ToolTipText = "Alle wartenden Dateien nacheinander umwandeln (F5)"
        '
        'btnAbbrechen
        '
        Me.btnAbbrechen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnAbbrechen.Name = "btnAbbrechen"
        Me.btnAbbrechen.Text = "&Abbrechen"
        Me.btnAbbrechen.ToolTipText = "Den laufenden Stapel an der nächsten Tabellengrenze beenden"
        '
        'statusLeiste
        '
        Me.statusLeiste.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStand, Me.prgFortschritt})
        Me.statusLeiste.Location = New System.Drawing.Point(0, 478)
        Me.statusLeiste.Name = "statusLeiste"
        Me.statusLeiste.Size = New System.Drawing.Size(900, 22)
        Me.statusLeiste.TabIndex = 2
        '
        'lblStand
        '
        Me.lblStand.Name = "lblStand"
        Me.lblStand.Spring = True
        Me.lblStand.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStand.AccessibleDescription = "Was gerade geschieht"
        '
        'prgFortschritt
        '
        Me.prgFortschritt.Name = "prgFortschritt"
        Me.prgFortschritt.Size = New System.Drawing.Size(220, 16)
        Me.prgFortschritt.AccessibleDescription = "Fortschritt des Stapels"
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.Location = New System.Drawing.Point(0, 25)
        Me.splitMain.Name = "splitMain"
        Me.splitMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.gridDateien)
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.gridHinweise)
        Me.splitMain.Size = New System.Drawing.Size(900, 453)
        Me.splitMain.SplitterDistance = 300
        Me.splitMain.TabIndex = 1
        '
        'gridDateien
        '
        Me.gridDateien.AllowUserToAddRows = False
        Me.gridDateien.AllowUserToDeleteRows = False
        Me.gridDateien.AllowUserToResizeRows = False
        Me.gridDateien.AutoGenerateColumns = False
        Me.gridDateien.BackgroundColor = System.Drawing.SystemColors.Window
        Me.gridDateien.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridDateien.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colDatei, Me.colGroesse, Me.colGroesseZiel, Me.colZustand, Me.colErgebnis, Me.colOrdner})
        Me.gridDateien.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridDateien.Name = "gridDateien"
        Me.gridDateien.ReadOnly = True
        Me.gridDateien.RowHeadersVisible = False
        Me.gridDateien.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gridDateien.TabIndex = 0
        Me.gridDateien.AccessibleName = "Dateiliste"
        Me.gridDateien.AccessibleDescription = "Die umzuwandelnden Austauschdateien"
        '
        'colDatei
        '
        Me.colDatei.DataPropertyName = "Datei"
        Me.colDatei.HeaderText = "Datei"
        Me.colDatei.Name = "colDatei"
        Me.colDatei.Width = 240
        '
        'colGroesse
        '
        Me.colGroesse.DataPropertyName = "Groesse"
        Me.colGroesse.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colGroesse.DefaultCellStyle.Format = "N1"
        Me.colGroesse.HeaderText = "MB"
        Me.colGroesse.Name = "colGroesse"
        Me.colGroesse.Width = 70
        '
        'colGroesseZiel
        '
        Me.colGroesseZiel.DataPropertyName = "GroesseZiel"
        Me.colGroesseZiel.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colGroesseZiel.DefaultCellStyle.Format = "N1"
        Me.colGroesseZiel.HeaderText = "MB Ziel"
        Me.colGroesseZiel.Name = "colGroesseZiel"
        Me.colGroesseZiel.Width = 70
        '
        'colZustand
        '
        Me.colZustand.DataPropertyName = "Zustand"
        Me.colZustand.HeaderText = "Stand"
        Me.colZustand.Name = "colZustand"
        Me.colZustand.Width = 70
        '
        'colErgebnis
        '
        Me.colErgebnis.DataPropertyName = "Ergebnis"
        Me.colErgebnis.HeaderText = "Ergebnis"
        Me.colErgebnis.Name = "colErgebnis"
        Me.colErgebnis.Width = 330
        '
        'colOrdner
        '
        Me.colOrdner.DataPropertyName = "Ordner"
        Me.colOrdner.HeaderText = "Ordner"
        Me.colOrdner.Name = "colOrdner"
        Me.colOrdner.Width = 260
        '
        'gridHinweise
        '
        Me.gridHinweise.AllowUserToAddRows = False
        Me.gridHinweise.AllowUserToDeleteRows = False
        Me.gridHinweise.AllowUserToResizeRows = False
        Me.gridHinweise.AutoGenerateColumns = False
        Me.gridHinweise.BackgroundColor = System.Drawing.SystemColors.Window
        Me.gridHinweise.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridHinweise.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colHinweisDatei, Me.colHinweisText})
        Me.gridHinweise.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridHinweise.Name = "gridHinweise"
        Me.gridHinweise.ReadOnly = True
        Me.gridHinweise.RowHeadersVisible = False
        Me.gridHinweise.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gridHinweise.TabIndex = 1
        Me.gridHinweise.AccessibleName = "Hinweise"
        Me.gridHinweise.AccessibleDescription = "Was übersprungen wurde und warum"
        '
        'colHinweisDatei
        '
        Me.colHinweisDatei.DataPropertyName = "Datei"
        Me.colHinweisDatei.HeaderText = "Datei"
        Me.colHinweisDatei.Name = "colHinweisDatei"
        Me.colHinweisDatei.Width = 240
        '
        'colHinweisText
        '
        Me.colHinweisText.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colHinweisText.DataPropertyName = "Hinweis"
        Me.colHinweisText.HeaderText = "Hinweis"
        Me.colHinweisText.Name = "colHinweisText"
        '
        'frmHaupt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 500)
        Me.Controls.Add(Me.splitMain)
        Me.Controls.Add(Me.statusLeiste)
        Me.Controls.Add(Me.toolLeiste)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(640, 380)
        Me.Name = "frmHaupt"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MultiBaseCS DORDALOR-Konverter"
        CType(Me.gridHinweise, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridDateien, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.statusLeiste.ResumeLayout(False)
        Me.statusLeiste.PerformLayout()
        Me.toolLeiste.ResumeLayout(False)
        Me.toolLeiste.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents toolLeiste As System.Windows.Forms.ToolStrip
    Friend WithEvents btnHinzufuegen As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnEntfernen As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnLeeren As System.Windows.Forms.ToolStripButton
    Friend WithEvents sepUmwandeln As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnUmwandeln As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAbbrechen As System.Windows.Forms.ToolStripButton
    Friend WithEvents statusLeiste As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStand As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents prgFortschritt As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents gridDateien As System.Windows.Forms.DataGridView
    Friend WithEvents colDatei As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colGroesse As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colGroesseZiel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colZustand As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colErgebnis As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOrdner As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents gridHinweise As System.Windows.Forms.DataGridView
    Friend WithEvents colHinweisDatei As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colHinweisText As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
