' Drives a fiscal printer through the TfhkaNet Tfhka object. It turns goDocumentoFiscal invoices
' and credit notes into the printer's text commands, and reads counters, serial, date and closure
' reports back. mImprimirFacturaFiscal and mImprimirDevolucionFiscal build Dictionary(Of String,
' Object) parameters and pass them through the step methods in a fixed order: open with header
' rows, items, global adjustments, subtotal, payments, then read the fiscal values. Each step
' stores the printer's answer in llComandoValido, and the document methods return False as soon as
' plComandoValido reads False. The open-document flags, the price and quantity formats set by
' mCofigurarFormatoPrecio and a lazily loaded map from tax percentage to command codes are shared
' across calls on one instance. A connection from mConectarImpresora or mConectarImpresoraAuto
' must exist before any command method runs.
Imports TfhkaNet
Imports TfhkaNet.[IF]
Imports TfhkaNet.[IF].VE
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class goImpresoraFiscalBixolon
    Implements giFiscalGenerica

    ''' <summary>
    ''' Port name handed to OpenFpCtrl by mConectarImpresoraAuto; it is set through
    ''' pcPuertoImpresora or mConectarImpresora and is not validated when assigned.
    ''' </summary>
    Private lcPuertoImpresora As String
    ''' <summary>
    ''' Set to True by mAbrirFacturaFiscal before any header row is sent. It goes back to False when
    ''' a header row is rejected, when mAnularFacturaFiscal is accepted or when mAplicarPagoTotalFF
    ''' is accepted.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    ''' <summary>
    ''' Same life cycle as the invoice flag, driven by mAbrirNotaDeCredito, mAnularNotaDeCredito and
    ''' mAplicarPagoTotalNC.
    ''' </summary>
    Private llNotaDeCreditoAbierta As Boolean = False
    ''' <summary>
    ''' Set only after mAbrirDocumentoNoFiscal's first line is accepted, and cleared only after
    ''' mCerrarDocumentoNoFiscal's closing line is accepted.
    ''' </summary>
    Private llDocumentoNoFiscalAbierto As Boolean = False
    ''' <summary>
    ''' Holds the result of the most recent SendCmd, True when the printer accepted it. Every
    ''' command method overwrites it, and the document flows read it through plComandoValido after
    ''' each step to decide whether to go on. plConexionAbierta can only lower it to False.
    ''' </summary>
    Private llComandoValido As Boolean = True
    ''' <summary>
    ''' Single Tfhka instance, created on the first connection and reused on reconnects. Every
    ''' command, status read and report upload goes through it, so command methods called before any
    ''' connection find it Nothing.
    ''' </summary>
    Private loImpresora As Tfhka
    Private llConeccionActiva As Boolean

    '' Arreglo global para mantener una tabla de correspondencia entre el porcentaje de 
    '' impuesto y el código de impuesto registrado en la impresora
    ''
    '' Key = Porcentaje de Impuesto 
    '' Value = Arreglo de 4 caracteres, donde:
    ''          0 = Código para registrar un artículo en factura fiscal
    ''          1 = Código para eliminar un artículo en factura fiscal
    ''          2 = Código para registrar un artículo en nota de crédito
    ''          3 = Código alterno para nota de crédito
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())

    ''' <summary>
    ''' Item descriptions are padded with spaces or cut to exactly this many characters, so each
    ''' item command has a fixed length for a given price and quantity format.
    ''' </summary>
    Private Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 38
    ''' <summary>
    ''' Upper bound for an item quantity. With lc_FormatoCantidad it keeps three decimals and, once
    ''' the point is removed, an 8-digit field, so 2 becomes "00002000". Only the "14+2" case of
    ''' mCofigurarFormatoPrecio widens both.
    ''' </summary>
    Private ln_CantidadMaxima As Decimal = 99999.999
    Private lc_FormatoCantidad As String = "00000.000"

    ''' <summary>
    ''' Largest unit price, amount discount or amount surcharge, and also the cap on price times
    ''' quantity. With lc_Formato_PU it yields a 10-digit field without the point, so 12.5 becomes
    ''' "0000001250". mCofigurarFormatoPrecio replaces both.
    ''' </summary>
    Private ln_PU_Maximo As Decimal = 99999999.99D
    Private lc_Formato_PU As String = "00000000.00"

    ''' <summary>
    ''' Default payment width of 12 digits, the same one the default case of
    ''' mCofigurarFormatoPrecio sets.
    ''' </summary>
    Private lcFormato_FormaPago As String = "0000000000.00"

    ''' <summary>
    ''' Digits-only test used by the total-payment methods. A form of payment that is empty or holds
    ''' any non-digit character keeps the default form 1 instead of failing a conversion.
    ''' </summary>
    Private Shared reEntero As New Regex("^[0-9]+$", RegexOptions.Compiled)

    ''' <summary>
    ''' No validation happens here. An empty or whitespace port makes mConectarImpresoraAuto return
    ''' False without touching the printer.
    ''' </summary>
    Public Property pcPuertoImpresora() As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return lcPuertoImpresora
        End Get
        Set(value As String)
            lcPuertoImpresora = value
        End Set
    End Property

    ''' <summary>
    ''' True while any of the invoice, credit note or non-fiscal flags is set. Debit notes are not
    ''' counted because this class never opens one.
    ''' </summary>
    Public ReadOnly Property plAlgunDocumentoAbierto() As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            Return (Me.plFacturaFiscalAbierta OrElse Me.plDocumentoNoFiscalAbierto) OrElse
                Me.plNotaDeCreditoAbierta
        End Get
    End Property

    ''' <summary>
    ''' The public setter lets callers set the flag directly, but every SendCmd in this class
    ''' overwrites it with the printer's next answer.
    ''' </summary>
    Public Property plComandoValido() As Boolean Implements giFiscalGenerica.plComandoValido
        Get
            Return llComandoValido
        End Get
        Set(ByVal value As Boolean)
            llComandoValido = value
        End Set
    End Property

    Public ReadOnly Property plConexionAbierta() As Boolean Implements giFiscalGenerica.plConexionAbierta
        Get
            ' Without a Tfhka instance it answers False and leaves plComandoValido untouched.
            ' Otherwise every read queries the port and the printer, so reading this property
            ' talks to the device.
            If loImpresora Is Nothing Then Return False

            ''
            '' Verificar si la impresora está en estatus que pueda ejecutar comandos
            ''
            Dim llResultado As Boolean = loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter()
            ' A failed check also marks the last command as failed, so a caller that tests
            ' plComandoValido next will stop. A successful check never raises the flag back to
            ' True.
            If llResultado = False Then
                Me.plComandoValido = False
            End If

            Return llResultado
        End Get
    End Property

    ''' <summary>
    ''' The plPermite* properties are fixed answers, not device queries. Invoices, non-fiscal
    ''' documents, credit notes, closures and reprints other than the X closure report True, while
    ''' debit notes and the credit-note comment, subtotal, partial payment, discount and surcharge
    ''' options report False. The document flows in this class do not consult these flags.
    ''' </summary>
    Public ReadOnly Property plPermiteDocumentoNoFiscal() As Boolean Implements giFiscalGenerica.plPermiteDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plDocumentoNoFiscalAbierto() As Boolean Implements giFiscalGenerica.plDocumentoNoFiscalAbierto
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
            Return Me.llFacturaFiscalAbierta
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloFF() As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteEliminarArticuloFF() As Boolean Implements giFiscalGenerica.plPermiteEliminarArticuloFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalFF() As Boolean Implements giFiscalGenerica.plPermiteSubTotalFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialFF() As Boolean Implements giFiscalGenerica.plPermitePagoParcialFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalFF() As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalFF
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalFF() As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalFF
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Debit notes are reported as unsupported, and mImprimirNDBFiscal refuses them, so
    ''' plNotaDeDebitoAbierta below always answers False.
    ''' </summary>
    Public ReadOnly Property plPermiteNotaDeDebito() As Boolean Implements giFiscalGenerica.plPermiteNotaDeDebito
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plNotaDeDebitoAbierta() As Boolean Implements giFiscalGenerica.plNotaDeDebitoAbierta
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloND() As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalND() As Boolean Implements giFiscalGenerica.plPermiteSubTotalND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialND() As Boolean Implements giFiscalGenerica.plPermitePagoParcialND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalND() As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalND() As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalND
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteNotaDeCredito() As Boolean Implements giFiscalGenerica.plPermiteNotaDeCredito
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plNotaDeCreditoAbierta() As Boolean Implements giFiscalGenerica.plNotaDeCreditoAbierta
        Get
            Return Me.llNotaDeCreditoAbierta
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloNC() As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalNC() As Boolean Implements giFiscalGenerica.plPermiteSubTotalNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialNC() As Boolean Implements giFiscalGenerica.plPermitePagoParcialNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalNC() As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalNC
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalNC() As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalNC
        Get
            Return False
        End Get
    End Property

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

    Public ReadOnly Property plPermiteReimprimirFacturaFiscal() As Boolean Implements giFiscalGenerica.plPermiteReimprimirFacturaFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirNotaCredito() As Boolean Implements giFiscalGenerica.plPermiteReimprimirNotaCredito
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirDocumentoNoFiscal() As Boolean Implements giFiscalGenerica.plPermiteReimprimirDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirCierreX() As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreX
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirCierreZ() As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteReimprimirReporteCierre() As Boolean Implements giFiscalGenerica.plPermiteReimprimirReporteCierre
        Get
            Return True
        End Get
    End Property


    ''
    '' ÚLTIMO estatus/error recibido de la impresora
    ''
    Public Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        ' Reads the status and error codes from the printer at call time, not from any stored
        ' value. It therefore describes the device state at that moment, which after a failed step
        ' is the state left by the rejected command.
        Dim loEstatus As PrinterStatus = Me.loImpresora.GetPrinterStatus()

        ' Two lines joined by vbNewLine: the error code and its description, then the status code
        ' and its description. The same text is logged and returned.
        Dim lcMensaje As String = String.Format("Error{0}: {1}{2}Estado{3}: {4}",
                                                loEstatus.PrinterErrorCode, loEstatus.PrinterErrorDescription, vbNewLine,
                                                loEstatus.PrinterStatusCode, loEstatus.PrinterStatusDescription)

        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcMensaje)

        Return lcMensaje
    End Function

    ''' <summary>
    ''' Prints a full invoice in a fixed order: header and comment rows, items, global discount or
    ''' surcharge, subtotal with destination, optional barcode, partial payments, the closing total
    ''' payment, then the fiscal data read back into the internal document. A step that leaves
    ''' plComandoValido False makes it return False at once, leaving the document open on the
    ''' printer. Validation exceptions from item or adjustment methods are not caught here, and
    ''' lcMensaje is not assigned.
    ''' </summary>
    Public Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal
        With loFactura.loDocumentoInterno
            Dim loParam As New Dictionary(Of String, Object)
            Dim lcComentarios As String = ""

            '' VENDEDOR/CAJERO/SUBTOTAL/COMENTARIO INICIO
            If CBool(.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
                ' Seller, cashier, the configured opening comment and the document comment are
                ' gathered into one text with vbNewLine separators. That text is split back into
                ' printer rows after the customer rows.
                lcComentarios = "VENDEDOR :" & .pcCodigoVendedor & "(" & .pcNombreVendedor & ")" & vbNewLine
            End If

            If CBool(.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
                lcComentarios = lcComentarios & "CAJERO   :" & .pcCodigoCajero & "(" & .pcNombreCajero & ")" & vbNewLine
            End If

            If Not String.IsNullOrEmpty(.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
                lcComentarios = lcComentarios & .mParametro("pcComentarioInicioFacturaFiscal", "String") & vbNewLine
            End If

            If Not String.IsNullOrEmpty(.pcComentario) Then
                lcComentarios = lcComentarios & .pcComentario
            End If

            '' El proceso de apertura de factura
            '' NOTA : Se debe validar un máximo de 40 caracteres ASCII por renglón (incluye espacios).
            loParam.Clear()
            Dim lnRenglon As Integer = 1
            ' A header row is at most 55 characters: a 10-character label such as "NOMBRE   :"
            ' followed by up to 45 characters of data. lnLongitudMaximaLinea - 10 is that data
            ' width throughout.
            Dim lnLongitudMaximaLinea As Integer = 55

            ' Rows are numbered from 1 in order of appearance and stored as lcLinea01, lcLinea02
            ' and so on. An empty customer field takes no row, so later rows move up.
            If Not String.IsNullOrEmpty(.pcRifCliente) Then
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), "CI\RIF   :" & Left(.pcRifCliente, lnLongitudMaximaLinea - 10))
                lnRenglon = lnRenglon + 1
            End If

            If Not String.IsNullOrEmpty(.pcNombreCliente) Then
                Dim lcEtiqueta = "NOMBRE   :"
                Dim lcPrimerRenglon = Left(.pcNombreCliente, lnLongitudMaximaLinea - 10)
                ' Name and address may use a second row. Characters 46 to 90 are indented by 10
                ' spaces to sit under the label, and anything past 90 characters is dropped. A
                ' 60-character name gives 45 characters on the first row and 15 on the second.
                Dim lcSegundoRenglon = Mid(.pcNombreCliente, lnLongitudMaximaLinea - 10 + 1, lnLongitudMaximaLinea - 10)
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), lcEtiqueta & lcPrimerRenglon)
                lnRenglon = lnRenglon + 1
                If lcSegundoRenglon.Length > 0 Then
                    loParam.Add("lcLinea" & Format(lnRenglon, "00"), Space(10) & lcSegundoRenglon)
                    lnRenglon = lnRenglon + 1

                End If
            End If

            If Not String.IsNullOrEmpty(.pcDireccionCliente) Then
                Dim lcEtiqueta = "DIRECCIÓN:"
                Dim lcPrimerRenglon = Left(.pcDireccionCliente, lnLongitudMaximaLinea - 10)
                Dim lcSegundoRenglon = Mid(.pcDireccionCliente, lnLongitudMaximaLinea - 10 + 1, lnLongitudMaximaLinea - 10)
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), lcEtiqueta & lcPrimerRenglon)
                lnRenglon = lnRenglon + 1
                If lcSegundoRenglon.Length > 0 Then
                    loParam.Add("lcLinea" & Format(lnRenglon, "00"), Space(10) & lcSegundoRenglon)
                    lnRenglon = lnRenglon + 1
                End If
            End If


            If Not String.IsNullOrEmpty(.pcTelefonoCliente) Then
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), "TELÉFONO :" & Left(.pcTelefonoCliente, lnLongitudMaximaLinea - 10))
                lnRenglon = lnRenglon + 1
            End If

            ' Splitting on both CR and LF with RemoveEmptyEntries turns each vbNewLine into one
            ' break, so no blank rows are produced.
            Dim laComentarios() As String = lcComentarios.Split(New Char() {Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)

            For Each lcLinea As String In laComentarios
                Dim lnLongitud As Integer = lcLinea.Length
                ' Each comment line is cut into 45-character pieces, one per row. A 100-character
                ' line takes three rows of 45, 45 and 10 characters.
                While lnLongitud > 0
                    ' Only rows 1 to 12 are read by mAbrirFacturaFiscal. Once row 12 is used, the
                    ' rest of the current line is dropped, and every later line also exits at
                    ' once.
                    If lnRenglon > 12 Then
                        Exit While
                    End If

                    Dim lcRenglon As String = Mid(lcLinea, 1, lnLongitudMaximaLinea - 10)
                    lcLinea = Mid(lcLinea, lnLongitudMaximaLinea - 10 + 1)

                    loParam.Add("lcLinea" & Format(lnRenglon, "00"), lcRenglon)

                    lnRenglon = lnRenglon + 1
                    lnLongitud = lcLinea.Length
                End While
            Next lcLinea

            ' Opens the invoice with the collected rows. The open-invoice flag is raised first and
            ' lowered only when a row is rejected.
            mAbrirFacturaFiscal(loParam)

            If Not plComandoValido Then Return False

            '' Los artículos
            loParam.Clear()
            ' The item dictionary gets every key once and is then overwritten per line. The code
            ' "x" makes mRegistrarArticuloFF look up the printer's tax code from the line's
            ' percentage.
            loParam.Add("lnCantidad", 0D)
            loParam.Add("lnPrecio", 0D)
            loParam.Add("lcDescripcion", "")
            loParam.Add("lcCodigoImpuesto", "x")
            loParam.Add("lnPorcentajeImpuesto", 0D)
            loParam.Add("llComentariosAntesArticulo", False)
            loParam.Add("lcComentario1", "")
            ' lnRenglon is reused here as a zero-based index into paRenglones, since the header
            ' row count is no longer needed.
            For lnRenglon = 0 To .paRenglones.Count - 1
                Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento = .paRenglones.Item(lnRenglon)
                loParam("lnCantidad") = loRenglon.pnCantidad
                loParam("lnPrecio") = loRenglon.pnPrecio
                loParam("lcDescripcion") = loRenglon.pcNombreCorto
                loParam("lcCodigoImpuesto") = "x"
                loParam("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
                loParam("llComentariosAntesArticulo") = False
                ' An empty item comment removes lcComentario1, so no empty "@" line follows the
                ' item. The indexer assignment on a later line puts the key back when a comment
                ' exists.
                If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                    loParam("lcComentario1") = loRenglon.poComentario.pcContenido
                Else
                    loParam.Remove("lcComentario1")
                End If
                mRegistrarArticuloFF(loParam)
                If Not plComandoValido Then Return False
            Next lnRenglon

            '' El descuento y recargo global
            If .poDescuento.pnMonto > 0 Then
                loParam.Clear()
                loParam.Add("llEsPorcentaje", True)
                loParam.Add("lnValorDescuento", .poDescuento.pnPorcentaje)
                loParam.Add("llAplicarGlobal", True)
                mAplicarDescuentoFF(loParam)
                If Not plComandoValido Then Return False
                If .poRecargo.pnMonto > 0 Then
                    loParam.Clear()
                    loParam.Add("llEsPorcentaje", False)
                    loParam.Add("lnValorRecargo", .poRecargo.pnMonto)
                    loParam.Add("llAplicarGlobal", True)
                    mAplicarRecargoFF(loParam)
                    If Not plComandoValido Then Return False
                End If
            ElseIf .poRecargo.pnMonto > 0 Then
                loParam.Clear()
                loParam.Add("llEsPorcentaje", True)
                loParam.Add("lnValorRecargo", .poRecargo.pnPorcentaje)
                loParam.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loParam)
                If Not plComandoValido Then Return False
            End If

            '' mImprimir el subtoal
            loParam.Clear()
            ' The destination comment is printed after the subtotal because llComentarioAntes is
            ' False.
            loParam.Add("llComentarioAntes", False)
            loParam.Add("lcComentario", "DESTINO: " & .pcDocumento)
            mImprimirSubTotalFF(loParam)
            If Not plComandoValido Then Return False

            '' El pago
            If CBool(.mParametro("plIncluirBarrasPieFacturas", "Boolean")) AndAlso Regex.IsMatch(.poBarras.pcContenido, "^\d{12}$") Then
                loParam.Clear()
                loParam.Add("lcTipo", .poBarras.pcTipo)
                loParam.Add("lcCodigo", .poBarras.pcContenido)
                mImprimirBarrasPieFF(loParam)
                If Not plComandoValido Then Return False
            End If

            ' Partial payments go first, one command per form that is not marked to totalize and
            ' has a positive amount. Forms marked to totalize are handled by the next loop.
            For Each loFormaPago As goDocumentoFiscal.strFormaPago In .paFormasPago
                If Not loFormaPago.plTotalizar AndAlso loFormaPago.pnMonto > 0 Then
                    loParam.Clear()
                    loParam.Add("lnFormaPago", loFormaPago.pcForma)
                    loParam.Add("lnMontoPago", loFormaPago.pnMonto)
                    mAplicarPagoParcialFF(loParam)
                    If Not plComandoValido Then Return False
                End If
            Next

            Dim llPagoTotal As Boolean = False
            ' Only the first form marked to totalize closes the invoice. Exit For leaves any later
            ' one unused.
            For Each loFormaPago As goDocumentoFiscal.strFormaPago In .paFormasPago
                If loFormaPago.plTotalizar Then
                    llPagoTotal = True
                    loParam.Clear()
                    loParam.Add("lnFormaPago", loFormaPago.pcForma)
                    mAplicarPagoTotalFF(loParam)
                    If Not plComandoValido Then Return False
                    Exit For
                End If
            Next

            ' With no form marked to totalize, an empty form code is passed, which
            ' mAplicarPagoTotalFF turns into form 1. Either way a total payment is sent at this
            ' point.
            If Not llPagoTotal Then
                loParam.Clear()
                loParam.Add("lnFormaPago", "")
                mAplicarPagoTotalFF(loParam)
                If Not plComandoValido Then Return False
            End If

            ''
            '' Obtenemos valores fiscales y guardamos
            ''
            Dim lcArchivoTemporal As String = Guid.NewGuid.ToString("N") & ".txt"
            Dim lcCarpetaTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

            loParam.Clear()
            loParam.Add("lcDirectorioTemporal", lcCarpetaTemporal)
            loParam.Add("lcArchivoTemporal", lcArchivoTemporal)

            .mGuardarImpresoraFiscal(mObtenerSerialImpresora(loParam))
            .mGuardarNumeroFiscal(mObtenerUltimaFactura(loParam))
            ' The stored closure number is the printer's Z counter plus one, padded to four
            ' digits, so a counter of "0041" is stored as "0042". CInt throws if the counter text
            ' is not numeric.
            .mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loParam)) + 1).ToString("0000"))
            ' In a .NET date format the trailing ".000" holds no specifier, so it is copied
            ' literally and the fractional part is always zeros.
            .mGuardarFechaFiscal(mObtenerFechaImpresora(loParam).ToString("yyyyMMdd HH:mm:ss.000"))

            Return True
        End With

    End Function

    ''' <summary>
    ''' Sends the header rows collected as lcLinea01 to lcLinea12 as "i" commands. The open-invoice
    ''' flag is raised before anything is sent and lowered only when a row is rejected, while
    ''' llComandoValido holds the printer's answer.
    ''' </summary>
    Public Sub mAbrirFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal
        Dim laLineas As New ArrayList()
        Dim lcLinea As String = ""
        Dim lcNumerLinea As String = ""
        Dim lnUltimaLinea As Integer = -1

        llFacturaFiscalAbierta = True

        ''
        '' Cargamos las lineas
        ''
        For i As Integer = 1 To 12
            ' Missing keys become empty strings so list positions stay aligned with row numbers,
            ' with position 0 holding lcLinea01. lnUltimaLinea records the highest row number
            ' present, or -1 when there is none.
            Dim lcIndice As String = "lcLinea" & Format(i, "00")
            If loParametros.ContainsKey(lcIndice) Then
                laLineas.Add(loParametros(lcIndice))
                lnUltimaLinea = i
            Else
                laLineas.Add("")
            End If
        Next

        ''
        '' Abrimos la conexion con la impresora
        ''
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirFacturaFiscal")
        goServicios.mLog("*******************")

        ' Rows go out as "i", a two-digit index starting at 00, and the text after character
        ' filtering. With no rows the loop does not run, the flag stays True and llComandoValido
        ' keeps its previous value.
        For lnNumeroLinea As Integer = 0 To lnUltimaLinea
            If lnNumeroLinea = lnUltimaLinea Then Exit Sub
            lcNumerLinea = Format(lnNumeroLinea, "00")
            lcLinea = Me.mValidarCaracteresAdmitidos(laLineas(lnNumeroLinea))
            goServicios.mLog("i" & lcNumerLinea & lcLinea)
            ' Each row's answer overwrites llComandoValido, which mImprimirFacturaFiscal tests
            ' right after this method returns.
            llComandoValido = loImpresora.SendCmd("i" & lcNumerLinea & lcLinea)
            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Validates, formats and sends one invoice item, plus up to five comment lines placed before
    ''' or after it. Bad input throws before anything is sent, and printer rejections are reported
    ''' only through llComandoValido.
    ''' </summary>
    Public Sub mRegistrarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = Me.mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        ''
        '' Validamos la cantidad y el precio para corregir inconvenientes simples.
        '' Si hay algún problema con la cantidad o el precio pueden ser detectados.
        ''
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString)

        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString)

        If (lnPrecio * lnCantidad) > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))

        ' Decimal.Round uses banker's rounding by default, so 2.345 becomes 2.34 and 2.355 becomes
        ' 2.36 before formatting.
        lnPrecio = Decimal.Round(lnPrecio, 2)
        lnCantidad = Decimal.Round(lnCantidad, 3)

        Dim lcPU As String
        Dim lcQ As String
        Dim laComentarios As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        Dim lcComando As String

        ''
        ''Cargamos los comentarios
        ''
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If

        ' Only keys lcComentario1 to lcComentario5 are read, each cut to 40 characters. A missing
        ' key in the middle does not stop the later ones.
        For lnNumeroLineaComentario As Integer = 1 To 5
            Dim lcIndiceLinea As String = "lcComentario" & lnNumeroLineaComentario.ToString()
            If loParametros.ContainsKey(lcIndiceLinea) Then
                laComentarios.Add(Left(loParametros.Item(lcIndiceLinea), 40))
            End If
        Next

        ''
        '' Convertimos los valores a los formatos de la impresora
        '' (decimales ocultos y rellenado a cero, etc).
        ''
        lcPU = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcQ = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        ''
        '' Llenado de espacios a la longitud máxima de la descripción del articulo
        ''
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        ' The first character selects the tax rate: a space for exempt, and "!", a double quote or
        ' "#" for rates 1 to 3. At rate 1, 12.5 x 2 sends "!000000125000002000" followed by the
        ' 38-character description.
        Select Case lcCodigoImpuesto
            Case "e"
                lcComando = " " & lcPU & lcQ & lcDescripcion
            Case "1"
                lcComando = "!" & lcPU & lcQ & lcDescripcion
            Case "2"
                lcComando = """" & lcPU & lcQ & lcDescripcion
            Case "3"
                lcComando = "#" & lcPU & lcQ & lcDescripcion
            Case "x"
                ' "x" maps the percentage through mObtenerCodigoImpuesto, which loads the
                ' printer's rates on first use. A percentage that matches none of them throws
                ' before anything is sent.
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                Dim lcCodigoImpuestoRegistrado As Char = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, True)
                If lcCodigoImpuestoRegistrado = "x" Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                lcComando = lcCodigoImpuestoRegistrado & lcPU & lcQ & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        ' When comments go first, a rejected comment returns without sending the item. Otherwise
        ' the item goes first, and comments follow only if it was accepted.
        If llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        goServicios.mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If llComandoValido AndAlso Not llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the same price, quantity and 38-character description fields as mRegistrarArticuloFF.
    ''' The leading code is the registration code plus 0x80: a space becomes U+00A0, "!" becomes
    ''' "¡", a double quote becomes "¢" and "#" becomes "£". The lookup path takes position 1 of the
    ''' tax table, which holds these same characters.
    ''' </summary>
    Public Sub mEliminarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF

        ''
        '' Obtenemos los parametros
        ''
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = Me.mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        ''
        '' Validamos la cantidad y el precio para corregir inconvenientes simples.
        '' Si hay algún problema con la cantidad o el precio pueden ser detectados.
        ''
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString)

        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString)
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString)

        If (lnPrecio * lnCantidad) > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))

        Dim lcPU As String
        Dim lcQ As String
        Dim laComentarios As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        Dim lcComando As String

        ''
        ''Cargamos los comentarios
        ''
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If

        For lnNumeroLineaComentario As Integer = 1 To 5
            Dim lcIndiceLinea As String = "lcComentario" & lnNumeroLineaComentario.ToString()
            If loParametros.ContainsKey(lcIndiceLinea) Then
                laComentarios.Add(Left(loParametros.Item(lcIndiceLinea), 40))

            End If
        Next

        ''
        '' Convertimos los valores a los formatos de la impresora
        '' (decimales ocultos y rellenado a cero, etc).
        ''
        lcPU = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcQ = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        ''
        '' Llenado de espacios a la longitud máxima de la descripción del articulo
        ''
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Select Case lcCodigoImpuesto
            Case "e"
                lcComando = ChrW(&HA0) & lcPU & lcQ & lcDescripcion
            Case "1"
                lcComando = "¡" & lcPU & lcQ & lcDescripcion
            Case "2"
                lcComando = "¢" & lcPU & lcQ & lcDescripcion
            Case "3"
                lcComando = "£" & lcPU & lcQ & lcDescripcion
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                Dim lcCodigoImpuestoRegistrado As Char = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, False)
                If lcCodigoImpuestoRegistrado = "x" Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                lcComando = lcCodigoImpuestoRegistrado & lcPU & lcQ & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        If llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        goServicios.mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If llComandoValido AndAlso Not llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends "k" without reading the dictionary. The answer goes to llComandoValido and no
    ''' open-document flag changes.
    ''' </summary>
    Public Sub mAnularUltimoArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' "7" cancels the open document. The open-invoice flag is cleared only when the printer
    ''' accepts the command, so a rejected cancel still reports the invoice as open.
    ''' </summary>
    Public Sub mAnularFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        goServicios.mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llFacturaFiscalAbierta = False
        End If
    End Sub


    ''' <summary>
    ''' Sends the subtotal command "3", with an optional comment split at CR into lines of at most
    ''' 40 characters sent as "@" lines. Comments go before the subtotal unless llComentarioAntes is
    ''' False. An empty dictionary, as passed by the discount and surcharge methods, sends just "3".
    ''' </summary>
    Public Sub mImprimirSubTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            For Each lcLinea As String In lcComentario.Split(Chr(13))
                goServicios.mLog("@" & Left(lcLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcLinea, 40))
            Next
        End If

        ''
        '' Obtener el subtotal
        ''
        goServicios.mLog("3")
        llComandoValido = loImpresora.SendCmd("3")

        ' After the subtotal, comment lines go out only if "3" was accepted, and the loop stops at
        ' the first rejected line.
        If llComandoValido AndAlso Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            For Each lcLinea As String In lcComentario.Split(Chr(13))
                goServicios.mLog("@" & Left(lcLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcLinea, 40))
                If Not llComandoValido Then Exit Sub
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sends a partial payment as "2", a two-digit form from 01 to 16 and the amount digits; a form
    ''' outside 1 to 16 falls back to 1. The amount is rounded to two decimals first, and no flag
    ''' changes because only mAplicarPagoTotalFF clears the open-invoice flag.
    ''' </summary>
    Public Sub mAplicarPagoParcialFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF
        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")
        Dim lnFormaPago As Integer = 1

        lnMontoPago = Decimal.Round(lnMontoPago, 2)

        '' Verificamos si se indicó la forma de pago deseada
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros.Item("lnFormaPago")
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        '' Obtener las formas de pago
        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        ' Example with the default format: 150.5 gives "000000015050", so form 1 sends
        ' "201000000015050". The width follows lcFormato_FormaPago, which mCofigurarFormatoPrecio
        ' can change.
        Dim lcImporte As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")

        goServicios.mLog("2" & lcFormaPago & lcImporte)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcImporte)
    End Sub

    ''' <summary>
    ''' Sends "1" plus the two-digit form for the remaining total. The open-invoice flag is cleared
    ''' only when the printer accepts it.
    ''' </summary>
    Public Sub mAplicarPagoTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF
        Dim lnFormaPago As Integer = 1

        '' Verificamos si se indicó la forma de pago deseada
        If loParametros.ContainsKey("lnFormaPago") Then
            ' The value is read as text, so the empty string passed by mImprimirFacturaFiscal or a
            ' non-numeric code keeps form 1 instead of failing a conversion. "07" becomes form 7
            ' and sends "107", while "20" is numeric but out of range and also becomes 1.
            Dim lcFormaPago As String = CStr(loParametros.Item("lnFormaPago"))
            If reEntero.IsMatch(lcFormaPago) Then
                lnFormaPago = CInt(lcFormaPago)
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        '' Obtenemos la forma de pago
        Dim forma As String = Format(lnFormaPago, "00")
        goServicios.mLog("1" & forma)
        llComandoValido = loImpresora.SendCmd("1" & forma)
        If Not llComandoValido Then Return
        llFacturaFiscalAbierta = False
    End Sub

    ''' <summary>
    ''' Has no body. In this class the open-invoice flag is cleared by mAplicarPagoTotalFF or
    ''' mAnularFacturaFiscal, not here.
    ''' </summary>
    Public Sub mCerrarFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal

    End Sub

    ''' <summary>
    ''' Applies a discount either as a percentage from 0 to 99.99, sent as "p-" and four digits, or
    ''' as an amount from 0 to ln_PU_Maximo, sent as "q-" and the price-width digits. It can print a
    ''' subtotal first and one comment line before or after. Range errors throw before anything is
    ''' sent; after that each step runs only if the previous command was accepted.
    ''' </summary>
    Public Sub mAplicarDescuentoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcComando As String = ""

        ''
        '' Obtener parametros opcionales
        ''
        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        ''
        '' Validamos el valor del descuento y formatesmos el valor
        ''
        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
        Else
            If lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo Then Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
        End If

        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)


        ''
        '' mImprimir el subtotal si necesario
        ''
        If llAplicarGlobal Then
            Dim loParamAux As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loParamAux)
        End If

        ' Without a global subtotal, this test reads the answer to whatever command ran before, so
        ' an earlier rejection also stops the discount.
        If Not llComandoValido Then Exit Sub

        ''
        '' mImprimir el comentario, si hubiese antes de aplicar descuento
        ''
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Aplicar el descuento
        ''
        If llEsPorcentaje Then
            ' Percentage 10.5 becomes "10.50" and then "1050", sending "p-1050". An amount of 25
            ' with the default price format becomes "0000002500", sending "q-0000002500".
            lcComando = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcComando)
            llComandoValido = loImpresora.SendCmd("p-" & lcComando)
        Else
            lcComando = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcComando)
            llComandoValido = loImpresora.SendCmd("q-" & lcComando)
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Comentario Despues
        ''
        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            If Not llComandoValido Then Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Mirrors mAplicarDescuentoFF with a plus sign: "p+" with four percentage digits or "q+" with
    ''' the price-width amount. It uses the same ranges, subtotal option and comment placement.
    ''' </summary>
    Public Sub mAplicarRecargoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcComando As String = ""

        ''
        '' Obtener parametros opcionales
        ''
        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        ''
        '' Validamos el valor del recargo y formatesmos el valor
        ''
        If llEsPorcentaje Then
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
        Else
            If lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo Then Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
        End If

        ' As with discounts, the range test runs before rounding, so values above 99.99 percent
        ' are rejected even when rounding would not change them.
        lnValorRecargo = Decimal.Round(lnValorRecargo, 2)

        ''
        '' mImprimir el subtotal si necesario
        ''
        If llAplicarGlobal Then
            Dim loParamAux As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loParamAux)
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' mImprimir el comentario, si hubiese antes de aplicar recargo
        ''
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Aplicar el recargo
        ''
        If llEsPorcentaje Then
            ' A 5 percent surcharge formats as "05.00" and is sent as "p+0500". An amount of 100
            ' with the default format is sent as "q+0000010000".
            lcComando = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcComando)
            llComandoValido = loImpresora.SendCmd("p+" & lcComando)
        Else
            lcComando = Format(lnValorRecargo, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q+" & lcComando)
            llComandoValido = loImpresora.SendCmd("q+" & lcComando)

        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Comentario Despues
        ''
        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            If Not llComandoValido Then
                Exit Sub
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sends "y" followed by the trimmed code, which mImprimirFacturaFiscal only passes when it is
    ''' exactly 12 digits. The printer's answer goes to llComandoValido.
    ''' </summary>
    Public Sub mImprimirBarrasPieFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        Dim lcTipo As String = CType(loParametros.Item("lcTipo"), String).Trim.ToUpper()
        Dim lcCodigo As String = CType(loParametros.Item("lcCodigo"), String).Trim

        goServicios.mLog("y" & lcCodigo)
        llComandoValido = loImpresora.SendCmd("y" & lcCodigo)
    End Sub

    ''' <summary>
    ''' Always refuses with the message below and returns False, in line with plPermiteNotaDeDebito.
    ''' No command is sent to the printer.
    ''' </summary>
    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal
        lcMensaje = "La impresora BIXOLON no permite imprimir Notas de Débito."
        Return False
    End Function

    Public Sub mAbrirNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeDebito
        Throw New NotImplementedException()
    End Sub

    Public Sub mRegistrarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloND
        Throw New NotImplementedException()
    End Sub

    Public Sub mAnularUltimoArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloND
        Throw New NotImplementedException()
    End Sub

    Public Sub mEliminarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloND
        Throw New NotImplementedException()
    End Sub

    Public Sub mAnularNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeDebito
        Throw New NotImplementedException()
    End Sub

    Public Sub mImprimirSubTotalND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalND
        Throw New NotImplementedException()
    End Sub

    Public Sub mAplicarPagoParcialND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialND
        Throw New NotImplementedException()
    End Sub

    Public Sub mAplicarPagoTotalND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalND
        Throw New NotImplementedException()
    End Sub

    Public Sub mCerrarNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeDebito
        Throw New NotImplementedException()
    End Sub

    Public Sub mAplicarDescuentoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoND
        Throw New NotImplementedException()
    End Sub

    Public Sub mAplicarRecargoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoND
        Throw New NotImplementedException()
    End Sub

    Public Function mObtenerUltimaNotaDebito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaDebito
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Prints a credit note with the same header, item, adjustment and subtotal structure as
    ''' mImprimirFacturaFiscal, but through the NC methods. It uses the "detalle_subtotal" data line
    ''' instead of the document comment, prints the originating document number after the subtotal,
    ''' and sends a single total payment without partial payments or barcode. It ends by storing
    ''' serial, last credit note number, next Z number and printer date. lcMensaje is not assigned.
    ''' </summary>
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirDevolucionFiscal
        With loDevolucion.loDocumentoInterno
            Dim loParam As New Dictionary(Of String, Object)
            Dim lcComentarios As String = ""

            '' VENDEDOR/CAJERO/SUBTOTAL/COMENTARIO INICIO
            If CBool(.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
                lcComentarios = "VENDEDOR :" & .pcCodigoVendedor & "(" & .pcNombreVendedor & ")" & vbNewLine
            End If

            If CBool(.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
                lcComentarios = lcComentarios & "CAJERO   :" & .pcCodigoCajero & "(" & .pcNombreCajero & ")" & vbNewLine
            End If

            ' The "detalle_subtotal" value, when present, is added after seller and cashier and
            ' before the configured opening comment.
            If Not String.IsNullOrEmpty(.mDato("detalle_subtotal", "String")) Then
                lcComentarios = lcComentarios & .mDato("detalle_subtotal", "String") & vbNewLine
            End If

            If Not String.IsNullOrEmpty(.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
                lcComentarios = lcComentarios & .mParametro("pcComentarioInicioFacturaFiscal", "String") & vbNewLine
            End If

            ''
            '' Validar un máximo de 40 caracteres ASCII por renglón (incluye espacios).
            ''
            loParam.Clear()
            ' Row numbering, the 45-character data width and the 12-row limit match
            ' mImprimirFacturaFiscal, and the rows go to mAbrirNotaDeCredito.
            Dim lnRenglon As Integer = 1
            Dim lnLongitudMaximaLinea As Integer = 55

            If Not String.IsNullOrEmpty(.pcRifCliente) Then
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), "CI\RIF   :" & Left(.pcRifCliente, lnLongitudMaximaLinea - 10))
                lnRenglon = lnRenglon + 1
            End If

            If Not String.IsNullOrEmpty(.pcNombreCliente) Then
                Dim lcEtiqueta = "NOMBRE   :"
                Dim lcPrimerRenglon = Left(.pcNombreCliente, lnLongitudMaximaLinea - 10)
                Dim lcSegundoRenglon = Mid(.pcNombreCliente, lnLongitudMaximaLinea - 10 + 1, lnLongitudMaximaLinea - 10)
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), lcEtiqueta & lcPrimerRenglon)
                lnRenglon = lnRenglon + 1
                If lcSegundoRenglon.Length > 0 Then
                    loParam.Add("lcLinea" & Format(lnRenglon, "00"), Space(10) & lcSegundoRenglon)
                    lnRenglon = lnRenglon + 1

                End If
            End If

            If Not String.IsNullOrEmpty(.pcDireccionCliente) Then
                Dim lcEtiqueta = "DIRECCIÓN:"
                Dim lcPrimerRenglon = Left(.pcDireccionCliente, lnLongitudMaximaLinea - 10)
                Dim lcSegundoRenglon = Mid(.pcDireccionCliente, lnLongitudMaximaLinea - 10 + 1, lnLongitudMaximaLinea - 10)
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), lcEtiqueta & lcPrimerRenglon)
                lnRenglon = lnRenglon + 1
                If lcSegundoRenglon.Length > 0 Then
                    loParam.Add("lcLinea" & Format(lnRenglon, "00"), Space(10) & lcSegundoRenglon)
                    lnRenglon = lnRenglon + 1
                End If
            End If


            If Not String.IsNullOrEmpty(.pcTelefonoCliente) Then
                loParam.Add("lcLinea" & Format(lnRenglon, "00"), "TELÉFONO :" & Left(.pcTelefonoCliente, lnLongitudMaximaLinea - 10))
                lnRenglon = lnRenglon + 1
            End If

            Dim laComentarios() As String = lcComentarios.Split(New Char() {Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)

            For Each lcLinea As String In laComentarios
                Dim lnLongitud As Integer = lcLinea.Length
                While lnLongitud > 0
                    If lnRenglon > 12 Then
                        Exit While
                    End If

                    Dim lcRenglon As String = Mid(lcLinea, 1, lnLongitudMaximaLinea - 10)
                    lcLinea = Mid(lcLinea, lnLongitudMaximaLinea - 10 + 1)

                    loParam.Add("lcLinea" & Format(lnRenglon, "00"), lcRenglon)

                    lnRenglon = lnRenglon + 1
                    lnLongitud = lcLinea.Length
                End While
            Next lcLinea

            mAbrirNotaDeCredito(loParam)
            ' A rejected header row returns False before any item is sent.
            If Not plComandoValido Then Return False

            '' Los artículos
            loParam.Clear()
            loParam.Add("lnCantidad", 0D)
            loParam.Add("lnPrecio", 0D)
            loParam.Add("lcDescripcion", "")
            loParam.Add("lcCodigoImpuesto", "x")
            loParam.Add("lnPorcentajeImpuesto", 0D)
            loParam.Add("llComentariosAntesArticulo", False)
            loParam.Add("lcComentario1", "")
            ' Each item goes through mRegistrarArticuloNC, which builds "d"-prefixed commands. As
            ' in the invoice, an empty comment removes lcComentario1.
            For lnRenglon = 0 To .paRenglones.Count - 1
                Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento = .paRenglones.Item(lnRenglon)
                loParam("lnCantidad") = loRenglon.pnCantidad
                loParam("lnPrecio") = loRenglon.pnPrecio
                loParam("lcDescripcion") = loRenglon.pcNombreCorto
                loParam("lcCodigoImpuesto") = "x"
                loParam("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
                loParam("llComentariosAntesArticulo") = False
                If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                    loParam("lcComentario1") = loRenglon.poComentario.pcContenido
                Else
                    loParam.Remove("lcComentario1")
                End If
                mRegistrarArticuloNC(loParam)
                If Not plComandoValido Then Return False
            Next lnRenglon

            '' El descuento y recargo global
            If .poDescuento.pnMonto > 0 Then
                loParam.Clear()
                loParam.Add("llEsPorcentaje", True)
                loParam.Add("lnValorDescuento", .poDescuento.pnPorcentaje)
                loParam.Add("llAplicarGlobal", True)
                mAplicarDescuentoNC(loParam)
                If Not plComandoValido Then Return False
                If .poRecargo.pnMonto > 0 Then
                    loParam.Clear()
                    loParam.Add("llEsPorcentaje", False)
                    loParam.Add("lnValorRecargo", .poRecargo.pnMonto)
                    loParam.Add("llAplicarGlobal", True)
                    mAplicarRecargoNC(loParam)
                    If Not plComandoValido Then Return False
                End If
            ElseIf .poRecargo.pnMonto > 0 Then
                loParam.Clear()
                loParam.Add("llEsPorcentaje", True)
                loParam.Add("lnValorRecargo", .poRecargo.pnPorcentaje)
                loParam.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loParam)
                If Not plComandoValido Then Return False
            End If

            '' El número de factura fiscal y datos afectados
            Dim lcDocumentoFiscal As String = ""
            ' When the internal document names the generated document, "#Documento: " followed by
            ' it prints after the subtotal. Otherwise the comment is empty and only "3" is sent.
            If Not String.IsNullOrEmpty(.mDato("documento_generado", "String")) Then
                lcDocumentoFiscal = "#Documento: " & .mDato("documento_generado", "String")
            End If

            ''mImprimir el subtoal
            loParam.Clear()
            loParam.Add("llComentarioAntes", False)
            loParam.Add("lcComentario", lcDocumentoFiscal)
            mImprimirSubTotalNC(loParam)

            If Not plComandoValido Then Return False

            ' Only the first form of payment's code is used, with no amount. With no forms an
            ' empty code is passed, and mAplicarPagoTotalNC falls back to form 1.
            If .paFormasPago.Count > 0 Then
                loParam.Clear()
                loParam.Add("lnFormaPago", .paFormasPago(0).pcForma)
                mAplicarPagoTotalNC(loParam)
                If Not plComandoValido Then Return False
            Else
                loParam.Clear()
                loParam.Add("lnFormaPago", "")
                mAplicarPagoTotalNC(loParam)
                If Not plComandoValido Then Return False
            End If

            ''
            '' Obtenemos valores fiscales y guardamos
            ''
            Dim lcArchivoTemporal As String = Guid.NewGuid.ToString("N") & ".txt"
            Dim lcCarpetaTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

            loParam.Clear()
            loParam.Add("lcDirectorioTemporal", lcCarpetaTemporal)
            loParam.Add("lcArchivoTemporal", lcArchivoTemporal)

            .mGuardarImpresoraFiscal(mObtenerSerialImpresora(loParam))
            ' The number stored is LastCreditNoteNumber padded to eight digits, and the Z number
            ' is the counter plus one, as in the invoice.
            .mGuardarNumeroFiscal(mObtenerUltimaNotaCredito(loParam))
            .mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loParam)) + 1).ToString("0000"))
            .mGuardarFechaFiscal(mObtenerFechaImpresora(loParam).ToString("yyyyMMdd HH:mm:ss.000"))

            Return True
        End With
    End Function

    ''' <summary>
    ''' Same header transmission as mAbrirFacturaFiscal, "i" plus a two-digit index and the filtered
    ''' text. It raises and lowers the credit note flag instead of the invoice flag.
    ''' </summary>
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito
        Dim laLineas As New ArrayList()
        Dim lcLinea As String = ""
        Dim lcNumerLinea As String = ""
        Dim lnUltimaLinea As Integer = -1

        llNotaDeCreditoAbierta = True

        ''
        '' Cargamos las lineas
        ''
        For i As Integer = 1 To 12
            Dim lcIndice As String = "lcLinea" & Format(i, "00")
            If loParametros.ContainsKey(lcIndice) Then
                laLineas.Add(loParametros(lcIndice))
                lnUltimaLinea = i
            Else
                laLineas.Add("")
            End If
        Next

        ''
        '' Abrimos la conexion con la impresora
        ''
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeCredito")
        goServicios.mLog("*******************")

        For lnNumeroLinea As Integer = 0 To lnUltimaLinea
            If lnNumeroLinea = lnUltimaLinea Then Exit Sub

            lcNumerLinea = Format(lnNumeroLinea, "00")
            lcLinea = Me.mValidarCaracteresAdmitidos(laLineas(lnNumeroLinea))

            goServicios.mLog("i" & lcNumerLinea & lcLinea)
            llComandoValido = loImpresora.SendCmd("i" & lcNumerLinea & lcLinea)

            If Not llComandoValido Then
                llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same validation, rounding, 38-character description and comment handling as
    ''' mRegistrarArticuloFF. The command starts with "d" and a digit, "0" for exempt up to "3" for
    ''' rate 3, so 12.5 x 2 at rate 1 sends "d1000000125000002000" plus the description.
    ''' </summary>
    Public Sub mRegistrarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = Me.mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        ''
        '' Validamos la cantidad y el precio para corregir inconvenientes simples.
        '' Si hay algún problema con la cantidad o el precio pueden ser detectados.
        ''
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString)

        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString)

        If (lnPrecio * lnCantidad) > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))

        lnPrecio = Decimal.Round(lnPrecio, 2)
        lnCantidad = Decimal.Round(lnCantidad, 3)

        Dim lcPU As String
        Dim lcQ As String
        Dim laComentarios As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        Dim lcComando As String

        ''
        ''Cargamos los comentarios
        ''
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If

        For lnNumeroLineaComentario As Integer = 1 To 5
            Dim lcIndiceLinea As String = "lcComentario" & lnNumeroLineaComentario.ToString()
            If loParametros.ContainsKey(lcIndiceLinea) Then
                laComentarios.Add(Left(loParametros.Item(lcIndiceLinea), 40))

            End If
        Next

        ''
        '' Convertimos los valores a los formatos de la impresora
        '' (decimal oculto y rellenado a cero, etc).
        ''
        lcPU = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcQ = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        ''
        '' Llenado de espacios a la longitud máxima de la descripción del articulo
        ''
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Select Case lcCodigoImpuesto
            Case "e"
                lcComando = "d0" & lcPU & lcQ & lcDescripcion
            Case "1"
                lcComando = "d1" & lcPU & lcQ & lcDescripcion
            Case "2"
                lcComando = "d2" & lcPU & lcQ & lcDescripcion
            Case "3"
                lcComando = "d3" & lcPU & lcQ & lcDescripcion
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' Position 2 of the tax table holds the digits "0" to "3". The lookup path
                ' therefore yields the same "d0" to "d3" prefixes as the explicit codes above.
                Dim lcCodigoImpuestoRegistrado As Char = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)
                If lcCodigoImpuestoRegistrado = "x" Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                lcComando = "d" & lcCodigoImpuestoRegistrado & lcPU & lcQ & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        If llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        goServicios.mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)
        If llComandoValido AndAlso Not llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    Public Sub mEliminarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    ''' <summary>
    ''' Same "k" command as mAnularUltimoArticuloFF; no flag changes.
    ''' </summary>
    Public Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' Same "7" command as mAnularFacturaFiscal. Only the credit note flag is cleared, and only
    ''' when the printer accepts.
    ''' </summary>
    Public Sub mAnularNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        goServicios.mLog("7")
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
    ''' Identical to mAplicarPagoParcialFF: command "2", two-digit form with fallback to 1, and
    ''' amount rounded to two decimals. mImprimirDevolucionFiscal does not call it.
    ''' </summary>
    Public Sub mAplicarPagoParcialNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC
        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")
        Dim lnFormaPago As Integer = 1

        lnMontoPago = Decimal.Round(lnMontoPago, 2)

        '' Verificamos si se indicó la forma de pago deseada
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros.Item("lnFormaPago")
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        '' Obtener las formas de pago
        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        Dim lcImporte As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")

        goServicios.mLog("2" & lcFormaPago & lcImporte)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcImporte)
    End Sub

    ''' <summary>
    ''' Same form parsing as mAplicarPagoTotalFF, but the command letter is "f", so the default form
    ''' sends "f01". The credit note flag is cleared only when the printer accepts.
    ''' </summary>
    Public Sub mAplicarPagoTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC
        Dim lnFormaPago As Integer = 1

        '' Verificamos si se indicó la forma de pago deseada
        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFormaPago As String = CStr(loParametros.Item("lnFormaPago"))
            If reEntero.IsMatch(lcFormaPago) Then
                lnFormaPago = CInt(lcFormaPago)
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        '' Obtenemos la forma de pago
        Dim forma As String = Format(lnFormaPago, "00")

        goServicios.mLog("f" & forma)
        llComandoValido = loImpresora.SendCmd("f" & forma)

        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        End If
    End Sub

    Public Sub mCerrarNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito

    End Sub

    ''' <summary>
    ''' Same validation, rounding and "p-" or "q-" commands as mAplicarDescuentoFF. Only the global
    ''' subtotal goes through mImprimirSubTotalNC.
    ''' </summary>
    Public Sub mAplicarDescuentoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcComando As String = ""

        ''
        '' Obtener parametros opcionales
        ''
        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        ''
        '' Validamos el valor del descuento y formatesmos el valor
        ''
        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
        Else
            If lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo Then Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
        End If

        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)


        ''
        '' mImprimir el subtotal si necesario
        ''
        If llAplicarGlobal Then
            Dim loParamAux As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loParamAux)
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' mImprimir el comentario, si hubiese antes de aplicar descuento
        ''
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))

        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Aplicar el descuento
        ''
        If llEsPorcentaje Then
            lcComando = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcComando)
            llComandoValido = loImpresora.SendCmd("p-" & lcComando)
        Else
            lcComando = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcComando)
            llComandoValido = loImpresora.SendCmd("q-" & lcComando)
        End If
        If Not llComandoValido Then Exit Sub

        ''
        '' Comentario Despues
        ''
        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            If Not llComandoValido Then Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Same layout and rules as mAplicarRecargoFF.
    ''' </summary>
    Public Sub mAplicarRecargoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcComando As String = ""

        ''
        '' Obtener parametros opcionales
        ''
        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        ''
        '' Validamos el valor del recargo y formatesmos el valor
        ''
        If llEsPorcentaje Then
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
        Else
            If lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo Then Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
        End If

        lnValorRecargo = Decimal.Round(lnValorRecargo, 2)

        ''
        '' mImprimir el subtotal si necesario
        ''
        If llAplicarGlobal Then
            Dim loParamAux As New Dictionary(Of String, Object)


            mImprimirSubTotalNC(loParamAux)
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' mImprimir el comentario, si hubiese antes de aplicar recargo
        ''
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))

        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Aplicar el recargo
        ''
        If llEsPorcentaje Then
            lcComando = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcComando)
            llComandoValido = loImpresora.SendCmd("p+" & lcComando)
        Else
            lcComando = Format(lnValorRecargo, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q+" & lcComando)
            llComandoValido = loImpresora.SendCmd("q+" & lcComando)
        End If

        If Not llComandoValido Then Exit Sub

        ''
        '' Comentario Despues
        ''
        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            If Not llComandoValido Then Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Prints the first non-fiscal line through mImprimirTextoNoFiscal and marks the document open
    ''' only if that line was accepted. When the connection check fails, mImprimirTextoNoFiscal
    ''' returns early with llComandoValido already False, so the flag stays unset.
    ''' </summary>
    Public Sub mAbrirDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirDocumentoNoFiscal")
        goServicios.mLog("*******************")

        Me.mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
        If llComandoValido Then
            llDocumentoNoFiscalAbierto = True
        End If
    End Sub

    Public Sub mImprimirTextoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal
        ' The connection check queries the printer on every line and returns before building the
        ' command when it fails.
        If Not Me.plConexionAbierta Then Exit Sub

        Dim lcD As String = "0" 'Ubicar la impresora
        Dim lcI As String = "0" 'Atributo de impresión

        ''
        '' Obtener el formato o atributo de impresion, si fue indicado
        ''
        If loParametros.ContainsKey("lcFormato") Then
            Dim lcFormato As String = Trim(loParametros.Item("lcFormato"))

            If String.IsNullOrEmpty(lcFormato) Then
                lcFormato = ""
            End If

            ' "n", "c", "nc", "e" and "d" map to "*", "!", "¡", ">" and "$". Any other value, an
            ' empty one, or a missing lcFormato key gives attribute "0". With "e" and text "TOTAL"
            ' the command is "80>TOTAL".
            Select Case lcFormato
                Case "n" 'Normal
                    lcI = "*"
                Case "c" ' Ampliado e/c/resaltado
                    lcI = "!"
                Case "nc" 'Normal Ampliado
                    lcI = "¡"
                Case "e" ' Ampliado
                    lcI = ">"
                Case "d"
                    lcI = "$"
                Case Else
                    lcI = "0"

            End Select

        End If

        '' Enviamos los caracteres que no conocemos
        lcTextoNoFiscal = Me.mValidarCaracteresAdmitidos(lcTextoNoFiscal)

        '' mImprimimos el texto
        llComandoValido = loImpresora.SendCmd("8" & lcD & lcI & lcTextoNoFiscal)
    End Sub


    ''' <summary>
    ''' Same layout as mImprimirTextoNoFiscal with position digit "1", which this class uses to end
    ''' the non-fiscal document. The open flag is cleared only on acceptance. Empty text sends just
    ''' "81" and the attribute, like the "810" in mResetearImpresora.
    ''' </summary>
    Public Sub mCerrarDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal
        If Not Me.plConexionAbierta Then Exit Sub

        Dim lcD As String = "1" 'Ubicar la impresora
        Dim lcI As String = "0" 'Atributo de impresión

        ''
        '' Obtener el formato o atributo de impresion, si fue indicado
        ''
        If loParametros.ContainsKey("lcFormato") Then
            Dim lcFormato As String = Trim(loParametros.Item("lcFormato"))

            If String.IsNullOrEmpty(lcFormato) Then
                lcFormato = ""
            End If

            Select Case lcFormato
                Case "n" 'Normal
                    lcI = "*"
                Case "c" ' Ampliado e/c/resaltado
                    lcI = "!"
                Case "nc" 'Normal Ampliado
                    lcI = "¡"
                Case "e" ' Ampliado
                    lcI = ">"
                Case "d"
                    lcI = "$"
                Case Else
                    lcI = "0"
            End Select
        End If

        '' Enviamos los caracteres que no conocemos
        lcTextoNoFiscal = Me.mValidarCaracteresAdmitidos(lcTextoNoFiscal)

        '' Cerramos el documento No Fiscal
        llComandoValido = loImpresora.SendCmd("8" & lcD & lcI & lcTextoNoFiscal)
        If llComandoValido Then
            llDocumentoNoFiscalAbierto = False
        End If
    End Sub

    ''' <summary>
    ''' Both keys are required, and a missing one throws before any command is sent. A detailed
    ''' closure sends "I0X", otherwise "I1X"; "X1X" follows only when llBorrarLuegoDeImprimir is
    ''' set. plComandoValido is False when either command is rejected.
    ''' </summary>
    Public Sub mImprimirCierreX(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
        Dim llCierreDetallado As Boolean = CBool(loParametros.Item("llCierreDetallado"))
        Dim llBorrarLuegoDeImprimir As Boolean = CBool(loParametros.Item("llBorrarLuegoDeImprimir"))
        Dim lcTipoCierre As String

        If llCierreDetallado Then
            lcTipoCierre = "0"
        Else
            lcTipoCierre = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcTipoCierre & "X")

        If llBorrarLuegoDeImprimir Then
            llComandoValido = loImpresora.SendCmd("X1X") AndAlso llComandoValido
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as mImprimirCierreX with "Z": "I0Z" when detailed, "I1Z" otherwise, then "X1Z"
    ''' when llBorrarLuegoDeImprimir is set. Both keys are required. SendCmd sits left of AndAlso,
    ''' so the second command always runs when requested and a rejection of either leaves
    ''' llComandoValido False.
    ''' </summary>
    Public Sub mImprimirCierreZ(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ
        Dim llCierreDetallado As Boolean = CBool(loParametros.Item("llCierreDetallado"))
        Dim llBorrarLuegoDeImprimir As Boolean = CBool(loParametros.Item("llBorrarLuegoDeImprimir"))

        Dim lcTipoCierre As String

        If llCierreDetallado Then
            lcTipoCierre = "0"
        Else
            lcTipoCierre = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcTipoCierre & "Z")

        If llBorrarLuegoDeImprimir Then
            llComandoValido = loImpresora.SendCmd("X1Z") AndAlso llComandoValido
        End If
    End Sub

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


    ''' <summary>
    ''' Dates are sent as a literal "0" plus yyMMdd, seven characters each, so the command is "Rf"
    ''' followed by 14 digits for the start and end dates. Both keys are required and must hold Date
    ''' values.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
        Dim ldDesdeFecha As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros.Item("ldHastaFecha")
        Dim lcDesdeFecha As String
        Dim lcHastaFecha As String

        lcDesdeFecha = ldDesdeFecha.ToString("0yyMMdd")
        lcHastaFecha = ldHastaFecha.ToString("0yyMMdd")

        llComandoValido = loImpresora.SendCmd("Rf" & lcDesdeFecha & lcHastaFecha)
    End Sub

    ''' <summary>
    ''' Accepts seven digits, or eight with a leading zero that is dropped, so "00001234" becomes
    ''' "0001234". Anything else throws before sending, so a short number such as "1234" must be
    ''' padded by the caller. The command is "RF" plus both seven-digit numbers.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero
        Dim lcDesdeFactura As String = CType(loParametros.Item("lcDesdeFactura"), String).Trim
        Dim lcHastaFactura As String = CType(loParametros.Item("lcHastaFactura"), String).Trim

        If Regex.IsMatch(lcDesdeFactura,
                         "^0[0-9]{7}$") Then
            lcDesdeFactura = Microsoft.VisualBasic.Right(lcDesdeFactura,
                                                         7)
        End If
        If Regex.IsMatch(lcHastaFactura,
                         "^0[0-9]{7}$") Then
            lcHastaFactura = Microsoft.VisualBasic.Right(lcHastaFactura,
                                                         7)
        End If
        ' Validar que ambos parametros sean validos
        If Not Regex.IsMatch(lcDesdeFactura,
                             "^[0-9]{7}$") Then
            Throw New Exception("El parámetro 'Factura de Inicio' debe tener exactamente 7 dígitos: '" & lcDesdeFactura & "'.")
        End If

        If Not Regex.IsMatch(lcHastaFactura,
                             "^[0-9]{7}$") Then
            Throw New Exception("El parámetro 'Factura de Fin' debe tener exactamente 7 dígitos: '" & lcHastaFactura & "'.")
        End If

        llComandoValido = loImpresora.SendCmd("RF" & lcDesdeFactura & lcHastaFactura)
    End Sub

    ''' <summary>
    ''' Same date encoding as mReimprimirFacturaFiscalFecha, with prefix "Rc".
    ''' </summary>
    Public Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
        Dim ldDesdeFecha As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros.Item("ldHastaFecha")
        Dim lcDesdeFecha As String
        Dim lcHastaFecha As String

        lcDesdeFecha = ldDesdeFecha.ToString("0yyMMdd")
        lcHastaFecha = ldHastaFecha.ToString("0yyMMdd")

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

    ''' <summary>
    ''' Reads the Z counter from the printer's S1 data and passes it unpadded, so counter 42 is
    ''' requested as "42" and padding happens in mLeerCierreDiaPorNumero.
    ''' </summary>
    Public Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        Dim lnNumeroCierreZ As Integer = loEstatusConsulta.DailyClosureCounter

        Return Me.mLeerCierreDiaPorNumero(lnNumeroCierreZ.ToString())
    End Function

    ''' <summary>
    ''' Uploads the report for one Z number into a temporary file, reads and deletes it, then parses
    ''' labelled lines into a goDatosCierre. Amounts are summed across matching lines and parsed
    ''' with the es-VE culture, period for thousands and comma for decimals, so "1.234,56" reads as
    ''' 1234.56. An empty or very short report returns only the serial, the bracketed number and the
    ''' current time.
    ''' </summary>
    Public Function mLeerCierreDiaPorNumero(lcNumeroCierreZ As String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero
        ' The file name joins the temporary folder, "/~", the first 10 characters of an upper-case
        ' GUID and "-Z1.txt", so each call uses a new file.
        Dim lcArchivoTemp As String = goConfiguracion.mObtenerCarpetaTemporal() & "/~" & Guid.NewGuid.ToString("N").ToUpper().Substring(0, 10)
        Dim lcArchivo As String = lcArchivoTemp & "-Z1.txt"
        Dim loCultura As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("es-VE")

        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' The serial comes from the same S1 query used by mObtenerSerialImpresora and is filled in
        ' even when the report turns out empty.
        Dim lcNumeroSerial As String = loEstatusConsulta.RegisteredMachineNumber
        Dim lcComando As String

        Dim loDevolver As New goDatosCierre()
        loDevolver.pcImpresora = lcNumeroSerial

        '' Se debe colocar el numero de documento con 4 digitos
        If lcNumeroCierreZ.Length > 4 Then
            loDevolver.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loDevolver.pcDocumento = Microsoft.VisualBasic.Right("0000" & lcNumeroCierreZ, 4)
        End If

        ' The command needs seven digits for both the first and the last closure. "42" becomes
        ' "0000042", and the command is "U4Z00000420000042", a range of one closure.
        If lcNumeroCierreZ.Length > 7 Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            lcNumeroCierreZ = Microsoft.VisualBasic.Right("0000000" & lcNumeroCierreZ, 7)
        End If



        '' Se lee el cierre X1Z, el cual no le ocasiona una reposición de memoria, al ser un
        '' cierre físico y no imprimirse.
        lcComando = "U4Z" & lcNumeroCierreZ & lcNumeroCierreZ
        ' UploadReportCmd writes the report to lcArchivo; the file is read whole and deleted
        ' before any parsing starts.
        loImpresora.UploadReportCmd(lcComando, lcArchivo)
        Dim lcContenidoX1 As String = My.Computer.FileSystem.ReadAllText(lcArchivo)
        My.Computer.FileSystem.DeleteFile(lcArchivo)
        ' Removing LF and splitting on CR handles both CRLF and CR-only line ends. A file using
        ' only LF ends up as one single line.
        lcContenidoX1 = lcContenidoX1.Replace(vbLf, "")

        '' En el cierre X1Z, la información es condensada, por lo que solo se
        '' imprime 1 cierre Z, incluso si fueron varios.
        If String.IsNullOrWhiteSpace(lcContenidoX1) OrElse lcContenidoX1.Length < 3 Then
            ' Fewer than three characters after removing LF counts as no data. The number is
            ' wrapped in brackets, for example "[0042]", and the date is the computer's current
            ' time.
            loDevolver.pcDocumento = "[" & loDevolver.pcDocumento & "]"
            loDevolver.pdFecha = Date.Now
            Return loDevolver
        End If

        '' Variables auxiliares para el procesamiento
        Dim laLineas As String()
        Dim lcLineaX1 As String
        Dim lcTexto As String
        Dim llNuevoX1 As Boolean

        laLineas = lcContenidoX1.Split(vbCr)
        llNuevoX1 = True

        ' Each line is matched by prefix, ignoring case, in the order below. Only the first FECHA
        ' line sets the date, because llNuevoX1 turns False after it.
        For Each lcLineaX1 In laLineas
            If llNuevoX1 AndAlso lcLineaX1.StartsWith("FECHA",
                                                      StringComparison.InvariantCultureIgnoreCase) Then
                ' The date comes from characters 8 to 17 read as dd?MM?yyyy, where the separators
                ' at positions 3 and 6 of that slice are ignored. The time comes from the last
                ' five characters read as HH?mm, and seconds are set to 0. Integer.Parse throws on
                ' a line that does not fit these positions.
                lcTexto = Mid(lcLineaX1, 8, 10)
                Dim lnAnio = Integer.Parse(Microsoft.VisualBasic.Right(lcTexto, 4))
                Dim lnMes = Integer.Parse(Mid(lcTexto, 4, 2))
                Dim lnDia = Integer.Parse(Microsoft.VisualBasic.Left(lcTexto, 2))
                lcTexto = Microsoft.VisualBasic.Right(lcLineaX1, 5)
                Dim lnHora = Integer.Parse(Microsoft.VisualBasic.Left(lcTexto, 2))
                Dim lnMinuto = Integer.Parse(Microsoft.VisualBasic.Right(lcTexto, 2))
                loDevolver.pdFecha = New Date(lnAnio, lnMes, lnDia, lnHora, lnMinuto, 0)
                llNuevoX1 = False
            ElseIf lcLineaX1.StartsWith("EFECTIVO",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                ' Mid is 1-based and LastIndexOf 0-based, so adding 2 takes the text after the
                ' last space: "EFECTIVO    1.234,56" yields "1.234,56". Every branch below
                ' extracts its value the same way.
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnBrutoEfectivo += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("DEBITO",
                                        StringComparison.InvariantCultureIgnoreCase) _
                OrElse lcLineaX1.StartsWith("CREDITO",
                                            StringComparison.InvariantCultureIgnoreCase) _
                OrElse lcLineaX1.StartsWith("TARJETA",
                                            StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                ' Debit, credit and card lines all add into pnBrutoTarjeta, so their separate
                ' totals are not kept.
                loDevolver.pnBrutoTarjeta += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("CHEQUE",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnBrutoCheque += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("EXENTO",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnFactura_Exento += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("TTL IVA VTA",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnFactura_Iva += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("ULT.FACTURA",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                ' The last invoice and last credit note numbers keep the text as printed, and a
                ' later matching line replaces an earlier one.
                loDevolver.pcFactura_Ultima = lcTexto
            ElseIf lcLineaX1.StartsWith("#FACD",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                ' Counts are assigned, not added, so a repeated line replaces the earlier count,
                ' while money amounts keep accumulating.
                loDevolver.pnFactura_Cantidad = Integer.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("TTL NC",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                ' "TTL IVA NC" does not begin with "TTL NC", and "TTL IVA VTA" is tested first, so
                ' each total reaches its own field.
                loDevolver.pnNcr_Bruto += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("TTL IVA NC",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnNcr_Iva += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("ULT.NOTA.CREDITO",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pcNcr_Ultima = lcTexto
            ElseIf lcLineaX1.StartsWith("#NCD",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnNcr_Cantidad = Integer.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("AJ.EXENTO",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                ' Exempt and taxable-base adjustments both add into pnDescuento, and the tax on
                ' adjustments goes to pnIvaDescuento. The "AJ." prefix keeps these apart from the
                ' plain "EXENTO" line above.
                loDevolver.pnDescuento += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("AJ.BI",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnDescuento += Decimal.Parse(lcTexto, loCultura)
            ElseIf lcLineaX1.StartsWith("AJ.IVA",
                                        StringComparison.InvariantCultureIgnoreCase) Then
                lcTexto = Mid(lcLineaX1, lcLineaX1.LastIndexOf(" "c) + 2)
                loDevolver.pnIvaDescuento += Decimal.Parse(lcTexto, loCultura)
            End If
        Next lcLineaX1

        Return loDevolver
    End Function

    Public Function mConectarImpresora(lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        ' The port stays stored even when the connection attempt fails.
        Me.pcPuertoImpresora = lcPuerto
        Return Me.mConectarImpresoraAuto()
    End Function

    ''' <summary>
    ''' Returns False without touching the printer when no port is set. The first call creates the
    ''' Tfhka object and opens the port, and later calls close and reopen that same object. The tax
    ''' table in laCodigoImpuestoRegistrado belongs to this class, so it survives reconnects. Any
    ''' exception from opening the port or from the status check becomes False.
    ''' </summary>
    Public Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto
        If String.IsNullOrWhiteSpace(pcPuertoImpresora) Then Return False

        Try
            ''
            '' Verificamos si ya la consulta está definida
            If loImpresora Is Nothing Then
                loImpresora = New Tfhka()

                ''
                '' Solo asignar valores si no dió error
                If Not loImpresora Is Nothing Then
                    loImpresora.OpenFpCtrl(pcPuertoImpresora)
                End If
            Else
                ''
                '' Cerramos la condición previa
                loImpresora.CloseFpCtrl()

                ''
                '' La volvemos a abrir
                loImpresora.OpenFpCtrl(pcPuertoImpresora)
            End If

            ''
            '' Verificamos si está creada y se encuentra
            '' en estatus correcto para usar
            ''
            Return loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter()

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
        ''
        '' Solo cerrar si fue creada y asignada
        '' correctamente. Evitamos el error de tratar de limpiar
        '' un objeto Nothing.
        If Not loImpresora Is Nothing Then
            ' The object is kept after closing, so a later mConectarImpresoraAuto takes its reopen
            ' path and plConexionAbierta still queries this instance.
            loImpresora.CloseFpCtrl()
        End If
    End Sub

    Public Sub mAvanzarPapel(lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel
    End Sub

    Public Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel
    End Sub

    Public Sub mAbrirGaveta(lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta
    End Sub

    ''' <summary>
    ''' Sends "7", then a non-fiscal line "800" with fixed text, then "810" with no text, without
    ''' using mAbrirDocumentoNoFiscal. Each answer overwrites llComandoValido, so only the last one
    ''' remains, and no open-document flag is changed.
    ''' </summary>
    Public Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora
        llComandoValido = loImpresora.SendCmd("7")
        llComandoValido = loImpresora.SendCmd("800Comprobante de reseteo de Impresora Fiscal")
        llComandoValido = loImpresora.SendCmd("810")
    End Sub

    ''' <summary>
    ''' Returns a copy in which code points 32 to 127 pass unchanged and acute-accented vowels are
    ''' kept. Other accented vowels lose their accent, cedillas become c or C, ordinal marks become
    ''' "*", and the acute accent sign becomes an apostrophe. Every other character becomes "?", so
    ''' "Peña" becomes "Pe?a". Header rows, item descriptions and non-fiscal text all pass through
    ''' it.
    ''' </summary>
    Public Function mValidarCaracteresAdmitidos(
                                                lcCadena As String,
                                                Optional lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos
        Dim loNuevaCadena As New StringBuilder()

        For Each vcCaracter As Char In lcCadena

            Dim lnValor As Integer = AscW(vcCaracter)

            '' Si es menor que 32 o mayor que 127, no es de los caracteres admitidos por 
            '' la impresora
            If lnValor >= 32 AndAlso lnValor <= 127 Then
                loNuevaCadena.Append(vcCaracter)
            Else
                Select Case vcCaracter
                    Case "ç"c : loNuevaCadena.Append("c") 'c con cedilla
                    Case "Ç"c : loNuevaCadena.Append("C") 'c con cedilla mayúscula
                    Case "Á"c, "É"c, "Í"c, "Ó"c, "Ú"c, "á"c, "é"c, "í"c, "ó"c, "ú"c : loNuevaCadena.Append(vcCaracter)
                    Case "ù"c, "û"c, "ü"c : loNuevaCadena.Append("u")
                    Case "Ù"c, "Û"c, "Ü"c : loNuevaCadena.Append("U")
                    Case "ò"c, "ô"c, "ö"c : loNuevaCadena.Append("o")
                    Case "Ò"c, "Ô"c, "Ö"c : loNuevaCadena.Append("O")
                    Case "ì"c, "î"c, "ï"c : loNuevaCadena.Append("i")
                    Case "Ì"c, "Î"c, "Ï"c : loNuevaCadena.Append("I")
                    Case "è"c, "ê"c, "ë"c : loNuevaCadena.Append("e")
                    Case "È"c, "Ê"c, "Ë"c : loNuevaCadena.Append("E")
                    Case "à"c, "â"c, "ä"c, "å"c : loNuevaCadena.Append("a")
                    Case "À"c, "Â"c, "Ä"c, "Å"c : loNuevaCadena.Append("A")
                    Case "ª"c, "º"c : loNuevaCadena.Append("*")
                    ' The backquote and the apostrophe already fall within 32 to 127, so only "´"
                    ' actually reaches this case.
                    Case "´"c, "`"c, "'"c : loNuevaCadena.Append("'") 'Apostrofos
                    Case Else : loNuevaCadena.Append("?")
                End Select
            End If
        Next
        Return loNuevaCadena.ToString()
    End Function

    Public Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' LastInvoiceNumber from the S1 data, zero-padded to eight digits; the dictionary argument
        ' is not read.
        Return loEstatusConsulta.LastInvoiceNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' Same S1 query as mObtenerUltimaFactura, returning the last credit note number padded to
        ' eight digits.
        Return loEstatusConsulta.LastCreditNoteNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' Same S1 query, returning the last non-fiscal document number padded to eight digits.
        Return loEstatusConsulta.LastNonFiscalDocNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' Z counter padded to four digits, so 42 gives "0042". The document methods add one to
        ' this value before storing it.
        Return loEstatusConsulta.DailyClosureCounter.ToString("0000")
    End Function

    Public Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' Serial as the library reports it, with no padding or trimming applied.
        Return loEstatusConsulta.RegisteredMachineNumber
    End Function

    Public Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As Date Implements giFiscalGenerica.mObtenerFechaImpresora
        ''
        '' Obtenemos los datos
        Dim loEstatusConsulta As TfhkaNet.[IF].VE.S1PrinterData = Me.loImpresora.GetS1PrinterData()
        ' The printer's own clock, not the computer's, is what the document methods store as the
        ' fiscal date.
        Return loEstatusConsulta.CurrentPrinterDateTime
    End Function

    ''' <summary>
    ''' The name gives integer plus decimal digits of the price. Without the point the price field
    ''' is 10 digits for "9+1", "10+0" and the default, 14 for "12+2" and 16 for "14+2". The default
    ''' case sets a 12-digit payment field, the same as the initial value.
    ''' </summary>
    Public Sub mCofigurarFormatoPrecio(lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio
        Select Case lcFormatoPrecio
            Case "9+1"
                lc_Formato_PU = "000000000.0"
                ln_PU_Maximo = 999999999.9D
                lcFormato_FormaPago = "00000000000.0"
            Case "10+0"
                lc_Formato_PU = "0000000000"
                ln_PU_Maximo = 9999999999D
                lcFormato_FormaPago = "000000000000"
            Case "12+2"
                lc_Formato_PU = "000000000000.00"
                ln_PU_Maximo = 999999999999.99D
                lcFormato_FormaPago = "0000000000.00"
            Case "14+2"
                lc_Formato_PU = "00000000000000.00"
                ln_PU_Maximo = 99999999999999.99D
                lcFormato_FormaPago = "000000000000000.00"

                ' "14+2" is the only case that also widens the quantity, to 2147483.647 with a
                ' 17-digit field once the point is removed. No case sets the quantity back, so a
                ' later call with another format keeps the wider quantity.
                ln_CantidadMaxima = 2147483.647D
                lc_FormatoCantidad = "00000000000000.000"
            Case Else
                ' 9+2
                lc_Formato_PU = "00000000.00"
                ln_PU_Maximo = 99999999.99D
                lcFormato_FormaPago = "0000000000.00"
        End Select
    End Sub

    ''' <summary>
    ''' Maps a tax percentage to the single-character code the printer expects, loading the table on
    ''' first use. llImpuestoFactura picks invoice codes at positions 0 and 1 or credit note codes
    ''' at 2 and 3, and llRegistrarArticulo picks the registration code over the alternate one. For
    ''' 16 registered as rate 1, invoice registration gives "!", invoice deletion "¡" and credit
    ''' note registration "1". An unknown percentage returns "x", which callers turn into an
    ''' exception.
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(
                                            lnPorcentajeImpuesto As Decimal,
                                            llImpuestoFactura As Boolean,
                                            llRegistrarArticulo As Boolean) As Char
        ''
        '' Validamos un arreglo con los códigos de impuesto registrados
        ''
        '' Comprobamos cuales impuestos estan registrados en las listas de (1)IIVA, 
        '' (2)IVAD o (3)IVAG de la impresora fiscal
        ''
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            Dim lcNombreArchivo As String = Guid.NewGuid.ToString("N").ToUpper() & ".txt"
            Dim loStatus1 As TfhkaNet.[IF].VE.S3PrinterData = loImpresora.GetS3PrinterData()

            loImpresora.UploadStatusCmd("S3", lcNombreArchivo)

            '' Exento
            laCodigoImpuestoRegistrado.Add(
                                           0D,
                                           New Char() {ChrW(&H20), ChrW(&HA0), Chr(48), Chr(48)}
                                          )

            '' Impuesto 1
            Dim lnPorcentaje As Decimal = CDec(loStatus1.Tax1)
            ' A rate equal to one already added keeps the earlier codes. If rates 1 and 2 are both
            ' 16, rate 2's codes are never returned.
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentaje) Then
                laCodigoImpuestoRegistrado.Add(
                                                lnPorcentaje,
                                                New Char() {Chr(&H21), "¡"c, Chr(49), Chr(49)}
                                              )
            End If

            '' Impuesto 2
            lnPorcentaje = CDec(loStatus1.Tax2)
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentaje) Then
                laCodigoImpuestoRegistrado.Add(
                                                lnPorcentaje,
                                                New Char() {Chr(&H22), "¢"c, Chr(50), Chr(50)}
                                               )
            End If

            '' Impuesto 3
            lnPorcentaje = CDec(loStatus1.Tax3)
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentaje) Then
                laCodigoImpuestoRegistrado.Add(
                                                lnPorcentaje,
                                                New Char() {Chr(&H23), "£"c, Chr(51), Chr(51)}
                                               )
            End If
        End If

        ' Decimal keys compare by value, so 16 and 16.00 find the same entry.
        If laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto) Then
            If llImpuestoFactura Then
                If llRegistrarArticulo Then
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(0)
                End If
                Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(1)
            End If
            If llRegistrarArticulo Then
                Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(2)
            End If
            Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(3)
        End If

        Return "x"c
    End Function

    ''' <summary>
    ''' Returns the registered tax percentages, exempt 0 included, building the shared table from an
    ''' S3 status file when it is empty. If the file does not appear, an empty array is returned and
    ''' the table stays empty, so the next call or mObtenerCodigoImpuesto tries again.
    ''' </summary>
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        Dim laImpuesto As Decimal() = New Decimal() {}

        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            Dim lcArchivoTemporal As String = Guid.NewGuid.ToString("N").ToUpper() & ".txt"
            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)
            ' The file name has no folder, so both the upload and File.Exists use the process's
            ' current directory.
            If File.Exists(lcArchivoTemporal) Then
                Dim loLector As StreamReader = File.OpenText(lcArchivoTemporal)
                Dim lcLineaS3 As String
                lcLineaS3 = loLector.ReadToEnd
                loLector.Close()
                ' Variables de uso temporal para almacenar el porcentaje de impuesto
                Dim Tiva0 As Decimal
                ' Each rate is four characters starting at positions 4, 9 and 14 of the file, read
                ' as hundredths, so "1600" becomes 16. Decimal.Parse uses the current culture and
                ' throws on non-numeric text.
                Dim Tiva1 As Decimal = Decimal.Parse(Mid(lcLineaS3, 4, 4)) / 100
                Dim Tiva2 As Decimal = Decimal.Parse(Mid(lcLineaS3, 9, 4)) / 100
                Dim Tiva3 As Decimal = Decimal.Parse(Mid(lcLineaS3, 14, 4)) / 100

                System.IO.File.Delete(lcArchivoTemporal)

                '' Exento
                laCodigoImpuestoRegistrado.Add(
                                               Tiva0,
                                               New Char() {Chr(&H20), ChrW(&HA0), Chr(48), Chr(48)}
                                              )
                '' Impuesto 1
                If Not laCodigoImpuestoRegistrado.ContainsKey(Tiva1) Then
                    laCodigoImpuestoRegistrado.Add(
                                                    Tiva1,
                                                    New Char() {Chr(&H21), "¡"c, Chr(49), Chr(49)}
                                                  )
                End If
                '' Impuesto 2
                If Not laCodigoImpuestoRegistrado.ContainsKey(Tiva2) Then
                    laCodigoImpuestoRegistrado.Add(
                                               Tiva2,
                                               New Char() {Chr(&H22), "¢"c, Chr(50), Chr(50)}
                                              )
                End If
                '' Impuesto 3
                If Not laCodigoImpuestoRegistrado.ContainsKey(Tiva3) Then
                    laCodigoImpuestoRegistrado.Add(
                                               Tiva3,
                                               New Char() {Chr(&H23), "£"c, Chr(51), Chr(51)}
                                              )
                End If
            Else
                Return laImpuesto
            End If

        End If

        ''
        '' Se reutiliza la variable
        ReDim laImpuesto(laCodigoImpuestoRegistrado.Keys.Count - 1)
        ' The array is sized to the number of keys and filled with them, so its length is one for
        ' exempt plus each distinct printer rate.
        laCodigoImpuestoRegistrado.Keys.CopyTo(laImpuesto, 0)

        Return laImpuesto
    End Function

End Class
