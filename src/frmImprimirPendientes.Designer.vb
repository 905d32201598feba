<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImprimirPendientes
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
        Me.cmdActualizar = New System.Windows.Forms.Button()
        Me.cmdCancelar = New System.Windows.Forms.Button()
        Me.grdArchivos = New System.Windows.Forms.DataGridView()
        Me.cmdImprimir = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.txtEmpresa = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtTipo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtNumero = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtFecha = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtEstado = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.txtArchivo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.grdArchivos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdActualizar
        '
        Me.cmdActualizar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdActualizar.Location = New System.Drawing.Point(12, 274)
        Me.cmdActualizar.Name = "cmdActualizar"
        Me.cmdActualizar.Size = New System.Drawing.Size(84, 23)
        Me.cmdActualizar.TabIndex = 18
        Me.cmdActualizar.Text = "Actualizar"
        Me.cmdActualizar.UseVisualStyleBackColor = True
        '
        'cmdCancelar
        '
        Me.cmdCancelar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelar.Location = New System.Drawing.Point(586, 274)
        Me.cmdCancelar.Name = "cmdCancelar"
        Me.cmdCancelar.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancelar.TabIndex = 23
        Me.cmdCancelar.Text = "Cerrar"
        Me.cmdCancelar.UseVisualStyleBackColor = True
        '
        'grdArchivos
        '
        Me.grdArchivos.AllowUserToAddRows = False
        Me.grdArchivos.AllowUserToDeleteRows = False
        Me.grdArchivos.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdArchivos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdArchivos.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.cmdImprimir, Me.txtEmpresa, Me.txtTipo, Me.txtNumero, Me.txtFecha, Me.txtEstado, Me.txtArchivo})
        Me.grdArchivos.Location = New System.Drawing.Point(13, 13)
        Me.grdArchivos.Name = "grdArchivos"
        Me.grdArchivos.RowHeadersVisible = False
        Me.grdArchivos.Size = New System.Drawing.Size(648, 255)
        Me.grdArchivos.TabIndex = 24
        '
        'cmdImprimir
        '
        Me.cmdImprimir.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.cmdImprimir.HeaderText = ""
        Me.cmdImprimir.Name = "cmdImprimir"
        Me.cmdImprimir.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.cmdImprimir.Text = "Imprimir"
        Me.cmdImprimir.ToolTipText = "Imprimir documento ahora"
        Me.cmdImprimir.UseColumnTextForButtonValue = True
        Me.cmdImprimir.Width = 5
        '
        'txtEmpresa
        '
        Me.txtEmpresa.DataPropertyName = "Empresa"
        Me.txtEmpresa.HeaderText = "Empresa"
        Me.txtEmpresa.Name = "txtEmpresa"
        Me.txtEmpresa.ReadOnly = True
        '
        'txtTipo
        '
        Me.txtTipo.DataPropertyName = "Tipo"
        Me.txtTipo.HeaderText = "Tipo"
        Me.txtTipo.Name = "txtTipo"
        Me.txtTipo.ReadOnly = True
        Me.txtTipo.Width = 80
        '
        'txtNumero
        '
        Me.txtNumero.DataPropertyName = "Numero"
        Me.txtNumero.HeaderText = "Número"
        Me.txtNumero.Name = "txtNumero"
        Me.txtNumero.ReadOnly = True
        '
        'txtFecha
        '
        Me.txtFecha.DataPropertyName = "Fecha"
        Me.txtFecha.HeaderText = "Fecha"
        Me.txtFecha.Name = "txtFecha"
        Me.txtFecha.ReadOnly = True
        '
        'txtEstado
        '
        Me.txtEstado.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.txtEstado.DataPropertyName = "Estado"
        Me.txtEstado.HeaderText = "Estado"
        Me.txtEstado.MinimumWidth = 50
        Me.txtEstado.Name = "txtEstado"
        Me.txtEstado.ReadOnly = True
        Me.txtEstado.Width = 65
        '
        'txtArchivo
        '
        Me.txtArchivo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.txtArchivo.DataPropertyName = "Archivo"
        Me.txtArchivo.HeaderText = "Archivo"
        Me.txtArchivo.MinimumWidth = 200
        Me.txtArchivo.Name = "txtArchivo"
        Me.txtArchivo.ReadOnly = True
        Me.txtArchivo.Width = 200
        '
        'frmImprimirPendientes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(673, 309)
        Me.Controls.Add(Me.grdArchivos)
        Me.Controls.Add(Me.cmdCancelar)
        Me.Controls.Add(Me.cmdActualizar)
        Me.Name = "frmImprimirPendientes"
        Me.Text = "Imprimir Documentos Pendientes  - galneLin Local Print Cloud"
        CType(Me.grdArchivos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdActualizar As System.Windows.Forms.Button
    Friend WithEvents cmdCancelar As System.Windows.Forms.Button
    Friend WithEvents grdArchivos As System.Windows.Forms.DataGridView
    Friend WithEvents cmdImprimir As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents txtEmpresa As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtTipo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtNumero As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtFecha As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtEstado As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtArchivo As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
