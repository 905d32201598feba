''' <summary>
''' A form for reprinting fiscal invoices or credit notes from the fiscal printer over a date range
''' the user picks. On load, and again when the refresh button is pressed, it makes sure the shared
''' context holds a printer instance, creating one from configuration if needed. It then reads the
''' printer serial and enables the date pickers and accept button only when a serial comes back.
''' Accepting trims both dates to whole days and checks their order. It then passes the dates in a
''' dictionary to the reprint method for the selected document type and takes success from the
''' printer's plComandoValido flag. When plCerrarPuertoAuto is set, each printer operation is
''' wrapped in a connect and a disconnect.
''' </summary>
Public Class frmReimprimirFacturasPorFecha

#Region "Métodos Privados"


    ''' <summary>
    ''' Each path through this method ends by either enabling or disabling the reprint controls, so
    ''' the form's state always follows the latest serial read.
    ''' </summary>
    Private Sub mActualizarSerialImpresora()
        'Intenta obtener el serial de la impresora

        If mImpresoraActiva() Then
            Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora
            Dim lcSerial As String
            Dim loParams As New Dictionary(Of String, Object)

            'Asigna el directorio temporal del usuario al parámetro lcDirectorioTemporal
            Dim lcDirectorioTempo As String = goConfiguracion.mObtenerCarpetaTemporal()

            ' With no temporary folder, reprinting is disabled and the method returns before the
            ' printer is touched.
            If lcDirectorioTempo = "" Then
                'Si no hay carpeta temporal disponible, no se puede manejar la impresión de documentos
                Me.mDesactivarReimpresion()
                Exit Sub
            End If

            loParams.Add("lcDirectorioTemporal", lcDirectorioTempo)
            loParams.Add("lcArchivoTemporal", "")

            ' The connect here is paired with the disconnect in the Finally below, which runs
            ' under the same condition, so the port is released even if reading the serial throws.
            If loImpresora IsNot Nothing Then
                'Si la configuración indica conectar-desconectar la impresora a cada operación, 
                'conecta la impresora ahora.
                If goConfiguracion.plCerrarPuertoAuto Then
                    loImpresora.mConectarImpresoraAuto()
                End If
            End If

            Try
                lcSerial = loImpresora.mObtenerSerialImpresora(loParams)
            Finally
                'Desconecta la impresora en caso de que la configuración así lo indique
                If goConfiguracion.plCerrarPuertoAuto Then
                    loImpresora.mDesconectarImpresora()
                End If
            End Try

            ' A null or empty serial counts as unavailable: the box shows a placeholder and
            ' reprinting stays off.
            If String.IsNullOrEmpty(lcSerial) Then
                txtSerial.Text = "(no disponible)"
                Me.mDesactivarReimpresion()
            Else
                txtSerial.Text = lcSerial
                Me.mActivarReimpresion()
            End If
        Else
            ' Reached when mImpresoraActiva found no printer in the context and could not load one
            ' from configuration.
            Me.mDesactivarReimpresion()
            MsgBox("No fue posible iniciar la impresora fiscal. Verifique la configuración e intente de nuevo", MsgBoxStyle.Exclamation, "Impresora no Disponible")
        End If
    End Sub


    ''' <summary>
    ''' This leaves the date values as they are; mDesactivarReimpresion resets them to today
    ''' whenever reprinting is turned off.
    ''' </summary>
    Private Sub mActivarReimpresion()
        txtDesdeFecha.Enabled = True
        txtHastaFecha.Enabled = True
        cmdAceptar.Enabled = True
    End Sub

    ''' <summary>
    ''' Desactiva los campos de Desde - Hasta fechas y el botón aceptar
    ''' </summary>
    Private Sub mDesactivarReimpresion()
        txtDesdeFecha.Value = DateTime.Today()
        txtHastaFecha.Value = DateTime.Today()
        txtDesdeFecha.Enabled = False
        txtHastaFecha.Enabled = False
        cmdAceptar.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns True when the context already holds a printer or one was loaded here. A loaded
    ''' printer is stored back into the shared context, so later calls and cmdAceptar_Click reuse
    ''' it. Loading is skipped when the model is empty or the port is "(NINGUNA)" in any letter
    ''' case, for example "(ninguna)".
    ''' </summary>
    Private Function mImpresoraActiva() As Boolean
        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora
        If loImpresora Is Nothing Then
            'Intenta cargar e iniciar la impresora
            Dim lcModelo As String, lcPuerto As String, lcFormatoPrecio As String
            lcModelo = goConfiguracion.pcModeloImpresora
            lcPuerto = goConfiguracion.pcPuertoImpresora
            lcFormatoPrecio = goConfiguracion.pcFormatoPrecioImpresora

            If Not String.IsNullOrEmpty(lcModelo) AndAlso lcPuerto.ToUpper() <> "(NINGUNA)" Then
                loImpresora = goLanzador.mCargarImpresora(lcModelo, lcPuerto, lcFormatoPrecio)
                goContexto.mObtenerInstancia().loImpresora = loImpresora
            End If
            If loImpresora Is Nothing Then
                Return False
            Else
                'Intenta dormir la impresora nuevamente en caso de que la configuración así lo requiera
                If goConfiguracion.plCerrarPuertoAuto Then
                    ' With auto-close on, a freshly loaded printer is disconnected right away,
                    ' because every later operation connects again on its own.
                    loImpresora.mDesconectarImpresora()
                End If
            End If
        End If
        Return True
    End Function
#End Region

    Private Sub frmReimprimirFacturasPorFecha_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = My.Resources.galneLinIcon
        ' This method lets exceptions from the serial read escape, unlike cmdActualizar_Click,
        ' which catches them.
        Me.mActualizarSerialImpresora()
        Me.cboTipoDocumento.Items.Add("Factura Fiscal")
        Me.cboTipoDocumento.Items.Add("Nota de Crédito")

        ' Index 0 selects "Factura Fiscal", so cmdAceptar_Click starts with a type that matches a
        ' Case branch.
        Me.cboTipoDocumento.SelectedIndex = 0

        Me.txtDesdeFecha.Value = DateTime.Today
        Me.txtHastaFecha.Value = DateTime.Today
    End Sub

    Private Sub cmdActualizar_Click(sender As Object, e As EventArgs) Handles cmdActualizar.Click
        Me.UseWaitCursor = True
        Try
            ' Any exception from the serial read disables reprinting and shows its message, and
            ' the cursor is restored either way.
            Me.mActualizarSerialImpresora()
        Catch ex As Exception
            Me.mDesactivarReimpresion()
            MsgBox("No fue posible leer el serial de la impresora fiscal. Verifique la configuración e intente de nuevo. Información Adicional: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Impresora no Disponible")
        Finally
            ' Always restores the cursor.
            Me.UseWaitCursor = False
        End Try

    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        Me.Close()
    End Sub

    Private Sub cmdAceptar_Click(sender As Object, e As EventArgs) Handles cmdAceptar.Click

        Dim ldFechaDesde As Date = txtDesdeFecha.Value
        Dim ldFechaHasta As Date = txtHastaFecha.Value

        'Solo quedan las fechas que indica el usuario, sin horas
        ldFechaDesde = New Date(ldFechaDesde.Year, ldFechaDesde.Month, ldFechaDesde.Day)
        ldFechaHasta = New Date(ldFechaHasta.Year, ldFechaHasta.Month, ldFechaHasta.Day)

        If (ldFechaDesde > ldFechaHasta) Then
            MessageBox.Show("La fecha Final debe ser mayor a la fecha Inicial.", Me.Text, MessageBoxButtons.OK)
            Exit Sub
        End If

        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora
        Dim loParams As New Dictionary(Of String, Object)
        loParams.Add("ldDesdeFecha", ldFechaDesde)
        loParams.Add("ldHastaFecha", ldFechaHasta)

        Dim llResultado As Boolean = False
        Dim lcDocumento As String = ""

        Me.UseWaitCursor = True
        If loImpresora IsNot Nothing Then
            If goConfiguracion.plCerrarPuertoAuto Then
                loImpresora.mConectarImpresoraAuto()
            End If
        End If
        Try
            ' The Case labels must equal the combo items from Load in upper case, for example
            ' "Nota de Crédito" becomes "NOTA DE CRÉDITO". An item that matches neither branch
            ' leaves llResultado False.
            Select Case CStr(cboTipoDocumento.SelectedItem).ToUpper
                Case "FACTURA FISCAL"
                    lcDocumento = "Las Facturas Fiscales impresas"
                    loImpresora.mReimprimirFacturaFiscalFecha(loParams)
                    ' Success is read from the printer's plComandoValido flag after the call, not
                    ' from a return value.
                    llResultado = loImpresora.plComandoValido

                Case "NOTA DE CRÉDITO"
                    lcDocumento = "Las Notas de Crédito impresas"
                    loImpresora.mReimprimirNotaDeCreditoFecha(loParams)
                    llResultado = loImpresora.plComandoValido

            End Select
        Catch ex As Exception
            'Si la impresora no pudo imprimir o si se mostró un error, llResultado = False
        Finally
            Me.UseWaitCursor = False
            ' This mirrors the connect before the Try, so the port is closed whether the reprint
            ' succeeded, failed or threw.
            If goConfiguracion.plCerrarPuertoAuto Then
                loImpresora.mDesconectarImpresora()
            End If
        End Try

        If llResultado Then
            ' When both dates format to the same text, the message uses single-day wording instead
            ' of a from–to range.
            Dim lcDesdeFecha As String = txtDesdeFecha.Value.ToString("dd-MMM-yyyy")
            Dim lcHastaFecha As String = txtHastaFecha.Value.ToString("dd-MMM-yyyy")

            'Mostrar mensaje de Impresora OK

            Dim lcMensaje As New System.Text.StringBuilder
            lcMensaje.Append(lcDocumento)
            If lcDesdeFecha = lcHastaFecha Then
                lcMensaje.Append(" el día ")
                lcMensaje.Append(lcDesdeFecha)
            Else
                lcMensaje.Append(" desde el día ")
                lcMensaje.Append(lcDesdeFecha)
                lcMensaje.Append(" hasta el día ")
                lcMensaje.Append(lcHastaFecha)
            End If
            lcMensaje.Append(" fueron enviadas a la impresora satisfactoriamente.")
            MessageBox.Show(lcMensaje.ToString(), Me.Text, MessageBoxButtons.OK)
        Else
            ' Shown when the printer threw, when plComandoValido was False, or when no document
            ' type matched.
            MessageBox.Show("No fue posible imprimir los documentos indicados. Verifique la configuración de la impresora " _
                            + "y que esta esté conectada y encendida. Verifique también el serial de la impresora y el " + _
                            "número de factura fiscal.", Me.Text, MessageBoxButtons.OK)

        End If
    End Sub

End Class
