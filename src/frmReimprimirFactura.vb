''' <summary>
''' Lets the user reprint one fiscal invoice by number on the printer held in the shared context. On
''' load and on refresh, the form ensures a printer instance exists, then reads its serial; only a
''' non-empty serial enables the invoice box and accept button. Accepting pads the number to seven
''' characters and sends it as a one-invoice range to the printer's reprint call. When the
''' auto-close setting is on, each printer call is bracketed by connect and a disconnect in Finally.
''' </summary>
Public Class frmReimprimirFactura


   ''' <summary>
   ''' Exceptions from the serial read are not caught here; they propagate after the port is closed,
   ''' so callers decide how to report them.
   ''' </summary>
   Private Sub mActualizarSerialImpresora()
      If mImpresoraActiva() Then
         Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia.loImpresora
         Dim lcSerial As String
         Dim lcTemporal As String
         Dim loParametros As New Dictionary(Of String, Object)

            ' An empty temporary folder leaves reprinting disabled without querying the printer.
            lcTemporal = goConfiguracion.mObtenerCarpetaTemporal()
            If (lcTemporal = "") Then
                mDesactivarReimpresion()
                Exit Sub
            End If
            loParametros.Add("lcDirectorioTemporal", lcTemporal)
         loParametros.Add("lcArchivoTemporal", "")

         If Not loImpresora Is Nothing Then
            If goConfiguracion.plCerrarPuertoAuto Then loImpresora.mConectarImpresoraAuto()
         End If

         Try
            lcSerial = loImpresora.mObtenerSerialImpresora(loParametros)
         Finally
            If goConfiguracion.plCerrarPuertoAuto Then loImpresora.mDesconectarImpresora()
         End Try

         ' A null or empty serial keeps the accept button off, so nothing is sent to an
         ' unidentified printer.
         If String.IsNullOrEmpty(lcSerial) Then
            txtSerial.Text = "(no disponible)"
            mDesactivarReimpresion()
         Else
            txtSerial.Text = lcSerial
            mActivarReimpresion()
         End If
      Else
         mDesactivarReimpresion()
         MsgBox("No fue posible iniciar la impresora fiscal. Verifique la configuración e intente de nuevo", MsgBoxStyle.Exclamation, "Impresora no Disponible")
      End If
   End Sub

   Private Sub mActivarReimpresion()
      txtFacturaFiscal.Enabled = True
      cmdAceptar.Enabled = True
   End Sub

   Private Sub mDesactivarReimpresion()
      txtFacturaFiscal.Text = ""
      txtFacturaFiscal.Enabled = False
      cmdAceptar.Enabled = False
   End Sub

    ''' <summary>
    ''' Loads a printer from the configured model and port only when the context has none, storing
    ''' it there for later calls. A blank model or a port of "(NINGUNA)" in any letter case leaves
    ''' it unloaded and returns False.
    ''' </summary>
    Private Function mImpresoraActiva() As Boolean
        Dim loImpresora As giFiscalGenerica

        loImpresora = goContexto.mObtenerInstancia.loImpresora
      If loImpresora Is Nothing Then
         Dim lcModelo As String
         Dim lcPuerto As String
         Dim lcFormatoPrecioImpresora As String

         'Necesita ser cargada
         lcModelo = goConfiguracion.pcModeloImpresora
         lcPuerto = goConfiguracion.pcPuertoImpresora
            lcFormatoPrecioImpresora = goConfiguracion.pcFormatoPrecioImpresora

            If Not String.IsNullOrEmpty(lcModelo) AndAlso lcPuerto.ToUpper() <> "(NINGUNA)" Then
                loImpresora = goLanzador.mCargarImpresora(lcModelo, lcPuerto, lcFormatoPrecioImpresora)
                goContexto.mObtenerInstancia().loImpresora = loImpresora
         End If

         If loImpresora Is Nothing Then Return False

         ' A freshly loaded printer is disconnected at once under auto-close, because every later
         ' call reconnects itself.
         If goConfiguracion.plCerrarPuertoAuto Then loImpresora.mDesconectarImpresora()

      End If

      Return True

   End Function

   Private Sub frmReimprimirFactura_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      Me.Icon = My.Resources.galneLinIcon
      mActualizarSerialImpresora()

   End Sub

    ''' <summary>
    ''' Unlike the load path, errors from the serial read are caught here and shown with their
    ''' message, with reprinting disabled.
    ''' </summary>
    Private Sub cmdActualizar_Click(sender As Object, e As EventArgs) Handles cmdActualizar.Click
      Me.UseWaitCursor = True
      Try
         mActualizarSerialImpresora()

      Catch loExcepcion As Exception
         mDesactivarReimpresion()
         MsgBox("No fue posible leer el serial de la impresora fiscal. Verifique la configuración e intente de nuevo. Información Adicional: " & vbNewLine & loExcepcion.Message, MsgBoxStyle.Exclamation, "Impresora no Disponible")

      Finally
         Me.UseWaitCursor = False
      End Try

    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        Me.Close()
    End Sub

    Private Sub cmdAceptar_Click(sender As Object, e As EventArgs) Handles cmdAceptar.Click
      Dim lcFactura As String

        lcFactura = txtFacturaFiscal.Text.Trim()


      If lcFactura = "" Then
         MsgBox("Debe indicar el número de factura fiscal a imprimir")
         txtFacturaFiscal.Focus()
            Exit Sub
        End If

        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia.loImpresora
        If lcFactura.Length > 7 Then
            ' A number longer than seven characters would name a different invoice if cut.
            MsgBox("El número de factura fiscal no puede tener más de 7 dígitos")
            txtFacturaFiscal.Focus()
            Exit Sub
        Else
            ' For example "452" becomes "0000452"; a seven-character entry is unchanged.
            lcFactura = Strings.Right("0000000" + lcFactura, 7)
        End If

        txtFacturaFiscal.Text = lcFactura

      Dim loParametros As New Dictionary(Of String, Object)

      ' The same number as start and end makes the range cover just that invoice.
      loParametros.Add("lcDesdeFactura", lcFactura)
      loParametros.Add("lcHastaFactura", lcFactura)

      If Not loImpresora Is Nothing Then
         If goConfiguracion.plCerrarPuertoAuto Then loImpresora.mConectarImpresoraAuto()
      End If
      ' llOk becomes True only if the reprint call returns and the printer flags the command
      ' valid; any exception leaves it False and leads to the warning.
      Dim llOk As Boolean = False

      Try
         loImpresora.mReimprimirFacturaFiscalNumero(loParametros)
         llOk = loImpresora.plComandoValido

      Catch loExcepcion As Exception
        'Pass...
      Finally
         If goConfiguracion.plCerrarPuertoAuto Then loImpresora.mDesconectarImpresora()
      End Try


      If Not llOk Then
         MsgBox("No fue posible imprimir la factura seleccionada. Verifique la configuración de la impresora y que esta esté conectada y encendida.Verifique también el serial de la impresora y el número de factura fiscal.")
         txtFacturaFiscal.Focus()
      End If
    End Sub
End Class
