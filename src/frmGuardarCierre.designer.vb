<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGuardarCierre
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
        Me.cmdCerrar = New System.Windows.Forms.Button()
        Me.cmdCargarUltimo = New System.Windows.Forms.Button()
        Me.lblImpresora = New System.Windows.Forms.Label()
        Me.txtImpresora = New System.Windows.Forms.TextBox()
        Me.lblDocumento = New System.Windows.Forms.Label()
        Me.txtDocumento = New System.Windows.Forms.TextBox()
        Me.lblFecha = New System.Windows.Forms.Label()
        Me.txtFecha = New System.Windows.Forms.TextBox()
        Me.grpGeneral = New System.Windows.Forms.GroupBox()
        Me.grpFacturas = New System.Windows.Forms.GroupBox()
        Me.txtIvaDescuentoFact = New System.Windows.Forms.TextBox()
        Me.lblIvaDescuentoFact = New System.Windows.Forms.Label()
        Me.txtMontoDescuentoFact = New System.Windows.Forms.TextBox()
        Me.lblMontoDescuentoFact = New System.Windows.Forms.Label()
        Me.lblUltimaFactura = New System.Windows.Forms.Label()
        Me.txtUltimaFactura = New System.Windows.Forms.TextBox()
        Me.lblTotalFacturas = New System.Windows.Forms.Label()
        Me.txtTotalFacturas = New System.Windows.Forms.TextBox()
        Me.txtIvaFacturas = New System.Windows.Forms.TextBox()
        Me.lblIvaFacturas = New System.Windows.Forms.Label()
        Me.txtMontoChequeFact = New System.Windows.Forms.TextBox()
        Me.lblMontoChequeFact = New System.Windows.Forms.Label()
        Me.txtMontoTarjetaFact = New System.Windows.Forms.TextBox()
        Me.lblMontoTarjetaFact = New System.Windows.Forms.Label()
        Me.txtMontoEfectivoFact = New System.Windows.Forms.TextBox()
        Me.lblMontoEfectivoFact = New System.Windows.Forms.Label()
        Me.grpNCR = New System.Windows.Forms.GroupBox()
        Me.lblUltimaNcr = New System.Windows.Forms.Label()
        Me.txtUltimaNcr = New System.Windows.Forms.TextBox()
        Me.lblTotalNcrs = New System.Windows.Forms.Label()
        Me.txtTotalNcrs = New System.Windows.Forms.TextBox()
        Me.txtIvaNcr = New System.Windows.Forms.TextBox()
        Me.lblIvaNcr = New System.Windows.Forms.Label()
        Me.txtMontoBrutoNcr = New System.Windows.Forms.TextBox()
        Me.lblMontoBrutoNcr = New System.Windows.Forms.Label()
        Me.cmdBuscarNumero = New System.Windows.Forms.Button()
        Me.txtCargarCierre = New System.Windows.Forms.TextBox()
        Me.lblCargarCierre = New System.Windows.Forms.Label()
        Me.grpGeneral.SuspendLayout()
        Me.grpFacturas.SuspendLayout()
        Me.grpNCR.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCerrar
        '
        Me.cmdCerrar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCerrar.Location = New System.Drawing.Point(389, 288)
        Me.cmdCerrar.Name = "cmdCerrar"
        Me.cmdCerrar.Size = New System.Drawing.Size(75, 23)
        Me.cmdCerrar.TabIndex = 38
        Me.cmdCerrar.Text = "Cerrar"
        Me.cmdCerrar.UseVisualStyleBackColor = True
        '
        'cmdCargarUltimo
        '
        Me.cmdCargarUltimo.Location = New System.Drawing.Point(12, 12)
        Me.cmdCargarUltimo.Name = "cmdCargarUltimo"
        Me.cmdCargarUltimo.Size = New System.Drawing.Size(154, 23)
        Me.cmdCargarUltimo.TabIndex = 1
        Me.cmdCargarUltimo.Text = "Leer &Último Cierre de Día"
        Me.cmdCargarUltimo.UseVisualStyleBackColor = True
        '
        'lblImpresora
        '
        Me.lblImpresora.AutoSize = True
        Me.lblImpresora.Location = New System.Drawing.Point(6, 22)
        Me.lblImpresora.Name = "lblImpresora"
        Me.lblImpresora.Size = New System.Drawing.Size(56, 13)
        Me.lblImpresora.TabIndex = 6
        Me.lblImpresora.Text = "Impresora:"
        '
        'txtImpresora
        '
        Me.txtImpresora.Location = New System.Drawing.Point(77, 19)
        Me.txtImpresora.Name = "txtImpresora"
        Me.txtImpresora.ReadOnly = True
        Me.txtImpresora.Size = New System.Drawing.Size(132, 20)
        Me.txtImpresora.TabIndex = 7
        '
        'lblDocumento
        '
        Me.lblDocumento.AutoSize = True
        Me.lblDocumento.Location = New System.Drawing.Point(6, 48)
        Me.lblDocumento.Name = "lblDocumento"
        Me.lblDocumento.Size = New System.Drawing.Size(65, 13)
        Me.lblDocumento.TabIndex = 8
        Me.lblDocumento.Text = "Documento:"
        '
        'txtDocumento
        '
        Me.txtDocumento.Location = New System.Drawing.Point(77, 45)
        Me.txtDocumento.Name = "txtDocumento"
        Me.txtDocumento.ReadOnly = True
        Me.txtDocumento.Size = New System.Drawing.Size(132, 20)
        Me.txtDocumento.TabIndex = 9
        '
        'lblFecha
        '
        Me.lblFecha.AutoSize = True
        Me.lblFecha.Location = New System.Drawing.Point(6, 74)
        Me.lblFecha.Name = "lblFecha"
        Me.lblFecha.Size = New System.Drawing.Size(40, 13)
        Me.lblFecha.TabIndex = 10
        Me.lblFecha.Text = "Fecha:"
        '
        'txtFecha
        '
        Me.txtFecha.Location = New System.Drawing.Point(77, 71)
        Me.txtFecha.Name = "txtFecha"
        Me.txtFecha.ReadOnly = True
        Me.txtFecha.Size = New System.Drawing.Size(132, 20)
        Me.txtFecha.TabIndex = 11
        '
        'grpGeneral
        '
        Me.grpGeneral.Controls.Add(Me.lblFecha)
        Me.grpGeneral.Controls.Add(Me.lblImpresora)
        Me.grpGeneral.Controls.Add(Me.txtImpresora)
        Me.grpGeneral.Controls.Add(Me.lblDocumento)
        Me.grpGeneral.Controls.Add(Me.txtDocumento)
        Me.grpGeneral.Controls.Add(Me.txtFecha)
        Me.grpGeneral.Location = New System.Drawing.Point(12, 41)
        Me.grpGeneral.Name = "grpGeneral"
        Me.grpGeneral.Size = New System.Drawing.Size(217, 105)
        Me.grpGeneral.TabIndex = 5
        Me.grpGeneral.TabStop = False
        Me.grpGeneral.Text = "Datos Generales"
        '
        'grpFacturas
        '
        Me.grpFacturas.Controls.Add(Me.txtIvaDescuentoFact)
        Me.grpFacturas.Controls.Add(Me.lblIvaDescuentoFact)
        Me.grpFacturas.Controls.Add(Me.txtMontoDescuentoFact)
        Me.grpFacturas.Controls.Add(Me.lblMontoDescuentoFact)
        Me.grpFacturas.Controls.Add(Me.lblUltimaFactura)
        Me.grpFacturas.Controls.Add(Me.txtUltimaFactura)
        Me.grpFacturas.Controls.Add(Me.lblTotalFacturas)
        Me.grpFacturas.Controls.Add(Me.txtTotalFacturas)
        Me.grpFacturas.Controls.Add(Me.txtIvaFacturas)
        Me.grpFacturas.Controls.Add(Me.lblIvaFacturas)
        Me.grpFacturas.Controls.Add(Me.txtMontoChequeFact)
        Me.grpFacturas.Controls.Add(Me.lblMontoChequeFact)
        Me.grpFacturas.Controls.Add(Me.txtMontoTarjetaFact)
        Me.grpFacturas.Controls.Add(Me.lblMontoTarjetaFact)
        Me.grpFacturas.Controls.Add(Me.txtMontoEfectivoFact)
        Me.grpFacturas.Controls.Add(Me.lblMontoEfectivoFact)
        Me.grpFacturas.Location = New System.Drawing.Point(235, 41)
        Me.grpFacturas.Name = "grpFacturas"
        Me.grpFacturas.Size = New System.Drawing.Size(216, 236)
        Me.grpFacturas.TabIndex = 21
        Me.grpFacturas.TabStop = False
        Me.grpFacturas.Text = "Facturas"
        '
        'txtIvaDescuentoFact
        '
        Me.txtIvaDescuentoFact.Location = New System.Drawing.Point(77, 201)
        Me.txtIvaDescuentoFact.Name = "txtIvaDescuentoFact"
        Me.txtIvaDescuentoFact.ReadOnly = True
        Me.txtIvaDescuentoFact.Size = New System.Drawing.Size(132, 20)
        Me.txtIvaDescuentoFact.TabIndex = 36
        Me.txtIvaDescuentoFact.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblIvaDescuentoFact
        '
        Me.lblIvaDescuentoFact.AutoSize = True
        Me.lblIvaDescuentoFact.Location = New System.Drawing.Point(6, 204)
        Me.lblIvaDescuentoFact.Name = "lblIvaDescuentoFact"
        Me.lblIvaDescuentoFact.Size = New System.Drawing.Size(58, 13)
        Me.lblIvaDescuentoFact.TabIndex = 35
        Me.lblIvaDescuentoFact.Text = "IVA Desc.:"
        '
        'txtMontoDescuentoFact
        '
        Me.txtMontoDescuentoFact.Location = New System.Drawing.Point(77, 175)
        Me.txtMontoDescuentoFact.Name = "txtMontoDescuentoFact"
        Me.txtMontoDescuentoFact.ReadOnly = True
        Me.txtMontoDescuentoFact.Size = New System.Drawing.Size(132, 20)
        Me.txtMontoDescuentoFact.TabIndex = 34
        Me.txtMontoDescuentoFact.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMontoDescuentoFact
        '
        Me.lblMontoDescuentoFact.AutoSize = True
        Me.lblMontoDescuentoFact.Location = New System.Drawing.Point(6, 178)
        Me.lblMontoDescuentoFact.Name = "lblMontoDescuentoFact"
        Me.lblMontoDescuentoFact.Size = New System.Drawing.Size(75, 13)
        Me.lblMontoDescuentoFact.TabIndex = 33
        Me.lblMontoDescuentoFact.Text = "B. Descuento:"
        '
        'lblUltimaFactura
        '
        Me.lblUltimaFactura.AutoSize = True
        Me.lblUltimaFactura.Location = New System.Drawing.Point(6, 152)
        Me.lblUltimaFactura.Name = "lblUltimaFactura"
        Me.lblUltimaFactura.Size = New System.Drawing.Size(66, 13)
        Me.lblUltimaFactura.TabIndex = 31
        Me.lblUltimaFactura.Text = "Última Fact.:"
        '
        'txtUltimaFactura
        '
        Me.txtUltimaFactura.Location = New System.Drawing.Point(77, 149)
        Me.txtUltimaFactura.Name = "txtUltimaFactura"
        Me.txtUltimaFactura.ReadOnly = True
        Me.txtUltimaFactura.Size = New System.Drawing.Size(132, 20)
        Me.txtUltimaFactura.TabIndex = 32
        Me.txtUltimaFactura.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTotalFacturas
        '
        Me.lblTotalFacturas.AutoSize = True
        Me.lblTotalFacturas.Location = New System.Drawing.Point(6, 126)
        Me.lblTotalFacturas.Name = "lblTotalFacturas"
        Me.lblTotalFacturas.Size = New System.Drawing.Size(66, 13)
        Me.lblTotalFacturas.TabIndex = 29
        Me.lblTotalFacturas.Text = "N° Facturas:"
        '
        'txtTotalFacturas
        '
        Me.txtTotalFacturas.Location = New System.Drawing.Point(77, 123)
        Me.txtTotalFacturas.Name = "txtTotalFacturas"
        Me.txtTotalFacturas.ReadOnly = True
        Me.txtTotalFacturas.Size = New System.Drawing.Size(132, 20)
        Me.txtTotalFacturas.TabIndex = 30
        Me.txtTotalFacturas.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtIvaFacturas
        '
        Me.txtIvaFacturas.Location = New System.Drawing.Point(77, 97)
        Me.txtIvaFacturas.Name = "txtIvaFacturas"
        Me.txtIvaFacturas.ReadOnly = True
        Me.txtIvaFacturas.Size = New System.Drawing.Size(132, 20)
        Me.txtIvaFacturas.TabIndex = 28
        Me.txtIvaFacturas.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblIvaFacturas
        '
        Me.lblIvaFacturas.AutoSize = True
        Me.lblIvaFacturas.Location = New System.Drawing.Point(6, 100)
        Me.lblIvaFacturas.Name = "lblIvaFacturas"
        Me.lblIvaFacturas.Size = New System.Drawing.Size(27, 13)
        Me.lblIvaFacturas.TabIndex = 34
        Me.lblIvaFacturas.Text = "IVA:"
        '
        'txtMontoChequeFact
        '
        Me.txtMontoChequeFact.Location = New System.Drawing.Point(77, 71)
        Me.txtMontoChequeFact.Name = "txtMontoChequeFact"
        Me.txtMontoChequeFact.ReadOnly = True
        Me.txtMontoChequeFact.Size = New System.Drawing.Size(132, 20)
        Me.txtMontoChequeFact.TabIndex = 27
        Me.txtMontoChequeFact.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMontoChequeFact
        '
        Me.lblMontoChequeFact.AutoSize = True
        Me.lblMontoChequeFact.Location = New System.Drawing.Point(6, 74)
        Me.lblMontoChequeFact.Name = "lblMontoChequeFact"
        Me.lblMontoChequeFact.Size = New System.Drawing.Size(47, 13)
        Me.lblMontoChequeFact.TabIndex = 26
        Me.lblMontoChequeFact.Text = "Cheque:"
        '
        'txtMontoTarjetaFact
        '
        Me.txtMontoTarjetaFact.Location = New System.Drawing.Point(77, 45)
        Me.txtMontoTarjetaFact.Name = "txtMontoTarjetaFact"
        Me.txtMontoTarjetaFact.ReadOnly = True
        Me.txtMontoTarjetaFact.Size = New System.Drawing.Size(132, 20)
        Me.txtMontoTarjetaFact.TabIndex = 25
        Me.txtMontoTarjetaFact.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMontoTarjetaFact
        '
        Me.lblMontoTarjetaFact.AutoSize = True
        Me.lblMontoTarjetaFact.Location = New System.Drawing.Point(6, 48)
        Me.lblMontoTarjetaFact.Name = "lblMontoTarjetaFact"
        Me.lblMontoTarjetaFact.Size = New System.Drawing.Size(43, 13)
        Me.lblMontoTarjetaFact.TabIndex = 24
        Me.lblMontoTarjetaFact.Text = "Tarjeta:"
        '
        'txtMontoEfectivoFact
        '
        Me.txtMontoEfectivoFact.Location = New System.Drawing.Point(77, 19)
        Me.txtMontoEfectivoFact.Name = "txtMontoEfectivoFact"
        Me.txtMontoEfectivoFact.ReadOnly = True
        Me.txtMontoEfectivoFact.Size = New System.Drawing.Size(132, 20)
        Me.txtMontoEfectivoFact.TabIndex = 23
        Me.txtMontoEfectivoFact.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMontoEfectivoFact
        '
        Me.lblMontoEfectivoFact.AutoSize = True
        Me.lblMontoEfectivoFact.Location = New System.Drawing.Point(6, 22)
        Me.lblMontoEfectivoFact.Name = "lblMontoEfectivoFact"
        Me.lblMontoEfectivoFact.Size = New System.Drawing.Size(49, 13)
        Me.lblMontoEfectivoFact.TabIndex = 22
        Me.lblMontoEfectivoFact.Text = "Efectivo:"
        '
        'grpNCR
        '
        Me.grpNCR.Controls.Add(Me.lblUltimaNcr)
        Me.grpNCR.Controls.Add(Me.txtUltimaNcr)
        Me.grpNCR.Controls.Add(Me.lblTotalNcrs)
        Me.grpNCR.Controls.Add(Me.txtTotalNcrs)
        Me.grpNCR.Controls.Add(Me.txtIvaNcr)
        Me.grpNCR.Controls.Add(Me.lblIvaNcr)
        Me.grpNCR.Controls.Add(Me.txtMontoBrutoNcr)
        Me.grpNCR.Controls.Add(Me.lblMontoBrutoNcr)
        Me.grpNCR.Location = New System.Drawing.Point(12, 152)
        Me.grpNCR.Name = "grpNCR"
        Me.grpNCR.Size = New System.Drawing.Size(217, 125)
        Me.grpNCR.TabIndex = 12
        Me.grpNCR.TabStop = False
        Me.grpNCR.Text = "Notas de Crédito"
        '
        'lblUltimaNcr
        '
        Me.lblUltimaNcr.AutoSize = True
        Me.lblUltimaNcr.Location = New System.Drawing.Point(6, 100)
        Me.lblUltimaNcr.Name = "lblUltimaNcr"
        Me.lblUltimaNcr.Size = New System.Drawing.Size(73, 13)
        Me.lblUltimaNcr.TabIndex = 19
        Me.lblUltimaNcr.Text = "Última N/CR.:"
        '
        'txtUltimaNcr
        '
        Me.txtUltimaNcr.Location = New System.Drawing.Point(77, 97)
        Me.txtUltimaNcr.Name = "txtUltimaNcr"
        Me.txtUltimaNcr.ReadOnly = True
        Me.txtUltimaNcr.Size = New System.Drawing.Size(132, 20)
        Me.txtUltimaNcr.TabIndex = 20
        Me.txtUltimaNcr.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTotalNcrs
        '
        Me.lblTotalNcrs.AutoSize = True
        Me.lblTotalNcrs.Location = New System.Drawing.Point(6, 74)
        Me.lblTotalNcrs.Name = "lblTotalNcrs"
        Me.lblTotalNcrs.Size = New System.Drawing.Size(58, 13)
        Me.lblTotalNcrs.TabIndex = 17
        Me.lblTotalNcrs.Text = "N° N/CRs:"
        '
        'txtTotalNcrs
        '
        Me.txtTotalNcrs.Location = New System.Drawing.Point(77, 71)
        Me.txtTotalNcrs.Name = "txtTotalNcrs"
        Me.txtTotalNcrs.ReadOnly = True
        Me.txtTotalNcrs.Size = New System.Drawing.Size(132, 20)
        Me.txtTotalNcrs.TabIndex = 18
        Me.txtTotalNcrs.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtIvaNcr
        '
        Me.txtIvaNcr.Location = New System.Drawing.Point(77, 45)
        Me.txtIvaNcr.Name = "txtIvaNcr"
        Me.txtIvaNcr.ReadOnly = True
        Me.txtIvaNcr.Size = New System.Drawing.Size(132, 20)
        Me.txtIvaNcr.TabIndex = 16
        Me.txtIvaNcr.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblIvaNcr
        '
        Me.lblIvaNcr.AutoSize = True
        Me.lblIvaNcr.Location = New System.Drawing.Point(6, 48)
        Me.lblIvaNcr.Name = "lblIvaNcr"
        Me.lblIvaNcr.Size = New System.Drawing.Size(27, 13)
        Me.lblIvaNcr.TabIndex = 15
        Me.lblIvaNcr.Text = "IVA:"
        '
        'txtMontoBrutoNcr
        '
        Me.txtMontoBrutoNcr.Location = New System.Drawing.Point(77, 19)
        Me.txtMontoBrutoNcr.Name = "txtMontoBrutoNcr"
        Me.txtMontoBrutoNcr.ReadOnly = True
        Me.txtMontoBrutoNcr.Size = New System.Drawing.Size(132, 20)
        Me.txtMontoBrutoNcr.TabIndex = 14
        Me.txtMontoBrutoNcr.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMontoBrutoNcr
        '
        Me.lblMontoBrutoNcr.AutoSize = True
        Me.lblMontoBrutoNcr.Location = New System.Drawing.Point(6, 22)
        Me.lblMontoBrutoNcr.Name = "lblMontoBrutoNcr"
        Me.lblMontoBrutoNcr.Size = New System.Drawing.Size(68, 13)
        Me.lblMontoBrutoNcr.TabIndex = 13
        Me.lblMontoBrutoNcr.Text = "Monto Bruto:"
        '
        'cmdBuscarNumero
        '
        Me.cmdBuscarNumero.Location = New System.Drawing.Point(389, 12)
        Me.cmdBuscarNumero.Name = "cmdBuscarNumero"
        Me.cmdBuscarNumero.Size = New System.Drawing.Size(75, 23)
        Me.cmdBuscarNumero.TabIndex = 4
        Me.cmdBuscarNumero.Text = "&Leer"
        Me.cmdBuscarNumero.UseVisualStyleBackColor = True
        '
        'txtCargarCierre
        '
        Me.txtCargarCierre.Location = New System.Drawing.Point(282, 14)
        Me.txtCargarCierre.MaxLength = 0
        Me.txtCargarCierre.Name = "txtCargarCierre"
        Me.txtCargarCierre.Size = New System.Drawing.Size(100, 20)
        Me.txtCargarCierre.TabIndex = 3
        '
        'lblCargarCierre
        '
        Me.lblCargarCierre.AutoSize = True
        Me.lblCargarCierre.Location = New System.Drawing.Point(205, 17)
        Me.lblCargarCierre.Name = "lblCargarCierre"
        Me.lblCargarCierre.Size = New System.Drawing.Size(71, 13)
        Me.lblCargarCierre.TabIndex = 2
        Me.lblCargarCierre.Text = "&Cargar Cierre:"
        '
        'frmGuardarCierre
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCerrar
        Me.ClientSize = New System.Drawing.Size(476, 323)
        Me.Controls.Add(Me.lblCargarCierre)
        Me.Controls.Add(Me.txtCargarCierre)
        Me.Controls.Add(Me.cmdBuscarNumero)
        Me.Controls.Add(Me.grpNCR)
        Me.Controls.Add(Me.grpFacturas)
        Me.Controls.Add(Me.grpGeneral)
        Me.Controls.Add(Me.cmdCargarUltimo)
        Me.Controls.Add(Me.cmdCerrar)
        Me.Name = "frmGuardarCierre"
        Me.Text = "Leer Cierre de Día (Cierre Z)"
        Me.grpGeneral.ResumeLayout(False)
        Me.grpGeneral.PerformLayout()
        Me.grpFacturas.ResumeLayout(False)
        Me.grpFacturas.PerformLayout()
        Me.grpNCR.ResumeLayout(False)
        Me.grpNCR.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdCerrar As System.Windows.Forms.Button
    Friend WithEvents cmdCargarUltimo As System.Windows.Forms.Button
    Friend WithEvents lblImpresora As System.Windows.Forms.Label
    Friend WithEvents txtImpresora As System.Windows.Forms.TextBox
    Friend WithEvents lblDocumento As System.Windows.Forms.Label
    Friend WithEvents txtDocumento As System.Windows.Forms.TextBox
    Friend WithEvents lblFecha As System.Windows.Forms.Label
    Friend WithEvents txtFecha As System.Windows.Forms.TextBox
    Friend WithEvents grpGeneral As System.Windows.Forms.GroupBox
    Friend WithEvents grpFacturas As System.Windows.Forms.GroupBox
    Friend WithEvents txtMontoChequeFact As System.Windows.Forms.TextBox
    Friend WithEvents lblMontoChequeFact As System.Windows.Forms.Label
    Friend WithEvents txtMontoTarjetaFact As System.Windows.Forms.TextBox
    Friend WithEvents lblMontoTarjetaFact As System.Windows.Forms.Label
    Friend WithEvents txtMontoEfectivoFact As System.Windows.Forms.TextBox
    Friend WithEvents lblMontoEfectivoFact As System.Windows.Forms.Label
    Friend WithEvents txtIvaFacturas As System.Windows.Forms.TextBox
    Friend WithEvents lblIvaFacturas As System.Windows.Forms.Label
    Friend WithEvents lblTotalFacturas As System.Windows.Forms.Label
    Friend WithEvents txtTotalFacturas As System.Windows.Forms.TextBox
    Friend WithEvents txtUltimaFactura As System.Windows.Forms.TextBox
    Friend WithEvents lblUltimaFactura As System.Windows.Forms.Label
    Friend WithEvents grpNCR As System.Windows.Forms.GroupBox
    Friend WithEvents lblUltimaNcr As System.Windows.Forms.Label
    Friend WithEvents txtUltimaNcr As System.Windows.Forms.TextBox
    Friend WithEvents lblTotalNcrs As System.Windows.Forms.Label
    Friend WithEvents txtTotalNcrs As System.Windows.Forms.TextBox
    Friend WithEvents txtIvaNcr As System.Windows.Forms.TextBox
    Friend WithEvents lblIvaNcr As System.Windows.Forms.Label
    Friend WithEvents txtMontoBrutoNcr As System.Windows.Forms.TextBox
    Friend WithEvents lblMontoBrutoNcr As System.Windows.Forms.Label
    Friend WithEvents txtIvaDescuentoFact As System.Windows.Forms.TextBox
    Friend WithEvents lblIvaDescuentoFact As System.Windows.Forms.Label
    Friend WithEvents txtMontoDescuentoFact As System.Windows.Forms.TextBox
    Friend WithEvents lblMontoDescuentoFact As System.Windows.Forms.Label
    Friend WithEvents cmdBuscarNumero As System.Windows.Forms.Button
    Friend WithEvents txtCargarCierre As System.Windows.Forms.TextBox
    Friend WithEvents lblCargarCierre As System.Windows.Forms.Label
End Class
