<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormConditionalSigReplace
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
        Me.txtSt3Open = New System.Windows.Forms.TextBox()
        Me.btnSt3Open = New System.Windows.Forms.Button()
        Me.txtSigSuch = New System.Windows.Forms.TextBox()
        Me.btnSigSuch = New System.Windows.Forms.Button()
        Me.txtCond = New System.Windows.Forms.TextBox()
        Me.btnCond = New System.Windows.Forms.Button()
        Me.btnStrEl = New System.Windows.Forms.Button()
        Me.txtStrEl = New System.Windows.Forms.TextBox()
        Me.OpenFileDialogStr = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialogLs3 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialogStr = New System.Windows.Forms.SaveFileDialog()
        Me.radioAdd = New System.Windows.Forms.RadioButton()
        Me.radioReplace = New System.Windows.Forms.RadioButton()
        Me.txtSigNeu = New System.Windows.Forms.TextBox()
        Me.btnSigNeu = New System.Windows.Forms.Button()
        Me.lblAni = New System.Windows.Forms.Label()
        Me.numAni = New System.Windows.Forms.NumericUpDown()
        Me.txtSt3Save = New System.Windows.Forms.TextBox()
        Me.btnStr3Save = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.txtAniReplace = New System.Windows.Forms.TextBox()
        CType(Me.numAni, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtSt3Open
        '
        Me.txtSt3Open.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSt3Open.Location = New System.Drawing.Point(93, 14)
        Me.txtSt3Open.Name = "txtSt3Open"
        Me.txtSt3Open.Size = New System.Drawing.Size(653, 20)
        Me.txtSt3Open.TabIndex = 1
        Me.txtSt3Open.Text = "....\Routes\Deutschland\32U_0005_0060\000504_006037_Husum\Husum_2006.st3"
        '
        'btnSt3Open
        '
        Me.btnSt3Open.Location = New System.Drawing.Point(12, 12)
        Me.btnSt3Open.Name = "btnSt3Open"
        Me.btnSt3Open.Size = New System.Drawing.Size(75, 23)
        Me.btnSt3Open.TabIndex = 2
        Me.btnSt3Open.Text = "Strecke"
        Me.btnSt3Open.UseVisualStyleBackColor = True
        '
        'txtSigSuch
        '
        Me.txtSigSuch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSigSuch.Location = New System.Drawing.Point(93, 43)
        Me.txtSigSuch.Name = "txtSigSuch"
        Me.txtSigSuch.Size = New System.Drawing.Size(653, 20)
        Me.txtSigSuch.TabIndex = 1
        Me.txtSigSuch.Text = "Signals\Deutschland\Signalordnung_1972_DB\Lichtsignale_Kompakt\Vsigkomp.lod.ls3"
        '
        'btnSigSuch
        '
        Me.btnSigSuch.Location = New System.Drawing.Point(12, 41)
        Me.btnSigSuch.Name = "btnSigSuch"
        Me.btnSigSuch.Size = New System.Drawing.Size(75, 23)
        Me.btnSigSuch.TabIndex = 2
        Me.btnSigSuch.Text = "Signal"
        Me.btnSigSuch.UseVisualStyleBackColor = True
        '
        'txtCond
        '
        Me.txtCond.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCond.Location = New System.Drawing.Point(93, 72)
        Me.txtCond.Name = "txtCond"
        Me.txtCond.Size = New System.Drawing.Size(653, 20)
        Me.txtCond.TabIndex = 1
        Me.txtCond.Text = "Signals\Deutschland\Signalordnung_1972_DB\Lichtsignale_Kompakt\ZusatzlichtKomp.lo" & _
            "d.ls3"
        '
        'btnCond
        '
        Me.btnCond.Location = New System.Drawing.Point(12, 70)
        Me.btnCond.Name = "btnCond"
        Me.btnCond.Size = New System.Drawing.Size(75, 23)
        Me.btnCond.TabIndex = 2
        Me.btnCond.Text = "Wenn nicht"
        Me.btnCond.UseVisualStyleBackColor = True
        '
        'btnStrEl
        '
        Me.btnStrEl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStrEl.Location = New System.Drawing.Point(12, 278)
        Me.btnStrEl.Name = "btnStrEl"
        Me.btnStrEl.Size = New System.Drawing.Size(734, 23)
        Me.btnStrEl.TabIndex = 3
        Me.btnStrEl.Text = "Elemente Suchen"
        Me.btnStrEl.UseVisualStyleBackColor = True
        '
        'txtStrEl
        '
        Me.txtStrEl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStrEl.Location = New System.Drawing.Point(12, 99)
        Me.txtStrEl.Multiline = True
        Me.txtStrEl.Name = "txtStrEl"
        Me.txtStrEl.Size = New System.Drawing.Size(734, 173)
        Me.txtStrEl.TabIndex = 4
        '
        'OpenFileDialogStr
        '
        Me.OpenFileDialogStr.FileName = "OpenFileDialog1"
        Me.OpenFileDialogStr.Filter = "Strecken|*.st3|Alle Dateien|*.*"
        '
        'OpenFileDialogLs3
        '
        Me.OpenFileDialogLs3.FileName = "OpenFileDialog2"
        Me.OpenFileDialogLs3.Filter = "Signale|*.lod.ls3|Landschaften|*.ls3|Alle Dateien|*.*"
        '
        'SaveFileDialogStr
        '
        Me.SaveFileDialogStr.Filter = "Strecken|*.st3|Alle Dateien|*.*"
        '
        'radioAdd
        '
        Me.radioAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.radioAdd.AutoSize = True
        Me.radioAdd.Checked = True
        Me.radioAdd.Location = New System.Drawing.Point(12, 307)
        Me.radioAdd.Name = "radioAdd"
        Me.radioAdd.Size = New System.Drawing.Size(70, 17)
        Me.radioAdd.TabIndex = 5
        Me.radioAdd.TabStop = True
        Me.radioAdd.Text = "Ergänzen"
        Me.radioAdd.UseVisualStyleBackColor = True
        '
        'radioReplace
        '
        Me.radioReplace.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.radioReplace.AutoSize = True
        Me.radioReplace.Location = New System.Drawing.Point(88, 307)
        Me.radioReplace.Name = "radioReplace"
        Me.radioReplace.Size = New System.Drawing.Size(66, 17)
        Me.radioReplace.TabIndex = 6
        Me.radioReplace.Text = "Ersetzen"
        Me.radioReplace.UseVisualStyleBackColor = True
        '
        'txtSigNeu
        '
        Me.txtSigNeu.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtSigNeu.Location = New System.Drawing.Point(93, 335)
        Me.txtSigNeu.Name = "txtSigNeu"
        Me.txtSigNeu.Size = New System.Drawing.Size(653, 20)
        Me.txtSigNeu.TabIndex = 1
        Me.txtSigNeu.Text = "Signals\Deutschland\Signalordnung_1972_DB\Lichtsignale_Kompakt\ZusatzlichtKomp.lo" & _
            "d.ls3"
        '
        'btnSigNeu
        '
        Me.btnSigNeu.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSigNeu.Location = New System.Drawing.Point(12, 333)
        Me.btnSigNeu.Name = "btnSigNeu"
        Me.btnSigNeu.Size = New System.Drawing.Size(75, 23)
        Me.btnSigNeu.TabIndex = 2
        Me.btnSigNeu.Text = "Signal"
        Me.btnSigNeu.UseVisualStyleBackColor = True
        '
        'lblAni
        '
        Me.lblAni.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblAni.AutoSize = True
        Me.lblAni.Location = New System.Drawing.Point(160, 309)
        Me.lblAni.Name = "lblAni"
        Me.lblAni.Size = New System.Drawing.Size(131, 13)
        Me.lblAni.TabIndex = 7
        Me.lblAni.Text = "Animationszahl verändern:"
        '
        'numAni
        '
        Me.numAni.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.numAni.Location = New System.Drawing.Point(297, 307)
        Me.numAni.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        Me.numAni.Minimum = New Decimal(New Integer() {64, 0, 0, -2147483648})
        Me.numAni.Name = "numAni"
        Me.numAni.Size = New System.Drawing.Size(120, 20)
        Me.numAni.TabIndex = 8
        Me.numAni.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'txtSt3Save
        '
        Me.txtSt3Save.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtSt3Save.Location = New System.Drawing.Point(93, 364)
        Me.txtSt3Save.Name = "txtSt3Save"
        Me.txtSt3Save.Size = New System.Drawing.Size(653, 20)
        Me.txtSt3Save.TabIndex = 1
        Me.txtSt3Save.Text = "....\Routes\Deutschland\32U_0005_0060\000504_006037_Husum\Husum_2006_neu.st3"
        '
        'btnStr3Save
        '
        Me.btnStr3Save.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStr3Save.Location = New System.Drawing.Point(12, 362)
        Me.btnStr3Save.Name = "btnStr3Save"
        Me.btnStr3Save.Size = New System.Drawing.Size(75, 23)
        Me.btnStr3Save.TabIndex = 2
        Me.btnStr3Save.Text = "Speichern"
        Me.btnStr3Save.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(12, 391)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(734, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Signale anpassen"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'txtAniReplace
        '
        Me.txtAniReplace.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAniReplace.Location = New System.Drawing.Point(423, 307)
        Me.txtAniReplace.Name = "txtAniReplace"
        Me.txtAniReplace.Size = New System.Drawing.Size(323, 20)
        Me.txtAniReplace.TabIndex = 9
        Me.txtAniReplace.Text = "Optonal: Werte-Ersetzungen, z.B.: 2->3, 0->2 (gezählt wird ab 1 für die 1. Animati" & _
            "on, 0 bedeutet false)"
        '
        'FormConditionalSigReplace
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(758, 426)
        Me.Controls.Add(Me.txtAniReplace)
        Me.Controls.Add(Me.numAni)
        Me.Controls.Add(Me.lblAni)
        Me.Controls.Add(Me.radioReplace)
        Me.Controls.Add(Me.radioAdd)
        Me.Controls.Add(Me.txtStrEl)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnStrEl)
        Me.Controls.Add(Me.btnCond)
        Me.Controls.Add(Me.txtCond)
        Me.Controls.Add(Me.btnSigNeu)
        Me.Controls.Add(Me.txtSigNeu)
        Me.Controls.Add(Me.btnSigSuch)
        Me.Controls.Add(Me.txtSigSuch)
        Me.Controls.Add(Me.btnStr3Save)
        Me.Controls.Add(Me.txtSt3Save)
        Me.Controls.Add(Me.btnSt3Open)
        Me.Controls.Add(Me.txtSt3Open)
        Me.Name = "FormConditionalSigReplace"
        Me.Text = "FormConditionalSigReplace"
        CType(Me.numAni, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSt3Open As System.Windows.Forms.TextBox
    Friend WithEvents btnSt3Open As System.Windows.Forms.Button
    Friend WithEvents txtSigSuch As System.Windows.Forms.TextBox
    Friend WithEvents btnSigSuch As System.Windows.Forms.Button
    Friend WithEvents txtCond As System.Windows.Forms.TextBox
    Friend WithEvents btnCond As System.Windows.Forms.Button
    Friend WithEvents btnStrEl As System.Windows.Forms.Button
    Friend WithEvents txtStrEl As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialogStr As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenFileDialogLs3 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialogStr As System.Windows.Forms.SaveFileDialog
    Friend WithEvents radioAdd As System.Windows.Forms.RadioButton
    Friend WithEvents radioReplace As System.Windows.Forms.RadioButton
    Friend WithEvents txtSigNeu As System.Windows.Forms.TextBox
    Friend WithEvents btnSigNeu As System.Windows.Forms.Button
    Friend WithEvents lblAni As System.Windows.Forms.Label
    Friend WithEvents numAni As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtSt3Save As System.Windows.Forms.TextBox
    Friend WithEvents btnStr3Save As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents txtAniReplace As System.Windows.Forms.TextBox
End Class
