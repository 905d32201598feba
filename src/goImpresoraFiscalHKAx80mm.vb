' Drives a TfhkaNet fiscal printer through the giFiscalGenerica interface by turning
' goDocumentoFiscal invoices, debit notes and credit notes into the printer's text commands, which
' are sent with SendCmd and logged through goServicios. The three document methods follow a fixed
' order: open with header lines, register each item, apply a discount or surcharge, print the
' subtotal, apply payments, close, and then read the printer's counters back into the internal
' document. The command methods store SendCmd's result in llComandoValido, and the document
' methods read it through plComandoValido after each step up to the close, returning False at the
' first rejection. The open-document flags, the tax-code cache and the number layouts chosen by
' mCofigurarFormatoPrecio are instance state shared by all methods. loImpresora exists only after
' mConectarImpresora or mConectarImpresoraAuto, so one of them must run before any command.
Imports System.Text.RegularExpressions
Imports TfhkaNet.IF.VE

Partial Public Class goImpresoraFiscalHKAx80mm
    Implements giFiscalGenerica
    '<Definiciones Recurrentes por Marca de Impresora>
    Private lcPuertoImpresora As String
    ''' <summary>
    ''' Open-document flags. The fiscal open methods set their flag before sending anything and
    ''' clear it when a header command is rejected; the total-payment and cancel methods clear it
    ''' only when the printer accepts the command. The non-fiscal flag is set only after the first
    ''' text is accepted. plAlgunDocumentoAbierto ORs all four.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    Private llNotaDeDebitoAbierta As Boolean = False
    Private llNotaDeCreditoAbierta As Boolean = False
    Private llDocumentoNoFiscalAbierto As Boolean = False
    ''' <summary>
    ''' Holds the result of the most recent command, or of the connection test in plConexionAbierta.
    ''' It starts True, so a check made before any command passes. Each command overwrites it,
    ''' except the closure methods, which combine two results with AndAlso.
    ''' </summary>
    Private llComandoValido As Boolean = True
    ''' <summary>
    ''' Stays Nothing until mConectarImpresoraAuto creates it. The methods that send or query use it
    ''' without a Nothing check, so calling them earlier raises a NullReferenceException.
    ''' </summary>
    Private loImpresora As TfhkaNet.IF.VE.Tfhka
    Private llConeccionActiva As Boolean
    ''' <summary>
    ''' Cache from tax percentage to four command characters: index 0 registers an item on an
    ''' invoice, 1 deletes one on an invoice, 2 is the tax digit used by debit and credit note
    ''' items, and 3 is the other note column. Whichever of mObtenerCodigoImpuesto or
    ''' mObtenerImpuestosRegistrados runs first fills it, and it is rebuilt only while it is Nothing
    ''' or empty.
    ''' </summary>
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())
    ''' <summary>
    ''' Descriptions are padded with spaces or cut to exactly this length, so every item command has
    ''' the same size: one prefix, ten price digits, eight quantity digits and these 38 characters
    ''' with the default layouts.
    ''' </summary>
    Private Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 38  ' Nota: se deja uno de 'holgura'
    ''' <summary>
    ''' 99999999 / 1000 gives 99999.999, the largest quantity that fits the five integer and three
    ''' decimal digits of lc_FormatoCantidad. Only the 14+2 price layout in mCofigurarFormatoPrecio
    ''' widens it.
    ''' </summary>
    Private ln_CantidadMaxima As Decimal = 99999999 / 1000
    ''' <summary>
    ''' Quantity layout. Once the point is removed, 2.5 becomes "00002500": eight digits, the last
    ''' three being decimals.
    ''' </summary>
    Private lc_FormatoCantidad As String = "00000.000"
    ''' <summary>
    ''' Single limit used for the unit price, for quantity times price, and for fixed-amount
    ''' discounts and surcharges. mCofigurarFormatoPrecio changes it together with lc_Formato_PU.
    ''' </summary>
    Private ln_PU_Maximo As Decimal = 99999999.99D
    ''' <summary>
    ''' Price layout. 12.5 formats as "00000012.50" and is sent as "0000001250" once the point is
    ''' removed, ten digits with two implied decimals.
    ''' </summary>
    Private lc_Formato_PU As String = "00000000.00"
    ''' <summary>
    ''' Amount layout for invoice partial payments. The default branch of mCofigurarFormatoPrecio
    ''' replaces it with the wider "0000000000.00", so after that call the payment amount has twelve
    ''' digits instead of ten.
    ''' </summary>
    Private lcFormato_FormaPago As String = "00000000.00"
    ''' <summary>
    ''' Payment form codes outside 1 to 24 are replaced by form 1 in all five payment methods, as
    ''' are codes that are not plain digits.
    ''' </summary>
    Private Const KN_FORMA_PAGO_MINIMA As Integer = 1
    Private Const KN_FORMA_PAGO_MAXIMA As Integer = 24
    ''' <summary>
    ''' Only ASCII digits match, so an empty or non-numeric payment code keeps the default 1 in
    ''' the payment methods.
    ''' </summary>
    Private Shared reEntero As New Regex("^[0-9]+$", RegexOptions.Compiled)

    Public Property pcPuertoImpresora As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return lcPuertoImpresora
        End Get
        Set(value As String)
            lcPuertoImpresora = value
        End Set
    End Property

    ''' <summary>
    ''' True while any invoice, debit note, credit note or non-fiscal document is marked open.
    ''' </summary>
    Public ReadOnly Property plAlgunDocumentoAbierto As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            Return plFacturaFiscalAbierta OrElse plDocumentoNoFiscalAbierto OrElse plNotaDeCreditoAbierta OrElse plNotaDeDebitoAbierta
        End Get
    End Property

    Public Property plComandoValido As Boolean Implements giFiscalGenerica.plComandoValido
        Get
            Return llComandoValido
        End Get
        Set(value As Boolean)
            llComandoValido = value
        End Set
    End Property

    ''' <summary>
    ''' Queries the printer on every read instead of caching a state, so each use costs a round
    ''' trip.
    ''' </summary>
    Public ReadOnly Property plConexionAbierta As Boolean Implements giFiscalGenerica.plConexionAbierta
        Get
            Dim llResultado As Boolean

            If loImpresora Is Nothing Then
                Return False
            Else
                ' AndAlso skips CheckFPrinter when the port is already reported closed.
                llResultado = loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter()
            End If

            If (llResultado = False) Then
                ' A failed check also marks the last command as invalid. This is why the
                ' non-fiscal print methods report failure through plComandoValido even when they
                ' exit without sending.
                plComandoValido = False
            End If

            Return llResultado
        End Get
    End Property

    ''' <summary>
    ''' The capability flags are constants. All the invoice and debit-note flags report True. The
    ''' credit-note comment, subtotal, partial-payment, discount and surcharge flags report False,
    ''' and among the reprint flags only Cierre X reports False.
    ''' </summary>
    Public ReadOnly Property plPermiteDocumentoNoFiscal As Boolean Implements giFiscalGenerica.plPermiteDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plDocumentoNoFiscalAbierto As Boolean Implements giFiscalGenerica.plDocumentoNoFiscalAbierto
        Get
            Return llDocumentoNoFiscalAbierto
        End Get
    End Property

    Public ReadOnly Property plPermiteFacturaFiscal As Boolean Implements giFiscalGenerica.plPermiteFacturaFiscal
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plFacturaFiscalAbierta As Boolean Implements giFiscalGenerica.plFacturaFiscalAbierta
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

    Public ReadOnly Property plPermiteNotaDeDebito As Boolean Implements giFiscalGenerica.plPermiteNotaDeDebito
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plNotaDeDebitoAbierta As Boolean Implements giFiscalGenerica.plNotaDeDebitoAbierta
        Get
            Return llNotaDeDebitoAbierta
        End Get
    End Property

    Public ReadOnly Property plPermiteComentarioArticuloND As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloND
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteSubTotalND As Boolean Implements giFiscalGenerica.plPermiteSubTotalND
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermitePagoParcialND As Boolean Implements giFiscalGenerica.plPermitePagoParcialND
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteDescuentoGlobalND As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalND
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteRecargoGlobalND As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalND
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteNotaDeCredito As Boolean Implements giFiscalGenerica.plPermiteNotaDeCredito
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plNotaDeCreditoAbierta As Boolean Implements giFiscalGenerica.plNotaDeCreditoAbierta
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

    Public ReadOnly Property plPermiteLeerCierreX As Boolean Implements giFiscalGenerica.plPermiteLeerCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerCierreZ As Boolean Implements giFiscalGenerica.plPermiteLeerCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteImprimirReporteFechaCierreX As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteFechaCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteImprimirReporteFechaCierreZ As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteFechaCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteFechaCierreX As Boolean Implements giFiscalGenerica.plPermiteLeerReporteFechaCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteFechaCierreZ As Boolean Implements giFiscalGenerica.plPermiteLeerReporteFechaCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteImprimirReporteNumeroCierreX As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteNumeroCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteImprimirReporteNumeroCierreZ As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteNumeroCierreZ
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteNumeroCierreX As Boolean Implements giFiscalGenerica.plPermiteLeerReporteNumeroCierreX
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property plPermiteLeerReporteNumeroCierreZ As Boolean Implements giFiscalGenerica.plPermiteLeerReporteNumeroCierreZ
        Get
            Return True
        End Get
    End Property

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

    Public Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        ' Requires a connected loImpresora. The message has two lines: "Error" followed by the
        ' error code and description, then "Estado" followed by the status code and description,
        ' separated by CRLF.
        Dim loEstatus As TfhkaNet.IF.PrinterStatus = loImpresora.GetPrinterStatus()
        Dim lcMensaje As String = String.Format("Error{0}: {1}{2}Estado{3}: {4}",
                                                    loEstatus.PrinterErrorCode,
                                                    loEstatus.PrinterErrorDescription,
                                                    vbCrLf,
                                                    loEstatus.PrinterStatusCode,
                                                    loEstatus.PrinterStatusDescription)

        '* Loguear mensaje 
        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcMensaje)
        ' The same text is both logged and returned, so callers can show it without querying the
        ' printer again.
        Return lcMensaje
    End Function

    Public Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal
        ' Prints a complete invoice and returns False at the first command that plComandoValido
        ' reports as rejected. lcMensaje is not set on this path, and validation errors in the
        ' called methods surface as exceptions. On success, the printer serial, the last invoice
        ' number, the next Z number and the printer time are stored in the internal document.
        Dim loFacturaInterna As goDocumentoFiscal.strDocumento = loFactura.loDocumentoInterno
        Dim loParametros As New Dictionary(Of String, Object)
        Dim laLineas As String()
        Dim lcComentario As String = ""
        Dim lcTextoAImprimir As String
        Dim lcArchivoTemporal As String
        Dim lcDirectorioTemporal As String

        '* 1. Abrir Factura Fiscal
        '* Components
        If CBool(loFacturaInterna.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
            ' Seller, cashier, the configured opening comment and the document comment are joined
            ' with CRLF into one text. It is cut into 40-character header lines only after the
            ' customer lines have taken their slots.
            lcComentario = "VENDEDOR :" & loFacturaInterna.pcCodigoVendedor & "(" & loFacturaInterna.pcNombreVendedor & ")" & vbCrLf
        End If
        If CBool(loFacturaInterna.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
            lcComentario &= "CAJERO   :" & loFacturaInterna.pcCodigoCajero & "(" & loFacturaInterna.pcNombreCajero & ")" & vbCrLf
        End If
        If (Not String.IsNullOrEmpty(loFacturaInterna.mParametro("pcComentarioInicioFacturaFiscal", "String"))) Then lcComentario &= loFacturaInterna.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        If (Not String.IsNullOrEmpty(loFacturaInterna.pcComentario)) Then lcComentario &= loFacturaInterna.pcComentario

        'Abrir Factura Fiscal
        loParametros.Clear()
        ' Header lines are stored under the keys lcLinea01 to lcLinea12. This counter is the next
        ' free number and is shared by the customer block and the comment block that follows.
        Dim lnLineaInicio_Comentario As Integer = 1
        Dim lnColumnaAnchura_Comentario As Integer = 40
        ' Splitting on both CR and LF with RemoveEmptyEntries turns each CRLF into a single break
        ' and drops blank lines, so an empty comment yields no pieces.
        laLineas = lcComentario.Split(New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)

        If (Not String.IsNullOrEmpty(loFacturaInterna.pcRifCliente)) Then
            ' Left cuts the label plus RIF to the 40-character width, so a longer value loses its
            ' tail.
            lcTextoAImprimir = Left("CI\RIF   :" & loFacturaInterna.pcRifCliente, lnColumnaAnchura_Comentario)
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcTextoAImprimir)
            lnLineaInicio_Comentario += 1
        End If

        If (Not String.IsNullOrEmpty(loFacturaInterna.pcNombreCliente)) Then
            Dim lcLinea1, lcLinea2 As String
            lcLinea1 = Left("NOMBRE   :" & loFacturaInterna.pcNombreCliente, lnColumnaAnchura_Comentario)
            lcLinea2 = Mid("NOMBRE   :" & loFacturaInterna.pcNombreCliente, lnColumnaAnchura_Comentario + 1, lnColumnaAnchura_Comentario - "          ".Length).Trim()
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
            ' An empty remainder adds no line, so short names use only one header slot.
            If (lcLinea2.Length > 0) Then
                loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), "          " & lcLinea2)
                lnLineaInicio_Comentario += 1
            End If
        End If

        If (Not String.IsNullOrEmpty(loFacturaInterna.pcDireccionCliente)) Then
            Dim lcLinea1, lcLinea2 As String
            lcLinea1 = Left("DIRECCIÓN:" & loFacturaInterna.pcDireccionCliente, lnColumnaAnchura_Comentario)
            ' Same two-line split as the name, so at most 70 characters of label plus address
            ' reach the printer.
            lcLinea2 = Mid("DIRECCIÓN:" & loFacturaInterna.pcDireccionCliente, lnColumnaAnchura_Comentario + 1, lnColumnaAnchura_Comentario - "          ".Length).Trim()
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
            If (lcLinea2.Length > 0) Then
                loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), "          " & lcLinea2)
                lnLineaInicio_Comentario += 1
            End If
        End If

        If (Not String.IsNullOrEmpty(loFacturaInterna.pcTelefonoCliente)) Then
            Dim lcLinea1 As String
            ' The phone always takes one line, cut to 40 characters with its label.
            lcLinea1 = Left("TELÉFONO :" & loFacturaInterna.pcTelefonoCliente, lnColumnaAnchura_Comentario)
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
        End If

        Dim lnCantidadCaracteresPorLinea As Integer
        Dim lcLastLine As String

        ' Each comment line is cut into 40-character pieces, so a 95-character line gives pieces
        ' of 40, 40 and 15. Once twelve header slots are used, the remaining pieces and every
        ' later line are dropped without error.
        For Each lcLast In laLineas
            lnCantidadCaracteresPorLinea = lcLast.Length
            While lnCantidadCaracteresPorLinea > 0
                lcLastLine = Mid(lcLast, 1, lnColumnaAnchura_Comentario)
                If lnLineaInicio_Comentario <= 12 Then	' Se agrega el límite de 12 Líneas del Premium + Datos Facturas Afectadas
                    ' Mid from position 41 keeps what follows the piece just taken. When that rest
                    ' is empty, its length of 0 ends the While for this line.
                    lcLast = Mid(lcLast, 41)
                    loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLastLine)
                    lnLineaInicio_Comentario += 1
                    lnCantidadCaracteresPorLinea = lcLast.Length
                Else
                    Exit While
                End If
            End While
        Next

        ' mAbrirFacturaFiscal marks the invoice open and leaves its result in llComandoValido,
        ' which is read right after.
        mAbrirFacturaFiscal(loParametros)

        If Not plComandoValido Then Return False

        loParametros.Clear()
        ' The item dictionary is built once with every key and then updated for each row.
        ' Assigning Item on a key that was removed adds it back, so lcComentario1 can be dropped
        ' for one row and restored for the next.
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")
        '* 2. Registrar Artículos en Factura Fiscal
        For lnRenglon As Integer = 0 To loFacturaInterna.paRenglones.Count - 1
            With loFacturaInterna.paRenglones.Item(lnRenglon)
                loParametros.Item("lnCantidad") = .pnCantidad
                loParametros.Item("lnPrecio") = .pnPrecio
                loParametros.Item("lcDescripcion") = .pcNombreCorto
                ' Every row goes out with code x, so its tax prefix comes from the row's
                ' percentage among the printer's registered rates. An unregistered percentage
                ' throws from mRegistrarArticuloFF and ends the whole print.
                loParametros.Item("lcCodigoImpuesto") = "x"
                loParametros.Item("lnPorcentajeImpuesto") = .pnPorImpuesto
                loParametros.Item("llComentariosAntesArticulo") = False
                ' Only the first comment slot is used. An empty comment removes the key, so
                ' mRegistrarArticuloFF sends no comment line for that row.
                If (Not String.IsNullOrEmpty(.poComentario.pcContenido)) Then
                    loParametros.Item("lcComentario1") = .poComentario.pcContenido
                Else
                    loParametros.Remove("lcComentario1")
                End If
                Call mRegistrarArticuloFF(loParametros)
            End With

            If Not plComandoValido Then Return False
        Next

        ' A discount is applied only when its amount is positive, and it is sent as its
        ' percentage. With a discount, a surcharge follows as a fixed amount; without one, the
        ' surcharge is sent as its percentage. For example, a 10 percent discount goes as p-1000,
        ' and a lone 2.5 percent surcharge as p+0250. With llAplicarGlobal set, each call first
        ' prints a subtotal.
        If loFacturaInterna.poDescuento.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loFacturaInterna.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoFF(loParametros)
            If Not plComandoValido Then Return False

            If loFacturaInterna.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loFacturaInterna.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loParametros)
                If Not plComandoValido Then Return False
            End If
        Else
            If loFacturaInterna.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", True)
                loParametros.Add("lnValorRecargo", loFacturaInterna.poRecargo.pnPorcentaje)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loParametros)
                If Not plComandoValido Then Return False
            End If
        End If

        ' The destination line is printed after the subtotal because llComentarioAntes is False
        ' below.
        Dim lcComentarioAtesDelSubtotal As String = "- DESTINO: " & loFacturaInterna.pcDocumento & " -"

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        loParametros.Add("lcComentario", lcComentarioAtesDelSubtotal)
        mImprimirSubTotalFF(loParametros)
        If Not plComandoValido Then Return False

        '* 3. Imprimir Barras en Factura Fiscal
        If CBool(loFacturaInterna.mParametro("plIncluirBarrasPieFacturas", "Boolean")) Then
            'Solo imprime el código de barras de 12 dígitos
            If Regex.IsMatch(loFacturaInterna.poBarras.pcContenido, "^\d{12}$") Then
                ' Content that is not exactly twelve digits is skipped without any error, and the
                ' invoice continues to the payments.
                loParametros.Clear()
                loParametros.Add("lcTipo", loFacturaInterna.poBarras.pcTipo)
                loParametros.Add("lcCodigo", loFacturaInterna.poBarras.pcContenido)
                mImprimirBarrasPieFF(loParametros)
                If Not plComandoValido Then Return False
            End If
        End If

        '* 4. Aplicar pagos de la Factura Fiscal o Documento No Fiscal
        For Each loPago As goDocumentoFiscal.strFormaPago In loFacturaInterna.paFormasPago
            ' First pass: each payment not marked plTotalizar and with a positive amount is sent
            ' as a partial payment, in list order. Zero or negative amounts are skipped.
            If Not loPago.plTotalizar AndAlso loPago.pnMonto > 0 Then 'Pagos parciales
                loParametros.Clear()
                ' An empty or non-numeric pcForma is sent as payment form 1 by
                ' mAplicarPagoParcialFF.
                loParametros.Add("lnFormaPago", loPago.pcForma)
                loParametros.Add("lnMontoPago", loPago.pnMonto)
                mAplicarPagoParcialFF(loParametros)
                If Not plComandoValido Then Return False
            End If
        Next

        'Aplicar Pago Total
        Dim llHuboPagoTotal As Boolean = False
        For Each loPago As goDocumentoFiscal.strFormaPago In loFacturaInterna.paFormasPago
            ' Second pass: only the first payment marked plTotalizar is sent as the total payment,
            ' and the loop ends there, so any later totalizing entries are ignored.
            If loPago.plTotalizar Then 'Pagos totales
                'hubo pago total
                llHuboPagoTotal = True

                loParametros.Clear()
                loParametros.Add("lnFormaPago", loPago.pcForma)
                mAplicarPagoTotalFF(loParametros)
                If Not plComandoValido Then Return False

                Exit For
            End If
        Next

        'Verificar si hubo pago total
        If Not llHuboPagoTotal Then
            'Aplicando pago por defecto
            loParametros.Clear()
            ' An empty form fails the digit check in mAplicarPagoTotalFF and goes out as form 1,
            ' so the total-payment command is still sent when no payment is marked total.
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalFF(loParametros)
            If Not plComandoValido Then Return False
        End If

        '* 5. Cerrar Factura Fiscal
        Call mCerrarFacturaFiscal(Nothing)

        '* 6. Actualizar datos del nuevo documento fiscal en la interfaz diferida
        lcArchivoTemporal = Guid.NewGuid().ToString("N") & ".txt"
        ' The temporary names are built the same way for all three document types before the
        ' printer status is read.
        lcDirectorioTemporal = goConfiguracion.mObtenerCarpetaTemporal()

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)
        ' One status read supplies all four values. If it throws, mObtenerReporteEstatus returns
        ' its defaults: an empty serial and number, a Z counter of "0000" and the computer's
        ' current time.
        Dim loEstatus As strEstatusImpresora = mObtenerReporteEstatus(loParametros)
        loFacturaInterna.mGuardarImpresoraFiscal(loEstatus.pcSerialImpresora)
        loFacturaInterna.mGuardarNumeroFiscal(loEstatus.pcUltimaFactura)
        ' The stored Z number is the counter plus one, with four digits. A counter of "0041" is
        ' saved as "0042", and the default "0000" as "0001".
        loFacturaInterna.mGuardarCierreZFiscal((CInt(loEstatus.pcUltimoCierreZ) + 1).ToString("0000"))
        ' In this pattern "0" is not a date specifier, so ".000" is written literally and the
        ' fraction is always zero.
        loFacturaInterna.mGuardarFechaFiscal(loEstatus.pdFecha.ToString("yyyyMMdd HH:mm:ss.000"))
        Return True
    End Function

    '* 1. Abrir Factura Fiscal
    Public Sub mAbrirFacturaFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal
        ' Sends the header lines as i commands. The invoice flag is raised before anything is
        ' sent, so plAlgunDocumentoAbierto already reports the document open during the sequence,
        ' and it is lowered again if a line is rejected.
        Dim laCommandos As ArrayList = New ArrayList()
        Dim lcCommandoEnviado As String = ""
        Dim lcIndice As String = ""
        Dim lnPosicionEnComando As Integer = -1

        llFacturaFiscalAbierta = True

        'i01    @Nombre Primera línea del comprador
        'i11    @Nombre Segunda línea del comprador
        'i02    @Nombre Primera línea del comprador
        'i12    @Nombre Segunda línea del comprador
        'i41    @Vendedor
        'i0     @Usuario
        'i1     – Caja
        'S1     – Activar esta función para imprimir los items y pagos

        'Recibir y filtrar líneas de la 1 a la 12
        For lnLineaComentario As Integer = 1 To 12
            ' All twelve slots are collected, with missing keys kept as empty strings.
            ' lnPosicionEnComando ends as the highest line number present, so gaps below it are
            ' sent as empty lines.
            Dim lcNumeroLinea As String = "lcLinea" & Format(lnLineaComentario, "00")

            If (loParametros.ContainsKey(lcNumeroLinea)) Then
                laCommandos.Add(loParametros.Item(lcNumeroLinea))
                lnPosicionEnComando = lnLineaComentario
            Else
                laCommandos.Add("")
            End If
        Next

        '* Loguear mensaje 
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirFacturaFiscal")
        goServicios.mLog("*******************")

        'Iniciar comandos desde la linea 1 a la última usada
        For i As Integer = 0 To lnPosicionEnComando
            ' The loop runs i from 0 up to the last line number minus one. Line k therefore goes
            ' out as i plus the two-digit index k-1, so three lines are sent as i00, i01 and i02.
            ' With no lines the loop does not run, nothing is sent, and llComandoValido keeps the
            ' value of the previous command.
            If (i = lnPosicionEnComando) Then Exit For

            lcIndice = Format(i, "00")
            ' Header text is reduced to printable ASCII before sending: accented letters become
            ' plain letters and unknown characters become ?.
            lcCommandoEnviado = mValidarCaracteresAdmitidos(laCommandos.Item(i))

            goServicios.mLog("i" & lcIndice & lcCommandoEnviado)

            llComandoValido = loImpresora.SendCmd("i" & lcIndice & lcCommandoEnviado)

            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Exit For
            End If
        Next
    End Sub

    '* 2. Registrar Artículos en Factura Fiscal
    Public Sub mRegistrarArticuloFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF
        ' Builds one item command from a tax prefix, the price digits, the quantity digits and the
        ' padded description. Bounds are checked before rounding, so a price of 99999999.994
        ' exceeds the default limit even though it would round down to it.
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")    'En esta serie sólo dos decimales
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad") 'En esta serie son tres decimales
        ' Trim and ToLower let codes such as " E " or "X" match the lower-case cases below.
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        Dim lcPrecio As String
        Dim lcCantidad As String
        Dim lcComando As String
        '* Varificar valores
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        ' The line total shares the price limit. Quantity 2 at price 60000000 gives 120000000,
        ' which is above 99999999.99 and throws before anything is sent.
        If lnCantidad * lnPrecio > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))
        ' Rounding to the printer's decimals, two for the price and three for the quantity,
        ' happens only after the range checks have passed.
        lnPrecio = Decimal.Round(lnPrecio, 2)
        lnCantidad = Decimal.Round(lnCantidad, 3)
        '* Recibir y calcular cantidades
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        ' Comments follow the item unless the caller sets llComentariosAntesArticulo.
        If (loParametros.ContainsKey("llComentariosAntesArticulo")) Then llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        'hace la validacion de comentarios que se reciban
        For i As Integer = 1 To 5
            ' Up to five comments are read from lcComentario1 to lcComentario5, each cut to 40
            ' characters. Keys may be missing in any combination, and gaps are simply skipped.
            Dim lcNumeroComentario = "lcComentario" & i.ToString()

            If (loParametros.ContainsKey(lcNumeroComentario)) Then
                laComentario.Add(Left(loParametros.Item(lcNumeroComentario), 40))
            End If
        Next

        ' With the default layouts, price 12.5 and quantity 2 become "0000001250" and "00002000".
        ' With the description "CAFE" padded to 38 characters, code e sends a space followed by
        ' those 56 characters.
        lcPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        'Si se desea cambiar el comportamiento de la detección de letras para la cantidad intentar con el código
        'http://www.howtobuildsoftware.com/index.php/how-do/cxc/regex-vbnet-wpf-regex-string-check-decimal-place

        Select Case lcCodigoImpuesto
            Case "e"
                'Exento
                lcComando = " " & lcPrecio & lcCantidad & lcDescripcion
            Case "1"
                'Tipo 1
                lcComando = "!" & lcPrecio & lcCantidad & lcDescripcion
            Case "2"
                'Tipo 2
                lcComando = Chr(34) & lcPrecio & lcCantidad & lcDescripcion
            Case "3"
                'Tipo 3
                lcComando = "#" & lcPrecio & lcCantidad & lcDescripcion
            ' For x, the percentage must equal one of the cached rates (0 or one of the printer's
            ' three rates), compared by decimal value: 16 matches a registered 16.00, while 15.99
            ' does not and throws. Column 0 holds the same characters as the fixed prefixes above.
            Case "x"
                'Impuesto basado en porcentaje; se intenta obtener un código de impuesto de los ya registrados o bien se registra el impuesto enviado.
                Dim lnConsulta As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                Dim lcConsulta As Char = mObtenerCodigoImpuesto(lnConsulta, True, True)

                If (lcConsulta = "x"c) Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnConsulta.ToString())

                lcComando = lcConsulta & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        ' Comment lines use the @ command. A rejected leading comment stops the method before the
        ' item is sent.
        If (llComentariosAntesArticulo) Then
            For Each comentarioAntesArticulo As String In laComentario
                goServicios.mLog("@" & comentarioAntesArticulo)
                llComandoValido = loImpresora.SendCmd("@" & comentarioAntesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        goServicios.mLog(lcComando)
        ' When no trailing comments follow, this result is what the caller sees in
        ' plComandoValido.
        llComandoValido = loImpresora.SendCmd(lcComando)

        ' Trailing comments are sent only after the item has been accepted, and the first
        ' rejection stops the rest.
        If (llComandoValido AndAlso Not llComentariosAntesArticulo) Then
            For Each comentarioDespuesArticulo As String In laComentario
                goServicios.mLog("@" & comentarioDespuesArticulo)
                llComandoValido = loImpresora.SendCmd("@" & comentarioDespuesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    '* 3. Eliminar un Articulo en Factura Fiscal
    Public Sub mEliminarArticuloFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF
        ' Same checks and command layout as mRegistrarArticuloFF, but each tax code maps to the
        ' deletion prefix, the column-1 characters of laCodigoImpuestoRegistrado. To address the
        ' item, the price, quantity and description must be formatted exactly as when it was
        ' registered.
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")    'En esta serie sólo dos decimales
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad") 'En esta serie son tres decimales
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        Dim lcPrecio As String
        Dim lcCantidad As String
        Dim lcComando As String

        '* Varificar valores
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString())
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        If lnCantidad * lnPrecio > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))

        '* Recibir y calcular cantidades
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        If (loParametros.ContainsKey("llComentariosAntesArticulo")) Then llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        'hace la validacion de comentarios que se reciban
        For i As Integer = 1 To 5
            Dim lcNumeroComentario = "lcComentario" & i.ToString()

            If (loParametros.ContainsKey(lcNumeroComentario)) Then
                laComentario.Add(Left(loParametros.Item(lcNumeroComentario), 40))
            End If
        Next

        lcPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        'Si se desea cambiar el comportamiento de la detección de letras para la cantidad intentar con el código
        'http://www.howtobuildsoftware.com/index.php/how-do/cxc/regex-vbnet-wpf-regex-string-check-decimal-place

        Select Case lcCodigoImpuesto
            ' ChrW(160) is the non-breaking space, paired with the plain space used for exempt
            ' items when registering.
            Case "e"
                'Exento
                lcComando = ChrW(160) & lcPrecio & lcCantidad & lcDescripcion
            Case "1"
                'Tipo 1
                lcComando = "¡" & lcPrecio & lcCantidad & lcDescripcion
            Case "2"
                'Tipo 2
                lcComando = "¢" & lcPrecio & lcCantidad & lcDescripcion
            Case "3"
                'Tipo 3
                lcComando = "£" & lcPrecio & lcCantidad & lcDescripcion
            Case "x"
                'Impuesto basado en porcentaje; se intenta obtener un código de impuesto de los ya registrados o bien se registra el impuesto enviado.
                Dim lnConsulta As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' Passing False for llRegistrarArticulo selects column 1, the same characters as
                ' the fixed deletion prefixes above.
                Dim lcConsulta As Char = mObtenerCodigoImpuesto(lnConsulta, True, False)

                If lcConsulta = "x"c Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnConsulta.ToString())

                lcComando = lcConsulta & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        If (llComentariosAntesArticulo) Then
            For Each comentarioAntesArticulo As String In laComentario
                goServicios.mLog("@" & comentarioAntesArticulo)
                llComandoValido = loImpresora.SendCmd("@" & comentarioAntesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If

        goServicios.mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If (llComandoValido AndAlso Not llComentariosAntesArticulo) Then
            For Each comentarioDespuesArticulo As String In laComentario
                goServicios.mLog("@" & comentarioDespuesArticulo)
                llComandoValido = loImpresora.SendCmd("@" & comentarioDespuesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    '* 3. Anular Ultimo Articulo en Factura Fiscal
    Public Sub mAnularUltimoArticuloFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF
        ' Sends k with no parameters and leaves all open flags as they are.
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    '* 3. Anular Factura Fiscal
    Public Sub mAnularFacturaFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        ' Cancels with 7 and clears the invoice flag, but only when the printer accepts the
        ' command. Debit and credit notes send the same 7 through their own cancel methods, which
        ' clear their own flags.
        goServicios.mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then llFacturaFiscalAbierta = False
    End Sub

    '* 4. Imprimir Subtotal en Factura Fiscal o Documento No Fiscal
    Public Sub mImprimirSubTotalFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF
        ' Comments default to before the subtotal. The discount and surcharge methods pass an
        ' empty dictionary, which sends only 3.
        Dim llComentariosAntesSubtotal As Boolean = True
        Dim lcComentario As String = ""

        If (loParametros.ContainsKey("llComentarioAntes")) Then llComentariosAntesSubtotal = CBool(loParametros.Item("llComentarioAntes"))
        If (loParametros.ContainsKey("lcComentario")) Then lcComentario = Trim(loParametros.Item("lcComentario"))

        If (llComentariosAntesSubtotal AndAlso lcComentario.Length > 0) Then
            ' The comment is split on CR only, and each piece becomes one @ line of at most 40
            ' characters. Text beyond 40 in a piece is dropped, not wrapped.
            Dim laComentarios() As String = lcComentario.Split(Chr(13))
            For Each laLinea In laComentarios
                goServicios.mLog("@" & Left(laLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(laLinea, 40))
                If Not llComandoValido Then Exit Sub
            Next
        End If

        goServicios.mLog("3")

        ' The subtotal command. mImprimirSubTotalND and mImprimirSubTotalNC reuse this method
        ' unchanged.
        llComandoValido = loImpresora.SendCmd("3")

        'aqui hace la validación de si se envio comentario para igprimir dsp del subtotal
        'y entra a hacer la impresión
        If (llComandoValido AndAlso Not llComentariosAntesSubtotal AndAlso lcComentario.Length > 0) Then
            ' Comments placed after the subtotal are sent only when the subtotal was accepted.
            Dim laComentarios() As String = lcComentario.Split(Chr(13))
            For Each laLinea In laComentarios
                goServicios.mLog("@" & Left(laLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(laLinea, 40))
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    '* 5. Aplicar Pago Parcial en Factura Fiscal o Documento No Fiscal
    Public Sub mAplicarPagoParcialFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF
        ' The amount is rounded to two places and laid out with lcFormato_FormaPago. Form "3" with
        ' 150.456 becomes 150.46, formats as "00000150.46", and is sent as 2030000015046.
        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")
        lnMontoPago = Decimal.Round(lnMontoPago, 2)
        ' Without an lnFormaPago key, form 1 is used.
        Dim lnFormaPago As Integer = 1
        If (loParametros.ContainsKey("lnFormaPago")) Then
            ' As in the total payment, only digits are converted; an empty or non-numeric
            ' code keeps form 1.
            Dim lcFormaPagoRecibida As String = loParametros.Item("lnFormaPago")
            ' A digit string too large for Integer makes CInt throw an OverflowException. Values
            ' that fit but lie outside 1 to 24, such as 0 or 25, become 1.
            If reEntero.IsMatch(lcFormaPagoRecibida) Then lnFormaPago = CInt(lcFormaPagoRecibida)
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then lnFormaPago = 1
        End If
        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        Dim lcMontoPago As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")

        goServicios.mLog("2" & lcFormaPago & lcMontoPago)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcMontoPago)
    End Sub

    '* 6. Aplicar Pago Total a Factura Fiscal o Documento No Fiscal (este comando cierra la Factura fiscal)
    Public Sub mAplicarPagoTotalFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF
        ' Sends 1 plus the two-digit form with no amount, so form 12 goes out as 112. The invoice
        ' flag is cleared only when the printer accepts the command.
        Dim lnFormaPago As Integer = 1
        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcFormaPagoRecibida As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPagoRecibida) Then
                lnFormaPago = CInt(lcFormaPagoRecibida)
            End If
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then lnFormaPago = 1
        End If
        Dim lcFormaPago As String = Format(lnFormaPago, "00")

        goServicios.mLog("1" & lcFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcFormaPago)
        If Not llComandoValido Then Exit Sub

        llFacturaFiscalAbierta = False
    End Sub

    '* 7. Cerrar Factura Fiscal o Documento No Fiscal
    Public Sub mCerrarFacturaFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal
        ' Sends 199 without changing any open flag; mAplicarPagoTotalFF has already lowered the
        ' invoice flag when its command was accepted.
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")
    End Sub

    '* 8. Aplicar Descuento a Factura Fiscal o Documento No Fiscal
    Public Sub mAplicarDescuentoFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF
        ' Validates and rounds the value, optionally prints a subtotal, then sends the comment
        ' before or after the discount. A percentage goes as p- with four digits (12.5 as p-1250),
        ' and an amount as q- with nine digits (1234.5 as q-000123450).
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        ' llEsPorcentaje and lnValorDescuento are required keys; the other three fall back to the
        ' defaults above.
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcValor As String = ""
        If (loParametros.ContainsKey("llAplicarGlobal")) Then llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        If (loParametros.ContainsKey("llComentarioAntes")) Then llComentarioAntes = CBool(loParametros.Item("llComentarioAntes"))
        If (loParametros.ContainsKey("lcComentario")) Then lcComentario = Trim(loParametros.Item("lcComentario"))


        If (llEsPorcentaje) Then
            ' Percentages are limited to 0 to 99.99 so that they fit the two-integer-digit layout
            ' used below.
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
        End If
        ' Rounding comes after the range check, so 99.994 passes and becomes 99.99, while 99.996
        ' is rejected.
        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)

        If (llAplicarGlobal) Then
            Dim loParams As New System.Collections.Generic.Dictionary(Of String, Object)()
            mImprimirSubTotalFF(loParams)
        End If

        ' When no global subtotal was sent, this check sees the result of whatever command ran
        ' before this method.
        If Not llComandoValido Then Exit Sub

        ' A comment is a single @ line cut to 40 characters; unlike the subtotal, it is not split
        ' on line breaks.
        If (llComentarioAntes) Then	' Si el comentario se envio para que apareciera antes de aplicar el descuento, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If

        If Not llComandoValido Then Exit Sub

        If (llEsPorcentaje) Then
            lcValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcValor)
        Else
            ' Fixed amounts use a nine-digit invoice layout that does not follow
            ' mCofigurarFormatoPrecio.
            lcValor = Format(lnValorDescuento, "0000000.00").Replace(".", "")
            goServicios.mLog("q-" & lcValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcValor)
        End If
        If Not llComandoValido Then Exit Sub	 ' Si falla el comando anterior se sale del procedimiento y se retorna resultado al objeto llamante

        If (Not llComentarioAntes) Then	' Si el comentario se envio para que apareciera despues de aplicar el descuento, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If
    End Sub

    '* 9. Aplicar Recargo a Factura Fiscal o Documento No Fiscal
    Public Sub mAplicarRecargoFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF
        ' Mirrors mAplicarDescuentoFF with p+ and q+. A 2.5 percent surcharge goes as p+0250, and
        ' a fixed 50 as q+000005000.
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcValor As String = ""
        If (loParametros.ContainsKey("llAplicarGlobal")) Then llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        If (loParametros.ContainsKey("llComentarioAntes")) Then llComentarioAntes = CBool(loParametros.Item("llComentarioAntes"))
        If (loParametros.ContainsKey("lcComentario")) Then lcComentario = Trim(loParametros.Item("lcComentario"))

        If (llEsPorcentaje) Then
            If (lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D) Then Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
        Else
            If (lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo) Then Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
        End If
        lnValorRecargo = Decimal.Round(lnValorRecargo, 2)

        If (llAplicarGlobal) Then
            Dim loParams As New System.Collections.Generic.Dictionary(Of String, Object)()
            mImprimirSubTotalFF(loParams)
        End If

        If Not llComandoValido Then Exit Sub

        If (llComentarioAntes) Then	' Si el comentario se envio para que apareciera antes de aplicar el recargo, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If

        If Not llComandoValido Then Exit Sub

        If (llEsPorcentaje) Then
            lcValor = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcValor)
            llComandoValido = loImpresora.SendCmd("p+" & lcValor)
        Else
            lcValor = Format(lnValorRecargo, "0000000.00").Replace(".", "")
            goServicios.mLog("q+" & lcValor)
            llComandoValido = loImpresora.SendCmd("q+" & lcValor)
        End If
        If Not llComandoValido Then Exit Sub	' Si falla el comando anterior se sale del procedimiento y se retorna resultado al objeto llamante

        If (Not llComentarioAntes) Then	' Si el comentario se envio para que apareciera despues de aplicar el recargo, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If
    End Sub

    '* 10 Imprimir Código de Barras en Pie de Factura
    Public Sub mImprimirBarrasPieFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        ' The command is y followed by the trimmed code. mImprimirFacturaFiscal calls this method
        ' only for twelve-digit content.
        Dim lcTipoBarras As String = CStr(loParametros.Item("lcTipo")).Trim().ToUpper()
        Dim lcBarras As String = CStr(loParametros.Item("lcCodigo")).Trim()

        'Tomado desde el manual
        'Código de barras EPC/GTIN-12 (UPC-A) (no-EAN).

        goServicios.mLog("y" & lcBarras)
        llComandoValido = loImpresora.SendCmd("y" & lcBarras)
    End Sub

    '* 1. Imprimir Nota de Débito Fiscal
    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal
        ' Prints a debit note in the same order as the invoice, with these differences: the
        ' customer name, RIF and origin invoice data go out as separate header fields, partial
        ' payments are not sent, and only the first payment form is used. lcMensaje is set only
        ' for an invalid origin date.
        Dim loDebitoInterno As goDocumentoFiscal.strDocumento = loDebito.loDocumentoInterno
        Dim loParametros As New Dictionary(Of String, Object)
        Dim laLineas As String()
        Dim lcComentario As String = ""
        Dim lcArchivoTemporal As String
        Dim lcDirectorioTemporal As String

        '* 1. Abrir Nota de Debito
        '* Components
        If CBool(loDebitoInterno.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
            lcComentario = "VENDEDOR :" & loDebitoInterno.pcCodigoVendedor & "(" & loDebitoInterno.pcNombreVendedor & ")" & vbCrLf
        End If

        If CBool(loDebitoInterno.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
            lcComentario &= "CAJERO   :" & loDebitoInterno.pcCodigoCajero & "(" & loDebitoInterno.pcNombreCajero & ")" & vbCrLf
        End If

        ' detalle_subtotal, when present, becomes part of the header comment after seller and
        ' cashier.
        If (Not String.IsNullOrEmpty(loDebitoInterno.mDato("detalle_subtotal", "String"))) Then lcComentario &= loDebitoInterno.mDato("detalle_subtotal", "String") & vbCrLf
        If (Not String.IsNullOrEmpty(loDebitoInterno.mParametro("pcComentarioInicioFacturaFiscal", "String"))) Then lcComentario &= loDebitoInterno.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf

        loParametros.Clear()
        Dim lnLineaInicio_Comentario As Integer = 1
        Dim lnColumnaAnchura_Comentario As Integer = 40
        ' Name and RIF are cut to 40 characters and sent as their own fields by
        ' mAbrirNotaDeDebito, so they take no lcLinea slot.
        loParametros.Add("lcNombreCliente", Left(loDebitoInterno.pcNombreCliente, lnColumnaAnchura_Comentario))
        loParametros.Add("lcRifCliente", Left(loDebitoInterno.pcRifCliente, lnColumnaAnchura_Comentario))

        ' The origin invoice number is cut to 15 characters and the origin printer serial to 36
        ' before being sent.
        loParametros.Add("lcFacturaOrigen", Left(loDebitoInterno.paDatos.Item("factura_fiscal_origen"), 15))
        loParametros.Add("lcImpresoraOrigen", Left(loDebitoInterno.paDatos.Item("impresora_origen"), 36))
        Dim lcFecha As String = Left(loDebitoInterno.paDatos.Item("fecha_fiscal_origen"), 8)    'Año (4) + Mes (2) + Día (2)
        Dim ldFecha As Date
        ' Only the first eight characters are parsed, so a stored value in the "yyyyMMdd
        ' HH:mm:ss.000" form written by the print methods is accepted. The date is sent as
        ' dd-MM-yyyy. On failure the method returns before anything reaches the printer.
        If (Not Date.TryParseExact(lcFecha, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, ldFecha)) Then
            lcMensaje = "El documento de origen no tiene una fecha de emisión fiscal válida. Verifique si este ya ha sido impreso."
            Return False
        End If
        Dim lcFechaOrigenDebito As String = ldFecha.ToString("dd-MM-yyyy")
        loParametros.Add("lcFechaOrigen", lcFechaOrigenDebito)

        If (Not String.IsNullOrEmpty(loDebitoInterno.pcDireccionCliente)) Then
            Dim lcLinea1, lcLinea2 As String
            lcLinea1 = Left("DIRECCIÓN:" & loDebitoInterno.pcDireccionCliente, lnColumnaAnchura_Comentario)
            lcLinea2 = Mid("DIRECCIÓN:" & loDebitoInterno.pcDireccionCliente, lnColumnaAnchura_Comentario + 1, lnColumnaAnchura_Comentario - "          ".Length).Trim()
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
            If (lcLinea2.Length > 0) Then
                loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), "          " & lcLinea2)
                lnLineaInicio_Comentario += 1
            End If
        End If

        If (Not String.IsNullOrEmpty(loDebitoInterno.pcTelefonoCliente)) Then
            Dim lcLinea1 As String
            lcLinea1 = Left("TELÉFONO :" & loDebitoInterno.pcTelefonoCliente, lnColumnaAnchura_Comentario)
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
        End If

        'Abrir Nota de Debito
        laLineas = lcComentario.Split(New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)

        Dim lnCantidadCaracteresPorLinea As Integer
        Dim lcLastLine As String
        ' Same 40-character chunking and twelve-line limit as the invoice header, starting after
        ' the address and phone lines.
        For Each lcLast In laLineas
            lnCantidadCaracteresPorLinea = lcLast.Length
            While lnCantidadCaracteresPorLinea > 0
                lcLastLine = Mid(lcLast, 1, lnColumnaAnchura_Comentario)
                If lnLineaInicio_Comentario <= 12 Then	' Se agrega el límite de 12 Líneas del Premium + Datos Facturas Afectadas
                    lcLast = Mid(lcLast, 41)
                    loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLastLine)
                    lnLineaInicio_Comentario += 1
                    lnCantidadCaracteresPorLinea = lcLast.Length
                Else
                    Exit While
                End If
            End While
        Next

        ' mAbrirNotaDeDebito sends the five origin fields first and stops at the first rejection,
        ' leaving the result in llComandoValido.
        mAbrirNotaDeDebito(loParametros)

        If Not plComandoValido Then Return False

        loParametros.Clear()
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")
        '* 2. Registrar Artículos en Nota de Debito
        For lnRenglon As Integer = 0 To loDebitoInterno.paRenglones.Count - 1
            With loDebitoInterno.paRenglones.Item(lnRenglon)
                loParametros.Item("lnCantidad") = .pnCantidad
                loParametros.Item("lnPrecio") = .pnPrecio
                loParametros.Item("lcDescripcion") = .pcNombreCorto
                loParametros.Item("lcCodigoImpuesto") = "x"
                loParametros.Item("lnPorcentajeImpuesto") = .pnPorImpuesto
                loParametros.Item("llComentariosAntesArticulo") = False
                If (Not String.IsNullOrEmpty(.poComentario.pcContenido)) Then
                    loParametros.Item("lcComentario1") = .poComentario.pcContenido
                Else
                    loParametros.Remove("lcComentario1")
                End If
                ' Rows go through mRegistrarArticuloND, which uses the backquote tax prefixes and
                ' B comment lines.
                Call mRegistrarArticuloND(loParametros)
            End With

            If Not plComandoValido Then Return False
        Next

        ' Same discount and surcharge rules as the invoice. The surcharge call goes through
        ' mAplicarRecargoND, which runs the credit-note surcharge method.
        If loDebitoInterno.poDescuento.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loDebitoInterno.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoND(loParametros)
            If Not plComandoValido Then Return False

            If loDebitoInterno.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loDebitoInterno.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoND(loParametros)
                If Not plComandoValido Then Return False
            End If
        Else
            If loDebitoInterno.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", True)
                loParametros.Add("lnValorRecargo", loDebitoInterno.poRecargo.pnPorcentaje)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoND(loParametros)
                If Not plComandoValido Then Return False
            End If
        End If

        ' If documento_generado is empty this text stays empty, and mImprimirSubTotalFF then sends
        ' only the subtotal.
        Dim lcComentarioAntesDelSubtotal As String = ""

        If (Not String.IsNullOrEmpty(loDebitoInterno.mDato("documento_generado", "String"))) Then
            lcComentarioAntesDelSubtotal = "#Documento: " & loDebitoInterno.mDato("documento_generado", "String")
        End If

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        loParametros.Add("lcComentario", lcComentarioAntesDelSubtotal)
        mImprimirSubTotalND(loParametros)
        If Not plComandoValido Then Return False

        '* 4. Aplicar pago de la Nota de Debito
        If loDebitoInterno.paFormasPago.Count > 0 Then
            loParametros.Clear()
            ' Only the form of the first payment is used; its amount and plTotalizar flag are not
            ' read. An empty list falls back to form 1 in the branch below.
            loParametros.Add("lnFormaPago", loDebitoInterno.paFormasPago.Item(0).pcForma)
            mAplicarPagoTotalND(loParametros)
            If Not plComandoValido Then Return False
        Else
            'Aplicando pago por defecto
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalND(loParametros)
            If Not plComandoValido Then Return False
        End If

        '* 5. Cerrar Nota de Debito
        Call mCerrarNotaDeDebito(Nothing)


        '* 6. Actualizar datos del nuevo documento fiscal en la interfaz diferida
        lcArchivoTemporal = Guid.NewGuid().ToString("N") & ".txt"
        lcDirectorioTemporal = goConfiguracion.mObtenerCarpetaTemporal()

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)
        ' Each value comes from its own status read, and any failure yields a fallback: an empty
        ' serial or number, "0000" for Z (saved as "0001"), or the computer's time.
        loDebitoInterno.mGuardarImpresoraFiscal(mObtenerSerialImpresora(loParametros))
        loDebitoInterno.mGuardarNumeroFiscal(mObtenerUltimaNotaDebito(loParametros))
        loDebitoInterno.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loParametros)) + 1).ToString("0000"))
        loDebitoInterno.mGuardarFechaFiscal(mObtenerFechaImpresora(loParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    '* 2. Abrir Nota de Debito
    Public Sub mAbrirNotaDeDebito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeDebito
        ' Marks the debit note open, then sends the customer name (iS*), RIF (iR*), origin invoice
        ' (iF*), origin printer (iI*) and origin date (iD*), all required keys. Any rejection
        ' clears the flag and ends the method before the numbered lines.
        Dim laCommandos As ArrayList = New ArrayList()
        Dim lcCommandoEnviado As String = ""
        Dim lcIndice As String = ""
        Dim lnPosicionEnComando As Integer = -1

        llNotaDeDebitoAbierta = True

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeDebito")
        goServicios.mLog("*******************")

        ' These five values are sent as received, without the character filtering applied to the
        ' numbered lines.
        goServicios.mLog("iS*" & loParametros.Item("lcNombreCliente"))
        llComandoValido = loImpresora.SendCmd("iS*" & loParametros.Item("lcNombreCliente"))
        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iR*" & loParametros.Item("lcRifCliente"))
        llComandoValido = loImpresora.SendCmd("iR*" & loParametros.Item("lcRifCliente"))
        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iF*" & loParametros.Item("lcFacturaOrigen"))
        llComandoValido = loImpresora.SendCmd("iF*" & loParametros.Item("lcFacturaOrigen"))
        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iI*" & loParametros.Item("lcImpresoraOrigen"))
        llComandoValido = loImpresora.SendCmd("iI*" & loParametros.Item("lcImpresoraOrigen"))
        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iD*" & loParametros.Item("lcFechaOrigen"))
        llComandoValido = loImpresora.SendCmd("iD*" & loParametros.Item("lcFechaOrigen"))
        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Exit Sub
        End If

        'Recibir y filtrar líneas de la 1 a la 12
        For lnLineaComentario As Integer = 1 To 12
            Dim lcNumeroLinea As String = "lcLinea" & Format(lnLineaComentario, "00")

            If (loParametros.ContainsKey(lcNumeroLinea)) Then
                laCommandos.Add(loParametros.Item(lcNumeroLinea))
                lnPosicionEnComando = lnLineaComentario
            Else
                laCommandos.Add("")
            End If
        Next


        'Iniciar comandos desde la linea 1 a la última usada
        For i As Integer = 0 To lnPosicionEnComando
            ' Same numbering as the invoice header: line k is sent with the index k-1.
            If (i = lnPosicionEnComando) Then Exit For

            lcIndice = Format(i, "00")
            lcCommandoEnviado = mValidarCaracteresAdmitidos(laCommandos.Item(i))
            ' Accented vowels are replaced a second time after filtering, before the line is
            ' logged and sent.
            lcCommandoEnviado = mQuitarAcentos(lcCommandoEnviado)

            goServicios.mLog("i" & lcIndice & lcCommandoEnviado)
            llComandoValido = loImpresora.SendCmd("i" & lcIndice & lcCommandoEnviado)

            If Not llComandoValido Then
                llNotaDeDebitoAbierta = False
                Exit For
            End If
        Next
    End Sub

    '* 3. Registrar Articulo en Nota de Debito Fiscal
    Public Sub mRegistrarArticuloND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloND
        ' Same checks and layout as mRegistrarArticuloFF, but every prefix is a backquote followed
        ' by a tax digit. An exempt item at 12.5 with quantity 2 goes out as `0 followed by
        ' 0000001250, 00002000 and the description.
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")    'En esta serie sólo dos decimales
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad") 'En esta serie son tres decimales
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        Dim lcPrecio As String
        Dim lcCantidad As String
        Dim lcComando As String
        '* Varificar valores
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        If lnCantidad * lnPrecio > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))
        lnPrecio = Decimal.Round(lnPrecio, 2)
        lnCantidad = Decimal.Round(lnCantidad, 3)
        '* Recibir y calcular cantidades
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        If (loParametros.ContainsKey("llComentariosAntesArticulo")) Then llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        'hace la validacion de comentarios que se reciban
        For i As Integer = 1 To 5
            Dim lcNumeroComentario = "lcComentario" & i.ToString()

            If (loParametros.ContainsKey(lcNumeroComentario)) Then
                laComentario.Add(Left(loParametros.Item(lcNumeroComentario), 40))
            End If
        Next

        lcPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        'Si se desea cambiar el comportamiento de la detección de letras para la cantidad intentar con el código
        'http://www.howtobuildsoftware.com/index.php/how-do/cxc/regex-vbnet-wpf-regex-string-check-decimal-place

        Select Case lcCodigoImpuesto
            Case "e"
                'Exento
                lcComando = "`0" & lcPrecio & lcCantidad & lcDescripcion
            Case "1"
                'Tipo 1
                lcComando = "`1" & lcPrecio & lcCantidad & lcDescripcion
            Case "2"
                'Tipo 2
                lcComando = "`2" & lcPrecio & lcCantidad & lcDescripcion
            Case "3"
                'Tipo 3
                lcComando = "`3" & lcPrecio & lcCantidad & lcDescripcion
            Case "x"
                'Impuesto basado en porcentaje; se intenta obtener un código de impuesto de los ya registrados o bien se registra el impuesto enviado.
                Dim lnConsulta As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' Column 2 of the tax table gives the digit 0 to 3 for the matched rate, so x
                ' produces the same prefix as the matching explicit code.
                Dim lcConsulta As Char = mObtenerCodigoImpuesto(lnConsulta, False, True)

                If (lcConsulta = "x"c) Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnConsulta.ToString())

                lcComando = "`" & lcConsulta & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        If (llComentariosAntesArticulo) Then
            For Each comentarioAntesArticulo As String In laComentario
                ' On debit notes, comments use the B command rather than the @ used on invoices
                ' and credit notes.
                goServicios.mLog("B" & comentarioAntesArticulo)
                llComandoValido = loImpresora.SendCmd("B" & comentarioAntesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If


        goServicios.mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If (llComandoValido AndAlso Not llComentariosAntesArticulo) Then
            For Each comentarioDespuesArticulo As String In laComentario
                goServicios.mLog("B" & comentarioDespuesArticulo)
                llComandoValido = loImpresora.SendCmd("B" & comentarioDespuesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    '* 4. Imprimir Subtotal de Nota de Debito (mismo subtotal y comentario que la factura)
    Public Sub mImprimirSubTotalND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalND
        ' The debit-note subtotal is the invoice subtotal command, including its comment handling.
        mImprimirSubTotalFF(loParametros)
    End Sub

    '* 6. Aplicar Pago Total a Nota de Debito Fiscal + Cierre de la Nota de Debito Fiscal 
    Public Sub mAplicarPagoTotalND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalND
        ' Same form rules as mAplicarPagoTotalFF; on success only the debit-note flag is cleared.
        Dim lnFormaPago As Integer = 1
        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcFormaPagoRecibida As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPagoRecibida) Then
                lnFormaPago = CInt(lcFormaPagoRecibida)
            End If
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then lnFormaPago = 1
        End If
        Dim lcFormaPago As String = Format(lnFormaPago, "00")

        goServicios.mLog("1" & lcFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcFormaPago)
        If llComandoValido Then
            llNotaDeDebitoAbierta = False
        End If
    End Sub

    '* 7. Cerrar Nota de Debito Fiscal
    Public Sub mCerrarNotaDeDebito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeDebito
        ' Sends the same 199 as the invoice close and leaves the flags unchanged.
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")
    End Sub

    ''' <summary>
    ''' Same as mAplicarDescuentoFF except for two points: fixed amounts use lc_Formato_PU (ten
    ''' digits by default, so 1234.5 is sent as q-0000123450), and the global subtotal goes through
    ''' mImprimirSubTotalND.
    ''' </summary>
    Public Sub mAplicarDescuentoND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoND
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcValor As String = ""
        If (loParametros.ContainsKey("llAplicarGlobal")) Then llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        If (loParametros.ContainsKey("llComentarioAntes")) Then llComentarioAntes = CBool(loParametros.Item("llComentarioAntes"))
        If (loParametros.ContainsKey("lcComentario")) Then lcComentario = Trim(loParametros.Item("lcComentario"))


        If (llEsPorcentaje) Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
        End If
        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)

        If (llAplicarGlobal) Then
            Dim loParams As New System.Collections.Generic.Dictionary(Of String, Object)()
            mImprimirSubTotalND(loParams)
        End If

        If Not llComandoValido Then Exit Sub

        If (llComentarioAntes) Then	' Si el comentario se envio para que apareciera antes de aplicar el descuento, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If

        If Not llComandoValido Then Exit Sub

        If (llEsPorcentaje) Then
            lcValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcValor)
        Else
            lcValor = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcValor)
        End If
        If Not llComandoValido Then Exit Sub	 ' Si falla el comando anterior se sale del procedimiento y se retorna resultado al objeto llamante

        If (Not llComentarioAntes) Then	' Si el comentario se envio para que apareciera despues de aplicar el descuento, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If
    End Sub

    Public Sub mAnularUltimoArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloND
        ' Same k command as on invoices; no flag changes.
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    Public Sub mEliminarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloND
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    Public Sub mAnularNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeDebito
        ' Same cancel command as the invoice; only the debit-note flag is cleared, and only on
        ' acceptance.
        goServicios.mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then llNotaDeDebitoAbierta = False
    End Sub

    ' El pago parcial y el recargo usan los mismos comandos que en la nota de crédito.
    Public Sub mAplicarPagoParcialND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialND
        mAplicarPagoParcialNC(loParametros)
    End Sub

    Public Sub mAplicarRecargoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoND
        mAplicarRecargoNC(loParametros)
    End Sub

    ''' <summary>
    ''' Returns the last debit-note number as eight digits (57 becomes "00000057"), or an empty
    ''' string if the status read throws.
    ''' </summary>
    Public Function mObtenerUltimaNotaDebito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaDebito
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            Return lrReporte.LastDebitNoteNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    '* 2. Abrir Devolucion Fiscal
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirDevolucionFiscal
        ' Prints a credit note with the same sequence as the debit note, using the NC methods.
        ' Here the origin date is parsed with ParseExact, so a malformed date throws instead of
        ' returning False with a message.
        Dim loDevolucionInterna As goDocumentoFiscal.strDocumento = loDevolucion.loDocumentoInterno
        Dim loParametros As New Dictionary(Of String, Object)
        Dim laLineas As String()
        Dim lcComentario As String = ""
        Dim lcArchivoTemporal As String
        Dim lcDirectorioTemporal As String

        '* 1. Abrir Devolucion Nota de Credito
        '* Components
        If CBool(loDevolucionInterna.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
            lcComentario = "VENDEDOR :" & loDevolucionInterna.pcCodigoVendedor & "(" & loDevolucionInterna.pcNombreVendedor & ")" & vbCrLf
        End If

        If CBool(loDevolucionInterna.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
            lcComentario &= "CAJERO   :" & loDevolucionInterna.pcCodigoCajero & "(" & loDevolucionInterna.pcNombreCajero & ")" & vbCrLf
        End If

        If (Not String.IsNullOrEmpty(loDevolucionInterna.mDato("detalle_subtotal", "String"))) Then lcComentario &= loDevolucionInterna.mDato("detalle_subtotal", "String") & vbCrLf
        If (Not String.IsNullOrEmpty(loDevolucionInterna.mParametro("pcComentarioInicioFacturaFiscal", "String"))) Then lcComentario &= loDevolucionInterna.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf

        loParametros.Clear()
        Dim lnLineaInicio_Comentario As Integer = 1
        Dim lnColumnaAnchura_Comentario As Integer = 40
        loParametros.Add("lcNombreCliente", Left(loDevolucionInterna.pcNombreCliente, 40))
        loParametros.Add("lcRifCliente", Left(loDevolucionInterna.pcRifCliente, 40))

        loParametros.Add("lcFacturaOrigen", Left(loDevolucionInterna.paDatos.Item("factura_fiscal_origen"), 15))
        loParametros.Add("lcImpresoraOrigen", Left(loDevolucionInterna.paDatos.Item("impresora_origen"), 36))
        Dim lcFecha As String = Left(loDevolucionInterna.paDatos.Item("fecha_fiscal_origen"), 8)    'Año (4) + Mes (2) + Día (2)
        ' The first eight characters must be in yyyyMMdd form; the date is sent as dd-MM-yyyy.
        Dim lcFechaOrigen As String = Date.ParseExact(lcFecha, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture).ToString("dd-MM-yyyy")
        loParametros.Add("lcFechaOrigen", lcFechaOrigen)

        If (Not String.IsNullOrEmpty(loDevolucionInterna.pcDireccionCliente)) Then
            Dim lcLinea1, lcLinea2 As String
            lcLinea1 = Left("DIRECCIÓN:" & loDevolucionInterna.pcDireccionCliente, lnColumnaAnchura_Comentario)
            lcLinea2 = Mid("DIRECCIÓN:" & loDevolucionInterna.pcDireccionCliente, lnColumnaAnchura_Comentario + 1, lnColumnaAnchura_Comentario - "          ".Length).Trim()
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
            If (lcLinea2.Length > 0) Then
                loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), "          " & lcLinea2)
                lnLineaInicio_Comentario += 1
            End If
        End If

        If (Not String.IsNullOrEmpty(loDevolucionInterna.pcTelefonoCliente)) Then
            Dim lcLinea1 As String
            lcLinea1 = Left("TELÉFONO :" & loDevolucionInterna.pcTelefonoCliente, lnColumnaAnchura_Comentario)
            loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLinea1)
            lnLineaInicio_Comentario += 1
        End If

        laLineas = lcComentario.Split(New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)

        Dim lnCantidadCaracteresPorLinea As Integer
        Dim lcLastLine As String
        For Each lcLast In laLineas
            lnCantidadCaracteresPorLinea = lcLast.Length
            While lnCantidadCaracteresPorLinea > 0
                ' Same chunking as the other documents, with the width written as the literal 40.
                lcLastLine = Mid(lcLast, 1, 40)
                If lnLineaInicio_Comentario <= 12 Then	' Se agrega el límite de 12 Líneas del Premium + Datos Facturas Afectadas
                    lcLast = Mid(lcLast, 41)
                    loParametros.Add("lcLinea" & Format(lnLineaInicio_Comentario, "00"), lcLastLine)
                    lnLineaInicio_Comentario += 1
                    lnCantidadCaracteresPorLinea = lcLast.Length
                Else
                    Exit While
                End If
            End While
        Next

        mAbrirNotaDeCredito(loParametros)

        If Not plComandoValido Then Return False

        loParametros.Clear()
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")
        '* 2. Registrar Artículos en Nota de Credito
        For lnRenglon As Integer = 0 To loDevolucionInterna.paRenglones.Count - 1
            With loDevolucionInterna.paRenglones.Item(lnRenglon)
                loParametros.Item("lnCantidad") = .pnCantidad
                loParametros.Item("lnPrecio") = .pnPrecio
                loParametros.Item("lcDescripcion") = .pcNombreCorto
                loParametros.Item("lcCodigoImpuesto") = "x"
                loParametros.Item("lnPorcentajeImpuesto") = .pnPorImpuesto
                loParametros.Item("llComentariosAntesArticulo") = False
                If (Not String.IsNullOrEmpty(.poComentario.pcContenido)) Then
                    loParametros.Item("lcComentario1") = .poComentario.pcContenido
                Else
                    loParametros.Remove("lcComentario1")
                End If
                ' Credit-note rows use the d tax prefixes and @ comment lines.
                Call mRegistrarArticuloNC(loParametros)
            End With

            If Not plComandoValido Then Return False
        Next

        If loDevolucionInterna.poDescuento.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loDevolucionInterna.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoNC(loParametros)
            If Not plComandoValido Then Return False

            If loDevolucionInterna.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loDevolucionInterna.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loParametros)
                If Not plComandoValido Then Return False
            End If
        Else
            If loDevolucionInterna.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", True)
                loParametros.Add("lnValorRecargo", loDevolucionInterna.poRecargo.pnPorcentaje)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loParametros)
                If Not plComandoValido Then Return False
            End If
        End If

        Dim lcComentarioAntesDelSubtotal As String = ""

        If (Not String.IsNullOrEmpty(loDevolucionInterna.mDato("documento_generado", "String"))) Then
            lcComentarioAntesDelSubtotal = "#Documento: " & loDevolucionInterna.mDato("documento_generado", "String")
        End If

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        loParametros.Add("lcComentario", lcComentarioAntesDelSubtotal)
        mImprimirSubTotalNC(loParametros)
        If Not plComandoValido Then Return False

        '* 4. Aplicar pago de la Nota de Credito
        If loDevolucionInterna.paFormasPago.Count > 0 Then
            loParametros.Clear()
            ' As with the debit note, only the first payment form is used, and an empty list falls
            ' back to form 1.
            loParametros.Add("lnFormaPago", loDevolucionInterna.paFormasPago.Item(0).pcForma)
            mAplicarPagoTotalNC(loParametros)
            If Not plComandoValido Then Return False
        Else
            'Aplicando pago por defecto
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalNC(loParametros)
            If Not plComandoValido Then Return False
        End If
        '* 5. Cerrar Nota de Credito Devolucion
        Call mCerrarNotaDeCredito(Nothing)


        '* 6. Actualizar datos del nuevo documento fiscal en la interfaz diferida
        lcArchivoTemporal = Guid.NewGuid().ToString("N") & ".txt"
        lcDirectorioTemporal = goConfiguracion.mObtenerCarpetaTemporal()

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)
        ' Each value comes from a separate status read, with the same fallbacks as the debit note.
        loDevolucionInterna.mGuardarImpresoraFiscal(mObtenerSerialImpresora(loParametros))
        loDevolucionInterna.mGuardarNumeroFiscal(mObtenerUltimaNotaCredito(loParametros))
        loDevolucionInterna.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loParametros)) + 1).ToString("0000"))
        loDevolucionInterna.mGuardarFechaFiscal(mObtenerFechaImpresora(loParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    '* 3. Abrir Nota de Credito
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito
        ' Same field order and failure handling as mAbrirNotaDeDebito, but it raises and lowers
        ' the credit-note flag instead.
        Dim laCommandos As ArrayList = New ArrayList()
        Dim lcCommandoEnviado As String = ""
        Dim lcIndice As String = ""
        Dim lnPosicionEnComando As Integer = -1

        llNotaDeCreditoAbierta = True

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeCredito")
        goServicios.mLog("*******************")

        goServicios.mLog("iS*" & loParametros.Item("lcNombreCliente"))
        llComandoValido = loImpresora.SendCmd("iS*" & loParametros.Item("lcNombreCliente"))
        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iR*" & loParametros.Item("lcRifCliente"))
        llComandoValido = loImpresora.SendCmd("iR*" & loParametros.Item("lcRifCliente"))
        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iF*" & loParametros.Item("lcFacturaOrigen"))
        llComandoValido = loImpresora.SendCmd("iF*" & loParametros.Item("lcFacturaOrigen"))
        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iI*" & loParametros.Item("lcImpresoraOrigen"))
        llComandoValido = loImpresora.SendCmd("iI*" & loParametros.Item("lcImpresoraOrigen"))
        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        goServicios.mLog("iD*" & loParametros.Item("lcFechaOrigen"))
        llComandoValido = loImpresora.SendCmd("iD*" & loParametros.Item("lcFechaOrigen"))
        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Exit Sub
        End If

        'Recibir y filtrar líneas de la 1 a la 12
        For lnLineaComentario As Integer = 1 To 12
            Dim lcNumeroLinea As String = "lcLinea" & Format(lnLineaComentario, "00")

            If (loParametros.ContainsKey(lcNumeroLinea)) Then
                laCommandos.Add(loParametros.Item(lcNumeroLinea))
                lnPosicionEnComando = lnLineaComentario
            Else
                laCommandos.Add("")
            End If
        Next


        'Iniciar comandos desde la linea 1 a la última usada
        For i As Integer = 0 To lnPosicionEnComando
            If (i = lnPosicionEnComando) Then Exit For

            lcIndice = Format(i, "00")
            lcCommandoEnviado = mValidarCaracteresAdmitidos(laCommandos.Item(i))
            lcCommandoEnviado = mQuitarAcentos(lcCommandoEnviado)

            goServicios.mLog("i" & lcIndice & lcCommandoEnviado)
            llComandoValido = loImpresora.SendCmd("i" & lcIndice & lcCommandoEnviado)

            If Not llComandoValido Then
                llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next
    End Sub

    '* 4. Registrar Articulo en Nota de Credito Fiscal
    Public Sub mRegistrarArticuloNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC
        ' Credit-note items start with d and a tax digit: d0 for exempt and d1 to d3 for the three
        ' rates. The price, quantity and description parts match the invoice layout.
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")    'En esta serie sólo dos decimales
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad") 'En esta serie son tres decimales
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))
        Dim lcPrecio As String
        Dim lcCantidad As String
        Dim lcComando As String

        '* Varificar valores
        If lnPrecio > ln_PU_Maximo Then Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        If lnPrecio < 0 Then Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        If lnCantidad > ln_CantidadMaxima Then Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        If lnCantidad < 0 Then Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        If lnCantidad * lnPrecio > ln_PU_Maximo Then Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnCantidad * lnPrecio).ToString("0,000.00"))
        lnPrecio = Decimal.Round(lnPrecio, 2)
        lnCantidad = Decimal.Round(lnCantidad, 3)
        '* Recibir y calcular cantidades
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        If (loParametros.ContainsKey("llComentariosAntesArticulo")) Then llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        'hace la validacion de comentarios que se reciban
        For i As Integer = 1 To 5
            Dim lcNumeroComentario = "lcComentario" & i.ToString()

            If (loParametros.ContainsKey(lcNumeroComentario)) Then
                laComentario.Add(Left(loParametros.Item(lcNumeroComentario), 40))
            End If
        Next

        lcPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        'Si se desea cambiar el comportamiento de la detección de letras para la cantidad intentar con el código
        'http://www.howtobuildsoftware.com/index.php/how-do/cxc/regex-vbnet-wpf-regex-string-check-decimal-place

        Select Case lcCodigoImpuesto
            Case "e"
                'Exento
                lcComando = "d0" & lcPrecio & lcCantidad & lcDescripcion
            Case "1"
                'Tipo 1
                lcComando = "d1" & lcPrecio & lcCantidad & lcDescripcion
            Case "2"
                'Tipo 2
                lcComando = "d2" & lcPrecio & lcCantidad & lcDescripcion
            Case "3"
                'Tipo 3
                lcComando = "d3" & lcPrecio & lcCantidad & lcDescripcion
            Case "x"
                'Impuesto basado en porcentaje; se intenta obtener un código de impuesto de los ya registrados o bien se registra el impuesto enviado.
                Dim lnConsulta As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' Column 2 of the tax table supplies the digit that follows d.
                Dim lcConsulta As Char = mObtenerCodigoImpuesto(lnConsulta, False, True)

                If (lcConsulta = "x"c) Then Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnConsulta.ToString())

                lcComando = "d" & lcConsulta & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        If (llComentariosAntesArticulo) Then
            For Each comentarioAntesArticulo As String In laComentario
                goServicios.mLog("@" & comentarioAntesArticulo)
                llComandoValido = loImpresora.SendCmd("@" & comentarioAntesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If


        goServicios.mLog(lcComando)
        llComandoValido = loImpresora.SendCmd(lcComando)

        If (llComandoValido AndAlso Not llComentariosAntesArticulo) Then
            For Each comentarioDespuesArticulo As String In laComentario
                goServicios.mLog("@" & comentarioDespuesArticulo)
                llComandoValido = loImpresora.SendCmd("@" & comentarioDespuesArticulo)
                If Not llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    '* 4. Eliminar Articulo de Nota de Credito Fiscal
    Public Sub mEliminarArticuloNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    '* 4. Anular Ultimo Articulo por Nota de Credito Fiscal 
    Public Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC
        goServicios.mLog("k")
        ' Same k command as on invoices; no flag changes.
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    '* 5. Anular Nota de Credito Fiscal
    Public Sub mAnularNotaDeCredito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        goServicios.mLog("7")
        ' Cancels with 7 and clears the credit-note flag only when the printer accepts the
        ' command.
        llComandoValido = loImpresora.SendCmd("7")

        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        End If
    End Sub

    '* 6. Imprimir Subtotal de Nota de Credito (mismo subtotal y comentario que la factura)
    Public Sub mImprimirSubTotalNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalNC
        ' The credit-note subtotal is the invoice subtotal command with the same comment handling.
        mImprimirSubTotalFF(loParametros)
    End Sub

    '* 7. Aplicar Pago Parcial en Nota de Credito Fiscal
    Public Sub mAplicarPagoParcialNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC
        ' Also serves debit notes through mAplicarPagoParcialND. Unlike the invoice version, the
        ' amount uses lc_Formato_PU: form 2 with 80 is sent as 2020000008000.
        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")
        lnMontoPago = Decimal.Round(lnMontoPago, 2)
        Dim lnFormaPago As Integer = 1
        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcFormaPagoRecibida As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPagoRecibida) Then lnFormaPago = CInt(lcFormaPagoRecibida)
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then lnFormaPago = 1
        End If
        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        Dim lcMontoPago As String = Format(lnMontoPago, lc_Formato_PU).Replace(".", "")

        goServicios.mLog("2" & lcFormaPago & lcMontoPago)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcMontoPago)
    End Sub

    '* 8. Aplicar Pago Total a Nota de Credito Fiscal + Cierre de la Nota de Credito Fiscal 
    Public Sub mAplicarPagoTotalNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC
        ' Same form rules as the invoice total payment; on success only the credit-note flag is
        ' cleared.
        Dim lnFormaPago As Integer = 1
        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcFormaPagoRecibida As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPagoRecibida) Then
                lnFormaPago = CInt(lcFormaPagoRecibida)
            End If
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then lnFormaPago = 1
        End If
        Dim lcFormaPago As String = Format(lnFormaPago, "00")

        goServicios.mLog("1" & lcFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcFormaPago)
        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        End If
    End Sub

    '* 9. Cerrar Nota de Credito Fiscal
    Public Sub mCerrarNotaDeCredito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito
        ' Same 199 command as the other closes; the flags stay as they are.
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")
    End Sub

    '* 10. Aplicar Descuento a Nota de Credito Fiscal
    Public Sub mAplicarDescuentoNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC
        ' Same as mAplicarDescuentoND: fixed amounts use lc_Formato_PU, and the global subtotal
        ' goes through mImprimirSubTotalNC.
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcValor As String = ""
        If (loParametros.ContainsKey("llAplicarGlobal")) Then llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        If (loParametros.ContainsKey("llComentarioAntes")) Then llComentarioAntes = CBool(loParametros.Item("llComentarioAntes"))
        If (loParametros.ContainsKey("lcComentario")) Then lcComentario = Trim(loParametros.Item("lcComentario"))


        If (llEsPorcentaje) Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
        End If
        lnValorDescuento = Decimal.Round(lnValorDescuento, 2)

        If (llAplicarGlobal) Then
            Dim loParams As New System.Collections.Generic.Dictionary(Of String, Object)()
            mImprimirSubTotalNC(loParams)
        End If

        If Not llComandoValido Then Exit Sub

        If (llComentarioAntes) Then	' Si el comentario se envio para que apareciera antes de aplicar el descuento, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If

        If Not llComandoValido Then Exit Sub

        If (llEsPorcentaje) Then
            lcValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcValor)
        Else
            lcValor = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcValor)
        End If
        If Not llComandoValido Then Exit Sub	 ' Si falla el comando anterior se sale del procedimiento y se retorna resultado al objeto llamante

        If (Not llComentarioAntes) Then	' Si el comentario se envio para que apareciera despues de aplicar el descuento, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If
    End Sub

    '* 11. Aplicar Recargo a Nota de Credito Fiscal
    Public Sub mAplicarRecargoNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC
        ' Also runs for debit notes through mAplicarRecargoND, so both note types send q+ with
        ' lc_Formato_PU digits (50 becomes q+0000005000). The global subtotal goes through
        ' mImprimirSubTotalNC.
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcValor As String = ""
        If (loParametros.ContainsKey("llAplicarGlobal")) Then llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        If (loParametros.ContainsKey("llComentarioAntes")) Then llComentarioAntes = CBool(loParametros.Item("llComentarioAntes"))
        If (loParametros.ContainsKey("lcComentario")) Then lcComentario = Trim(loParametros.Item("lcComentario"))


        If (llEsPorcentaje) Then
            If (lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D) Then Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
        Else
            If (lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo) Then Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
        End If
        lnValorRecargo = Decimal.Round(lnValorRecargo, 2)

        If (llAplicarGlobal) Then
            Dim loParams As New System.Collections.Generic.Dictionary(Of String, Object)()
            mImprimirSubTotalNC(loParams)
        End If

        If Not llComandoValido Then Exit Sub

        If (llComentarioAntes) Then	' Si el comentario se envio para que apareciera antes de aplicar el recargo, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If

        If Not llComandoValido Then Exit Sub

        If (llEsPorcentaje) Then
            lcValor = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcValor)
            llComandoValido = loImpresora.SendCmd("p+" & lcValor)
        Else
            lcValor = Format(lnValorRecargo, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q+" & lcValor)
            llComandoValido = loImpresora.SendCmd("q+" & lcValor)
        End If
        If Not llComandoValido Then Exit Sub	 ' Si falla el comando anterior se sale del procedimiento y se retorna resultado al objeto llamante

        If (Not llComentarioAntes) Then	' Si el comentario se envio para que apareciera despues de aplicar el recargo, lo imprimo 
            If (lcComentario.Length > 0) Then
                goServicios.mLog("@" & Left(lcComentario, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
            End If
        End If
    End Sub

    '* ########################################################################
    '* ############ 1. Documento No Fiscal
    '* ########################################################################

    '* 2. Abrir Documento No Fiscal o Click in PreTicket
    Public Sub mAbrirDocumentoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        '* Loguear mensaje 
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirDocumentoNoFiscal")
        goServicios.mLog("*******************")

        ' The opening text is printed as an ordinary non-fiscal line. The flag is set only when it
        ' is accepted, so a lost connection leaves the document marked closed.
        Call mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
        If llComandoValido Then llDocumentoNoFiscalAbierto = True
    End Sub

    '* 2. Imprimir Texto No Fiscal
    Public Sub mImprimirTextoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal
        ' The command is 8, then a second character (0 here, 1 in mCerrarDocumentoNoFiscal), then
        ' a format character and the filtered text. Format "e" with the text "HOLA" goes out as
        ' 80>HOLA.
        Dim lcLetraFormato As String = "0"
        Dim lcFormato As String = "0"

        ' plConexionAbierta queries the printer on each call and sets plComandoValido to False
        ' when it fails, so this early exit still reports failure.
        If Not plConexionAbierta Then Exit Sub

        If loParametros.ContainsKey("lcFormato") Then
            Dim lcPropuesta As String = Trim(loParametros.Item("lcFormato"))
            If String.IsNullOrEmpty(lcPropuesta) Then lcPropuesta = ""

            ' Unknown or empty format names fall back to 0.
            Select Case lcPropuesta
                Case "n"
                    'Normal
                    lcFormato = "*"
                Case "c"
                    'Condensado
                    lcFormato = "!"
                Case "nc"
                    'Normal Condensado
                    lcFormato = ChrW(161)
                Case "e"
                    'Enfatizado
                    lcFormato = ">"
                Case "d"
                    'Doble alto
                    lcFormato = "$"
                Case Else
                    lcFormato = "0"
            End Select
        End If

        ' Line breaks and tabs lie outside the admitted range and become ?, so callers send one
        ' line per call.
        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal)

        goServicios.mLog("8" & lcLetraFormato & lcFormato & lcTextoNoFiscal)
        llComandoValido = loImpresora.SendCmd("8" & lcLetraFormato & lcFormato & lcTextoNoFiscal)
    End Sub

    '* 3. Cerrar Documento No Fiscal o Click in PreTicket
    Public Sub mCerrarDocumentoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal
        ' Same layout as mImprimirTextoNoFiscal with 1 as the second character. The closing text
        ' is printed, and the non-fiscal flag is cleared only when it is accepted.
        Dim lcLetraFormato As String = "1"
        Dim lcFormato As String = "0"

        If Not plConexionAbierta Then Exit Sub

        If loParametros.ContainsKey("lcFormato") Then
            Dim lcPropuesta As String = Trim(loParametros.Item("lcFormato"))
            If String.IsNullOrEmpty(lcPropuesta) Then lcPropuesta = ""

            Select Case lcPropuesta
                Case "n"
                    'Normal
                    lcFormato = "*"
                Case "c"
                    'Condensado
                    lcFormato = "!"
                Case "nc"
                    'Normal Condensado
                    lcFormato = ChrW(161)
                Case "e"
                    'Enfatizado
                    lcFormato = ">"
                Case "d"
                    'Doble alto
                    lcFormato = "$"
                Case Else
                    lcFormato = "0"
            End Select
        End If

        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal)
        goServicios.mLog("8" & lcLetraFormato & lcFormato & lcTextoNoFiscal)
        llComandoValido = loImpresora.SendCmd("8" & lcLetraFormato & lcFormato & lcTextoNoFiscal)
        If llComandoValido Then llDocumentoNoFiscalAbierto = False
    End Sub

    Public Sub mImprimirCierreX(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
        Dim lcLetraCierreDetallado As String
        ' Both keys must be present, because Dictionary.Item throws KeyNotFoundException
        ' otherwise. plComandoValido is False when either command is rejected.
        Dim llCierreDetallado As Boolean = loParametros.Item("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros.Item("llBorrarLuegoDeImprimir")

        ' A detailed report sends I0X; otherwise I1X is sent.
        If llCierreDetallado Then
            lcLetraCierreDetallado = "0"
        Else
            lcLetraCierreDetallado = "1"
        End If


        llComandoValido = loImpresora.SendCmd("I" & lcLetraCierreDetallado & "X")


        ' The second command is sent even when the first was rejected; AndAlso keeps
        ' plComandoValido True only when both were accepted.
        If llBorrarLuegoDeImprimir Then
            'Borrar
            llComandoValido = loImpresora.SendCmd("X1X") AndAlso llComandoValido
        End If
    End Sub

    ''' <summary>
    ''' Same key requirements and result rule as mImprimirCierreX, with Z in place of X: I0Z or I1Z,
    ''' then X1Z when requested.
    ''' </summary>
    Public Sub mImprimirCierreZ(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ
        Dim lcLetraCierreDetallado As String
        Dim llCierreDetallado As Boolean = loParametros.Item("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros.Item("llBorrarLuegoDeImprimir")

        If llCierreDetallado Then
            lcLetraCierreDetallado = "0"
        Else
            lcLetraCierreDetallado = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcLetraCierreDetallado & "Z")

        If llBorrarLuegoDeImprimir Then
            'Borrar
            llComandoValido = loImpresora.SendCmd("X1Z") AndAlso llComandoValido
        End If
    End Sub

    '* ########################################################################
    '* ############ 7. Lectura de Reportes desde la Impresora Fiscal
    '* ########################################################################
    Public Function mObtenerReporteFacturasFecha(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteFacturasFecha
        Return ""
    End Function

    Public Function mObtenerReporteNotasCreditoFecha(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteNotasCreditoFecha
        Return ""
    End Function

    Public Function mObtenerReporteDNFFecha(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteDNFFecha
        Return ""
    End Function

    Public Function mObtenerReporteCierresZFecha(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteCierresZFecha
        Return ""
    End Function

    '* ########################################################################
    '* ############ 2. Impresión de Reportes Fiscales
    '* ########################################################################

    Public Sub mImprimirReporteFechaCierreX() Implements giFiscalGenerica.mImprimirReporteFechaCierreX
    End Sub

    Public Sub mImprimirReporteFechaCierreZ() Implements giFiscalGenerica.mImprimirReporteFechaCierreZ
    End Sub

    Public Sub mImprimirReporteNumeroCierreX() Implements giFiscalGenerica.mImprimirReporteNumeroCierreX
    End Sub

    Public Sub mImprimirReporteNumeroCierreZ() Implements giFiscalGenerica.mImprimirReporteNumeroCierreZ
    End Sub

    '* ########################################################################
    '* ############ 2. Impresión de Documentos Originales
    '* ########################################################################
    '* @1. Impresión de Facturas Fiscales Originales por Fecha
    '* 4. Reimprimir Factura Fiscal Original
    Public Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
        Dim ldDesdeFecha As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros.Item("ldHastaFecha")
        ' Each date becomes seven characters, a literal 0 followed by yyMMdd. The two dates are
        ' sent after Rf as the start and end of the range, and the time of day plays no part. Both
        ' keys are required.
        Dim lcDesdeFactura As String = ldDesdeFecha.ToString("0yyMMdd")
        Dim lcHastaFactura As String = ldHastaFecha.ToString("0yyMMdd")
        Dim lcComando As String = "Rf" & lcDesdeFactura & lcHastaFactura

        llComandoValido = loImpresora.SendCmd(lcComando)
    End Sub

    '* 4. Reimprimir Factura Fiscal Original
    Public Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero
        Dim lcDesdeFactura As String = CStr(loParametros.Item("lcDesdeFactura")).Trim()
        Dim lcHastaFactura As String = CStr(loParametros.Item("lcHastaFactura")).Trim()
        ' Numbers are trimmed, and an eight-digit number with a leading zero drops that zero, so
        ' "00001234" becomes "0001234".
        If Regex.IsMatch(lcDesdeFactura, "^0[0-9]{7}$") Then lcDesdeFactura = Right(lcDesdeFactura, 7)
        If Regex.IsMatch(lcHastaFactura, "^0[0-9]{7}$") Then lcHastaFactura = Right(lcHastaFactura, 7)
        ' Anything that is not exactly seven digits at this point throws before any command is
        ' sent; "12345" fails here, for example.
        If Not Regex.IsMatch(lcDesdeFactura, "^[0-9]{7}$") Then
            Throw New Exception("El parámetro 'Factura de Inicio' debe tener exactamente 7 dígitos: '" & lcDesdeFactura & "'.")
        End If
        If Not Regex.IsMatch(lcHastaFactura, "^[0-9]{7}$") Then
            Throw New Exception("El parámetro 'Factura de Fin' debe tener exactamente 7 dígitos: '" & lcHastaFactura & "'.")
        End If

        llComandoValido = loImpresora.SendCmd("RF" & lcDesdeFactura & lcHastaFactura)
    End Sub

    '* @2. Impresión de Facturas Fiscales Anuladas Originales por Fecha
    '* @NO APICA PARA ESTA MARCA (EN PRIMERA INSTANCIA)

    ''3*. Impresión de Notas de Créditos Originales
    '* 5. Reimprimir Nota de Credito fiscal original
    Public Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
        Dim ldDesdeFecha As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros.Item("ldHastaFecha")
        ' Same seven-character date layout as the invoice reprint, sent after Rc.
        Dim lcDesdeNCR As String = ldDesdeFecha.ToString("0yyMMdd")
        Dim lcHastaNCR As String = ldHastaFecha.ToString("0yyMMdd")
        Dim lcComando As String = "Rc" & lcDesdeNCR & lcHastaNCR

        llComandoValido = loImpresora.SendCmd(lcComando)
    End Sub

    '5*. Reimprimir Notas de Crédito por Número
    Public Sub mReimprimirNotaDeCreditoNumero(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoNumero
    End Sub

    '4*. Impresión de Documentos No Fiscales Fechas Originales 
    Public Sub mReimprimirDocumentoNoFiscalFecha() Implements giFiscalGenerica.mReimprimirDocumentoNoFiscalFecha
    End Sub

    '4*. Reimprimir Documentos No Fiscales Número
    Public Sub mReimprimirDocumentoNoFiscalNumero() Implements giFiscalGenerica.mReimprimirDocumentoNoFiscalNumero
    End Sub

    '5*. Impresión de Cierre X Fechas Originales 
    Public Sub mReimprimirCierreXFecha() Implements giFiscalGenerica.mReimprimirCierreXFecha
        'No aplica para esta impresora
    End Sub

    '5*. Reimprimir Cierre X Número
    Public Sub mReimprimirCierreXNumero() Implements giFiscalGenerica.mReimprimirCierreXNumero
        'No aplica para esta impresora
    End Sub

    '6*. Impresión de Cierre Z por Fecha
    Public Sub mReimprimirCierreZFecha() Implements giFiscalGenerica.mReimprimirCierreZFecha
        'No aplica para esta impresora
    End Sub

    '6*. Reimprimir Cierres Zs Número
    Public Sub mReimprimirCierreZNumero() Implements giFiscalGenerica.mReimprimirCierreZNumero
        'No aplica para esta impresora
    End Sub

    '7*. Impresión de Reportes de Cierre por Fecha
    Public Sub mReimprimirReporteCierreFecha() Implements giFiscalGenerica.mReimprimirReporteCierreFecha
        'No aplica para esta impresora
    End Sub

    '7*. Reimprimir Reportes de Cierre Número
    Public Sub mReimprimirReporteCierreNumero() Implements giFiscalGenerica.mReimprimirReporteCierreNumero
        'No aplica para esta impresora
    End Sub

    Public Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia
        Dim loRetorno As New goDatosCierre()
        ' Reads the current Z counter and parses that closure's report. A failed status read
        ' throws here, unlike the mObtener helpers, which catch it.
        Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
        Dim lnNumeroCierre As Integer = lrReporte.DailyClosureCounter

        Return mLeerCierreDiaPorNumero(lnNumeroCierre.ToString())
    End Function

    Public Function mLeerCierreDiaPorNumero(lcNumeroCierreZ As String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero
        Dim loRetorno As New goDatosCierre()
        ' Asks the printer to write one Z report to a file, reads and deletes that file, and then
        ' builds totals from the lines recognised by their leading words. The file name is a
        ' random ten-character prefix followed by -Z1.txt in the configured temporary folder.
        Dim lcFilePath As String = goConfiguracion.mObtenerCarpetaTemporal() & "/~" & Guid.NewGuid().ToString("N").ToUpper().Substring(0, 10)
        Dim lcArchivo As String = lcFilePath & "-Z1.txt"
        ' Amounts and counts are parsed with the es-VE culture's number separators.
        Dim loCultureInfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("es-VE")
        Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
        loRetorno.pcImpresora = lrReporte.RegisteredMachineNumber

        ' pcDocumento is four characters: "12" becomes "0012", and a longer value keeps its first
        ' four characters, so "123456" gives "1234".
        If lcNumeroCierreZ.Length > 4 Then
            loRetorno.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loRetorno.pcDocumento = Right("0000" & lcNumeroCierreZ, 4)
        End If

        ' The number sent is seven digits. "12" becomes "0000012" and is used as both start and
        ' end of the range: U4Z00000120000012.
        If lcNumeroCierreZ.Length > 7 Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            lcNumeroCierreZ = Right("0000000" & lcNumeroCierreZ, 7)
        End If

        Dim lcCommando As String = "U4Z" & lcNumeroCierreZ & lcNumeroCierreZ
        loImpresora.UploadReportCmd(lcCommando, lcArchivo)

        ' ReadAllText throws when the printer did not create the file, and in that case the file
        ' is not deleted.
        Dim lcContenido As String = My.Computer.FileSystem.ReadAllText(lcArchivo)
        System.IO.File.Delete(lcArchivo)
        ' LF is removed and the text is split on CR, so lines ending in CRLF or CR both separate
        ' cleanly.
        lcContenido = lcContenido.Replace(vbLf, "")
        ' A report shorter than three characters counts as empty. The number is returned in
        ' brackets, for example "[0012]", with the current time and zero totals.
        If String.IsNullOrWhiteSpace(lcContenido) OrElse lcContenido.Length < 3 Then
            loRetorno.pcDocumento = "[" & loRetorno.pcDocumento & "]"
            loRetorno.pdFecha = Date.Now
            Return loRetorno
        Else
            Dim laLineas As String() = lcContenido.Split(Chr(13))
            Dim lcPendiente As String
            Dim lnAjuste As Decimal
            Dim llNoHaPasadoPorLineaFecha As Boolean = True
            For Each lcLinea As String In laLineas
                ' Only the first FECHA line sets the date. The date is read from characters 8 to
                ' 17 as day, month and year, and the time from the last five characters as hours
                ' and minutes.
                If llNoHaPasadoPorLineaFecha AndAlso lcLinea.StartsWith("FECHA", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, 8, 10)
                    Dim lnAno As Integer = Integer.Parse(Right(lcPendiente, 4))
                    Dim lnMes As Integer = Integer.Parse(Mid(lcPendiente, 4, 2))
                    Dim lnDia As Integer = Integer.Parse(Left(lcPendiente, 2))
                    lcPendiente = Right(lcLinea, 5)
                    Dim lnHora As Integer = Integer.Parse(Left(lcPendiente, 2))
                    Dim lnMinutos As Integer = Integer.Parse(Right(lcPendiente, 2))
                    loRetorno.pdFecha = New Date(lnAno, lnMes, lnDia, lnHora, lnMinutos, 0)
                    llNoHaPasadoPorLineaFecha = False
                ElseIf lcLinea.StartsWith("EFECTIVO", StringComparison.InvariantCultureIgnoreCase) Then
                    ' LastIndexOf is zero-based and Mid is one-based, so +2 starts right after the
                    ' last space: "EFECTIVO 1.234,56" yields "1.234,56", which es-VE reads as
                    ' 1234.56. Repeated lines with the same prefix add up.
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnBrutoEfectivo += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("DEBITO", StringComparison.InvariantCultureIgnoreCase) OrElse lcLinea.StartsWith("CREDITO", StringComparison.InvariantCultureIgnoreCase) OrElse lcLinea.StartsWith("TARJETA", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnBrutoTarjeta += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("CHEQUE", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnBrutoCheque += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnFactura_Exento += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("TTL IVA VTA", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnFactura_Iva += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("ULT.FACTURA", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pcFactura_Ultima = lcPendiente
                ElseIf lcLinea.StartsWith("#FACD", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    ' Counts replace any earlier value instead of adding to it. A non-numeric tail
                    ' throws here and on the Decimal.Parse lines, but not on the AJ lines.
                    loRetorno.pnFactura_Cantidad = Integer.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("TTL NC", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnNcr_Bruto += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("TTL IVA NC", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnNcr_Iva += Decimal.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("ULT.NOTA.CREDITO", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pcNcr_Ultima = lcPendiente
                ElseIf lcLinea.StartsWith("#NCD", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    loRetorno.pnNcr_Cantidad = Integer.Parse(lcPendiente, loCultureInfo)
                ElseIf lcLinea.StartsWith("AJ.EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    ' AJ.EXENTO and AJ.BI both add into pnDescuento; only AJ.IVA goes to
                    ' pnIvaDescuento. Heading lines such as "AJ.EXENTO VV" or "AJ.IVA" end in
                    ' text rather than an amount and add nothing.
                    If Decimal.TryParse(lcPendiente, Globalization.NumberStyles.Number, loCultureInfo, lnAjuste) Then loRetorno.pnDescuento += lnAjuste
                ElseIf lcLinea.StartsWith("AJ.BI", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    If Decimal.TryParse(lcPendiente, Globalization.NumberStyles.Number, loCultureInfo, lnAjuste) Then loRetorno.pnDescuento += lnAjuste
                ElseIf lcLinea.StartsWith("AJ.IVA", StringComparison.InvariantCultureIgnoreCase) Then
                    lcPendiente = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                    If Decimal.TryParse(lcPendiente, Globalization.NumberStyles.Number, loCultureInfo, lnAjuste) Then loRetorno.pnIvaDescuento += lnAjuste
                End If
            Next
            Return loRetorno
        End If
    End Function

    Public Function mConectarImpresora(lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        ' The port is stored before connecting, so it stays set for later calls to
        ' mConectarImpresoraAuto even if this attempt fails.
        pcPuertoImpresora = lcPuerto
        Return mConectarImpresoraAuto()
    End Function

    Public Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto
        Dim llResultado As Boolean

        ' An empty port fails without touching loImpresora. Otherwise the first call creates the
        ' Tfhka object, and later calls close and reopen it on the current port.
        If (String.IsNullOrWhiteSpace(pcPuertoImpresora)) Then
            llResultado = False
        Else
            Try
                If (loImpresora Is Nothing) Then
                    loImpresora = New TfhkaNet.IF.VE.Tfhka()
                    If Not loImpresora Is Nothing Then
                        loImpresora.OpenFpCtrl(pcPuertoImpresora)
                    End If
                Else
                    loImpresora.CloseFpCtrl()
                    loImpresora.OpenFpCtrl(pcPuertoImpresora)
                End If

                ' Success needs both an open port and a positive CheckFPrinter. Any exception
                ' counts as failure, and loImpresora is kept either way.
                llResultado = loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter()
            Catch ex As Exception
                llResultado = False
            End Try

        End If

        Return llResultado
    End Function

    Public Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
        ' Closes the port but keeps the object, so mConectarImpresoraAuto later reopens the same
        ' instance. The open-document flags are not reset.
        If (Not loImpresora Is Nothing) Then
            loImpresora.CloseFpCtrl()
        End If
    End Sub

    Public Sub mAvanzarPapel(lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel
    End Sub

    Public Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel
    End Sub

    Public Sub mAbrirGaveta(lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta
    End Sub

    Public Sub mResetearImpresora(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora
        ' Sends a cancel (7), then prints one non-fiscal line with format 0 (800 followed by the
        ' text) and closes it with 810. Only the last result remains in llComandoValido, and no
        ' open flag is cleared.
        llComandoValido = loImpresora.SendCmd("7")
        llComandoValido = loImpresora.SendCmd("800Comprobante de reseteo de Impresora Fiscal")
        llComandoValido = loImpresora.SendCmd("810")
    End Sub

    Public Function mValidarCaracteresAdmitidos(lcCadena As String, Optional lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos
        ' Keeps characters with codes 32 to 127 and maps the common accented vowels and c-cedilla
        ' to plain letters, ª and º to *, and the acute accent to an apostrophe. Everything else,
        ' including ñ, CR, LF and tab, becomes ?, so "Ñandú" becomes "?andu". Each input character
        ' yields exactly one output character.
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim lcAcentuadas As Dictionary(Of String, String) =
            New Dictionary(Of String, String) From {
                {"á", "a"},
                {"é", "e"},
                {"í", "i"},
                {"ó", "o"},
                {"ú", "u"},
                {"Á", "A"},
                {"É", "E"},
                {"Í", "I"},
                {"Ó", "O"},
                {"Ú", "U"}
            }
        'Aceptando letras ASCII padre inferior
        For Each c As Char In lcCadena
            Dim i As Integer = AscW(c)

            If 32 <= i AndAlso i <= 127 Then
                sb.Append(c)
            Else
                Select Case c
                    Case ChrW(231) ' ç
                        sb.Append("c")
                    Case ChrW(199) 'Ç
                        sb.Append("C")
                    Case "á"c, "é"c, "í"c, "ó"c, "ú"c, "Á"c, "É"c, "Í"c, "Ó"c, "Ú"c
                        sb.Append(lcAcentuadas(c))
                    Case ChrW(249), ChrW(251), ChrW(252)   'ù,û,ü
                        sb.Append("u")
                    Case ChrW(217), ChrW(219), ChrW(220) 'Ù ,Û ,Ü 
                        sb.Append("U")
                    Case ChrW(242), ChrW(244), ChrW(246)   'ò,ô,ö
                        sb.Append("o")
                    Case ChrW(210), ChrW(212), ChrW(214)   'Ò ,Ô ,Ö
                        sb.Append("O")
                    Case ChrW(236), ChrW(238), ChrW(239) 'ì,î,ï
                        sb.Append("i")
                    Case ChrW(204), ChrW(206), ChrW(207) 'Ì,Î,Ï
                        sb.Append("I")
                    Case ChrW(232), ChrW(234), ChrW(235)   'è,ê,ë
                        sb.Append("e")
                    Case ChrW(200), ChrW(202), ChrW(203)   'È,Ê,Ë 
                        sb.Append("E")
                    Case ChrW(224), ChrW(226), ChrW(228), ChrW(229)   'à,â,ä,å
                        sb.Append("a")
                    Case ChrW(192), ChrW(194), ChrW(196), ChrW(197)   'À,Â,Ä,Å 
                        sb.Append("A")
                    Case ChrW(170), ChrW(186)
                        sb.Append("*")
                    Case ChrW(39), ChrW(96), ChrW(180)
                        sb.Append(ChrW(39))
                    Case Else
                        sb.Append("?")
                End Select
            End If
        Next

        Return sb.ToString()
    End Function

    Public Function mQuitarAcentos(lcCadena As String) As String
        ' Replaces the ten accented vowels and their capitals with plain letters and copies every
        ' other character unchanged.
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()

        For Each c As Char In lcCadena
            Select Case c
                Case "á"c
                    sb.Append("a")
                    Exit Select
                Case "é"c
                    sb.Append("e")
                    Exit Select
                Case "í"c
                    sb.Append("i")
                    Exit Select
                Case "ó"c
                    sb.Append("o")
                    Exit Select
                Case "ú"c
                    sb.Append("u")
                    Exit Select
                Case "Á"c
                    sb.Append("A")
                    Exit Select
                Case "É"c
                    sb.Append("E")
                    Exit Select
                Case "Í"c
                    sb.Append("I")
                    Exit Select
                Case "Ó"c
                    sb.Append("O")
                    Exit Select
                Case "Ú"c
                    sb.Append("U")
                    Exit Select
                Case Else
                    sb.Append(c)
                    Exit Select
            End Select
        Next
        'añadido
        lcCadena = lcCadena.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
        Return sb.ToString()
    End Function


    Public Function mObtenerReporteEstatus(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As strEstatusImpresora
        Dim loReporte As S1PrinterData
        ' Defaults are set first so that a failed status read still returns a complete structure:
        ' empty numbers and serial, a Z counter of "0000" and the computer's current time.
        Dim lrRetorno As New strEstatusImpresora
        lrRetorno.pcUltimaFactura = String.Empty
        lrRetorno.pcUltimaNCR = String.Empty
        lrRetorno.pcUltimaNDB = String.Empty
        lrRetorno.pcUltimoDocumentoNoFiscal = String.Empty
        lrRetorno.pcUltimoCierreZ = "0000"
        lrRetorno.pcSerialImpresora = String.Empty
        lrRetorno.pdFecha = Date.Now

        Try
            loReporte = loImpresora.GetS1PrinterData()
        Catch ex As Exception
            Return lrRetorno
        End Try

        ' Counters are zero-padded: last invoice 1234 becomes "00001234", and Z counter 7 becomes
        ' "0007".
        lrRetorno.pcUltimaFactura = loReporte.LastInvoiceNumber.ToString("00000000")
        lrRetorno.pcUltimaNCR = loReporte.LastCreditNoteNumber.ToString("00000000")
        lrRetorno.pcUltimaNDB = loReporte.LastDebitNoteNumber.ToString("00000000")
        lrRetorno.pcUltimoDocumentoNoFiscal = loReporte.LastNonFiscalDocNumber.ToString("00000000")
        lrRetorno.pcUltimoCierreZ = loReporte.DailyClosureCounter.ToString("0000")
        lrRetorno.pcSerialImpresora = loReporte.RegisteredMachineNumber
        lrRetorno.pdFecha = loReporte.CurrentPrinterDateTime

        Return lrRetorno
    End Function

    '* ###### COMANDOS ADICIONALES PARA LA PROGRAMACION
    Public Function mObtenerUltimaFactura(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        ' Each of these helpers makes its own status read and turns any exception into a fallback
        ' value instead of throwing.
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            Return lrReporte.LastInvoiceNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            Return lrReporte.LastCreditNoteNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            Return lrReporte.LastNonFiscalDocNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerUltimoCierreDia(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            ' The fallback "0000" lets callers convert it with CInt and add one, giving "0001".
            Return lrReporte.DailyClosureCounter.ToString("0000")
        Catch ex As Exception
            Return "0000"
        End Try
    End Function

    Public Function mObtenerSerialImpresora(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            Return lrReporte.RegisteredMachineNumber
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerFechaImpresora(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) As Date Implements giFiscalGenerica.mObtenerFechaImpresora
        Try
            Dim lrReporte As S1PrinterData = loImpresora.GetS1PrinterData()
            ' Falls back to the computer's clock when the printer cannot be read.
            Return lrReporte.CurrentPrinterDateTime
        Catch ex As Exception
            Return Date.Now
        End Try
    End Function

    Public Sub mCofigurarFormatoPrecio(lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio
        ' Changes the price layout, the price limit and the payment layout together. Only 14+2
        ' touches the quantity fields, and no branch restores them, so after 14+2 the wider
        ' quantity layout remains for later calls.
        Select Case lcFormatoPrecio
            Case "9+1"    '9 enteros y un decimal; el Monto de Pagos lleva 11 enteros. Para su envio el punto debe ser quitado
                ' 12.5 formats as "000000012.5" and goes out as "0000000125", still ten digits but
                ' with one implied decimal.
                lc_Formato_PU = "000000000.0"
                ln_PU_Maximo = 999999999.9D
                lcFormato_FormaPago = "00000000000.0"
            Case "10+0"    '10 enteros sin decimales; el Monto de Pagos lleva 12 enteros
                lc_Formato_PU = "0000000000"
                ln_PU_Maximo = 9999999999D
                lcFormato_FormaPago = "000000000000"
            Case "14+2"    '14 enteros y el Monto de Pagos 15. Para su envio el punto debe ser quitado
                lc_Formato_PU = "00000000000000.00"
                ln_PU_Maximo = 99999999999999.99D
                lcFormato_FormaPago = "000000000000000.00"
                ' 2147483647 / 1000 gives 2147483.647, with quantities sent as seventeen digits
                ' once the point is removed.
                ln_CantidadMaxima = 2147483647 / 1000
                lc_FormatoCantidad = "00000000000000.000"
            Case Else
                ' Unknown names restore the default price layout but set a payment layout of
                ' twelve digits, wider than the initial field value.
                lc_Formato_PU = "00000000.00"
                ln_PU_Maximo = 99999999.99D
                lcFormato_FormaPago = "0000000000.00"
        End Select
    End Sub

    ''' <summary>
    ''' Maps a tax percentage to one command character. On first use with an empty cache, it
    ''' registers 0 plus Tax1 to Tax3 from GetS3PrinterData; a rate equal to one already added keeps
    ''' the earlier entry. llImpuestoFactura selects columns 0 and 1 or columns 2 and 3, and
    ''' llRegistrarArticulo selects the first column of each pair. An unregistered rate returns x,
    ''' which callers turn into an exception.
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(ByVal lnPorcentajeImpuesto As Decimal, _
                                            ByVal llImpuestoFactura As Boolean, _
                                            ByVal llRegistrarArticulo As Boolean) As Char
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())
            'Llenar Diccionario(Of Decimal, Char()) desde el reporte S3
            Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N").ToUpper & ".txt"
            Dim loReporteS3 As S3PrinterData = loImpresora.GetS3PrinterData()
            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)

            ' Zero percent is always present and maps to the exempt characters: space,
            ' non-breaking space and the digit 0 twice.
            laCodigoImpuestoRegistrado.Add(0D, New Char() {" "c, ChrW(160), "0"c, "0"c})

            Dim lnImpuestoS3 As Decimal = loReporteS3.Tax1

            If Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuestoS3) Then
                laCodigoImpuestoRegistrado.Add(lnImpuestoS3, New Char() {"!"c, "¡"c, "1"c, "1"c})
            End If

            lnImpuestoS3 = loReporteS3.Tax2
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuestoS3) Then
                laCodigoImpuestoRegistrado.Add(lnImpuestoS3, New Char() {Chr(34), "¢"c, "2"c, "2"c})
            End If

            lnImpuestoS3 = loReporteS3.Tax3
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuestoS3) Then
                laCodigoImpuestoRegistrado.Add(lnImpuestoS3, New Char() {"#"c, "£"c, "3"c, "3"c})
            End If

        End If

        If (laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto)) Then
            If llImpuestoFactura Then
                'IF
                If llRegistrarArticulo Then
                    ' Invoice item registration, the prefix used by mRegistrarArticuloFF.
                    Return laCodigoImpuestoRegistrado.Item(lnPorcentajeImpuesto)(0)
                Else
                    ' Invoice deletion, the prefix used by mEliminarArticuloFF.
                    Return laCodigoImpuestoRegistrado.Item(lnPorcentajeImpuesto)(1)
                End If
            Else 'ND-NCR
                If llRegistrarArticulo Then
                    ' Note item registration, the digit that mRegistrarArticuloND and
                    ' mRegistrarArticuloNC append after their own prefixes.
                    Return laCodigoImpuestoRegistrado.Item(lnPorcentajeImpuesto)(2)
                Else
                    Return laCodigoImpuestoRegistrado.Item(lnPorcentajeImpuesto)(3)
                End If
            End If
        Else
            Return "x"c
        End If
    End Function

    ''' <summary>
    ''' Returns the cached rates. If the cache is empty, it requests the S3 status as a file in the
    ''' working directory and parses three rates from fixed positions, each four digits divided by
    ''' 100, so "1600" becomes 16. If no file appears, it returns an empty array and leaves the
    ''' cache empty for a later retry.
    ''' </summary>
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        Dim laArregloRetorno As Decimal() = New Decimal() {}

        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N").ToUpper & ".txt"

            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)

            If (System.IO.File.Exists(lcArchivoTemporal)) Then
                Dim lrArchivoLeer As System.IO.StreamReader
                Dim lcArchivoLeido As String

                lrArchivoLeer = System.IO.File.OpenText(lcArchivoTemporal)
                lcArchivoLeido = lrArchivoLeer.ReadToEnd()
                lrArchivoLeer.Close()

                Dim lnPorcentajeImpuesto_01 As Decimal = 0
                ' Decimal.Parse throws when a field is not numeric, which leaves the cache empty
                ' and the file in place.
                Dim lnPorcentajeImpuesto_02 As Decimal = Decimal.Parse(Mid(lcArchivoLeido, 4, 4)) / 100
                Dim lnPorcentajeImpuesto_03 As Decimal = Decimal.Parse(Mid(lcArchivoLeido, 9, 4)) / 100
                Dim lnPorcentajeImpuesto_04 As Decimal = Decimal.Parse(Mid(lcArchivoLeido, 14, 4)) / 100

                System.IO.File.Delete(lcArchivoTemporal)

                ' Zero percent is registered first with the exempt characters, just as in
                ' mObtenerCodigoImpuesto.
                laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto_01, New Char() {" "c, ChrW(160), "0"c, "0"c})

                If (Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto_02)) Then
                    laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto_02, New Char() {"!"c, "¡"c, "1"c, "1"c})
                End If

                If (Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto_03)) Then
                    laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto_03, New Char() {Chr(34), "¢"c, "2"c, "2"c})
                End If

                If (Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto_04)) Then
                    laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto_04, New Char() {"#"c, "£"c, "3"c, "3"c})
                End If
            Else
                Return laArregloRetorno
            End If

        End If

        ' ReDim to Count-1 sizes the array to exactly the number of registered rates, zero
        ' included.
        ReDim laArregloRetorno(laCodigoImpuestoRegistrado.Keys.Count - 1)

        laCodigoImpuestoRegistrado.Keys.CopyTo(laArregloRetorno, 0)
        Return laArregloRetorno
    End Function

    ''' <summary>
    ''' Printer counters as strings ready to store: document numbers with eight digits, the Z
    ''' counter with four, plus the registered serial and the printer's clock.
    ''' </summary>
    Public Structure strEstatusImpresora
        Public pcUltimaFactura As String
        Public pcUltimaNCR As String
        Public pcUltimaNDB As String
        Public pcUltimoDocumentoNoFiscal As String
        Public pcUltimoCierreZ As String
        Public pcSerialImpresora As String
        Public pdFecha As Date
    End Structure

End Class
