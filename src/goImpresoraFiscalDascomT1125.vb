' Drives a fiscal printer through the TfhkaNet Tfhka object by turning fiscal documents and
' parameter dictionaries into command strings sent with SendCmd. mImprimirFacturaFiscal and
' mImprimirDevolucionFiscal build whole documents in a fixed order: numbered lcLineaNN header
' lines, opening, each item, discount or surcharge, subtotal with trailing comments, payment, and
' then reading serial, document number, closure counter and printer date back into the document.
' The lower-level members share state through llComandoValido, the open-document flags and a
' lazily filled tax-code table. mConectarImpresora must run before any member that sends commands.
' Closure figures are read by uploading a Z report to a temporary file and scanning it with the
' class regexes.
Imports System.Text.RegularExpressions
Imports TfhkaNet.[IF]
Imports TfhkaNet.[IF].VE

''' <summary>
''' Driver that implements giFiscalGenerica on top of the TfhkaNet Tfhka object. Every printer
''' command stores its result in llComandoValido. The document methods stop and return early when
''' that flag is False, while bad amounts, codes or numbers throw before anything is sent.
''' Debit-note members throw NotImplementedException, and mImprimirNDBFiscal refuses debit notes.
''' The tax-rate table is read from the printer on first use.
''' </summary>
Public Class goImpresoraFiscalDascomT1125
    Implements giFiscalGenerica

    ''' <summary>
    ''' Port name handed to OpenFpCtrl. mConectarImpresora stores it here before calling
    ''' mConectarImpresoraAuto, which refuses to connect while it is empty or blank.
    ''' </summary>
    Private lcPuertoImpresora As String
    ''' <summary>
    ''' Set True by mAbrirFacturaFiscal before its first header command. Cleared when a header
    ''' command fails, when the total payment is accepted or when the invoice is annulled; nothing
    ''' else in the class changes it.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    ''' <summary>
    ''' Credit-note counterpart of the invoice flag: set by mAbrirNotaDeCredito and cleared by a
    ''' failed header line, an accepted mAplicarPagoTotalNC or an accepted mAnularNotaDeCredito.
    ''' </summary>
    Private llNotaDeCreditoAbierta As Boolean = False
    ''' <summary>
    ''' Changes only on success: mAbrirDocumentoNoFiscal sets it after its first text line is
    ''' accepted, and mCerrarDocumentoNoFiscal clears it after the closing line is accepted.
    ''' </summary>
    Private llDocumentoNoFiscalAbierto As Boolean = False
    ''' <summary>
    ''' Result of the latest printer command. It starts True, each SendCmd overwrites it, and
    ''' plConexionAbierta forces it to False when the port check fails. The document builders read
    ''' it after every step to decide whether to stop.
    ''' </summary>
    Private llComandoValido As Boolean = True
    ''' <summary>
    ''' Created on the first connection and reused afterwards. Members that send commands before
    ''' mConectarImpresora has run find it Nothing and fail with a NullReferenceException.
    ''' </summary>
    Private loImpresora As Tfhka
    Private llConeccionActiva As Boolean
    ''' <summary>
    ''' Maps a tax rate to four command characters: index 0 for invoice items, 1 for invoice
    ''' deletions, 2 and 3 for credit-note items and deletions. Filled by mObtenerCodigoImpuesto or
    ''' mObtenerImpuestosRegistrados, whichever runs first, and refilled only while Nothing or
    ''' empty.
    ''' </summary>
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())
    ''' <summary>
    ''' Captures the first run of capitals that starts and ends with a letter, so a heading such as
    ''' 'MEDIOS DE PAGO' yields the whole phrase. mLeerCierreDiaPorNumero changes section only when
    ''' the phrase is one of its six known headings.
    ''' </summary>
    Private reSeccion As Regex = New Regex("(?<S>[A-Z][A-Z ]+[A-Z])", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches the closure header line: group F holds 6 to 10 digits, dots, slashes, backslashes or
    ''' hyphens, and group H holds an hh:mm time.
    ''' </summary>
    Private reFechaZ As Regex = New Regex("FECHA: (?<F>[\d\.\/\\-]{6,10})\s+HORA: (?<H>\d\d:\d\d)", RegexOptions.Compiled)
    ''' <summary>
    ''' Each amount pattern lets '.*' run greedily and then needs a space before the digits, so
    ''' group M takes the last space-separated number on the line: 'EFECTIVO 3  1.500,00' gives
    ''' '1.500,00'.
    ''' </summary>
    Private rePagoEfectivo As Regex = New Regex("EFECTIVO.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    ''' <summary>
    ''' Any line containing DEBITO, CREDITO or TARJETA counts as card, so debit and credit lines add
    ''' into the same total.
    ''' </summary>
    Private rePagoTarjeta As Regex = New Regex("((DEBITO)|(CREDITO)|(TARJETA)).* (?<M>[\d.,]+)", RegexOptions.Compiled)
    Private rePagoCheque As Regex = New Regex("CHEQUE.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    ''' <summary>
    ''' Exempt and sales-tax amounts are counted only while the current section is VENTAS.
    ''' </summary>
    Private rePagoExento As Regex = New Regex("EXENTO.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    Private reIvaVenta As Regex = New Regex("IVA VENTA.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    ''' <summary>
    ''' Count and last-number patterns capture the last space-separated run of digits into group N,
    ''' which therefore holds at least one digit.
    ''' </summary>
    Private reUltimaFact As Regex = New Regex("ULTIMA FACTURA.* (?<N>[\d]+)", RegexOptions.Compiled)
    Private reCantidadFact As Regex = New Regex("#FACT DEL DIA.* (?<N>[\d]+)", RegexOptions.Compiled)
    ''' <summary>
    ''' Credit-note amounts are read only inside NOTAS DE CREDITO, and discount amounts only inside
    ''' DESCUENTOS.
    ''' </summary>
    Private reBrutoNDC As Regex = New Regex("SUBTTL NOTA CREDITO.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    Private reIvaNDC As Regex = New Regex("IVA NOTA CREDITO.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    ''' <summary>
    ''' The dots in ULT.NOTA.CREDITO are unescaped, so any single character, including a space,
    ''' matches in those places.
    ''' </summary>
    Private reUltimaNDC As Regex = New Regex("ULT.NOTA.CREDITO.* (?<N>[\d]+)", RegexOptions.Compiled)
    Private reCantidadNDC As Regex = New Regex("#NC DEL DIA.* (?<N>[\d]+)", RegexOptions.Compiled)
    Private reBrutoDesc As Regex = New Regex("SUBTTL DESCUENTOS.* (?<M>[\d.,]+)", RegexOptions.Compiled)
    Private reIvaDesc As Regex = New Regex("IVA DESCUENTOS.* (?<M>[\d.,]+)", RegexOptions.Compiled)

    ''' <summary>
    ''' Shared across instances. It accepts only strings made wholly of ASCII digits, so '05' passes
    ''' while ' 5', '5a' and the empty string do not.
    ''' </summary>
    Private Shared reEntero As Regex = New Regex("^[0-9]+$", RegexOptions.Compiled)
    ''' <summary>
    ''' Width used three ways: item descriptions are padded or cut to 38, customer fields get 28
    ''' characters after a 10-character label, and comment clips are 36 characters.
    ''' </summary>
    Private Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 38
    ''' <summary>
    ''' Quantity format with three decimals and five integer digits; after the dot is removed it
    ''' gives an 8-digit field, so 2.5 becomes 00002500.
    ''' </summary>
    Private Const KC_FormatoCantidadMaxima As String = "00000.000"
    ''' <summary>
    ''' Largest quantity the 8-digit field can carry; larger quantities throw before anything is
    ''' sent.
    ''' </summary>
    Private Const KN_CantidadMaxima As Decimal = 99999.999D
    ''' <summary>
    ''' Price ceiling and price format change together in mCofigurarFormatoPrecio. The ceiling also
    ''' limits price times quantity and fixed discount or surcharge amounts.
    ''' </summary>
    Private ln_PU_Maximo As Decimal = 99999999.99D
    ''' <summary>
    ''' Default price format: 12.5 gives 00000012.50 and, once the dot is removed, 0000001250, a
    ''' 10-digit field.
    ''' </summary>
    Private lc_Formato_PU As String = "00000000.00"
    ''' <summary>
    ''' Payment amount format; once the dot is removed, this default gives 12 digits, as the default
    ''' case of mCofigurarFormatoPrecio does.
    ''' </summary>
    Private lcFormato_FormaPago As String = "0000000000.00"

    ''' <summary>
    ''' Setting the port does not reconnect; mConectarImpresoraAuto reads it on the next connection.
    ''' </summary>
    Public Property pcPuertoImpresora As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return lcPuertoImpresora
        End Get
        Set(lcValor As String)
            lcPuertoImpresora = lcValor
        End Set
    End Property
#Region "Interfaz"
    ''' <summary>
    ''' Debit notes are left out, and plNotaDeDebitoAbierta is always False in this class anyway.
    ''' </summary>
    Public ReadOnly Property plAlgunDocumentoAbierto As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            Return plFacturaFiscalAbierta OrElse plDocumentoNoFiscalAbierto OrElse plNotaDeCreditoAbierta
        End Get
    End Property

    ''' <summary>
    ''' The public setter lets callers clear a failure before starting again; each later SendCmd
    ''' overwrites whatever was set.
    ''' </summary>
    Public Property plComandoValido As Boolean Implements giFiscalGenerica.plComandoValido
        Get
            Return llComandoValido
        End Get
        Set(Value As Boolean)
            llComandoValido = Value
        End Set
    End Property

    ''' <summary>
    ''' Queries the port and printer on every read instead of caching a state. A failed check also
    ''' sets plComandoValido to False, which is how mImprimirTextoNoFiscal and
    ''' mCerrarDocumentoNoFiscal report a dead connection when they return early; a successful check
    ''' leaves the flag as it was.
    ''' </summary>
    Public ReadOnly Property plConexionAbierta As Boolean Implements giFiscalGenerica.plConexionAbierta
        Get
            If loImpresora Is Nothing Then
                Return False
            Else
                Dim llRetorno As Boolean = (loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter())
                If Not llRetorno Then
                    Me.plComandoValido = False
                End If
                Return llRetorno
            End If
        End Get
    End Property

#Region "Documento no fiscal"
    ''' <summary>
    ''' The capability flags in this class are fixed values and never query the printer.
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
#End Region
#Region "Factura fiscal"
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
#End Region
#Region "Nota de debito"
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
#Region "Nota de credito"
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
#End Region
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

    ''' <summary>
    ''' Builds the message from GetPrinterStatus, with the error code and description on one line
    ''' and the status code and description on the next. It logs the message between banner lines,
    ''' returns it and leaves plComandoValido unchanged.
    ''' </summary>
    Public Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        Dim loStatus As PrinterStatus = loImpresora.GetPrinterStatus()
        Dim lcMensaje As String = String.Format("Error{0}: {1}{2}Estado{3}: {4}",
            loStatus.PrinterErrorCode, loStatus.PrinterErrorDescription, ControlChars.CrLf,
            loStatus.PrinterStatusCode, loStatus.PrinterStatusDescription)

        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcMensaje)
        Return lcMensaje
    End Function

    ''' <summary>
    ''' Prints a whole invoice from loFactura.loDocumentoInterno: header lines, items, discount or
    ''' surcharge, subtotal with trailing comments, optional barcode, partial payments and one total
    ''' payment, then reads the printer back into the document. A rejected command returns False at
    ''' once without annulling what was already sent, argument errors from the called members
    ''' propagate as exceptions, and lcMensaje is not written on any path.
    ''' </summary>
    Public Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal,
                                            ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal

        ' Obtener datos de la factura
        Dim loDoc = loFactura.loDocumentoInterno
        ' Datos que se imprimiran al inicio de la factura fiscal
        Dim laParametros As New Dictionary(Of String, Object)

        ' Configuración parametrizable que modifica las prinpales líneas que 
        ' se imprimiran al inicio de la factura fiscal
        Dim lcPrimerasLineas As String = ""
        ' The optional seller, cashier and start-comment lines and the document comment are
        ' gathered into one CrLf-separated text. That text is not sent in the header; it is
        ' clipped into laCom and printed after the subtotal.
        If loDoc.mParametro("plIncluirVendedorAlImprimir", "Boolean") Then
            lcPrimerasLineas = "VENDEDOR :" & loDoc.pcCodigoVendedor & "(" & loDoc.pcNombreVendedor & ")" & ControlChars.CrLf
        End If
        If loDoc.mParametro("plIncluirCajeroAlImprimir", "Boolean") Then
            lcPrimerasLineas &= "CAJERO   :" & loDoc.pcCodigoCajero & "(" & loDoc.pcNombreCajero & ")" & ControlChars.CrLf
        End If
        If Not String.IsNullOrEmpty(loDoc.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcPrimerasLineas &= (loDoc.mParametro("pcComentarioInicioFacturaFiscal", "String") & ControlChars.CrLf)
        End If
        ' The document comment is appended without a trailing CrLf; it is the last piece, so the
        ' split below still separates it from the others.
        If Not String.IsNullOrEmpty(loDoc.pcComentario) Then
            lcPrimerasLineas &= (loDoc.pcComentario)
        End If

        laParametros.Clear()
        ' lnCorrelativo numbers the lcLineaNN keys from 01 and keeps counting through the comment
        ' clips below, so header lines and clips share one 12-line budget.
        Dim lnCorrelativo As Integer = 1
        Dim lnLongitudMaxima As Integer = KC_LONGITUD_MAXIMA_ARTICULO
        ' Each customer field gets a 10-character label plus up to 28 characters, keeping the line
        ' within 38; a RIF longer than 28 characters is cut.
        If Not String.IsNullOrEmpty(loDoc.pcRifCliente) Then
            Dim lcLinea As String = "CI\RIF   :" & Left(loDoc.pcRifCliente, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea)
            lnCorrelativo += 1
        End If
        ' Names span up to two lines: a 60-character name gives 'NOMBRE   :' with characters 1 to
        ' 28, then ten spaces with characters 29 to 56, and characters 57 onward are dropped.
        If Not String.IsNullOrEmpty(loDoc.pcNombreCliente) Then
            Dim lcLinea1 As String = "NOMBRE   :" & Left(loDoc.pcNombreCliente, lnLongitudMaxima - 10)
            Dim lcLinea2 As String = Mid(loDoc.pcNombreCliente, (lnLongitudMaxima - 10) + 1, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea1)
            lnCorrelativo += 1
            If lcLinea2.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea2)
                lnCorrelativo += 1
            End If
        End If
        ' Addresses span up to four 28-character chunks, so at most 112 characters are printed.
        ' Mid returns an empty string past the end, which is what skips the unused continuation
        ' lines.
        If Not String.IsNullOrEmpty(loDoc.pcDireccionCliente) Then
            Dim lcLinea1 As String = "DIRECCIÓN:" & Left(loDoc.pcDireccionCliente, lnLongitudMaxima - 10)
            Dim lcLinea2 As String = Mid(loDoc.pcDireccionCliente, (lnLongitudMaxima - 10) + 1, lnLongitudMaxima - 10)
            Dim lcLinea3 As String = Mid(loDoc.pcDireccionCliente, (((lnLongitudMaxima - 10) * 2) + 1), lnLongitudMaxima - 10)
            Dim lcLinea4 As String = Mid(loDoc.pcDireccionCliente, ((lnLongitudMaxima - 10) * 3) + 1, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea1)
            lnCorrelativo += 1
            If lcLinea2.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea2)
                lnCorrelativo += 1
            End If
            If lcLinea3.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea3)
                lnCorrelativo += 1
            End If
            If lcLinea4.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea4)
                lnCorrelativo += 1
            End If
        End If
        ' With every field filled, the header uses at most 8 keys (1 RIF, 2 name, 4 address, 1
        ' phone), which leaves lnCorrelativo at 9 or below.
        If Not String.IsNullOrEmpty(loDoc.pcTelefonoCliente) Then
            Dim lcLinea As String = "TELÉFONO :" & Left(loDoc.pcTelefonoCliente, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea)
            lnCorrelativo += 1
        End If

        'These lines I use just to print two line comments with more than 40 tape characters width
        Dim lcCom As String
        ' Splitting on both CR and LF with empty entries removed turns each CrLf into a single
        ' break and drops blank lines.
        Dim laStr() As String = lcPrimerasLineas.Split(New Char() {Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
        Dim laCom As New ArrayList()
        For Each lcLine As String In laStr
            Dim lnLen As Integer = lcLine.Length
            Do While lnLen > 0
                '2 comments lines is the max
                If lnCorrelativo > 12 Then
                    Exit Do
                End If
                Dim lcClip As String
                ' Each pass takes 36 characters and keeps the remainder, so an 80-character line
                ' yields clips of 36, 36 and 8.
                lcClip = Mid(lcLine, 1, lnLongitudMaxima - 2)
                lcLine = Mid(lcLine, (lnLongitudMaxima - 2) + 1)
                laCom.Add(lcClip)

                lnCorrelativo += 1
                lnLen = lcLine.Length
            Loop
        Next

        ' Opens the invoice by sending the lcLineaNN header lines. With no customer data nothing
        ' is sent, yet the invoice is still marked open.
        mAbrirFacturaFiscal(laParametros)

        If Not plComandoValido Then
            Return False
        End If

        laParametros.Clear()
        'Mandamos a imprimir los diferentes Articulos.        
        laParametros.Add("lnCantidad", 0D)
        ' The dictionary is built once and its values are overwritten for each line, so every key
        ' but lcComentario1 exists on each call.
        laParametros.Add("lnPrecio", 0D)
        laParametros.Add("lcDescripcion", "")
        laParametros.Add("lcCodigoImpuesto", "x")
        laParametros.Add("lnPorcentajeImpuesto", 0D)
        laParametros.Add("llComentariosAntesArticulo", False) 'No imprimir los comentarios antes de un articulo pues lo que queremos es que se añadan al final de la factura.
        laParametros.Add("lcComentario1", "")

        ' Every item passes lcCodigoImpuesto 'x', so the tax character always comes from the rate
        ' lookup, and a rate the printer does not hold throws out of this method.
        For lnCont As Integer = 0 To loDoc.paRenglones.Count - 1
            Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento = loDoc.paRenglones.Item(lnCont)

            laParametros.Item("lnCantidad") = loRenglon.pnCantidad
            laParametros.Item("lnPrecio") = loRenglon.pnPrecio
            laParametros.Item("lcDescripcion") = loRenglon.pcNombreCorto
            laParametros.Item("lcCodigoImpuesto") = "x"
            laParametros.Item("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            laParametros.Item("llComentariosAntesArticulo") = False
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                laParametros.Item("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                ' Removing the key when there is no comment keeps the previous item's comment from
                ' printing again; the indexer assignment above adds the key back on the next item
                ' that has one.
                laParametros.Remove("lcComentario1")
            End If
            mRegistrarArticuloFF(laParametros)
            If Not plComandoValido Then
                Return False
            End If

        Next lnCont

        'Mandamos a imprimir los descuentos y recargos.
        If loDoc.poDescuento.pnMonto > 0 Then
            ' A discount is sent as the document's percentage. When a surcharge also exists, it
            ' follows as a fixed amount taken from pnMonto. Both calls print a subtotal first
            ' because llAplicarGlobal is True.
            laParametros.Clear()
            laParametros.Add("llEsPorcentaje", True)
            laParametros.Add("lnValorDescuento", loDoc.poDescuento.pnPorcentaje)
            laParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoFF(laParametros)

            If Not plComandoValido Then
                Return False
            End If

            If loDoc.poRecargo.pnMonto > 0 Then
                laParametros.Clear()
                laParametros.Add("llEsPorcentaje", False)
                laParametros.Add("lnValorRecargo", loDoc.poRecargo.pnMonto)
                laParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(laParametros)
                If Not plComandoValido Then
                    Return False
                End If
            End If

        ElseIf loDoc.poRecargo.pnMonto > 0 Then
            ' With no discount, the surcharge is sent as a percentage instead of an amount.
            laParametros.Clear()
            laParametros.Add("llEsPorcentaje", True)
            laParametros.Add("lnValorRecargo", loDoc.poRecargo.pnPorcentaje)
            laParametros.Add("llAplicarGlobal", True)
            mAplicarRecargoFF(laParametros)
            If Not plComandoValido Then
                Return False
            End If
        End If

        ' The destination line always comes first. The header clips follow it, joined with NewLine
        ' so mImprimirSubTotalFF can split them into separate comment lines.
        lcCom = "- DESTINO: " & loDoc.pcDocumento & " -"
        If laCom.Count > 0 Then
            lcCom &= ControlChars.NewLine
            lcCom &= String.Join(ControlChars.NewLine, laCom.ToArray())
        End If
        laParametros.Clear()
        ' llComentarioAntes False makes the comments print after the subtotal command.
        laParametros.Add("llComentarioAntes", False)
        laParametros.Add("lcComentario", lcCom)

        mImprimirSubTotalFF(laParametros)

        If Not plComandoValido Then
            Return False
        End If

        ' The barcode prints only when the parameter is on and the content is exactly 12 digits;
        ' anything else is skipped silently, not rejected.
        If loDoc.mParametro("plIncluirBarrasPieFacturas", "Boolean") Then
            If Regex.IsMatch(loDoc.poBarras.pcContenido, "^\d{12}$") Then
                laParametros.Clear()
                laParametros.Add("lcTipo", loDoc.poBarras.pcTipo)
                laParametros.Add("lcCodigo", loDoc.poBarras.pcContenido)
                mImprimirBarrasPieFF(laParametros)
                If Not plComandoValido Then
                    Return False
                End If
            End If
        End If

        'Lenamos la coleccion con las formas de pago
        For Each loFormaPago As goDocumentoFiscal.strFormaPago In loDoc.paFormasPago

            ' Partial payments go first: each non-totalizing form with a positive amount, in list
            ' order. Zero and negative amounts are skipped.
            If Not loFormaPago.plTotalizar Then
                If loFormaPago.pnMonto > 0 Then
                    laParametros.Clear()
                    laParametros.Add("lnFormaPago", loFormaPago.pcForma)
                    laParametros.Add("lnMontoPago", loFormaPago.pnMonto)
                    mAplicarPagoParcialFF(laParametros)
                    If Not plComandoValido Then
                        Return False
                    End If
                End If
            End If

        Next

        ' Only the first totalizing form is used; Exit For ignores any later ones. The total
        ' payment is what closes the invoice.
        Dim llPagoTotalRegistrado As Boolean = False
        For Each loFormaPago As goDocumentoFiscal.strFormaPago In loDoc.paFormasPago

            If loFormaPago.plTotalizar Then
                llPagoTotalRegistrado = True
                laParametros.Clear()
                laParametros.Add("lnFormaPago", loFormaPago.pcForma)
                mAplicarPagoTotalFF(laParametros)
                If Not plComandoValido Then
                    Return False
                End If
                Exit For
            End If

        Next

        ' With no totalizing form, an empty form string is passed, which mAplicarPagoTotalFF turns
        ' into form 01.
        If Not llPagoTotalRegistrado Then
            laParametros.Clear()
            laParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalFF(laParametros)
            If Not plComandoValido Then
                Return False
            End If
        End If

        'Leer Cierre X y passar a datos de cierre...
        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") + ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()
        laParametros.Clear()
        laParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        laParametros.Add("lcArchivoTemporal", lcArchivoTemporal)

        ' Each reader below makes its own GetS1PrinterData call, so four status reads follow a
        ' closed invoice.
        loDoc.mGuardarImpresoraFiscal(mObtenerSerialImpresora(laParametros))
        loDoc.mGuardarNumeroFiscal(mObtenerUltimaFactura(laParametros))
        ' The closure field stores the counter plus one: a counter of 41 comes back as '0041' and
        ' is stored as '0042'.
        loDoc.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(laParametros)) + 1).ToString("0000"))
        ' The '.000' in the format is literal text, since 0 is not a date-time specifier, so
        ' milliseconds are always written as zero.
        loDoc.mGuardarFechaFiscal(mObtenerFechaImpresora(laParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True

    End Function

    ''' <summary>
    ''' Sends each present lcLinea01 to lcLinea12 value as 'i' plus a two-digit index counting from
    ''' 00, followed by the cleaned text. Missing keys below the highest one become empty lines:
    ''' keys 01 and 03 send 'i00' with text, 'i01' with nothing and 'i02' with text.
    ''' </summary>
    Public Sub mAbrirFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal
        'Esta lista solo tendra tantas lineas como hayan sido definidas.
        Dim laLineasCliente As New ArrayList()
        Dim lcCliente As String = ""
        Dim lcCorrelativo As String = ""
        ' -1 means no lines were found; the send loop then runs zero times and llComandoValido
        ' keeps its previous value.
        Dim lnNumeroLineas As Integer = -1
        llFacturaFiscalAbierta = True

        'Necesito determinar el numero de lineas de cliente que se debe enviar a la impresora.
        For lnLinea As Integer = 1 To 12
            Dim lcLinea As String = "lcLinea" & Format(lnLinea, "00")
            If loParametros.ContainsKey(lcLinea) Then
                laLineasCliente.Add(loParametros(lcLinea))
                lnNumeroLineas = lnLinea
            Else
                laLineasCliente.Add("")
            End If
        Next

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirFacturaFiscal")
        goServicios.mLog("*******************")
        ' The loop bound is the highest key number, and the exit at that value keeps the index
        ' inside the 0-based list.
        For lnLinea As Integer = 0 To lnNumeroLineas
            'Si este es el ultimo indice no existe y no se necesita procesar
            If lnLinea = lnNumeroLineas Then
                Exit For
            End If

            lcCorrelativo = Format(lnLinea, "00")
            ' Characters outside 32 to 127 are replaced one for one before sending, so the line
            ' length does not change.
            lcCliente = mValidarCaracteresAdmitidos(laLineasCliente(lnLinea), "")
            goServicios.mLog("i" & lcCorrelativo & lcCliente)
            llComandoValido = loImpresora.SendCmd("i" & lcCorrelativo & lcCliente)

            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Exit For
            End If
        Next lnLinea
    End Sub

    ''' <summary>
    ''' Validates and formats one invoice item and sends it as one command: a tax character, 10
    ''' price digits, 8 quantity digits and a 38-character description, 57 characters with the
    ''' default format. Comments lcComentario1 to lcComentario5 are sent as '@' commands before or
    ''' after it.
    ''' </summary>
    Public Sub mRegistrarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF
        Dim lnPrecio As Decimal = loParametros("lnPrecio")
        Dim lnCantidad As Decimal = loParametros("lnCantidad")
        ' Trimmed and lower-cased, so ' E ' works like 'e'.
        Dim lcCodigoImpuesto As String = Trim(loParametros("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros("lcDescripcion"))

        ' The checks run on the unrounded values in this order, so the first limit broken decides
        ' the message. Zero price and zero quantity pass.
        If lnPrecio > ln_PU_Maximo Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If lnPrecio < 0.0 Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If lnCantidad > KN_CantidadMaxima Then
            Throw New Exception("La cantidad máxima para un artículo es de " & KN_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        End If

        If lnCantidad < 0.0 Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        End If

        ' The product uses the same ceiling as the unit price: 2,000,000 at quantity 50 gives
        ' 100,000,000 and throws, though each part is within range.
        If (lnPrecio * lnCantidad) > ln_PU_Maximo Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        ' Math.Round rounds half to even, so 12.345 becomes 12.34 and a quantity of 1.0005 becomes
        ' 1.000.
        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        '
        ' Obteniendo la descripcion y las demas lineas de comentarios
        '
        Dim lcPU As String
        Dim lcCt As String
        Dim laComentarios As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros("llComentariosAntesArticulo")
        End If
        ' Each comment is cut to 40 characters; keys past lcComentario5 are ignored.
        For lnLinea As Integer = 1 To 5
            Dim lcLinea As String = "lcComentario" & lnLinea.ToString()
            If loParametros.ContainsKey(lcLinea) Then
                laComentarios.Add(Left(loParametros(lcLinea), 40))
            End If
        Next

        lcPU = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCt = Format(lnCantidad, KC_FormatoCantidadMaxima).Replace(".", "")
        ' Padding with 38 spaces and then taking 38 characters gives a fixed-width field: 'CAFE'
        ' becomes CAFE plus 34 spaces, and longer names are cut.
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcCodigoImpuestoArticulo As String
        ' Read for every code, so the key must exist even when an explicit code such as '1' is
        ' given.
        Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")
        ' An unspecified code with a 0% rate goes straight to the exempt case, so exempt items
        ' never need the rate table.
        If lcCodigoImpuesto = "x" AndAlso lnPorcentajeImpuesto = 0 Then
            lcCodigoImpuesto = "e"
        End If
        ' The code chooses the command's first character: 'e' and '1' to '3' use fixed characters,
        ' while 'x' looks the rate up at index 0 of the tax table. If the printer's second rate is
        ' 12, code 'x' with 12 returns the double-quote character, the same one code '2' uses. Any
        ' other code throws before sending.
        Select Case lcCodigoImpuesto
            Case "e"
                lcCodigoImpuestoArticulo = " " & lcPU & lcCt & lcDescripcion
            Case "1"
                lcCodigoImpuestoArticulo = "!" & lcPU & lcCt & lcDescripcion
            Case "2"
                lcCodigoImpuestoArticulo = """" & lcPU & lcCt & lcDescripcion
            Case "3"
                lcCodigoImpuestoArticulo = "#" & lcPU & lcCt & lcDescripcion
            Case "x"
                'Obtenermos el codigo de impuesto perteneciente al valor proporcionado en la factura
                'Si al calcularlo se obtine un codigo que no existe en la impresora se tiene que generar una excepción.
                Dim lcCodigoDevuelto As Char = mObtenerCodigoImpuesto(lnPorcentajeImpuesto,
                                                                          True, True)
                If lcCodigoDevuelto = "x"c Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                End If

                lcCodigoImpuestoArticulo = lcCodigoDevuelto & lcPU & lcCt & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        ' Comments follow the item by default. A rejected item stops before any trailing comment
        ' is sent, and a rejected comment stops the remaining ones.
        If llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If

        goServicios.mLog(lcCodigoImpuestoArticulo)
        llComandoValido = loImpresora.SendCmd(lcCodigoImpuestoArticulo)
        If llComandoValido AndAlso (Not llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds the same 57-character layout as mRegistrarArticuloFF but with prefixes ChrW(160) to
    ''' ChrW(163), the same characters stored at index 1 of the tax table. Price and quantity are
    ''' not rounded here, so Format does the rounding, and code 'x' with 0% goes through the lookup,
    ''' which finds the built-in 0 entry.
    ''' </summary>
    Public Sub mEliminarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF
        Dim lnPrecio As Decimal = loParametros("lnPrecio")
        Dim lnCantidad As Decimal = loParametros("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros("lcDescripcion"))

        If lnPrecio > ln_PU_Maximo Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If lnPrecio < 0.0 Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If lnCantidad > KN_CantidadMaxima Then
            Throw New Exception("La cantidad máxima para un artículo es de " & KN_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString())
        End If

        If lnCantidad < 0.0 Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        End If

        If (lnPrecio * lnCantidad) > ln_PU_Maximo Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        '
        ' Obteniendo la descripcion y las demas lineas de comentarios
        '
        Dim lcPU As String
        Dim lcCt As String
        Dim laComentarios As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros("llComentariosAntesArticulo")
        End If

        For lnLinea As Integer = 1 To 5
            Dim lcLinea As String = "lcComentario" & lnLinea.ToString()
            If loParametros.ContainsKey(lcLinea) Then
                laComentarios.Add(Left(loParametros(lcLinea), 40))
            End If
        Next

        lcPU = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCt = Format(lnCantidad, KC_FormatoCantidadMaxima).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)
        Dim lcCodigoImpuestoArticulo As String
        Select Case lcCodigoImpuesto
            Case "e"
                lcCodigoImpuestoArticulo = ChrW(160) & lcPU & lcCt & lcDescripcion
            Case "1"
                lcCodigoImpuestoArticulo = ChrW(161) & lcPU & lcCt & lcDescripcion
            Case "2"
                lcCodigoImpuestoArticulo = ChrW(162) & lcPU & lcCt & lcDescripcion
            Case "3"
                lcCodigoImpuestoArticulo = ChrW(163) & lcPU & lcCt & lcDescripcion
            Case "x"
                'Obtenermos el codigo de impuesto perteneciente al valor proporcionado en la factura
                'Si al calcularlo se obtine un codigo que no existe en la impresora se tiene que generar una excepción.
                Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")
                Dim lcCodigoDevuelto As Char
                lcCodigoDevuelto = mObtenerCodigoImpuesto(lnPorcentajeImpuesto,
                                                                      True, False)
                If lcCodigoDevuelto = "x"c Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                End If

                lcCodigoImpuestoArticulo = lcCodigoDevuelto & lcPU & lcCt & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select
        If llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If
        goServicios.mLog(lcCodigoImpuestoArticulo)
        llComandoValido = loImpresora.SendCmd(lcCodigoImpuestoArticulo)
        If llComandoValido AndAlso (Not llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sends 'k' and leaves the invoice flag unchanged; nothing is read from the dictionary.
    ''' </summary>
    Public Sub mAnularUltimoArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF

        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' Sends '7'; the invoice flag is cleared only when the printer accepts it.
    ''' mAnularNotaDeCredito sends the same command for credit notes.
    ''' </summary>
    Public Sub mAnularFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llFacturaFiscalAbierta = False
        End If
    End Sub

    ''' <summary>
    ''' Sends '3' with optional comment lines before or after it. The comment is trimmed and split
    ''' on CR, and each piece is cut to 38 characters and sent with '@'. Without llComentarioAntes
    ''' the comments go before, and with no lcComentario nothing extra is sent, which is why the
    ''' global discount and surcharge calls, passing an empty dictionary, send only '3'.
    ''' </summary>
    Public Sub mImprimirSubTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros("lcComentario"))
        End If

        If llComentarioAntes Then
            If lcComentario.Length > 0 Then
                Dim laComments As String()
                Dim I As String
                laComments = lcComentario.Split(Chr(13))
                For Each I In laComments
                    goServicios.mLog("@" & lcComentario)
                    llComandoValido = loImpresora.SendCmd("@" & Left(I, KC_LONGITUD_MAXIMA_ARTICULO))
                Next
            End If
        End If

        goServicios.mLog("3")
        llComandoValido = loImpresora.SendCmd("3")
        ' Trailing comments are sent only if '3' was accepted, and the first rejected comment
        ' stops the rest.
        If llComandoValido AndAlso ((Not llComentarioAntes) AndAlso lcComentario.Length > 0) Then
            Dim laComments As String()
            Dim I As String
            laComments = lcComentario.Split(Chr(13))
            For Each I In laComments
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & Left(I, KC_LONGITUD_MAXIMA_ARTICULO))
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds "2", a two-digit form number and the amount with implied decimals. With the default
    ''' format, form 3 and 150.75 give "203" followed by "000000015075". Form numbers outside 1–16
    ''' fall back to 1. The form is converted from Object by late binding, so non-numeric text
    ''' throws.
    ''' </summary>
    Public Sub mAplicarPagoParcialFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF
        ' Rounded to cents before the fixed-width format is applied.
        Dim lnMontoPago As Decimal = loParametros("lnMontoPago")
        lnMontoPago = Decimal.Round(lnMontoPago, 2)
        Dim lnFormaPago As Integer = 1
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros("lnFormaPago")
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        Dim lcMonto As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")
        goServicios.mLog("2" & lcFormaPago & lcMonto)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcMonto)
    End Sub

    ''' <summary>
    ''' Sends '1' plus a two-digit form number; on acceptance the invoice is no longer marked open.
    ''' The form arrives as text: '5' and '05' both give '105', while '', 'EF' or '17' fall back to
    ''' '101'. A digit string too long for Integer throws on conversion.
    ''' </summary>
    Public Sub mAplicarPagoTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF
        Dim lnFormaPago As Integer = 1
        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFormaPagoParametro As String = loParametros("lnFormaPago")
            If reEntero.IsMatch(lcFormaPagoParametro) Then
                lnFormaPago = lcFormaPagoParametro
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        goServicios.mLog("1" & lcFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcFormaPago)
        If llComandoValido Then
            llFacturaFiscalAbierta = False
        Else
            'Mensaje de advertencia
        End If
    End Sub

    Public Sub mCerrarFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal
    End Sub

    ''' <summary>
    ''' Applies a discount as a percentage ('p-' plus four digits, so 10 gives 'p-1000') or as an
    ''' amount ('q-' plus the 10-digit price field, so 25.5 gives 'q-0000002550'). Range checks run
    ''' before anything is sent, a subtotal is printed first when llAplicarGlobal is True, and an
    ''' optional comment of up to 40 characters goes before (the default) or after.
    ''' </summary>
    Public Sub mAplicarDescuentoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros("lnValorDescuento")
        Dim lcMonto As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros("lcComentario"))
        End If

        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If lnValorDescuento < 0.0 OrElse lnValorDescuento > ln_PU_Maximo Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        End If
        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If llAplicarGlobal Then
            Dim loParam As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loParam)
        End If

        ' When llAplicarGlobal is False, this tests the flag left by whatever command ran before,
        ' so an earlier failure still blocks the discount.
        If Not llComandoValido Then
            Exit Sub
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llEsPorcentaje Then
            lcMonto = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcMonto)
            llComandoValido = loImpresora.SendCmd("p-" & lcMonto)
        Else
            lcMonto = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcMonto)
            llComandoValido = loImpresora.SendCmd("q-" & lcMonto)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If (Not llComentarioAntes) AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors mAplicarDescuentoFF with '+' in place of '-' and reads lnValorRecargo; a 2.5 percent
    ''' surcharge becomes 'p+0250'.
    ''' </summary>
    Public Sub mAplicarRecargoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros("lnValorRecargo")
        Dim lcMonto = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros("lcComentario"))
        End If

        If llEsPorcentaje Then
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString())
            End If
        Else
            If lnValorRecargo < 0.0 OrElse lnValorRecargo > ln_PU_Maximo Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorRecargo.ToString("0,000.00"))
            End If
        End If

        lnValorRecargo = Math.Round(lnValorRecargo, 2)

        If llAplicarGlobal Then
            Dim loParam As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loParam)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llEsPorcentaje Then
            lcMonto = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcMonto)
            llComandoValido = loImpresora.SendCmd("p+" & lcMonto)
        Else
            lcMonto = Format(lnValorRecargo, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q+" & lcMonto)
            llComandoValido = loImpresora.SendCmd("q+" & lcMonto)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If (Not llComentarioAntes) AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' The command is 'y' plus the trimmed code. No length or digit check happens here;
    ''' mImprimirFacturaFiscal only calls it with exactly 12 digits.
    ''' </summary>
    Public Sub mImprimirBarrasPieFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        Dim lcTipo As String = CStr(loParametros("lcTipo")).Trim().ToUpper()
        Dim lcCodigo As String = CStr(loParametros("lcCodigo")).Trim()

        goServicios.mLog("y" & lcCodigo)
        llComandoValido = loImpresora.SendCmd("y" & lcCodigo)
    End Sub

    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal
        lcMensaje = "La impresora DASCOM TALLY 1125 no permite imprimir Notas de Débito."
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
    ''' Prints a credit note with the same header and item steps as mImprimirFacturaFiscal, routed
    ''' through the NC members. The detalle_subtotal line joins the clipped text while the document
    ''' comment does not, the trailing comment starts with '#Documento: ' only when
    ''' documento_generado is set, and there is no barcode or partial payment.
    ''' </summary>
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirDevolucionFiscal
        ' Obtener datos de la devolución
        Dim loDoc = loDevolucion.loDocumentoInterno
        'Datos que se imprimiran al inicio de la nota de credito fiscal
        Dim laParametros As New Dictionary(Of String, Object)

        'Configuración parametrizable que modifica las prinpales líneas que 
        ' se imprimiran al inicio de la nota de credito fiscal
        Dim lcPrimerasLineas As String = ""
        If loDoc.mParametro("plIncluirVendedorAlImprimir", "Boolean") Then
            lcPrimerasLineas = "VENDEDOR :" & loDoc.pcCodigoVendedor & "(" & loDoc.pcNombreVendedor & ")" & ControlChars.CrLf
        End If
        If loDoc.mParametro("plIncluirCajeroAlImprimir", "Boolean") Then
            lcPrimerasLineas &= "CAJERO   :" & loDoc.pcCodigoCajero & "(" & loDoc.pcNombreCajero & ")" & ControlChars.CrLf
        End If

        ' detalle_subtotal comes from the document data, not from parameters; like the other
        ' gathered lines it prints after the subtotal, not in the header.
        If Not String.IsNullOrEmpty(loDoc.mDato("detalle_subtotal", "String")) Then
            lcPrimerasLineas &= (loDoc.mDato("detalle_subtotal", "String") & ControlChars.CrLf)
        End If

        If Not String.IsNullOrEmpty(loDoc.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcPrimerasLineas &= (loDoc.mParametro("pcComentarioInicioFacturaFiscal", "String") & ControlChars.CrLf)
        End If

        laParametros.Clear()
        Dim lnCorrelativo As Integer = 1
        Dim lnLongitudMaxima As Integer = KC_LONGITUD_MAXIMA_ARTICULO
        If Not String.IsNullOrEmpty(loDoc.pcRifCliente) Then
            Dim lcLinea As String = "CI\RIF   :" & Left(loDoc.pcRifCliente, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea)
            lnCorrelativo += 1
        End If
        If Not String.IsNullOrEmpty(loDoc.pcNombreCliente) Then
            Dim lcLinea1 As String = "NOMBRE   :" & Left(loDoc.pcNombreCliente, lnLongitudMaxima - 10)
            Dim lcLinea2 As String = Mid(loDoc.pcNombreCliente, (lnLongitudMaxima - 10) + 1, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea1)
            lnCorrelativo += 1
            If lcLinea2.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea2)
                lnCorrelativo += 1
            End If
        End If
        If Not String.IsNullOrEmpty(loDoc.pcDireccionCliente) Then
            Dim lcLinea1 As String = "DIRECCIÓN:" & Left(loDoc.pcDireccionCliente, lnLongitudMaxima - 10)
            Dim lcLinea2 As String = Mid(loDoc.pcDireccionCliente, (lnLongitudMaxima - 10) + 1, lnLongitudMaxima - 10)
            Dim lcLinea3 As String = Mid(loDoc.pcDireccionCliente, (((lnLongitudMaxima - 10) * 2) + 1), lnLongitudMaxima - 10)
            Dim lcLinea4 As String = Mid(loDoc.pcDireccionCliente, ((lnLongitudMaxima - 10) * 3) + 1, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea1)
            lnCorrelativo += 1
            If lcLinea2.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea2)
                lnCorrelativo += 1
            End If
            If lcLinea3.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea3)
                lnCorrelativo += 1
            End If
            If lcLinea4.Length > 0 Then
                laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), "          " & lcLinea4)
                lnCorrelativo += 1
            End If
        End If

        If Not String.IsNullOrEmpty(loDoc.pcTelefonoCliente) Then
            Dim lcLinea As String = "TELÉFONO :" & Left(loDoc.pcTelefonoCliente, lnLongitudMaxima - 10)
            laParametros.Add("lcLinea" & Format(lnCorrelativo, "00"), lcLinea)
            lnCorrelativo += 1
        End If

        'These lines I use just to print two line comments with more than 40 tape characters width
        Dim lcCom As String
        Dim laStr() As String = lcPrimerasLineas.Split(New Char() {Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
        Dim laCom As New ArrayList()
        For Each lcLine As String In laStr
            Dim lnLen As Integer = lcLine.Length
            Do While lnLen > 0
                '2 comments lines is the max
                If lnCorrelativo > 12 Then
                    Exit Do
                End If
                Dim lcClip As String
                lcClip = Mid(lcLine, 1, lnLongitudMaxima - 2)
                lcLine = Mid(lcLine, (lnLongitudMaxima - 2) + 1)
                laCom.Add(lcClip)

                lnCorrelativo += 1
                lnLen = lcLine.Length
            Loop
        Next

        mAbrirNotaDeCredito(laParametros)

        If Not Me.plComandoValido Then
            Return False
        End If

        laParametros.Clear()
        'Mandamos a imprimir los diferentes Articulos.        
        laParametros.Add("lnCantidad", 0D)
        laParametros.Add("lnPrecio", 0D)
        laParametros.Add("lcDescripcion", "")
        laParametros.Add("lcCodigoImpuesto", "x")
        laParametros.Add("lnPorcentajeImpuesto", 0D)
        laParametros.Add("llComentariosAntesArticulo", False) 'No imprimir los comentarios antes de un articulo pues lo que queremos es que se añadan al final de la factura.
        laParametros.Add("lcComentario1", "")

        For lnCont As Integer = 0 To loDoc.paRenglones.Count - 1
            Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento = loDoc.paRenglones.Item(lnCont)

            laParametros.Item("lnCantidad") = loRenglon.pnCantidad
            laParametros.Item("lnPrecio") = loRenglon.pnPrecio
            laParametros.Item("lcDescripcion") = loRenglon.pcNombreCorto
            laParametros.Item("lcCodigoImpuesto") = "x"
            laParametros.Item("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            laParametros.Item("llComentariosAntesArticulo") = False
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                laParametros.Item("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                laParametros.Remove("lcComentario1")
            End If

            ' mRegistrarArticuloNC builds 'd'-prefixed commands, and its lookup uses index 2 of
            ' the tax table.
            mRegistrarArticuloNC(laParametros)
            If Not Me.plComandoValido Then
                Return False
            End If
        Next lnCont

        'Mandamos a imprimir los descuentos y recargos.
        If loDoc.poDescuento.pnMonto > 0 Then
            ' Same rule as the invoice: a percentage discount, then any surcharge as a fixed
            ' amount, or a percentage surcharge alone.
            laParametros.Clear()
            laParametros.Add("llEsPorcentaje", True)
            laParametros.Add("lnValorDescuento", loDoc.poDescuento.pnPorcentaje)
            laParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoNC(laParametros)

            If Not Me.plComandoValido Then
                Return False
            End If

            If loDoc.poRecargo.pnMonto > 0 Then
                laParametros.Clear()
                laParametros.Add("llEsPorcentaje", False)
                laParametros.Add("lnValorRecargo", loDoc.poRecargo.pnMonto)
                laParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(laParametros)
                If Not Me.plComandoValido Then
                    Return False
                End If
            End If
        ElseIf loDoc.poRecargo.pnMonto > 0 Then
            laParametros.Clear()
            laParametros.Add("llEsPorcentaje", True)
            laParametros.Add("lnValorRecargo", loDoc.poRecargo.pnPorcentaje)
            laParametros.Add("llAplicarGlobal", True)
            mAplicarRecargoNC(laParametros)
            If Not Me.plComandoValido Then
                Return False
            End If
        End If

        ' lcCom can end up empty, in which case mImprimirSubTotalNC sends only '3'.
        Dim lcDocumentoGenerado As String = ""
        If Not String.IsNullOrEmpty(loDoc.mDato("documento_generado", "String")) Then
            lcDocumentoGenerado = "#Documento: " & loDoc.mDato("documento_generado", "String")
        End If

        lcCom = lcDocumentoGenerado
        If lcDocumentoGenerado.Length > 0 AndAlso laCom.Count > 0 Then
            lcCom &= ControlChars.NewLine
        End If
        lcCom &= String.Join(ControlChars.NewLine, laCom.ToArray())

        laParametros.Clear()
        laParametros.Add("llComentarioAntes", False)
        laParametros.Add("lcComentario", lcCom)

        mImprimirSubTotalNC(laParametros)
        If Not Me.plComandoValido Then
            Return False
        End If

        ' Only the first payment form's code is used and its amount is ignored; with no forms,
        ' form 01 is used.
        If loDoc.paFormasPago.Count > 0 Then
            laParametros.Clear()
            laParametros.Add("lnFormaPago", loDoc.paFormasPago(0).pcForma)
            mAplicarPagoTotalNC(laParametros)
            If Not Me.plComandoValido Then
                Return False
            End If
        Else
            laParametros.Clear()
            laParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalNC(laParametros)
            If Not Me.plComandoValido Then
                Return False
            End If
        End If

        'Leer Cierre X y passar a datos de cierre...
        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") + ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()
        laParametros.Clear()
        laParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        laParametros.Add("lcArchivoTemporal", lcArchivoTemporal)

        loDoc.mGuardarImpresoraFiscal(mObtenerSerialImpresora(laParametros))
        ' The saved number comes from the credit-note counter instead of the invoice counter; the
        ' other three values are read as for invoices.
        loDoc.mGuardarNumeroFiscal(mObtenerUltimaNotaCredito(laParametros))
        loDoc.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(laParametros)) + 1).ToString("0000"))
        loDoc.mGuardarFechaFiscal(mObtenerFechaImpresora(laParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    ''' <summary>
    ''' Sends the same 'i' header commands as mAbrirFacturaFiscal, with a two-digit index from 00
    ''' and the cleaned text; only the flag it tracks differs.
    ''' </summary>
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito
        'Esta lista solo tendra tantas lineas como hayan sido definidas.
        Dim laLineasCliente As New ArrayList()
        Dim lcCliente As String = ""
        Dim lcCorrelativo As String = ""
        Dim lnNumeroLineas As Integer = -1
        llNotaDeCreditoAbierta = True

        'Necesito determiner el numero de lineas de cliente que se debe enviar a la impresora.
        For lnLinea As Integer = 1 To 12
            Dim lcLinea As String = "lcLinea" & Format(lnLinea, "00")
            If loParametros.ContainsKey(lcLinea) Then
                laLineasCliente.Add(loParametros(lcLinea))
                lnNumeroLineas = lnLinea
            Else
                laLineasCliente.Add("")
            End If
        Next

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeCredito")
        goServicios.mLog("*******************")
        For lnLinea As Integer = 0 To lnNumeroLineas
            'Si este es el ultimo indice no existe y no se necesita procesar
            If lnLinea = lnNumeroLineas Then
                Exit For
            End If

            lcCorrelativo = Format(lnLinea, "00")
            lcCliente = mValidarCaracteresAdmitidos(laLineasCliente(lnLinea), "")
            goServicios.mLog("i" & lcCorrelativo & lcCliente)
            llComandoValido = loImpresora.SendCmd("i" & lcCorrelativo & lcCliente)

            If Not llComandoValido Then
                llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next lnLinea
    End Sub

    ''' <summary>
    ''' Same validation, rounding and field layout as mRegistrarArticuloFF, but every command starts
    ''' with 'd' and a digit, 58 characters in all: 'e' sends 'd0', '1' to '3' send 'd1' to 'd3',
    ''' and 'x' looks up index 2 of the tax table. There is no 0% shortcut; the lookup's built-in 0
    ''' entry returns '0', so the result equals code 'e'.
    ''' </summary>
    Public Sub mRegistrarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC
        Dim lnPrecio As Decimal = loParametros("lnPrecio")
        Dim lnCantidad As Decimal = loParametros("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros("lcCodigoImpuesto")).ToLower()
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros("lcDescripcion"))

        If lnPrecio > ln_PU_Maximo Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If lnPrecio < 0.0 Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If lnCantidad > KN_CantidadMaxima Then
            Throw New Exception("La cantidad máxima para un artículo es de " & KN_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnCantidad.ToString("0,000.00"))
        End If

        If lnCantidad < 0.0 Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString())
        End If

        If (lnPrecio * lnCantidad) > ln_PU_Maximo Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)


        '
        ' Obteniendo la descripcion y las demas lineas de comentarios
        '
        Dim lcPU As String
        Dim lcCt As String
        Dim laComentarios As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros("llComentariosAntesArticulo")
        End If
        For lnLinea As Integer = 1 To 5
            Dim lcLinea As String = "lcComentario" & lnLinea.ToString()
            If loParametros.ContainsKey(lcLinea) Then
                laComentarios.Add(Left(loParametros(lcLinea), 40))
            End If
        Next

        lcPU = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcCt = Format(lnCantidad, KC_FormatoCantidadMaxima).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcCodigoImpuestoArticulo As String
        Select Case lcCodigoImpuesto
            Case "e"
                lcCodigoImpuestoArticulo = "d0" & lcPU & lcCt & lcDescripcion
            Case "1"
                lcCodigoImpuestoArticulo = "d1" & lcPU & lcCt & lcDescripcion
            Case "2"
                lcCodigoImpuestoArticulo = "d2" & lcPU & lcCt & lcDescripcion
            Case "3"
                lcCodigoImpuestoArticulo = "d3" & lcPU & lcCt & lcDescripcion
            Case "x"
                'Obtenermos el codigo de impuesto perteneciente al valor proporcionado en la factura
                'Si al calcularlo se obtine un codigo que no existe en la impresora se tiene que generar una excepción.
                Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")
                Dim lcCodigoDevuelto As Char
                lcCodigoDevuelto = mObtenerCodigoImpuesto(lnPorcentajeImpuesto,
                                                                      False, True)
                If lcCodigoDevuelto = "x"c Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString())
                End If

                lcCodigoImpuestoArticulo = "d" & lcCodigoDevuelto & lcPU & lcCt & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)
        End Select

        If llComentariosAntesArticulo Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If

        goServicios.mLog(lcCodigoImpuestoArticulo)
        llComandoValido = loImpresora.SendCmd(lcCodigoImpuestoArticulo)
        If llComandoValido AndAlso (Not llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)

                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If

    End Sub

    Public Sub mEliminarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    ''' <summary>
    ''' Same 'k' command as mAnularUltimoArticuloFF; the credit-note flag is not touched.
    ''' </summary>
    Public Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC

        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' Sends '7' like mAnularFacturaFiscal and clears only llNotaDeCreditoAbierta, and only on
    ''' success.
    ''' </summary>
    Public Sub mAnularNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        Else
            'Mensaje de advertencia
        End If
    End Sub

    ''' <summary>
    ''' Same rules as mImprimirSubTotalFF: comments go before '3' by default, are split on CR and
    ''' are cut to 38 characters per '@' line.
    ''' </summary>
    Public Sub mImprimirSubTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalNC

        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros("lcComentario"))
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Dim laComments As String()
            Dim I As String
            laComments = lcComentario.Split(Chr(13))
            For Each I In laComments
                goServicios.mLog("@" & Left(I, KC_LONGITUD_MAXIMA_ARTICULO))
                llComandoValido = loImpresora.SendCmd("@" & Left(I, KC_LONGITUD_MAXIMA_ARTICULO))
            Next
        End If

        goServicios.mLog("3")

        llComandoValido = loImpresora.SendCmd("3")
        If llComandoValido AndAlso ((Not llComentarioAntes) AndAlso lcComentario.Length > 0) Then
            Dim laComments As String()
            Dim I As String
            laComments = lcComentario.Split(Chr(13))
            For Each I In laComments
                goServicios.mLog("@" & Left(I, KC_LONGITUD_MAXIMA_ARTICULO))
                llComandoValido = loImpresora.SendCmd("@" & Left(I, KC_LONGITUD_MAXIMA_ARTICULO))
                If Not llComandoValido Then
                    Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same layout as mAplicarPagoParcialFF: '2', a two-digit form and the amount with implied
    ''' decimals. mImprimirDevolucionFiscal does not call it.
    ''' </summary>
    Public Sub mAplicarPagoParcialNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC

        Dim lnMontoPago As Decimal = loParametros("lnMontoPago")
        lnMontoPago = Decimal.Round(lnMontoPago, 2)
        Dim lnFormaPago As Integer = 1
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros("lnFormaPago")
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        Dim lcMonto As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")
        goServicios.mLog("2" & lcFormaPago & lcMonto)
        llComandoValido = loImpresora.SendCmd("2" & lcFormaPago & lcMonto)
    End Sub

    ''' <summary>
    ''' Closes the credit note with 'f' and a two-digit form, parsed as in mAplicarPagoTotalFF, so
    ''' an empty form gives 'f01'.
    ''' </summary>
    Public Sub mAplicarPagoTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC

        Dim lnFormaPago As Integer = 1
        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFormaPagoParametro As String = loParametros("lnFormaPago")
            If reEntero.IsMatch(lcFormaPagoParametro) Then
                lnFormaPago = lcFormaPagoParametro
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If
        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        goServicios.mLog("f" & lcFormaPago)
        llComandoValido = loImpresora.SendCmd("f" & lcFormaPago)
        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        Else
            'Mensaje de advertencia
        End If
    End Sub

    Public Sub mCerrarNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito

    End Sub

    ''' <summary>
    ''' Same as mAplicarDescuentoFF, except that the global subtotal goes through
    ''' mImprimirSubTotalNC.
    ''' </summary>
    Public Sub mAplicarDescuentoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC

        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros("lnValorDescuento")
        Dim lcMonto As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros("lcComentario"))
        End If

        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If lnValorDescuento < 0.0 OrElse lnValorDescuento > ln_PU_Maximo Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        End If
        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If llAplicarGlobal Then
            Dim loParam As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loParam)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llEsPorcentaje Then
            lcMonto = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcMonto)
            llComandoValido = loImpresora.SendCmd("p-" & lcMonto)
        Else
            lcMonto = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcMonto)
            llComandoValido = loImpresora.SendCmd("q-" & lcMonto)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If (Not llComentarioAntes) AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Reads lnValorRecargo and falls back to lnValorDescuento, so either key works; if both are
    ''' missing the lookup throws. Otherwise it mirrors mAplicarRecargoFF using mImprimirSubTotalNC.
    ''' </summary>
    Public Sub mAplicarRecargoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC

        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros("llEsPorcentaje")
        Dim lnValorDescuento As Decimal
        If loParametros.ContainsKey("lnValorRecargo") Then
            lnValorDescuento = loParametros("lnValorRecargo")
        Else
            lnValorDescuento = loParametros("lnValorDescuento")
        End If
        Dim lcMonto As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros("llAplicarGlobal")
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros("llComentarioAntes")
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros("lcComentario"))
        End If

        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorDescuento.ToString())
            End If
        Else
            If lnValorDescuento < 0.0 OrElse lnValorDescuento > ln_PU_Maximo Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " & lnValorDescuento.ToString("0,000.00"))
            End If
        End If
        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If llAplicarGlobal Then
            Dim loParam As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loParam)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If llEsPorcentaje Then
            lcMonto = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcMonto)
            llComandoValido = loImpresora.SendCmd("p+" & lcMonto)
        Else
            lcMonto = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q+" & lcMonto)
            llComandoValido = loImpresora.SendCmd("q+" & lcMonto)
        End If

        If Not llComandoValido Then
            Exit Sub
        End If

        If (Not llComentarioAntes) AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Prints the first line through mImprimirTextoNoFiscal. The document counts as open only if
    ''' that line reached the printer, so a failed connection check leaves it closed.
    ''' </summary>
    Public Sub mAbrirDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirDocumentoNoFiscal")
        goServicios.mLog("*******************")
        mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
        If llComandoValido Then
            llDocumentoNoFiscalAbierto = True
        End If
    End Sub

    ''' <summary>
    ''' Sends '8', then '0', then a format character and the cleaned text. lcFormato maps n, c, nc,
    ''' e and d to the characters below; anything else, or no key, gives '0'. Returns without
    ''' sending when the connection check fails, leaving plComandoValido False.
    ''' </summary>
    Public Sub mImprimirTextoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal
        If Not plConexionAbierta Then
            Exit Sub
        End If

        Dim lcDocumentoInternoAsociado As String = "0"
        Dim lcFormatoLetra As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            Dim lcFormato As String = Trim(loParametros("lcFormato"))
            If String.IsNullOrEmpty(lcFormato) Then
                lcFormato = ""
            End If
            Select Case lcFormato
                Case "n"
                    lcFormatoLetra = "*"
                Case "c"
                    lcFormatoLetra = "!"
                Case "nc"
                    lcFormatoLetra = "¡"
                Case "e"
                    lcFormatoLetra = ">"
                Case "d"
                    lcFormatoLetra = "$"
                Case Else
                    lcFormatoLetra = "0"
            End Select
        End If
        ' Line breaks and tabs are below 32 and become '?', so multi-line text has to be sent one
        ' line per call.
        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal, "")

        llComandoValido = loImpresora.SendCmd("8" & lcDocumentoInternoAsociado & lcFormatoLetra & lcTextoNoFiscal)
    End Sub

    ''' <summary>
    ''' Same command shape as mImprimirTextoNoFiscal, but the second character is '1'. The open flag
    ''' clears only when the line is accepted.
    ''' </summary>
    Public Sub mCerrarDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal
        If Not plConexionAbierta Then
            Exit Sub
        End If

        Dim lcDocumentoInternoAsociado As String = "1"
        Dim lcFormatoLetra As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            Dim lcFormato As String = Trim(loParametros("lcFormato"))
            If String.IsNullOrEmpty(lcFormato) Then
                lcFormato = ""
            End If
            Select Case lcFormato
                Case "n"
                    lcFormatoLetra = "*"
                Case "c"
                    lcFormatoLetra = "!"
                Case "nc"
                    lcFormatoLetra = "¡"
                Case "e"
                    lcFormatoLetra = ">"
                Case "d"
                    lcFormatoLetra = "$"
                Case Else
                    lcFormatoLetra = "0"
            End Select
        End If
        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal, "")
        llComandoValido = loImpresora.SendCmd("8" & lcDocumentoInternoAsociado & lcFormatoLetra & lcTextoNoFiscal)
        If llComandoValido Then
            llDocumentoNoFiscalAbierto = False
        End If
    End Sub

    ''' <summary>
    ''' llCierreDetallado True sends "I0X" and False sends "I1X". The second command follows
    ''' whatever the first returned, and plComandoValido is False when either is rejected.
    ''' </summary>
    Public Sub mImprimirCierreX(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
        ' Both keys are required; a missing one throws KeyNotFoundException before anything is
        ' sent.
        Dim llCierreDetallado As Boolean = loParametros("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros("llBorrarLuegoDeImprimir")

        Dim lcDetallado As String
        If llCierreDetallado Then
            lcDetallado = "0"
        Else
            lcDetallado = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcDetallado & "X")
        If llBorrarLuegoDeImprimir Then
            llComandoValido = loImpresora.SendCmd("X1X") AndAlso llComandoValido
        End If
    End Sub

    ''' <summary>
    ''' Works like mImprimirCierreX with 'Z' in place of 'X': 'I0Z' or 'I1Z', then 'X1Z' when
    ''' llBorrarLuegoDeImprimir is True. The second SendCmd is the left operand of AndAlso, so it is
    ''' sent even after the first fails, and a rejection of either leaves plComandoValido False.
    ''' </summary>
    Public Sub mImprimirCierreZ(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ
        Dim llCierreDetallado As Boolean = loParametros("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros("llBorrarLuegoDeImprimir")

        Dim lcDetallado As String
        If llCierreDetallado Then
            lcDetallado = "0"
        Else
            lcDetallado = "1"
        End If

        llComandoValido = loImpresora.SendCmd("I" & lcDetallado & "Z")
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
    ''' Sends 'Rf' and two 7-character dates, each a literal 0 followed by two-digit year, month and
    ''' day. The 0 is copied as text because it is not a date-time specifier. The order of the two
    ''' dates is not checked.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
        Dim ldDesdeFecha As Date = loParametros("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros("ldHastaFecha")
        Dim lcDesdeFecha As String = ldDesdeFecha.ToString("0yyMMdd")
        Dim lcHastaFecha As String = ldHastaFecha.ToString("0yyMMdd")

        Dim lcComando As String = "Rf" & lcDesdeFecha & lcHastaFecha

        llComandoValido = loImpresora.SendCmd(lcComando)
    End Sub

    ''' <summary>
    ''' Accepts 7 digits, or 8 digits with a leading zero that is dropped, so '01234567' becomes
    ''' '1234567'. '12345678' or '12345' throws before sending. The command is 'RF' followed by both
    ''' 7-digit numbers.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero
        Dim lcDesdeFactura As String = CStr(loParametros("lcDesdeFactura")).Trim()
        Dim lcHastaFactura As String = CStr(loParametros("lcHastaFactura")).Trim()

        If Regex.IsMatch(lcDesdeFactura, "^0[0-9]{7}$") Then lcDesdeFactura = Right(lcDesdeFactura, 7)
        If Regex.IsMatch(lcHastaFactura, "^0[0-9]{7}$") Then lcHastaFactura = Right(lcHastaFactura, 7)

        If Not Regex.IsMatch(lcDesdeFactura, "^[0-9]{7}$") Then Throw New Exception("El parámetro 'Factura de Inicio' debe tener exactamente 7 dígitos: '" & lcDesdeFactura & "'.")
        If Not Regex.IsMatch(lcHastaFactura, "^[0-9]{7}$") Then Throw New Exception("El parámetro 'Factura de Fin' debe tener exactamente 7 dígitos: '" & lcHastaFactura & "'.")

        llComandoValido = loImpresora.SendCmd("RF" & lcDesdeFactura & lcHastaFactura)
    End Sub

    ''' <summary>
    ''' Same date layout as mReimprimirFacturaFiscalFecha, sent with 'Rc'.
    ''' </summary>
    Public Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
        Dim ldDesdeFecha As Date = loParametros("ldDesdeFecha")
        Dim ldHastaFecha As Date = loParametros("ldHastaFecha")
        Dim lcDesdeFecha As String = ldDesdeFecha.ToString("0yyMMdd")
        Dim lcHastaFecha As String = ldHastaFecha.ToString("0yyMMdd")

        Dim lcComando As String = "Rc" & lcDesdeFecha & lcHastaFecha

        llComandoValido = loImpresora.SendCmd(lcComando)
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
    ''' Reads the closure counter from the S1 status and delegates; a counter of 41 fetches closure
    ''' '0000041' and labels the result '0041'.
    ''' </summary>
    Public Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia
        Dim loRetorno As New goDatosCierre()
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Dim lnNumeroZ As Integer = laStatusData.DailyClosureCounter
        Return mLeerCierreDiaPorNumero(lnNumeroZ.ToString())
    End Function

    ''' <summary>
    ''' Uploads the Z report for one closure to a temporary file, reads and deletes the file, and
    ''' scans its lines for the date, payment totals, sales, credit notes and discounts. The machine
    ''' number comes from the S1 status. Amounts are summed, so several matching lines in one
    ''' section add up.
    ''' </summary>
    Public Function mLeerCierreDiaPorNumero(lcNumeroCierreZ As String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero
        Dim loRetorno As New goDatosCierre()
        Dim lcTempPathname As String = goConfiguracion.mObtenerCarpetaTemporal() & _
                                       "/~" & Guid.NewGuid().ToString("N").ToUpper().Substring(0, 10)
        Dim lcPathname As String = lcTempPathname & "-Z1.txt"
        Dim loCultura As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("es-VE")

        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()

        loRetorno.pcImpresora = laStatusData.RegisteredMachineNumber
        ' pcDocumento has four characters: '7' becomes '0007', and a longer number keeps its first
        ' four characters, so '12345' gives '1234'.
        If lcNumeroCierreZ.Length > 4 Then
            loRetorno.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loRetorno.pcDocumento = Right("0000" & lcNumeroCierreZ, 4)
        End If

        'Si el numero de cierre Z tiene mas de 7 digitos se trunca a 7 digitos.
        If lcNumeroCierreZ.Length > 7 Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            ' Shorter numbers are zero-padded to 7, so '7' becomes '0000007'.
            lcNumeroCierreZ = Right("0000000" & lcNumeroCierreZ, 7)
        End If

        ' The same number is sent as start and end, so the report covers exactly one closure;
        ' UploadReportCmd writes it to lcPathname.
        Dim lcComando As String = "U4Z" & lcNumeroCierreZ & lcNumeroCierreZ
        loImpresora.UploadReportCmd(lcComando, lcPathname)

        Dim lcContenidoArchivo As String

        ' The file is deleted right after reading. If UploadReportCmd created no file, ReadAllText
        ' throws FileNotFoundException.
        lcContenidoArchivo = My.Computer.FileSystem.ReadAllText(lcPathname)
        My.Computer.FileSystem.DeleteFile(lcPathname)
        ' Dropping LF here and splitting on CR below gives one entry per line whether the file
        ' uses CrLf or bare CR.
        lcContenidoArchivo = lcContenidoArchivo.Replace(ControlChars.Lf, "")

        ' Validando si el archivo recibido no contiene el reporte Z
        If String.IsNullOrWhiteSpace(lcContenidoArchivo) OrElse lcContenidoArchivo.Length < 3 Then
            ' An empty report is marked by bracketing the number, such as '[0007]', with the
            ' current time as date and every amount left at its default.
            loRetorno.pcDocumento = "[" & loRetorno.pcDocumento & "]"
            loRetorno.pdFecha = Date.Now
            Return loRetorno
        End If

        Dim laLineas() = lcContenidoArchivo.Split(ControlChars.Cr)
        Dim llEsFechaZ As Boolean = True
        Dim lcSeccion As String = ""
        Dim lcZSubTitulo As String
        For Each lcLinea As String In laLineas
            ' Each line's first capital run is tested, but only the six headings change lcSeccion.
            ' Data lines such as 'EFECTIVO ...' leave the current section in place, and lines
            ' before the first heading have no section.
            If reSeccion.IsMatch(lcLinea) Then
                lcZSubTitulo = reSeccion.Match(lcLinea).Groups("S").Value
                Select Case Trim(lcZSubTitulo)
                    Case "VENTAS", "NOTAS DE CREDITO", "MEDIOS DE PAGO", "DOCUMENTOS NO FISCALES", "DESCUENTOS", "ANULACIONES"
                        lcSeccion = lcZSubTitulo
                    Case Else
                End Select
            End If
            lcZSubTitulo = ""

            ' Only the first date-time line is used. The date is parsed with es-VE conventions; if
            ' TryParse fails, day, month and year come from DateTime.MinValue while hour and
            ' minute still come from group H.
            If llEsFechaZ AndAlso reFechaZ.IsMatch(lcLinea) Then
                lcZSubTitulo = reFechaZ.Match(lcLinea).Groups("F").Value
                Dim ldFecha As New Date()
                Date.TryParse(lcZSubTitulo, loCultura.DateTimeFormat, Globalization.DateTimeStyles.None, ldFecha)
                Dim lnAno As Integer = ldFecha.Year
                Dim lnMes As Integer = ldFecha.Month
                Dim lnDia As Integer = ldFecha.Day

                lcZSubTitulo = reFechaZ.Match(lcLinea).Groups("H").Value
                Dim lnHora As Integer = Integer.Parse(Left(lcZSubTitulo, 2))
                Dim lnMinuto As Integer = Integer.Parse(Right(lcZSubTitulo, 2))
                loRetorno.pdFecha = New Date(lnAno, lnMes, lnDia, lnHora, lnMinuto, 0)
                llEsFechaZ = False
                Continue For
            End If

            ' A line is counted once, by the first test that matches in the current section, so
            ' the order of these tests matters. Amounts parse with es-VE separators, so '1.234,56'
            ' is 1234.56.
            If lcSeccion = "MEDIOS DE PAGO" AndAlso rePagoEfectivo.IsMatch(lcLinea) Then
                lcZSubTitulo = rePagoEfectivo.Match(lcLinea).Groups("M").Value
                loRetorno.pnBrutoEfectivo += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "MEDIOS DE PAGO" AndAlso rePagoTarjeta.IsMatch(lcLinea) Then
                lcZSubTitulo = rePagoTarjeta.Match(lcLinea).Groups("M").Value
                loRetorno.pnBrutoTarjeta += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "MEDIOS DE PAGO" AndAlso rePagoCheque.IsMatch(lcLinea) Then
                lcZSubTitulo = rePagoCheque.Match(lcLinea).Groups("M").Value
                loRetorno.pnBrutoCheque += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "VENTAS" AndAlso rePagoExento.IsMatch(lcLinea) Then
                lcZSubTitulo = rePagoExento.Match(lcLinea).Groups("M").Value
                loRetorno.pnFactura_Exento += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "VENTAS" AndAlso reIvaVenta.IsMatch(lcLinea) Then
                lcZSubTitulo = reIvaVenta.Match(lcLinea).Groups("M").Value
                loRetorno.pnFactura_Iva += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf reUltimaFact.IsMatch(lcLinea) Then
                lcZSubTitulo = reUltimaFact.Match(lcLinea).Groups("N").Value
                If lcZSubTitulo = "" Then lcZSubTitulo = "0"
                loRetorno.pcFactura_Ultima = lcZSubTitulo
            ElseIf lcSeccion = "VENTAS" AndAlso reCantidadFact.IsMatch(lcLinea) Then
                lcZSubTitulo = reCantidadFact.Match(lcLinea).Groups("N").Value
                ' Counts are assigned, not added, so the last matching line in the section wins.
                loRetorno.pnFactura_Cantidad = Integer.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "NOTAS DE CREDITO" AndAlso reBrutoNDC.IsMatch(lcLinea) Then
                lcZSubTitulo = reBrutoNDC.Match(lcLinea).Groups("M").Value
                loRetorno.pnNcr_Bruto += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "NOTAS DE CREDITO" AndAlso reIvaNDC.IsMatch(lcLinea) Then
                lcZSubTitulo = reIvaNDC.Match(lcLinea).Groups("M").Value
                loRetorno.pnNcr_Iva += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "NOTAS DE CREDITO" AndAlso reUltimaNDC.IsMatch(lcLinea) Then
                lcZSubTitulo = reUltimaNDC.Match(lcLinea).Groups("N").Value
                If lcZSubTitulo = "" Then lcZSubTitulo = "0"
                loRetorno.pcNcr_Ultima = lcZSubTitulo
            ElseIf lcSeccion = "NOTAS DE CREDITO" AndAlso reCantidadNDC.IsMatch(lcLinea) Then
                lcZSubTitulo = reCantidadNDC.Match(lcLinea).Groups("N").Value
                loRetorno.pnNcr_Cantidad = Integer.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "DESCUENTOS" AndAlso reBrutoDesc.IsMatch(lcLinea) Then
                lcZSubTitulo = reBrutoDesc.Match(lcLinea).Groups("M").Value
                loRetorno.pnDescuento += Decimal.Parse(lcZSubTitulo, loCultura)
            ElseIf lcSeccion = "DESCUENTOS" AndAlso reIvaDesc.IsMatch(lcLinea) Then
                lcZSubTitulo = reIvaDesc.Match(lcLinea).Groups("M").Value
                loRetorno.pnIvaDescuento += Decimal.Parse(lcZSubTitulo, loCultura)
            End If
        Next

        Return loRetorno
    End Function
#End Region
#Region "Métodos propios de la clase"
    ''' <summary>
    ''' Stores the port and returns the result of mConectarImpresoraAuto.
    ''' </summary>
    Public Function mConectarImpresora(lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        pcPuertoImpresora = lcPuerto
        Return mConectarImpresoraAuto()
    End Function

    ''' <summary>
    ''' Returns False for a blank port without touching the printer. The Tfhka object is created
    ''' once, and later calls close and reopen the same object on the current port. Success needs
    ''' both an open port and a passed printer check, and any exception during opening or checking
    ''' becomes False.
    ''' </summary>
    Public Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto
        If String.IsNullOrWhiteSpace(pcPuertoImpresora) Then
            Return False
        End If

        Try
            If loImpresora Is Nothing Then
                loImpresora = New Tfhka()
                loImpresora?.OpenFpCtrl(pcPuertoImpresora)
            Else
                loImpresora.CloseFpCtrl()
                loImpresora.OpenFpCtrl(pcPuertoImpresora)
            End If
            Return loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter()
        Catch loEx As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the port if an object exists. The object is kept for the next connection, and the
    ''' open-document flags are not reset.
    ''' </summary>
    Public Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
        loImpresora?.CloseFpCtrl()
    End Sub

    Public Sub mAvanzarPapel(lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel
    End Sub

    Public Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel
    End Sub

    Public Sub mAbrirGaveta(lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta
    End Sub

    ''' <summary>
    ''' Sends three commands in turn regardless of earlier results: '7' as the annul methods use it,
    ''' then a text line and an empty closing line in the '8' shape of mImprimirTextoNoFiscal and
    ''' mCerrarDocumentoNoFiscal with format '0'. plComandoValido ends with the third result, and
    ''' the class's open-document flags do not change.
    ''' </summary>
    Public Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora
        ' Cerrar docs abiertos
        llComandoValido = loImpresora.SendCmd("7")
        ' Imprimir mensaje de reseteo
        llComandoValido = loImpresora.SendCmd("800Comprobante de reseteo de Impresora Fiscal")
        ' Ejecutar el reseteo de la impresora
        llComandoValido = loImpresora.SendCmd("810")
    End Sub

    ''' <summary>
    ''' Copies characters 32 to 127 unchanged and maps each other character to exactly one: ç and Ç
    ''' to c and C, acute-accented vowels kept, other accented vowels to plain ones, ª and º to '*',
    ''' ´ to an apostrophe, and anything else to '?'. So 'Ñandú' becomes '?andú', a tab becomes '?',
    ''' and the output always matches the input length.
    ''' </summary>
    Public Function mValidarCaracteresAdmitidos(lcCadena As String,
                                               Optional lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos

        Dim lcRetorno As New System.Text.StringBuilder()

        For Each lcChar As Char In lcCadena
            Select Case AscW(lcChar)
                Case Is < 32S, Is > 127S
                    Select Case lcChar
                    '&Ntilde; &ntilde; &Aacute; &Eacute; &Iacute; &Oacute; &Uacute; &Uuml; &uuml; &middot; &iquest; &iexcl; &aacute; &eacute; &iacute; &oacute; &uacute;
                        Case "ç"c : lcRetorno.Append("c")
                        Case "Ç"c : lcRetorno.Append("C")

                        Case "Á"c, "É"c, "Í"c, "Ó"c, "Ú"c, "á"c, "é"c, "í"c, "ó"c, "ú"c : lcRetorno.Append(lcChar)
                        Case "ù"c, "û"c, "ü"c : lcRetorno.Append("u")
                        Case "Ù"c, "Û"c, "Ü"c : lcRetorno.Append("U")

                        Case "ò"c, "ô"c, "ö"c : lcRetorno.Append("o")
                        Case "Ò"c, "Ô"c, "Ö"c : lcRetorno.Append("O")

                        Case "ì"c, "î"c, "ï"c : lcRetorno.Append("i")
                        Case "Ì"c, "Î"c, "Ï"c : lcRetorno.Append("I")

                        Case "è"c, "ê"c, "ë"c : lcRetorno.Append("e")
                        Case "È"c, "Ê"c, "Ë"c : lcRetorno.Append("E")

                        Case "à"c, "â"c, "ä"c, "å"c : lcRetorno.Append("a")
                        Case "À"c, "Â"c, "Ä"c, "Å"c : lcRetorno.Append("A")

                        Case "ª"c, "º"c : lcRetorno.Append("*")
                        Case "'"c, "`"c, "´"c : lcRetorno.Append("'")

                        Case Else : lcRetorno.Append("?")
                    End Select
                Case Else : lcRetorno.Append(lcChar)
            End Select
        Next
        Return lcRetorno.ToString()
    End Function

    ''' <summary>
    ''' Each reader makes its own GetS1PrinterData call. Document counters are zero-padded to eight
    ''' digits, so 1523 becomes '00001523'.
    ''' </summary>
    Public Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Return laStatusData.LastInvoiceNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Return laStatusData.LastCreditNoteNumber.ToString("00000000")
    End Function

    Public Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Return laStatusData.LastNonFiscalDocNumber.ToString("00000000")
    End Function

    ''' <summary>
    ''' The closure counter is padded to four digits, so 41 gives '0041'; the document printers add
    ''' one to it.
    ''' </summary>
    Public Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Return laStatusData.DailyClosureCounter.ToString("0000")
    End Function

    ''' <summary>
    ''' Returned as the printer reports it, without padding.
    ''' </summary>
    Public Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Return laStatusData.RegisteredMachineNumber
    End Function

    Public Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As Date Implements giFiscalGenerica.mObtenerFechaImpresora
        Dim laStatusData As S1PrinterData = loImpresora.GetS1PrinterData()
        Return laStatusData.CurrentPrinterDateTime
    End Function

    ''' <summary>
    ''' Switches between three price layouts, each with a 10-digit price field and a 12-digit
    ''' payment field once the dot is removed: '9+1' keeps one decimal, '10+0' none, and any other
    ''' value restores two. ln_PU_Maximo is the largest price each layout holds, such as 999999999.9
    ''' for '9+1'. Quantity and percentage layouts do not change, and items formatted before the
    ''' call keep the old layout.
    ''' </summary>
    Public Sub mCofigurarFormatoPrecio(lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio
        Select Case lcFormatoPrecio
            Case "9+1"
                lc_Formato_PU = "000000000.0"
                ln_PU_Maximo = 999999999.9D
                lcFormato_FormaPago = "00000000000.0"
            Case "10+0"
                lc_Formato_PU = "0000000000"
                ln_PU_Maximo = 9999999999.0D
                lcFormato_FormaPago = "000000000000"
            Case Else
                lc_Formato_PU = "00000000.00"
                ln_PU_Maximo = 99999999.99D
                lcFormato_FormaPago = "0000000000.00"
        End Select
    End Sub
    ''' <summary>
    ''' Returns the command character for a rate, or 'x' when the rate is not in the table, and
    ''' every caller throws on 'x'. llImpuestoFactura picks the invoice entries (0 and 1) or the
    ''' credit-note entries (2 and 3), and llRegistrarArticulo picks registration (0 and 2) or
    ''' deletion (1 and 3).
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(lnPorcentajeImpuesto As Decimal,
                                            llImpuestoFactura As Boolean,
                                            llRegistrarArticulo As Boolean) As Char
        ' The table is filled from GetS3PrinterData's Tax1 to Tax3 on first use and kept
        ' afterwards, so this instance does not see a rate changed on the printer once the table
        ' is filled.
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())
            Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N").ToUpper() & ".txt"
            Dim loStatusData As S3PrinterData = loImpresora.GetS3PrinterData()
            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)
            'Taxes:   IE     I1     I2     I3
            '         I
            'Values: 00.00  09.00  12.00  08.00
            laCodigoImpuestoRegistrado.Add(0D, {" "c, ChrW(160), "0"c, "0"c})
            Dim lnPorcentajeImpuesto1 As Decimal = loStatusData.Tax1
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto1) Then
                laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto1, {"!"c, "¡"c, "1"c, "1"c})
            End If
            Dim lnPorcentajeImpuesto2 As Decimal = loStatusData.Tax2
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto2) Then
                laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto2, {""""c, "¢"c, "2"c, "2"c})
            End If
            Dim lnPorcentajeImpuesto3 As Decimal = loStatusData.Tax3
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto3) Then
                laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto3, {"#"c, "£"c, "3"c, "3"c})
            End If
        End If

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
        End If

        Return "x"c
    End Function

    ''' <summary>
    ''' Returns the known rates, 0 included, and fills the shared table from an S3 status file when
    ''' it is empty. The file name is relative, so File.Exists checks the current directory; if the
    ''' file is absent the method returns an empty array and leaves the table empty, so the next
    ''' call tries again.
    ''' </summary>
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        Dim laImpuestosRegistrados(0 To -1) As Decimal
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())
            Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N").ToUpper() & ".txt"
            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)
            'Taxes:   IE     I1     I2     I3
            '         I
            'Values: 00.00  09.00  12.00  08.00
            If IO.File.Exists(lcArchivoTemporal) Then
                Dim loFile = IO.File.OpenText(lcArchivoTemporal)
                Dim lcContenido As String = loFile.ReadToEnd()
                loFile.Close()
                Dim lnPorcentajeImpuesto0, lnPorcentajeImpuesto1, lnPorcentajeImpuesto2, lnPorcentajeImpuesto3 As Decimal
                '
                ' Por ahora esta hardcoded la posicion en el archivo para el porcentaje de impuestos
                '
                lnPorcentajeImpuesto1 = Decimal.Parse(Mid(lcContenido, 4, 4)) / 100D
                lnPorcentajeImpuesto2 = Decimal.Parse(Mid(lcContenido, 9, 4)) / 100D
                lnPorcentajeImpuesto3 = Decimal.Parse(Mid(lcContenido, 14, 4)) / 100D
                IO.File.Delete(lcArchivoTemporal)

                '
                ' Removiendo porcentajes repetidos
                '
                laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto0, {" "c, ChrW(160), "0"c, "0"c})
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto1) Then
                    laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto1, {"!"c, "¡"c, "1"c, "1"c})
                End If
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto2) Then
                    laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto2, {""""c, "¢"c, "2"c, "2"c})
                End If
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto3) Then
                    laCodigoImpuestoRegistrado.Add(lnPorcentajeImpuesto3, {"#"c, "£"c, "3"c, "3"c})
                End If
            Else
                Return laImpuestosRegistrados
            End If
        End If

        ' Copies the keys out; the array length equals the number of distinct rates, from 1 to 4.
        ReDim laImpuestosRegistrados(0 To laCodigoImpuestoRegistrado.Keys.Count - 1)
        laCodigoImpuestoRegistrado.Keys.CopyTo(laImpuestosRegistrados, 0)
        Return laImpuestosRegistrados
    End Function

#End Region
End Class
