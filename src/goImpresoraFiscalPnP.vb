' Drives a fiscal printer through the giFiscalGenerica interface: invoices, debit notes, credit
' notes, non-fiscal text, X and Z reports, reprints and reading back closure data. Each document
' becomes a series of short text commands sent through the Tfhka object and logged through
' goServicios. The three mImprimir…Fiscal methods are the entry points. Each builds header lines
' from a goDocumentoFiscal, then calls its open, item, discount or surcharge, subtotal, payment
' and close methods in that order, and stops at the first step that leaves plComandoValido False.
' Most command methods overwrite the shared llComandoValido flag, while four flags track which
' document is in progress. Port handling and reset go through the native functions declared in
' goPnp, and the tax-rate prefixes are cached on first use.
Imports TfhkaNet.IF.VE
Imports System.Runtime.InteropServices

Partial Public Class goImpresoraFiscalPnP
    Implements giFiscalGenerica

    ''' <summary>
    ''' Chooses the DLL's printer type before anything else runs. The first enum member passes "300"
    ''' to PFTipoImp, and any other value passes an empty string. No port is opened here, so
    ''' mConectarImpresora or mConectarImpresoraAuto must follow. Because Declare functions bind to
    ''' pnpdll.dll on first call, a missing library makes the constructor itself throw.
    ''' </summary>
    Public Sub New(lnModelo As goImpresoraFiscalPnP.pnModeloImpresora)
        If (lnModelo = goImpresoraFiscalPnP.pnModeloImpresora.KN_FP300_II__80_caracteres) Then
            goPnp.PFTipoImp("300")
        Else
            goPnp.PFTipoImp("")
        End If
    End Sub

#Region "Propiedades de configuración"
    ''' <summary>
    ''' Holds the port text exactly as configured, for example "COM3". mConectarImpresoraAuto
    ''' removes the non-digits just before calling the DLL, so the stored value keeps its prefix.
    ''' </summary>
    Private lcPuertoImpresora As String
    Public Property pcPuertoImpresora() As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return lcPuertoImpresora
        End Get
        Set(ByVal value As String)
            lcPuertoImpresora = value
        End Set
    End Property

    ''' <summary>
    ''' The two values are fixed at 0 and 1. Only the first one changes what the constructor sends
    ''' to the DLL.
    ''' </summary>
    Public Enum pnModeloImpresora As Integer
        KN_FP300_II__80_caracteres = 0
        KN_x80_mm__40_caracteres = 1
    End Enum

    ''' <summary>
    ''' Snapshot that mObtenerReporteEstatus fills from a single S1 read. Document numbers arrive as
    ''' eight-digit zero-padded text and the Z counter as four digits, so callers can store them
    ''' without formatting them again.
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

#End Region

#Region "Propiedades personalizadas"
    ''' <summary>
    ''' The four open-document flags are raised when an open method starts. They are cleared by a
    ''' failed open, an accepted total payment, an accepted cancel or an accepted non-fiscal close.
    ''' plAlgunDocumentoAbierto ORs them together.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    Private llNotaDeDebitoAbierta As Boolean = False
    Private llNotaDeCreditoAbierta As Boolean = False
    Private llDocumentoNoFiscalAbierto As Boolean = False
    ''' <summary>
    ''' Result of the most recent printer command, starting True. Most command methods overwrite it
    ''' with SendCmd's return value, and the orchestration methods read it through plComandoValido
    ''' after each step to decide whether to go on.
    ''' </summary>
    Private llComandoValido As Boolean = True

    ''' <summary>
    ''' Printer object that carries every document command, status read and report upload in this
    ''' class. When it is Nothing, plConexionAbierta reports False.
    ''' </summary>
    Private loImpresora As Tfhka
    Private llConeccionActiva As Boolean

    Public ReadOnly Property plAlgunDocumentoAbierto() As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            ' One check covers invoices, debit notes, credit notes and non-fiscal text, so callers
            ' don't need to test each flag.
            Return (plFacturaFiscalAbierta OrElse plDocumentoNoFiscalAbierto OrElse plNotaDeCreditoAbierta OrElse plNotaDeDebitoAbierta)
        End Get
    End Property

    ''' <summary>
    ''' Can be set from outside; plConexionAbierta lowers it through this setter when the connection
    ''' check fails.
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
            ' With no printer object there is no connection, and plComandoValido is left as it was
            ' in this case.
            If loImpresora Is Nothing Then
                Return False
            Else
                ' Both the port status and the printer check must succeed. A failure lowers
                ' plComandoValido, but a success never raises it again, so a flag that is already
                ' False stays False.
                Dim llResultado As Boolean = loImpresora.StatusPort AndAlso loImpresora.CheckFPrinter()
                If Not llResultado Then
                    Me.plComandoValido = False
                End If
                Return llResultado
            End If
        End Get
    End Property
#End Region

#Region "Documento no fiscal"
    ''' <summary>
    ''' Capability answers like this one are constants. The credit-note block further down answers
    ''' False for its optional features.
    ''' </summary>
    ReadOnly Property plPermiteDocumentoNoFiscal() As Boolean Implements giFiscalGenerica.plPermiteDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plDocumentoNoFiscalAbierto() As Boolean Implements giFiscalGenerica.plDocumentoNoFiscalAbierto
        Get
            Return llDocumentoNoFiscalAbierto
        End Get
    End Property

    ''' <summary>
    ''' Cache from tax percentage to four prefix characters, filled on first use by
    ''' mObtenerCodigoImpuesto or mObtenerImpuestosRegistrados. Column 0 prefixes an invoice item
    ''' and column 1 an invoice item deletion. Column 2 is the digit that follows "`" or "d" in a
    ''' note item, and column 3 is returned only when both lookup flags are False.
    ''' </summary>
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())
    ''' <summary>
    ''' Item descriptions are padded with spaces or cut to exactly this width, so every item command
    ''' ends in a fixed-length description field.
    ''' </summary>
    Private Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 38
    ''' <summary>
    ''' Upper bound checked before rounding. With the default pattern and a period as decimal
    ''' separator, a quantity of 2.5 formats as "00002.500" and is sent as "00002500": eight digits,
    ''' the last three of them decimals.
    ''' </summary>
    Private ln_CantidadMaxima As Decimal = 99999.999D
    Private lc_FormatoCantidad As String = "00000.000"
    ''' <summary>
    ''' Price ceiling and pattern for the default layout. With a period as decimal separator, 12.5
    ''' formats as "00000012.50" and, once the period is removed, travels as "0000001250".
    ''' mCofigurarFormatoPrecio rewrites both fields together.
    ''' </summary>
    Private ln_PU_Maximo As Decimal = 99999999.99D
    Private lc_Formato_PU As String = "00000000.00"
    ''' <summary>
    ''' Pattern for partial payment amounts in mAplicarPagoParcialFF. Under the default layout
    ''' 150.75 goes out as "0000015075".
    ''' </summary>
    Private lcFormato_FormaPago As String = "00000000.00"
    ''' <summary>
    ''' Payment codes outside 1 to 24 are replaced by 1 in every payment method in this class, so an
    ''' invalid code never fails the send.
    ''' </summary>
    Private Const KN_FORMA_PAGO_MINIMA As Integer = 1
    Private Const KN_FORMA_PAGO_MAXIMA As Integer = 24

#End Region

#Region "Factura fiscal"
    ReadOnly Property plPermiteFacturaFiscal() As Boolean Implements giFiscalGenerica.plPermiteFacturaFiscal
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plFacturaFiscalAbierta() As Boolean Implements giFiscalGenerica.plFacturaFiscalAbierta
        Get
            Return llFacturaFiscalAbierta
        End Get
    End Property

    ReadOnly Property plPermiteComentarioArticuloFF() As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloFF
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteEliminarArticuloFF() As Boolean Implements giFiscalGenerica.plPermiteEliminarArticuloFF
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteSubTotalFF() As Boolean Implements giFiscalGenerica.plPermiteSubTotalFF
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermitePagoParcialFF() As Boolean Implements giFiscalGenerica.plPermitePagoParcialFF
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteDescuentoGlobalFF() As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalFF
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteRecargoGlobalFF() As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalFF
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reads the printer's current error and status codes with their descriptions. It joins them
    ''' into a two-line message, writes that to the log under a banner and returns it, so callers
    ''' can show why the last step failed.
    ''' </summary>
    Public Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        Dim loEstado As TfhkaNet.IF.PrinterStatus = loImpresora.GetPrinterStatus()
        Dim lcMensaje As String = String.Format("Error{0}: {1}{2}Estado{3}: {4}", loEstado.PrinterErrorCode, loEstado.PrinterErrorDescription, vbCrLf, loEstado.PrinterStatusCode, loEstado.PrinterStatusDescription)

        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcMensaje)

        Return lcMensaje
    End Function

    ''' <summary>
    ''' Prints a complete invoice in a fixed order: header, items, global discount and surcharge,
    ''' subtotal with a destination comment, optional barcode, partial payments, one total payment
    ''' and close. It then reads back the printer's serial, invoice number, next Z number and clock
    ''' into the document. Any step that leaves plComandoValido False returns False at once; nothing
    ''' is cancelled and lcMensaje is not written.
    ''' </summary>
    Public Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal, ByRef lcMensaje As System.String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal
        Dim loFacturaInterna As goDocumentoFiscal.strDocumento = loFactura.loDocumentoInterno
        Dim loParametros As New Dictionary(Of String, Object)
        Dim lcInformacionDocumento As String = ""

        ' Seller and cashier lines, the configured opening comment and the document comment are
        ' collected into one text. Further down it is split on line breaks and wrapped to 40
        ' columns as numbered header keys.
        If CType(loFacturaInterna.mParametro("plIncluirVendedorAlImprimir", "Boolean"), Boolean) Then
            lcInformacionDocumento = "VENDEDOR :" & loFacturaInterna.pcCodigoVendedor & "(" & loFacturaInterna.pcNombreVendedor & ")" & vbCrLf
        End If
        If CType(loFacturaInterna.mParametro("plIncluirCajeroAlImprimir", "Boolean"), Boolean) Then
            lcInformacionDocumento = lcInformacionDocumento & "CAJERO   :" & loFacturaInterna.pcCodigoCajero & "(" & loFacturaInterna.pcNombreCajero & ")" & vbCrLf
        End If

        ' The configured opening comment is fetched twice, once for the emptiness test and once to
        ' append it with a line break.
        If Not String.IsNullOrEmpty(loFacturaInterna.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcInformacionDocumento = lcInformacionDocumento & loFacturaInterna.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        End If

        ' The document comment is appended without a trailing break; any line breaks inside it
        ' still split it into separate header lines.
        If Not String.IsNullOrEmpty(loFacturaInterna.pcComentario) Then
            lcInformacionDocumento &= loFacturaInterna.pcComentario
        End If

        loParametros.Clear()
        ' mAbrirFacturaFiscal reads both keys without checking for them, so they must exist even
        ' when empty. An empty value only skips that header command.
        loParametros.Add("lcRifCliente", loFacturaInterna.pcRifCliente)
        loParametros.Add("lcNombreCliente", loFacturaInterna.pcNombreCliente)

        ' Free header lines use the keys "lcLinea01" to "lcLinea12". lnLineaActual always holds
        ' the next free number, and address and phone take the first ones.
        Dim lnLineaActual As Integer = 1
        Dim lnMaxCaracteresLinea As Integer = 40

        If Not String.IsNullOrEmpty(loFacturaInterna.pcDireccionCliente) Then
            Dim lcDireccionClienteLinea1 As String = Left("DIRECCIÓN:" & loFacturaInterna.pcDireccionCliente, lnMaxCaracteresLinea)
            Dim lcDireccionClienteLinea2 As String = Mid("DIRECCIÓN:" & loFacturaInterna.pcDireccionCliente, lnMaxCaracteresLinea + 1, lnMaxCaracteresLinea - "          ".Length).Trim

            loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcDireccionClienteLinea1)
            lnLineaActual += 1

            If lcDireccionClienteLinea2.Length > 0 Then
                loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), "          " & lcDireccionClienteLinea2)
                lnLineaActual += 1
            End If
        End If

        If Not String.IsNullOrEmpty(loFacturaInterna.pcTelefonoCliente) Then
            ' The phone is cut together with its 10-character label, leaving 30 characters for the
            ' number.
            Dim lcTelefono As String = Left("TELÉFONO :" & loFacturaInterna.pcTelefonoCliente, lnMaxCaracteresLinea)

            loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcTelefono)
            lnLineaActual += 1
        End If

        Dim lcLinea As String
        Dim lnCaracteres As Integer
        ' Splitting on both CR and LF with RemoveEmptyEntries makes each vbCrLf count as one break
        ' and drops blank lines, so an empty seller, cashier or comment adds nothing.
        Dim laLineas() As String = lcInformacionDocumento.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)

        For Each lcLineaTexto As String In laLineas
            lnCaracteres = lcLineaTexto.Length
            ' Each text line is cut into 40-character pieces, one key per piece. A 95-character
            ' line takes three keys holding 40, 40 and 15 characters.
            Do While (lnCaracteres > 0)
                ' Once key 12 has been used, nothing more is added. Exit Do leaves only the inner
                ' loop, but every later text line hits this test at once, so the header never
                ' exceeds twelve keys.
                If lnLineaActual > 12 Then
                    Exit Do
                End If

                lcLinea = Mid(lcLineaTexto, 1, lnMaxCaracteresLinea)
                lcLineaTexto = Mid(lcLineaTexto, lnMaxCaracteresLinea + 1)

                loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcLinea)
                lnLineaActual += 1

                lnCaracteres = lcLineaTexto.Length
            Loop
        Next

        ' Header data reaches the open method only through the dictionary, which holds the two
        ' client keys and whichever numbered line keys were filled.
        mAbrirFacturaFiscal(loParametros)

        If Not plComandoValido Then
            Return False
        End If

        ' The item dictionary is built once with every key mRegistrarArticuloFF reads and is then
        ' reused. Each pass overwrites the values, so no key is missing when an item is sent.
        loParametros.Clear()
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        ' "x" makes mRegistrarArticuloFF look up the prefix from lnPorcentajeImpuesto instead of
        ' using a fixed slot, so a line whose rate isn't registered on the printer throws.
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")

        Dim lnLineaDetalle As Integer
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        ' Lines go to the printer in list order, and the first rejected line ends the invoice with
        ' False.
        For lnLineaDetalle = 0 To loFacturaInterna.paRenglones.Count - 1
            loRenglon = loFacturaInterna.paRenglones(lnLineaDetalle)

            loParametros("lnCantidad") = loRenglon.pnCantidad
            loParametros("lnPrecio") = loRenglon.pnPrecio
            loParametros("lcDescripcion") = loRenglon.pcNombreCorto
            loParametros("lcCodigoImpuesto") = "x"
            loParametros("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            loParametros("llComentariosAntesArticulo") = False
            ' Removing the key when a line has no comment stops mRegistrarArticuloFF from sending
            ' an empty comment. The indexer assignment above adds the key back for the next line
            ' that has one.
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                loParametros("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                loParametros.Remove("lcComentario1")
            End If

            ' Out-of-range amounts and unknown rates throw from here rather than returning False,
            ' so the caller sees an exception in those cases.
            mRegistrarArticuloFF(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        Next

        ' The test uses the discount amount, but the percentage is what is sent, so the printer
        ' works the discount out from its own subtotal. When a discount exists, a surcharge
        ' follows as a fixed amount; a surcharge without a discount goes out as a percentage.
        If loFacturaInterna.poDescuento.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loFacturaInterna.poDescuento.pnPorcentaje)
            ' llAplicarGlobal makes the discount method print a subtotal first, with no comment.
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoFF(loParametros)

            If Not plComandoValido Then
                Return False
            End If

            If loFacturaInterna.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loFacturaInterna.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loParametros)

                If Not plComandoValido Then
                    Return False
                End If
            End If
        ElseIf loFacturaInterna.poRecargo.pnMonto > 0 Then
            ' This branch runs only when there is no discount, so the percentage surcharge gets
            ' its own leading subtotal.
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorRecargo", loFacturaInterna.poRecargo.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarRecargoFF(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        End If

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        ' llComentarioAntes False makes the text print after the subtotal command. The text is
        ' pcDocumento wrapped as "- DESTINO: … -" and is cut to 40 characters by
        ' mImprimirSubTotalFF.
        loParametros.Add("lcComentario", "- DESTINO: " & loFacturaInterna.pcDocumento & " -")

        mImprimirSubTotalFF(loParametros)

        If Not plComandoValido Then
            Return False
        End If

        If CType(loFacturaInterna.mParametro("plIncluirBarrasPieFacturas", "Boolean"), Boolean) Then
            ' Only a barcode of exactly twelve digits is sent. Anything else, including an empty
            ' value, is skipped without failing the invoice.
            If System.Text.RegularExpressions.Regex.IsMatch(loFacturaInterna.poBarras.pcContenido, "^\d{12}$") Then
                loParametros.Clear()
                loParametros.Add("lcTipo", loFacturaInterna.poBarras.pcTipo)
                loParametros.Add("lcCodigo", loFacturaInterna.poBarras.pcContenido)
                mImprimirBarrasPieFF(loParametros)

                If Not plComandoValido Then
                    Return False
                End If
            End If
        End If

        ' Partial payments go first, and only for entries not marked to totalize and with a
        ' positive amount. Zero or negative entries are skipped silently.
        For Each loPagoParcial As goDocumentoFiscal.strFormaPago In loFacturaInterna.paFormasPago
            If Not loPagoParcial.plTotalizar AndAlso loPagoParcial.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("lnFormaPago", loPagoParcial.pcForma)
                loParametros.Add("lnMontoPago", loPagoParcial.pnMonto)
                mAplicarPagoParcialFF(loParametros)

                If Not plComandoValido Then
                    Return False
                End If
            End If
        Next

        Dim llPagoTotalAplicado As Boolean = False

        ' Only the first entry marked to totalize is sent; Exit For ignores any later ones,
        ' whatever their amounts.
        For Each loPagoTotal As goDocumentoFiscal.strFormaPago In loFacturaInterna.paFormasPago
            If loPagoTotal.plTotalizar Then
                llPagoTotalAplicado = True
                loParametros.Clear()
                loParametros.Add("lnFormaPago", loPagoTotal.pcForma)
                mAplicarPagoTotalFF(loParametros)

                If Not plComandoValido Then
                    Return False
                End If

                Exit For
            End If
        Next

        ' With no totalizing entry, an empty form is passed, which mAplicarPagoTotalFF turns into
        ' form 01, so the invoice is still totalized before the close.
        If Not llPagoTotalAplicado Then
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalFF(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        End If

        ' Nothing is passed because the close method reads no parameters.
        mCerrarFacturaFiscal(Nothing)

        If Not plComandoValido Then
            Return False
        End If

        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") & ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)

        ' One status read supplies the four values stored below, so they describe the same moment.
        ' If the read throws, the defaults from mObtenerReporteEstatus are stored instead.
        Dim loEstatus As strEstatusImpresora = mObtenerReporteEstatus(loParametros)
        loFacturaInterna.mGuardarImpresoraFiscal(loEstatus.pcSerialImpresora)
        loFacturaInterna.mGuardarNumeroFiscal(loEstatus.pcUltimaFactura)
        ' The counter holds the last closure taken, so the invoice belongs to the next one. A
        ' counter of 57 is stored as "0058", and the "0000" default becomes "0001".
        loFacturaInterna.mGuardarCierreZFiscal((CInt(loEstatus.pcUltimoCierreZ) + 1).ToString("0000"))
        ' ".000" is literal text. If the status read failed, pdFecha is the PC clock, not the
        ' printer's.
        loFacturaInterna.mGuardarFechaFiscal(loEstatus.pdFecha.ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    ''' <summary>
    ''' Opens the invoice by sending the customer name and RIF, then the free header lines. The open
    ''' flag is raised before any command, so plAlgunDocumentoAbierto reflects the attempt, and
    ''' every failed send lowers it again before returning.
    ''' </summary>
    Public Sub mAbrirFacturaFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal
        Dim lcRifCliente As String = loParametros("lcRifCliente")
        Dim lcNombreCliente As String = loParametros("lcNombreCliente")
        Dim laRenglones As New ArrayList
        Dim lcTextoRenglon As String = ""
        Dim lcTextoNumeroRenglon As String = ""
        ' -1 means no numbered key was found; the send loop below then does not run at all.
        Dim lnUltimoRenglonIngresado As Integer = -1

        llFacturaFiscalAbierta = True
        ' The twelve possible keys are copied into a list by position, with an empty string where
        ' a key is missing. The highest key present is remembered, so inner gaps go out as blank
        ' lines and trailing gaps are not sent.
        For lnRenglon As Integer = 1 To 12
            Dim lcLlaveLinea As String = "lcLinea" & Format(lnRenglon, "00")
            If loParametros.ContainsKey(lcLlaveLinea) Then
                laRenglones.Add(loParametros.Item(lcLlaveLinea))
                lnUltimoRenglonIngresado = lnRenglon
            Else
                laRenglones.Add("")
            End If
        Next

        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirFacturaFiscal")
        goServicios.mLog("*******************")

        ' The customer name and RIF go first, cut to 40 characters, as in the notes' headers.
        If Not String.IsNullOrEmpty(lcNombreCliente) Then
            ' Each command is logged before it is sent, so the log shows the attempted text even
            ' when the printer rejects it.
            goServicios.mLog("iS*" & Left(lcNombreCliente, 40))
            llComandoValido = loImpresora.SendCmd("iS*" & Left(lcNombreCliente, 40))
            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Return
            End If
        End If

        If Not String.IsNullOrEmpty(lcRifCliente) Then
            goServicios.mLog("iR*" & Left(lcRifCliente, 40))
            llComandoValido = loImpresora.SendCmd("iR*" & Left(lcRifCliente, 40))
            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Return
            End If
        End If

        ' The loop stops when the index reaches the highest key number. Because list index 0 holds
        ' key 01, this sends exactly keys 01 up to that number, numbered from "00". With keys 01
        ' to 03 it sends "i00", "i01" and "i02".
        For lnRenglonImprimir As Integer = 0 To lnUltimoRenglonIngresado
            If (lnRenglonImprimir = lnUltimoRenglonIngresado) Then
                Exit For
            End If

            lcTextoNumeroRenglon = Format(lnRenglonImprimir, "00")
            ' Characters outside code points 32 to 127 are replaced before sending, so an accented
            ' header prints with its base letter.
            lcTextoRenglon = mValidarCaracteresAdmitidos(laRenglones(lnRenglonImprimir))
            goServicios.mLog("i" & lcTextoNumeroRenglon & lcTextoRenglon)
            llComandoValido = loImpresora.SendCmd("i" & lcTextoNumeroRenglon & lcTextoRenglon)

            If Not llComandoValido Then
                llFacturaFiscalAbierta = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Validates price and quantity, formats both as fixed-width digit strings with implied
    ''' decimals, pads the description to 38 characters and adds a one-character tax prefix. Up to
    ''' five comment lines go before or after the item. Under the default layout, price 12.5,
    ''' quantity 2 and a slot-1 rate give "!", then "0000001250", then "00002000", then the
    ''' 38-character description.
    ''' </summary>
    Sub mRegistrarArticuloFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        ' Limits are checked on the unrounded values, and price times quantity must also stay
        ' under the price ceiling. A quantity of 60000 at a price of 2000 fails even though each
        ' value alone is allowed.
        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnPrecio.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        ' Rounding happens after validation. Math.Round rounds half to even, so a price of 2.345
        ' becomes 2.34 and a quantity of 1.2345 becomes 1.234, while 1.2346 becomes 1.235.
        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String
        Dim laComentarios As New ArrayList
        Dim llComentarioAntes As Boolean = False

        ' Without this key, comments follow the item.
        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentarioAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        Dim lcCadenaComandoVenta As String

        Dim lnIndiceComentario As Integer = 1
        Dim lcLlaveComentario As String

        ' Keys lcComentario1 to lcComentario5 are probed in order, and missing ones are skipped,
        ' so a caller can supply any subset. Each comment is cut to 40 characters.
        Do
            lcLlaveComentario = "lcComentario" & lnIndiceComentario.ToString()
            If loParametros.ContainsKey(lcLlaveComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcLlaveComentario), 40))
            End If
            lnIndiceComentario += 1
        Loop While lnIndiceComentario <= 5

        ' Removing the period turns the formatted value into plain digits whose last two (price)
        ' or three (quantity) are decimals.
        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        ' Appending 38 spaces and keeping the left 38 both pads short names and cuts long ones. A
        ' 50-character name loses its last 12.
        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        ' "e", "1", "2" and "3" pick a fixed slot directly, and "x" looks the slot up from the
        ' percentage. Anything else throws before any command is sent. The code was trimmed and
        ' lowercased, so " X " also works.
        Select Case lcCodigoImpuesto
            Case "e"
                lcCadenaComandoVenta = " " & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "1"
                lcCadenaComandoVenta = "!" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "2"
                lcCadenaComandoVenta = """" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "3"
                lcCadenaComandoVenta = "#" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "x"
                Dim lcCodigoImpuestoActual As Char
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' The flags True, True pick column 0 of the cached table. Those are the same
                ' prefixes as the fixed cases: space, "!", quote and "#".
                lcCodigoImpuestoActual = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, True)
                If (lcCodigoImpuestoActual = "x") Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcCadenaComandoVenta = lcCodigoImpuestoActual & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        ' Leading comments are sent first, and if one is rejected the item itself is never sent.
        If llComentarioAntes Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If (Not llComandoValido) Then
                    Return
                End If
            Next
        End If

        goServicios.mLog(lcCadenaComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcCadenaComandoVenta)

        ' Trailing comments are sent only after the item was accepted, and the first rejection
        ' stops them. That leaves llComandoValido False for the caller.
        If llComandoValido Then
            If Not llComentarioAntes Then
                For Each lcComentario As String In laComentarios
                    goServicios.mLog("@" & lcComentario)
                    llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                    If (Not llComandoValido) Then
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the same fixed-width line as mRegistrarArticuloFF but with the column 1 prefixes of
    ''' the tax table, which is how this class marks an item deletion. Price and description must
    ''' match the registered item for the line to refer to it.
    ''' </summary>
    Sub mEliminarArticuloFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        ' The same validation rules as for registering apply, so a deletion outside the limits
        ' throws before anything is sent.
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnPrecio.ToString())
        End If

        If (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnPrecio.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String
        Dim laComentarios As New ArrayList
        Dim llComentarioAntes As Boolean = False

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentarioAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        Dim lcCadenaComandoVenta As String

        Dim lnIndiceComentario As Integer = 1
        Dim lcLlaveComentario As String

        Do
            lcLlaveComentario = "lcComentario" & lnIndiceComentario.ToString()
            If loParametros.ContainsKey(lcLlaveComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcLlaveComentario), 40))
            End If
            lnIndiceComentario += 1
        Loop While lnIndiceComentario <= 5

        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Select Case lcCodigoImpuesto
            Case "e"
                ' ChrW(160), "¡", "¢" and "£" are the same characters stored in column 1 of the
                ' tax table for 0 percent and slots 1 to 3.
                lcCadenaComandoVenta = ChrW(160) & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "1"
                lcCadenaComandoVenta = "¡" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "2"
                lcCadenaComandoVenta = "¢" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "3"
                lcCadenaComandoVenta = "£" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "x"
                Dim lcCodigoImpuestoActual As Char
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' True, False selects column 1, so a looked-up rate yields the same deletion
                ' prefix as the fixed cases above.
                lcCodigoImpuestoActual = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, False)
                If (lcCodigoImpuestoActual = "x") Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcCadenaComandoVenta = lcCodigoImpuestoActual & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        If llComentarioAntes Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If (Not llComandoValido) Then
                    Return
                End If
            Next
        End If

        goServicios.mLog(lcCadenaComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcCadenaComandoVenta)

        If llComandoValido Then
            If Not llComentarioAntes Then
                For Each lcComentario As String In laComentarios
                    goServicios.mLog("@" & lcComentario)
                    llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                    If (Not llComandoValido) Then
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends "k" on its own; the dictionary is not read, and the printer decides which line is
    ''' affected.
    ''' </summary>
    Sub mAnularUltimoArticuloFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' The open flag is cleared only when the printer accepts the command, so a rejected cancel
    ''' leaves the invoice marked open.
    ''' </summary>
    Sub mAnularFacturaFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        goServicios.mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llFacturaFiscalAbierta = False
        End If
    End Sub

    ''' <summary>
    ''' Prints a subtotal with optional comment lines around it. Comments go before the subtotal
    ''' unless llComentarioAntes is False. The comment is split on vbCrLf, and each piece is cut to
    ''' 40 characters and sent with "@".
    ''' </summary>
    Sub mImprimirSubTotalFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""

        ' Both keys are optional: an empty dictionary, as passed by the discount and surcharge
        ' methods, sends only the subtotal.
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Dim laLineas() As String = lcComentario.Split(vbCrLf)

            For Each lcLinea As String In laLineas
                goServicios.mLog("@" & Left(lcLinea, 40))
                llComandoValido = loImpresora.SendCmd("@" & Left(lcLinea, 40))
            Next
        End If

        goServicios.mLog("3")
        llComandoValido = loImpresora.SendCmd("3")

        If llComandoValido Then
            ' Comments after the subtotal are sent only if the subtotal was accepted, and the
            ' first rejection stops the loop.
            If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
                Dim laLineas() As String = lcComentario.Split(vbCrLf)

                For Each lcLinea As String In laLineas
                    goServicios.mLog("@" & Left(lcLinea, 40))
                    llComandoValido = loImpresora.SendCmd("@" & Left(lcLinea, 40))

                    If Not llComandoValido Then
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one partial payment. The code is limited to 1..24 and the amount rounded to cents, then
    ''' "2", the two-digit code and the amount without its period are sent. Form 3 with 150.75 gives
    ''' "2030000015075" under the default layout.
    ''' </summary>
    Sub mAplicarPagoParcialFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF
        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")

        lnMontoPago = Math.Round(lnMontoPago, 2)

        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            ' The value is converted to Integer implicitly, so a numeric string such as "03"
            ' works, but non-numeric text raises InvalidCastException here.
            lnFormaPago = loParametros.Item("lnFormaPago")
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then
                lnFormaPago = 1
            End If
        End If

        Dim lcTextoFormaPago As String = Format(lnFormaPago, "00")
        Dim lcMonto As String = Format(lnMontoPago, lcFormato_FormaPago).Replace(".", "")
        goServicios.mLog("2" & lcTextoFormaPago & lcMonto)
        llComandoValido = loImpresora.SendCmd("2" & lcTextoFormaPago & lcMonto)
    End Sub

    ''' <summary>
    ''' Totals the invoice with one payment form. The value is text, and only digit-only text is
    ''' converted, so "", "EF" or "-1" fall back to form 1, while "07" becomes 7 and is sent as
    ''' "107".
    ''' </summary>
    Sub mAplicarPagoTotalFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF
        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFormaPago As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPago) Then
                lnFormaPago = CType(lcFormaPago, Integer)
            End If

            ' A numeric code outside the range, such as "30", is also replaced by 1 rather than
            ' rejected.
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then
                lnFormaPago = 1
            End If
        End If

        Dim lcTextoFormaPago As String = Format(lnFormaPago, "00")
        goServicios.mLog("1" & lcTextoFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcTextoFormaPago)

        ' On failure the invoice stays marked open, and plComandoValido is False for the
        ' caller.
        If Not llComandoValido Then
            Return
        End If

        ' Only an accepted total payment clears the invoice flag, before the separate close
        ' command is sent.
        llFacturaFiscalAbierta = False
    End Sub

    ''' <summary>
    ''' Sends "199" with no arguments and leaves the open flags untouched; mAplicarPagoTotalFF
    ''' already cleared the invoice flag.
    ''' </summary>
    Sub mCerrarFacturaFiscal(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")
    End Sub

    ''' <summary>
    ''' Applies a global discount either as a percentage from 0 to 99.99 or as an amount up to the
    ''' price ceiling, with an optional comment of at most 40 characters before or after it. With
    ''' llAplicarGlobal set, a subtotal is printed first from an empty dictionary, so that subtotal
    ''' carries no comment.
    ''' </summary>
    Public Sub mAplicarDescuentoFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False

        ' Both keys are required; reading a missing key throws KeyNotFoundException.
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            ' Range checks throw before anything is sent, so out-of-range values never reach the
            ' printer.
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        ' Rounded after the range check; a percentage of 99.994 passes and is sent as 99.99.
        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If llAplicarGlobal Then
            Dim loDummy As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loDummy)
        End If

        ' Because the flag is shared, this test also stops on a failure left by an earlier command
        ' when no subtotal was printed here.
        If Not llComandoValido Then
            Return
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Return
        End If

        If llEsPorcentaje Then
            ' A percentage of 12.5 becomes "12.50", then "1250", sent as "p-1250". An amount of 25
            ' with pattern "0000000.00" becomes "000002500", sent as "q-000002500".
            lcTextoValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorDescuento, "0000000.00").Replace(".", "")
            goServicios.mLog("q-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcTextoValor)
        End If

        If Not llComandoValido Then
            Return
        End If

        ' A trailing comment is sent only after the discount itself was accepted.
        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Same ranges, subtotal step and comment handling as mAplicarDescuentoFF, but the value is
    ''' sent with "p+" or "q+". A 5 percent surcharge formats as "05.00" and is sent as "p+0500".
    ''' </summary>
    Public Sub mAplicarRecargoFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            If (lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D) Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorRecargo.ToString())
            End If
        Else
            If (lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo) Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " + lnValorRecargo.ToString("0,000.00"))
            End If
        End If

        lnValorRecargo = Math.Round(lnValorRecargo, 2)

        ' The empty dictionary makes mImprimirSubTotalFF send only "3", with no comment.
        If llAplicarGlobal Then
            Dim loDummy As New Dictionary(Of String, Object)
            mImprimirSubTotalFF(loDummy)
        End If

        If Not llComandoValido Then
            Return
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Return
        End If

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p+" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorRecargo, "0000000.00").Replace(".", "")
            goServicios.mLog("q+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q+" & lcTextoValor)
        End If

        If Not llComandoValido Then
            Return
        End If

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Sends "y" followed by the trimmed code. mImprimirFacturaFiscal calls it only for
    ''' twelve-digit codes, but a direct caller can pass any text.
    ''' </summary>
    Public Sub mImprimirBarrasPieFF(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        Dim lcTipo As String = CStr(loParametros.Item("lcTipo")).Trim.ToUpper
        Dim lcCodigo As String = CStr(loParametros.Item("lcCodigo")).Trim
        goServicios.mLog("y" & lcCodigo)
        llComandoValido = loImpresora.SendCmd("y" & lcCodigo)
    End Sub

#End Region

#Region "Nota de debito"
    ReadOnly Property plPermiteNotaDeDebito() As Boolean Implements giFiscalGenerica.plPermiteNotaDeDebito
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plNotaDeDebitoAbierta() As Boolean Implements giFiscalGenerica.plNotaDeDebitoAbierta
        Get
            Return llNotaDeDebitoAbierta
        End Get
    End Property

    ReadOnly Property plPermiteComentarioArticuloND() As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloND
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteSubTotalND() As Boolean Implements giFiscalGenerica.plPermiteSubTotalND
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermitePagoParcialND() As Boolean Implements giFiscalGenerica.plPermitePagoParcialND
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteDescuentoGlobalND() As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalND
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteRecargoGlobalND() As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalND
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Prints a debit note in the invoice's order. The header also carries the origin invoice's
    ''' number, printer and date, and there is no barcode and no partial payment step; only the
    ''' first payment entry is used. If the origin date can't be read, it returns False with
    ''' lcMensaje set before any command is sent.
    ''' </summary>
    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As System.String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal
        Dim loDebitoInterno As goDocumentoFiscal.strDocumento = loDebito.loDocumentoInterno
        Dim loParametros As New Dictionary(Of String, Object)
        Dim lcInformacionDocumento As String = ""

        ' Seller and cashier lines are built exactly as for the invoice, from the same document
        ' parameters.
        If CType(loDebitoInterno.mParametro("plIncluirVendedorAlImprimir", "Boolean"), Boolean) Then
            lcInformacionDocumento = "VENDEDOR :" & loDebitoInterno.pcCodigoVendedor & "(" & loDebitoInterno.pcNombreVendedor & ")" & vbCrLf
        End If
        If CType(loDebitoInterno.mParametro("plIncluirCajeroAlImprimir", "Boolean"), Boolean) Then
            lcInformacionDocumento = lcInformacionDocumento & "CAJERO   :" & loDebitoInterno.pcCodigoCajero & "(" & loDebitoInterno.pcNombreCajero & ")" & vbCrLf
        End If

        ' The document's "detalle_subtotal" datum joins the header text here, before the
        ' configured opening comment.
        If Not String.IsNullOrEmpty(loDebitoInterno.mDato("detalle_subtotal", "String")) Then
            lcInformacionDocumento = lcInformacionDocumento & loDebitoInterno.mDato("detalle_subtotal", "String") & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDebitoInterno.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcInformacionDocumento = lcInformacionDocumento & loDebitoInterno.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        End If

        loParametros.Clear()
        Dim lnLineaActual As Integer = 1
        Dim lnMaxCaracteresLinea As Integer = 40

        ' Lengths are cut here because mAbrirNotaDeDebito sends these values unchanged: 40 for
        ' name and RIF, 15 for the origin invoice number and 36 for the origin printer.
        loParametros.Add("lcNombreCliente", Left(loDebitoInterno.pcNombreCliente, lnMaxCaracteresLinea))
        loParametros.Add("lcRifCliente", Left(loDebitoInterno.pcRifCliente, lnMaxCaracteresLinea))
        loParametros.Add("lcFacturaOrigen", Left(loDebitoInterno.paDatos("factura_fiscal_origen"), 15))
        loParametros.Add("lcImpresoraOrigen", Left(loDebitoInterno.paDatos("impresora_origen"), 36))

        ' The stored fiscal date has the form "yyyyMMdd HH:mm:ss.000", so its first eight
        ' characters are the date. An empty value, or one stored before the origin was printed,
        ' fails the parse.
        Dim lcDateFactura As String = Left(loDebitoInterno.paDatos("fecha_fiscal_origen"), 8)
        Dim ldFechaFactura As Date

        If Not Date.TryParseExact(lcDateFactura, "yyyyMMdd", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, ldFechaFactura) Then
            lcMensaje = "El documento de origen no tiene una fecha de emisión fiscal válida. Verifique si este ya ha sido impreso."
            Return False
        End If

        ' The header field takes day, month and year with dashes, so the stored yyyyMMdd is parsed
        ' and rewritten as dd-MM-yyyy.
        loParametros.Add("lcFechaOrigen", ldFechaFactura.ToString("dd-MM-yyyy"))

        ' Address, phone and free lines are numbered and wrapped the same way as the invoice
        ' header, with twelve keys at most.
        If Not String.IsNullOrEmpty(loDebitoInterno.pcDireccionCliente) Then
            Dim lcDireccionClienteLinea1 As String = Left("DIRECCIÓN:" & loDebitoInterno.pcDireccionCliente, lnMaxCaracteresLinea)
            Dim lcDireccionClienteLinea2 As String = Mid("DIRECCIÓN:" & loDebitoInterno.pcDireccionCliente, lnMaxCaracteresLinea + 1, lnMaxCaracteresLinea - "          ".Length).Trim

            loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcDireccionClienteLinea1)
            lnLineaActual += 1

            If lcDireccionClienteLinea2.Length > 0 Then
                loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), "          " & lcDireccionClienteLinea2)
                lnLineaActual += 1
            End If
        End If

        If Not String.IsNullOrEmpty(loDebitoInterno.pcTelefonoCliente) Then
            Dim lcTelefono As String = Left("TELÉFONO :" & loDebitoInterno.pcTelefonoCliente, lnMaxCaracteresLinea)

            loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcTelefono)
            lnLineaActual += 1
        End If

        Dim lcLinea As String
        Dim lnCaracteres As Integer
        Dim laLineas() As String = lcInformacionDocumento.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)

        For Each lcLineaTexto As String In laLineas
            lnCaracteres = lcLineaTexto.Length
            Do While (lnCaracteres > 0)
                If lnLineaActual > 12 Then
                    Exit Do
                End If

                lcLinea = Mid(lcLineaTexto, 1, lnMaxCaracteresLinea)
                lcLineaTexto = Mid(lcLineaTexto, lnMaxCaracteresLinea + 1)

                loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcLinea)
                lnLineaActual += 1

                lnCaracteres = lcLineaTexto.Length
            Loop
        Next

        ' The open method sends name, RIF, origin invoice, origin printer and origin date before
        ' the free lines, and any rejection ends the note here.
        mAbrirNotaDeDebito(loParametros)

        If Not plComandoValido Then
            Return False
        End If

        ' As for the invoice, the item dictionary is filled once and reused, with lcComentario1
        ' removed on lines that have no comment.
        loParametros.Clear()
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")

        Dim lnLineaDetalle As Integer
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        For lnLineaDetalle = 0 To loDebitoInterno.paRenglones.Count - 1
            loRenglon = loDebitoInterno.paRenglones(lnLineaDetalle)

            loParametros("lnCantidad") = loRenglon.pnCantidad
            loParametros("lnPrecio") = loRenglon.pnPrecio
            loParametros("lcDescripcion") = loRenglon.pcNombreCorto
            loParametros("lcCodigoImpuesto") = "x"
            loParametros("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            loParametros("llComentariosAntesArticulo") = False
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                loParametros("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                loParametros.Remove("lcComentario1")
            End If

            ' Note items use the "`" command family; the tax slot is found from the percentage the
            ' same way as for invoices.
            mRegistrarArticuloND(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        Next

        ' Same branching as the invoice: discount by percentage, then a surcharge as an amount if
        ' both exist, or a surcharge alone as a percentage.
        If loDebitoInterno.poDescuento.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loDebitoInterno.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoND(loParametros)

            If Not plComandoValido Then
                Return False
            End If

            If loDebitoInterno.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loDebitoInterno.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoND(loParametros)

                If Not plComandoValido Then
                    Return False
                End If
            End If
        ElseIf loDebitoInterno.poRecargo.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorRecargo", loDebitoInterno.poRecargo.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarRecargoND(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        End If

        Dim lcDocumentoGenerado As String = ""

        If Not String.IsNullOrEmpty(loDebitoInterno.mDato("documento_generado", "String")) Then
            ' When the document has a "documento_generado" datum, it is prepared as the comment
            ' "#Documento: …" for the subtotal step.
            lcDocumentoGenerado = "#Documento: " & loDebitoInterno.mDato("documento_generado", "String")
        End If

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        loParametros.Add("lcComentario", lcDocumentoGenerado)

        mImprimirSubTotalND(loParametros)

        If Not plComandoValido Then
            Return False
        End If

        ' Only the first payment entry is used, whatever its totalize flag. With no entries, the
        ' empty form becomes code 01.
        If loDebitoInterno.paFormasPago.Count > 0 Then
            loParametros.Clear()
            loParametros.Add("lnFormaPago", loDebitoInterno.paFormasPago.Item(0).pcForma)
            mAplicarPagoTotalND(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        Else
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalND(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        End If

        ' Nothing is passed because the close method reads no parameters.
        mCerrarNotaDeDebito(Nothing)

        If Not plComandoValido Then
            Return False
        End If

        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") & ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)
        ' Each value below comes from its own S1 read, unlike the invoice's single snapshot. A
        ' failed read gives an empty serial or number, "0000" for the counter (stored as "0001"),
        ' or the PC clock.
        loDebitoInterno.mGuardarImpresoraFiscal(mObtenerSerialImpresora(loParametros))
        loDebitoInterno.mGuardarNumeroFiscal(mObtenerUltimaNotaDebito(loParametros))
        loDebitoInterno.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loParametros)) + 1).ToString("0000"))
        loDebitoInterno.mGuardarFechaFiscal(mObtenerFechaImpresora(loParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    ''' <summary>
    ''' Sends the note header in a fixed order: customer name, RIF, origin invoice, origin printer
    ''' and origin date. Each is a two-letter prefix, "*" and the value, followed by the free lines.
    ''' Values are sent as received, so the caller must cut them to length. Any rejection lowers the
    ''' debit-note flag and returns.
    ''' </summary>
    Public Sub mAbrirNotaDeDebito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeDebito
        Dim laRenglones As New ArrayList
        Dim lcTextoRenglon As String = ""
        Dim lcTextoNumeroRenglon As String = ""
        Dim lnUltimoRenglonIngresado As Integer = -1

        llNotaDeDebitoAbierta = True
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeDebito")
        goServicios.mLog("*******************")

        ' Unlike the invoice, name and RIF are sent even when empty.
        goServicios.mLog("iS*" & loParametros.Item("lcNombreCliente"))
        llComandoValido = loImpresora.SendCmd("iS*" & loParametros.Item("lcNombreCliente"))
        If Not llComandoValido Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        goServicios.mLog("iR*" & loParametros.Item("lcRifCliente"))
        llComandoValido = loImpresora.SendCmd("iR*" & loParametros.Item("lcRifCliente"))
        If Not llComandoValido Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        ' The origin fields are sent in this order, and each one must be accepted before the next
        ' is tried.
        goServicios.mLog("iF*" & loParametros.Item("lcFacturaOrigen"))
        llComandoValido = loImpresora.SendCmd("iF*" & loParametros.Item("lcFacturaOrigen"))
        If Not llComandoValido Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        goServicios.mLog("iI*" & loParametros.Item("lcImpresoraOrigen"))
        llComandoValido = loImpresora.SendCmd("iI*" & loParametros.Item("lcImpresoraOrigen"))
        If Not llComandoValido Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        goServicios.mLog("iD*" & loParametros.Item("lcFechaOrigen"))
        llComandoValido = loImpresora.SendCmd("iD*" & loParametros.Item("lcFechaOrigen"))
        If Not llComandoValido Then
            llNotaDeDebitoAbierta = False
            Return
        End If

        ' The same twelve-slot copy and send loop as the invoice header, so keys 01 up to the
        ' highest present go out numbered from "00".
        For lnRenglon As Integer = 1 To 12
            Dim lcLlaveLinea As String = "lcLinea" & Format(lnRenglon, "00")
            If loParametros.ContainsKey(lcLlaveLinea) Then
                laRenglones.Add(loParametros.Item(lcLlaveLinea))
                lnUltimoRenglonIngresado = lnRenglon
            Else
                laRenglones.Add("")
            End If
        Next

        For lnRenglonImprimir As Integer = 0 To lnUltimoRenglonIngresado
            If (lnRenglonImprimir = lnUltimoRenglonIngresado) Then
                Exit For
            End If

            lcTextoNumeroRenglon = Format(lnRenglonImprimir, "00")
            lcTextoRenglon = mValidarCaracteresAdmitidos(laRenglones(lnRenglonImprimir))
            lcTextoRenglon = mQuitarAcentos(lcTextoRenglon)
            goServicios.mLog("i" & lcTextoNumeroRenglon & lcTextoRenglon)
            llComandoValido = loImpresora.SendCmd("i" & lcTextoNumeroRenglon & lcTextoRenglon)

            If Not llComandoValido Then
                llNotaDeDebitoAbierta = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same validation, half-to-even rounding and fixed-width layout as mRegistrarArticuloFF. The
    ''' command starts with "`" and the slot digit, for example "`1" for slot 1, and comments use
    ''' "B" instead of "@".
    ''' </summary>
    Sub mRegistrarArticuloND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloND
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnPrecio.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String
        Dim laComentarios As New ArrayList
        Dim llComentarioAntes As Boolean = False

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentarioAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        Dim lcCadenaComandoVenta As String

        Dim lnIndiceComentario As Integer = 1
        Dim lcLlaveComentario As String

        Do
            lcLlaveComentario = "lcComentario" & lnIndiceComentario.ToString()
            If loParametros.ContainsKey(lcLlaveComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcLlaveComentario), 40))
            End If
            lnIndiceComentario += 1
        Loop While lnIndiceComentario <= 5

        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Select Case lcCodigoImpuesto
            Case "e"
                ' "e" maps to digit 0, the same digit column 2 of the tax table holds for 0
                ' percent.
                lcCadenaComandoVenta = "`0" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "1"
                lcCadenaComandoVenta = "`1" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "2"
                lcCadenaComandoVenta = "`2" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "3"
                lcCadenaComandoVenta = "`3" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "x"
                Dim lcCodigoImpuestoActual As Char
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' False, True selects column 2, the digits "0" to "3", so a looked-up rate builds
                ' the same "`1"-style prefix as the fixed cases.
                lcCodigoImpuestoActual = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)
                If (lcCodigoImpuestoActual = "x") Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcCadenaComandoVenta = "`" & lcCodigoImpuestoActual & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        ' Leading comments, if requested, go first, and a rejection leaves the item unsent.
        If llComentarioAntes Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("B" & lcComentario)
                llComandoValido = loImpresora.SendCmd("B" & lcComentario)
                If (Not llComandoValido) Then
                    Return
                End If
            Next
        End If

        goServicios.mLog(lcCadenaComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcCadenaComandoVenta)

        If llComandoValido Then
            If Not llComentarioAntes Then
                For Each lcComentario As String In laComentarios
                    goServicios.mLog("B" & lcComentario)
                    llComandoValido = loImpresora.SendCmd("B" & lcComentario)
                    If (Not llComandoValido) Then
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends only the subtotal command; the dictionary argument is not read.
    ''' </summary>
    Sub mImprimirSubTotalND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalND
        goServicios.mLog("3")
        llComandoValido = loImpresora.SendCmd("3")
    End Sub

    ''' <summary>
    ''' Same code parsing and limiting as mAplicarPagoTotalFF; an accepted command clears the
    ''' debit-note flag instead of the invoice flag.
    ''' </summary>
    Sub mAplicarPagoTotalND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalND
        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFormaPago As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPago) Then
                lnFormaPago = CType(lcFormaPago, Integer)
            End If

            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then
                lnFormaPago = 1
            End If
        End If

        Dim lcTextoFormaPago As String = Format(lnFormaPago, "00")
        goServicios.mLog("1" & lcTextoFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcTextoFormaPago)

        If Not llComandoValido Then
            Return
        End If

        llNotaDeDebitoAbierta = False
    End Sub

    ''' <summary>
    ''' Sends the same "199" as the invoice close; the debit-note flag was already cleared by the
    ''' total payment.
    ''' </summary>
    Sub mCerrarNotaDeDebito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeDebito
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")
    End Sub

    ''' <summary>
    ''' Same as mAplicarDescuentoFF, except that the amount uses the price pattern, ten digits under
    ''' the default layout, so 25 goes out as "q-0000002500".
    ''' </summary>
    Public Sub mAplicarDescuentoND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoND
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False

        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        ' The subtotal comes from mImprimirSubTotalND, a bare "3".
        If llAplicarGlobal Then
            Dim loDummy As New Dictionary(Of String, Object)
            mImprimirSubTotalND(loDummy)
        End If

        If Not llComandoValido Then
            Return
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Return
        End If

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcTextoValor)
        End If

        If Not llComandoValido Then
            Return
        End If

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    Sub mEliminarArticuloND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloND
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    ''' <summary>
    ''' The same "k" command the invoice uses, with no arguments.
    ''' </summary>
    Sub mAnularUltimoArticuloND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloND
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    ''' <summary>
    ''' Clears the debit-note flag only when "7" is accepted.
    ''' </summary>
    Sub mAnularNotaDeDebito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeDebito
        goServicios.mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llNotaDeDebitoAbierta = False
        End If
    End Sub

    ' El pago parcial y el recargo usan los mismos comandos que en la nota de crédito.
    Sub mAplicarPagoParcialND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialND
        mAplicarPagoParcialNC(loParametros)
    End Sub

    Public Sub mAplicarRecargoND(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoND
        ' mAplicarRecargoNC prints its subtotal through mImprimirSubTotalNC, which sends the same
        ' bare "3", so the debit note gets the same command sequence.
        mAplicarRecargoNC(loParametros)
    End Sub

    ''' <summary>
    ''' The S1 read returns the whole status, and only the last debit-note number is kept, padded to
    ''' eight digits. Any exception, such as a failed read, gives an empty string.
    ''' </summary>
    Public Function mObtenerUltimaNotaDebito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaDebito
        Try
            Return loImpresora.GetS1PrinterData.LastDebitNoteNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#End Region

#Region "Devolucion"
    ReadOnly Property plPermiteNotaDeCredito() As Boolean Implements giFiscalGenerica.plPermiteNotaDeCredito
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plNotaDeCreditoAbierta() As Boolean Implements gifiscalgenerica.plNotaDeCreditoAbierta
        Get
            Return llNotaDeCreditoAbierta
        End Get
    End Property

    ''' <summary>
    ''' Callers that consult these answers are steered by them. mImprimirDevolucionFiscal itself
    ''' still calls the discount, surcharge and subtotal methods when the document has those values.
    ''' </summary>
    ReadOnly Property plPermiteComentarioArticuloNC() As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloNC
        Get
            Return False
        End Get
    End Property

    ReadOnly Property plPermiteSubTotalNC() As Boolean Implements giFiscalGenerica.plPermiteSubTotalNC
        Get
            Return False
        End Get
    End Property

    ReadOnly Property plPermitePagoParcialNC() As Boolean Implements giFiscalGenerica.plPermitePagoParcialNC
        Get
            Return False
        End Get
    End Property

    ReadOnly Property plPermiteDescuentoGlobalNC() As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalNC
        Get
            Return False
        End Get
    End Property

    ReadOnly Property plPermiteRecargoGlobalNC() As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalNC
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Prints a credit note in the debit note's sequence, using "d"-prefixed items and the NC
    ''' discount, surcharge, subtotal and payment methods. The origin date is parsed with
    ''' ParseExact, so an unreadable date throws FormatException instead of returning False with a
    ''' message.
    ''' </summary>
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal, ByRef lcMensaje As System.String) As Boolean Implements gifiscalgenerica.mImprimirDevolucionFiscal
        Dim loDevolucionInterno As goDocumentoFiscal.strDocumento = loDevolucion.loDocumentoInterno
        Dim loParametros As New Dictionary(Of String, Object)
        Dim lcInformacionDocumento As String = ""

        If CType(loDevolucionInterno.mParametro("plIncluirVendedorAlImprimir", "Boolean"), Boolean) Then
            lcInformacionDocumento = "VENDEDOR :" & loDevolucionInterno.pcCodigoVendedor & "(" & loDevolucionInterno.pcNombreVendedor & ")" & vbCrLf
        End If
        If CType(loDevolucionInterno.mParametro("plIncluirCajeroAlImprimir", "Boolean"), Boolean) Then
            lcInformacionDocumento = lcInformacionDocumento & "CAJERO   :" & loDevolucionInterno.pcCodigoCajero & "(" & loDevolucionInterno.pcNombreCajero & ")" & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDevolucionInterno.mDato("detalle_subtotal", "String")) Then
            lcInformacionDocumento = lcInformacionDocumento & loDevolucionInterno.mDato("detalle_subtotal", "String") & vbCrLf
        End If

        If Not String.IsNullOrEmpty(loDevolucionInterno.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcInformacionDocumento = lcInformacionDocumento & loDevolucionInterno.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        End If

        loParametros.Clear()
        Dim lnLineaActual As Integer = 1
        Dim lnMaxCaracteresLinea As Integer = 40

        ' The literal 40 does the same job as lnMaxCaracteresLinea, keeping name and RIF within
        ' one printed line.
        loParametros.Add("lcNombreCliente", Left(loDevolucionInterno.pcNombreCliente, 40))
        loParametros.Add("lcRifCliente", Left(loDevolucionInterno.pcRifCliente, 40))
        loParametros.Add("lcFacturaOrigen", Left(loDevolucionInterno.paDatos("factura_fiscal_origen"), 15))
        loParametros.Add("lcImpresoraOrigen", Left(loDevolucionInterno.paDatos("impresora_origen"), 36))

        Dim lcDateFactura As String = Left(loDevolucionInterno.paDatos("fecha_fiscal_origen"), 8)
        ' The first eight characters of the stored fiscal date must be yyyyMMdd; they are
        ' rewritten as dd-MM-yyyy for the header.
        Dim ldFechaFactura As Date = Date.ParseExact(lcDateFactura, "yyyyMMdd", Globalization.CultureInfo.CurrentCulture)
        loParametros.Add("lcFechaOrigen", ldFechaFactura.ToString("dd-MM-yyyy"))

        If Not String.IsNullOrEmpty(loDevolucionInterno.pcDireccionCliente) Then
            Dim lcDireccionClienteLinea1 As String = Left("DIRECCIÓN:" & loDevolucionInterno.pcDireccionCliente, lnMaxCaracteresLinea)
            Dim lcDireccionClienteLinea2 As String = Mid("DIRECCIÓN:" & loDevolucionInterno.pcDireccionCliente, lnMaxCaracteresLinea + 1, lnMaxCaracteresLinea - "          ".Length).Trim

            loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcDireccionClienteLinea1)
            lnLineaActual += 1

            If lcDireccionClienteLinea2.Length > 0 Then
                loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), "          " & lcDireccionClienteLinea2)
                lnLineaActual += 1
            End If
        End If

        If Not String.IsNullOrEmpty(loDevolucionInterno.pcTelefonoCliente) Then
            Dim lcTelefono As String = Left("TELÉFONO :" & loDevolucionInterno.pcTelefonoCliente, lnMaxCaracteresLinea)

            loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcTelefono)
            lnLineaActual += 1
        End If

        Dim lcLinea As String
        Dim lnCaracteres As Integer
        Dim laLineas() As String = lcInformacionDocumento.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)

        For Each lcLineaTexto As String In laLineas
            lnCaracteres = lcLineaTexto.Length
            Do While (lnCaracteres > 0)
                If lnLineaActual > 12 Then
                    Exit Do
                End If

                lcLinea = Mid(lcLineaTexto, 1, lnMaxCaracteresLinea)
                lcLineaTexto = Mid(lcLineaTexto, lnMaxCaracteresLinea + 1)

                loParametros.Add("lcLinea" & Format(lnLineaActual, "00"), lcLinea)
                lnLineaActual += 1

                lnCaracteres = lcLineaTexto.Length
            Loop
        Next

        ' The open method sends the five header fields and then the free lines, and any rejection
        ' returns False here.
        mAbrirNotaDeCredito(loParametros)

        If Not plComandoValido Then
            Return False
        End If

        loParametros.Clear()
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")

        Dim lnLineaDetalle As Integer
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        For lnLineaDetalle = 0 To loDevolucionInterno.paRenglones.Count - 1
            loRenglon = loDevolucionInterno.paRenglones(lnLineaDetalle)

            loParametros("lnCantidad") = loRenglon.pnCantidad
            loParametros("lnPrecio") = loRenglon.pnPrecio
            loParametros("lcDescripcion") = loRenglon.pcNombreCorto
            loParametros("lcCodigoImpuesto") = "x"
            loParametros("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            loParametros("llComentariosAntesArticulo") = False
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                loParametros("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                loParametros.Remove("lcComentario1")
            End If

            ' Each line goes out as "d", the slot digit, price, quantity and description; a 0
            ' percent line starts with "d0".
            mRegistrarArticuloNC(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        Next

        ' Discount and surcharge follow the same branching as the invoice and the debit note.
        If loDevolucionInterno.poDescuento.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loDevolucionInterno.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoNC(loParametros)

            If Not plComandoValido Then
                Return False
            End If

            If loDevolucionInterno.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loDevolucionInterno.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loParametros)

                If Not plComandoValido Then
                    Return False
                End If
            End If
        ElseIf loDevolucionInterno.poRecargo.pnMonto > 0 Then
            loParametros.Clear()
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorRecargo", loDevolucionInterno.poRecargo.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarRecargoNC(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        End If

        Dim lcDocumentoGenerado As String = ""

        If Not String.IsNullOrEmpty(loDevolucionInterno.mDato("documento_generado", "String")) Then
            lcDocumentoGenerado = "#Documento: " & loDevolucionInterno.mDato("documento_generado", "String")
        End If

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        loParametros.Add("lcComentario", lcDocumentoGenerado)

        mImprimirSubTotalNC(loParametros)

        If Not plComandoValido Then
            Return False
        End If

        ' Only the first payment entry's form is used; without entries the empty string becomes
        ' form 01.
        If loDevolucionInterno.paFormasPago.Count > 0 Then
            loParametros.Clear()
            loParametros.Add("lnFormaPago", loDevolucionInterno.paFormasPago.Item(0).pcForma)
            mAplicarPagoTotalNC(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        Else
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalNC(loParametros)

            If Not plComandoValido Then
                Return False
            End If
        End If

        mCerrarNotaDeCredito(Nothing)

        If Not plComandoValido Then
            Return False
        End If

        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") & ".txt"
        Dim lcDirectorioTemporal As String = goConfiguracion.mObtenerCarpetaTemporal()

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcDirectorioTemporal)
        loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)
        ' Four separate S1 reads, each with its own fallback, fill the serial, last credit-note
        ' number, next Z number and printer clock.
        loDevolucionInterno.mGuardarImpresoraFiscal(mObtenerSerialImpresora(loParametros))
        loDevolucionInterno.mGuardarNumeroFiscal(mObtenerUltimaNotaCredito(loParametros))
        loDevolucionInterno.mGuardarCierreZFiscal((CInt(mObtenerUltimoCierreDia(loParametros)) + 1).ToString("0000"))
        loDevolucionInterno.mGuardarFechaFiscal(mObtenerFechaImpresora(loParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True
    End Function

    ''' <summary>
    ''' Same header sequence and failure handling as mAbrirNotaDeDebito, tracking
    ''' llNotaDeCreditoAbierta instead.
    ''' </summary>
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito
        Dim laRenglones As New ArrayList
        Dim lcTextoRenglon As String = ""
        Dim lcTextoNumeroRenglon As String = ""
        Dim lnUltimoRenglonIngresado As Integer = -1

        llNotaDeCreditoAbierta = True
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirNotaDeCredito")
        goServicios.mLog("*******************")

        goServicios.mLog("iS*" & loParametros.Item("lcNombreCliente"))
        llComandoValido = loImpresora.SendCmd("iS*" & loParametros.Item("lcNombreCliente"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog("iR*" & loParametros.Item("lcRifCliente"))
        llComandoValido = loImpresora.SendCmd("iR*" & loParametros.Item("lcRifCliente"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog("iF*" & loParametros.Item("lcFacturaOrigen"))
        llComandoValido = loImpresora.SendCmd("iF*" & loParametros.Item("lcFacturaOrigen"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog("iI*" & loParametros.Item("lcImpresoraOrigen"))
        llComandoValido = loImpresora.SendCmd("iI*" & loParametros.Item("lcImpresoraOrigen"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        goServicios.mLog("iD*" & loParametros.Item("lcFechaOrigen"))
        llComandoValido = loImpresora.SendCmd("iD*" & loParametros.Item("lcFechaOrigen"))
        If Not llComandoValido Then
            llNotaDeCreditoAbierta = False
            Return
        End If

        For lnRenglon As Integer = 1 To 12
            Dim lcLlaveLinea As String = "lcLinea" & Format(lnRenglon, "00")
            If loParametros.ContainsKey(lcLlaveLinea) Then
                laRenglones.Add(loParametros.Item(lcLlaveLinea))
                lnUltimoRenglonIngresado = lnRenglon
            Else
                laRenglones.Add("")
            End If
        Next

        For lnRenglonImprimir As Integer = 0 To lnUltimoRenglonIngresado
            If (lnRenglonImprimir = lnUltimoRenglonIngresado) Then
                Exit For
            End If

            lcTextoNumeroRenglon = Format(lnRenglonImprimir, "00")
            lcTextoRenglon = mValidarCaracteresAdmitidos(laRenglones(lnRenglonImprimir))
            lcTextoRenglon = mQuitarAcentos(lcTextoRenglon)
            goServicios.mLog("i" & lcTextoNumeroRenglon & lcTextoRenglon)
            llComandoValido = loImpresora.SendCmd("i" & lcTextoNumeroRenglon & lcTextoRenglon)

            If Not llComandoValido Then
                llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same checks and layout as the other item methods, with the "d" family and "@" comments.
    ''' Price 12.5 and quantity 2 at a slot-2 rate give "d2", "0000001250", "00002000" and the
    ''' padded description.
    ''' </summary>
    Sub mRegistrarArticuloNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC
        Dim lnPrecio As Decimal = loParametros.Item("lnPrecio")
        Dim lnCantidad As Decimal = loParametros.Item("lnCantidad")
        Dim lcCodigoImpuesto As String = Trim(loParametros.Item("lcCodigoImpuesto")).ToLower
        Dim lcDescripcion As String = mValidarCaracteresAdmitidos(loParametros.Item("lcDescripcion"))

        If (lnPrecio > ln_PU_Maximo) Then
            Throw New Exception("El precio máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; precio indicado: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnPrecio < 0) Then
            Throw New Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString())
        End If

        If (lnCantidad > ln_CantidadMaxima) Then
            Throw New Exception("La cantidad máxima para un artículo es de " & ln_CantidadMaxima.ToString("0,000.00") & "; cantidad indicada: " & lnPrecio.ToString("0,000.00"))
        End If

        If (lnCantidad < 0) Then
            Throw New Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnPrecio.ToString())
        End If

        If (lnPrecio * lnCantidad > ln_PU_Maximo) Then
            Throw New Exception("El monto total (cantidad x precio) máximo para un artículo es de " & ln_PU_Maximo.ToString("0,000.00") & "; monto indicado: " & (lnPrecio * lnCantidad).ToString("0,000.00"))
        End If

        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcTextoPrecio As String
        Dim lcTextoCantidad As String
        Dim laComentarios As New ArrayList
        Dim llComentarioAntes As Boolean = False

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentarioAntes = loParametros.Item("llComentariosAntesArticulo")
        End If

        Dim lcCadenaComandoVenta As String

        Dim lnIndiceComentario As Integer = 1
        Dim lcLlaveComentario As String

        Do
            lcLlaveComentario = "lcComentario" & lnIndiceComentario.ToString()
            If loParametros.ContainsKey(lcLlaveComentario) Then
                laComentarios.Add(Left(loParametros.Item(lcLlaveComentario), 40))
            End If
            lnIndiceComentario += 1
        Loop While lnIndiceComentario <= 5

        lcTextoPrecio = Format(lnPrecio, lc_Formato_PU).Replace(".", "")
        lcTextoCantidad = Format(lnCantidad, lc_FormatoCantidad).Replace(".", "")

        lcDescripcion = Left(lcDescripcion & Space(KC_LONGITUD_MAXIMA_ARTICULO), KC_LONGITUD_MAXIMA_ARTICULO)

        Select Case lcCodigoImpuesto
            Case "e"
                lcCadenaComandoVenta = "d0" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "1"
                lcCadenaComandoVenta = "d1" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "2"
                lcCadenaComandoVenta = "d2" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "3"
                lcCadenaComandoVenta = "d3" & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case "x"
                Dim lcCodigoImpuestoActual As Char
                Dim lnPorcentajeImpuesto As Decimal = loParametros.Item("lnPorcentajeImpuesto")
                ' Column 2 of the tax table supplies the digit after "d", the same column the
                ' debit note uses after "`".
                lcCodigoImpuestoActual = mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)
                If (lcCodigoImpuestoActual = "x") Then
                    Throw New Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " + lnPorcentajeImpuesto.ToString())
                End If

                lcCadenaComandoVenta = "d" & lcCodigoImpuestoActual & lcTextoPrecio & lcTextoCantidad & lcDescripcion
            Case Else
                Throw New Exception("El código de impuesto indicado no es válido; impuesto indicado: " + lcCodigoImpuesto)
        End Select

        If llComentarioAntes Then
            For Each lcComentario As String In laComentarios
                goServicios.mLog("@" & lcComentario)
                llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                If (Not llComandoValido) Then
                    Return
                End If
            Next
        End If

        goServicios.mLog(lcCadenaComandoVenta)
        llComandoValido = loImpresora.SendCmd(lcCadenaComandoVenta)

        If llComandoValido Then
            If Not llComentarioAntes Then
                For Each lcComentario As String In laComentarios
                    goServicios.mLog("@" & lcComentario)
                    llComandoValido = loImpresora.SendCmd("@" & lcComentario)
                    If (Not llComandoValido) Then
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    Sub mEliminarArticuloNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New Exception("FALTA PROGRAMAR!!!")
    End Sub

    Sub mAnularUltimoArticuloNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC
        goServicios.mLog("k")
        llComandoValido = loImpresora.SendCmd("k")
    End Sub

    Sub mAnularNotaDeCredito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        goServicios.mLog("7")
        llComandoValido = loImpresora.SendCmd("7")
        If llComandoValido Then
            llNotaDeCreditoAbierta = False
        End If
    End Sub

    ''' <summary>
    ''' Sends only "3"; the dictionary is not read.
    ''' </summary>
    Sub mImprimirSubTotalNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalNC
        goServicios.mLog("3")
        llComandoValido = loImpresora.SendCmd("3")
    End Sub

    ''' <summary>
    ''' Partial payment for notes formats the amount with the price pattern, so 150.75 goes out as
    ''' "0000015075" under the default layout. Under "14+2" it widens with the price pattern rather
    ''' than with lcFormato_FormaPago.
    ''' </summary>
    Sub mAplicarPagoParcialNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC
        Dim lnMontoPago As Decimal = loParametros.Item("lnMontoPago")

        lnMontoPago = Math.Round(lnMontoPago, 2)

        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = loParametros.Item("lnFormaPago")
            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then
                lnFormaPago = 1
            End If
        End If

        Dim lcTextoFormaPago As String = Format(lnFormaPago, "00")
        Dim lcMonto As String = Format(lnMontoPago, lc_Formato_PU).Replace(".", "")
        goServicios.mLog("2" & lcTextoFormaPago & lcMonto)
        llComandoValido = loImpresora.SendCmd("2" & lcTextoFormaPago & lcMonto)
    End Sub

    ''' <summary>
    ''' Same parsing as the other total payment methods; an accepted command clears
    ''' llNotaDeCreditoAbierta.
    ''' </summary>
    Sub mAplicarPagoTotalNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC
        Dim lnFormaPago As Integer = 1

        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFormaPago As String = loParametros.Item("lnFormaPago")
            If reEntero.IsMatch(lcFormaPago) Then
                lnFormaPago = CType(lcFormaPago, Integer)
            End If

            If lnFormaPago < KN_FORMA_PAGO_MINIMA OrElse lnFormaPago > KN_FORMA_PAGO_MAXIMA Then
                lnFormaPago = 1
            End If
        End If

        Dim lcTextoFormaPago As String = Format(lnFormaPago, "00")
        goServicios.mLog("1" & lcTextoFormaPago)
        llComandoValido = loImpresora.SendCmd("1" & lcTextoFormaPago)

        If Not llComandoValido Then
            Return
        End If

        llNotaDeCreditoAbierta = False
    End Sub

    ''' <summary>
    ''' "199" with no arguments; the credit-note flag was already cleared by the total payment.
    ''' </summary>
    Sub mCerrarNotaDeCredito(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito
        goServicios.mLog("199")
        llComandoValido = loImpresora.SendCmd("199")
    End Sub

    ''' <summary>
    ''' Same checks and command text as mAplicarDescuentoND, with its subtotal from
    ''' mImprimirSubTotalNC.
    ''' </summary>
    Public Sub mAplicarDescuentoNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False

        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorDescuento As Decimal = loParametros.Item("lnValorDescuento")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            If (lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D) Then
                Throw New Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        Else
            If (lnValorDescuento < 0 OrElse lnValorDescuento > ln_PU_Maximo) Then
                Throw New Exception("El monto de descuento debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " + lnValorDescuento.ToString("0,000.00"))
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)

        If llAplicarGlobal Then
            Dim loDummy As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loDummy)
        End If

        If Not llComandoValido Then
            Return
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Return
        End If

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorDescuento, "00.00").Replace(".", "")
            goServicios.mLog("p-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p-" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorDescuento, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q-" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q-" & lcTextoValor)
        End If

        If Not llComandoValido Then
            Return
        End If

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Surcharge counterpart of mAplicarDescuentoNC. The amount uses the price pattern, so 40 goes
    ''' out as "q+0000004000" under the default layout.
    ''' </summary>
    Public Sub mAplicarRecargoNC(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False

        Dim llEsPorcentaje As Boolean = loParametros.Item("llEsPorcentaje")
        Dim lnValorRecargo As Decimal = loParametros.Item("lnValorRecargo")
        Dim lcTextoValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = loParametros.Item("llAplicarGlobal")
        End If

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = loParametros.Item("llComentarioAntes")
        End If

        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(loParametros.Item("lcComentario"))
        End If

        If llEsPorcentaje Then
            If (lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D) Then
                Throw New Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " + lnValorRecargo.ToString())
            End If
        Else
            If (lnValorRecargo < 0 OrElse lnValorRecargo > ln_PU_Maximo) Then
                Throw New Exception("El monto de recargo debe estar en el rango de 0.00 a " & ln_PU_Maximo.ToString("0,000.00") & "; Monto indicado: " + lnValorRecargo.ToString("0,000.00"))
            End If
        End If

        lnValorRecargo = Math.Round(lnValorRecargo, 2)

        If llAplicarGlobal Then
            Dim loDummy As New Dictionary(Of String, Object)
            mImprimirSubTotalNC(loDummy)
        End If

        If Not llComandoValido Then
            Return
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If

        If Not llComandoValido Then
            Return
        End If

        If llEsPorcentaje Then
            lcTextoValor = Format(lnValorRecargo, "00.00").Replace(".", "")
            goServicios.mLog("p+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("p+" & lcTextoValor)
        Else
            lcTextoValor = Format(lnValorRecargo, lc_Formato_PU).Replace(".", "")
            goServicios.mLog("q+" & lcTextoValor)
            llComandoValido = loImpresora.SendCmd("q+" & lcTextoValor)
        End If

        If Not llComandoValido Then
            Return
        End If

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            goServicios.mLog("@" & Left(lcComentario, 40))
            llComandoValido = loImpresora.SendCmd("@" & Left(lcComentario, 40))
        End If
    End Sub

#End Region

#Region "Documento nofiscal"
    ''' <summary>
    ''' No separate open command is sent; the first text line is the open step. The document is
    ''' marked open only if that line was accepted.
    ''' </summary>
    Public Sub mAbrirDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        goServicios.mLog("*******************")
        goServicios.mLog("mAbrirDocumentoNoFiscal")
        goServicios.mLog("*******************")

        mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
        If llComandoValido Then
            llDocumentoNoFiscalAbierto = True
        End If
    End Sub

    ''' <summary>
    ''' Sends one line as "8", the indicator "0", a one-character line style and the filtered text.
    ''' Nothing is sent when plConexionAbierta is False.
    ''' </summary>
    Public Sub mImprimirTextoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal
        If Not plConexionAbierta Then
            Return
        End If

        Dim lcIndicadorCierre As String = "0"
        Dim lcTipoLinea As String = "0"

        ' lcFormato picks the style: "n", "c", "nc", "e" and "d" map to "*", "!", "¡", ">" and
        ' "$". A missing key or any other value uses "0".
        If loParametros.ContainsKey("lcFormato") Then
            Select Case Trim(loParametros.Item("lcFormato"))
                Case Is = "n"
                    lcTipoLinea = "*"
                Case Is = "c"
                    lcTipoLinea = "!"
                Case Is = "nc"
                    lcTipoLinea = "¡"
                Case Is = "e"
                    lcTipoLinea = ">"
                Case Is = "d"
                    lcTipoLinea = "$"
                Case Else
                    lcTipoLinea = "0"
            End Select
        End If

        ' The text is filtered so that only characters in the printable range, or their
        ' replacements, reach the line.
        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal)
        goServicios.mLog("8" & lcIndicadorCierre & lcTipoLinea & lcTextoNoFiscal)
        llComandoValido = loImpresora.SendCmd("8" & lcIndicadorCierre & lcTipoLinea & lcTextoNoFiscal)
    End Sub

    ''' <summary>
    ''' Sends the last line of a non-fiscal document; the open flag is cleared only on acceptance,
    ''' so a failed close leaves the document marked open.
    ''' </summary>
    Public Sub mCerrarDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal
        If Not plConexionAbierta Then
            Return
        End If

        ' The closing line differs from mImprimirTextoNoFiscal only in this "1" after the "8".
        Dim lcIndicadorCierre As String = "1"
        ' The same style mapping as mImprimirTextoNoFiscal applies to the closing line.
        Dim lcTipoLinea As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            Select Case Trim(loParametros.Item("lcFormato"))
                Case Is = "n"
                    lcTipoLinea = "*"
                Case Is = "c"
                    lcTipoLinea = "!"
                Case Is = "nc"
                    lcTipoLinea = "¡"
                Case Is = "e"
                    lcTipoLinea = ">"
                Case Is = "d"
                    lcTipoLinea = "$"
                Case Else
                    lcTipoLinea = "0"
            End Select
        End If

        lcTextoNoFiscal = mValidarCaracteresAdmitidos(lcTextoNoFiscal)
        goServicios.mLog("8" & lcIndicadorCierre & lcTipoLinea & lcTextoNoFiscal)
        llComandoValido = loImpresora.SendCmd("8" & lcIndicadorCierre & lcTipoLinea & lcTextoNoFiscal)
        If llComandoValido Then
            llDocumentoNoFiscalAbierto = False
        End If
    End Sub
#End Region

#Region "Reportes"
    ReadOnly Property plPermiteLeerCierreX() As Boolean Implements giFiscalGenerica.plPermiteLeerCierreX
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteLeerCierreZ() As Boolean Implements giFiscalGenerica.plPermiteLeerCierreZ
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A detailed report uses "0" and a summary "1", so a detailed X report is "I0X". Both keys
    ''' must be present. The results of these sends are not stored in llComandoValido.
    ''' </summary>
    Public Sub mImprimirCierreX(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
        Dim llCierreDetallado As Boolean = loParametros.Item("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros.Item("llBorrarLuegoDeImprimir")
        Dim lcTipoReporte As String

        If (llCierreDetallado) Then
            lcTipoReporte = "0"
        Else
            lcTipoReporte = "1"
        End If

        loImpresora.SendCmd("I" & lcTipoReporte & "X")

        If (llBorrarLuegoDeImprimir) Then
            ' The second command is sent whether or not the first was accepted.
            loImpresora.SendCmd("X1X")
        End If
    End Sub

    ''' <summary>
    ''' Same structure as mImprimirCierreX, sending "I0Z" or "I1Z" and then "X1Z" when requested;
    ''' both dictionary keys are required.
    ''' </summary>
    Public Sub mImprimirCierreZ(ByRef loParametros As System.Collections.Generic.Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ
        Dim llCierreDetallado As Boolean = loParametros.Item("llCierreDetallado")
        Dim llBorrarLuegoDeImprimir As Boolean = loParametros.Item("llBorrarLuegoDeImprimir")
        Dim lcTipoReporte As String

        If (llCierreDetallado) Then
            lcTipoReporte = "0"
        Else
            lcTipoReporte = "1"
        End If

        loImpresora.SendCmd("I" & lcTipoReporte & "Z")

        If (llBorrarLuegoDeImprimir) Then
            loImpresora.SendCmd("X1Z")
        End If
    End Sub

    ReadOnly Property plPermiteImprimirReporteFechaCierreX() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteFechaCierreX
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteImprimirReporteFechaCierreZ() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteFechaCierreZ
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteImprimirReporteNumeroCierreX() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteNumeroCierreX
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteImprimirReporteNumeroCierreZ() As Boolean Implements giFiscalGenerica.plPermiteImprimirReporteNumeroCierreZ
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteLeerReporteFechaCierreX() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteFechaCierreX
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteLeerReporteFechaCierreZ() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteFechaCierreZ
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteLeerReporteNumeroCierreX() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteNumeroCierreX
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteLeerReporteNumeroCierreZ() As Boolean Implements giFiscalGenerica.plPermiteLeerReporteNumeroCierreZ
        Get
            Return True
        End Get
    End Property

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

#Region "Reimpresión"
    ReadOnly Property plPermiteReimprimirFacturaFiscal() As Boolean Implements giFiscalGenerica.plPermiteReimprimirFacturaFiscal
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteReimprimirNotaCredito() As Boolean Implements giFiscalGenerica.plPermiteReimprimirNotaCredito
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteReimprimirDocumentoNoFiscal() As Boolean Implements giFiscalGenerica.plPermiteReimprimirDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteReimprimirCierreX() As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreX
        Get
            Return False
        End Get
    End Property

    ReadOnly Property plPermiteReimprimirCierreZ() As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreZ
        Get
            Return True
        End Get
    End Property

    ReadOnly Property plPermiteReimprimirReporteCierre() As Boolean Implements giFiscalGenerica.plPermiteReimprimirReporteCierre
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each date becomes a literal "0" followed by the two-digit year, month and day, seven
    ''' characters in all, so the command is "Rf" followed by fourteen characters. Both keys must
    ''' hold Date values.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
        Dim ldDesde As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHasta As Date = loParametros.Item("ldHastaFecha")

        Dim lcDesdeReporte As String = ldDesde.ToString("0yyMMdd")
        Dim lcHastaReporte As String = ldHasta.ToString("0yyMMdd")

        Dim lcComando As String = "Rf" & lcDesdeReporte & lcHastaReporte

        loImpresora.SendCmd(lcComando)
    End Sub

    ''' <summary>
    ''' Invoice numbers must be exactly seven digits. An eight-digit value with a leading zero is
    ''' accepted by dropping that zero, so "00012345" becomes "0012345", while "10012345" or "123"
    ''' throw before anything is sent.
    ''' </summary>
    Public Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero
        Dim lcDesdeFactura As String = CStr(loParametros.Item("lcDesdeFactura")).Trim
        Dim lcHastaFactura As String = CStr(loParametros.Item("lcHastaFactura")).Trim

        'Si vienen 8 dígitos, convertir a 7.
        If System.Text.RegularExpressions.Regex.IsMatch(lcDesdeFactura, "^0[0-9]{7}$") Then
            lcDesdeFactura = Right(lcDesdeFactura, 7)
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(lcHastaFactura, "^0[0-9]{7}$") Then
            lcHastaFactura = Right(lcHastaFactura, 7)
        End If

        If Not System.Text.RegularExpressions.Regex.IsMatch(lcDesdeFactura, "^[0-9]{7}$") Then
            Throw New System.Exception("El parámetro 'Factura de Inicio' debe tener exactamente 7 dígitos: '" & lcDesdeFactura & "'.")
        End If

        If Not System.Text.RegularExpressions.Regex.IsMatch(lcHastaFactura, "^[0-9]{7}$") Then
            Throw New System.Exception("El parámetro 'Factura de Fin' debe tener exactamente 7 dígitos: '" & lcHastaFactura & "'.")
        End If

        ' The command is "RF" with the two seven-digit numbers joined, sixteen characters in all.
        loImpresora.SendCmd("RF" & lcDesdeFactura & lcHastaFactura)
    End Sub

    ''' <summary>
    ''' Same date encoding as mReimprimirFacturaFiscalFecha, with the "Rc" prefix.
    ''' </summary>
    Public Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
        Dim ldDesde As Date = loParametros.Item("ldDesdeFecha")
        Dim ldHasta As Date = loParametros.Item("ldHastaFecha")

        Dim lcDesdeReporte As String = ldDesde.ToString("0yyMMdd")
        Dim lcHastaReporte As String = ldHasta.ToString("0yyMMdd")

        Dim lcComando As String = "Rc" & lcDesdeReporte & lcHastaReporte

        loImpresora.SendCmd(lcComando)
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

#Region "Metodos"
    ''' <summary>
    ''' Reads the current closure counter and passes it as decimal text to mLeerCierreDiaPorNumero,
    ''' so the latest Z is read again from printer memory.
    ''' </summary>
    Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia
        Dim loDatosCierre As New goDatosCierre
        Dim lnNumeroCierre As Integer = loImpresora.GetS1PrinterData().DailyClosureCounter

        Return mLeerCierreDiaPorNumero(lnNumeroCierre.ToString())
    End Function

    ''' <summary>
    ''' Downloads the Z report for one closure number into a temporary file and parses its text
    ''' lines into a goDatosCierre. The first FECHA line gives date and time, and labelled lines add
    ''' to the cash, card, cheque, exempt, VAT, credit-note and adjustment totals. ULT. and # lines
    ''' give the last numbers and counts. An empty download yields only the bracketed number and the
    ''' PC clock.
    ''' </summary>
    Function mLeerCierreDiaPorNumero(ByVal lcNumeroCierreZ As System.String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero
        Dim loDatosCierre As New goDatosCierre
        ' The base name is the temporary folder, "~" and the first ten characters of an upper-case
        ' GUID, so each read writes its own file.
        Dim lcArchivoTemporalBase As String = goConfiguracion.mObtenerCarpetaTemporal() & "/" & "~" & Guid.NewGuid().ToString("N").ToUpper.Substring(0, 10)
        Dim lcArchivoTemporalZ1 As String = lcArchivoTemporalBase & "-Z1.txt"

        ' Report amounts are parsed with es-VE conventions, comma for decimals and period for
        ' thousands, so "1.234,50" reads as 1234.50.
        Dim loCultureEs As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("es-VE")


        Dim loS1PrinterData As S1PrinterData = loImpresora.GetS1PrinterData()
        ' The machine number comes from a separate S1 read made before the report download.
        loDatosCierre.pcImpresora = loS1PrinterData.RegisteredMachineNumber

        ' The closure number is normalised twice: to four characters for the stored document id
        ' and to seven for the command. "58" gives "0058" and "0000058"; longer text keeps its
        ' first characters.
        If lcNumeroCierreZ.Length > 4 Then
            loDatosCierre.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loDatosCierre.pcDocumento = Right("0000" & lcNumeroCierreZ, 4)
        End If

        If lcNumeroCierreZ.Length > 7 Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            lcNumeroCierreZ = Right("0000000" & lcNumeroCierreZ, 7)
        End If

        ' The same number is used as start and end, so the range holds one closure:
        ' "U4Z00000580000058".
        Dim lcComandoZ1 As String = "U4Z" & lcNumeroCierreZ & lcNumeroCierreZ
        loImpresora.UploadReportCmd(lcComandoZ1, lcArchivoTemporalZ1)

        ' The file is read whole and deleted right away, so nothing is left behind once the read
        ' succeeds.
        Dim lcContenidoReporteZ1 As String = My.Computer.FileSystem.ReadAllText(lcArchivoTemporalZ1)
        System.IO.File.Delete(lcArchivoTemporalZ1)
        ' LF characters are removed and the text is split on CR, so a CRLF-terminated report gives
        ' one entry per line.
        lcContenidoReporteZ1 = lcContenidoReporteZ1.Replace(vbLf, "")

        ' Fewer than three characters counts as no report; the number is returned wrapped in
        ' brackets and the date falls back to the PC clock.
        If String.IsNullOrWhiteSpace(lcContenidoReporteZ1) OrElse lcContenidoReporteZ1.Length < 3 Then
            loDatosCierre.pcDocumento = "[" & loDatosCierre.pcDocumento & "]"
            loDatosCierre.pdFecha = DateTime.Now
            Return loDatosCierre
        End If

        Dim laLineas() As String = lcContenidoReporteZ1.Split(New Char() {vbCr})
        Dim llEncontrarFecha As Boolean = True
        Dim lcMonto As String

        For Each lcLinea As String In laLineas
            ' The date field is characters 8 to 17, with day in positions 1–2, month in 4–5 and
            ' year in the last four; the time is the last five characters of the line, hours then
            ' minutes. Only the first FECHA line is used because the flag is cleared, and later
            ' ones match no branch.
            If llEncontrarFecha AndAlso lcLinea.StartsWith("FECHA", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, 8, 10)

                Dim lnAnno As Integer = Integer.Parse(Right(lcMonto, 4))
                Dim lnMes As Integer = Integer.Parse(Mid(lcMonto, 4, 2))
                Dim lnDia As Integer = Integer.Parse(Left(lcMonto, 2))

                lcMonto = Right(lcLinea, 5)

                Dim lnHora As Integer = Integer.Parse(Left(lcMonto, 2))
                Dim lnMinutos As Integer = Integer.Parse(Right(lcMonto, 2))

                loDatosCierre.pdFecha = New DateTime(lnAnno, lnMes, lnDia, lnHora, lnMinutos, 0)
                llEncontrarFecha = False
            ElseIf lcLinea.StartsWith("EFECTIVO", StringComparison.InvariantCultureIgnoreCase) Then
                ' Mid is 1-based, so LastIndexOf plus 2 starts just after the last space; in
                ' "EFECTIVO    1.234,50" the amount taken is "1.234,50". Amount lines add with +=,
                ' so repeated labels sum.
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnBrutoEfectivo += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("DEBITO", StringComparison.InvariantCultureIgnoreCase) OrElse
                   lcLinea.StartsWith("CREDITO", StringComparison.InvariantCultureIgnoreCase) OrElse
                   lcLinea.StartsWith("TARJETA", StringComparison.InvariantCultureIgnoreCase) Then
                ' Lines starting with DEBITO, CREDITO or TARJETA all add to pnBrutoTarjeta.
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnBrutoTarjeta += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("CHEQUE", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnBrutoCheque += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnFactura_Exento += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("TTL IVA VTA", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' "TTL IVA VTA", "TTL NC" and "TTL IVA NC" don't collide, because each prefix is
                ' compared from the start of the line.
                loDatosCierre.pnFactura_Iva += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("ULT.FACTURA", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' Last-number fields and the two counts are overwritten rather than summed, so the
                ' last matching line wins.
                loDatosCierre.pcFactura_Ultima = lcMonto
            ElseIf lcLinea.StartsWith("#FACD", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnFactura_Cantidad = Integer.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("TTL NC", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnNcr_Bruto += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("TTL IVA NC", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnNcr_Iva += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("ULT.NOTA.CREDITO", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pcNcr_Ultima = lcMonto
            ElseIf lcLinea.StartsWith("#NCD", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnNcr_Cantidad = Integer.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("AJ.EXENTO", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                ' Both exempt and taxable-base adjustments add to pnDescuento; only the AJ.IVA
                ' line goes to the separate VAT adjustment.
                loDatosCierre.pnDescuento += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("AJ.BI", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnDescuento += Decimal.Parse(lcMonto, loCultureEs)
            ElseIf lcLinea.StartsWith("AJ.IVA", StringComparison.InvariantCultureIgnoreCase) Then
                lcMonto = Mid(lcLinea, lcLinea.LastIndexOf(" "c) + 2)
                loDatosCierre.pnIvaDescuento += Decimal.Parse(lcMonto, loCultureEs)
            End If
        Next

        Return loDatosCierre
    End Function

    ''' <summary>
    ''' Stores the port and connects through the same path as mConectarImpresoraAuto, so a later
    ''' automatic call reuses this port.
    ''' </summary>
    Public Function mConectarImpresora(ByVal lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        pcPuertoImpresora = lcPuerto
        Return mConectarImpresoraAuto()
    End Function

    Public Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto
        ' Without a configured port no DLL call is made.
        If String.IsNullOrWhiteSpace(pcPuertoImpresora) Then
            Return False
        End If

        Try
            ' Any port the DLL still holds is closed first, so repeated calls start from a closed
            ' port. The DLL's reply is only written to the console.
            Console.WriteLine("PFcierrapuerto: .{0}.", Marshal.PtrToStringAnsi(goPnp.PFcierrapuerto()))

            ' Only the digits reach the DLL: "COM3" becomes "3" and "COM10" becomes "10".
            Dim lcPuerto As String = reLimpiarPuerto.Replace(pcPuertoImpresora, "")
            Dim retorno As String = Marshal.PtrToStringAnsi(goPnp.PFabrepuerto(lcPuerto))

            ' Success means the DLL answered exactly "OK", the same text as KC_RESULTADO_OK. Any
            ' other reply, such as "ER", "NP" or "TO", counts as failure.
            Return (retorno = "OK")
        Catch exc As Exception
            ' Exceptions, including a missing DLL, are shown in a message box and reported as
            ' False.
            MsgBox(exc.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors while closing are caught, so disconnecting a port that was never opened doesn't
    ''' throw.
    ''' </summary>
    Public Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
        Try
            goPnp.PFcierrapuerto()
            Return
        Catch exc As Exception
            Return
        End Try
    End Sub

    Public Sub mAvanzarPapel(ByVal lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel

    End Sub

    Public Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel

    End Sub

    Public Sub mAbrirGaveta(ByVal lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta

    End Sub

    ''' <summary>
    ''' Reconnects, asks the DLL to cancel the current document with the arguments "C" and "0", then
    ''' prints a two-line non-fiscal slip. Errors in the first part go to the console. The slip
    ''' calls sit outside the Try, so their exceptions reach the caller.
    ''' </summary>
    Public Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora
        Dim retornoc As IntPtr
        Try
            mConectarImpresoraAuto()
            retornoc = goPnp.PFCancelaDoc("C", "0")
            Console.WriteLine("PFCancelaDoc: .{0}.", Marshal.PtrToStringAnsi(retornoc))
        Catch exc As Exception
            Console.WriteLine("mResetearImpresora: {0}", exc)
        End Try

        retornoc = goPnp.PFAbreNF
        retornoc = goPnp.PFLineaNF("Comprobante de reseteo de")
        retornoc = goPnp.PFLineaNF("Impresora Fiscal")
        retornoc = goPnp.PFCierraNF()
    End Sub

    ''' <summary>
    ''' Los caracteres imprimibles para la impresora se encuentran en el
    ''' rango de 32 al 127 del conjunto de caracteres ASCII
    ''' 
    ''' Este método se encarga de reemplazar los caracteres especiales del
    ''' español, reemplazandolos por caracteres bases para asegurar que la
    ''' información sea impresa como se espera.
    ''' </summary>
    ''' <param name="lcCadena">Cadena que contiene la información a convertir</param>
    ''' <returns>Cadena tratada</returns>
    ''' <remarks></remarks>
    Public Function mValidarCaracteresAdmitidos(ByVal lcCadena As String, Optional ByVal lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos
        ' Builds the result one character at a time. Code points 32 to 127 pass unchanged, Latin
        ' letters with the listed accents lose them, ª and º become "*", "´" becomes an
        ' apostrophe, and anything else, including ñ, line breaks and tabs, becomes "?". "Año
        ' niño" turns into "A?o ni?o".
        Dim loBuilder As New System.Text.StringBuilder()

        ' The acute vowels are mapped through this table; the other accented letters are handled
        ' by the Case lists below.
        Dim loAcentosBase As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
            {"á", "a"}, {"é", "e"}, {"í", "i"}, {"ó", "o"}, {"ú", "u"},
            {"Á", "A"}, {"É", "E"}, {"Í", "I"}, {"Ó", "O"}, {"Ú", "U"}
        }

        For Each lcCaracter As Char In lcCadena
            Select Case AscW(lcCaracter)
                Case 32 To 127
                    loBuilder.Append(lcCaracter)

                Case Else
                    Select Case lcCaracter
                        Case "ç"
                            loBuilder.Append("c")
                        Case "Ç"
                            loBuilder.Append("C")
                        Case "Á", "É", "Í", "Ó", "Ú", "á", "é", "í", "ó", "ú"
                            loBuilder.Append(loAcentosBase(lcCaracter))
                        Case "ù", "û", "ü"
                            loBuilder.Append("u")
                        Case "Ù", "Û", "Ü"
                            loBuilder.Append("U")
                        Case "ò", "ô", "ö"
                            loBuilder.Append("o")
                        Case "Ò", "Ô", "Ö"
                            loBuilder.Append("O")
                        Case "ì", "î", "ï"
                            loBuilder.Append("i")
                        Case "Ì", "Î", "Ï"
                            loBuilder.Append("I")
                        Case "è", "ê", "ë"
                            loBuilder.Append("e")
                        Case "È", "Ê", "Ë"
                            loBuilder.Append("E")
                        Case "à", "â", "ä", "å"
                            loBuilder.Append("a")
                        Case "À", "Â", "Ä", "Å"
                            loBuilder.Append("A")
                        Case "ª", "º"
                            loBuilder.Append("*")
                        Case "'", "`", "´"
                            loBuilder.Append("'")
                        Case Else
                            loBuilder.Append("?")
                    End Select
            End Select
        Next

        Return loBuilder.ToString
    End Function

    ''' <summary>
    ''' Retira los acentos de los caracteres dejando la cadena limpia
    ''' para su impresión.
    ''' </summary>
    ''' <param name="lcCadena"></param>
    ''' <returns>Cadena convertida con carácteres de impresión independientes de acentos</returns>
    ''' <remarks></remarks>
    Public Function mQuitarAcentos(ByVal lcCadena As String) As String
        ' Only the ten acute vowels are changed; ñ, ü and every other character pass through
        ' unchanged.
        Dim loBuilder As New System.Text.StringBuilder()

        For Each lcCaracter As Char In lcCadena
            Select Case lcCaracter
                Case "á"
                    loBuilder.Append("a")
                Case "é"
                    loBuilder.Append("e")
                Case "í"
                    loBuilder.Append("i")
                Case "ó"
                    loBuilder.Append("o")
                Case "ú"
                    loBuilder.Append("u")
                Case "Á"
                    loBuilder.Append("A")
                Case "É"
                    loBuilder.Append("E")
                Case "Í"
                    loBuilder.Append("I")
                Case "Ó"
                    loBuilder.Append("O")
                Case "Ú"
                    loBuilder.Append("U")
                Case Else
                    loBuilder.Append(lcCaracter)
            End Select
        Next

        ' Line endings become spaces after the accents are removed. CRLF is replaced first so that
        ' it gives one space, not two.
        Return loBuilder.ToString.Replace(Chr(13) & Chr(10), " ").Replace(Chr(10), " ").Replace(Chr(13), " ")
    End Function

    ''' <summary>
    ''' Starts from defaults (empty numbers, Z "0000" and the PC clock) and returns them unchanged
    ''' if GetS1PrinterData throws. Otherwise every field comes from that single read, and the
    ''' dictionary is not read.
    ''' </summary>
    Public Function mObtenerReporteEstatus(ByRef loParametros As Dictionary(Of String, Object)) As strEstatusImpresora
        Dim loEstatus As New strEstatusImpresora

        loEstatus.pcUltimaFactura = String.Empty
        loEstatus.pcUltimaNCR = String.Empty
        loEstatus.pcUltimaNDB = String.Empty
        loEstatus.pcUltimoDocumentoNoFiscal = String.Empty
        loEstatus.pcUltimoCierreZ = "0000"
        loEstatus.pcSerialImpresora = String.Empty
        loEstatus.pdFecha = DateTime.Now

        Dim loReport As S1PrinterData

        Try
            loReport = loImpresora.GetS1PrinterData()
        Catch ex As Exception
            Return loEstatus
        End Try

        ' Numbers are zero-padded to eight digits and the counter to four, the widths the save
        ' methods in mImprimirFacturaFiscal receive.
        loEstatus.pcUltimaFactura = loReport.LastInvoiceNumber.ToString("00000000")
        loEstatus.pcUltimaNCR = loReport.LastCreditNoteNumber.ToString("00000000")
        loEstatus.pcUltimaNDB = loReport.LastDebitNoteNumber.ToString("00000000")
        loEstatus.pcUltimoDocumentoNoFiscal = loReport.LastNonFiscalDocNumber.ToString("00000000")
        loEstatus.pcUltimoCierreZ = loReport.DailyClosureCounter.ToString("0000")
        loEstatus.pcSerialImpresora = loReport.RegisteredMachineNumber
        loEstatus.pdFecha = loReport.CurrentPrinterDateTime

        Return loEstatus
    End Function

    ''' <summary>
    ''' Each getter in this group makes its own S1 read and swallows exceptions. It returns empty
    ''' text, "0000" for the Z counter or the PC clock instead, so callers get a value even when the
    ''' printer is unreachable.
    ''' </summary>
    Public Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        Try
            Return loImpresora.GetS1PrinterData.LastInvoiceNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        Try
            Return loImpresora.GetS1PrinterData.LastCreditNoteNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        Try
            Return loImpresora.GetS1PrinterData.LastNonFiscalDocNumber.ToString("00000000")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The "0000" fallback keeps CInt working in the callers that add one to the counter.
    ''' </summary>
    Public Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        Try
            Return loImpresora.GetS1PrinterData.DailyClosureCounter.ToString("0000")
        Catch ex As Exception
            Return "0000"
        End Try
    End Function

    Public Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        Try
            Return loImpresora.GetS1PrinterData.RegisteredMachineNumber
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As Date Implements giFiscalGenerica.mObtenerFechaImpresora
        Try
            Return loImpresora.GetS1PrinterData.CurrentPrinterDateTime
        Catch ex As Exception
            Return DateTime.Now
        End Try
    End Function

    ''' <summary>
    ''' Switches the price, payment and, for "14+2", quantity layouts together. "9+1" sends 1234.5
    ''' as "0000012345", "10+0" has no decimals, and any other text restores the default price
    ''' layout. Only "14+2" changes the quantity limit and pattern, so other choices keep the
    ''' quantity layout that was set last.
    ''' </summary>
    Public Sub mCofigurarFormatoPrecio(ByVal lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio
        Select Case lcFormatoPrecio
            Case "9+1"
                lc_Formato_PU = "000000000.0"
                ln_PU_Maximo = 999999999.9D
                lcFormato_FormaPago = "00000000000.0"
            Case "10+0"
                lc_Formato_PU = "0000000000"
                ln_PU_Maximo = 9999999999D
                lcFormato_FormaPago = "000000000000"
            Case "14+2"
                lc_Formato_PU = "00000000000000.00"
                ln_PU_Maximo = 99999999999999.99D
                lcFormato_FormaPago = "000000000000000.00"

                ' The quantity limit under this layout is 2147483.647.
                ln_CantidadMaxima = 2147483.647D
                lc_FormatoCantidad = "00000000000000.000"
            Case Else
                lc_Formato_PU = "00000000.00"
                ln_PU_Maximo = 99999999.99D
                lcFormato_FormaPago = "0000000000.00"
        End Select
    End Sub

#End Region

#Region "Protegidos"
    ''' <summary>
    ''' Builds the rate table on first use from the S3 data Tax1 to Tax3, always with 0 percent
    ''' first, then returns one prefix column chosen by the two flags. An unknown rate returns "x",
    ''' which every caller in this class turns into an exception. With Tax1 at 16, (16, True, True)
    ''' gives "!" and (16, False, True) gives "1".
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(ByVal lnPorcentajeImpuesto As Decimal, ByVal llImpuestoFactura As Boolean, ByVal llRegistrarArticulo As Boolean) As Char
        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())
            Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N").ToUpper & ".txt"
            Dim loStatusImpresora As S3PrinterData = loImpresora.GetS3PrinterData
            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)

            ' 0 percent is added before the printer rates, so a printer rate of 0 keeps the exempt
            ' prefixes. Likewise, a rate equal to an earlier one keeps the earlier slot's codes.
            laCodigoImpuestoRegistrado.Add(0D, {" "c, ChrW(160), "0"c, "0"c})
            Dim lnTaxTmp As Decimal = loStatusImpresora.Tax1
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnTaxTmp) Then
                laCodigoImpuestoRegistrado.Add(lnTaxTmp, {"!"c, "¡"c, "1"c, "1"c})
            End If

            lnTaxTmp = loStatusImpresora.Tax2
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnTaxTmp) Then
                laCodigoImpuestoRegistrado.Add(lnTaxTmp, {""""c, "¢"c, "2"c, "2"c})
            End If

            lnTaxTmp = loStatusImpresora.Tax3
            If Not laCodigoImpuestoRegistrado.ContainsKey(lnTaxTmp) Then
                laCodigoImpuestoRegistrado.Add(lnTaxTmp, {"#"c, "£"c, "3"c, "3"c})
            End If
        End If

        ' Decimal keys compare by value, so 16 and 16.00 find the same entry, but 16.001 does not.
        If laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto) Then
            ' Invoices take columns 0 and 1 (item, deletion) and notes take columns 2 and 3, so
            ' one table serves all four command families.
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

    ''' <summary>
    ''' Returns the registered rates, building the table from an S3 upload when it is empty.
    ''' Four-character fields at positions 4, 9 and 14 are read as hundredths, so "1600" becomes
    ''' 16.00. If no file appears, an empty array is returned and the table stays empty, so the next
    ''' call tries again.
    ''' </summary>
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        Dim laImpuestos(-1) As Decimal

        If laCodigoImpuestoRegistrado Is Nothing OrElse laCodigoImpuestoRegistrado.Count = 0 Then
            laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())
            Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N").ToUpper & ".txt"
            loImpresora.UploadStatusCmd("S3", lcArchivoTemporal)

            If System.IO.File.Exists(lcArchivoTemporal) Then
                Dim loArchivo As System.IO.StreamReader = System.IO.File.OpenText(lcArchivoTemporal)
                Dim lcContenidoS3 As String = loArchivo.ReadToEnd
                loArchivo.Close()

                Dim lnImpuesto1 As Decimal, lnImpuesto2 As Decimal, lnImpuesto3 As Decimal, lnImpuesto4 As Decimal
                lnImpuesto1 = 0
                lnImpuesto2 = Decimal.Parse(Mid(lcContenidoS3, 4, 4)) / 100
                lnImpuesto3 = Decimal.Parse(Mid(lcContenidoS3, 9, 4)) / 100
                lnImpuesto4 = Decimal.Parse(Mid(lcContenidoS3, 14, 4)) / 100
                System.IO.File.Delete(lcArchivoTemporal)

                ' 0 is always entered first, and a repeated printer rate keeps the first slot's
                ' prefixes, matching mObtenerCodigoImpuesto.
                laCodigoImpuestoRegistrado.Add(lnImpuesto1, {" "c, ChrW(160), "0"c, "0"c})
                If Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuesto2) Then
                    laCodigoImpuestoRegistrado.Add(lnImpuesto2, {"!"c, "¡"c, "1"c, "1"c})
                End If

                If Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuesto3) Then
                    laCodigoImpuestoRegistrado.Add(lnImpuesto3, {""""c, "¢"c, "2"c, "2"c})
                End If

                If Not laCodigoImpuestoRegistrado.ContainsKey(lnImpuesto4) Then
                    laCodigoImpuestoRegistrado.Add(lnImpuesto4, {"#"c, "£"c, "3"c, "3"c})
                End If
            Else
                Return laImpuestos
            End If
        End If

        ' The keys, including 0, are copied into a new array sized exactly to their count.
        ReDim laImpuestos(laCodigoImpuestoRegistrado.Keys.Count - 1)
        laCodigoImpuestoRegistrado.Keys.CopyTo(laImpuestos, 0)

        Return laImpuestos
    End Function

#End Region

#Region "Expresiones regulares"
    ''' <summary>
    ''' Digits only; a payment code must match before it is converted, otherwise form 1 is used.
    ''' </summary>
    Private Shared reEntero As New Text.RegularExpressions.Regex("^[0-9]+$", Text.RegularExpressions.RegexOptions.Compiled)
    ''' <summary>
    ''' Matches each run of non-digits; replacing with "" leaves only the port number.
    ''' </summary>
    Private Shared reLimpiarPuerto As New Text.RegularExpressions.Regex("[^0-9]+", Text.RegularExpressions.RegexOptions.Compiled)

#End Region

#Region "Clases internas"
    ''' <summary>
    ''' Declarations of the native printer DLL's entry points. Each returns a pointer to an ANSI
    ''' string that callers read with Marshal.PtrToStringAnsi. The declarations name "pnpdll.dll"
    ''' directly rather than through these constants.
    ''' </summary>
    Private Class goPnp
        Public Const KC_PNP_DLL As String = "pnpdll.dll"
        Public Const KC_PNP_DLL_x32 As String = "pnpdll.dll"
        Public Const KC_PNP_DLL_x64 As String = "pnpdlltest.dll"

        ''' <summary>
        ''' Reply codes from the DLL; mConectarImpresoraAuto compares against the same "OK" text.
        ''' </summary>
        Public Const KC_RESULTADO_OK As String = "OK"
        Public Const KC_RESULTADO_ERROR As String = "ER"
        Public Const KC_RESULTADO_PUERTO_NO_ABIERTO As String = "NP"
        Public Const KC_RESULTADO_TIEMPO_EXCEDIDO As String = "TO"

        Declare Function PFabrepuerto Lib "pnpdll.dll" Alias "PFabrepuerto" (ByVal numero As String) As IntPtr
        Declare Function PFcierrapuerto Lib "pnpdll.dll" Alias "PFcierrapuerto" () As IntPtr
        Declare Function PFabrefiscal Lib "pnpdll.dll" Alias "PFabrefiscal" (ByVal Razon As String, ByVal RIF As String) As IntPtr
        Declare Function PFComando Lib "pnpdll.dll" Alias "PFComando" (ByVal comando As String) As IntPtr
        Declare Function PFtotal Lib "pnpdll.dll" Alias "PFtotal" () As IntPtr
        Declare Function PFrepz Lib "pnpdll.dll" Alias "PFrepz" () As IntPtr
        Declare Function PFrepx Lib "pnpdll.dll" Alias "PFrepx" () As IntPtr
        Declare Function PFrenglon Lib "pnpdll.dll" Alias "PFrenglon" (ByVal Descripcion As String, ByVal cantidad As String, ByVal monto As String, ByVal iva As String) As IntPtr
        Declare Function PFDisplay950 Lib "pnpdll.dll" Alias "PFDisplay950" (ByVal edlinea As String) As IntPtr
        Declare Function PFAbreNF Lib "pnpdll.dll" Alias "PFAbreNF" () As IntPtr
        Declare Function PFLineaNF Lib "pnpdll.dll" Alias "PFLineaNF" (ByVal edlinea As String) As IntPtr
        Declare Function PFCierraNF Lib "pnpdll.dll" Alias "PFCierraNF" () As IntPtr
        Declare Function PFCortar Lib "pnpdll.dll" Alias "PFCortar" () As IntPtr
        Declare Function PFTfiscal Lib "pnpdll.dll" Alias "PFTfiscal" (ByVal edlinea As String) As IntPtr
        Declare Function PFparcial Lib "pnpdll.dll" Alias "PFparcial" () As IntPtr
        Declare Function PFSerial Lib "pnpdll.dll" Alias "PFSerial" () As IntPtr
        Declare Function PFtoteconomico Lib "pnpdll.dll" Alias "PFtoteconomico" () As IntPtr
        Declare Function PFCancelaDoc Lib "pnpdll.dll" Alias "PFCancelaDoc" (ByVal edlinea As String, ByVal monto As String) As IntPtr
        Declare Function PFGaveta Lib "pnpdll.dll" Alias "PFGaveta" () As IntPtr
        Declare Function PFDevolucion Lib "pnpdll.dll" Alias "PFDevolucion" (ByVal razon As String, ByVal rif As String, ByVal comp As String, ByVal maqui As String, ByVal fecha As String, ByVal hora As String) As IntPtr
        Declare Function PFSlipON Lib "pnpdll.dll" Alias "PFSlipON" () As IntPtr
        Declare Function PFSLIPOFF Lib "pnpdll.dll" Alias "PFSLIPOFF" () As IntPtr
        Declare Function PFestatus Lib "pnpdll.dll" Alias "PFestatus" (ByVal edlinea As String) As IntPtr
        Declare Function PFreset Lib "pnpdll.dll" Alias "PFreset" () As IntPtr
        Declare Function PFendoso Lib "pnpdll.dll" Alias "PFendoso" (ByVal campo1 As String, ByVal campo2 As String, ByVal campo3 As String, ByVal tipoendoso As String) As IntPtr
        Declare Function PFvalida675 Lib "pnpdll.dll" Alias "PFvalida675" (ByVal campo1 As String, ByVal campo2 As String, ByVal campo3 As String, ByVal campo4 As String) As IntPtr
        Declare Function PFCheque2 Lib "pnpdll.dll" Alias "PFCheque2" (ByVal mon As String, ByVal ben As String, ByVal fec As String, ByVal c1 As String, ByVal c2 As String, ByVal c3 As String, ByVal c4 As String, ByVal campo1 As String, ByVal campo2 As String) As IntPtr
        Declare Function PFcambiofecha Lib "pnpdll.dll" Alias "PFcambiofecha" (ByVal edfecha As String, ByVal edhora As String) As IntPtr
        Declare Function PFcambiatasa Lib "pnpdll.dll" Alias "PFcambiatasa" (ByVal t1 As String, ByVal t2 As String, ByVal t3 As String) As IntPtr
        Declare Function PFBarra Lib "pnpdll.dll" Alias "PFBarra" (ByVal edbarra As String) As IntPtr
        Declare Function PFVoltea Lib "pnpdll.dll" Alias "PFVoltea" () As IntPtr
        Declare Function PFLeereloj Lib "pnpdll.dll" Alias "PFLeereloj" () As IntPtr
        Declare Function PFrepMemNF Lib "pnpdll.dll" Alias "PFrepMemNF" (ByVal desf As String, ByVal hasf As String, ByVal modmem As String) As IntPtr
        Declare Function PFRepMemoriaNumero Lib "pnpdll.dll" Alias "PFRepMemoriaNumero" (ByVal desn As String, ByVal hasn As String, ByVal modmem As String) As IntPtr
        Declare Function PFCambtipoContrib Lib "pnpdll.dll" Alias "PFCambtipoContrib" (ByVal tip As String) As IntPtr
        Declare Function PFultimo Lib "pnpdll.dll" Alias "PFultimo" () As IntPtr

        ''' <summary>
        ''' Two overloads bind the same entry point; the constructor calls the one that takes text.
        ''' </summary>
        Declare Function PFTipoImp Lib "pnpdll.dll" Alias "PFTipoImp" () As IntPtr
        Declare Function PFTipoImp Lib "pnpdll.dll" Alias "PFTipoImp" (ByVal edtexto As String) As IntPtr
    End Class

#End Region

End Class
