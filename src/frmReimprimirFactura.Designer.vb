<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReimprimirFactura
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
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmReimprimirFactura))
      Me.txtFacturaFiscal = New System.Windows.Forms.TextBox()
      Me.lblFacturaFiscal = New System.Windows.Forms.Label()
      Me.lblSerial = New System.Windows.Forms.Label()
      Me.txtSerial = New System.Windows.Forms.TextBox()
      Me.cmdActualizar = New System.Windows.Forms.Button()
      Me.grpInstrucciones = New System.Windows.Forms.GroupBox()
      Me.lblInstrucciones = New System.Windows.Forms.Label()
      Me.cmdAceptar = New System.Windows.Forms.Button()
      Me.cmdCancelar = New System.Windows.Forms.Button()
      Me.grpInstrucciones.SuspendLayout()
      Me.SuspendLayout()
      '
      'txtFacturaFiscal
      '
      Me.txtFacturaFiscal.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.txtFacturaFiscal.Location = New System.Drawing.Point(120, 143)
      Me.txtFacturaFiscal.Name = "txtFacturaFiscal"
      Me.txtFacturaFiscal.Size = New System.Drawing.Size(225, 20)
      Me.txtFacturaFiscal.TabIndex = 16
      '
      'lblFacturaFiscal
      '
      Me.lblFacturaFiscal.AutoSize = True
      Me.lblFacturaFiscal.Location = New System.Drawing.Point(12, 146)
      Me.lblFacturaFiscal.Name = "lblFacturaFiscal"
      Me.lblFacturaFiscal.Size = New System.Drawing.Size(101, 13)
      Me.lblFacturaFiscal.TabIndex = 15
      Me.lblFacturaFiscal.Text = "Número de Factura:"
      '
      'lblSerial
      '
      Me.lblSerial.AutoSize = True
      Me.lblSerial.Location = New System.Drawing.Point(12, 120)
      Me.lblSerial.Name = "lblSerial"
      Me.lblSerial.Size = New System.Drawing.Size(100, 13)
      Me.lblSerial.TabIndex = 12
      Me.lblSerial.Text = "Serial de Impresora:"
      '
      'txtSerial
      '
      Me.txtSerial.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.txtSerial.Enabled = False
      Me.txtSerial.Location = New System.Drawing.Point(120, 117)
      Me.txtSerial.Name = "txtSerial"
      Me.txtSerial.Size = New System.Drawing.Size(225, 20)
      Me.txtSerial.TabIndex = 13
      '
      'cmdActualizar
      '
      Me.cmdActualizar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdActualizar.Location = New System.Drawing.Point(351, 115)
      Me.cmdActualizar.Name = "cmdActualizar"
      Me.cmdActualizar.Size = New System.Drawing.Size(84, 23)
      Me.cmdActualizar.TabIndex = 18
      Me.cmdActualizar.Text = "Actualizar"
      Me.cmdActualizar.UseVisualStyleBackColor = True
      '
      'grpInstrucciones
      '
      Me.grpInstrucciones.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.grpInstrucciones.Controls.Add(Me.lblInstrucciones)
      Me.grpInstrucciones.Location = New System.Drawing.Point(12, 12)
      Me.grpInstrucciones.Name = "grpInstrucciones"
      Me.grpInstrucciones.Size = New System.Drawing.Size(435, 97)
      Me.grpInstrucciones.TabIndex = 21
      Me.grpInstrucciones.TabStop = False
      Me.grpInstrucciones.Text = "Antes de Imprimir:"
      '
      'lblInstrucciones
      '
      Me.lblInstrucciones.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.lblInstrucciones.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblInstrucciones.Location = New System.Drawing.Point(3, 16)
      Me.lblInstrucciones.Name = "lblInstrucciones"
      Me.lblInstrucciones.Size = New System.Drawing.Size(426, 78)
      Me.lblInstrucciones.TabIndex = 20
      Me.lblInstrucciones.Text = resources.GetString("lblInstrucciones.Text")
      '
      'cmdAceptar
      '
      Me.cmdAceptar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdAceptar.Location = New System.Drawing.Point(291, 192)
      Me.cmdAceptar.Name = "cmdAceptar"
      Me.cmdAceptar.Size = New System.Drawing.Size(75, 23)
      Me.cmdAceptar.TabIndex = 22
      Me.cmdAceptar.Text = "Aceptar"
      Me.cmdAceptar.UseVisualStyleBackColor = True
      '
      'cmdCancelar
      '
      Me.cmdCancelar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.cmdCancelar.Location = New System.Drawing.Point(372, 192)
      Me.cmdCancelar.Name = "cmdCancelar"
      Me.cmdCancelar.Size = New System.Drawing.Size(75, 23)
      Me.cmdCancelar.TabIndex = 23
      Me.cmdCancelar.Text = "Cancelar"
      Me.cmdCancelar.UseVisualStyleBackColor = True
      '
      'frmReimprimirFactura
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(459, 227)
      Me.Controls.Add(Me.cmdAceptar)
      Me.Controls.Add(Me.cmdCancelar)
      Me.Controls.Add(Me.grpInstrucciones)
      Me.Controls.Add(Me.cmdActualizar)
      Me.Controls.Add(Me.txtFacturaFiscal)
      Me.Controls.Add(Me.lblFacturaFiscal)
      Me.Controls.Add(Me.txtSerial)
      Me.Controls.Add(Me.lblSerial)
      Me.Name = "frmReimprimirFactura"
      Me.Text = "Reimprimir Factura  - galneLin Local Print Cloud"
      Me.grpInstrucciones.ResumeLayout(False)
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents txtFacturaFiscal As System.Windows.Forms.TextBox
    Friend WithEvents lblFacturaFiscal As System.Windows.Forms.Label
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents txtSerial As System.Windows.Forms.TextBox
    Friend WithEvents cmdActualizar As System.Windows.Forms.Button
   Friend WithEvents grpInstrucciones As System.Windows.Forms.GroupBox
   Friend WithEvents lblInstrucciones As System.Windows.Forms.Label
   Friend WithEvents cmdAceptar As System.Windows.Forms.Button
   Friend WithEvents cmdCancelar As System.Windows.Forms.Button
End Class
