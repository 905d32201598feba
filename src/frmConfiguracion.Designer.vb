<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfiguracion
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdCancelar = New System.Windows.Forms.Button()
        Me.cmdAceptar = New System.Windows.Forms.Button()
        Me.picPoweredBy = New System.Windows.Forms.PictureBox()
        Me.dlgAbrirCarpeta = New System.Windows.Forms.FolderBrowserDialog()
        Me.grbGeneral = New System.Windows.Forms.GroupBox()
        Me.chkActivarImpresion = New System.Windows.Forms.CheckBox()
        Me.cmdSeleccionarHistorico = New System.Windows.Forms.Button()
        Me.txtDirectorioHistorico = New System.Windows.Forms.TextBox()
        Me.lblDirectorioHistorico = New System.Windows.Forms.Label()
        Me.cmdSeleccionarEntrada = New System.Windows.Forms.Button()
        Me.txtDirectorioEntrada = New System.Windows.Forms.TextBox()
        Me.lblDirectorioEntrada = New System.Windows.Forms.Label()
        Me.grbImpresora = New System.Windows.Forms.GroupBox()
        Me.chkImprimirCierresParciales = New System.Windows.Forms.CheckBox()
        Me.chkCerrarPuertoAuto = New System.Windows.Forms.CheckBox()
        Me.chkGuardarLog = New System.Windows.Forms.CheckBox()
        Me.cboFormatoPrecios = New System.Windows.Forms.ComboBox()
        Me.lblFormatoPrecios = New System.Windows.Forms.Label()
        Me.cmdProbarImpresora = New System.Windows.Forms.Button()
        Me.lblPuerto = New System.Windows.Forms.Label()
        Me.cboPuerto = New System.Windows.Forms.ComboBox()
        Me.lblModeloImpresora = New System.Windows.Forms.Label()
        Me.cboModeloImpresora = New System.Windows.Forms.ComboBox()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lnkVersion = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSerialImpresora = New System.Windows.Forms.TextBox()
        CType(Me.picPoweredBy, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbGeneral.SuspendLayout()
        Me.grbImpresora.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancelar
        '
        Me.cmdCancelar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancelar.Location = New System.Drawing.Point(518, 359)
        Me.cmdCancelar.Name = "cmdCancelar"
        Me.cmdCancelar.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancelar.TabIndex = 20
        Me.cmdCancelar.Text = "Cancelar"
        Me.cmdCancelar.UseVisualStyleBackColor = True
        '
        'cmdAceptar
        '
        Me.cmdAceptar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAceptar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdAceptar.Location = New System.Drawing.Point(437, 359)
        Me.cmdAceptar.Name = "cmdAceptar"
        Me.cmdAceptar.Size = New System.Drawing.Size(75, 23)
        Me.cmdAceptar.TabIndex = 19
        Me.cmdAceptar.Text = "Aceptar"
        Me.cmdAceptar.UseVisualStyleBackColor = True
        '
        'picPoweredBy
        '
        Me.picPoweredBy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picPoweredBy.Image = My.Resources.Resources.PoweredBy
        Me.picPoweredBy.Location = New System.Drawing.Point(16, 331)
        Me.picPoweredBy.Name = "picPoweredBy"
        Me.picPoweredBy.Size = New System.Drawing.Size(183, 56)
        Me.picPoweredBy.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picPoweredBy.TabIndex = 9
        Me.picPoweredBy.TabStop = False
        '
        'grbGeneral
        '
        Me.grbGeneral.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbGeneral.Controls.Add(Me.chkActivarImpresion)
        Me.grbGeneral.Controls.Add(Me.cmdSeleccionarHistorico)
        Me.grbGeneral.Controls.Add(Me.txtDirectorioHistorico)
        Me.grbGeneral.Controls.Add(Me.lblDirectorioHistorico)
        Me.grbGeneral.Controls.Add(Me.cmdSeleccionarEntrada)
        Me.grbGeneral.Controls.Add(Me.txtDirectorioEntrada)
        Me.grbGeneral.Controls.Add(Me.lblDirectorioEntrada)
        Me.grbGeneral.Location = New System.Drawing.Point(16, 13)
        Me.grbGeneral.Name = "grbGeneral"
        Me.grbGeneral.Size = New System.Drawing.Size(577, 100)
        Me.grbGeneral.TabIndex = 1
        Me.grbGeneral.TabStop = False
        Me.grbGeneral.Text = "General"
        '
        'chkActivarImpresion
        '
        Me.chkActivarImpresion.AutoSize = True
        Me.chkActivarImpresion.Location = New System.Drawing.Point(6, 19)
        Me.chkActivarImpresion.Name = "chkActivarImpresion"
        Me.chkActivarImpresion.Size = New System.Drawing.Size(163, 17)
        Me.chkActivarImpresion.TabIndex = 2
        Me.chkActivarImpresion.Text = "&Activar Impresión Automática"
        Me.chkActivarImpresion.UseVisualStyleBackColor = True
        '
        'cmdSeleccionarHistorico
        '
        Me.cmdSeleccionarHistorico.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSeleccionarHistorico.Location = New System.Drawing.Point(487, 70)
        Me.cmdSeleccionarHistorico.Name = "cmdSeleccionarHistorico"
        Me.cmdSeleccionarHistorico.Size = New System.Drawing.Size(84, 23)
        Me.cmdSeleccionarHistorico.TabIndex = 8
        Me.cmdSeleccionarHistorico.Text = "Seleccionar..."
        Me.cmdSeleccionarHistorico.UseVisualStyleBackColor = True
        '
        'txtDirectorioHistorico
        '
        Me.txtDirectorioHistorico.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDirectorioHistorico.Location = New System.Drawing.Point(114, 72)
        Me.txtDirectorioHistorico.Name = "txtDirectorioHistorico"
        Me.txtDirectorioHistorico.Size = New System.Drawing.Size(367, 20)
        Me.txtDirectorioHistorico.TabIndex = 7
        '
        'lblDirectorioHistorico
        '
        Me.lblDirectorioHistorico.AutoSize = True
        Me.lblDirectorioHistorico.Location = New System.Drawing.Point(6, 75)
        Me.lblDirectorioHistorico.Name = "lblDirectorioHistorico"
        Me.lblDirectorioHistorico.Size = New System.Drawing.Size(106, 13)
        Me.lblDirectorioHistorico.TabIndex = 6
        Me.lblDirectorioHistorico.Text = "Carpeta de &Histórico:"
        '
        'cmdSeleccionarEntrada
        '
        Me.cmdSeleccionarEntrada.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSeleccionarEntrada.Location = New System.Drawing.Point(487, 44)
        Me.cmdSeleccionarEntrada.Name = "cmdSeleccionarEntrada"
        Me.cmdSeleccionarEntrada.Size = New System.Drawing.Size(84, 23)
        Me.cmdSeleccionarEntrada.TabIndex = 5
        Me.cmdSeleccionarEntrada.Text = "Seleccionar..."
        Me.cmdSeleccionarEntrada.UseVisualStyleBackColor = True
        '
        'txtDirectorioEntrada
        '
        Me.txtDirectorioEntrada.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDirectorioEntrada.Location = New System.Drawing.Point(114, 46)
        Me.txtDirectorioEntrada.Name = "txtDirectorioEntrada"
        Me.txtDirectorioEntrada.Size = New System.Drawing.Size(367, 20)
        Me.txtDirectorioEntrada.TabIndex = 4
        '
        'lblDirectorioEntrada
        '
        Me.lblDirectorioEntrada.AutoSize = True
        Me.lblDirectorioEntrada.Location = New System.Drawing.Point(6, 49)
        Me.lblDirectorioEntrada.Name = "lblDirectorioEntrada"
        Me.lblDirectorioEntrada.Size = New System.Drawing.Size(102, 13)
        Me.lblDirectorioEntrada.TabIndex = 3
        Me.lblDirectorioEntrada.Text = "Carpeta de &Entrada:"
        '
        'grbImpresora
        '
        Me.grbImpresora.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbImpresora.Controls.Add(Me.txtSerialImpresora)
        Me.grbImpresora.Controls.Add(Me.Label1)
        Me.grbImpresora.Controls.Add(Me.chkImprimirCierresParciales)
        Me.grbImpresora.Controls.Add(Me.chkCerrarPuertoAuto)
        Me.grbImpresora.Controls.Add(Me.chkGuardarLog)
        Me.grbImpresora.Controls.Add(Me.cboFormatoPrecios)
        Me.grbImpresora.Controls.Add(Me.lblFormatoPrecios)
        Me.grbImpresora.Controls.Add(Me.cmdProbarImpresora)
        Me.grbImpresora.Controls.Add(Me.lblPuerto)
        Me.grbImpresora.Controls.Add(Me.cboPuerto)
        Me.grbImpresora.Controls.Add(Me.lblModeloImpresora)
        Me.grbImpresora.Controls.Add(Me.cboModeloImpresora)
        Me.grbImpresora.Location = New System.Drawing.Point(16, 119)
        Me.grbImpresora.Name = "grbImpresora"
        Me.grbImpresora.Size = New System.Drawing.Size(577, 202)
        Me.grbImpresora.TabIndex = 9
        Me.grbImpresora.TabStop = False
        Me.grbImpresora.Text = "Impresora Fiscal"
        '
        'chkImprimirCierresParciales
        '
        Me.chkImprimirCierresParciales.AutoSize = True
        Me.chkImprimirCierresParciales.Location = New System.Drawing.Point(6, 152)
        Me.chkImprimirCierresParciales.Name = "chkImprimirCierresParciales"
        Me.chkImprimirCierresParciales.Size = New System.Drawing.Size(443, 17)
        Me.chkImprimirCierresParciales.TabIndex = 19
        Me.chkImprimirCierresParciales.Text = "Imprimir Cierres &Parciales (reportes X2 y Z2) junto con los cierres de Caja y de " & _
            "Día (X y Z)"
        Me.chkImprimirCierresParciales.UseVisualStyleBackColor = True
        '
        'chkCerrarPuertoAuto
        '
        Me.chkCerrarPuertoAuto.AutoSize = True
        Me.chkCerrarPuertoAuto.Location = New System.Drawing.Point(6, 129)
        Me.chkCerrarPuertoAuto.Name = "chkCerrarPuertoAuto"
        Me.chkCerrarPuertoAuto.Size = New System.Drawing.Size(347, 17)
        Me.chkCerrarPuertoAuto.TabIndex = 18
        Me.chkCerrarPuertoAuto.Text = "&Cerrar el Puerto de la Impresora Automáticamente cuando no se use"
        Me.chkCerrarPuertoAuto.UseVisualStyleBackColor = True
        '
        'chkGuardarLog
        '
        Me.chkGuardarLog.AutoSize = True
        Me.chkGuardarLog.Location = New System.Drawing.Point(6, 175)
        Me.chkGuardarLog.Name = "chkGuardarLog"
        Me.chkGuardarLog.Size = New System.Drawing.Size(268, 17)
        Me.chkGuardarLog.TabIndex = 17
        Me.chkGuardarLog.Text = "Guardar &Log de Comandos enviados a la Impresora"
        Me.chkGuardarLog.UseVisualStyleBackColor = True
        '
        'cboFormatoPrecios
        '
        Me.cboFormatoPrecios.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFormatoPrecios.DropDownWidth = 250
        Me.cboFormatoPrecios.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboFormatoPrecios.FormattingEnabled = True
        Me.cboFormatoPrecios.Items.AddRange(New Object() {"        99.999.999,99 ( 8+2)", "       999.999.999,90 ( 9+1)", "     9.999.999.999,00 (10+0)", "   999.999.999.999,99 (12+2)", "99.999.999.999.999,99 (14+2)"})
        Me.cboFormatoPrecios.Location = New System.Drawing.Point(123, 101)
        Me.cboFormatoPrecios.Name = "cboFormatoPrecios"
        Me.cboFormatoPrecios.Size = New System.Drawing.Size(300, 22)
        Me.cboFormatoPrecios.TabIndex = 16
        '
        'lblFormatoPrecios
        '
        Me.lblFormatoPrecios.AutoSize = True
        Me.lblFormatoPrecios.Location = New System.Drawing.Point(6, 104)
        Me.lblFormatoPrecios.Name = "lblFormatoPrecios"
        Me.lblFormatoPrecios.Size = New System.Drawing.Size(101, 13)
        Me.lblFormatoPrecios.TabIndex = 15
        Me.lblFormatoPrecios.Text = "Formato de &Precios:"
        '
        'cmdProbarImpresora
        '
        Me.cmdProbarImpresora.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdProbarImpresora.Location = New System.Drawing.Point(348, 46)
        Me.cmdProbarImpresora.Name = "cmdProbarImpresora"
        Me.cmdProbarImpresora.Size = New System.Drawing.Size(75, 23)
        Me.cmdProbarImpresora.TabIndex = 14
        Me.cmdProbarImpresora.Text = "Probar..."
        Me.cmdProbarImpresora.UseVisualStyleBackColor = True
        '
        'lblPuerto
        '
        Me.lblPuerto.AutoSize = True
        Me.lblPuerto.Location = New System.Drawing.Point(6, 51)
        Me.lblPuerto.Name = "lblPuerto"
        Me.lblPuerto.Size = New System.Drawing.Size(41, 13)
        Me.lblPuerto.TabIndex = 12
        Me.lblPuerto.Text = "&Puerto:"
        '
        'cboPuerto
        '
        Me.cboPuerto.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPuerto.FormattingEnabled = True
        Me.cboPuerto.Location = New System.Drawing.Point(123, 48)
        Me.cboPuerto.Name = "cboPuerto"
        Me.cboPuerto.Size = New System.Drawing.Size(114, 21)
        Me.cboPuerto.TabIndex = 13
        '
        'lblModeloImpresora
        '
        Me.lblModeloImpresora.AutoSize = True
        Me.lblModeloImpresora.Location = New System.Drawing.Point(6, 24)
        Me.lblModeloImpresora.Name = "lblModeloImpresora"
        Me.lblModeloImpresora.Size = New System.Drawing.Size(109, 13)
        Me.lblModeloImpresora.TabIndex = 10
        Me.lblModeloImpresora.Text = "Modelo de &Impresora:"
        '
        'cboModeloImpresora
        '
        Me.cboModeloImpresora.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboModeloImpresora.FormattingEnabled = True
        Me.cboModeloImpresora.Location = New System.Drawing.Point(123, 21)
        Me.cboModeloImpresora.Name = "cboModeloImpresora"
        Me.cboModeloImpresora.Size = New System.Drawing.Size(300, 21)
        Me.cboModeloImpresora.TabIndex = 11
        '
        'lblVersion
        '
        Me.lblVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(205, 354)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(63, 13)
        Me.lblVersion.TabIndex = 21
        Me.lblVersion.Text = "Versión: 1.0"
        '
        'lnkVersion
        '
        Me.lnkVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkVersion.AutoSize = True
        Me.lnkVersion.Location = New System.Drawing.Point(205, 372)
        Me.lnkVersion.Name = "lnkVersion"
        Me.lnkVersion.Size = New System.Drawing.Size(119, 13)
        Me.lnkVersion.TabIndex = 23
        Me.lnkVersion.TabStop = True
        Me.lnkVersion.Text = "Ayuda de galneLin TORNENIA"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 78)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Serial Impresora:"
        '
        'txtSerialImpresora
        '
        Me.txtSerialImpresora.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSerialImpresora.Enabled = False
        Me.txtSerialImpresora.Location = New System.Drawing.Point(123, 75)
        Me.txtSerialImpresora.Name = "txtSerialImpresora"
        Me.txtSerialImpresora.Size = New System.Drawing.Size(300, 20)
        Me.txtSerialImpresora.TabIndex = 9
        '
        'frmConfiguracion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancelar
        Me.ClientSize = New System.Drawing.Size(605, 394)
        Me.Controls.Add(Me.lnkVersion)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.grbImpresora)
        Me.Controls.Add(Me.grbGeneral)
        Me.Controls.Add(Me.picPoweredBy)
        Me.Controls.Add(Me.cmdAceptar)
        Me.Controls.Add(Me.cmdCancelar)
        Me.Name = "frmConfiguracion"
        Me.Text = "Configuración - galneLin Local Print Cloud"
        CType(Me.picPoweredBy, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbGeneral.ResumeLayout(False)
        Me.grbGeneral.PerformLayout()
        Me.grbImpresora.ResumeLayout(False)
        Me.grbImpresora.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdCancelar As System.Windows.Forms.Button
    Friend WithEvents cmdAceptar As System.Windows.Forms.Button
    Friend WithEvents picPoweredBy As System.Windows.Forms.PictureBox
    Friend WithEvents grbGeneral As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSeleccionarEntrada As System.Windows.Forms.Button
    Friend WithEvents txtDirectorioEntrada As System.Windows.Forms.TextBox
    Friend WithEvents lblDirectorioEntrada As System.Windows.Forms.Label
    Friend WithEvents grbImpresora As System.Windows.Forms.GroupBox
    Friend WithEvents lblModeloImpresora As System.Windows.Forms.Label
    Friend WithEvents cboModeloImpresora As System.Windows.Forms.ComboBox
    Friend WithEvents lblPuerto As System.Windows.Forms.Label
    Friend WithEvents cboPuerto As System.Windows.Forms.ComboBox
    Friend WithEvents cmdProbarImpresora As System.Windows.Forms.Button
    Friend WithEvents cmdSeleccionarHistorico As System.Windows.Forms.Button
    Friend WithEvents txtDirectorioHistorico As System.Windows.Forms.TextBox
    Friend WithEvents lblDirectorioHistorico As System.Windows.Forms.Label
    Friend WithEvents dlgAbrirCarpeta As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents chkActivarImpresion As System.Windows.Forms.CheckBox
    Friend WithEvents cboFormatoPrecios As System.Windows.Forms.ComboBox
    Friend WithEvents lblFormatoPrecios As System.Windows.Forms.Label
    Friend WithEvents chkGuardarLog As System.Windows.Forms.CheckBox
    Friend WithEvents chkCerrarPuertoAuto As System.Windows.Forms.CheckBox
    Friend WithEvents chkImprimirCierresParciales As System.Windows.Forms.CheckBox
    Friend WithEvents lnkVersion As System.Windows.Forms.LinkLabel
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents txtSerialImpresora As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
