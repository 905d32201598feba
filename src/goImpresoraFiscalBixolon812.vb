' Drives a fiscal printer through the TfhkaNet Tfhka object. It turns the giFiscalGenerica
' requests for invoices, credit notes, non-fiscal text, closing reports and reprints into the
' printer's text commands, which go out through SendCmd. mImprimirFacturaFiscal and
' mImprimirDevolucionFiscal each run a whole document in order: build the header lines, open the
' document, register every row, apply a global discount or surcharge, print the subtotal, pay, and
' then read the serial, document number, next Z number and printer date back into the
' goDocumentoFiscal. Document commands store their SendCmd result in llComandoValido, which
' callers see as plComandoValido, and both orchestrators stop at the first False. Tax rates map to
' command prefixes through a table that is read from the printer once and then reused. A connect
' call must come first, because loImpresora stays Nothing until then.
Imports lorvoRix.goServicios
Imports TfhkaNet.IF
Imports TfhkaNet.IF.VE
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one Tfhka connection, one flag per kind of open document and one tax table, so an instance
''' tracks one printer and one document of each kind at a time.
''' </summary>
Public Class goImpresoraFiscalBixolon812
    Implements giFiscalGenerica

#Region "Atributos Publicos"
    ''' <summary>
    ''' Port name handed to OpenFpCtrl; mConectarImpresora sets it, and mConectarImpresoraAuto
    ''' refuses to connect while it is empty or blank.
    ''' </summary>
    Public Property pcPuertoImpresora As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return lcPuertoImpresora
        End Get
        Set(value As String)
            ' Setting the port does not reconnect; the new value takes effect on the next
            ' mConectarImpresoraAuto call, which closes and reopens the port.
            lcPuertoImpresora = value
        End Set
    End Property

#End Region

#Region "Atributos Privados"
    Private lcPuertoImpresora As String
    ''' <summary>
    ''' Set as soon as the invoice header is sent. A rejected header line clears it, and so does an
    ''' accepted total payment or void; a failure part way through the rows leaves it set.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    ''' <summary>
    ''' Set by mAbrirNotaDeCredito and cleared by a rejected opening step, an accepted 'f' payment
    ''' or an accepted '7' void.
    ''' </summary>
    Private llNotaDeCreditoAbierta As Boolean = False
    ''' <summary>
    ''' Set only after the first non-fiscal line prints and cleared only after the closing line
    ''' prints.
    ''' </summary>
    Private llDocumentoNoFiscalAbierto As Boolean = False
    ''' <summary>
    ''' Result of the latest printer command. Each document method overwrites it, and the callers
    ''' test it after every step instead of relying on exceptions for printer refusals.
    ''' </summary>
    Private llComandoValido As Boolean = True
    ''' <summary>
    ''' Created on the first connection and kept after disconnecting; command methods dereference it
    ''' without a check, so they throw before any connection exists.
    ''' </summary>
    Private loImpresora As TfhkaNet.IF.VE.Tfhka
    Private llConeccionActiva As Boolean
    ''' <summary>
    ''' Maps a tax rate to four command characters, in this order: invoice item, invoice deletion,
    ''' credit note item, credit note deletion. mObtenerCodigoImpuesto picks one using its two
    ''' flags. The table stays Nothing until the first lookup.
    ''' </summary>
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())
#End Region


#Region "Properties"
    ''' <summary>
    ''' Width of the description field in item commands. Shorter text is padded with spaces and
    ''' longer text is cut, so the field is always 38 characters.
    ''' </summary>
    Private Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 38

    ''' <summary>
    ''' Checked before an item is sent. The format next to it keeps three decimals, so after the dot
    ''' is removed a quantity becomes eight digits: 2 gives '00002000'.
    ''' </summary>
    Private ln_CantidadMaxima As Decimal = 99999.999D
    Private lc_FormatoCantidad As String = "00000.000"

    ''' <summary>
    ''' Limit for both the unit price and quantity times price. mCofigurarFormatoPrecio changes this
    ''' limit together with the price format, so the two stay consistent.
    ''' </summary>
    Private ln_PU_Maximo As Decimal = 99999999.99D
    Private lc_Formato_PU As String = "00000000.00"
    ''' <summary>
    ''' Amount layout for invoice partial payments; the credit note version formats its amounts with
    ''' lc_Formato_PU instead.
    ''' </summary>
    Private lcFormato_FormaPago As String = "00000000.00"

    ''' <summary>
    ''' Accepts strings made of ASCII digits, so an empty, signed or space-padded payment code does
    ''' not match and the default method 1 is kept.
    ''' </summary>
    Private Shared reEntero As New Regex("^[0-9]+$", RegexOptions.Compiled)

#End Region

    Public ReadOnly Property plAlgunDocumentoAbierto As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            ' Debit notes are left out because plNotaDeDebitoAbierta always returns False for this
            ' printer.
            Return plFacturaFiscalAbierta OrElse plDocumentoNoFiscalAbierto OrElse plNotaDeCreditoAbierta
        End Get
    End Property

    Public Property plComandoValido As Boolean Implements giFiscalGenerica.plComandoValido
        Get
            ' Writable so that callers can reset it; plConexionAbierta writes False through this
            ' property when its check fails.
            Return Me.llComandoValido
        End Get
        Set(value As Boolean)
            Me.llComandoValido = value
        End Set
    End Property

    Public ReadOnly Property plConexionAbierta As Boolean Implements giFiscalGenerica.plConexionAbierta
        Get
            ' Returns False without querying anything when no connection was ever made.
            If IsNothing(loImpresora) Then Return False
            ' Both the port status and the printer check are queried on every read, so each read
            ' costs a round trip to the device.
            Dim llEstado As Boolean = loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter
            If Not llEstado Then
                ' This property can only lower the flag, never raise it, so a successful check
                ' leaves an earlier failure in place.
                plComandoValido = False
            End If
            Return llEstado
        End Get
    End Property

    ''' <summary>
    ''' The plPermite properties are constants for this model; none of them reads printer state.
    ''' </summary>
    Public ReadOnly Property plPermiteDocumentoNoFiscal As Boolean Implements giFiscalGenerica.plPermiteDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plDocumentoNoFiscalAbierto As Boolean Implements giFiscalGenerica.plDocumentoNoFiscalAbierto
        Get
            Return Me.llDocumentoNoFiscalAbierto
        End Get
    End Property

    Public ReadOnly Property plPermiteFacturaFiscal() As Boolean Implements giFiscalGenerica.plPermiteFacturaFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plFacturaFiscalAbierta() As Boolean Implements giFiscalGenerica.plFacturaFiscalAbierta
        Get
            Return llFacturaFiscalAbierta
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloFF As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteEliminarArticuloFF As Boolean Implements giFiscalGenerica.plPermiteEliminarArticuloFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalFF As Boolean Implements giFiscalGenerica.plPermiteSubTotalFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialFF As Boolean Implements giFiscalGenerica.plPermitePagoParcialFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalFF As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalFF As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalFF
        Get
            Return True
        End Get
    End Property

#Region "Nota de Debito"
    ''' <summary>
    ''' Debit notes are not supported: every property in this region returns False, and
    ''' mImprimirNDBFiscal reports failure.
    ''' </summary>
    Public ReadOnly Property plPermiteNotaDeDebito As Boolean Implements giFiscalGenerica.plPermiteNotaDeDebito
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plNotaDeDebitoAbierta As Boolean Implements giFiscalGenerica.plNotaDeDebitoAbierta
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloND As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalND As Boolean Implements giFiscalGenerica.plPermiteSubTotalND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialND As Boolean Implements giFiscalGenerica.plPermitePagoParcialND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalND As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalND As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalND
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Nota de Crédito"
    ''' <summary>
    ''' Credit notes are supported. The NC flags for item comments, subtotal, partial payment,
    ''' discount and surcharge below report False.
    ''' </summary>
    Public ReadOnly Property plPermiteNotaDeCredito As Boolean Implements giFiscalGenerica.plPermiteNotaDeCredito
        Get
            Return True
        End Get
    End Property


    Public ReadOnly Property plNotaDeCreditoAbierta() As Boolean Implements giFiscalGenerica.plNotaDeCreditoAbierta
        Get
            Return llNotaDeCreditoAbierta
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloNC As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalNC As Boolean Implements giFiscalGenerica.plPermiteSubTotalNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialNC As Boolean Implements giFiscalGenerica.plPermitePagoParcialNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalNC As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalNC As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalNC
        Get
            Return False
        End Get
    End Property
#End Region

#Region "Reportes Diarios"

#Region "Reportes de Cierre"
    Public ReadOnly Property plPermiteLeerCierreX() As Boolean Implements giFiscalGenerica.plPermiteLeerCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerCierreZ() As Boolean Implements giFiscalGenerica.plPermiteLeerCierreZ
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Reportes Por Fechas"
    Public ReadOnly Property plPermiteImprimirReporteFechaCierreX() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteFechaCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteImprimirReporteFechaCierreZ() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteFechaCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteFechaCierreX() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteFechaCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteFechaCierreZ() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteFechaCierreZ
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Reportes Por Numero"
    Public ReadOnly Property plPermiteImprimirReporteNumeroCierreX() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteNumeroCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteImprimirReporteNumeroCierreZ() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteNumeroCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteNumeroCierreX() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteNumeroCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteNumeroCierreZ() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteNumeroCierreZ
        Get
            Return True
        End Get
    End Property
#End Region

#End Region

#Region "Reimpresiones"
    Public ReadOnly Property plPermiteReimprimirFacturaFiscal As Boolean Implements giFiscalGenerica.plPermiteReimprimirFacturaFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirNotaCredito As Boolean Implements giFiscalGenerica.plPermiteReimprimirNotaCredito
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirDocumentoNoFiscal As Boolean Implements giFiscalGenerica.plPermiteReimprimirDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only the X closing reprint is reported as unavailable among the reprint flags.
    ''' </summary>
    Public ReadOnly Property plPermiteReimprimirCierreX As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreX
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirCierreZ As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirReporteCierre As Boolean Implements giFiscalGenerica.plPermiteReimprimirReporteCierre
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Metodos Publicos (Implementacion Clase Padre)"

#Region "Funciones de Uso Interno"

    ''' <summary>
    ''' Reads the printer's current error and status each time it is called and builds two lines,
    ''' 'Error&lt;code&gt;: &lt;text&gt;' and 'Estado&lt;code&gt;: &lt;text&gt;'. It logs them
    ''' between banner lines and returns them. It needs an existing connection.
    ''' </summary>
    Public Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        Dim loEstado As TfhkaNet.IF.PrinterStatus = Me.loImpresora.GetPrinterStatus()

        Dim lcDetalleError As String = String.Format("Error{0}: {1}{2}Estado{3}: {4}",
                                                     loEstado.PrinterErrorCode, loEstado.PrinterErrorDescription,
                                                     vbCrLf, loEstado.PrinterStatusCode, loEstado.PrinterStatusDescription)

        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcDetalleError)

        Return lcDetalleError

    End Function

#End Region

#Region "Facturacion Fiscal"
    ''' <summary>
    ''' Prints a complete invoice from loFactura and writes the fiscal serial, number, Z number and
    ''' date back into it. It returns False at the first printer command that is refused, and after
    ''' the opening succeeds that leaves llFacturaFiscalAbierta set. Range errors raised by the step
    ''' methods propagate as exceptions.
    ''' </summary>
    Public Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal

        Dim lcLinea As String
        Dim loDocumento As goDocumentoFiscal.strDocumento = loFactura.loDocumentoInterno
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        Dim loAtributos As New Dictionary(Of String, Object)
        Dim lcTextoInicio As String = ""
        Dim laLineas() As String

        ' The header text gathers optional seller and cashier lines, the configured opening
        ' comment and the document comment. Each of these except the last ends in CRLF, and the
        ' text is cut into printer lines further down.
        If loDocumento.mParametro("plIncluirVendedorAlImprimir", "Boolean") Then
            lcTextoInicio = "VENDEDOR :" & loDocumento.pcCodigoVendedor & "(" & loDocumento.pcNombreVendedor & ")" & vbCrLf
        End If

        If loDocumento.mParametro("plIncluirCajeroAlImprimir", "Boolean") Then
            lcTextoInicio = lcTextoInicio & "CAJERO   :" & loDocumento.pcCodigoCajero & "(" & loDocumento.pcNombreCajero & ")" & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDocumento.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcTextoInicio = lcTextoInicio & loDocumento.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDocumento.pcComentario) Then
            lcTextoInicio = lcTextoInicio & loDocumento.pcComentario
        End If

        ' The lcLineaNN keys are numbered from 01 in print order. Customer data takes at most six
        ' slots first, and the header text follows, capped at slot 12 because mAbrirFacturaFiscal
        ' reads only lcLinea01 to lcLinea12.
        loAtributos.Clear()
        Dim lnUltimaLinea As Integer = 1
        ' A line holds 55 characters: a 10-character label such as 'NOMBRE   :' plus 45 characters
        ' of data. That is why every cut below uses lnLargoLinea - 10 = 45.
        Dim lnLargoLinea As Integer = 55
        Dim lcTextoPrimeraLinea As String
        Dim lcTextoSegundaLinea As String
        'Texto de inicio
        laLineas = lcTextoInicio.Split({Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)

        'Informacion del cliente
        'Rif
        If Not String.IsNullOrEmpty(loDocumento.pcRifCliente) Then
            ' The RIF is cut to 45 characters after its label, and anything longer is dropped.
            lcTextoPrimeraLinea = "CI\RIF   :" & Left(loDocumento.pcRifCliente, lnLargoLinea - 10)
            loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), lcTextoPrimeraLinea)
            lnUltimaLinea += 1
        End If

        'Nombre cliente 2 líneas
        If Not String.IsNullOrEmpty(loDocumento.pcNombreCliente) Then
            ' Names up to 90 characters take two lines: the first 45 go after the label and the
            ' next 45 go after ten spaces that line up with the label. A 60-character name gives
            ' 45 + 15. A name of 45 characters or fewer gives one line, because Mid past the end
            ' returns an empty string.
            lcTextoPrimeraLinea = "NOMBRE   :" & Left(loDocumento.pcNombreCliente, lnLargoLinea - 10)
            lcTextoSegundaLinea = Mid(loDocumento.pcNombreCliente, lnLargoLinea - 10 + 1, lnLargoLinea - 10)
            loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), lcTextoPrimeraLinea)
            lnUltimaLinea += 1
            If lcTextoSegundaLinea.Length > 0 Then
                loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), "          " & lcTextoSegundaLinea)
                lnUltimaLinea += 1
            End If
        End If

        'Direccion cliente 2 líneas
        If Not String.IsNullOrEmpty(loDocumento.pcDireccionCliente) Then
            ' The address uses the same two-line split as the name, so characters beyond 90 are
            ' dropped.
            lcTextoPrimeraLinea = "DIRECCIÓN:" & Left(loDocumento.pcDireccionCliente, lnLargoLinea - 10)
            lcTextoSegundaLinea = Mid(loDocumento.pcDireccionCliente, lnLargoLinea - 10 + 1, lnLargoLinea - 10)
            loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), lcTextoPrimeraLinea)
            lnUltimaLinea += 1
            If lcTextoSegundaLinea.Length > 0 Then
                loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), "          " & lcTextoSegundaLinea)
                lnUltimaLinea += 1
            End If
        End If

        'Telefono del cliente
        If Not String.IsNullOrEmpty(loDocumento.pcTelefonoCliente) Then
            lcTextoPrimeraLinea = "TELÉFONO :" & Left(loDocumento.pcTelefonoCliente, lnLargoLinea - 10)
            loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), lcTextoPrimeraLinea)
            lnUltimaLinea += 1
        End If

        'Agrega las lineas de texto iniciales
        For Each lcLinea In laLineas
            ' laLineas came from splitting on both CR and LF with empty entries removed, so a CRLF
            ' gives no blank line. Each line is cut into 45-character pieces; a 100-character line
            ' yields 45, 45 and 10. Once slot 12 is used, the While exits at once on every
            ' remaining line, so extra text is dropped.
            Dim lnLargoTexto As Integer = lcLinea.Length
            While lnLargoTexto > 0
                If lnUltimaLinea > 12 Then Exit While
                loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), Mid(lcLinea, 1, lnLargoLinea - 10))
                lnUltimaLinea += 1
                ' Mid from position 46 drops the piece just added. On a string of 45 characters or
                ' fewer it returns an empty string, which ends the While.
                lcLinea = Mid(lcLinea, lnLargoLinea - 10 + 1)
                lnLargoTexto = lcLinea.Length
            End While
        Next

        'Abre el documento
        mAbrirFacturaFiscal(loAtributos)
        ' If a header line was refused, nothing more is sent, and mAbrirFacturaFiscal has already
        ' cleared the invoice flag.
        If Not plComandoValido Then Return False

        ' Every key is created once before the loop so that the loop can assign through the
        ' indexer. lcCodigoImpuesto stays 'x', so each row's tax character is looked up from its
        ' pnPorImpuesto.
        loAtributos.Clear()
        loAtributos.Add("lnCantidad", CDec(0))
        loAtributos.Add("lnPrecio", CDec(0))
        loAtributos.Add("lcDescripcion", "")
        loAtributos.Add("lcCodigoImpuesto", "x")
        loAtributos.Add("lnPorcentajeImpuesto", CDec(0))
        loAtributos.Add("llComentariosAntesArticulo", False)
        loAtributos.Add("lcComentario1", "")

        'Imprimir los renglones
        'Into Bixolon: se asume que los renglones vienen enteros
        For lnRenglon As Integer = 0 To loDocumento.paRenglones.Count - 1
            loRenglon = loDocumento.paRenglones.Item(lnRenglon)
            loAtributos("lnCantidad") = loRenglon.pnCantidad
            loAtributos("lnPrecio") = loRenglon.pnPrecio
            loAtributos("lcDescripcion") = loRenglon.pcNombreCorto
            loAtributos("lcCodigoImpuesto") = "x"
            loAtributos("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            loAtributos("llComentariosAntesArticulo") = False
            ' An empty row comment removes lcComentario1 so that mRegistrarArticuloFF sends no
            ' bare '@' line. The indexer assignment adds the key back for the next row that has a
            ' comment.
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                loAtributos("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                loAtributos.Remove("lcComentario1")
            End If
            ' Rows are sent as they come. mRegistrarArticuloFF throws on negative or oversized
            ' values, and that exception leaves this method with the invoice flag still set.
            mRegistrarArticuloFF(loAtributos)

            If Not plComandoValido Then Return False
        Next

        'Descuentos y recargos globales
        If loDocumento.poDescuento.pnMonto > 0 Then
            loAtributos.Clear()
            loAtributos.Add("llEsPorcentaje", True)
            loAtributos.Add("lnValorDescuento", loDocumento.poDescuento.pnPorcentaje)
            loAtributos.Add("llAplicarGlobal", True)
            mAplicarDescuentoFF(loAtributos)
            If Not plComandoValido Then Return False

            If loDocumento.poRecargo.pnMonto > 0 Then
                loAtributos.Clear()
                loAtributos.Add("llEsPorcentaje", False)
                loAtributos.Add("lnValorRecargo", loDocumento.poRecargo.pnMonto)
                loAtributos.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loAtributos)
                If Not plComandoValido Then Return False
            End If
        ElseIf loDocumento.poRecargo.pnMonto > 0 Then
            loAtributos.Clear()
            loAtributos.Add("llEsPorcentaje", True)
            loAtributos.Add("lnValorRecargo", loDocumento.poRecargo.pnPorcentaje)
            loAtributos.Add("llAplicarGlobal", True)
            mAplicarRecargoFF(loAtributos)
            If Not plComandoValido Then Return False
        End If

        'Escribir el subtotal
        loAtributos.Clear()
        ' The destination line is printed after the subtotal because llComentarioAntes is False,
        ' and mImprimirSubTotalFF cuts it to 40 characters.
        loAtributos.Add("llComentarioAntes", False)
        loAtributos.Add("lcComentario", "- DESTINO: " + loDocumento.pcDocumento + " -")
        mImprimirSubTotalFF(loAtributos)
        If Not plComandoValido Then Return False

        'Imprimir el codigo de barra
        If loDocumento.mParametro("plIncluirBarrasPieFacturas", "Boolean") Then
            ' Only content of exactly twelve digits is printed; any other content skips the
            ' barcode without raising an error.
            If Regex.IsMatch(loDocumento.poBarras.pcContenido, "^\d{12}$") Then
                loAtributos.Clear()
                loAtributos.Add("lcTipo", loDocumento.poBarras.pcTipo)
                loAtributos.Add("lcCodigo", loDocumento.poBarras.pcContenido)
                mImprimirBarrasPieFF(loAtributos)
                If Not plComandoValido Then Return False
            End If
        End If

        'Imprimir los pagos parciales
        For Each loFormaPago As goDocumentoFiscal.strFormaPago In loDocumento.paFormasPago
            ' Partial payments go first, one for each positive amount whose form is not marked
            ' plTotalizar. The total payment below is what closes the invoice.
            If Not loFormaPago.plTotalizar AndAlso loFormaPago.pnMonto > 0 Then
                loAtributos.Clear()
                loAtributos.Add("lnFormaPago", loFormaPago.pcForma)
                loAtributos.Add("lnMontoPago", loFormaPago.pnMonto)
                mAplicarPagoParcialFF(loAtributos)
                If Not plComandoValido Then Return False
            End If
        Next

        ' The first form marked plTotalizar closes the invoice with its method code. If no form is
        ' marked, an empty code makes mAplicarPagoTotalFF use method 1.
        Dim llPagoTotal As Boolean = False
        For Each loFormaPago As goDocumentoFiscal.strFormaPago In loDocumento.paFormasPago
            If loFormaPago.plTotalizar Then
                llPagoTotal = True
                loAtributos.Clear()
                loAtributos.Add("lnFormaPago", loFormaPago.pcForma)
                mAplicarPagoTotalFF(loAtributos)
                If Not plComandoValido Then Return False
                Exit For
            End If
        Next
        If Not llPagoTotal Then
            loAtributos.Clear()
            loAtributos.Add("lnFormaPago", "")
            mAplicarPagoTotalFF(loAtributos)
            If Not plComandoValido Then Return False
        End If

        '--------------------------------------------------------------------------------
        'Abrir archivo de respuesta
        '--------------------------------------------------------------------------------
        Dim lcArchivoTemporal As String = Guid.NewGuid.ToString("N") + ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

        loAtributos.Clear()
        loAtributos.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loAtributos.Add("lcArchivoTemporal", lcArchivoTemporal)

        '--------------------------------------------------------------------------------
        'Obtener numero de ultima factura
        '--------------------------------------------------------------------------------
        loDocumento.mGuardarImpresoraFiscal(mObtenerSerialImpresora(loAtributos))
        ' Each getter sends its own GetS1PrinterData query after the total payment, so the numbers
        ' reflect the printer's counters once the invoice is closed.
        loDocumento.mGuardarNumeroFiscal(mObtenerUltimaFactura(loAtributos))
        ' The saved Z number is the closure counter plus one, as four digits: a counter text of
        ' '0041' becomes 41, then 42, and is saved as '0042'.
        loDocumento.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loAtributos)) + 1).ToString("0000"))
        ' The custom format has no fraction specifier, so '.000' is copied literally and the saved
        ' text always ends in zero milliseconds.
        loDocumento.mGuardarFechaFiscal(mObtenerFechaImpresora(loAtributos).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    ''' <summary>
    ''' Marks the invoice open, then sends each header slot from lcLinea01 up to the highest one
    ''' present. Each goes as 'i', a two-digit index starting at 00, and the filtered text, and any
    ''' missing slot below the highest is sent as an empty line. A refused line clears the flag and
    ''' stops. With no slots present nothing is sent, and plComandoValido keeps its earlier value.
    ''' </summary>
    Public Sub mAbrirFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal

        Dim lcTextoLinea As String = ""
        Dim lcPrefijoComando As String = ""
        Dim lnUltimaLinea As Integer = -1
        Dim laLineas As New ArrayList
        Dim i As Integer
        Dim lcIndice As String

        llFacturaFiscalAbierta = True

        ' laLineas always receives twelve entries, and index 0 holds lcLinea01.
        For i = 1 To 12
            lcIndice = "lcLinea" & Format(i, "00")
            If loParametros.ContainsKey(lcIndice) Then
                laLineas.Add(loParametros.Item(lcIndice))
                lnUltimaLinea = i
            Else
                laLineas.Add("")
            End If
        Next

        mLog("*******************")
        mLog("mAbrirFacturaFiscal")
        mLog("*******************")

        ' The loop runs up to lnUltimaLinea but exits when it reaches it, so indexes 0 to
        ' lnUltimaLinea - 1 are sent. With slots 01 to 03 present, that sends 'i00', 'i01' and
        ' 'i02'.
        For i = 0 To lnUltimaLinea
            If i = lnUltimaLinea Then Exit Sub
            lcPrefijoComando = Format(i, "00")
            ' Each line passes through mValidarCaracteresAdmitidos, so characters outside the
            ' printer's set arrive as '?' or as folded letters.
            lcTextoLinea = mValidarCaracteresAdmitidos(laLineas(i))
            mLog("i" & lcPrefijoComando & lcTextoLinea)
            llComandoValido = loImpresora.SendCmd("i" & lcPrefijoComando & lcTextoLinea)
            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sends one invoice item as a tax character, price digits, quantity digits and a 38-character
    ''' description, with up to five '@' comment lines before or after it. Price 12.50, quantity 2
    ''' and tax slot 1 give '!' + '0000001250' + '00002000' + the padded description. lnPrecio,
    ''' lnCantidad, lcCodigoImpuesto and lcDescripcion are required, and lnPorcentajeImpuesto is
    ''' also required for code 'x'.
    ''' </summary>
    Public Sub mRegistrarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF

        'Obtener el precio
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        'Obtener la cantidad
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        ' The code is trimmed and lower-cased, so 'X' and ' x ' both select the lookup by rate.
        Dim lcCodigoImpuesto = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcTextoArticulo As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        'Validaciones de precio y cantidad
        If lnPrecio > ln_PU_Maximo Then
            ' Bad values throw before any command is sent, so a refused item leaves nothing
            ' half-printed.
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        ElseIf lnPrecio < 0 Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If lnCantidad > ln_CantidadMaxima Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        ElseIf lnCantidad < 0 Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        End If

        ' The line total uses the unrounded inputs and the same limit as the unit price. With the
        ' default limit, quantity 2 at 60,000,000.00 is rejected even though each value passes on
        ' its own.
        If (lnCantidad * lnPrecio) > ln_PU_Maximo Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))
        End If

        'Ajustar para posteriormente validad formatos
        lnPrecio = Decimal.Round(lnPrecio, 2)
        ' Rounding comes after validation. Decimal.Round rounds halves to even, so a price of
        ' 2.125 becomes 2.12 and 2.135 becomes 2.14; quantities keep three decimals.
        lnCantidad = Decimal.Round(lnCantidad, 3)
        '--------------------------------------------------------------------------------
        'TRATAMIENTO DE COMENTARIOS
        '--------------------------------------------------------------------------------
        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String
        Dim laComentarios As New ArrayList
        Dim llEscribirComentariosAntes As Boolean = False
        ' Comments go after the item unless llComentariosAntesArticulo is True.
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llEscribirComentariosAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        'Obtener los comentarios
        Dim lcComentario As String
        ' Only lcComentario1 to lcComentario5 are read, each cut to 40 characters. An empty
        ' comment that is present in the dictionary still sends a bare '@'.
        For lnComentario = 1 To 5
            lcComentario = "lcComentario" & lnComentario.ToString
            If loParametros.ContainsKey(lcComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcComentario), 40))
            End If
        Next

        'Cortar el precio para que tenga 8 digitos
        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        'Coratar la cantidad para que tenga 5 digitos
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        'Ajustar el texto del articulo para el impresora
        lcTextoArticulo = Left(lcTextoArticulo & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        ' The first character of the command carries the tax slot: a space for code 'e' and '!',
        ' '"' or '#' for codes 1 to 3. Code 'x' takes the character from the invoice-item column
        ' of the rate table.
        Dim lcComando As String
        'Colocar el codigo de impuesto
        Select Case lcCodigoImpuesto
            Case "e"
                lcComando = " " & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "1"
                lcComando = "!" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "2"
                lcComando = """" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "3"
                lcComando = "#" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                Dim lcImpuesto As Char = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, True)
                ' A returned 'x' means the rate is not in the printer's table, so the item is
                ' refused before anything is sent.
                If lcImpuesto = "x"c Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                End If
                lcComando = lcImpuesto & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select
        '--------------------------------------------------------------------------------
        'Escribir lso comentarios e imprimir el articulo
        '--------------------------------------------------------------------------------
        If llEscribirComentariosAntes = True Then
            ' A refused comment stops the method before the item itself is sent.
            For Each lcComentario In laComentarios
                mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        ' Trailing comments are sent only if the item was accepted. If any of them is refused,
        ' plComandoValido ends False even though the item has already printed.
        If llComandoValido AndAlso Not llEscribirComentariosAntes Then
            For Each lcComentario In laComentarios
                mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends a deletion line with the same layout as mRegistrarArticuloFF but with the deletion
    ''' characters: ChrW(160), '¡', '¢' and '£' in place of a space, '!', '"' and '#'. The values
    ''' are not rounded beforehand; Format rounds them to the layout's decimals while it builds the
    ''' digits.
    ''' </summary>
    Public Sub mEliminarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF

        'Obtener el precio
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        'Obtener la cantidad
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcTextoArticulo As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        'Validaciones de precio y cantidad
        If lnPrecio > ln_PU_Maximo Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        ElseIf lnPrecio < 0 Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If lnCantidad > ln_CantidadMaxima Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString())
        ElseIf lnCantidad < 0 Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        End If

        If (lnCantidad * lnPrecio) > ln_PU_Maximo Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))
        End If

        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String

        '--------------------------------------------------------------------------------
        'TRATAMIENTO DE COMENTARIOS
        '--------------------------------------------------------------------------------
        Dim laComentarios As New ArrayList
        Dim llEscribirComentariosAntes As Boolean = False
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llEscribirComentariosAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        'Obtener los comentarios
        Dim lcComentario As String
        For lnComentario = 1 To 5
            lcComentario = "lcComentario" & lnComentario.ToString
            If loParametros.ContainsKey(lcComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcComentario), 40))
            End If
        Next

        'Cortar el precio para que tenga 8 digitos
        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        'Coratar la cantidad para que tenga 5 digitos
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        'Ajustar el texto del articulo para el impresora
        lcTextoArticulo = Left(lcTextoArticulo & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcComando As String

        'Colocar el codigo de impuesto
        Select Case lcCodigoImpuesto
            Case "e"
                lcComando = ChrW(160) & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "1"
                lcComando = "¡" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "2"
                lcComando = "¢" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "3"
                lcComando = "£" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' The lookup uses the invoice-deletion column, which holds the same characters as
                ' the explicit cases above.
                Dim lcImpuesto As Char = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, False)
                If lcImpuesto = "x"c Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                End If
                lcComando = lcImpuesto & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select
        '--------------------------------------------------------------------------------
        'Escribir lso comentarios e imprimir el articulo
        '--------------------------------------------------------------------------------
        If llEscribirComentariosAntes = True Then
            For Each lcComentario In laComentarios
                mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If llComandoValido AndAlso Not llEscribirComentariosAntes Then
            For Each lcComentario In laComentarios
                mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

    End Sub

    Public Sub mAnularUltimoArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF
        mLog("k")
        ' 'k' takes no arguments, and loParametros is not read; mAnularUltimoArticuloNC sends the
        ' same command.
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    Public Sub mAnularFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        mLog("7")
        ' '7' also serves as the credit note void and as the first step of mResetearImpresora.
        ' Here only the invoice flag is cleared, and only if the printer accepts the command.
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then llFacturaFiscalAbierta = False
    End Sub

    ''' <summary>
    ''' Sends '3' with an optional comment that is split on CR into '@' lines of up to 40
    ''' characters. The comment goes before the subtotal by default, or after it when
    ''' llComentarioAntes is False. An empty dictionary sends only '3', which is how the discount
    ''' and surcharge methods call it.
    ''' </summary>
    Public Sub mImprimirSubTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF

        Dim llEscribirComentariosAntes As Boolean = True
        Dim lcComentario As String = ""
        If loParametros.ContainsKey("llComentarioAntes") Then
            llEscribirComentariosAntes = loParametros.Item("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        ' The comment is trimmed when it is read, so text made only of spaces counts as empty and
        ' sends no '@' line.
        If llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            Dim laLineas As String()
            laLineas = lcComentario.Split(Chr(13))
            For Each lcLinea As String In laLineas
                mLog("@" & Left(lcLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcLinea, 40))
                If Not llComandoValido Then Exit Sub
            Next
        End If

        mLog("3")
        ' The subtotal result overwrites llComentarioAntes' earlier comment results, and the
        ' after-subtotal comments are sent only if '3' was accepted.
        llComandoValido = loImpresora.SendCmd("3")

        If llComandoValido AndAlso Not llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            Dim laLineas As String()
            laLineas = lcComentario.Split(Chr(13))
            For Each lcLinea As String In laLineas
                mLog("@" & Left(lcLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcLinea, 40))
                If Not llComandoValido Then Exit Sub
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sends '2', a two-digit method and the amount digits without the dot. Method '3' and 150.50
    ''' give '203' + '0000015050' with the initial format. lnMontoPago is required.
    ''' </summary>
    Public Sub mAplicarPagoParcialFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF

        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")
        ' The amount is rounded half to even to two decimals before formatting, so 10.005 is sent
        ' as 10.00.
        lnMontoPago = Decimal.Round(lnMontoPago, 2)

        ' Revisar si hay valor por defecto para la forma de pago y si esta, la cambia
        Dim lcFormaPago As String
        Dim lnFormaPago As Integer = 1
        If loParametros.ContainsKey("lnFormaPago") Then
            ' As in mAplicarPagoTotalFF, only a string of digits is converted; an empty or
            ' non-numeric code keeps method 1. Numbers outside 1 to 16 fall back to method 1.
            Dim lcValor As String = loParametros.Item("lnFormaPago")
            ' A digit string too large for Integer, such as eleven nines, makes CInt throw an
            ' OverflowException.
            If reEntero.IsMatch(lcValor) Then lnFormaPago = CInt(lcValor)
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then lnFormaPago = 1
        End If
        lcFormaPago = Format(lnFormaPago, "00")

        Dim lcTextoMonto As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")
        mLog("2" & lcFormaPago & lcTextoMonto)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcTextoMonto)
    End Sub

    ''' <summary>
    ''' Sends '1' and the two-digit method: '103' for code '3', or '101' when the code is empty,
    ''' missing, non-numeric or outside 1 to 16. Only an accepted command clears
    ''' llFacturaFiscalAbierta.
    ''' </summary>
    Public Sub mAplicarPagoTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF

        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcValor As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcValor) Then
                lnFormaPago = CInt(lcValor)
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then lnFormaPago = 1
        End If

        Dim lcTextoPago As String = Format(lnFormaPago, "00")
        mLog("1" & lcTextoPago)
        llComandoValido = loImpresora.SendCmd("1" & lcTextoPago)
        If Not llComandoValido Then Exit Sub

        llFacturaFiscalAbierta = False

    End Sub

    Public Sub mCerrarFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal

    End Sub

    ''' <summary>
    ''' Validates, rounds and sends a discount: 'p-' and four digits for a percentage, or 'q-' and
    ''' nine digits for an amount. 10 % gives 'p-1000', and 250.75 gives 'q-000025075'. With
    ''' llAplicarGlobal a bare subtotal is printed first, and an optional comment of up to 40
    ''' characters goes before the discount by default or after it. llEsPorcentaje and
    ''' lnValorDescuento must be present.
    ''' </summary>
    Public Sub mAplicarDescuentoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF

        Dim llEscribirComentariosAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros("lnValorDescuento")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llEscribirComentariosAntes = loParametros.Item("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        ' Percentages must be within 0 to 99.99 and amounts within 0 to ln_PU_Maximo. Both checks
        ' run before rounding, so 99.994 is refused even though it would round to 99.99.
        If llEsPorcentaje Then
            'Validar porcentaje de descuento
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            'validar el monto de descuento
            If lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        End If
        'Redondear a dos decimales
        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)

        ' The subtotal stores its result in llComandoValido, which the next line checks. Without
        ' llAplicarGlobal, that check reads whatever the previous command left.
        If llAplicarGlobal Then
            Dim loAtributos As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loAtributos)
        End If

        If Not llComandoValido Then Exit Sub

        If llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
        If Not llComandoValido Then Exit Sub

        If llEsPorcentaje Then
            ' Format pads a percentage to two whole digits: 5 becomes '05.00', and then '0500'
            ' after the dot is removed.
            lcTextoValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            mLog("p-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorDescuento, "0000000.00").Replace(".", "")
            mLog("q-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcTextoValor)
        End If
        If Not llComandoValido Then Exit Sub

        If Not llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Works like mAplicarDescuentoFF with '+' in place of '-' and lnValorRecargo in place of
    ''' lnValorDescuento: a 5 % surcharge sends 'p+0500', and an amount of 40 sends 'q+000004000'.
    ''' </summary>
    Public Sub mAplicarRecargoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF

        Dim llEscribirComentariosAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llEscribirComentariosAntes = loParametros.Item("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            'Validar porcentaje de recargo
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
            End If
        Else
            'validar el monto de recargo
            If lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
            End If
        End If
        'Redondear a dos decimales
        lnValorRecargo = Decimal.Round(lnValorRecargo, 2)

        If llAplicarGlobal Then
            Dim loAtributos As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loAtributos)
        End If

        If Not llComandoValido Then Exit Sub

        If llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
        If Not llComandoValido Then Exit Sub

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorRecargo, "00.00").Replace(".", "")
            mLog("p+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p+" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorRecargo, "0000000.00").Replace(".", "")
            mLog("q+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q+" & lcTextoValor)
        End If
        If Not llComandoValido Then Exit Sub

        If Not llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

    End Sub

    Public Sub mImprimirBarrasPieFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        ' Both lcTipo and lcCodigo must be present, because each is read by key.
        Dim lcTipo As String = CStr(loParametros("lcTipo")).Trim.ToUpper
        Dim lcCodigo As String = CStr(loParametros("lcCodigo")).Trim

        mLog("y" & lcCodigo)
        ' Sends 'y' followed by the trimmed code. The twelve-digit check lives in
        ' mImprimirFacturaFiscal and is not repeated here.
        llComandoValido = loImpresora.SendCmd("y" & lcCodigo)

    End Sub
#End Region

#Region "Nota de Debito"
    ''' <summary>
    ''' Always returns False with an explanatory message, in line with plPermiteNotaDeDebito.
    ''' </summary>
    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal
        lcMensaje = "La impresora BIXOLON SRP812 no permite imprimir Notas de Débito."
        Return False
    End Function

    'No aplica para esta impresora (plPermiteNotaDeDebito es False)
    Public Sub mAbrirNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeDebito
    End Sub
    Public Sub mRegistrarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloND
    End Sub
    Public Sub mAnularUltimoArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloND
    End Sub
    Public Sub mEliminarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloND
    End Sub
    Public Sub mAnularNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeDebito
    End Sub
    Public Sub mImprimirSubTotalND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalND
    End Sub
    Public Sub mAplicarPagoParcialND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialND
    End Sub
    Public Sub mAplicarPagoTotalND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalND
    End Sub
    Public Sub mCerrarNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeDebito
    End Sub
    Public Sub mAplicarDescuentoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoND
    End Sub
    Public Sub mAplicarRecargoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoND
    End Sub
    Public Function mObtenerUltimaNotaDebito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaDebito
        Return ""
    End Function
#End Region

#Region "Nota de Credito"
    ''' <summary>
    ''' Prints a credit note in the same order of steps as an invoice, but with the credit note
    ''' commands. It saves fiscal data back the same way, reading the last credit note number
    ''' instead of the last invoice number. The header text adds the 'detalle_subtotal' data and
    ''' leaves out the document comment. The customer name, RIF and origin invoice data go into
    ''' their own keys for mAbrirNotaDeCredito.
    ''' </summary>
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirDevolucionFiscal
        Dim laLineas As String()
        Dim lcLinea As String

        Dim loDocumento As goDocumentoFiscal.strDocumento = loDevolucion.loDocumentoInterno
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        Dim loAtributos As New Dictionary(Of String, Object)
        Dim lcTextoInicio As String = ""

        If loDocumento.mParametro("plIncluirVendedorAlImprimir", "Boolean") Then
            lcTextoInicio = "VENDEDOR :" & loDocumento.pcCodigoVendedor & "(" & loDocumento.pcNombreVendedor & ")" & vbCrLf
        End If

        If loDocumento.mParametro("plIncluirCajeroAlImprimir", "Boolean") Then
            lcTextoInicio = lcTextoInicio & "CAJERO   :" & loDocumento.pcCodigoCajero & "(" & loDocumento.pcNombreCajero & ")" & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDocumento.mDato("detalle_subtotal", "String")) Then
            lcTextoInicio = lcTextoInicio & loDocumento.mDato("detalle_subtotal", "String") & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDocumento.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcTextoInicio = lcTextoInicio & loDocumento.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        End If

        loAtributos.Clear()
        ' Slots start at 01 with the address, because the name and RIF are sent by their own
        ' commands rather than as header lines.
        Dim lnUltimaLinea As Integer = 1
        Dim lnLargoLinea As Integer = 55
        Dim lcTextoPrimeraLinea As String
        Dim lcTextoSegundaLinea As String

        'Informacion del cliente y datos de FF
        loAtributos.Add("lcNombreCliente", Left(loDocumento.pcNombreCliente, 40))
        ' The name and RIF are cut to 40 characters, the origin invoice number to 15, the origin
        ' printer to 36 and the origin date to 8. mAbrirNotaDeCredito requires all five keys.
        loAtributos.Add("lcRifCliente", Left(loDocumento.pcRifCliente, 40))
        loAtributos.Add("lcFacturaOrigen", Left(loDocumento.paDatos("factura_fiscal_origen"), 15))
        loAtributos.Add("lcImpresoraOrigen", Left(loDocumento.paDatos("impresora_origen"), 36))
        loAtributos.Add("lcFechaOrigen", Left(loDocumento.paDatos("fecha_fiscal_origen"), 8))

        'Direccion cliente 2lineas
        If Not String.IsNullOrEmpty(loDocumento.pcDireccionCliente) Then
            lcTextoPrimeraLinea = "DIRECCIÓN:" & Left(loDocumento.pcDireccionCliente, lnLargoLinea - 10)
            lcTextoSegundaLinea = Mid(loDocumento.pcDireccionCliente, lnLargoLinea - 10 + 1, lnLargoLinea - 10)
            loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), lcTextoPrimeraLinea)
            lnUltimaLinea += 1
            If lcTextoSegundaLinea.Length > 0 Then
                loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), "          " & lcTextoSegundaLinea)
                lnUltimaLinea += 1
            End If
        End If

        'Telefono del cliente
        If Not String.IsNullOrEmpty(loDocumento.pcTelefonoCliente) Then
            lcTextoPrimeraLinea = "TELÉFONO :" & Left(loDocumento.pcTelefonoCliente, lnLargoLinea - 10)
            loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), lcTextoPrimeraLinea)
            lnUltimaLinea += 1
        End If

        'Agrega las lineas de texto iniciales
        laLineas = lcTextoInicio.Split({Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
        For Each lcLinea In laLineas
            Dim lnLargoTexto As Integer = lcLinea.Length
            While lnLargoTexto > 0
                ' Same twelve-slot cap and 45-character pieces as the invoice header.
                If lnUltimaLinea > 12 Then Exit While
                loAtributos.Add("lcLinea" & Format(lnUltimaLinea, "00"), Mid(lcLinea, 1, lnLargoLinea - 10))
                lnUltimaLinea += 1
                lcLinea = Mid(lcLinea, lnLargoLinea - 10 + 1)
                lnLargoTexto = lcLinea.Length
            End While
        Next

        ' If any of the opening commands was refused, the method stops here, and
        ' mAbrirNotaDeCredito has already cleared the credit note flag.
        mAbrirNotaDeCredito(loAtributos)
        If Not plComandoValido Then Return False

        ' Keys are prepared once so the loop can assign through the indexer, exactly as in the
        ' invoice, and each row resolves its tax character from its rate.
        loAtributos.Clear()
        loAtributos.Add("lnCantidad", CDec(0))
        loAtributos.Add("lnPrecio", CDec(0))
        loAtributos.Add("lcDescripcion", "")
        loAtributos.Add("lcCodigoImpuesto", "x")
        loAtributos.Add("lnPorcentajeImpuesto", CDec(0))
        loAtributos.Add("llComentariosAntesArticulo", False)
        loAtributos.Add("lcComentario1", "")

        'Imprimir los renglones
        'Into Bixolon: se asume que los renglones vienen enteros
        For lnRenglon As Integer = 0 To loDocumento.paRenglones.Count - 1
            loRenglon = loDocumento.paRenglones.Item(lnRenglon)
            loAtributos("lnCantidad") = loRenglon.pnCantidad
            loAtributos("lnPrecio") = loRenglon.pnPrecio
            loAtributos("lcDescripcion") = loRenglon.pcNombreCorto
            loAtributos("lcCodigoImpuesto") = "x"
            loAtributos("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            loAtributos("llComentariosAntesArticulo") = False
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                loAtributos("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                loAtributos.Remove("lcComentario1")
            End If
            ' Rows go through mRegistrarArticuloNC, which adds the 'd' prefix, so the same row
            ' data gives credit note lines instead of invoice lines.
            mRegistrarArticuloNC(loAtributos)
            If Not plComandoValido Then Return False
        Next

        'Descuentos y recargos globales
        If loDocumento.poDescuento.pnMonto > 0 Then
            loAtributos.Clear()
            loAtributos.Add("llEsPorcentaje", True)
            loAtributos.Add("lnValorDescuento", loDocumento.poDescuento.pnPorcentaje)
            loAtributos.Add("llAplicarGlobal", True)
            mAplicarDescuentoNC(loAtributos)
            If Not plComandoValido Then Return False

            If loDocumento.poRecargo.pnMonto > 0 Then
                loAtributos.Clear()
                loAtributos.Add("llEsPorcentaje", False)
                loAtributos.Add("lnValorRecargo", loDocumento.poRecargo.pnMonto)
                loAtributos.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loAtributos)
                If Not plComandoValido Then Return False
            End If
        ElseIf loDocumento.poRecargo.pnMonto > 0 Then
            loAtributos.Clear()
            loAtributos.Add("llEsPorcentaje", True)
            loAtributos.Add("lnValorRecargo", loDocumento.poRecargo.pnPorcentaje)
            loAtributos.Add("llAplicarGlobal", True)
            mAplicarRecargoNC(loAtributos)
            If Not plComandoValido Then Return False
        End If

        'Escribir el subtotal
        Dim lcPrimeraLinea As String = ""
        ' The subtotal comment is '#Documento: ' plus the generated document when there is one.
        ' Otherwise it is empty, and mImprimirSubTotalFF sends only '3'.
        If Not String.IsNullOrEmpty(loDocumento.mDato("documento_generado", "String")) Then
            lcPrimeraLinea = "#Documento: " & loDocumento.mDato("documento_generado", "String")
        End If
        loAtributos.Clear()
        loAtributos.Add("llComentarioAntes", False)
        loAtributos.Add("lcComentario", lcPrimeraLinea)
        mImprimirSubTotalNC(loAtributos)
        If Not plComandoValido Then Return False

        'Imprimir el pago
        If loDocumento.paFormasPago.Count > 0 Then
            loAtributos.Clear()
            loAtributos.Add("lnFormaPago", loDocumento.paFormasPago(0).pcForma)
            mAplicarPagoTotalNC(loAtributos)
            If Not plComandoValido Then Return False
        Else
            loAtributos.Clear()
            loAtributos.Add("lnFormaPago", "")
            mAplicarPagoTotalNC(loAtributos)
            If Not plComandoValido Then Return False
        End If

        '--------------------------------------------------------------------------------
        'Abrir archivo de respuesta
        '--------------------------------------------------------------------------------
        Dim lcArchivoTemporal As String = Guid.NewGuid.ToString("N") + ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

        loAtributos.Clear()
        loAtributos.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loAtributos.Add("lcArchivoTemporal", lcArchivoTemporal)

        '--------------------------------------------------------------------------------
        'Obtener numero de ultima nota de credito
        '--------------------------------------------------------------------------------
        loDocumento.mGuardarImpresoraFiscal(mObtenerSerialImpresora(loAtributos))
        ' The number comes from the printer's credit note counter, read after the 'f' command has
        ' closed the note.
        loDocumento.mGuardarNumeroFiscal(mObtenerUltimaNotaCredito(loAtributos))
        loDocumento.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loAtributos)) + 1).ToString("0000"))
        loDocumento.mGuardarFechaFiscal(mObtenerFechaImpresora(loAtributos).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    ''' <summary>
    ''' Marks the credit note open and sends, in this order: customer name 'iS*', RIF 'iR*', origin
    ''' invoice 'iF*', origin printer serial 'iI*' and origin date 'iD*'. It then sends the header
    ''' lines exactly as mAbrirFacturaFiscal does. Any refused command clears the flag and stops.
    ''' All five data keys must be present, because Dictionary.Item throws KeyNotFoundException for
    ''' a missing key.
    ''' </summary>
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito
        Dim lcTextoLinea As String = ""
        Dim lcPrefijoComando As String = ""
        Dim lnUltimaLinea As Integer = -1
        Dim laLineas As New ArrayList
        Dim i As Integer
        Dim lcIndice As String

        llNotaDeCreditoAbierta = True

        mLog("*******************")
        mLog("mAbrirNotaDeCredito")
        mLog("*******************")

        'Print in the Fiscal Receipt Customer Data: iS*[...]
        mLog("iS*" & loParametros.Item("lcNombreCliente"))
        llComandoValido = loImpresora.SendCmd("iS*" & loParametros.Item("lcNombreCliente"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        'Print in the Fiscal Receipt Customer Data:  iR*[...]
        mLog("iR*" & loParametros.Item("lcRifCliente"))
        llComandoValido = loImpresora.SendCmd("iR*" & loParametros.Item("lcRifCliente"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        'Print in the Notes the original invoice issued on the Fiscal printer
        'Fiscal Invoice Number: iF*[...]
        mLog("iF*" & loParametros.Item("lcFacturaOrigen"))
        llComandoValido = loImpresora.SendCmd("iF*" & loParametros.Item("lcFacturaOrigen"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        'Print in the Notes Fiscal printer Serial Number: iI*[...]
        mLog("iI*" & loParametros.Item("lcImpresoraOrigen"))
        llComandoValido = loImpresora.SendCmd("iI*" & loParametros.Item("lcImpresoraOrigen"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        'Print in the Notes issuance date of the original invoice: iD*[...]
        mLog("iD*" & loParametros.Item("lcFechaOrigen"))
        llComandoValido = loImpresora.SendCmd("iD*" & loParametros.Item("lcFechaOrigen"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        '--------------------------------------------------------------------------------
        'Registrando los datos adicionales
        '--------------------------------------------------------------------------------

        'Agrega las lineas de texto iniciales
        For i = 1 To 12
            ' Slots lcLinea01 to lcLinea12 are collected into twelve entries, with blanks for any
            ' gaps, just as in the invoice opening.
            lcIndice = "lcLinea" & Format(i, "00")
            If loParametros.ContainsKey(lcIndice) Then
                laLineas.Add(loParametros.Item(lcIndice))
                lnUltimaLinea = i
            Else
                laLineas.Add("")
            End If
        Next
        ' As in the invoice, indexes 0 to lnUltimaLinea - 1 are sent, with prefixes starting at
        ' 'i00'.
        For i = 0 To lnUltimaLinea
            If i = lnUltimaLinea Then Exit Sub
            lcPrefijoComando = Format(i, "00")
            lcTextoLinea = mValidarCaracteresAdmitidos(laLineas(i))
            mLog("i" & lcPrefijoComando & lcTextoLinea)
            llComandoValido = loImpresora.SendCmd("i" & lcPrefijoComando & lcTextoLinea)
            If Not llComandoValido Then
                llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the same checks, rounding, field layout and comment handling as
    ''' mRegistrarArticuloFF, but the command starts with 'd' and a slot digit. Price 12.50 and
    ''' quantity 2 at slot 1 give 'd1' + '0000001250' + '00002000' + the description.
    ''' </summary>
    Public Sub mRegistrarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC

        'Obtener el precio
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        'Obtener la cantidad
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcTextoArticulo As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        'Validaciones de precio y cantidad
        If lnPrecio > ln_PU_Maximo Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        ElseIf lnPrecio < 0 Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If lnCantidad > ln_CantidadMaxima Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        ElseIf lnCantidad < 0 Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        End If

        If (lnCantidad * lnPrecio) > ln_PU_Maximo Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))
        End If

        'Ajustar para posteriormente validad formatos
        lnPrecio = Decimal.Round(lnPrecio, 2)
        lnCantidad = Decimal.Round(lnCantidad, 3)
        '--------------------------------------------------------------------------------
        'TRATAMIENTO DE COMENTARIOS
        '--------------------------------------------------------------------------------
        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String
        Dim laComentarios As New ArrayList
        Dim llEscribirComentariosAntes As Boolean = False
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llEscribirComentariosAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        'Obtener los comentarios
        Dim lcComentario As String
        For lnComentario = 1 To 5
            lcComentario = "lcComentario" & lnComentario.ToString
            If loParametros.ContainsKey(lcComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcComentario), 40))
            End If
        Next

        'Cortar el precio para que tenga 8 digitos
        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        'Coratar la cantidad para que tenga 5 digitos
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        'Ajustar el texto del articulo para el impresora
        lcTextoArticulo = Left(lcTextoArticulo & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcComando As String
        'Colocar el codigo de impuesto
        Select Case lcCodigoImpuesto
            Case "e"
                lcComando = "d0" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "1"
                lcComando = "d1" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "2"
                lcComando = "d2" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "3"
                lcComando = "d3" & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' The credit-note-item column holds '0' to '3', so 'd' plus that digit matches the
                ' explicit cases above.
                Dim lcImpuesto As Char = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)
                If lcImpuesto = "x"c Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                End If
                lcComando = "d" & lcImpuesto & lcTextoPrecio & lcTextoCantidad & lcTextoArticulo
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select
        '--------------------------------------------------------------------------------
        'Escribir lso comentarios e imprimir el articulo
        '--------------------------------------------------------------------------------
        If llEscribirComentariosAntes = True Then
            For Each lcComentario In laComentarios
                mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If llComandoValido AndAlso Not llEscribirComentariosAntes Then
            For Each lcComentario In laComentarios
                mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    Public Sub mEliminarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    Public Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC
        mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' Same '7' command as mAnularFacturaFiscal, but it clears only the credit note flag.
    ''' </summary>
    Public Sub mAnularNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        End If
    End Sub

    ''' <summary>
    ''' Same subtotal "3" and optional comment as mImprimirSubTotalFF.
    ''' </summary>
    Public Sub mImprimirSubTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalNC
        mImprimirSubTotalFF(loParametros)
    End Sub

    ''' <summary>
    ''' Like mAplicarPagoParcialFF, but the amount is formatted with lc_Formato_PU. Both layouts
    ''' turn 150.50 into '0000015050' until mCofigurarFormatoPrecio runs, after which they can
    ''' differ in width.
    ''' </summary>
    Public Sub mAplicarPagoParcialNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC

        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")
        lnMontoPago = Decimal.Round(lnMontoPago, 2)

        ' Revisar si hay valor por defecto para la forma de pago y si esta, la cambia
        Dim lcFormaPago As String
        Dim lnFormaPago As Integer = 1
        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcValor As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcValor) Then lnFormaPago = CInt(lcValor)
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then lnFormaPago = 1
        End If
        lcFormaPago = Format(lnFormaPago, "00")

        Dim lcTextoMonto As String = Format(lnMontoPago, lc_Formato_PU).Replace(".", "")
        mLog("2" & lcFormaPago & lcTextoMonto)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcTextoMonto)
    End Sub

    ''' <summary>
    ''' A credit note closes with 'f' and the method code instead of '1', for example 'f01' for the
    ''' default. Acceptance clears llNotaDeCreditoAbierta.
    ''' </summary>
    Public Sub mAplicarPagoTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC
        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcValor As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcValor) Then
                lnFormaPago = CInt(lcValor)
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then lnFormaPago = 1
        End If

        Dim lcTextoPago As String = Format(lnFormaPago, "00")
        mLog("f" & lcTextoPago)
        llComandoValido = loImpresora.SendCmd("f" & lcTextoPago)
        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        End If
    End Sub

    Public Sub mCerrarNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito
        'En principio no se usa nada aquí.
    End Sub

    ''' <summary>
    ''' Same rules as mAplicarDescuentoFF, except that the subtotal comes from mImprimirSubTotalNC
    ''' and an amount uses lc_Formato_PU. That gives ten digits by default: 250.75 sends
    ''' 'q-0000025075'.
    ''' </summary>
    Public Sub mAplicarDescuentoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC

        Dim llEscribirComentariosAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llEscribirComentariosAntes = loParametros.Item("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            'Validar porcentaje de descuento
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            'validar el monto de descuento
            If lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        End If
        'Redondear a dos decimales
        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)

        If llAplicarGlobal Then
            Dim loAtributos As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loAtributos)
        End If

        If Not llComandoValido Then Exit Sub

        If llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
        If Not llComandoValido Then Exit Sub

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            mLog("p-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcTextoValor)
        Else : lcTextoValor = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            mLog("q-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcTextoValor)
        End If
        If Not llComandoValido Then Exit Sub

        If Not llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If


    End Sub

    ''' <summary>
    ''' Same as mAplicarRecargoFF, but with the NC subtotal and lc_Formato_PU amounts: 40 sends
    ''' 'q+0000004000', and 5 % still sends 'p+0500'.
    ''' </summary>
    Public Sub mAplicarRecargoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC
        Dim llEscribirComentariosAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llEscribirComentariosAntes = loParametros.Item("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            'Validar porcentaje de recargo
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
            End If
        Else
            'validar el monto de recargo
            If lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
            End If
        End If
        'Redondear a dos decimales
        lnValorRecargo = Decimal.Round(lnValorRecargo, 2)

        If llAplicarGlobal Then
            Dim loAtributos As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loAtributos)
        End If

        If Not llComandoValido Then Exit Sub

        If llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
        If Not llComandoValido Then Exit Sub

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorRecargo, "00.00").Replace(".", "")
            mLog("p+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p+" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorRecargo, lc_Formato_PU).Replace(".", "")
            mLog("q+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q+" & lcTextoValor)
        End If
        If Not llComandoValido Then Exit Sub

        If Not llEscribirComentariosAntes AndAlso lcComentario.Length > 0 Then
            mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub
#End Region

#Region "Documentos No Fiscales"
    Public Sub mAbrirDocumentoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        mLog("*******************")
        mLog("mAbrirDocumentoNoFiscal")
        mLog("*******************")
        ' The first text line also serves as the opening, and the open flag is set only if that
        ' line printed.
        mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
        If llComandoValido Then llDocumentoNoFiscalAbierto = True
    End Sub

    ''' <summary>
    ''' Sends '80', a style character and the filtered text: 'n' gives '80*', and no lcFormato gives
    ''' '800'. Format codes are matched after trimming and are case-sensitive, so 'N' falls to '0'.
    ''' </summary>
    Public Sub mImprimirTextoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal

        ' When the connection check fails, nothing is sent, and plConexionAbierta has already set
        ' plComandoValido to False, so callers see the failure.
        If Not plConexionAbierta Then
            Exit Sub
        End If

        Dim lcPrefijoComando As String = "0"
        Dim lcAlineacion As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            Dim lcFormato As String = Trim(loParametros.Item("lcFormato"))
            If String.IsNullOrEmpty(lcFormato) Then lcFormato = ""

            Select Case lcFormato
                Case "n" 'Normal
                    lcAlineacion = "*"
                Case "c" 'Condensado
                    lcAlineacion = "!"
                Case "nc" 'Condensado
                    lcAlineacion = "¡"
                Case "e" 'en relieve
                    lcAlineacion = ">"
                Case "d" 'doble
                    lcAlineacion = "$"
                Case Else
                    lcAlineacion = "0"
            End Select
        End If
        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal)
        mLog("8" & lcPrefijoComando & lcAlineacion & lcTextoNoFiscal)
        llComandoValido = loImpresora.SendCmd("8" & lcPrefijoComando & lcAlineacion & lcTextoNoFiscal)
    End Sub

    'lcFormato-> Normal,Condensado, Fuerte, Relieve,Doble
    Public Sub mCerrarDocumentoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal

        ' Closing sends '81' with the same style codes and clears llDocumentoNoFiscalAbierto only
        ' when the printer accepts it. If the connection is lost, the method exits with the flag
        ' still set.
        If Not plConexionAbierta Then
            Exit Sub
        End If

        Dim lcPrefijoComando As String = "1"
        Dim lcAlineacion As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            Dim lcFormato As String = Trim(loParametros.Item("lcFormato"))
            If String.IsNullOrEmpty(lcFormato) Then lcFormato = ""

            Select Case lcFormato
                Case "n" 'Normal
                    lcAlineacion = "*"
                Case "c" 'Condensado
                    lcAlineacion = "!"
                Case "nc" 'Condensado
                    lcAlineacion = "¡"
                Case "e" 'en relieve
                    lcAlineacion = ">"
                Case "d" 'doble
                    lcAlineacion = "$"
                Case Else
                    lcAlineacion = "0"
            End Select
        End If

        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal)
        mLog("8" & lcPrefijoComando & lcAlineacion & lcTextoNoFiscal)
        llComandoValido = loImpresora.SendCmd("8" & lcPrefijoComando & lcAlineacion & lcTextoNoFiscal)
        If llComandoValido Then llDocumentoNoFiscalAbierto = False
    End Sub
#End Region

#Region "Reportes Diarios"
    ''' <summary>
    ''' A detailed closing sends "I0X" and a summary one sends "I1X". With
    ''' llBorrarLuegoDeImprimir, "X1X" follows. Both keys must be present. plComandoValido is
    ''' False when either command is rejected.
    ''' </summary>
    Public Sub mImprimirCierreX(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
        Dim llCierreDetallado As Boolean = loParametros.Item("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros.Item("llBorrarLuegoDeImprimir")
        Dim lcNivelDetalle As String

        If llCierreDetallado Then
            lcNivelDetalle = "0"
        Else
            lcNivelDetalle = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcNivelDetalle & "X")

        If llBorrarLuegoDeImprimir Then
            ' SendCmd runs before AndAlso tests the earlier result, so the second command is sent
            ' even after a failure, while a first failure still leaves the flag False.
            llComandoValido = loImpresora.SendCmd("X1X") AndAlso llComandoValido
        End If
    End Sub

    ''' <summary>
    ''' Same as mImprimirCierreX but with 'Z': 'I0Z' for a detailed report and 'I1Z' for a summary,
    ''' followed by 'X1Z' when llBorrarLuegoDeImprimir is set. Both keys must be present.
    ''' </summary>
    Public Sub mImprimirCierreZ(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ

        Dim llCierreDetallado As Boolean = loParametros.Item("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros.Item("llBorrarLuegoDeImprimir")
        Dim lcNivelDetalle As String

        If llCierreDetallado Then
            lcNivelDetalle = "0"
        Else
            lcNivelDetalle = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcNivelDetalle & "Z")

        If llBorrarLuegoDeImprimir Then
            ' As in the X closing, 'X1Z' is sent even when the report command was refused, and
            ' either failure leaves the flag False.
            llComandoValido = loImpresora.SendCmd("X1Z") AndAlso llComandoValido
        End If

    End Sub

    'lcFechaInicio->Fecha de inicio del reporte
    'lcAño,lcMes,lcDia --> Fecha
    'lcFechaFin->Fecha de fin del reporte
    Public Function mObtenerReporteFacturasFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteFacturasFecha
        Return ""
    End Function

    Public Function mObtenerReporteNotasCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteNotasCreditoFecha
        Return ""
    End Function

    Public Function mObtenerReporteDNFFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteDNFFecha
        Return ""
    End Function

    Public Function mObtenerReporteCierresZFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteCierresZFecha
        Return ""
    End Function

    Public Sub mImprimirReporteFechaCierreX() Implements giFiscalGenerica.mImprimirReporteFechaCierreX

    End Sub

    Public Sub mImprimirReporteFechaCierreZ() Implements giFiscalGenerica.mImprimirReporteFechaCierreZ

    End Sub

    Public Sub mImprimirReporteNumeroCierreX() Implements giFiscalGenerica.mImprimirReporteNumeroCierreX

    End Sub

    Public Sub mImprimirReporteNumeroCierreZ() Implements giFiscalGenerica.mImprimirReporteNumeroCierreZ

    End Sub

#End Region

#Region "Reimpresiones"
    ''' <summary>
    ''' Each date is written as a literal '0' followed by a two-digit year, month and day, seven
    ''' characters in all, and both are sent after 'Rf'. Time of day is ignored. Both keys must hold
    ''' Date values.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
        Dim ldDesdeFecha As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros.Item("ldHastaFecha")
        Dim lcDesdeFecha As String = ldDesdeFecha.ToString("0yyMMdd")
        Dim lcHastaFecha As String = ldHastaFecha.ToString("0yyMMdd")

        llComandoValido = loImpresora.SendCmd("Rf" & lcDesdeFecha & lcHastaFecha)
    End Sub

    ''' <summary>
    ''' Accepts exactly seven digits, or eight digits with a leading zero, which is dropped:
    ''' '00123456' becomes '0123456'. '123' or '12345678' throws before anything is sent. The
    ''' command is 'RF' followed by both numbers.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero
        Dim lcDesdeFactura As String = CStr(loParametros.Item("lcDesdeFactura")).Trim
        Dim lcHastaFactura As String = CStr(loParametros.Item("lcHastaFactura")).Trim

        'Longitud admituda por la impresora: 7
        If Regex.IsMatch(lcDesdeFactura, "^0[0-9]{7}$") Then
            lcDesdeFactura = Right(lcDesdeFactura, 7)
        End If
        If Regex.IsMatch(lcHastaFactura, "^0[0-9]{7}$") Then
            lcHastaFactura = Right(lcHastaFactura, 7)
        End If

        If Not Regex.IsMatch(lcDesdeFactura, "^[0-9]{7}$") Then
            Throw New Exception("El parámetro 'Factura de Inicio' debe tener exactamente 7 dígitos: '" & lcDesdeFactura & "'.")
        End If
        If Not Regex.IsMatch(lcHastaFactura, "^[0-9]{7}$") Then
            Throw New Exception("El parámetro 'Factura de Fin' debe tener exactamente 7 dígitos: '" & lcHastaFactura & "'.")
        End If

        llComandoValido = loImpresora.SendCmd("RF" & lcDesdeFactura & lcHastaFactura)
    End Sub

    ''' <summary>
    ''' Same date layout as the invoice version, sent after 'Rc'.
    ''' </summary>
    Public Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
        Dim ldDesdeFecha As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros.Item("ldHastaFecha")
        Dim lcDesdeFecha As String = ldDesdeFecha.ToString("0yyMMdd")
        Dim lcHastaFecha As String = ldHastaFecha.ToString("0yyMMdd")

        llComandoValido = loImpresora.SendCmd("Rc" & lcDesdeFecha & lcHastaFecha)
    End Sub

    Public Sub mReimprimirNotaDeCreditoNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoNumero

    End Sub

    Public Sub mReimprimirDocumentoNoFiscalFecha() Implements giFiscalGenerica.mReimprimirDocumentoNoFiscalFecha

    End Sub

    Public Sub mReimprimirDocumentoNoFiscalNumero() Implements giFiscalGenerica.mReimprimirDocumentoNoFiscalNumero

    End Sub

    Public Sub mReimprimirCierreXFecha() Implements giFiscalGenerica.mReimprimirCierreXFecha

    End Sub

    Public Sub mReimprimirCierreXNumero() Implements giFiscalGenerica.mReimprimirCierreXNumero

    End Sub

    Public Sub mReimprimirCierreZFecha() Implements giFiscalGenerica.mReimprimirCierreZFecha

    End Sub

    Public Sub mReimprimirCierreZNumero() Implements giFiscalGenerica.mReimprimirCierreZNumero

    End Sub

    Public Sub mReimprimirReporteCierreFecha() Implements giFiscalGenerica.mReimprimirReporteCierreFecha

    End Sub

    Public Sub mReimprimirReporteCierreNumero() Implements giFiscalGenerica.mReimprimirReporteCierreNumero

    End Sub

#End Region

#End Region


#Region "Reportes Diarios"

    ''' <summary>
    ''' Passes the printer's DailyClosureCounter as text to mLeerCierreDiaPorNumero, so a counter of
    ''' 41 reads closing 41.
    ''' </summary>
    Public Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData

        Dim lnNumeroCierre As Integer = oRegistro.DailyClosureCounter
        Return mLeerCierreDiaPorNumero(lnNumeroCierre.ToString())
    End Function

    ''' <summary>
    ''' Uploads the report for one closing into a temporary text file, reads it, deletes it and adds
    ''' the amounts from recognised rows into a goDatosCierre. The printer serial always comes from
    ''' a fresh S1 query. An empty or nearly empty report yields a bracketed document number and the
    ''' current local time instead of parsed values.
    ''' </summary>
    Public Function mLeerCierreDiaPorNumero(lcNumeroCierreZ As String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero

        Dim loDatosCierre As New goDatosCierre
        ' The file name is the temp folder, then '/~', ten upper-case hex characters from a new
        ' GUID and '-Z1.txt', so each call writes its own file.
        Dim lcArchivoTextoTemporal As String = goConfiguracion.mObtenerCarpetaTemporal + "/~" + Guid.NewGuid.ToString("N").ToUpper().Substring(0, 10)
        Dim lcArchivoTexto As String = lcArchivoTextoTemporal + "-Z1.txt"

        'Obtener las lineas de respuesta
        Dim loCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("es-VE")
        Dim oRegistro As S1PrinterData

        'Aqui se manda la instruccion para leer el último
        oRegistro = loImpresora.GetS1PrinterData()
        loDatosCierre.pcImpresora = oRegistro.RegisteredMachineNumber

        ' pcDocumento keeps four characters: '7' becomes '0007', and '12345' keeps its first four,
        ' '1234'.
        If lcNumeroCierreZ.Length > 4 Then
            loDatosCierre.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loDatosCierre.pcDocumento = Right("0000" & lcNumeroCierreZ, 4)
        End If

        ' The command needs seven digits: '7' becomes '0000007', and longer input keeps its first
        ' seven.
        If lcNumeroCierreZ.Length > 7 Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            lcNumeroCierreZ = Right("0000000" & lcNumeroCierreZ, 7)
        End If

        ' The same number is passed as both the start and the end of the range, so the upload
        ' covers one closing.
        loImpresora.UploadReportCmd("U4Z" & lcNumeroCierreZ & lcNumeroCierreZ, lcArchivoTexto)

        Dim lcTextoReporte As String = My.Computer.FileSystem.ReadAllText(lcArchivoTexto)
        ' The file is deleted right after it is read, so a failure while parsing leaves no file
        ' behind.
        File.Delete(lcArchivoTexto)
        ' Removing LF and then splitting on CR turns both CRLF and lone CR endings into separate
        ' rows.
        lcTextoReporte = lcTextoReporte.Replace(vbLf, "")

        ' Fewer than three characters counts as no report. The brackets, as in '[0007]', and the
        ' current time set this result apart from one parsed from the printer.
        If String.IsNullOrWhiteSpace(lcTextoReporte) OrElse lcTextoReporte.Length < 3 Then
            loDatosCierre.pcDocumento = "[" & loDatosCierre.pcDocumento & "]"
            loDatosCierre.pdFecha = Date.Now()
            Return loDatosCierre
        End If

        Dim laFilas() As String = lcTextoReporte.Split(Chr(13))
        Dim llPrimeraLineaLeida As Boolean = True
        Dim lcFilaTexto As String
        Dim lnAjuste As Decimal

        For Each lcLinea As String In laFilas
            ' Only the first row that starts with FECHA sets the date. The code takes ten
            ' characters from position 8 as DD/MM/YYYY, with the day from characters 1-2, the
            ' month from 4-5 and the year from the last four. Hour and minute come from the row's
            ' last five characters as HH:MM. A row in any other layout can make Integer.Parse or
            ' the Date constructor throw.
            If llPrimeraLineaLeida AndAlso lcLinea.StartsWith("FECHA", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'FECHA 28/04/23 HORA 15:15 Z0001 X0001
                lcFilaTexto = Mid(lcLinea, 8, 10)
                Dim lnAño As Integer = Integer.Parse(Right(lcFilaTexto, 4))
                Dim lnMes As Integer = Integer.Parse(Mid(lcFilaTexto, 4, 2))
                Dim lnDia As Integer = Integer.Parse(Left(lcFilaTexto, 2))
                lcFilaTexto = Right(lcLinea, 5)
                Dim lnHora As Integer = Integer.Parse(Left(lcFilaTexto, 2))
                Dim lnMinuto As Integer = Integer.Parse(Right(lcFilaTexto, 2))
                loDatosCierre.pdFecha = New Date(lnAño, lnMes, lnDia, lnHora, lnMinuto, 0)
                llPrimeraLineaLeida = False

            ElseIf lcLinea.StartsWith("EFECTIVO", StringComparison.InvariantCultureIgnoreCase) Then
                ' An amount is the text after the last space: LastIndexOf is zero-based and Mid is
                ' one-based, hence + 2. Amounts accumulate, so several EFECTIVO rows are added
                ' together.
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' es-VE parsing reads ',' as the decimal separator and '.' as the thousands
                ' separator, so '15000,00' becomes 15000.00. A row with no space passes its whole
                ' text to the parser and throws.
                loDatosCierre.pnBrutoEfectivo += Decimal.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("DEBITO", StringComparison.InvariantCultureIgnoreCase) OrElse
                    lcLinea.StartsWith("CREDITO", StringComparison.InvariantCultureIgnoreCase) OrElse
                    lcLinea.StartsWith("TARJETA", StringComparison.InvariantCultureIgnoreCase) Then
                ' Rows starting with DEBITO, CREDITO or TARJETA all add to pnBrutoTarjeta.
                ' ULT.NOTA.CREDITO does not start with CREDITO, so it falls through to its own
                ' branch.
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnBrutoTarjeta += Decimal.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("CHEQUE", StringComparison.InvariantCultureIgnoreCase) Then
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnBrutoCheque += Decimal.Parse(lcFilaTexto, loCulture)

                'Para facturación
            ElseIf lcLinea.StartsWith("EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'EXENTO  COD. E             15000,00
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnFactura_Exento += Decimal.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("TTL IVA VTA", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'TTL IVA VTA              COD. 3                180,00
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnFactura_Iva += Decimal.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("ULT.FACTURA", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'ULT.FACTURA 00832008
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' Number rows are assigned rather than added, so the last matching row wins.
                loDatosCierre.pcFactura_Ultima = lcFilaTexto


            ElseIf lcLinea.StartsWith("#FACD", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                '#FACD                                                5
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' Integer.Parse with this culture accepts only a plain integer, so a count written
                ' with group separators throws.
                loDatosCierre.pnFactura_Cantidad = Integer.Parse(lcFilaTexto, loCulture)

                'Para nota d ecredito
            ElseIf lcLinea.StartsWith("TTL NC", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'TTL NC NO INGR. DNF       COD. A               100,00
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' 'TTL IVA NC' rows do not start with 'TTL NC', and 'TTL IVA VTA' is tested
                ' earlier, so these branches never catch one another's rows.
                loDatosCierre.pnNcr_Bruto += Decimal.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("TTL IVA NC", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'TTL IVA NC NO INGRE      COD. A                13,00
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnNcr_Iva += Decimal.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("ULT.NOTA.CREDITO", StringComparison.InvariantCultureIgnoreCase) Then
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pcNcr_Ultima = lcFilaTexto

            ElseIf lcLinea.StartsWith("#NCD", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                '#NCD                                                 1
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnNcr_Cantidad = Integer.Parse(lcFilaTexto, loCulture)

            ElseIf lcLinea.StartsWith("AJ.EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'AJ.EXENTO VV
                'AJ.EXENTO N/S N/T
                'AJ.EXENTO                                            0
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' AJ.EXENTO and AJ.BI rows both add to pnDescuento; AJ.IVA rows go to
                ' pnIvaDescuento. Heading rows such as "AJ.EXENTO VV" or "AJ.IVA" end in text
                ' rather than an amount and add nothing.
                If Decimal.TryParse(lcFilaTexto, Globalization.NumberStyles.Number, loCulture, lnAjuste) Then loDatosCierre.pnDescuento += lnAjuste

            ElseIf lcLinea.StartsWith("AJ.BI", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'AJ.BI N/S N/T                                        0

                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                If Decimal.TryParse(lcFilaTexto, Globalization.NumberStyles.Number, loCulture, lnAjuste) Then loDatosCierre.pnDescuento += lnAjuste

            ElseIf lcLinea.StartsWith("AJ.IVA", StringComparison.InvariantCultureIgnoreCase) Then
                'Ejemplo de fila
                'AJ.IVA
                lcFilaTexto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                If Decimal.TryParse(lcFilaTexto, Globalization.NumberStyles.Number, loCulture, lnAjuste) Then loDatosCierre.pnIvaDescuento += lnAjuste

            End If
        Next

        Return loDatosCierre

    End Function
#End Region

#Region "Metodos Criticos de Comunicacion con la Impresora"
    'lcPuerto->Puerto al cual se conectara la impresora
    Public Function mConectarImpresora(lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        ' Storing the port first lets mConectarImpresoraAuto reconnect later without arguments.
        pcPuertoImpresora = lcPuerto
        Return mConectarImpresoraAuto()
    End Function

    'Se conecta a la impresora
    Public Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto
        ' With no port set, it returns False without creating or touching loImpresora.
        If String.IsNullOrWhiteSpace(pcPuertoImpresora) Then
            Return False
        End If
        Try
            ' The first call creates the Tfhka object and opens the port. Later calls close and
            ' reopen the port on the same object, so a changed pcPuertoImpresora takes effect
            ' here.
            If IsNothing(loImpresora) Then
                loImpresora = New Tfhka()
                If Not IsNothing(loImpresora) Then
                    loImpresora.OpenFpCtrl(pcPuertoImpresora)
                End If
            Else
                loImpresora.CloseFpCtrl()
                loImpresora.OpenFpCtrl(pcPuertoImpresora)
            End If
            ' Success needs both an open port and a positive printer check. Any exception returns
            ' False instead of propagating.
            Return loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only closes the port. loImpresora is kept, so a later connect reuses it and
    ''' plConexionAbierta still queries it.
    ''' </summary>
    Public Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
        If Not IsNothing(loImpresora) Then
            loImpresora.CloseFpCtrl()
        End If
    End Sub

#End Region

#Region "Metodos Generales"
    Public Sub mAvanzarPapel(lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel

    End Sub

    'Corta totalmente el papel
    Public Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel

    End Sub

    'lnNumerodeGaveta-> Numero de la gaveta a abrir
    Public Sub mAbrirGaveta(lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta

    End Sub

    ''' <summary>
    ''' Sends the void '7', then a one-line non-fiscal document ('80' with style '0' plus the text),
    ''' then its close '810'. Each SendCmd overwrites llComandoValido, so only the result of the
    ''' close remains. It changes none of this class's open-document flags.
    ''' </summary>
    Public Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora
        'Cancelar cualquier opearcion que este en proceso
        llComandoValido = loImpresora.SendCmd("7")
        'Programar un mensake de fin de reset
        llComandoValido = loImpresora.SendCmd("800Comprobante de reseteo de Impresora Fiscal")
        'Cerrar el documento no fiscal

        llComandoValido = loImpresora.SendCmd("810")
    End Sub

    'Funciones de utilidad
    Public Function mValidarCaracteresAdmitidos(lcCadena As String, Optional lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos

        ' Keeps characters with codes 32 to 127 and the acute-accented vowels. It folds other
        ' accented vowels and cedillas to plain letters, turns ª and º into '*' and ´ into an
        ' apostrophe, and replaces anything else, including ñ, tabs and line breaks, with '?'.
        ' 'Niño' becomes 'Ni?o', and the output always has the same length as the input.
        Dim lcResultado As New System.Text.StringBuilder

        For Each lcCaracter As Char In lcCadena
            Dim lnASCII As Integer = AscW(lcCaracter)
            If lnASCII >= 32 AndAlso lnASCII <= 127 Then
                lcResultado.Append(lcCaracter)
            Else
                Select Case lcCaracter
                    Case "ç"
                        lcResultado.Append("c")
                    Case "Ç"
                        lcResultado.Append("C")
                    Case "Á", "É", "Í", "Ó", "Ú", "á", "é", "í", "ó", "ú"
                        lcResultado.Append(lcCaracter)
                    Case "ù", "û", "ü"
                        lcResultado.Append("u")
                    Case "Ù", "Û", "Ü"
                        lcResultado.Append("U")
                    Case "ò", "ô", "ö"
                        lcResultado.Append("o")
                    Case "Ò", "Ô", "Ö"
                        lcResultado.Append("O")
                    Case "ì", "î", "ï"
                        lcResultado.Append("i")
                    Case "Ì", "Î", "Ï"
                        lcResultado.Append("I")
                    Case "è", "ê", "ë"
                        lcResultado.Append("e")
                    Case "È", "Ê", "Ë"
                        lcResultado.Append("E")
                    Case "à", "â", "ä", "å"
                        lcResultado.Append("a")
                    Case "À", "Â", "Ä", "Å"
                        lcResultado.Append("A")
                    Case "ª", "º"
                        lcResultado.Append("*")
                    ' The apostrophe and the grave accent already fall within 32 to 127, so only ´
                    ' reaches this case.
                    Case "'", "`", "´"
                        lcResultado.Append("'")
                    Case Else
                        lcResultado.Append("?")
                End Select
            End If
        Next

        Return lcResultado.ToString

    End Function

    ''' <summary>
    ''' Each getter sends its own GetS1PrinterData query, so reading several values costs several
    ''' round trips. Numbers are padded to eight digits: 832 becomes '00000832'.
    ''' </summary>
    Public Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData
        Return oRegistro.LastInvoiceNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData
        Return oRegistro.LastCreditNoteNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData
        Return oRegistro.LastNonFiscalDocNumber.ToString("00000000")
    End Function

    ''' <summary>
    ''' Four digits, so 41 becomes '0041'; the document methods add one to this value before saving
    ''' it.
    ''' </summary>
    Public Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData
        Return oRegistro.DailyClosureCounter.ToString("0000")
    End Function

    Public Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData
        Return oRegistro.RegisteredMachineNumber
    End Function

    Public Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As DateTime Implements giFiscalGenerica.mObtenerFechaImpresora
        Dim oRegistro As S1PrinterData = loImpresora.GetS1PrinterData
        Return oRegistro.CurrentPrinterDateTime
    End Function

    ''' <summary>
    ''' Picks the price layout by code. '9+1' sends ten digits with one decimal, '10+0' sends ten
    ''' whole digits, '14+2' sends sixteen digits and widens quantities to seventeen, and any other
    ''' code sends eight digits plus two decimals. Each branch also sets a matching price limit and
    ''' a wider payment format. Only '14+2' changes the quantity limit and format; the other
    ''' branches leave them as they were.
    ''' </summary>
    Public Sub mCofigurarFormatoPrecio(lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio

        Select Case lcFormatoPrecio
            Case "9+1" 'Bs. 999,999,999.9
                lc_Formato_PU = "000000000.0"
                ln_PU_Maximo = 999999999.9D
                ' Payment amounts become twelve digits here after the dot is removed, while prices
                ' are ten.
                lcFormato_FormaPago = "00000000000.0"

            Case "10+0" 'Bs. 9,999,999,999
                lc_Formato_PU = "0000000000"
                ln_PU_Maximo = 9999999999D
                lcFormato_FormaPago = "000000000000"

            Case "14+2" 'Bs. 99,999,999,999,999.99
                lc_Formato_PU = "00000000000000.00"
                ln_PU_Maximo = 99999999999999.99D
                lcFormato_FormaPago = "000000000000000.00"
                ln_CantidadMaxima = 2147483.647D
                lc_FormatoCantidad = "00000000000000.000"

            Case Else
                lc_Formato_PU = "00000000.00"
                ln_PU_Maximo = 99999999.99D
                lcFormato_FormaPago = "0000000000.00"
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' Finds the command character for a tax rate. On first use, or while the table is empty, it
    ''' builds the table from rate 0 and the printer's three rates, in that order; if two of them
    ''' share a rate, the first one added keeps it. llImpuestoFactura chooses the invoice or credit
    ''' note pair, and llRegistrarArticulo chooses the item or deletion entry. An unknown rate
    ''' returns 'x'.
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(lnPorcentajeImpuesto As Decimal, llImpuestoFactura As Boolean, llRegistrarArticulo As Boolean) As Char
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            Dim lcArchivoRespuesta As String = Guid.NewGuid.ToString("N").ToUpper() + ".txt"
            ' The rates come from the Tax1 to Tax3 properties of GetS3PrinterData.
            Dim loRegistro As S3PrinterData = loImpresora.GetS3PrinterData
            loImpresora.UploadStatusCmd("S3", lcArchivoRespuesta)

            ' Rate 0 maps to a space, ChrW(160) and '0', in line with the explicit 'e' cases in
            ' the item methods.
            laCodigoImpuestoRegistrado.Add(0D, {CChar(" "), ChrW(160), CChar("0"), CChar("0")})

            Dim lnPorcImp As Decimal
            lnPorcImp = loRegistro.Tax1
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcImp) Then
                laCodigoImpuestoRegistrado.Add(lnPorcImp, {CChar("!"), CChar("¡"), CChar("1"), CChar("1")})
            End If

            lnPorcImp = loRegistro.Tax2
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcImp) Then
                laCodigoImpuestoRegistrado.Add(lnPorcImp, {CChar(""""), CChar("¢"), CChar("2"), CChar("2")})
            End If

            lnPorcImp = loRegistro.Tax3
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcImp) Then
                laCodigoImpuestoRegistrado.Add(lnPorcImp, {CChar("#"), CChar("£"), CChar("3"), CChar("3")})
            End If

        End If

        ' Decimal keys compare by value, so 16 and 16.00 find the same entry. For example, if Tax1
        ' were 16, an invoice item at 16 would get '!', its deletion '¡', and a credit note item
        ' or deletion '1'.
        If laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto) Then
            If llImpuestoFactura Then
                If llRegistrarArticulo Then
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(0)
                Else
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(1)
                End If
            Else
                If llRegistrarArticulo Then
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(2)
                Else
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(3)
                End If
            End If

        Else
            Return "x"c
        End If

    End Function

    'Devuelve un array con los porcentajes de impuesto registrados
    'el orden de lso impuestos es 0.00,1 0,2 0, 3 0
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        'Obtener valores de las tasas de impuesto
        '001 0012340056789 0 0020005400234
        Dim laImpuestos As Decimal() = {}

        ' Shares the table with mObtenerCodigoImpuesto and fills it only when it is empty, this
        ' time from the S3 response file. Characters 4-7, 9-12 and 14-17 are read as whole numbers
        ' and divided by 100, so '1600' gives 16. Without the file it returns an empty array and
        ' leaves the table empty, so the next lookup rebuilds it.
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            Dim lcArchivoRespuesta As String = Guid.NewGuid.ToString("N").ToUpper() + ".txt"
            loImpresora.UploadStatusCmd("S3", lcArchivoRespuesta)

            'Abrir el archivo para leer los valores del cierre
            If File.Exists(lcArchivoRespuesta) Then
                Dim loArchivoRespuesta As System.IO.StreamReader = System.IO.File.OpenText(lcArchivoRespuesta)
                Dim lcRespuesta As String = loArchivoRespuesta.ReadToEnd()
                loArchivoRespuesta.Close()
                Dim lnTax0 As Decimal = 0
                Dim lnTax1 As Decimal = Decimal.Divide(Decimal.Parse(Mid(lcRespuesta, 4, 4)), 100)
                Dim lnTax2 As Decimal = Decimal.Divide(Decimal.Parse(Mid(lcRespuesta, 9, 4)), 100)
                Dim lnTax3 As Decimal = Decimal.Divide(Decimal.Parse(Mid(lcRespuesta, 14, 4)), 100)
                ' The response file is deleted once the three rates have been parsed; a parse
                ' failure throws before this line.
                File.Delete(lcArchivoRespuesta)

                laCodigoImpuestoRegistrado.Add(lnTax0, {CChar(" "), ChrW(160), CChar("0"), CChar("0")})
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnTax1) Then
                    laCodigoImpuestoRegistrado.Add(lnTax1, {CChar("!"), CChar("¡"), CChar("1"), CChar("1")})
                End If
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnTax2) Then
                    laCodigoImpuestoRegistrado.Add(lnTax2, {CChar(""""), CChar("¢"), CChar("2"), CChar("2")})
                End If
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnTax3) Then
                    laCodigoImpuestoRegistrado.Add(lnTax3, {CChar("#"), CChar("£"), CChar("3"), CChar("3")})
                End If
            Else
                Return laImpuestos
            End If
        End If

        ' The result comes from the table's keys, so a shared rate appears only once, and rate 0
        ' is present whenever the table has been built.
        ReDim laImpuestos(laCodigoImpuestoRegistrado.Keys.Count - 1)
        laCodigoImpuestoRegistrado.Keys.CopyTo(laImpuestos, 0)

        Return laImpuestos

    End Function

End Class
