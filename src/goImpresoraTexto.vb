' Implements the giFiscalGenerica printer contract for a text printer. Opening an invoice and
' registering its items append formatted lines to the loSalidaImpresora buffer. The other invoice,
' debit note and credit note steps build short command strings and pass them to
' loImpresora.SendCmd. A document goes through open, item, optional subtotal, discount or
' surcharge, payment and total-payment calls; opening sets its open flag, and a successful total
' payment or annulment clears it. After each send, llComandoValido holds the result, and
' multi-step methods such as the item and discount ones return early once it is False. Status
' numbers, serial and date come from strEstatusImpresora.mObtenerEstatus, which computes them from
' the local clock, and amount widths come from fields that mCofigurarFormatoPrecio rewrites.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports TfhkaNet.[IF].VE
Public Class goImpresoraTexto
    Implements giFiscalGenerica

    ''' <summary>
    ''' Port name stored by the pcPuertoImpresora setter, and by mConectarImpresora before it calls
    ''' mConectarImpresoraAuto.
    ''' </summary>
    Private lcPuertoImpresora As String
    ''' <summary>
    ''' Device object behind every SendCmd, GetS1PrinterData, GetS3PrinterData, UploadReportCmd and
    ''' UploadStatusCmd call below; each command method stores the Boolean returned by SendCmd in
    ''' llComandoValido.
    ''' </summary>
    Private loImpresora As Tfhka
    Private llConeccionActiva As Boolean
    ''' <summary>
    ''' Matches strings made only of digits, so the mAplicarPagoTotal methods accept "7" or "07" but
    ''' fall back to form 1 for "-7", " 7" or "7.0". Being Shared and compiled, it is built once for
    ''' all instances.
    ''' </summary>
    Private Shared reEntero As New Regex("^[0-9]+$", RegexOptions.Compiled)

#Region "Propiedades/Metodos de giFiscalGenerica"
    '-- Interfase - propiedades de Objeto
    Public Property pcPuertoImpresora As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return Me.lcPuertoImpresora
        End Get
        Set(value As String)
            Me.lcPuertoImpresora = value
        End Set
    End Property

    '-- Interfase - Estado de documentos abiertos
    Public ReadOnly Property plAlgunDocumentoAbierto As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            ' True while any of the four documents is open. The invoice, debit and credit flags
            ' are set by their open methods and cleared only by a successful total payment or
            ' annulment, so a closing "199" command alone leaves this True.
            Return Me.plFacturaFiscalAbierta OrElse Me.plDocumentoNoFiscalAbierto OrElse Me.plNotaDeCreditoAbierta OrElse Me.plNotaDeDebitoAbierta
        End Get
    End Property
    ''' <summary>
    ''' Backing fields for the open-document properties; they start False and change only through
    ''' the open, total-payment and annul methods of each document type.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    Private llNotaDeDebitoAbierta As Boolean = False
    Private llNotaDeCreditoAbierta As Boolean = False
    Private llDocumentoNoFiscalAbierto As Boolean = False
    '-- Interfase - Retorno de Comandos
    Public Property plComandoValido As Boolean Implements giFiscalGenerica.plComandoValido
        Get
            Return Me.llComandoValido
        End Get
        Set(value As Boolean)
            Me.llComandoValido = value
        End Set
    End Property
    ''' <summary>
    ''' Result of the most recent SendCmd. It starts True, so a discount or surcharge called before
    ''' any command passes its first check; each send overwrites it, and callers can also set it
    ''' through plComandoValido.
    ''' </summary>
    Private llComandoValido As Boolean = True
    '-- Conexion
    Public ReadOnly Property plConexionAbierta As Boolean Implements giFiscalGenerica.plConexionAbierta
        Get
            ' Reports True without consulting loImpresora, matching mConectarImpresoraAuto, which
            ' also returns True.
            Return True
        End Get
    End Property
    '-- Documento No Fiscal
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
    '-- Factura Fiscal
    Public ReadOnly Property plPermiteFacturaFiscal As Boolean Implements giFiscalGenerica.plPermiteFacturaFiscal
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property plFacturaFiscalAbierta As Boolean Implements giFiscalGenerica.plFacturaFiscalAbierta
        Get
            Return Me.llFacturaFiscalAbierta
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
    '-- Nota de Debito
    Public ReadOnly Property plPermiteNotaDeDebito As Boolean Implements giFiscalGenerica.plPermiteNotaDeDebito
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property plNotaDeDebitoAbierta As Boolean Implements giFiscalGenerica.plNotaDeDebitoAbierta
        Get
            Return Me.llNotaDeDebitoAbierta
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
    '-- Nota De Credito
    Public ReadOnly Property plPermiteNotaDeCredito As Boolean Implements giFiscalGenerica.plPermiteNotaDeCredito
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property plNotaDeCreditoAbierta As Boolean Implements giFiscalGenerica.plNotaDeCreditoAbierta
        Get
            Return Me.llNotaDeCreditoAbierta
        End Get
    End Property
    ''' <summary>
    ''' Credit notes report False for comments, subtotal, partial payment, discount and surcharge,
    ''' while invoices and debit notes report True for the same options; the matching NC methods
    ''' below still send their commands if called.
    ''' </summary>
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
    '-- Reportes Fiscales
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
    '-- Reimpresiones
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
#End Region

    ''' <summary>
    ''' Builds a fixed message from constant values, writes it to the log between banner lines and
    ''' returns it. It never queries the printer, so it returns the same text whatever the last
    ''' command did.
    ''' </summary>
    Public Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        Dim lcMensajeError As String
        lcMensajeError = String.Format("Error{0}: {1}{2}Estado{3}: {4}", 96, "Modo Fiscal y en Espera", 64, "Ningún error (Impresora de Texto)")
        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcMensajeError)

        Return lcMensajeError
    End Function

#Region "FACTURA FISCAL"
    Public Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal,
                                           ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal
        ' Stamps the internal document with serial, invoice number, next Z closure and date from
        ' mObtenerEstatus, which derives them from the clock rather than from the device. It
        ' always returns True and leaves lcMensaje untouched.
        Dim loEstatus As strEstatusImpresora = strEstatusImpresora.mObtenerEstatus()
        loFactura.loDocumentoInterno.mGuardarImpresoraFiscal(loEstatus.pcSerialImpresora)
        loFactura.loDocumentoInterno.mGuardarNumeroFiscal(loEstatus.pcUltimaFactura)
        ' The Z number is the status counter plus one, padded to four digits: a counter of "0045"
        ' is stored as "0046".
        loFactura.loDocumentoInterno.mGuardarCierreZFiscal((CType(loEstatus.pcUltimoCierreZ, Integer) + 1).ToString("0000"))
        ' In a date format the ".000" is literal text, so the stored time always ends in zero
        ' milliseconds after the seconds.
        loFactura.loDocumentoInterno.mGuardarFechaFiscal(loEstatus.pdFecha.ToString("yyyyMMdd HH:mm:ss.000"))
        Return True
    End Function
    ''' <summary>
    ''' Starts an invoice by clearing the output buffer, setting the open flag and appending the
    ''' observation lines lcLinea01 to lcLinea12 to the buffer as plain text. Unlike the debit and
    ''' credit note versions it sends no header commands, so nothing here depends on a device reply.
    ''' </summary>
    Public Sub mAbrirFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal
        Dim laLinesObserv As ArrayList = New ArrayList()
        Dim lcLinea As String = ""
        Dim lcContador As String = ""
        Dim lnPonerObserv As Integer = -1

        ' The buffer is reused across invoices; setting Length to 0 drops the previous invoice's
        ' lines before new ones are appended.
        If (Me.loSalidaImpresora Is Nothing) Then
            Me.loSalidaImpresora = New Text.StringBuilder()
        Else
            Me.loSalidaImpresora.Length = 0
        End If

        llFacturaFiscalAbierta = True

        ' Slot i-1 of laLinesObserv holds key lcLineaNN with NN = i, or an empty string when that
        ' key is absent. lnPonerObserv ends as the highest NN present, or -1 if none is present.
        For i = 1 To 12
            Dim lcObservacion As String

            lcObservacion = "lcLinea" + Format(i, "00")

            If loParametros.ContainsKey(lcObservacion) Then
                laLinesObserv.Add(loParametros.Item(lcObservacion))
                lnPonerObserv = i
            Else
                laLinesObserv.Add("")
            End If

        Next

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirFacturaFiscal")
        goServicios.mLog("*******************")


        ' Writes slots 0 up to lnPonerObserv - 1, which are exactly lcLinea01 through the highest
        ' key given, with gaps becoming blank lines. With only lcLinea01 and lcLinea03,
        ' lnPonerObserv is 3 and three lines are written: first, blank, third. With no keys the
        ' range is empty.
        For i = 0 To lnPonerObserv
            If (i = lnPonerObserv) Then Exit For

            lcContador = Format(i, "00")
            ' Each line goes through mValidarCaracteresAdmitidos. The log shows an "i" plus
            ' zero-based counter prefix, but only the cleaned text is appended to the buffer.
            lcLinea = mValidarCaracteresAdmitidos(CType(laLinesObserv(i), String))
            goServicios.mLog("i" + lcContador + lcLinea)

            Me.loSalidaImpresora.AppendLine(lcLinea)

        Next

    End Sub


    ''' <summary>
    ''' Limits and fixed-width formats used by the item, discount and payment methods. The
    ''' description is padded or cut to 38 characters. The quantity and price limits and formats are
    ''' instance fields because mCofigurarFormatoPrecio replaces them; for example, "14+2" raises
    ''' the quantity cap.
    ''' </summary>
    Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 38
    Dim ln_CantidadMaxima As Decimal = 99999.999D
    Dim lc_FormatoCantidad As String = "00000.000"
    Dim ln_PU_Maximo As Decimal = 99999999.99D
    Dim lc_Formato_PU As String = "00000000.00"

    ''' <summary>
    ''' Validates one invoice item and appends a single text line to loSalidaImpresora: the
    ''' description padded to 38 characters, a " (G)" or " (E)" tax tag and the line amount, with up
    ''' to five comments before or after it. Nothing is sent to the device. Keys lnPrecio,
    ''' lnCantidad, lcCodigoImpuesto, lcDescripcion and lnPorcentajeImpuesto must be present, or the
    ''' lookup throws.
    ''' </summary>
    Public Sub mRegistrarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF
        Dim lnPrecio As Decimal = CDec(loParametros("lnPrecio"))
        Dim lnCantidad As Decimal = CDec(loParametros("lnCantidad"))
        Dim lcCodigoImpuesto As String = Trim(CStr(loParametros("lcCodigoImpuesto"))).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))

        ' Checks run on the unrounded values in this order: price, then quantity, then their
        ' product against the same price ceiling. With the default limits, a price of 50,000,000
        ' with quantity 2 passes the first two checks but fails the product check at 100,000,000.
        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; precio indicado: " + lnPrecio.ToString("0,000.00"))
        ElseIf (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " + lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " + ln_CantidadMaxima.ToString("0,000.00") + "; cantidad indicada: " + lnCantidad.ToString("0,000.00"))
        ElseIf (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " + lnCantidad.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; monto indicado: " + (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        ' Rounding happens after validation. Math.Round rounds half to even, so a price of 10.005
        ' becomes 10.00 and 10.015 becomes 10.02.
        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False

        ' The default of False puts comments after the item line; the value is converted
        ' implicitly from the dictionary's Object.
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If


        ' Collects lcComentario1 to lcComentario5 in key order, skipping absent keys and cutting
        ' each to 40 characters. Unlike the description, these are not passed through
        ' mValidarCaracteresAdmitidos.
        For i = 1 To 5
            Dim lcComentario As String = "lcComentario" + i.ToString()

            If loParametros.ContainsKey(lcComentario) Then
                laComentario.Add(Left(CStr(loParametros(lcComentario)), 40))
            End If
        Next

        ' Pads with spaces and then cuts, so the description is exactly 38 characters: "Cafe"
        ' becomes Cafe plus 34 spaces, and a 50-character text keeps its first 38.
        lcDescripcion = Left(lcDescripcion + Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")

        ' Any nonzero lnPorcentajeImpuesto tags the line " (G)" and zero tags it " (E)";
        ' lcCodigoImpuesto plays no part in this choice.
        If (lnPorcentajeImpuesto <> 0) Then
            ' Impuesto GENERAL
            lcDescripcion += " (G)"
        Else
            ' Exento
            lcDescripcion += " (E)"
        End If

        Dim lcCantidadArticulo As String = ""
        Dim lcMontoLinea, lcRenglonDescripcion As String

        If (lnCantidad <> 1) Then
            If (lnCantidad = Math.Floor(lnCantidad)) Then
                lcCantidadArticulo = lnCantidad.ToString()
            Else
                lcCantidadArticulo = lnCantidad.ToString("0.0##")
            End If

            lcCantidadArticulo += "xBs " + lnPrecio.ToString("#,##0.00", System.Globalization.CultureInfo.CreateSpecificCulture("es-VE"))
        End If

        If (llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentario
                goServicios.mLog(lcComentario)
                Me.loSalidaImpresora.AppendLine(lcComentario)
            Next
        End If

        ' The amount is price times quantity rounded to cents and formatted with the es-VE
        ' culture, which groups with dots and uses a comma for decimals: 2 x 617.25 gives "Bs
        ' 1.234,50".
        lcMontoLinea = "Bs " + Math.Round(lnPrecio * lnCantidad, 2).ToString("#,##0.00", System.Globalization.CultureInfo.CreateSpecificCulture("es-VE"))
        lcRenglonDescripcion = If((lcDescripcion + lcMontoLinea).Length > KC_LONGITUD_MAXIMA_ARTICULO, "", "")
        ' Only the first 14 characters of the amount text are kept, so a full line is at most 38 +
        ' 4 + 14 = 56 characters. An amount text longer than 14 characters loses its trailing
        ' digits.
        lcDescripcion += Left(lcMontoLinea, 14)
        goServicios.mLog(lcDescripcion)
        Me.loSalidaImpresora.AppendLine(lcDescripcion)

        If (Not llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentario
                Me.loSalidaImpresora.AppendLine(lcComentario)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Builds one sale command from a tax prefix, price digits, quantity digits and a 38-character
    ''' description, and sends it with loImpresora.SendCmd; comments go out as separate "@" commands
    ''' before or after it. Validation matches mRegistrarArticuloFF, but values are not rounded here
    ''' beforehand; the custom numeric formats below round them while formatting.
    ''' </summary>
    Public Sub mEliminarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF
        Dim lnPrecio As Decimal = CDec(loParametros("lnPrecio"))
        Dim lnCantidad As Decimal = CDec(loParametros("lnCantidad"))
        Dim lcCodigoImpuesto As String = Trim(CStr(loParametros("lcCodigoImpuesto"))).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))

        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; precio indicado: " + lnPrecio.ToString("0,000.00"))
        ElseIf (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " + lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " + ln_CantidadMaxima.ToString("0,000.00") + "; cantidad indicada: " + lnCantidad.ToString())
        ElseIf (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " + lnCantidad.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; monto indicado: " + (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If


        Dim lcPU As String
        Dim lcCantidad As String
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If


        For i = 1 To 5
            Dim lcComentario As String = "lcComentario" + i.ToString()

            If loParametros.ContainsKey(lcComentario) Then
                laComentario.Add(Left(CStr(loParametros(lcComentario)), 40))
            End If
        Next

        ' Formats with the invariant culture and then strips the decimal point to get fixed-width
        ' digit strings. With the default formats, a price of 12.5 becomes "00000012.50" and then
        ' "0000001250", and a quantity of 2 becomes "00002.000" and then "00002000".
        lcPU = lnPrecio.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcCantidad = lnCantidad.ToString(lc_FormatoCantidad, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcDescripcion = Left(lcDescripcion + Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcComandoIdentificacionArticulo, lcComandoVenta As String

        ' lcCodigoImpuesto was trimmed and lower-cased, so "E" and " e " both select the exempt
        ' prefix. The codes "1" to "3" select fixed prefix characters, "x" looks the percentage
        ' up, and anything else throws before any command is sent.
        Select Case lcCodigoImpuesto
            Case "e"
                lcComandoIdentificacionArticulo = ChrW(160)

            Case "1"
                lcComandoIdentificacionArticulo = ChrW(161)

            Case "2"
                lcComandoIdentificacionArticulo = ChrW(162)

            Case "3"
                lcComandoIdentificacionArticulo = ChrW(163)

            ' Looks up lnPorcentajeImpuesto among the rates read from the printer and takes column
            ' 1 of the cached table (invoice flag set, registration flag clear). An unregistered
            ' rate returns 'x' and throws.
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")
                Dim lcCodigoImpuestoRegistrado As Char = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, False)

                If (lcCodigoImpuestoRegistrado = "x"c) Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcComandoIdentificacionArticulo = CStr(lcCodigoImpuestoRegistrado)

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        ' With tax "1", price 12.5, quantity 2 and description "Cafe", the command is the prefix
        ' character, then "0000001250", "00002000" and Cafe padded to 38 characters, with no
        ' separators.
        lcComandoVenta = lcComandoIdentificacionArticulo + lcPU + lcCantidad + lcDescripcion

        ' Before-item comments are sent first as "@" commands; the first rejected one returns, so
        ' the item itself is never sent.
        If (llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentario

                goServicios.mLog("@" + lcComentario)
                llComandoValido = loImpresora.SendCmd("@" + lcComentario)

                If (Not llComandoValido) Then Return
            Next
        End If

        goServicios.mLog(lcComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcComandoVenta)


        ' After-item comments are sent only if the item command succeeded, stopping at the first
        ' rejection; llComandoValido then reflects the failing command.
        If (llComandoValido AndAlso (Not llComentariosAntesArticulo)) Then
            For Each lcComentario As String In laComentario

                goServicios.mLog("@" + lcComentario)
                llComandoValido = loImpresora.SendCmd("@" + lcComentario)

                If (Not llComandoValido) Then Return
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sends the single-letter "k" command regardless of parameters; the document stays open
    ''' whatever the result.
    ''' </summary>
    Public Sub mAnularUltimoArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")

    End Sub
    ''' <summary>
    ''' Sends "7" to annul the invoice and clears the open flag only when the printer accepts it; on
    ''' rejection plFacturaFiscalAbierta remains True.
    ''' </summary>
    Public Sub mAnularFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        goServicios.mLog("7")
        Me.llComandoValido = Me.loImpresora.SendCmd("7")
        If Me.llComandoValido Then
            Me.llFacturaFiscalAbierta = False
        End If
    End Sub
    ''' <summary>
    ''' Text buffer for the invoice: mAbrirFacturaFiscal clears it, and mRegistrarArticuloFF appends
    ''' item and comment lines to it.
    ''' </summary>
    Dim loSalidaImpresora As New Text.StringBuilder()
    ''' <summary>
    ''' Comment text is split into lines at CR+LF, CR or LF, and each piece is cut to 40
    ''' characters. Here llComentarioAntes defaults to True. An empty or all-blank comment sends
    ''' only the subtotal command.
    ''' </summary>
    Public Sub mImprimirSubTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim laComentario As String()

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = CBool(loParametros("llComentarioAntes"))
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(CStr(loParametros("lcComentario")))
        End If

        ' Before-subtotal lines are sent one by one without checking each result, so a rejected
        ' comment stops neither the remaining lines nor the subtotal. Split with
        ' StringSplitOptions.None keeps empty pieces, so "a" + CR LF + CR LF + "b" sends "@a", "@"
        ' and "@b".
        If (llComentarioAntes AndAlso lcComentario.Length > 0) Then
            laComentario = lcComentario.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

            For Each lcLineaComentario As String In laComentario
                goServicios.mLog("@" + Left(lcLineaComentario, 40))
                Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcLineaComentario, 40))
            Next
        End If

        ' The subtotal command "3" is always sent, and its result overwrites whatever the comment
        ' sends left in llComandoValido.
        goServicios.mLog("3")
        Me.llComandoValido = Me.loImpresora.SendCmd("3")


        ' After-subtotal comments follow only a successful "3" and stop at the first rejected
        ' line.
        If (Me.llComandoValido AndAlso (Not llComentarioAntes) AndAlso lcComentario.Length > 0) Then
            laComentario = lcComentario.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

            For Each lcLineaComentario As String In laComentario
                goServicios.mLog("@" + Left(lcLineaComentario, 40))
                Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcLineaComentario, 40))

                If (Not Me.llComandoValido) Then Return
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sends a partial payment as "2" + a two-digit form + the amount digits. The amount is rounded
    ''' to cents first, and the invoice stays open because only the total payment clears the flag.
    ''' </summary>
    Public Sub mAplicarPagoParcialFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF
        Dim lnMontoPago As Decimal = CDec(loParametros("lnMontoPago"))
        lnMontoPago = Math.Round(lnMontoPago, 2)

        Dim lnFormaPago As Integer = 1

        ' The form is converted implicitly from the dictionary value. Out-of-range values such as
        ' 0, 25 or -1 become 1, while a value that cannot convert to Integer throws before
        ' anything is sent.
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros("lnFormaPago")

            If (lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA) Then
                lnFormaPago = 1
            End If
        End If

        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        ' Form 3 and 150.75 with the initial format give "03" and "000000015075", so the command
        ' is "203000000015075". The amount width follows lcFormato_FormaPago, which
        ' mCofigurarFormatoPrecio changes.
        Dim lcPU As String = lnMontoPago.ToString(lcFormato_FormaPago, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        goServicios.mLog("2" + lcFormaPago + lcPU)
        Me.llComandoValido = Me.loImpresora.SendCmd("2" + lcFormaPago + lcPU)
    End Sub

    ''' <summary>
    ''' Payment amount format, two integer digits wider than lc_Formato_PU by default;
    ''' mCofigurarFormatoPrecio replaces it together with the price format. Forms of payment are
    ''' accepted from 1 to 24, and anything else falls back to 1.
    ''' </summary>
    Dim lcFormato_FormaPago As String = "0000000000.00"
    Const KN_FORMA_PAGO_MINIMA As Integer = 1
    Const KN_FORMA_PAGO_MAXIMA As Integer = 24

    ''' <summary>
    ''' Sends "1" + a two-digit form to pay the remaining balance, and clears the invoice flag only
    ''' on success. Form 7 gives "107"; a missing key uses form 1 and gives "101".
    ''' </summary>
    Public Sub mAplicarPagoTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String

        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcValor As String = CStr(loParametros("lnFormaPago"))

            ' Only all-digit text is converted. A digit string too large for Integer, such as
            ' "99999999999", still matches, and the conversion then throws an overflow error.
            If reEntero.IsMatch(lcValor) Then
                lnFormaPago = CType(lcValor, Integer)
            End If

            If (lnFormaPago < KN_FORMA_PAGO_MINIMA) OrElse (lnFormaPago > KN_FORMA_PAGO_MAXIMA) Then
                lnFormaPago = 1
            End If
        End If

        lcFormaPago = Format(lnFormaPago, "00")
        goServicios.mLog("1" + lcFormaPago)
        Me.llComandoValido = Me.loImpresora.SendCmd("1" + lcFormaPago)


        If Me.llComandoValido Then
            Me.llFacturaFiscalAbierta = False
        End If
    End Sub
    ''' <summary>
    ''' Sends "199" and records the result but does not touch plFacturaFiscalAbierta; that flag is
    ''' cleared by mAplicarPagoTotalFF or mAnularFacturaFiscal.
    ''' </summary>
    Public Sub mCerrarFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")

    End Sub
    ''' <summary>
    ''' Applies a discount to the invoice. It validates, rounds to cents and optionally prints a
    ''' subtotal, then sends an optional "@" comment, the "p-" percentage or "q-" amount command,
    ''' and the comment if it belongs after. Each step returns once llComandoValido is False.
    ''' llEsPorcentaje and lnValorDescuento are required keys.
    ''' </summary>
    Public Sub mAplicarDescuentoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llPorcentaje As Boolean = CBool(loParametros("llEsPorcentaje"))
        Dim lnValorDescuento As Decimal = CDec(loParametros("lnValorDescuento"))
        Dim lcValor As String = ""

        If (loParametros.ContainsKey("llAplicarGlobal")) Then
            llAplicarGlobal = CBool(loParametros("llAplicarGlobal"))
        End If

        If (loParametros.ContainsKey("llComentarioAntes")) Then
            llComentarioAntes = CBool(loParametros("llComentarioAntes"))
        End If

        If (loParametros.ContainsKey("lcComentario")) Then
            lcComentario = Trim(CStr(loParametros("lcComentario")))
        End If


        ' Percentages must lie between 0 and 99.99 and amounts between 0 and ln_PU_Maximo, both
        ' checked before rounding, so 99.994 percent is refused even though it would round to
        ' 99.99.
        If (llPorcentaje) Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " + ln_PU_Maximo.ToString("0,000.00") + "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        ' With llAplicarGlobal, the subtotal is printed through mImprimirSubTotalFF with an empty
        ' dictionary, so it sends only "3" with no comment lines.
        If (llAplicarGlobal) Then
            Dim loParam As New Dictionary(Of String, Object)

            Me.mImprimirSubTotalFF(loParam)
        End If

        ' This check reads whatever llComandoValido holds. That is the subtotal's result when
        ' llAplicarGlobal is True; otherwise it is the result of the previous command from any
        ' earlier call, so an earlier rejection also stops the discount here.
        If (Not Me.llComandoValido) Then Return

        If (llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If

        If (Not Me.llComandoValido) Then Return

        If (llPorcentaje) Then
            ' Percentages use two integer digits and two decimals without the point: 12.5 becomes
            ' "12.50", then "1250", and is sent as "p-1250".
            lcValor = lnValorDescuento.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("p-" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("p-" + lcValor)
        Else
            ' Amounts use a fixed seven-plus-two format here rather than lc_Formato_PU as the
            ' debit and credit note versions do: 150.75 becomes "0000150.75", then "000015075",
            ' and is sent as "q-000015075".
            lcValor = lnValorDescuento.ToString("0000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("q-" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("q-" + lcValor)
        End If

        If (Not Me.llComandoValido) Then Return

        If (Not llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If


    End Sub
    ''' <summary>
    ''' Surcharge counterpart of mAplicarDescuentoFF, with the same steps and checks. It reads
    ''' lnValorRecargo and sends "p+" or "q+" with the same digit widths, so 5 percent goes out as
    ''' "p+0500".
    ''' </summary>
    Public Sub mAplicarRecargoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llPorcentaje As Boolean = CBool(loParametros("llEsPorcentaje"))
        Dim lnValorRecargo As Decimal = CDec(loParametros("lnValorRecargo"))
        Dim lcValor As String = ""

        If (loParametros.ContainsKey("llAplicarGlobal")) Then
            llAplicarGlobal = CBool(loParametros("llAplicarGlobal"))
        End If

        If (loParametros.ContainsKey("llComentarioAntes")) Then
            llComentarioAntes = CBool(loParametros("llComentarioAntes"))
        End If

        If (loParametros.ContainsKey("lcComentario")) Then
            lcComentario = Trim(CStr(loParametros("lcComentario")))
        End If


        If (llPorcentaje) Then
            If (lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D) Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorRecargo.ToString())
            End If
        Else
            If (lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo) Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " + ln_PU_Maximo.ToString("0,000.00") + "; Monto indicado: " + lnValorRecargo.ToString("0,000.00"))
            End If
        End If

        lnValorRecargo = Math.Round(lnValorRecargo, 2)

        If (llAplicarGlobal) Then
            Dim loParam As New Dictionary(Of String, Object)

            Me.mImprimirSubTotalFF(loParam)
        End If

        If (Not Me.llComandoValido) Then Return

        If (llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If

        If (Not Me.llComandoValido) Then Return

        If (llPorcentaje) Then
            lcValor = lnValorRecargo.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("p+" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("p+" + lcValor)
        Else
            lcValor = lnValorRecargo.ToString("0000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("q+" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("q+" + lcValor)
        End If

        If (Not Me.llComandoValido) Then Return

        If (Not llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If
    End Sub
    ''' <summary>
    ''' Sends "y" followed by the trimmed lcCodigo, so " 750123 " gives "y750123". Keys lcTipo and
    ''' lcCodigo must both exist, or the lookup throws.
    ''' </summary>
    Public Sub mImprimirBarrasPieFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        Dim lcTipo As String = CStr(loParametros("lcTipo")).Trim().ToUpper()
        Dim lcCodigo As String = CStr(loParametros("lcCodigo")).Trim()

        goServicios.mLog("y" + lcCodigo)

        Me.llComandoValido = Me.loImpresora.SendCmd("y" + lcCodigo)
    End Sub

#End Region

#Region "NOTA DEBITO"
    ''' <summary>
    ''' Same stamping as mImprimirFacturaFiscal, except that the fiscal number comes from
    ''' pcUltimaNDB; the values are clock-derived, and the function always returns True.
    ''' </summary>
    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal,
                                       ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal

        Dim loEstatus As strEstatusImpresora = strEstatusImpresora.mObtenerEstatus()
        loDebito.loDocumentoInterno.mGuardarImpresoraFiscal(loEstatus.pcSerialImpresora)
        loDebito.loDocumentoInterno.mGuardarNumeroFiscal(loEstatus.pcUltimaNDB)
        loDebito.loDocumentoInterno.mGuardarCierreZFiscal((CType(loEstatus.pcUltimoCierreZ, Integer) + 1).ToString("0000"))
        loDebito.loDocumentoInterno.mGuardarFechaFiscal(loEstatus.pdFecha.ToString("yyyyMMdd HH:mm:ss.000"))
        Return True
    End Function
    ''' <summary>
    ''' Opens a debit note on the device. It sets the open flag, then sends the header fields
    ''' lcNombreCliente, lcRifCliente, lcFacturaOrigen, lcImpresoraOrigen and lcFechaOrigen as
    ''' "iS*", "iR*", "iF*", "iI*" and "iD*" commands, then the observation lines. Any rejection
    ''' clears the flag and stops, so later header fields are never sent.
    ''' </summary>
    Public Sub mAbrirNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeDebito
        Dim laLinesObserv As ArrayList = New ArrayList()
        Dim lcLinea As String = ""
        Dim lcContador As String = ""
        Dim lnPonerObserv As Integer = -1

        llNotaDeDebitoAbierta = True

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeDebito")
        goServicios.mLog("*******************")
        ' A Nothing value concatenates as empty text, giving the bare command "iS*"; the same
        ' holds for the other header fields.
        goServicios.mLog(CStr("iS*" & loParametros("lcNombreCliente")))
        llComandoValido = loImpresora.SendCmd(CStr("iS*" & loParametros("lcNombreCliente")))
        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Return
        End If
        goServicios.mLog(CStr("iR*" & loParametros("lcRifCliente")))
        llComandoValido = loImpresora.SendCmd(CStr("iR*" & loParametros("lcRifCliente")))

        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iF*" & loParametros("lcFacturaOrigen")))
        llComandoValido = loImpresora.SendCmd(CStr("iF*" & loParametros("lcFacturaOrigen")))

        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iI*" & loParametros("lcImpresoraOrigen")))
        llComandoValido = loImpresora.SendCmd(CStr("iI*" & loParametros("lcImpresoraOrigen")))

        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iD*" & loParametros("lcFechaOrigen")))
        llComandoValido = loImpresora.SendCmd(CStr("iD*" & loParametros("lcFechaOrigen")))

        If (Not llComandoValido) Then
            llNotaDeDebitoAbierta = False
            Return
        End If


        For i = 1 To 12
            Dim lcObservacion As String

            lcObservacion = "lcLinea" + Format(i, "00")

            If loParametros.ContainsKey(lcObservacion) Then
                laLinesObserv.Add(loParametros.Item(lcObservacion))
                lnPonerObserv = i
            Else
                laLinesObserv.Add("")
            End If

        Next

        ' Unlike the invoice version, observation lines are sent to the device, each as "i" + a
        ' zero-based counter + the text. lcLinea01 goes out as "i00..." and lcLinea03 as "i02...",
        ' while a gap sends a bare "i01". The first rejection clears the flag and ends the loop.
        For i = 0 To lnPonerObserv
            If (i = lnPonerObserv) Then Exit For

            lcContador = Format(i, "00")
            lcLinea = mValidarCaracteresAdmitidos(CType(laLinesObserv(i), String))
            lcLinea = mQuitarAcentos(lcLinea)
            goServicios.mLog("i" + lcContador + lcLinea)
            llComandoValido = loImpresora.SendCmd("i" + lcContador + lcLinea)

            If (Not llComandoValido) Then
                llNotaDeDebitoAbierta = False
                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' Debit-note item with the same validation and rounding as the invoice item. The command is
    ''' sent to the device with a backtick prefix, and comments go out as "B" commands rather than
    ''' "@".
    ''' </summary>
    Public Sub mRegistrarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloND
        Dim lnPrecio As Decimal = CDec(loParametros("lnPrecio"))
        Dim lnCantidad As Decimal = CDec(loParametros("lnCantidad"))
        Dim lcCodigoImpuesto As String = Trim(CStr(loParametros("lcCodigoImpuesto"))).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))

        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; precio indicado: " + lnPrecio.ToString("0,000.00"))
        ElseIf (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " + lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " + ln_CantidadMaxima.ToString("0,000.00") + "; cantidad indicada: " + lnCantidad.ToString("0,000.00"))
        ElseIf (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " + lnCantidad.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; monto indicado: " + (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcPU As String
        Dim lcCantidad As String
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If


        For i = 1 To 5
            Dim lcComentario As String = "lcComentario" + i.ToString()

            If loParametros.ContainsKey(lcComentario) Then
                laComentario.Add(Left(CStr(loParametros(lcComentario)), 40))
            End If
        Next

        lcPU = lnPrecio.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcCantidad = lnCantidad.ToString(lc_FormatoCantidad, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcDescripcion = Left(lcDescripcion + Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcComandoIdentificacionArticulo, lcComandoVenta As String

        ' The prefix is a backtick plus the tax digit: "e" gives "`0" and "2" gives "`2". With
        ' price 12.5 and quantity 2, the command starts "`20000001250" followed by "00002000".
        Select Case lcCodigoImpuesto
            Case "e"
                lcComandoIdentificacionArticulo = "`0"

            Case "1"
                lcComandoIdentificacionArticulo = "`1"

            Case "2"
                lcComandoIdentificacionArticulo = "`2"

            Case "3"
                lcComandoIdentificacionArticulo = "`3"

            ' For "x", the percentage is looked up in column 2 of the tax table, which holds the
            ' digits '0' to '3', so a registered rate yields the same prefix as the matching
            ' explicit code.
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")
                Dim lcCodigoImpuestoRegistrado As Char = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)

                If (lcCodigoImpuestoRegistrado = "x"c) Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcComandoIdentificacionArticulo = "`" + lcCodigoImpuestoRegistrado

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        lcComandoVenta = lcComandoIdentificacionArticulo + lcPU + lcCantidad + lcDescripcion

        ' Comments before the item stop at the first rejection, which also keeps the item from
        ' being sent.
        If (llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentario

                goServicios.mLog("B" + lcComentario)
                llComandoValido = loImpresora.SendCmd("B" + lcComentario)

                If (Not llComandoValido) Then Return
            Next
        End If

        goServicios.mLog(lcComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcComandoVenta)


        If (llComandoValido AndAlso (Not llComentariosAntesArticulo)) Then
            For Each lcComentario As String In laComentario

                goServicios.mLog("B" + lcComentario)
                llComandoValido = loImpresora.SendCmd("B" + lcComentario)

                If (Not llComandoValido) Then Return
            Next
        End If

    End Sub
    ''' <summary>
    ''' Sends only "3"; unlike the invoice subtotal, it takes no comment parameters.
    ''' </summary>
    Public Sub mImprimirSubTotalND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalND
        goServicios.mLog("3")
        Me.llComandoValido = Me.loImpresora.SendCmd("3")
    End Sub
    ''' <summary>
    ''' Same form handling as mAplicarPagoTotalFF, but success clears the debit-note flag.
    ''' </summary>
    Public Sub mAplicarPagoTotalND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalND
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String

        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcValor As String = CStr(loParametros("lnFormaPago"))

            If reEntero.IsMatch(lcValor) Then
                lnFormaPago = CType(lcValor, Integer)
            End If

            If (lnFormaPago < KN_FORMA_PAGO_MINIMA) OrElse (lnFormaPago > KN_FORMA_PAGO_MAXIMA) Then
                lnFormaPago = 1
            End If
        End If

        lcFormaPago = Format(lnFormaPago, "00")
        goServicios.mLog("1" + lcFormaPago)
        Me.llComandoValido = Me.loImpresora.SendCmd("1" + lcFormaPago)


        If Me.llComandoValido Then
            Me.llNotaDeDebitoAbierta = False
        End If
    End Sub
    ''' <summary>
    ''' Records the "199" result without changing plNotaDeDebitoAbierta.
    ''' </summary>
    Public Sub mCerrarNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeDebito
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")

    End Sub
    ''' <summary>
    ''' Debit-note discount with the same step order and ranges as the invoice version; the optional
    ''' subtotal is printed through mImprimirSubTotalND.
    ''' </summary>
    Public Sub mAplicarDescuentoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoND
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llPorcentaje As Boolean = CBool(loParametros("llEsPorcentaje"))
        Dim lnValorDescuento As Decimal = CDec(loParametros("lnValorDescuento"))
        Dim lcValor As String = ""

        If (loParametros.ContainsKey("llAplicarGlobal")) Then
            llAplicarGlobal = CBool(loParametros("llAplicarGlobal"))
        End If

        If (loParametros.ContainsKey("llComentarioAntes")) Then
            llComentarioAntes = CBool(loParametros("llComentarioAntes"))
        End If

        If (loParametros.ContainsKey("lcComentario")) Then
            lcComentario = Trim(CStr(loParametros("lcComentario")))
        End If


        If (llPorcentaje) Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " + ln_PU_Maximo.ToString("0,000.00") + "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If (llAplicarGlobal) Then
            Dim loParam As New Dictionary(Of String, Object)

            Me.mImprimirSubTotalND(loParam)
        End If

        If (Not Me.llComandoValido) Then Return

        If (llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If

        If (Not Me.llComandoValido) Then Return

        If (llPorcentaje) Then
            lcValor = lnValorDescuento.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("p-" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("p-" + lcValor)
        Else
            ' The amount follows lc_Formato_PU, so it tracks mCofigurarFormatoPrecio. By default
            ' 150.75 becomes "0000015075" (ten digits); with "9+1" it becomes "0000001508",
            ' because the one-decimal format rounds .75 to .8.
            lcValor = lnValorDescuento.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("q-" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("q-" + lcValor)
        End If

        If (Not Me.llComandoValido) Then Return

        If (Not llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If
    End Sub
    Public Sub mEliminarArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloND
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub
    ''' <summary>
    ''' Sends the same "k" command as the invoice version and leaves the debit note open.
    ''' </summary>
    Public Sub mAnularUltimoArticuloND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloND
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub
    Public Sub mAnularNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeDebito
        goServicios.mLog("7")
        Me.llComandoValido = Me.loImpresora.SendCmd("7")
        If Me.llComandoValido Then
            Me.llNotaDeDebitoAbierta = False
        End If
    End Sub
    ' El pago parcial y el recargo usan los mismos comandos que en la nota de crédito.
    Public Sub mAplicarPagoParcialND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialND
        Me.mAplicarPagoParcialNC(loParametros)
    End Sub
    ''' <summary>
    ''' Delegates to mAplicarRecargoNC, which reads the value from the key lnValorDescuento, so
    ''' callers of the debit-note surcharge must pass that key. The subtotal it may print is the
    ''' credit-note one, which sends the same "3".
    ''' </summary>
    Public Sub mAplicarRecargoND(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoND
        Me.mAplicarRecargoNC(loParametros)
    End Sub
    ''' <summary>
    ''' Reads the device's S1 data and formats its last debit note number to eight digits, so 123
    ''' becomes "00000123". Any exception, including one from the device call, yields an empty
    ''' string.
    ''' </summary>
    Public Function mObtenerUltimaNotaDebito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaDebito
        Try
            Dim loDatosS1 As S1PrinterData

            loDatosS1 = Me.loImpresora.GetS1PrinterData()
            Return loDatosS1.LastDebitNoteNumber.ToString("00000000")

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
#End Region

#Region "NOTA CREDITO"
    ''' <summary>
    ''' Same stamping as the invoice version, with the fiscal number taken from pcUltimaNCR.
    ''' </summary>
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal,
                                              ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirDevolucionFiscal

        Dim loEstatus As strEstatusImpresora = strEstatusImpresora.mObtenerEstatus()
        loDevolucion.loDocumentoInterno.mGuardarImpresoraFiscal(loEstatus.pcSerialImpresora)
        loDevolucion.loDocumentoInterno.mGuardarNumeroFiscal(loEstatus.pcUltimaNCR)
        loDevolucion.loDocumentoInterno.mGuardarCierreZFiscal((CType(loEstatus.pcUltimoCierreZ, Integer) + 1).ToString("0000"))
        loDevolucion.loDocumentoInterno.mGuardarFechaFiscal(loEstatus.pdFecha.ToString("yyyyMMdd HH:mm:ss.000"))
        Return True
    End Function
    ''' <summary>
    ''' Same header and observation sequence as mAbrirNotaDeDebito, but rejections clear
    ''' plNotaDeCreditoAbierta.
    ''' </summary>
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito
        Dim laLinesObserv As ArrayList = New ArrayList()
        Dim lcLinea As String = ""
        Dim lcContador As String = ""
        Dim lnPonerObserv As Integer = -1

        llNotaDeCreditoAbierta = True

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeCredito")
        goServicios.mLog("*******************")
        goServicios.mLog(CStr("iS*" & loParametros("lcNombreCliente")))
        llComandoValido = loImpresora.SendCmd(CStr("iS*" & loParametros("lcNombreCliente")))

        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iR*" & loParametros("lcRifCliente")))
        llComandoValido = loImpresora.SendCmd(CStr("iR*" & loParametros("lcRifCliente")))

        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iF*" & loParametros("lcFacturaOrigen")))
        llComandoValido = loImpresora.SendCmd(CStr("iF*" & loParametros("lcFacturaOrigen")))

        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iI*" & loParametros("lcImpresoraOrigen")))
        llComandoValido = loImpresora.SendCmd(CStr("iI*" & loParametros("lcImpresoraOrigen")))

        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog(CStr("iD*" & loParametros("lcFechaOrigen")))
        llComandoValido = loImpresora.SendCmd(CStr("iD*" & loParametros("lcFechaOrigen")))

        If (Not llComandoValido) Then
            llNotaDeCreditoAbierta = False
            Return
        End If


        For i = 1 To 12
            Dim lcObservacion As String

            lcObservacion = "lcLinea" + Format(i, "00")

            If loParametros.ContainsKey(lcObservacion) Then
                laLinesObserv.Add(loParametros.Item(lcObservacion))
                lnPonerObserv = i
            Else
                laLinesObserv.Add("")
            End If

        Next

        For i = 0 To lnPonerObserv
            If (i = lnPonerObserv) Then Exit For

            lcContador = Format(i, "00")
            lcLinea = mValidarCaracteresAdmitidos(CType(laLinesObserv(i), String))
            lcLinea = mQuitarAcentos(lcLinea)
            goServicios.mLog("i" + lcContador + lcLinea)
            llComandoValido = loImpresora.SendCmd("i" + lcContador + lcLinea)

            If (Not llComandoValido) Then
                llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Credit-note item built like the debit-note item, but with a "d" prefix and "@" comment
    ''' commands. With tax "1", price 12.5 and quantity 2, the command starts "d10000001250"
    ''' followed by "00002000".
    ''' </summary>
    Public Sub mRegistrarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC
        Dim lnPrecio As Decimal = CDec(loParametros("lnPrecio"))
        Dim lnCantidad As Decimal = CDec(loParametros("lnCantidad"))
        Dim lcCodigoImpuesto As String = Trim(CStr(loParametros("lcCodigoImpuesto"))).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))

        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; precio indicado: " + lnPrecio.ToString("0,000.00"))
        ElseIf (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " + lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " + ln_CantidadMaxima.ToString("0,000.00") + "; cantidad indicada: " + lnCantidad.ToString("0,000.00"))
        ElseIf (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " + lnCantidad.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " + ln_PU_Maximo.ToString("0,000.00") + "; monto indicado: " + (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcPU As String
        Dim lcCantidad As String
        Dim laComentario As New ArrayList()
        Dim llComentariosAntesArticulo As Boolean = False

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = loParametros.Item("llComentariosAntesArticulo")
        End If


        For i = 1 To 5
            Dim lcComentario As String = "lcComentario" + i.ToString()

            If loParametros.ContainsKey(lcComentario) Then
                laComentario.Add(Left(CStr(loParametros(lcComentario)), 40))
            End If
        Next

        lcPU = lnPrecio.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcCantidad = lnCantidad.ToString(lc_FormatoCantidad, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcDescripcion = Left(lcDescripcion + Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Dim lcComandoIdentificacionArticulo, lcComandoVenta As String

        Select Case lcCodigoImpuesto
            Case "e"
                lcComandoIdentificacionArticulo = "d0"
            Case "1"
                lcComandoIdentificacionArticulo = "d1"
            Case "2"
                lcComandoIdentificacionArticulo = "d2"
            Case "3"
                lcComandoIdentificacionArticulo = "d3"
            Case "x"
                Dim lnPorcentajeImpuesto As Decimal = loParametros("lnPorcentajeImpuesto")
                Dim lcCodigoImpuestoRegistrado As Char = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)

                If (lcCodigoImpuestoRegistrado = "x"c) Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcComandoIdentificacionArticulo = "d" + lcCodigoImpuestoRegistrado

            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        lcComandoVenta = lcComandoIdentificacionArticulo + lcPU + lcCantidad + lcDescripcion

        If (llComentariosAntesArticulo) Then
            For Each lcComentario As String In laComentario

                goServicios.mLog("@" + lcComentario)
                llComandoValido = loImpresora.SendCmd("@" + lcComentario)

                If (Not llComandoValido) Then Return
            Next
        End If

        goServicios.mLog(lcComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcComandoVenta)


        If (llComandoValido AndAlso (Not llComentariosAntesArticulo)) Then
            For Each lcComentario As String In laComentario

                goServicios.mLog("@" + lcComentario)
                llComandoValido = loImpresora.SendCmd("@" + lcComentario)

                If (Not llComandoValido) Then Return
            Next
        End If
    End Sub
    Public Sub mEliminarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub
    Public Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")

    End Sub
    ''' <summary>
    ''' Annuls with "7" and clears the credit-note flag only on success.
    ''' </summary>
    Public Sub mAnularNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        goServicios.mLog("7")
        Me.llComandoValido = Me.loImpresora.SendCmd("7")


        If Me.llComandoValido Then
            Me.llNotaDeCreditoAbierta = False
        End If
    End Sub
    Public Sub mImprimirSubTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalNC
        goServicios.mLog("3")
        Me.llComandoValido = Me.loImpresora.SendCmd("3")
    End Sub
    ''' <summary>
    ''' Partial payment for credit notes, also reached from mAplicarPagoParcialND. The amount uses
    ''' lc_Formato_PU rather than lcFormato_FormaPago as the invoice version does: form 1 with
    ''' 150.75 gives "2" + "01" + "0000015075" = "2010000015075".
    ''' </summary>
    Public Sub mAplicarPagoParcialNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC
        Dim lnMontoPago As Decimal = CDec(loParametros("lnMontoPago"))
        lnMontoPago = Math.Round(lnMontoPago, 2)

        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros("lnFormaPago")

            If (lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA) Then
                lnFormaPago = 1
            End If
        End If

        Dim lcFormaPago As String = Format(lnFormaPago, "00")
        Dim lcPU As String = lnMontoPago.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        goServicios.mLog("2" + lcFormaPago + lcPU)
        Me.llComandoValido = Me.loImpresora.SendCmd("2" + lcFormaPago + lcPU)
    End Sub
    ''' <summary>
    ''' Same form parsing as the invoice version; a successful "1nn" command clears
    ''' plNotaDeCreditoAbierta.
    ''' </summary>
    Public Sub mAplicarPagoTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String

        If (loParametros.ContainsKey("lnFormaPago")) Then
            Dim lcValor As String = CStr(loParametros("lnFormaPago"))

            If reEntero.IsMatch(lcValor) Then
                lnFormaPago = CType(lcValor, Integer)
            End If

            If (lnFormaPago < KN_FORMA_PAGO_MINIMA) OrElse (lnFormaPago > KN_FORMA_PAGO_MAXIMA) Then
                lnFormaPago = 1
            End If
        End If

        lcFormaPago = Format(lnFormaPago, "00")
        goServicios.mLog("1" + lcFormaPago)
        Me.llComandoValido = Me.loImpresora.SendCmd("1" + lcFormaPago)


        If Me.llComandoValido Then
            Me.llNotaDeCreditoAbierta = False
        End If
    End Sub
    Public Sub mCerrarNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")

    End Sub
    ''' <summary>
    ''' Credit-note discount, identical in order and checks to mAplicarDescuentoND, except that the
    ''' global case uses mImprimirSubTotalNC; amounts use lc_Formato_PU.
    ''' </summary>
    Public Sub mAplicarDescuentoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llPorcentaje As Boolean = CBool(loParametros("llEsPorcentaje"))
        Dim lnValorDescuento As Decimal = CDec(loParametros("lnValorDescuento"))
        Dim lcValor As String = ""

        If (loParametros.ContainsKey("llAplicarGlobal")) Then
            llAplicarGlobal = CBool(loParametros("llAplicarGlobal"))
        End If

        If (loParametros.ContainsKey("llComentarioAntes")) Then
            llComentarioAntes = CBool(loParametros("llComentarioAntes"))
        End If

        If (loParametros.ContainsKey("lcComentario")) Then
            lcComentario = Trim(CStr(loParametros("lcComentario")))
        End If


        If (llPorcentaje) Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " + ln_PU_Maximo.ToString("0,000.00") + "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If (llAplicarGlobal) Then
            Dim loParam As New Dictionary(Of String, Object)

            Me.mImprimirSubTotalNC(loParam)
        End If

        If (Not Me.llComandoValido) Then Return

        If (llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If

        If (Not Me.llComandoValido) Then Return

        If (llPorcentaje) Then
            lcValor = lnValorDescuento.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("p-" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("p-" + lcValor)
        Else
            lcValor = lnValorDescuento.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("q-" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("q-" + lcValor)
        End If

        If (Not Me.llComandoValido) Then Return

        If (Not llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If
    End Sub
    ''' <summary>
    ''' Surcharge for credit notes, and for debit notes through mAplicarRecargoND. The value is read
    ''' from lnValorDescuento, not lnValorRecargo. It is sent as "p+" with two-plus-two digits or as
    ''' "q+" with lc_Formato_PU digits, so 10 percent goes out as "p+1000".
    ''' </summary>
    Public Sub mAplicarRecargoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llPorcentaje As Boolean = CBool(loParametros("llEsPorcentaje"))
        Dim lnValorDescuento As Decimal = CDec(loParametros("lnValorDescuento"))
        Dim lcValor As String = ""

        If (loParametros.ContainsKey("llAplicarGlobal")) Then
            llAplicarGlobal = CBool(loParametros("llAplicarGlobal"))
        End If

        If (loParametros.ContainsKey("llComentarioAntes")) Then
            llComentarioAntes = CBool(loParametros("llComentarioAntes"))
        End If

        If (loParametros.ContainsKey("lcComentario")) Then
            lcComentario = Trim(CStr(loParametros("lcComentario")))
        End If


        If (llPorcentaje) Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString())
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " + ln_PU_Maximo.ToString("0,000.00") + "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If (llAplicarGlobal) Then
            Dim loParam As New Dictionary(Of String, Object)

            Me.mImprimirSubTotalNC(loParam)
        End If

        If (Not Me.llComandoValido) Then Return

        If (llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If

        If (Not Me.llComandoValido) Then Return

        If (llPorcentaje) Then
            lcValor = lnValorDescuento.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("p+" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("p+" + lcValor)
        Else
            lcValor = lnValorDescuento.ToString(lc_Formato_PU, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            goServicios.mLog("q+" + lcValor)
            Me.llComandoValido = Me.loImpresora.SendCmd("q+" + lcValor)
        End If

        If (Not Me.llComandoValido) Then Return

        If (Not llComentarioAntes AndAlso lcComentario.Length > 0) Then
            goServicios.mLog("@" + Left(lcComentario, 40))
            Me.llComandoValido = Me.loImpresora.SendCmd("@" + Left(lcComentario, 40))
        End If
    End Sub
#End Region

#Region "DOCUMENTOS NO FISCALES"
    ''' <summary>
    ''' Logs a banner and passes the text and parameters on to mImprimirTextoNoFiscal; no open flag
    ''' is set here.
    ''' </summary>
    Public Sub mAbrirDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirDocumentoNoFiscal")
        goServicios.mLog("*******************")
        Me.mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
    End Sub
    Public Sub mImprimirTextoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal
    End Sub
    Public Sub mCerrarDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal
    End Sub
#End Region

#Region "REPORTES FISCALES"

    Public Sub mImprimirCierreX(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
    End Sub
    Public Sub mImprimirCierreZ(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ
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
#End Region

#Region "REIMPRESIONES"
    Public Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
    End Sub
    Public Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero
    End Sub
    Public Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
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

    ''' <summary>
    ''' Reads the daily closure counter from the S1 data and passes it as text to
    ''' mLeerCierreDiaPorNumero, so 45 becomes "45".
    ''' </summary>
    Public Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia
        Dim loData As New goDatosCierre

        Dim lnUltimoCierre As Integer
        Dim loDatosS1 As S1PrinterData

        loDatosS1 = loImpresora.GetS1PrinterData()
        lnUltimoCierre = loDatosS1.DailyClosureCounter

        Return Me.mLeerCierreDiaPorNumero(lnUltimoCierre.ToString())
    End Function

    ''' <summary>
    ''' es-VE culture used to parse the report amounts, which use a dot for thousands and a comma
    ''' for decimals.
    ''' </summary>
    Dim loCulturaActual As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("es-VE")

    ''' <summary>
    ''' Asks the device to write the Z report for one closure number to a temporary file, reads and
    ''' deletes that file, then scans its lines for the date and for payment, tax, document and
    ''' adjustment totals to fill a goDatosCierre. pcImpresora comes from the S1 machine number.
    ''' </summary>
    Public Function mLeerCierreDiaPorNumero(ByVal lcNumeroCierreZ As String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero

        Dim loData As New goDatosCierre

        ' The temporary name is the temporary folder, "/~", the first ten upper-case hex
        ' characters of a new GUID and "-Z1.txt", so concurrent calls do not share a file.
        Dim lcTempFileName As String = goConfiguracion.mObtenerCarpetaTemporal() & "/~" & System.Guid.NewGuid().ToString("N").ToUpper.Substring(0, 10)
        Dim lcArchivoTemp As String = lcTempFileName + "-Z1.txt"
        Dim loDatosS1 As S1PrinterData

        loDatosS1 = loImpresora.GetS1PrinterData()
        loData.pcImpresora = loDatosS1.RegisteredMachineNumber

        ' pcDocumento takes four characters: "45" becomes "0045", while "123456" keeps its leading
        ' "1234".
        If lcNumeroCierreZ.Length > 4 Then
            loData.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loData.pcDocumento = Right("0000" + lcNumeroCierreZ, 4)
        End If

        ' The command number uses seven characters under the same rule, so "45" becomes "0000045".
        If (lcNumeroCierreZ.Length > 7) Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            lcNumeroCierreZ = Right("0000000" + lcNumeroCierreZ, 7)
        End If

        ' The padded number appears twice after "U4Z": "45" gives "U4Z00000450000045".
        Dim lcCommand As String = "U4Z" & lcNumeroCierreZ + lcNumeroCierreZ
        loImpresora.UploadReportCmd(lcCommand, lcArchivoTemp)
        Dim lcFileContent As String
        ' The file is deleted right after reading. If UploadReportCmd produced no file,
        ' ReadAllText throws and nothing is returned.
        lcFileContent = My.Computer.FileSystem.ReadAllText(lcArchivoTemp)
        File.Delete(lcArchivoTemp)

        ' Line feeds are dropped and the text is split on carriage returns, so CR LF and bare CR
        ' endings both give one entry per line.
        lcFileContent = lcFileContent.Replace(vbLf, "")

        ' An empty report, or one under three characters, returns early with the number in
        ' brackets, such as "[0045]", the current local time and no totals.
        If String.IsNullOrWhiteSpace(lcFileContent) OrElse lcFileContent.Length < 3 Then
            loData.pcDocumento = "[" + loData.pcDocumento + "]"
            loData.pdFecha = Date.Now
            Return loData
        End If

        Dim laLineas As String() = lcFileContent.Split(vbCr)
        Dim llPrimeraLinea As Boolean = True
        Dim lcTemp As String

        For Each lcLinea As String In laLineas
            ' Only the first line starting with FECHA sets the date; later FECHA lines match no
            ' branch and are skipped. Characters 8 to 17 are read as dd?mm?yyyy and the last five
            ' as HH?MM, so "FECHA: dd-mm-yyyy ... HH:MM" fits, and a non-numeric piece throws from
            ' Integer.Parse.
            If llPrimeraLinea AndAlso lcLinea.StartsWith("FECHA", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, 8, 10)
                Dim lnAno, lnMes, lnDia, lnHora, lnMinutos As Integer

                lnAno = Integer.Parse(Right(lcTemp, 4))
                lnMes = Integer.Parse(Mid(lcTemp, 4, 2))
                lnDia = Integer.Parse(Left(lcTemp, 2))

                lcTemp = Right(lcLinea, 5)
                lnHora = Integer.Parse(Left(lcTemp, 2))
                lnMinutos = Integer.Parse(Right(lcTemp, 2))

                loData.pdFecha = New Date(lnAno, lnMes, lnDia, lnHora, lnMinutos, 0)
                llPrimeraLinea = False
            ElseIf lcLinea.StartsWith("EFECTIVO", StringComparison.InvariantCultureIgnoreCase) Then
                ' The value is everything after the last space; LastIndexOf is zero-based and Mid
                ' one-based, hence the + 2. "EFECTIVO      1.234,56" yields "1.234,56", parsed as
                ' 1234.56. A line with no space passes the whole line, and the parse throws.
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnBrutoEfectivo += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("DEBITO", StringComparison.InvariantCultureIgnoreCase) _
                    OrElse lcLinea.StartsWith("CREDITO", StringComparison.InvariantCultureIgnoreCase) _
                    OrElse lcLinea.StartsWith("TARJETA", StringComparison.InvariantCultureIgnoreCase) Then

                ' DEBITO, CREDITO and TARJETA lines all add to pnBrutoTarjeta. The test is
                ' StartsWith, so ULT.NOTA.CREDITO does not land here.
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnBrutoTarjeta += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("CHEQUE", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnBrutoCheque += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("EXENTO", StringComparison.InvariantCultureIgnoreCase) = True Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' Totals use +=, so repeated EXENTO or TTL IVA VTA lines add up. No listed prefix
                ' begins with another, so the branch order does not change which branch a line
                ' takes.
                loData.pnFactura_Exento += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("TTL IVA VTA", StringComparison.InvariantCultureIgnoreCase) = True Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnFactura_Iva += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("ULT.FACTURA", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pcFactura_Ultima = lcTemp
            ElseIf lcLinea.StartsWith("#FACD", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' Document counts and last-number fields are assigned rather than summed, so the
                ' last matching line wins.
                loData.pnFactura_Cantidad = Integer.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("TTL NC", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnNcr_Bruto += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("TTL IVA NC", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnNcr_Iva += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("ULT.NOTA.CREDITO", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pcNcr_Ultima = lcTemp
            ElseIf lcLinea.StartsWith("#NCD", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnNcr_Cantidad = Integer.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("AJ.EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' AJ.EXENTO and AJ.BI both add to pnDescuento, while AJ.IVA goes to
                ' pnIvaDescuento.
                loData.pnDescuento += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("AJ.BI", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnDescuento += Decimal.Parse(lcTemp, Me.loCulturaActual)
            ElseIf lcLinea.StartsWith("AJ.IVA", StringComparison.InvariantCultureIgnoreCase) Then
                lcTemp = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loData.pnIvaDescuento += Decimal.Parse(lcTemp, Me.loCulturaActual)
            End If
        Next

        Return loData
    End Function
#Region "ESTADO CONEXION"
    ''' <summary>
    ''' Stores the port and returns the result of mConectarImpresoraAuto, which is always True; no
    ''' device handshake happens here.
    ''' </summary>
    Public Function mConectarImpresora(ByVal lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        Me.pcPuertoImpresora = lcPuerto
        Return Me.mConectarImpresoraAuto()
    End Function
    Public Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto
        Return True
    End Function
    Public Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
    End Sub
#End Region

#Region "CONTROL DEL PAPEL"
    Public Sub mAvanzarPapel(ByVal lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel
        '-- No soportado 
    End Sub
    Public Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel
        '-- No soportado 
    End Sub
#End Region

#Region "MANEJO DE GAVETA"
    Public Sub mAbrirGaveta(ByVal lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta
        ' No soportado 
    End Sub
#End Region

#Region "UTILIDADES"
    Public Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora
        '-- Metodo de utilidad - restablece la impresora en caso de falla
        '-- No soportado (DEBE GENERAR UNA DESCONEXION)
    End Sub
#End Region

    ''' <summary>
    ''' Reduces text to characters the printer line accepts. Codes 32 to 127 pass unchanged, the
    ''' listed accented letters map to their plain vowel or C, ª and º become "*", the acute accent
    ''' becomes an apostrophe, and every other character becomes a space. Each input character
    ''' yields one output character before the final space collapse, so the 38-column padding sees
    ''' predictable lengths. A Nothing argument raises an error in the For Each.
    ''' </summary>
    Public Function mValidarCaracteresAdmitidos(ByVal lcCadena As String, Optional ByVal lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos
        Dim loTextoSeguro As New System.Text.StringBuilder
        Dim loVocalesSinAcento As New Dictionary(Of String, String) From
            {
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

        For Each lcCaracter As Char In lcCadena
            Dim lnCode As Integer = AscW(lcCaracter)
            ' Tab, CR and LF are below 32 and so become spaces; code 127 is kept.
            If (lnCode >= 32 AndAlso lnCode <= 127) Then
                ' Chars within this range are standard & should be passed through.
                loTextoSeguro.Append(lcCaracter)
            Else
                ' Chars outside of this range need to be converted to an equivalent, if possible.
                Select Case (lcCaracter)
                    ' Other accents that do not decompose to <char> followed by unicode
                    ' combining char, and are not a suitable security approximation.
                    Case "ç"
                        loTextoSeguro.Append("c")
                    Case "Ç"
                        loTextoSeguro.Append("C")

                    ' The ten acute-accented vowels are looked up in loVocalesSinAcento; the Char
                    ' is converted implicitly to a String key.
                    Case "Á", "É", "Í", "Ó", "Ú", "á", "é", "í", "ó", "ú"
                        loTextoSeguro.Append(loVocalesSinAcento(lcCaracter))

                    Case "ù", "û", "ü"
                        loTextoSeguro.Append("u")
                    Case "Ù", "Û", "Ü"
                        loTextoSeguro.Append("U")
                    Case "ò", "ô", "ö"
                        loTextoSeguro.Append("o")
                    Case "Ò", "Ô", "Ö"
                        loTextoSeguro.Append("O")
                    Case "ì", "î", "ï"
                        loTextoSeguro.Append("i")
                    Case "Ì", "Î", "Ï"
                        loTextoSeguro.Append("I")
                    Case "è", "ê", "ë"
                        loTextoSeguro.Append("e")
                    Case "È", "Ê", "Ë"
                        loTextoSeguro.Append("E")
                    Case "à", "â", "ä", "å"
                        loTextoSeguro.Append("a")
                    Case "À", "Â", "Ä", "Å"
                        loTextoSeguro.Append("A")

                        ' Unicode combining characters that do not decompose to <char> followed
                        ' by an unicode combining char, and are not a suitable security approximation.
                    Case "ª", "º"
                        loTextoSeguro.Append("*")
                    ' Unicode punctuation characters suitable for ASCII transliteration.
                    Case "'", "`", "´"
                        loTextoSeguro.Append("'")
                    ' Unicode punctuation characters not suitable for ASCII transliteration,
                    ' but here we avoid destorying structure.
                    Case Else
                        ' ñ, Ñ and any other unlisted character also land here and become a single
                        ' space, so "Año" becomes "A o".
                        loTextoSeguro.Append(" ")
                End Select
            End If
        Next

        ' A single Replace pass shortens runs of spaces rather than collapsing them: two spaces
        ' become one, three become two, four become two and five become three.
        Return loTextoSeguro.ToString.Replace("  ", " ")
    End Function
    ''' <summary>
    ''' Replaces the ten acute-accented vowels, lower and upper case, with plain vowels and copies
    ''' everything else unchanged, including ñ and other accents.
    ''' </summary>
    Public Function mQuitarAcentos(ByVal lcCadena As String) As String
        Dim lcSinAcentos As New Text.StringBuilder()

        For Each lcCaracter As Char In lcCadena
            Select Case lcCaracter
                Case "á"
                    lcSinAcentos.Append("a")
                Case "é"
                    lcSinAcentos.Append("e")
                Case "í"
                    lcSinAcentos.Append("i")
                Case "ó"
                    lcSinAcentos.Append("o")
                Case "ú"
                    lcSinAcentos.Append("u")
                Case "Á"
                    lcSinAcentos.Append("A")
                Case "É"
                    lcSinAcentos.Append("E")
                Case "Í"
                    lcSinAcentos.Append("I")
                Case "Ó"
                    lcSinAcentos.Append("O")
                Case "Ú"
                    lcSinAcentos.Append("U")
                Case Else
                    lcSinAcentos.Append(lcCaracter)
            End Select
        Next

        Return lcSinAcentos.ToString()
    End Function
    '-- Estructuras de datos
    Public Structure strEstatusImpresora
        ''' <summary>
        ''' Snapshot returned by mObtenerEstatus; the number fields are zero-padded strings, and
        ''' pdFecha is the moment the snapshot was built.
        ''' </summary>
        Public pcUltimaFactura As String
        Public pcUltimaNCR As String
        Public pcUltimaNDB As String
        Public pcUltimoDocumentoNoFiscal As String
        Public pcUltimoCierreZ As String
        Public pcSerialImpresora As String
        Public pdFecha As Date

        ''' <summary>
        ''' Builds every field from DateTime.Now rather than from the device, so the values change
        ''' each second. With Year + Month = 2030, hour 10, day 15 and second 30, lnYearMonth is
        ''' 2,030,000 and lnTimeDay is 415. The invoice number is then 6,090,000 + 2,075 + 30 =
        ''' "6092105". The non-fiscal number uses floating-point division: 203,000 + 30 = "0203030".
        ''' The Z counter is Month x 10 + Day, so month 3 gives "0045".
        ''' </summary>
        Public Shared Function mObtenerEstatus() As strEstatusImpresora
            Dim ldHoy As Date = DateTime.Now
            Dim lnYearMonth As Integer = (ldHoy.Year + ldHoy.Month) * 1000
            Dim lnTimeDay As Integer = ldHoy.Hour * 40 + ldHoy.Day

            Return New strEstatusImpresora With {
                .pcUltimaFactura = (lnYearMonth * 3 + lnTimeDay * 5 + ldHoy.Second).ToString("0000000"),
                .pcUltimaNCR = (lnYearMonth * 2 + lnTimeDay * 4 + ldHoy.Second * 3).ToString("0000000"),
                .pcUltimaNDB = (lnYearMonth + lnTimeDay * 3 + ldHoy.Second * 2).ToString("0000000"),
                .pcUltimoDocumentoNoFiscal = (lnYearMonth / 10 + ldHoy.Second).ToString("0000000"),
                .pcUltimoCierreZ = (ldHoy.Month * 10 + ldHoy.Day).ToString("0000"),
                .pcSerialImpresora = "Z0A1000026",
                .pdFecha = ldHoy
            }
        End Function
    End Structure

    ''' <summary>
    ''' Ignores its parameters and returns a fresh clock-based snapshot, so two calls in different
    ''' seconds can return different numbers.
    ''' </summary>
    Public Function mObtenerReporteEstatus(ByRef loParametros As Dictionary(Of String, Object)) As strEstatusImpresora
        Return strEstatusImpresora.mObtenerEstatus()
    End Function

    ''' <summary>
    ''' Each getter below builds its own snapshot, so reading the invoice and credit-note numbers in
    ''' separate calls can mix two different seconds; the serial is the same constant every time.
    ''' </summary>
    Public Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        Return mObtenerReporteEstatus(New Dictionary(Of String, Object)).pcUltimaFactura
    End Function
    Public Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        Return mObtenerReporteEstatus(New Dictionary(Of String, Object)).pcUltimaNCR
    End Function
    Public Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        Return mObtenerReporteEstatus(New Dictionary(Of String, Object)).pcUltimoDocumentoNoFiscal
    End Function
    Public Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        Return mObtenerReporteEstatus(New Dictionary(Of String, Object)).pcUltimoCierreZ
    End Function
    Public Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        Return mObtenerReporteEstatus(New Dictionary(Of String, Object)).pcSerialImpresora
    End Function
    ''' <summary>
    ''' Takes the device clock from the S1 data. Any exception falls back to the local time, so
    ''' callers cannot tell which source they got.
    ''' </summary>
    Public Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As Date Implements giFiscalGenerica.mObtenerFechaImpresora
        Dim loDatosS1 As S1PrinterData

        Try
            loDatosS1 = Me.loImpresora.GetS1PrinterData()
            Return loDatosS1.CurrentPrinterDateTime
        Catch ex2 As Exception
            Return DateTime.Now
        End Try
    End Function

#Region "FORMATO DE PRECIO"
    ''' <summary>
    ''' Sets the price width and limit for this instance. "9+1" means nine integer digits and one
    ''' decimal: 1234.56 becomes "000001234.6" and then "0000012346". "10+0" has no decimals. "14+2"
    ''' also widens quantity to fourteen integer and three decimal digits, with a cap of
    ''' 2,147,483.647. Every other value keeps the default quantity settings, and any value not
    ''' listed restores the default price settings.
    ''' </summary>
    Public Sub mCofigurarFormatoPrecio(ByVal lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio
        Me.ln_CantidadMaxima = 99999.999D
        Me.lc_FormatoCantidad = "00000.000"
        Select Case lcFormatoPrecio
            Case "9+1"
                Me.lc_Formato_PU = "000000000.0"
                Me.ln_PU_Maximo = 999999999.9D
                Me.lcFormato_FormaPago = "00000000000.0"
            Case "10+0"
                Me.lc_Formato_PU = "0000000000"
                Me.ln_PU_Maximo = 9999999999D

                Me.lcFormato_FormaPago = "000000000000"
            Case "14+2"
                Me.lc_Formato_PU = "00000000000000.00"
                Me.ln_PU_Maximo = 99999999999999.99D
                Me.lcFormato_FormaPago = "000000000000000.00"

                Me.ln_CantidadMaxima = 2147483.647D
                Me.lc_FormatoCantidad = "00000000000000.000"

            Case Else
                Me.lc_Formato_PU = "00000000.00"
                Me.ln_PU_Maximo = 99999999.99D
                Me.lcFormato_FormaPago = "0000000000.00"
        End Select
    End Sub

#End Region
    ''' <summary>
    ''' Cache from tax percentage to four command characters. It is filled on first use by
    ''' mObtenerCodigoImpuesto or mObtenerImpuestosRegistrados and kept for the object's lifetime; a
    ''' Nothing or empty cache triggers a reload.
    ''' </summary>
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())

    ''' <summary>
    ''' Maps a tax percentage to the character used in item commands. The row is chosen by exact
    ''' Decimal match and the column by the two flags: both set gives 0, invoice only gives 1,
    ''' registration only gives 2, and neither gives 3. Unknown rates return 'x', which the callers
    ''' turn into an exception.
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(ByVal lnPorcentajeImpuesto As Decimal, ByVal llImpuestoFactura As Boolean, ByVal llRegistrarArticulo As Boolean) As Char
        If (Me.laCodigoImpuestoRegistrado Is Nothing OrElse Me.laCodigoImpuestoRegistrado.Count = 0) Then

            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            Dim lcTempFileName As String = System.Guid.NewGuid().ToString("N").ToUpper() + ".txt"
            Dim loDatosS3 As S3PrinterData

            ' Rates for this lookup come from the Tax1 to Tax3 fields of the S3 data object.
            loDatosS3 = Me.loImpresora.GetS3PrinterData()
            loImpresora.UploadStatusCmd("S3", lcTempFileName)

            ' The zero rate is always added first, so exempt items resolve even when the device
            ' reports no zero rate.
            laCodigoImpuestoRegistrado.Add(0.0D, New Char() {" "c, ChrW(160), "0"c, "0"c})
            '' Impuesto 1
            Dim ln As Decimal = loDatosS3.Tax1

            ' A rate equal to an earlier one is skipped, so if Tax2 equals Tax1 the lookup returns
            ' the tax 1 codes.
            If (Not laCodigoImpuestoRegistrado.ContainsKey(ln)) Then laCodigoImpuestoRegistrado.Add(ln, New Char() {"!"c, "¡"c, "1"c, "1"c})
            '' Impuesto 2
            ln = loDatosS3.Tax2

            If (Not laCodigoImpuestoRegistrado.ContainsKey(ln)) Then laCodigoImpuestoRegistrado.Add(ln, New Char() {ChrW(34), ChrW(162), "2"c, "2"c})
            '' Impuesto 3
            ln = loDatosS3.Tax3

            If (Not laCodigoImpuestoRegistrado.ContainsKey(ln)) Then laCodigoImpuestoRegistrado.Add(ln, New Char() {ChrW(35), ChrW(163), "3"c, "3"c})
        End If

        If (laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto)) Then
            If (llImpuestoFactura) Then
                If (llRegistrarArticulo) Then
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(0)
                Else
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(1)
                End If
            Else
                If (llRegistrarArticulo) Then
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(2)
                Else
                    Return laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(3)
                End If
            End If
        End If

        Return "x"c
    End Function

    ''' <summary>
    ''' Returns the cached rates as an array, loading them on first use from the S3 status file
    ''' rather than from the S3 data object. When the file is missing, it returns an empty array and
    ''' leaves the cache empty, so the next call retries.
    ''' </summary>
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        Dim laImpuestos As Decimal() = New Decimal() {}

        If (Me.laCodigoImpuestoRegistrado Is Nothing OrElse Me.laCodigoImpuestoRegistrado.Count = 0) Then

            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            ' The file name has no folder, so it resolves against the process's current directory.
            Dim lcTempFileName As String = Guid.NewGuid().ToString("N").ToUpper() + ".txt"

            loImpresora.UploadStatusCmd("S3", lcTempFileName)

            If File.Exists(lcTempFileName) Then
                Dim loreader As StreamReader = File.OpenText(lcTempFileName)
                Dim lcContenido As String = loreader.ReadToEnd()
                loreader.Close()
                Dim lnExento As Decimal = 0
                ' Rates sit at fixed character positions 4, 9 and 14, four digits each, in
                ' hundredths: "1600" becomes 16.00 and "0800" becomes 8.00. The file is deleted
                ' only after all three parse, so a parse error leaves it in place.
                Dim lnImpuesto1 As Decimal = Decimal.Divide(Decimal.Parse(Mid(lcContenido, 4, 4)), 100)
                Dim lnImpuesto2 As Decimal = Decimal.Divide(Decimal.Parse(Mid(lcContenido, 9, 4)), 100)
                Dim lnImpuesto3 As Decimal = Decimal.Divide(Decimal.Parse(Mid(lcContenido, 14, 4)), 100)
                File.Delete(lcTempFileName)

                '' Impuesto 0 (exento)
                laCodigoImpuestoRegistrado.Add(lnExento, New Char() {" "c, ChrW(160), "0"c, "0"c})
                '' Impuesto 1
                If (Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuesto1)) Then laCodigoImpuestoRegistrado.Add(lnImpuesto1, New Char() {"!"c, "¡"c, "1"c, "1"c})
                '' Impuesto 2
                If (Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuesto2)) Then laCodigoImpuestoRegistrado.Add(lnImpuesto2, New Char() {ChrW(34), ChrW(162), "2"c, "2"c})
                '' Impuesto 3
                If (Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuesto3)) Then laCodigoImpuestoRegistrado.Add(lnImpuesto3, New Char() {ChrW(35), ChrW(163), "3"c, "3"c})
            Else
                Return laImpuestos
            End If
        End If

        ' The array is sized to the key count and filled by CopyTo, so it holds 0 and each
        ' distinct registered rate once.
        laImpuestos = New Decimal(laCodigoImpuestoRegistrado.Keys.Count - 1) {}
        laCodigoImpuestoRegistrado.Keys.CopyTo(laImpuestos, 0)

        Return laImpuestos
    End Function
End Class
