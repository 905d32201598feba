' Drives a fiscal printer through a Tfhka driver object by turning goDocumentoFiscal invoices and
' credit notes into command strings for SendCmd. mImprimirFacturaFiscal and
' mImprimirDevolucionFiscal build the customer header, then call the open, item, discount or
' surcharge, subtotal and payment methods in that order. They return False at the first refused
' command, and on success copy the printer's serial, document number, next Z number and clock into
' the document. The command methods share llComandoValido as the result of the last command. Tax
' rates map to command characters through a cache read from the printer, and closure totals are
' parsed from an uploaded report with regular expressions.
Imports TfhkaNet.IF
Imports TfhkaNet.IF.VE

''' <summary>
''' Implementing giFiscalGenerica requires every interface member, so several members here have
''' empty bodies, return an empty string or return a constant False.
''' </summary>
Public Class goImpresoraFiscalML1120
    Implements giFiscalGenerica

    ''' <summary>
    ''' Port name that mConectarImpresoraAuto passes to OpenFpCtrl; when it is blank or whitespace,
    ''' no connection is attempted and that method returns False.
    ''' </summary>
    Private lcPuertoImpresora As String
    ''' <summary>
    ''' Set True when the header starts and cleared by an accepted total payment, an accepted
    ''' cancel or a refused header line.
    ''' </summary>
    Private llFacturaFiscalAbierta As Boolean = False
    ''' <summary>
    ''' Set True by mAbrirNotaDeCredito before its header lines are sent. It is cleared by a refused
    ''' header line, by an accepted "7" in mAnularNotaDeCredito or by an accepted total payment in
    ''' mAplicarPagoTotalNC.
    ''' </summary>
    Private llNotaDeCreditoAbierta As Boolean = False
    ''' <summary>
    ''' Read only through plDocumentoNoFiscalAbierto and plAlgunDocumentoAbierto.
    ''' </summary>
    Private llDocumentoNoFiscalAbierto As Boolean = False
    ''' <summary>
    ''' Result of the most recent printer command, shared by the command methods. Most SendCmd
    ''' results are written here, and the printing sequences check plComandoValido after each step
    ''' and return False when it is False. It starts True, so a check made before any command
    ''' passes.
    ''' </summary>
    Private llComandoValido As Boolean = True
    ''' <summary>
    ''' Driver object, which is Nothing until mConectarImpresoraAuto creates it. Methods that call
    ''' it without a check, such as mObtenerMensajeError and the S1 getters, throw a
    ''' NullReferenceException if no connection was attempted first.
    ''' </summary>
    Private loImpresora As Tfhka
    Private llConeccionActiva As Boolean
    ''' <summary>
    ''' Cache from tax rate to four command characters, in the column order used by
    ''' mObtenerCodigoImpuesto: invoice item, invoice delete, credit-note item, credit-note delete.
    ''' It is filled on first use by mObtenerCodigoImpuesto or mObtenerImpuestosRegistrados,
    ''' whichever runs first, and is reloaded only while it is Nothing or empty.
    ''' </summary>
    Private laCodigoImpuestoRegistrado As Dictionary(Of Decimal, Char())
    ''' <summary>
    ''' Digits-only pattern that the total-payment methods use to decide whether a payment form
    ''' string may be converted to an Integer; "05" matches, while "" and "5 " do not.
    ''' </summary>
    Private Shared reEntero As New Text.RegularExpressions.Regex("^[0-9]+$", Text.RegularExpressions.RegexOptions.Compiled)

    Property pcPuertoImpresora As String Implements giFiscalGenerica.pcPuertoImpresora
        Get
            Return Me.lcPuertoImpresora
        End Get
        Set(ByVal value As String)
            Me.lcPuertoImpresora = value
        End Set
    End Property

    ''' <summary>
    ''' True when the invoice, credit-note or non-fiscal flag is set. The debit-note state is not
    ''' part of this test, and its property returns False in this class anyway.
    ''' </summary>
    ReadOnly Property plAlgunDocumentoAbierto As Boolean Implements giFiscalGenerica.plAlgunDocumentoAbierto
        Get
            If Me.plFacturaFiscalAbierta OrElse Me.plDocumentoNoFiscalAbierto OrElse Me.plNotaDeCreditoAbierta Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Property plComandoValido As Boolean Implements giFiscalGenerica.plComandoValido
        Get
            Return Me.llComandoValido
        End Get
        Set(ByVal value As Boolean)
            Me.llComandoValido = value
        End Set
    End Property
    ''' <summary>
    ''' Queries the driver on every read, so reading this property talks to the device. StatusPort
    ''' is checked first, and AndAlso skips CheckFPrinter when the port is down. A False result also
    ''' sets plComandoValido to False, so a non-fiscal text method that returns early here leaves
    ''' llComandoValido False for its caller.
    ''' </summary>
    ReadOnly Property plConexionAbierta As Boolean Implements giFiscalGenerica.plConexionAbierta
        Get
            If Me.loImpresora Is Nothing Then
                Return False
            Else
                Dim llRetorno As Boolean
                llRetorno = Me.loImpresora.StatusPort AndAlso Me.loImpresora.CheckFPrinter
                If Not llRetorno Then
                    Me.plComandoValido = False
                End If
                Return llRetorno
            End If
        End Get
    End Property

    ''' <summary>
    ''' These capability properties are constants and send nothing to the printer; non-fiscal
    ''' documents, invoices and the invoice extras that follow report True.
    ''' </summary>
    ReadOnly Property plPermiteDocumentoNoFiscal() As Boolean Implements giFiscalGenerica.plPermiteDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plDocumentoNoFiscalAbierto() As Boolean Implements giFiscalGenerica.plDocumentoNoFiscalAbierto
        Get
            Return Me.llDocumentoNoFiscalAbierto
        End Get
    End Property

    ReadOnly Property plPermiteFacturaFiscal As Boolean Implements giFiscalGenerica.plPermiteFacturaFiscal
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plFacturaFiscalAbierta As Boolean Implements giFiscalGenerica.plFacturaFiscalAbierta
        Get
            Return Me.llFacturaFiscalAbierta
        End Get
    End Property
    ReadOnly Property plPermiteComentarioArticuloFF As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloFF
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteEliminarArticuloFF As Boolean Implements giFiscalGenerica.plPermiteEliminarArticuloFF
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteSubTotalFF As Boolean Implements giFiscalGenerica.plPermiteSubTotalFF
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermitePagoParcialFF As Boolean Implements giFiscalGenerica.plPermitePagoParcialFF
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteDescuentoGlobalFF As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalFF
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteRecargoGlobalFF As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalFF
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The debit-note flags below return False. Accordingly, mImprimirNDBFiscal returns False with
    ''' a message, and the ND command methods further down have empty bodies.
    ''' </summary>
    ReadOnly Property plPermiteNotaDeDebito As Boolean Implements giFiscalGenerica.plPermiteNotaDeDebito
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plNotaDeDebitoAbierta As Boolean Implements giFiscalGenerica.plNotaDeDebitoAbierta
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteComentarioArticuloND As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloND
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteSubTotalND As Boolean Implements giFiscalGenerica.plPermiteSubTotalND
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermitePagoParcialND As Boolean Implements giFiscalGenerica.plPermitePagoParcialND
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteDescuentoGlobalND As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalND
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteRecargoGlobalND As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalND
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Credit notes report True, while the credit-note comment, subtotal, partial payment, discount
    ''' and surcharge flags return False. mImprimirDevolucionFiscal does not read these flags: it
    ''' calls the NC subtotal, discount and surcharge methods itself.
    ''' </summary>
    ReadOnly Property plPermiteNotaDeCredito As Boolean Implements giFiscalGenerica.plPermiteNotaDeCredito
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plNotaDeCreditoAbierta As Boolean Implements giFiscalGenerica.plNotaDeCreditoAbierta
        Get
            Return Me.llNotaDeCreditoAbierta
        End Get
    End Property
    ReadOnly Property plPermiteComentarioArticuloNC As Boolean Implements giFiscalGenerica.plPermiteComentarioArticuloNC
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteSubTotalNC As Boolean Implements giFiscalGenerica.plPermiteSubTotalNC
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermitePagoParcialNC As Boolean Implements giFiscalGenerica.plPermitePagoParcialNC
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteDescuentoGlobalNC As Boolean Implements giFiscalGenerica.plPermiteDescuentoGlobalNC
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteRecargoGlobalNC As Boolean Implements giFiscalGenerica.plPermiteRecargoGlobalNC
        Get
            Return False
        End Get
    End Property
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
    ReadOnly Property plPermiteReimprimirFacturaFiscal As Boolean Implements giFiscalGenerica.plPermiteReimprimirFacturaFiscal
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteReimprimirNotaCredito As Boolean Implements giFiscalGenerica.plPermiteReimprimirNotaCredito
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteReimprimirDocumentoNoFiscal As Boolean Implements giFiscalGenerica.plPermiteReimprimirDocumentoNoFiscal
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Among the reprint flags, this X-closure flag is the only one that returns False.
    ''' </summary>
    ReadOnly Property plPermiteReimprimirCierreX As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreX
        Get
            Return False
        End Get
    End Property
    ReadOnly Property plPermiteReimprimirCierreZ As Boolean Implements giFiscalGenerica.plPermiteReimprimirCierreZ
        Get
            Return True
        End Get
    End Property
    ReadOnly Property plPermiteReimprimirReporteCierre As Boolean Implements giFiscalGenerica.plPermiteReimprimirReporteCierre
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Builds a two-line text from GetPrinterStatus: "Error" followed directly by the error code, a
    ''' colon and the description, then CR LF, then "Estado" with the status code and description.
    ''' It writes this text to goServicios.mLog under a banner and returns it; the driver is called
    ''' unconditionally, so loImpresora must already exist.
    ''' </summary>
    Function mObtenerMensajeError() As String Implements giFiscalGenerica.mObtenerMensajeError
        Dim loStatus As PrinterStatus = Me.loImpresora.GetPrinterStatus()
        Dim lcRetorno As String

        lcRetorno = String.Format("Error{0}: {1}{2}Estado{3}: {4}",
                                  loStatus.PrinterErrorCode, loStatus.PrinterErrorDescription,
                                  ControlChars.CrLf,
                                  loStatus.PrinterStatusCode, loStatus.PrinterStatusDescription)
        goServicios.mLog("*******************")
        goServicios.mLog("Detalle de ERROR/ESTATUS")
        goServicios.mLog("*******************")
        goServicios.mLog(lcRetorno)
        Return lcRetorno
    End Function


    '#M goImpresoraFiscalML1120.mImprimirFacturaFiscal
    Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal,
                                    ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirFacturaFiscal

        ' Prints a full invoice in fixed order: header, items, global discount or surcharge,
        ' subtotal with extra text, optional bar code, partial payments, total payment, then the
        ' fiscal data read back. Each step returns False as soon as plComandoValido is False,
        ' leaving llFacturaFiscalAbierta as the last step set it. Range and tax exceptions thrown
        ' by the item and discount methods propagate to the caller, and lcMensaje is not written.
        Dim loDatosDoc As goDocumentoFiscal.strDocumento = loFactura.loDocumentoInterno
        Dim loCliente As New Dictionary(Of String, Object)
        Dim lcEncabezado As String
        Dim lnCantidadLineasEncabezado As Integer

        '+ armar el encabezado de la factura fiscal
        lcEncabezado = ""

        ' The seller line, the cashier line, the start comment and pcComentario go into
        ' lcEncabezado rather than into the printer header. They are later cut into 37-character
        ' pieces and printed as comments after the subtotal.
        If CBool(loDatosDoc.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
            lcEncabezado = "VENDEDOR :" & loDatosDoc.pcCodigoVendedor & "(" & loDatosDoc.pcNombreVendedor & ")" & ControlChars.CrLf
        End If
        If CBool(loDatosDoc.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
            lcEncabezado = lcEncabezado + "CAJERO   :" & loDatosDoc.pcCodigoCajero & "(" & loDatosDoc.pcNombreCajero & ")" & ControlChars.CrLf
        End If
        If Not String.IsNullOrEmpty(loDatosDoc.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcEncabezado = lcEncabezado +
                           loDatosDoc.mParametro("pcComentarioInicioFacturaFiscal", "String") + ControlChars.CrLf
        End If
        ' pcComentario is appended without a trailing CR LF; the split below handles it as the
        ' last piece either way.
        If Not String.IsNullOrEmpty(loDatosDoc.pcComentario) Then
            lcEncabezado = lcEncabezado + loDatosDoc.pcComentario
        End If

        'Asignando los datos del cliente
        loCliente.Clear()
        ' Counts the header slots used so far, starting at 1. Customer lines take slots first, and
        ' the extra text pieces below only get whatever remains of the five slots.
        lnCantidadLineasEncabezado = 1


        ' Lines are 39 characters wide: a 10-character label plus 29 characters of data (39 - 10).
        ' A second line for the name or the address is indented 10 spaces and holds characters 30
        ' to 58 of the value; anything past character 58 is dropped.
        Dim lnLongitudLinea = 39
        Dim lcLinea As String
        Dim lnIndice As Integer

        '- Encabezado: RIF del cliente
        If Not String.IsNullOrEmpty(loDatosDoc.pcRifCliente) Then
            lcLinea = "CI\RIF   :" & Strings.Left(loDatosDoc.pcRifCliente, lnLongitudLinea - 10)
            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
        End If
        '- Encabezado: Nombre del cliente (Razon Social)
        If Not String.IsNullOrEmpty(loDatosDoc.pcNombreCliente) Then
            Dim lcPrimeraLinea As String
            Dim lcSegundaLinea As String

            ' Example: a 35-character name gives "NOMBRE   :" plus characters 1 to 29 on one line,
            ' then 10 spaces plus characters 30 to 35 on the next line, using two slots.
            lcPrimeraLinea = "NOMBRE   :" & Strings.Left(loDatosDoc.pcNombreCliente, lnLongitudLinea - 10)
            lcSegundaLinea = Strings.Mid(loDatosDoc.pcNombreCliente, lnLongitudLinea - 10 + 1, lnLongitudLinea - 10)

            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcPrimeraLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            ' Mid returns an empty string when the value fits in 29 characters, so a short name
            ' takes only one slot.
            If lcSegundaLinea.Length > 0 Then
                loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), Space(10) & lcSegundaLinea)
                lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            End If
        End If
        '- Encabezado: Direccion del cliente
        If Not String.IsNullOrEmpty(loDatosDoc.pcDireccionCliente) Then
            Dim lcPrimeraLinea As String
            Dim lcSegundaLinea As String

            lcPrimeraLinea = "DIRECCIÓN:" & Strings.Left(loDatosDoc.pcDireccionCliente, lnLongitudLinea - 10)
            lcSegundaLinea = Strings.Mid(loDatosDoc.pcDireccionCliente, lnLongitudLinea - 10 + 1, lnLongitudLinea - 10)

            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcPrimeraLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            If lcSegundaLinea.Length > 0 Then
                loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), Space(10) & lcSegundaLinea)
                lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            End If
        End If
        '- Encabezado: Telefonos del cliente
        If Not String.IsNullOrEmpty(loDatosDoc.pcTelefonoCliente) Then
            lcLinea = "TELÉFONO :" & Strings.Left(loDatosDoc.pcTelefonoCliente, lnLongitudLinea - 10)
            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
        End If

        Dim laLineas() As String
        Dim lcLineaEncabezado As String
        Dim loLineasEncabezado As ArrayList
        Dim lcTrozo As String

        ' Splitting on LF and CR as separate separators with RemoveEmptyEntries turns each CR LF
        ' into a single break, with no blank piece between them.
        laLineas = lcEncabezado.Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        loLineasEncabezado = New ArrayList
        For Each lcLineaEncabezado In laLineas
            lnIndice = lcLineaEncabezado.Length
            ' Each line is cut into 37-character pieces (39 - 2). Example: if RIF and a two-line
            ' name use slots 1 to 3, the counter is 4, so two pieces fit before the counter passes
            ' 5. Exit Do leaves only the inner loop, but every later line stops at once because
            ' the counter stays above 5.
            Do While lnIndice > 0
                If lnCantidadLineasEncabezado > 5 Then Exit Do
                lcTrozo = Mid(lcLineaEncabezado, 1, lnLongitudLinea - 2)
                lcLineaEncabezado = Mid(lcLineaEncabezado, lnLongitudLinea - 2 + 1)
                loLineasEncabezado.Add(lcTrozo)
                lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
                lnIndice = lcLineaEncabezado.Length
            Loop
        Next
        'Abrir la factura fiscal
        mAbrirFacturaFiscal(loCliente)
        If Not Me.plComandoValido Then
            Return False
        End If

        Dim loParametros As New Dictionary(Of String, Object)
        Dim lnRenglonNumero As Integer
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        Dim lcSubTotal As String
        Dim lcGuid As String
        Dim lcCarpetaTmp As String

        'Agregar los articulos
        loParametros.Clear()
        ' The dictionary is filled once and reused for every item, with its values overwritten per
        ' row. lcCodigoImpuesto is always "x" here, so the tax character comes from the item's
        ' pnPorImpuesto through mObtenerCodigoImpuesto.
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")
        For lnRenglonNumero = 0 To loDatosDoc.paRenglones.Count - 1
            loRenglon = loDatosDoc.paRenglones(lnRenglonNumero)
            loParametros("lnCantidad") = loRenglon.pnCantidad
            loParametros("lnPrecio") = loRenglon.pnPrecio
            loParametros("lcDescripcion") = loRenglon.pcNombreCorto
            loParametros("lcCodigoImpuesto") = "x"
            loParametros("lnPorcentajeImpuesto") = loRenglon.pnPorImpuesto
            loParametros("llComentariosAntesArticulo") = False
            ' An empty comment removes lcComentario1, so no "@" line follows that item. A
            ' non-empty comment is set through the indexer, which adds the key again after an
            ' earlier removal.
            If Not String.IsNullOrEmpty(loRenglon.poComentario.pcContenido) Then
                loParametros("lcComentario1") = loRenglon.poComentario.pcContenido
            Else
                loParametros.Remove("lcComentario1")
            End If
            ' Throws for a price, quantity or tax rate it cannot encode; those exceptions are not
            ' caught here.
            mRegistrarArticuloFF(loParametros)
            If Not Me.plComandoValido Then
                Return False
            End If
        Next

        'Aplicar un descuento/recargo global en dependencia de si hay/no hay descuento general

        If loDatosDoc.poDescuento.pnMonto > 0 Then
            'Si hay un descuento general
            loParametros.Clear()
            ' With a general discount, the discount is sent as the percentage pnPorcentaje and any
            ' surcharge as the fixed amount pnMonto. Without a discount, the surcharge is sent as
            ' a percentage. Every call passes llAplicarGlobal, so each one prints a subtotal
            ' first.
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loDatosDoc.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoFF(loParametros)
            If Not Me.plComandoValido Then
                Return False
            End If

            'Registrar una comision como recargo independiente
            If loDatosDoc.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                ' Example: a 10 percent discount plus a surcharge of 5.00 sends "3", "p-1000", "3"
                ' again, then "q+000000500".
                loParametros.Add("lnValorRecargo", loDatosDoc.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loParametros)
                If Not Me.plComandoValido Then Return False
            End If
        Else
            'No hay un descuento general
            If loDatosDoc.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", True)
                ' In this branch the surcharge percentage must lie between 0 and 99.99, otherwise
                ' mAplicarRecargoFF throws.
                loParametros.Add("lnValorRecargo", loDatosDoc.poRecargo.pnPorcentaje)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoFF(loParametros)
                If Not Me.plComandoValido Then
                    Return False
                End If
            End If
        End If

        'Aplicar el subtotal
        lcSubTotal = "- DESTINO: " & loDatosDoc.pcDocumento & " -"

        ' The destination line heads the subtotal comment, and the pieces cut from lcEncabezado
        ' follow it joined by CR LF. Because llComentarioAntes is False, mImprimirSubTotalFF
        ' prints them after the "3".
        If loLineasEncabezado.Count > 0 Then
            lcSubTotal = lcSubTotal & ControlChars.CrLf
            lcSubTotal = lcSubTotal & String.Join(ControlChars.CrLf, loLineasEncabezado.ToArray())
        End If

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        '+ Evitar que se imprima el encabezado del DF como subtotal
        loParametros.Add("lcComentario", lcSubTotal)
        mImprimirSubTotalFF(loParametros)

        If Not Me.plComandoValido Then Return False

        'Incluir un código de barras al pie de la factura
        If CBool(loDatosDoc.mParametro("plIncluirBarrasPieFacturas", "Boolean")) Then
            ' The bar code is printed only when the setting is on and the content is exactly 12
            ' digits. Any other content is skipped silently, without changing plComandoValido.
            If Text.RegularExpressions.Regex.IsMatch(loDatosDoc.poBarras.pcContenido, "^\d{12}$") Then
                loParametros.Clear()
                loParametros.Add("lcTipo", loDatosDoc.poBarras.pcTipo)
                loParametros.Add("lcCodigo", loDatosDoc.poBarras.pcContenido)
                mImprimirBarrasPieFF(loParametros)
                If Not Me.plComandoValido Then Return False
            End If
        End If

        'Realizar los pagos parciales
        Dim loFormaPago As goDocumentoFiscal.strFormaPago
        ' First pass: each form not marked plTotalizar that has a positive amount is sent as a
        ' partial payment, in list order, and zero or negative amounts are skipped. pcForma is
        ' passed as lnFormaPago and converted with CType by mAplicarPagoParcialFF.
        For Each loFormaPago In loDatosDoc.paFormasPago
            If Not loFormaPago.plTotalizar Then
                If loFormaPago.pnMonto > 0 Then
                    loParametros.Clear()
                    loParametros.Add("lnFormaPago", loFormaPago.pcForma)
                    loParametros.Add("lnMontoPago", loFormaPago.pnMonto)
                    mAplicarPagoParcialFF(loParametros)
                    If Not Me.plComandoValido Then Return False
                End If
            End If
        Next loFormaPago


        'Realizar el pago total
        Dim llTotalizoEnALgunaFormaDePago As Boolean = False
        ' Second pass: only the first form marked plTotalizar closes the invoice; Exit For skips
        ' any later totalizing forms.
        For Each loFormaPago In loDatosDoc.paFormasPago
            If loFormaPago.plTotalizar Then
                llTotalizoEnALgunaFormaDePago = True
                loParametros.Clear()
                loParametros.Add("lnFormaPago", loFormaPago.pcForma)
                mAplicarPagoTotalFF(loParametros)
                If Not Me.plComandoValido Then Return False
                Exit For
            End If
        Next loFormaPago


        '+ Si ninguna de las formas de pago totaliza, entonces procesar una forma de pago "general"
        If Not llTotalizoEnALgunaFormaDePago Then
            ' When no form totalizes, an empty form string is sent, and mAplicarPagoTotalFF turns
            ' it into form 01.
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalFF(loParametros)
            If Not Me.plComandoValido Then Return False
        End If

        'Obtener los valores de retorno
        lcGuid = System.Guid.NewGuid().ToString("N") & ".txt"
        lcCarpetaTmp = goConfiguracion.mObtenerCarpetaTemporal

        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcCarpetaTmp)
        loParametros.Add("lcArchivoTemporal", lcGuid)

        loDatosDoc.mGuardarImpresoraFiscal(Me.mObtenerSerialImpresora(loParametros))
        loDatosDoc.mGuardarNumeroFiscal(Me.mObtenerUltimaFactura(loParametros))
        ' The Z number saved is the printer's closure counter plus one: "0041" becomes 42 and is
        ' saved as "0042".
        loDatosDoc.mGuardarCierreZFiscal((CType(Me.mObtenerUltimoCierreDia(loParametros), Integer) + 1).ToString("0000"))
        ' The printer clock is written as yyyyMMdd HH:mm:ss followed by a literal ".000", because
        ' 0 is not a DateTime format specifier and is copied unchanged.
        loDatosDoc.mGuardarFechaFiscal(Me.mObtenerFechaImpresora(loParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True

    End Function

    '#M goImpresoraFiscalML1120.mAbrirFacturaFiscal
    Sub mAbrirFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirFacturaFiscal
        Dim lcValor As String
        Dim loEncabezado As New ArrayList
        Dim lcTextoEncabezado As String = ""
        Dim lcLineaEncabezado As String = ""
        ' Holds the highest lcLineaNN number present, or -1 when none is present. Lines are sent
        ' from 01 up to that number, so a missing key in between is sent as an empty line. With no
        ' keys nothing is sent, and llComandoValido keeps its previous value.
        Dim lnLineasEncabezado As Integer = -1
        Dim lnLinea As Integer

        Me.llFacturaFiscalAbierta = True
        '- Cargar el arreglo de lineas del encabezado
        For lnLinea = 1 To 5
            lcValor = "lcLinea" & Format(lnLinea, "00")

            If loParametros.ContainsKey(lcValor) Then
                loEncabezado.Add(loParametros(lcValor))
                lnLineasEncabezado = lnLinea
            Else
                loEncabezado.Add("")
            End If
        Next lnLinea

        '- Imprimir el encabezado de la factura fiscal
        For lnLinea = 1 To lnLineasEncabezado
            lcLineaEncabezado = Format(lnLinea, "00")
            lcTextoEncabezado = Me.mValidarCaracteresAdmitidos(CType(loEncabezado(lnLinea - 1), String))
            ' Each command is "i" plus the two-digit line number plus the filtered text, for
            ' example "i01" followed by the RIF line. mValidarCaracteresAdmitidos replaces
            ' characters outside its accepted set with "?".
            Me.llComandoValido = Me.loImpresora.SendCmd("i" & lcLineaEncabezado & lcTextoEncabezado)

            If Not Me.llComandoValido Then
                Me.llFacturaFiscalAbierta = False
                Exit For
            End If

        Next lnLinea

    End Sub

    '#M goImpresoraFiscalML1120.mRegistrarArticuloFF
    Public Sub mRegistrarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloFF

        ' lnPrecio, lnCantidad, lcCodigoImpuesto and lcDescripcion are read without ContainsKey,
        ' so each must be present; a missing key throws KeyNotFoundException before anything is
        ' sent.
        Dim lnPrecio As Decimal = CType(loParametros("lnPrecio"), Decimal)
        Dim lnCantidad As Decimal = CType(loParametros("lnCantidad"), Decimal)
        Dim lcCodigoImpuesto As String = Trim(CType(loParametros("lcCodigoImpuesto"), String)).ToLower
        Dim lcComentario As String
        Dim lcDescripcion As String = Me.mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))

        ' Range checks run before rounding: price must be 0 to 99999999.99 and quantity 0 to
        ' 99999.999. A value outside these ranges throws with the value in the message, and no
        ' command is sent.
        If lnPrecio > 99999999.99D Then Throw New System.Exception("El precio máximo para un artículo es de 99999999.99; precio indicado: " & lnPrecio.ToString)
        If lnPrecio < 0D Then Throw New System.Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString)
        If lnCantidad > 99999.999D Then Throw New System.Exception("La cantidad máxima para un artículo es de 99999.999; cantidad indicado: " & lnCantidad.ToString)
        If lnCantidad < 0D Then Throw New System.Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString)

        ' Math.Round on a Decimal rounds half to even by default, so a price of 2.345 becomes 2.34
        ' and 2.355 becomes 2.36.
        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcPrecio, lcCantidad As String
        Dim loComentarios As New ArrayList
        Dim llComentariosAntesArticulo As Boolean = False
        Dim lnIndice As Integer
        Dim lcIndice As String

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = CType(loParametros("llComentariosAntesArticulo"), Boolean)
        End If
        ' Comments come from lcComentario1 to lcComentario5, kept in that order and cut to 20
        ' characters each. Missing keys are skipped, so a dictionary holding only lcComentario3
        ' prints just that one.
        For lnIndice = 1 To 5
            lcIndice = "lcComentario" & lnIndice.ToString
            If loParametros.ContainsKey(lcIndice) Then
                loComentarios.Add(Left(CType(loParametros(lcIndice), String), 20))
            End If
        Next lnIndice

        '- Parametros del articulo
        lcPrecio = lnPrecio.ToString("00000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcCantidad = lnCantidad.ToString("00000.000", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        ' The description is padded with spaces and cut to KC_LONGITUD_MAXIMA_ARTICULO characters.
        ' Each item command built here is therefore one prefix character, 10 price digits, 8
        ' quantity digits and 120 description characters.
        lcDescripcion = Left(lcDescripcion & Space(goImpresoraFiscalML1120.KC_LONGITUD_MAXIMA_ARTICULO),
                             goImpresoraFiscalML1120.KC_LONGITUD_MAXIMA_ARTICULO)

        'Registrar el articulo
        Dim lcComando As String

        ' The trimmed, lower-cased code picks the first character of the command. For "x", the
        ' prefix is looked up by the item's tax rate, and the characters returned match the
        ' literal ones used for "e" and "1" to "3", because column 0 of the cache holds space,
        ' "!", the double quote and "#".
        Select Case lcCodigoImpuesto

            Case "e"
                'El articulo posee el impuesto de la factura
                lcComando = " " & lcPrecio & lcCantidad & lcDescripcion

            Case "1"
                'El articulo posee el primer impuesto
                lcComando = "!" & lcPrecio & lcCantidad & lcDescripcion

            Case "2"
                'El articulo posee el segundo impuesto
                lcComando = """" & lcPrecio & lcCantidad & lcDescripcion

            Case "3"
                'El articulo posee el tercer impuesto
                lcComando = "#" & lcPrecio & lcCantidad & lcDescripcion

            Case "x"
                Dim lcRegistroImpuesto As Char
                Dim lnPorcentajeImpuesto As Decimal = CType(loParametros("lnPorcentajeImpuesto"), Decimal)

                ' The arguments True, True select column 0 (invoice item). A rate missing from the
                ' printer's table comes back as "x" and is turned into an exception just below.
                lcRegistroImpuesto = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, True)

                If lcRegistroImpuesto = "x"c Then Throw New System.Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString)

                lcComando = lcRegistroImpuesto & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New System.Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)

        End Select

        ' Comments are sent before the item command when llComentariosAntesArticulo is True, and
        ' after it otherwise. Each comment is "@" plus its text, and the first refusal ends the
        ' Sub with llComandoValido False.
        If llComentariosAntesArticulo Then
            For Each lcComentario In loComentarios
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & lcComentario)
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If

        Me.llComandoValido = Me.loImpresora.SendCmd(lcComando)

        ' Comments that follow the item are sent only if the item command itself was accepted.
        If Me.llComandoValido AndAlso Not llComentariosAntesArticulo Then
            For Each lcComentario In loComentarios
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & lcComentario)
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    '#M goImpresoraFiscalML1120.mEliminarArticuloFF
    Public Sub mEliminarArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloFF

        ' Same required keys and range checks as mRegistrarArticuloFF; comments here are cut to 40
        ' characters instead of 20.
        Dim lnPrecio As Decimal = CType(loParametros("lnPrecio"), Decimal)
        Dim lnCantidad As Decimal = CType(loParametros("lnCantidad"), Decimal)
        Dim lcCodigoImpuesto As String = Trim(CType(loParametros("lcCodigoImpuesto"), String)).ToLower
        Dim lcDescripcion As String = Me.mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))
        Dim lcComentario As String
        Dim lcPrecio, lcCantidad As String
        Dim loComentarios As New ArrayList
        Dim llComentariosAntesArticulo As Boolean = False
        Dim lnIndice As Integer
        Dim lcIndice As String

        If lnPrecio > 99999999.99D Then Throw New System.Exception("El precio máximo para un artículo es de 99999999.99; precio indicado: " & lnPrecio.ToString)
        If lnPrecio < 0D Then Throw New System.Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString)
        If lnCantidad > 99999.999D Then Throw New System.Exception("La cantidad máxima para un artículo es de 99999.999; cantidad indicado: " & lnCantidad.ToString)
        If lnCantidad < 0D Then Throw New System.Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString)

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = CType(loParametros("llComentariosAntesArticulo"), Boolean)
        End If
        For lnIndice = 1 To 5
            lcIndice = "lcComentario" & lnIndice.ToString
            If loParametros.ContainsKey(lcIndice) Then
                loComentarios.Add(Left(CType(loParametros(lcIndice), String), 40))
            End If
        Next lnIndice


        '- Parametros del articulo
        lcPrecio = lnPrecio.ToString("00000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcCantidad = lnCantidad.ToString("00000.000", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(goImpresoraFiscalML1120.KC_LONGITUD_MAXIMA_ARTICULO),
                             goImpresoraFiscalML1120.KC_LONGITUD_MAXIMA_ARTICULO)

        'Anular el articulo
        Dim lcComando As String

        ' The delete prefixes are column 1 of the cache: ChrW(160) for "e", then "¡", "¢" and "£"
        ' for the three rates. For that reason, code "x" with a rate lookup builds the same
        ' command as the matching literal code.
        Select Case lcCodigoImpuesto

            Case "e"
                'El articulo posee el impuesto de la factura
                lcComando = ChrW(160) & lcPrecio & lcCantidad & lcDescripcion

            Case "1"
                'El articulo posee el primer impuesto
                lcComando = "¡" & lcPrecio & lcCantidad & lcDescripcion

            Case "2"
                'El articulo posee el segundo impuesto
                lcComando = "¢" & lcPrecio & lcCantidad & lcDescripcion

            Case "3"
                'El articulo posee el tercer impuesto
                lcComando = "£" & lcPrecio & lcCantidad & lcDescripcion

            Case "x"
                Dim lcRegistroImpuesto As Char
                Dim lnPorcentajeImpuesto As Decimal = CType(loParametros("lnPorcentajeImpuesto"), Decimal)

                ' The arguments True, False select column 1, the delete character for invoice
                ' items.
                lcRegistroImpuesto = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, True, False)

                If lcRegistroImpuesto = "x"c Then Throw New System.Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString)

                lcComando = lcRegistroImpuesto & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New System.Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)

        End Select

        If llComentariosAntesArticulo Then
            For Each lcComentario In loComentarios
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & lcComentario)
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If

        Me.llComandoValido = Me.loImpresora.SendCmd(lcComando)

        If Me.llComandoValido AndAlso Not llComentariosAntesArticulo Then
            For Each lcComentario In loComentarios
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & lcComentario)
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' loParametros is not read; only the result of "k" is kept in llComandoValido.
    ''' </summary>
    Sub mAnularUltimoArticuloFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloFF
        Me.llComandoValido = Me.loImpresora.SendCmd("k")
    End Sub
    Sub mAnularFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularFacturaFiscal
        ' This is the same "7" command that mResetearImpresora sends first. The invoice flag is
        ' cleared only when the printer accepted the cancel.
        Me.llComandoValido = Me.loImpresora.SendCmd("7")
        If Me.llComandoValido Then Me.llFacturaFiscalAbierta = False
    End Sub

    ''' <summary>
    ''' The defaults are a comment placed before the subtotal and no comment. With an empty
    ''' dictionary, as mAplicarDescuentoFF and mAplicarRecargoFF pass, only "3" is sent.
    ''' </summary>
    Sub mImprimirSubTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim lcComentarioLinea As String

        If loParametros.ContainsKey("llComentarioAntes") Then llComentarioAntes = CType(loParametros("llComentarioAntes"), Boolean)
        ' Trim removes outer spaces and line breaks, so a comment made only of blanks prints
        ' nothing.
        If loParametros.ContainsKey("lcComentario") Then lcComentario = Trim(CType(loParametros("lcComentario"), String))

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then

            ' The comment is split into lines at CR+LF, CR or LF, and each line is cut to 38
            ' characters. The result of each line sent before the subtotal is replaced by the next
            ' command's result, so the "3" result decides llComandoValido.
            For Each lcComentarioLinea In lcComentario.Split({ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.None)
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentarioLinea, 38))
            Next
        End If

        Me.llComandoValido = Me.loImpresora.SendCmd("3")
        ' Comments after the subtotal are sent only when "3" was accepted, and they stop at the
        ' first refusal. Split keeps empty entries, so a blank line inside the comment is sent as
        ' a bare "@". Example: "- DESTINO: X -" plus CR LF plus a cashier piece sends "3" followed
        ' by two "@" commands.
        If Me.llComandoValido AndAlso Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            For Each lcComentarioLinea In lcComentario.Split({ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.None)
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentarioLinea, 38))
                If Not Me.llComandoValido Then Exit For
            Next
        End If
    End Sub

    Sub mAplicarPagoParcialFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialFF
        ' lnMontoPago is required and must convert to Decimal. Amounts above 9999999999.99 throw
        ' before any rounding.
        Dim lnMonto As Decimal = CType(loParametros("lnMontoPago"), Decimal)
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String
        Dim lcMonto As String

        If lnMonto > 9999999999.99 Then
            Throw New System.Exception("Los pagos solo pueden ser por montos menores o iguales a 9999999999.99; monto indicado: " & lnMonto.ToString)
        End If

        lnMonto = Math.Round(lnMonto, 2)
        ' The form value is converted with CType, so a numeric string such as "3" works and a
        ' non-numeric one makes CType throw. A result below 1 or above 16 becomes 1.
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = CType(loParametros("lnFormaPago"), Integer)
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        lcFormaPago = Format(lnFormaPago, "00")
        ' The amount takes 10 integer and 2 decimal digits without the point: 150.75 gives
        ' "000000015075". With form 3 the command is "203000000015075", that is "2", two form
        ' digits and 12 amount digits.
        lcMonto = lnMonto.ToString("0000000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")

        Me.llComandoValido = Me.loImpresora.SendCmd("2" & lcFormaPago & lcMonto)
    End Sub

    Sub mAplicarPagoTotalFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalFF
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String
        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFP As String
            ' The form arrives as a string (pcForma or ""), and only text made of digits is
            ' converted. So "" or "EF" keep form 1, "05" becomes 5 and sends "105", and "0" or
            ' "17" fall back to 1. A digit string too large for Integer makes CType throw.
            lcFP = CType(loParametros("lnFormaPago"), String)
            If goImpresoraFiscalML1120.reEntero.IsMatch(lcFP) Then
                lnFormaPago = CType(lcFP, Integer)
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If
        lcFormaPago = Format(lnFormaPago, "00")

        Me.llComandoValido = Me.loImpresora.SendCmd("1" & lcFormaPago)
        If Not Me.llComandoValido Then Return

        ' The invoice flag is cleared only after the printer accepts the total payment; if the
        ' payment is refused, the flag stays True.
        llFacturaFiscalAbierta = False
    End Sub

    Sub mCerrarFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarFacturaFiscal
    End Sub

    Sub mAplicarDescuentoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        ' llEsPorcentaje and lnValorDescuento are required keys. llAplicarGlobal defaults to
        ' False, and llComentarioAntes defaults to True.
        Dim llEsPorcentaje As Boolean = CType(loParametros("llEsPorcentaje"), Boolean)
        Dim lnValorDescuento As Decimal = CType(loParametros("lnValorDescuento"), Decimal)
        Dim lcValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = CType(loParametros("llAplicarGlobal"), Boolean)
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = CType(loParametros("llComentarioAntes"), Boolean)
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(CType(loParametros("lcComentario"), String))
        End If

        ' Percentages must lie between 0 and 99.99 and fixed amounts between 0 and 9999999.99,
        ' checked before rounding. A value outside these ranges throws, and nothing is sent.
        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New System.Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " &
                                           lnValorDescuento.ToString)
            End If
        Else
            If lnValorDescuento < 0 OrElse lnValorDescuento > 9999999.99D Then
                Throw New System.Exception("El monto de descuento debe estar en el rango de 0.00 a 9999999.99; Monto indicado: " &
                                           lnValorDescuento.ToString)
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)
        ' A global discount first prints a subtotal through mImprimirSubTotalFF with an empty
        ' dictionary, so only "3" is sent; the result of "3" decides whether the discount follows.
        If llAplicarGlobal Then
            Dim loParametrosSubTotal As New Dictionary(Of String, Object)

            'Aplicando el descuento/recargo al subtotal
            mImprimirSubTotalFF(loParametrosSubTotal)
        End If
        ' Without the global subtotal, this test reads the result of whichever command ran last,
        ' so an earlier refusal also stops the discount here.
        If Not Me.llComandoValido Then Exit Sub

        '- Imprimir el comentario
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
        If Not Me.llComandoValido Then Exit Sub
        If llEsPorcentaje Then
            ' A percentage becomes four digits: 10.5 gives "10.50" and the command "p-1050". A
            ' fixed amount becomes nine digits: 25 gives "0000025.00" and the command
            ' "q-000002500".
            lcValor = lnValorDescuento.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("p-" & lcValor)
        Else
            lcValor = lnValorDescuento.ToString("0000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("q-" & lcValor)
        End If

        If Not Me.llComandoValido Then Exit Sub

        ' A comment after the discount is sent only when the discount command was accepted, cut to
        ' 40 characters like the one before it.
        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Same keys (with lnValorRecargo as the value), defaults, limits and order as
    ''' mAplicarDescuentoFF, but the commands use "p+" and "q+" instead of "p-" and "q-".
    ''' </summary>
    Sub mAplicarRecargoFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoFF
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = CType(loParametros("llEsPorcentaje"), Boolean)
        Dim lnValorRecargo As Decimal = CType(loParametros("lnValorRecargo"), Decimal)
        Dim lcValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = CType(loParametros("llAplicarGlobal"), Boolean)
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = CType(loParametros("llComentarioAntes"), Boolean)
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(CType(loParametros("lcComentario"), String))
        End If

        If llEsPorcentaje Then
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then
                Throw New System.Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString)
            End If
        Else
            If lnValorRecargo < 0 OrElse lnValorRecargo > 9999999.99D Then
                Throw New System.Exception("El monto de recargo debe estar en el rango de 0.00 a 9999999.99; Monto indicado: " & lnValorRecargo.ToString)
            End If
        End If

        lnValorRecargo = Math.Round(lnValorRecargo, 2)
        If llAplicarGlobal Then
            Dim loParametrosSubTotal As New Dictionary(Of String, Object)

            'Aplicando el descuento/recargo al subtotal
            mImprimirSubTotalFF(loParametrosSubTotal)
        End If
        If Not Me.llComandoValido Then Exit Sub
        '- Imprimir el comentario
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
        If Not Me.llComandoValido Then Exit Sub
        If llEsPorcentaje Then
            ' Example: a 5 percent surcharge formats as "05.00" and sends "p+0500".
            lcValor = lnValorRecargo.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("p+" & lcValor)
        Else
            lcValor = lnValorRecargo.ToString("0000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("q+" & lcValor)
        End If

        If Not Me.llComandoValido Then Exit Sub

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
    End Sub

    ''' <summary>
    ''' Sends "y" plus the trimmed lcCodigo; mImprimirFacturaFiscal calls this only for content of
    ''' exactly 12 digits.
    ''' </summary>
    Sub mImprimirBarrasPieFF(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirBarrasPieFF
        Dim lcTipo As String = CType(loParametros("lcTipo"), String).Trim.ToUpper
        Dim lcCodigo As String = CType(loParametros("lcCodigo"), String).Trim

        Me.llComandoValido = Me.loImpresora.SendCmd("y" & lcCodigo)
    End Sub

    'Relacionados CON ND
    Public Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirNDBFiscal
        ' Returns False with a fixed message before any command is sent; loDebito is not read.
        lcMensaje = "La impresora OKI MICROLINE 1120 no permite imprimir Notas de Débito."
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

    'Relacionados CON NC
    '#m goImpresoraFiscalGENERICA.mImprimirDevolucionFiscal
    Public Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal,
                                              ByRef lcMensaje As String) As Boolean Implements giFiscalGenerica.mImprimirDevolucionFiscal
        ' Same sequence as mImprimirFacturaFiscal, adapted for a credit note. The header text also
        ' takes the detalle_subtotal value and leaves out pcComentario; items go through
        ' mRegistrarArticuloNC; there is no bar code and no partial payment; and the first payment
        ' form closes the note. On success it saves the serial, the last credit-note number, the
        ' next Z number and the printer clock.
        Dim loDatosDoc As goDocumentoFiscal.strDocumento = loDevolucion.loDocumentoInterno
        Dim loCliente As New Dictionary(Of String, Object)
        Dim lcEncabezado As String
        Dim lnCantidadLineasEncabezado As Integer

        lcEncabezado = ""

        If CBool(loDatosDoc.mParametro("plIncluirVendedorAlImprimir", "Boolean")) Then
            lcEncabezado = "VENDEDOR :" & loDatosDoc.pcCodigoVendedor & "(" & loDatosDoc.pcNombreVendedor & ")" & ControlChars.CrLf
        End If
        If CBool(loDatosDoc.mParametro("plIncluirCajeroAlImprimir", "Boolean")) Then
            lcEncabezado = lcEncabezado + "CAJERO   :" & loDatosDoc.pcCodigoCajero & "(" & loDatosDoc.pcNombreCajero & ")" & ControlChars.CrLf
        End If

        ' detalle_subtotal comes from mDato rather than mParametro and is placed between the
        ' cashier line and the start comment.
        If Not String.IsNullOrEmpty(loDatosDoc.mDato("detalle_subtotal", "String")) Then
            lcEncabezado = lcEncabezado +
                           loDatosDoc.mDato("detalle_subtotal", "String") + ControlChars.CrLf
        End If
        If Not String.IsNullOrEmpty(loDatosDoc.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcEncabezado = lcEncabezado +
                           loDatosDoc.mParametro("pcComentarioInicioFacturaFiscal", "String") + ControlChars.CrLf
        End If
        'Asignando los datos del cliente
        loCliente.Clear()
        lnCantidadLineasEncabezado = 1

        Dim lnLongitudLinea = 39
        Dim lcLinea As String
        Dim lnIndice As Integer

        '- Encabezado: RIF del cliente
        If Not String.IsNullOrEmpty(loDatosDoc.pcRifCliente) Then
            lcLinea = "CI\RIF   :" & Strings.Left(loDatosDoc.pcRifCliente, lnLongitudLinea - 10)
            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
        End If
        '- Encabezado: Nombre del cliente (Razon Social)
        If Not String.IsNullOrEmpty(loDatosDoc.pcNombreCliente) Then
            Dim lcPrimeraLinea As String
            Dim lcSegundaLinea As String

            lcPrimeraLinea = "NOMBRE   :" & Strings.Left(loDatosDoc.pcNombreCliente, lnLongitudLinea - 10)
            lcSegundaLinea = Strings.Mid(loDatosDoc.pcNombreCliente, lnLongitudLinea - 10 + 1, lnLongitudLinea - 10)

            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcPrimeraLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            If lcSegundaLinea.Length > 0 Then
                loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), Space(10) & lcSegundaLinea)
                lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            End If
        End If
        '- Encabezado: Direccion del cliente
        If Not String.IsNullOrEmpty(loDatosDoc.pcDireccionCliente) Then
            Dim lcPrimeraLinea As String
            Dim lcSegundaLinea As String
            lcPrimeraLinea = "DIRECCIÓN:" & Strings.Left(loDatosDoc.pcDireccionCliente, lnLongitudLinea - 10)
            lcSegundaLinea = Strings.Mid(loDatosDoc.pcDireccionCliente, lnLongitudLinea - 10 + 1, lnLongitudLinea - 10)

            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcPrimeraLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            If lcSegundaLinea.Length > 0 Then
                loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), Space(10) & lcSegundaLinea)
                lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
            End If
        End If
        '- Encabezado: Telefonos del cliente
        If Not String.IsNullOrEmpty(loDatosDoc.pcTelefonoCliente) Then
            lcLinea = "TELÉFONO :" & Strings.Left(loDatosDoc.pcTelefonoCliente, lnLongitudLinea - 10)
            loCliente.Add("lcLinea" & Format(lnCantidadLineasEncabezado, "00"), lcLinea)
            lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
        End If

        Dim laLineas() As String
        Dim lcLineaEncabezado As String
        Dim loLineasEncabezado As ArrayList
        Dim lcTrozo As String

        ' Uses the same 37-character cutting and the same five-slot budget as the invoice header,
        ' shared with the customer lines counted above.
        laLineas = lcEncabezado.Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        loLineasEncabezado = New ArrayList
        For Each lcLineaEncabezado In laLineas
            lnIndice = lcLineaEncabezado.Length
            Do While lnIndice > 0
                If lnCantidadLineasEncabezado > 5 Then Exit Do
                lcTrozo = Mid(lcLineaEncabezado, 1, lnLongitudLinea - 2)
                lcLineaEncabezado = Mid(lcLineaEncabezado, lnLongitudLinea - 2 + 1)
                loLineasEncabezado.Add(lcTrozo)
                lnCantidadLineasEncabezado = lnCantidadLineasEncabezado + 1
                lnIndice = lcLineaEncabezado.Length
            Loop
        Next
        'Abrir la nota de credito
        mAbrirNotaDeCredito(loCliente)
        If Not Me.plComandoValido Then
            Return False
        End If

        Dim loParametros As New Dictionary(Of String, Object)
        Dim lnRenglonNumero As Integer
        Dim loRenglon As goDocumentoFiscal.strRenglonesDocumento
        Dim lcSubTotal As String
        Dim lcGuid As String
        Dim lcCarpetaTmp As String

        'Agregar los articulos
        loParametros.Clear()
        ' The dictionary is reused across items as for invoices. With code "x",
        ' mRegistrarArticuloNC builds "d" plus the digit for the item's tax rate.
        loParametros.Add("lnCantidad", 0D)
        loParametros.Add("lnPrecio", 0D)
        loParametros.Add("lcDescripcion", "")
        loParametros.Add("lcCodigoImpuesto", "x")
        loParametros.Add("lnPorcentajeImpuesto", 0D)
        loParametros.Add("llComentariosAntesArticulo", False)
        loParametros.Add("lcComentario1", "")
        For lnRenglonNumero = 0 To loDatosDoc.paRenglones.Count - 1
            loRenglon = loDatosDoc.paRenglones(lnRenglonNumero)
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
            mRegistrarArticuloNC(loParametros)
            If Not Me.plComandoValido Then Return False
        Next

        'Aplicar un descuento/recargo global en dependencia de si hay/no hay descuento general
        '----------------------------------------------------------------------------------------------------
        If loDatosDoc.poDescuento.pnMonto > 0 Then
            'Si hay un descuento general
            loParametros.Clear()
            ' Same discount and surcharge rule as for invoices, sent through the NC methods, which
            ' print their global subtotal with mImprimirSubTotalNC.
            loParametros.Add("llEsPorcentaje", True)
            loParametros.Add("lnValorDescuento", loDatosDoc.poDescuento.pnPorcentaje)
            loParametros.Add("llAplicarGlobal", True)
            mAplicarDescuentoNC(loParametros)
            If Not Me.plComandoValido Then Return False

            'Registrar una comision como recargo independiente
            If loDatosDoc.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", False)
                loParametros.Add("lnValorRecargo", loDatosDoc.poRecargo.pnMonto)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loParametros)
                If Not Me.plComandoValido Then Return False
            End If
        Else
            'No hay un descuento general
            If loDatosDoc.poRecargo.pnMonto > 0 Then
                loParametros.Clear()
                loParametros.Add("llEsPorcentaje", True)
                loParametros.Add("lnValorRecargo", loDatosDoc.poRecargo.pnPorcentaje)
                loParametros.Add("llAplicarGlobal", True)
                mAplicarRecargoNC(loParametros)
                If Not Me.plComandoValido Then Return False
            End If
        End If

        Dim lcLineaDocumento As String

        ' The subtotal comment starts with "#Documento: " and the documento_generado value when
        ' that value is present. The CR LF before the header pieces is added only when both exist,
        ' so no blank first line is sent.
        lcLineaDocumento = ""
        If Not String.IsNullOrEmpty(loDatosDoc.mDato("documento_generado", "String")) Then
            lcLineaDocumento = "#Documento: " & loDatosDoc.mDato("documento_generado", "String")
        End If
        lcSubTotal = lcLineaDocumento
        If lcLineaDocumento.Length > 0 AndAlso loLineasEncabezado.Count > 0 Then
            lcSubTotal = lcSubTotal & ControlChars.CrLf
        End If
        ' When there is neither a document line nor any header piece, the comment is empty and
        ' mImprimirSubTotalNC sends no "@" lines.
        lcSubTotal = lcSubTotal & String.Join(ControlChars.CrLf, loLineasEncabezado.ToArray())

        loParametros.Clear()
        loParametros.Add("llComentarioAntes", False)
        '+ Evitar que se imprima el encabezado del DF como subtotal
        loParametros.Add("lcComentario", lcSubTotal)
        mImprimirSubTotalNC(loParametros)

        If Not Me.plComandoValido Then Return False

        'Realizar el pago total
        If loDatosDoc.paFormasPago.Count > 0 Then
            loParametros.Clear()
            loParametros.Add("lnFormaPago", loDatosDoc.paFormasPago(0).pcForma)
            mAplicarPagoTotalNC(loParametros)
            If Not Me.plComandoValido Then Return False
        Else
            loParametros.Clear()
            loParametros.Add("lnFormaPago", "")
            mAplicarPagoTotalNC(loParametros)
            If Not Me.plComandoValido Then Return False
        End If
        lcGuid = System.Guid.NewGuid().ToString("N") & ".txt"
        lcCarpetaTmp = goConfiguracion.mObtenerCarpetaTemporal
        loParametros.Clear()
        loParametros.Add("lcDirectorioTemporal", lcCarpetaTmp)
        loParametros.Add("lcArchivoTemporal", lcGuid)
        loDatosDoc.mGuardarImpresoraFiscal(Me.mObtenerSerialImpresora(loParametros))
        ' The fiscal number saved is the printer's last credit-note number, padded to eight
        ' digits.
        loDatosDoc.mGuardarNumeroFiscal(Me.mObtenerUltimaNotaCredito(loParametros))
        loDatosDoc.mGuardarCierreZFiscal((CType(Me.mObtenerUltimoCierreDia(loParametros), Integer) + 1).ToString("0000"))
        loDatosDoc.mGuardarFechaFiscal(Me.mObtenerFechaImpresora(loParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True

    End Function
    '#m goImpresoraFiscalGENERICA.mAbrirNotaDeCredito
    Public Sub mAbrirNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirNotaDeCredito

        Dim lcValor As String
        Dim loEncabezado As New ArrayList
        Dim lcTextoEncabezado As String = ""
        Dim lcLineaEncabezado As String = ""
        ' This is -1 when no lcLineaNN key is present; in that case no command is sent and
        ' llComandoValido keeps its previous value.
        Dim lnLineasEncabezado As Integer = -1
        Dim lnLinea As Integer

        ' Raised before any header line is sent, and lowered below if one of the lines is refused;
        ' the "i" commands are the same as for the invoice header.
        Me.llNotaDeCreditoAbierta = True

        '- Cargar el arreglo de lineas del encabezado
        For lnLinea = 1 To 5
            lcValor = "lcLinea" & Format(lnLinea, "00")

            If loParametros.ContainsKey(lcValor) Then
                loEncabezado.Add(loParametros(lcValor))
                lnLineasEncabezado = lnLinea
            Else
                loEncabezado.Add("")
            End If

        Next lnLinea

        '- Imprimir el encabezado de la nota de credito fiscal
        For lnLinea = 1 To lnLineasEncabezado
            lcLineaEncabezado = Format(lnLinea, "00")
            lcTextoEncabezado = Me.mValidarCaracteresAdmitidos(CType(loEncabezado(lnLinea - 1), String))

            Me.llComandoValido = Me.loImpresora.SendCmd("i" & lcLineaEncabezado & lcTextoEncabezado)

            If Not Me.llComandoValido Then
                Me.llNotaDeCreditoAbierta = False
                Exit For
            End If
        Next lnLinea
    End Sub
    '#m goImpresoraFiscalGENERICA.mRegistrarArticuloNC
    Sub mRegistrarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mRegistrarArticuloNC
        ' Same required keys, range checks, rounding and field layout as mRegistrarArticuloFF, but
        ' the command starts with "d" plus a digit, and comments are cut to 40 characters.
        Dim lnPrecio As Decimal = CType(loParametros("lnPrecio"), Decimal)
        Dim lnCantidad As Decimal = CType(loParametros("lnCantidad"), Decimal)
        Dim lcCodigoImpuesto As String = Trim(CType(loParametros("lcCodigoImpuesto"), String)).ToLower
        Dim lcComentario As String
        Dim lcDescripcion As String = Me.mValidarCaracteresAdmitidos(CType(loParametros("lcDescripcion"), String))

        If lnPrecio > 99999999.99D Then Throw New System.Exception("El precio máximo para un artículo es de 99999999.99; precio indicado: " & lnPrecio.ToString)
        If lnPrecio < 0D Then Throw New System.Exception("El precio para un artículo no puede ser negativo; precio indicado: " & lnPrecio.ToString)
        If lnCantidad > 99999.999D Then Throw New System.Exception("La cantidad máxima para un artículo es de 99999.999; cantidad indicado: " & lnCantidad.ToString)
        If lnCantidad < 0D Then Throw New System.Exception("La cantidad para un artículo no puede ser negativa; cantidad indicado: " & lnCantidad.ToString)

        lnPrecio = Math.Round(lnPrecio, 2)
        lnCantidad = Math.Round(lnCantidad, 3)

        Dim lcPrecio, lcCantidad As String
        Dim loComentarios As New ArrayList
        Dim llComentariosAntesArticulo As Boolean = False
        Dim lnIndice As Integer
        Dim lcIndice As String

        If loParametros.ContainsKey("llComentariosAntesArticulo") Then
            llComentariosAntesArticulo = CType(loParametros("llComentariosAntesArticulo"), Boolean)
        End If
        For lnIndice = 1 To 5
            lcIndice = "lcComentario" & lnIndice.ToString
            If loParametros.ContainsKey(lcIndice) Then
                loComentarios.Add(Left(CType(loParametros(lcIndice), String), 40))
            End If
        Next lnIndice

        '- Parametros del articulo
        lcPrecio = lnPrecio.ToString("00000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcCantidad = lnCantidad.ToString("00000.000", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        lcDescripcion = Left(lcDescripcion & Space(goImpresoraFiscalML1120.KC_LONGITUD_MAXIMA_ARTICULO),
                             goImpresoraFiscalML1120.KC_LONGITUD_MAXIMA_ARTICULO)

        'Registrar el articulo
        Dim lcComando As String

        ' Example: 2 units at 12.5 with code "1" build "d1" + "0000001250" + "00002000" + the
        ' 120-character description.
        Select Case lcCodigoImpuesto

            Case "e"
                'El articulo posee el impuesto de la factura
                lcComando = "d0" & lcPrecio & lcCantidad & lcDescripcion

            Case "1"
                'El articulo posee el primer impuesto
                lcComando = "d1" & lcPrecio & lcCantidad & lcDescripcion

            Case "2"
                'El articulo posee el segundo impuesto
                lcComando = "d2" & lcPrecio & lcCantidad & lcDescripcion

            Case "3"
                'El articulo posee el tercer impuesto
                lcComando = "d3" & lcPrecio & lcCantidad & lcDescripcion

            Case "x"
                Dim lcRegistroImpuesto As Char
                Dim lnPorcentajeImpuesto As Decimal = CType(loParametros("lnPorcentajeImpuesto"), Decimal)

                ' The arguments False, True select column 2, which holds "0" to "3", so the
                ' command starts with "d0" to "d3", just as with the literal codes.
                lcRegistroImpuesto = Me.mObtenerCodigoImpuesto(lnPorcentajeImpuesto, False, True)

                If lcRegistroImpuesto = "x"c Then Throw New System.Exception("El porcentaje de impuesto indicado no está registrado en la impresora; impuesto indicado: " & lnPorcentajeImpuesto.ToString)
                lcComando = "d" & lcRegistroImpuesto & lcPrecio & lcCantidad & lcDescripcion

            Case Else
                Throw New System.Exception("El código de impuesto indicado no es válido; impuesto indicado: " & lcCodigoImpuesto)

        End Select

        If llComentariosAntesArticulo Then
            For Each lcComentario In loComentarios
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & lcComentario)
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If

        Me.llComandoValido = Me.loImpresora.SendCmd(lcComando)

        If Me.llComandoValido AndAlso Not llComentariosAntesArticulo Then
            For Each lcComentario In loComentarios
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & lcComentario)
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If

    End Sub
    '#m goImpresoraFiscalGENERICA.mEliminarArticuloNC
    Public Sub mEliminarArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mEliminarArticuloNC
        Throw New System.Exception("FALTA PROGRAMAR!!!")
    End Sub
    '#m goImpresoraFiscalGENERICA.mAnularUltimoArticuloNC
    Public Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularUltimoArticuloNC
        Me.llComandoValido = Me.loImpresora.SendCmd("k")
    End Sub
    '#m goImpresoraFiscalGENERICA.mAnularNotaDeCredito
    Sub mAnularNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAnularNotaDeCredito
        ' Sends the same "7" as mAnularFacturaFiscal; the credit-note flag is cleared only when
        ' the printer accepts it.
        Me.llComandoValido = Me.loImpresora.SendCmd("7")
        If Me.llComandoValido Then Me.llNotaDeCreditoAbierta = False
    End Sub
    '#m goImpresoraFiscalGENERICA.mImprimirSubTotalNC
    Sub mImprimirSubTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirSubTotalNC
        ' Reads the same optional keys with the same defaults as mImprimirSubTotalFF, and prints
        ' the comment lines before or after "3", cut to 38 characters.
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim lcComentarioLinea As String

        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = CType(loParametros("llComentarioAntes"), Boolean)
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(CType(loParametros("lcComentario"), String))
        End If

        If llComentarioAntes AndAlso lcComentario.Length > 0 Then

            For Each lcComentarioLinea In lcComentario.Split({ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.None)
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentarioLinea, 38))
            Next
        End If
        Me.llComandoValido = Me.loImpresora.SendCmd("3")
        If Me.llComandoValido AndAlso Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            For Each lcComentarioLinea In lcComentario.Split({ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.None)
                Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentarioLinea, 38))
                If Not Me.llComandoValido Then Exit Sub
            Next
        End If
        Me.llComandoValido = Me.loImpresora.SendCmd("3")
    End Sub
    '#m goImpresoraFiscalGENERICA.mAplicarPagoParcialNC
    Sub mAplicarPagoParcialNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoParcialNC
        ' Same checks and command layout as mAplicarPagoParcialFF: "2", two form digits and 12
        ' amount digits.
        Dim lnMonto As Decimal = CType(loParametros("lnMontoPago"), Decimal)
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String
        Dim lcMonto As String

        If lnMonto > 9999999999.99 Then
            Throw New System.Exception("Los pagos solo pueden ser por montos menores o iguales a 9999999999.99; monto indicado: " & lnMonto.ToString)
        End If

        lnMonto = Math.Round(lnMonto, 2)
        If loParametros.ContainsKey("lnFormaPago") Then
            lnFormaPago = CType(loParametros("lnFormaPago"), Integer)
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If

        lcFormaPago = Format(lnFormaPago, "00")
        lcMonto = lnMonto.ToString("0000000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")

        Me.llComandoValido = Me.loImpresora.SendCmd("2" & lcFormaPago & lcMonto)
    End Sub
    '#m goImpresoraFiscalGENERICA.mAplicarPagoTotalNC
    Sub mAplicarPagoTotalNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarPagoTotalNC
        ' Form parsing is the same as in mAplicarPagoTotalFF, but the command starts with "f"
        ' instead of "1"; for example, form "02" sends "f02".
        Dim lnFormaPago As Integer = 1
        Dim lcFormaPago As String

        If loParametros.ContainsKey("lnFormaPago") Then
            Dim lcFP As String
            lcFP = CType(loParametros("lnFormaPago"), String)
            If goImpresoraFiscalML1120.reEntero.IsMatch(lcFP) Then
                lnFormaPago = CType(lcFP, Integer)
            End If
            If lnFormaPago < 1 OrElse lnFormaPago > 16 Then
                lnFormaPago = 1
            End If
        End If
        lcFormaPago = Format(lnFormaPago, "00")

        Me.llComandoValido = Me.loImpresora.SendCmd("f" & lcFormaPago)

        If Me.llComandoValido Then
            ' The credit-note flag is cleared only when the printer accepts the payment.
            Me.llNotaDeCreditoAbierta = False
        End If

    End Sub
    '#m goImpresoraFiscalGENERICA.mCerrarNotaDeCredito
    Sub mCerrarNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarNotaDeCredito
    End Sub
    '#m goImpresoraFiscalGENERICA.mAplicarDescuentoNC
    Sub mAplicarDescuentoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarDescuentoNC
        ' Same keys, defaults, limits and commands ("p-" or "q-") as mAplicarDescuentoFF; here the
        ' global subtotal is printed by mImprimirSubTotalNC.
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = CType(loParametros("llEsPorcentaje"), Boolean)
        Dim lnValorDescuento As Decimal = CType(loParametros("lnValorDescuento"), Decimal)
        Dim lcValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = CType(loParametros("llAplicarGlobal"), Boolean)
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = CType(loParametros("llComentarioAntes"), Boolean)
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(CType(loParametros("lcComentario"), String))
        End If

        If llEsPorcentaje Then
            If lnValorDescuento < 0 OrElse lnValorDescuento > 99.99D Then
                Throw New System.Exception("El porcentaje de descuento debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " &
                                           lnValorDescuento.ToString)
            End If
        Else
            If lnValorDescuento < 0 OrElse lnValorDescuento > 9999999.99D Then
                Throw New System.Exception("El monto de descuento debe estar en el rango de 0.00 a 9999999.99; Monto indicado: " &
                                           lnValorDescuento.ToString)
            End If
        End If

        lnValorDescuento = Math.Round(lnValorDescuento, 2)
        If llAplicarGlobal Then
            Dim loParametrosSubTotal As New Dictionary(Of String, Object)

            'Aplicando el descuento/recargo al subtotal
            mImprimirSubTotalNC(loParametrosSubTotal)
        End If
        If Not Me.llComandoValido Then Exit Sub

        '- Imprimir el comentario
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
        If Not Me.llComandoValido Then Exit Sub
        If llEsPorcentaje Then
            lcValor = lnValorDescuento.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("p-" & lcValor)
        Else
            lcValor = lnValorDescuento.ToString("0000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("q-" & lcValor)
        End If

        If Not Me.llComandoValido Then Exit Sub

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
    End Sub
    '#m goImpresoraFiscalGENERICA.mAplicarRecargoNC
    Sub mAplicarRecargoNC(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAplicarRecargoNC
        ' Same keys, defaults, limits and commands ("p+" or "q+") as mAplicarRecargoFF; here the
        ' global subtotal is printed by mImprimirSubTotalNC.
        Dim llComentarioAntes As Boolean = True
        Dim lcComentario As String = ""
        Dim llAplicarGlobal As Boolean = False
        Dim llEsPorcentaje As Boolean = CType(loParametros("llEsPorcentaje"), Boolean)
        Dim lnValorRecargo As Decimal = CType(loParametros("lnValorRecargo"), Decimal)
        Dim lcValor As String = ""

        If loParametros.ContainsKey("llAplicarGlobal") Then
            llAplicarGlobal = CType(loParametros("llAplicarGlobal"), Boolean)
        End If
        If loParametros.ContainsKey("llComentarioAntes") Then
            llComentarioAntes = CType(loParametros("llComentarioAntes"), Boolean)
        End If
        If loParametros.ContainsKey("lcComentario") Then
            lcComentario = Trim(CType(loParametros("lcComentario"), String))
        End If

        If llEsPorcentaje Then
            If lnValorRecargo < 0 OrElse lnValorRecargo > 99.99D Then
                Throw New System.Exception("El porcentaje de recargo debe estar en el rango de 0.00 a 99.99; Porcentaje indicado: " & lnValorRecargo.ToString)
            End If
        Else
            If lnValorRecargo < 0 OrElse lnValorRecargo > 9999999.99D Then
                Throw New System.Exception("El monto de recargo debe estar en el rango de 0.00 a 9999999.99; Monto indicado: " & lnValorRecargo.ToString)
            End If
        End If

        lnValorRecargo = Math.Round(lnValorRecargo, 2)
        If llAplicarGlobal Then
            Dim loParametrosSubTotal As New Dictionary(Of String, Object)

            'Aplicando el descuento/recargo al subtotal
            mImprimirSubTotalNC(loParametrosSubTotal)
        End If
        If Not Me.llComandoValido Then Exit Sub
        '- Imprimir el comentario
        If llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If
        If Not Me.llComandoValido Then Exit Sub
        If llEsPorcentaje Then
            lcValor = lnValorRecargo.ToString("00.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("p+" & lcValor)
        Else
            lcValor = lnValorRecargo.ToString("0000000.00", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
            Me.llComandoValido = Me.loImpresora.SendCmd("q+" & lcValor)
        End If

        If Not Me.llComandoValido Then Exit Sub

        If Not llComentarioAntes AndAlso lcComentario.Length > 0 Then
            Me.llComandoValido = Me.loImpresora.SendCmd("@" & Strings.Left(lcComentario, 40))
        End If

    End Sub

    'Relacionados con DNF
    Public Sub mAbrirDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mAbrirDocumentoNoFiscal
        ' Opening a non-fiscal document only prints its first line, through mImprimirTextoNoFiscal
        ' with the same parameters.
        mImprimirTextoNoFiscal(lcTextoNoFiscal, loParametros)
    End Sub
    Public Sub mImprimirTextoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirTextoNoFiscal
        ' When the printer does not answer, the method returns without sending anything;
        ' plConexionAbierta has then already set llComandoValido to False.
        If Not Me.plConexionAbierta Then Return

        Dim lcNegrita As String = "0"
        Dim lcFormato As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            ' lcFormato is trimmed but compared case-sensitively: "n", "c", "nc", "e" and "d" each
            ' map to one character, and anything else, including "N", gives "0".
            Select Case Strings.Trim(CType(loParametros("lcFormato"), String))
                Case "n"
                    lcFormato = "*"
                Case "c"
                    lcFormato = "!"
                Case "nc"
                    lcFormato = "¡"
                Case "e"
                    lcFormato = ">"
                Case "d"
                    lcFormato = "$"
                Case Else
                    lcFormato = "0"
            End Select

        End If

        ' The text is filtered, then padded or cut to exactly 80 characters, so the command is
        ' "8", "0", the format character and 80 characters of text.
        lcTextoNoFiscal = Strings.Left(Me.mValidarCaracteresAdmitidos(lcTextoNoFiscal) & Space(80), 80)

        Me.llComandoValido = Me.loImpresora.SendCmd("8" & lcNegrita & lcFormato & lcTextoNoFiscal)
    End Sub

    Public Sub mCerrarDocumentoNoFiscal(ByVal lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mCerrarDocumentoNoFiscal
        If Not Me.plConexionAbierta Then Return

        ' Same as mImprimirTextoNoFiscal, except that the second character is "1" and the text is
        ' filtered without being padded or cut to 80.
        Dim lcNegrita As String = "1"
        Dim lcFormato As String = "0"

        If loParametros.ContainsKey("lcFormato") Then
            Select Case Strings.Trim(CType(loParametros("lcFormato"), String))
                Case "n"
                    lcFormato = "*"
                Case "c"
                    lcFormato = "!"
                Case "nc"
                    lcFormato = "¡"
                Case "e"
                    lcFormato = ">"
                Case "d"
                    lcFormato = "$"
                Case Else
                    lcFormato = "0"
            End Select
        End If

        lcTextoNoFiscal = Me.mValidarCaracteresAdmitidos(lcTextoNoFiscal)

        Me.llComandoValido = Me.loImpresora.SendCmd("8" & lcNegrita & lcFormato & lcTextoNoFiscal)
    End Sub

    'Relacionados CON los cierres 
    Sub mImprimirCierreX(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreX
        ' Both keys are required. A detailed closure sends "I0X" and any other closure sends
        ' "I1X"; when llBorrarLuegoDeImprimir is True, "X1X" follows.
        Dim llCierreDetallado As Boolean = CType(loParametros("llCierreDetallado"), Boolean)
        Dim llBorrarLuegoDeImprimir As Boolean = CType(loParametros("llBorrarLuegoDeImprimir"), Boolean)
        Dim lcTipo As String

        If llCierreDetallado Then lcTipo = "0" Else lcTipo = "1"

        Me.loImpresora.SendCmd("I" & lcTipo & "X")
        If llBorrarLuegoDeImprimir Then
            Me.loImpresora.SendCmd("X1X")
        End If
    End Sub
    Sub mImprimirCierreZ(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mImprimirCierreZ
        ' Same as mImprimirCierreX with Z: "I0Z" or "I1Z", then "X1Z" when llBorrarLuegoDeImprimir
        ' is True.
        Dim llCierreDetallado As Boolean = CType(loParametros("llCierreDetallado"), Boolean)
        Dim llBorrarLuegoDeImprimir As Boolean = CType(loParametros("llBorrarLuegoDeImprimir"), Boolean)
        Dim lcTipo As String

        If llCierreDetallado Then lcTipo = "0" Else lcTipo = "1"

        Me.loImpresora.SendCmd("I" & lcTipo & "Z")
        If llBorrarLuegoDeImprimir Then
            Me.loImpresora.SendCmd("X1Z")
        End If
    End Sub
    Function mObtenerReporteFacturasFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteFacturasFecha
        Return ""
    End Function
    Function mObtenerReporteNotasCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteNotasCreditoFecha
        Return ""
    End Function
    Function mObtenerReporteDNFFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteDNFFecha
        Return ""
    End Function
    'Relacion con Cierre Z
    Function mObtenerReporteCierresZFecha(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerReporteCierresZFecha
        Return ""
    End Function
    Sub mImprimirReporteFechaCierreX() Implements giFiscalGenerica.mImprimirReporteFechaCierreX
    End Sub
    Sub mImprimirReporteFechaCierreZ() Implements giFiscalGenerica.mImprimirReporteFechaCierreZ
    End Sub
    Sub mImprimirReporteNumeroCierreX() Implements giFiscalGenerica.mImprimirReporteNumeroCierreX
    End Sub
    Sub mImprimirReporteNumeroCierreZ() Implements giFiscalGenerica.mImprimirReporteNumeroCierreZ
    End Sub

    'Relacionados con la verificacion en ML y codificar
    Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalFecha
        ' Each date becomes a literal "0" plus yyMMdd, seven characters in all, and the command is
        ' "Rf" plus the from value and the to value; the time part is not used.
        Dim ldDesdeFecha As Date = CDate(loParametros.Item("ldDesdeFecha"))
        Dim ldHastaFecha As Date = CDate(loParametros.Item("ldHastaFecha"))

        Dim lcfechaDesde As String
        Dim lcfechaHasta As String

        lcfechaDesde = ldDesdeFecha.ToString("0yyMMdd")
        lcfechaHasta = ldHastaFecha.ToString("0yyMMdd")

        Dim lcComando As String = "Rf" & lcfechaDesde & lcfechaHasta
        Me.llComandoValido = Me.loImpresora.SendCmd(lcComando)

    End Sub
    Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirFacturaFiscalNumero

        ' Accepts seven digits, or eight digits starting with 0, which is the format
        ' mObtenerUltimaFactura returns; "00001234" becomes "0001234". Anything else, such as an
        ' unpadded "1234", throws before any command is sent.
        Dim lcDesdeFactura As String = CType(loParametros("lcDesdeFactura"), String).Trim
        Dim lcHastaFactura As String = CType(loParametros("lcHastaFactura"), String).Trim


        If Text.RegularExpressions.Regex.IsMatch(lcDesdeFactura, "^0[0-9]{7}$") Then '8 digitos, primero es 0
            lcDesdeFactura = Right(lcDesdeFactura, 7)
        End If

        If Text.RegularExpressions.Regex.IsMatch(lcHastaFactura, "^0[0-9]{7}$") Then '8 digitos, primero es 0
            lcHastaFactura = Right(lcHastaFactura, 7)
        End If

        If Not Text.RegularExpressions.Regex.IsMatch(lcDesdeFactura, "^[0-9]{7}$") Then '7 digitos
            Throw New Exception("El parámetro 'Factura de Inicio' debe tener exactamente 7 dígitos: '" & lcDesdeFactura & "'.")
        End If

        If Not Text.RegularExpressions.Regex.IsMatch(lcHastaFactura, "^[0-9]{7}$") Then '7 digitos
            Throw New Exception("El parámetro 'Factura de Fin' debe tener exactamente 7 dígitos: '" & lcHastaFactura & "'.")
        End If

        Me.llComandoValido = Me.loImpresora.SendCmd("RF" & lcDesdeFactura & lcHastaFactura)
    End Sub
    Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoFecha
        ' Same date handling as mReimprimirFacturaFiscalFecha, with "Rc" as the command prefix.
        Dim ldDesdeFecha As Date = CDate(loParametros.Item("ldDesdeFecha"))
        Dim ldHastaFecha As Date = CDate(loParametros.Item("ldHastaFecha"))

        Dim lcfechaDesde As String
        Dim lcfechaHasta As String

        lcfechaDesde = ldDesdeFecha.ToString("0yyMMdd")
        lcfechaHasta = ldHastaFecha.ToString("0yyMMdd")

        Dim lcComando As String = "Rc" & lcfechaDesde & lcfechaHasta
        Me.llComandoValido = Me.loImpresora.SendCmd(lcComando)

    End Sub
    Sub mReimprimirNotaDeCreditoNumero(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mReimprimirNotaDeCreditoNumero
    End Sub
    Sub mReimprimirDocumentoNoFiscalFecha() Implements giFiscalGenerica.mReimprimirDocumentoNoFiscalFecha
    End Sub
    Sub mReimprimirDocumentoNoFiscalNumero() Implements giFiscalGenerica.mReimprimirDocumentoNoFiscalNumero
    End Sub
    Sub mReimprimirCierreXFecha() Implements giFiscalGenerica.mReimprimirCierreXFecha
    End Sub
    Sub mReimprimirCierreXNumero() Implements giFiscalGenerica.mReimprimirCierreXNumero
    End Sub
    Sub mReimprimirCierreZFecha() Implements giFiscalGenerica.mReimprimirCierreZFecha
    End Sub
    Sub mReimprimirCierreZNumero() Implements giFiscalGenerica.mReimprimirCierreZNumero
    End Sub
    Sub mReimprimirReporteCierreFecha() Implements giFiscalGenerica.mReimprimirReporteCierreFecha
    End Sub
    Sub mReimprimirReporteCierreNumero() Implements giFiscalGenerica.mReimprimirReporteCierreNumero
    End Sub

    Private reSeccion As New Text.RegularExpressions.Regex("(?<S>[A-Z][A-Z ]+[A-Z])", Text.RegularExpressions.RegexOptions.Compiled)
    ''' <summary>
    ''' Finds "FECHA: " followed by 6 to 10 date characters (digits, dots, slashes, backslashes or
    ''' hyphens), then "HORA: " with hh:mm; the F and H groups supply the closure date and time.
    ''' </summary>
    Private reFechaZ As New Text.RegularExpressions.Regex("FECHA: (?<F>[\d\.\/\\-]{6,10})\s+HORA: (?<H>\d\d:\d\d)", Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Each payment type has an A pattern for the left column (at line start and followed by two
    ''' spaces) and a B pattern for text after two spaces. On "EFECTIVO 1 100,00  EFECTIVO 2 50,00"
    ''' both patterns match: A captures 100,00, B captures 50,00, and both are added to
    ''' pnBrutoEfectivo.
    ''' </summary>
    Private rePagoEfectivoA As New Text.RegularExpressions.Regex("^EFECTIVO [0-9]\s*[a-zA-Z]* (?<M>[\d.,]+)  ", Text.RegularExpressions.RegexOptions.Compiled)
    Private rePagoEfectivoB As New Text.RegularExpressions.Regex("  EFECTIVO [0-9]\s*[a-zA-Z]* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private rePagoTarjetaA As New Text.RegularExpressions.Regex("^TARJETA [0-9]\s*[a-zA-Z]* (?<M>[\d.,]+)  ", Text.RegularExpressions.RegexOptions.Compiled)
    Private rePagoTarjetaB As New Text.RegularExpressions.Regex("  TARJETA [0-9]\s*[a-zA-Z]* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private rePagoChequeA As New Text.RegularExpressions.Regex("^CHEQUE [0-9]\s*[a-zA-Z]* (?<M>[\d.,]+)  ", Text.RegularExpressions.RegexOptions.Compiled)
    Private rePagoChequeB As New Text.RegularExpressions.Regex("  CHEQUE [0-9]\s*[a-zA-Z]* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    ''' <summary>
    ''' For exempt amounts, A takes the number just before "  NC" plus any character plus "EXENTO"
    ''' as the invoice figure. B takes the last number after that marker as the credit-note figure,
    ''' because its greedy .* leaves only the final space-number pair for M.
    ''' </summary>
    Private rePagoExentoA As New Text.RegularExpressions.Regex("^EXENTO.* (?<M>[\d.,]+)  NC.EXENTO", Text.RegularExpressions.RegexOptions.Compiled)
    Private rePagoExentoB As New Text.RegularExpressions.Regex("  NC.EXENTO.* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    ''' <summary>
    ''' reIvaVenta requires the NC IVA marker later on the same line and captures the number just
    ''' before it; reIvaNDC below captures the last number after that marker.
    ''' </summary>
    Private reIvaVenta As New Text.RegularExpressions.Regex("^IVA.* (?<M>[\d.,]+)  NC.IVA", Text.RegularExpressions.RegexOptions.Compiled)
    ''' <summary>
    ''' The last-number and count patterns capture the final run of digits on the matching line.
    ''' </summary>
    Private reUltimaFact As New Text.RegularExpressions.Regex("ULT.FACTURA.* (?<N>[\d]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private reCantidadFact As New Text.RegularExpressions.Regex("#FACD.* (?<N>[\d]+)", Text.RegularExpressions.RegexOptions.Compiled)

    Private reBrutoNDC As New Text.RegularExpressions.Regex("TTL NC.* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private reIvaNDC As New Text.RegularExpressions.Regex("  NC.IVA.* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private reUltimaNDC As New Text.RegularExpressions.Regex("ULT.NOTA.CREDITO.* (?<N>[\d]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private reCantidadNDC As New Text.RegularExpressions.Regex("#NCD.* (?<N>[\d]+)", Text.RegularExpressions.RegexOptions.Compiled)

    Private reBrutoDesc As New Text.RegularExpressions.Regex("SUBTTL DESCUENTOS.* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)
    Private reIvaDesc As New Text.RegularExpressions.Regex("IVA DESCUENTOS.* (?<M>[\d.,]+)", Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Width of the description field in item commands; descriptions are padded or cut to this
    ''' length.
    ''' </summary>
    Private Const KC_LONGITUD_MAXIMA_ARTICULO As Integer = 120
    Private ln_PU_Maximo As Decimal = 99999999.99D
    Private lc_Formato_PU As String = "00000000.00"

    Private Property rePagoTarjeta

    ''' <summary>
    ''' Reads the closure counter from the S1 data and passes it as text to mLeerCierreDiaPorNumero;
    ''' for example, 42 is passed as "42", which that method pads to "0042" and "0000042".
    ''' </summary>
    Public Function mLeerUltimoCierreDia() As goDatosCierre Implements giFiscalGenerica.mLeerUltimoCierreDia

        Dim loRetorno As New goDatosCierre
        Dim lnUltimoCierre As Integer
        Dim loDatos As S1PrinterData

        loDatos = Me.loImpresora.GetS1PrinterData()
        lnUltimoCierre = loDatos.DailyClosureCounter

        Return Me.mLeerCierreDiaPorNumero(lnUltimoCierre.ToString)

    End Function

    Public Function mLeerCierreDiaPorNumero(ByVal lcNumeroCierreZ As String) As goDatosCierre Implements giFiscalGenerica.mLeerCierreDiaPorNumero
        Dim loRetorno As New goDatosCierre
        ' The report is written to a file in the configured temporary folder, named "~" plus the
        ' first 10 upper-case hex characters of a new GUID and "-Z1.txt".
        Dim lcArchivoTemporal As String = goConfiguracion.mObtenerCarpetaTemporal & _
                                          "/~" & _
                                          System.Guid.NewGuid().ToString("N").ToUpper().Substring(0, 10)
        Dim lcArchivoZ1 As String = lcArchivoTemporal & "-Z1.txt"
        ' The es-VE culture is used to parse the dates and amounts found in the report text.
        Dim loCultura As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("es-VE")

        'Obtener el serial y registro de la impresora
        Dim loDatos As S1PrinterData

        loDatos = Me.loImpresora.GetS1PrinterData()
        loRetorno.pcImpresora = loDatos.RegisteredMachineNumber

        ' pcDocumento keeps 4 characters: a longer number is cut to its first four, and a shorter
        ' one is left-padded with zeros, so "42" gives "0042".
        If lcNumeroCierreZ.Length > 4 Then
            loRetorno.pcDocumento = Left(lcNumeroCierreZ, 4)
        Else
            loRetorno.pcDocumento = Right("0000" & lcNumeroCierreZ, 4)
        End If

        ' The command needs a 7-digit number, used twice as both the from and to values: "42"
        ' gives "U4Z00000420000042".
        If lcNumeroCierreZ.Length > 7 Then
            lcNumeroCierreZ = Left(lcNumeroCierreZ, 7)
        Else
            lcNumeroCierreZ = Right("0000000" & lcNumeroCierreZ, 7)
        End If

        'Obtener el reporte Z1
        Dim lcCmd As String = "U4Z" & lcNumeroCierreZ & lcNumeroCierreZ

        ' UploadReportCmd writes the report text to lcArchivoZ1, which is read and deleted
        ' immediately afterwards.
        Me.loImpresora.UploadReportCmd(lcCmd, lcArchivoZ1)

        Dim lcReporteZ1 As String = My.Computer.FileSystem.ReadAllText(lcArchivoZ1)
        System.IO.File.Delete(lcArchivoZ1)

        ' LF characters are removed and the text is then split on CR, so both CR LF and a lone CR
        ' end a line.
        lcReporteZ1 = lcReporteZ1.Replace(vbLf, "")

        ' An empty or near-empty report (fewer than 3 characters) returns at once with the
        ' document number in brackets, such as "[0042]", and the PC's current time, without
        ' setting any amount.
        If System.String.IsNullOrWhiteSpace(lcReporteZ1) OrElse lcReporteZ1.Length < 3 Then
            loRetorno.pcDocumento = "[" & loRetorno.pcDocumento & "]"
            loRetorno.pdFecha = System.DateTime.Now

            Return loRetorno
        End If

        Dim laZ1Lines() As String = lcReporteZ1.Split(Chr(13))
        Dim llBuscandoFechaYHoraZ As Boolean = True
        Dim lcFecha As String
        Dim ldFecha As DateTime


        For Each lcLinea As String In laZ1Lines
            ' The first line that starts with "REPORTE Z" (in any case) and contains "FECHA"
            ' supplies the date and time. Lines before and after it go to the amount patterns, but
            ' this line itself is not scanned for amounts.
            If llBuscandoFechaYHoraZ AndAlso lcLinea.StartsWith("REPORTE Z", System.StringComparison.InvariantCultureIgnoreCase) AndAlso lcLinea.Contains("FECHA") Then

                lcFecha = reFechaZ.Match(lcLinea).Groups("F").Value
                ldFecha = Nothing
                ' If the date text does not parse, ldFecha keeps the default Date (year 1, month
                ' 1, day 1) and that date is used; an empty HORA group makes Integer.Parse throw.
                System.DateTime.TryParse(lcFecha, loCultura.DateTimeFormat, Globalization.DateTimeStyles.None, ldFecha)
                Dim lnAno As Integer = ldFecha.Year
                Dim lnMes As Integer = ldFecha.Month
                Dim lnDia As Integer = ldFecha.Day

                lcFecha = reFechaZ.Match(lcLinea).Groups("H").Value

                Dim lnHora As Integer = Integer.Parse(Left(lcFecha, 2))
                Dim lnMinutos As Integer = Integer.Parse(Right(lcFecha, 2))

                loRetorno.pdFecha = New DateTime(lnAno, lnMes, lnDia, lnHora, lnMinutos, 0)
                llBuscandoFechaYHoraZ = False

            Else

                ' Each pattern is tested on its own, so one line can add to several totals.
                ' Amounts accumulate with += across all matching lines and are parsed with es-VE,
                ' so "1.234,56" is read as 1234.56.
                If rePagoEfectivoA.IsMatch(lcLinea) Then
                    lcFecha = rePagoEfectivoA.Match(lcLinea).Groups("M").Value
                    loRetorno.pnBrutoEfectivo += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoEfectivoB.IsMatch(lcLinea) Then
                    lcFecha = rePagoEfectivoB.Match(lcLinea).Groups("M").Value
                    loRetorno.pnBrutoEfectivo += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoTarjetaA.IsMatch(lcLinea) Then
                    lcFecha = rePagoTarjetaA.Match(lcLinea).Groups("M").Value
                    loRetorno.pnBrutoTarjeta += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoTarjetaB.IsMatch(lcLinea) Then
                    lcFecha = rePagoTarjetaB.Match(lcLinea).Groups("M").Value
                    loRetorno.pnBrutoTarjeta += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoChequeA.IsMatch(lcLinea) Then
                    lcFecha = rePagoChequeA.Match(lcLinea).Groups("M").Value
                    loRetorno.pnBrutoCheque += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoChequeB.IsMatch(lcLinea) Then
                    lcFecha = rePagoChequeB.Match(lcLinea).Groups("M").Value
                    loRetorno.pnBrutoCheque += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoExentoA.IsMatch(lcLinea) Then
                    lcFecha = rePagoExentoA.Match(lcLinea).Groups("M").Value
                    loRetorno.pnFactura_Exento += Decimal.Parse(lcFecha, loCultura)
                End If

                If rePagoExentoB.IsMatch(lcLinea) Then
                    lcFecha = rePagoExentoB.Match(lcLinea).Groups("M").Value
                    loRetorno.pnNcr_Exento += Decimal.Parse(lcFecha, loCultura)
                End If

                If reIvaVenta.IsMatch(lcLinea) Then
                    lcFecha = reIvaVenta.Match(lcLinea).Groups("M").Value
                    loRetorno.pnFactura_Iva += Decimal.Parse(lcFecha, loCultura)
                End If

                If reUltimaFact.IsMatch(lcLinea) Then
                    lcFecha = reUltimaFact.Match(lcLinea).Groups("N").Value

                    If lcFecha = "" Then
                        'No hay factura
                        lcFecha = "0"
                    End If

                    ' The last-number and count fields are overwritten rather than summed, so the
                    ' last matching line wins.
                    loRetorno.pcFactura_Ultima = lcFecha
                End If

                If reCantidadFact.IsMatch(lcLinea) Then
                    lcFecha = reCantidadFact.Match(lcLinea).Groups("N").Value
                    loRetorno.pnFactura_Cantidad = Integer.Parse(lcFecha, loCultura)
                End If

                If reBrutoNDC.IsMatch(lcLinea) Then
                    lcFecha = reBrutoNDC.Match(lcLinea).Groups("M").Value
                    loRetorno.pnNcr_Bruto += Decimal.Parse(lcFecha, loCultura)
                End If

                If reIvaNDC.IsMatch(lcLinea) Then
                    lcFecha = reIvaNDC.Match(lcLinea).Groups("M").Value
                    loRetorno.pnNcr_Iva += Decimal.Parse(lcFecha, loCultura)
                End If

                If reUltimaNDC.IsMatch(lcLinea) Then
                    lcFecha = reUltimaNDC.Match(lcLinea).Groups("N").Value

                    If lcFecha = "" Then
                        'No hay NCR
                        lcFecha = "0"
                    End If

                    loRetorno.pcNcr_Ultima = lcFecha
                End If

                If reCantidadNDC.IsMatch(lcLinea) Then
                    lcFecha = reCantidadNDC.Match(lcLinea).Groups("N").Value
                    loRetorno.pnNcr_Cantidad = Integer.Parse(lcFecha, loCultura)
                End If

                If reBrutoDesc.IsMatch(lcLinea) Then
                    lcFecha = reBrutoDesc.Match(lcLinea).Groups("M").Value
                    loRetorno.pnDescuento += Decimal.Parse(lcFecha, loCultura)
                End If

                If reIvaDesc.IsMatch(lcLinea) Then
                    lcFecha = reIvaDesc.Match(lcLinea).Groups("M").Value
                    loRetorno.pnIvaDescuento += Decimal.Parse(lcFecha, loCultura)
                End If

            End If

        Next lcLinea

        Return loRetorno

    End Function

    ''' <summary>
    ''' Stores the port in pcPuertoImpresora, then connects through mConectarImpresoraAuto and
    ''' returns its result.
    ''' </summary>
    Function mConectarImpresora(ByVal lcPuerto As String) As Boolean Implements giFiscalGenerica.mConectarImpresora
        Me.pcPuertoImpresora = lcPuerto
        Return mConectarImpresoraAuto()
    End Function

    Function mConectarImpresoraAuto() As Boolean Implements giFiscalGenerica.mConectarImpresoraAuto

        Dim llRetorno As Boolean

        ' A blank port returns False without creating the driver or touching an existing one.
        If String.IsNullOrWhiteSpace(Me.pcPuertoImpresora) Then
            llRetorno = False
        Else

            Try
                ' The first call creates the driver and opens the port; later calls close and
                ' reopen it, so a changed pcPuertoImpresora takes effect on the next call.
                If Me.loImpresora Is Nothing Then
                    Me.loImpresora = New Tfhka()

                    If Not Me.loImpresora Is Nothing Then

                        Me.loImpresora.OpenFpCtrl(Me.pcPuertoImpresora)
                    End If
                Else
                    Me.loImpresora.CloseFpCtrl()
                    Me.loImpresora.OpenFpCtrl(Me.pcPuertoImpresora)

                End If

                ' Success requires both an open port and a printer that responds; any exception
                ' thrown by the driver gives False instead of propagating.
                llRetorno = Me.loImpresora.StatusPort AndAlso Me.loImpresora.CheckFPrinter()

            Catch loError As Exception
                llRetorno = False

            End Try
        End If
        Return llRetorno

    End Function

    ''' <summary>
    ''' Closes the port when a driver exists but keeps the object, so a later mConectarImpresoraAuto
    ''' takes the close-and-reopen path.
    ''' </summary>
    Sub mDesconectarImpresora() Implements giFiscalGenerica.mDesconectarImpresora
        If Me.loImpresora IsNot Nothing Then
            Me.loImpresora.CloseFpCtrl()
        End If


    End Sub
    Sub mAvanzarPapel(ByVal lnNumeroLineas As Integer) Implements giFiscalGenerica.mAvanzarPapel
    End Sub
    Sub mCortarPapel() Implements giFiscalGenerica.mCortarPapel
    End Sub
    Sub mAbrirGaveta(ByVal lnNumeroGaveta As Integer) Implements giFiscalGenerica.mAbrirGaveta
    End Sub
    Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object)) Implements giFiscalGenerica.mResetearImpresora

        ' Each of the three commands overwrites llComandoValido, so only the result of the last
        ' one remains.
        Me.llComandoValido = Me.loImpresora.SendCmd("7")
        Me.llComandoValido = Me.loImpresora.SendCmd("800Comprobante de reseteo de Impresora Fiscal")
        Me.llComandoValido = Me.loImpresora.SendCmd("810")
    End Sub
    ''' <summary>
    ''' Character codes 32 to 127 pass through unchanged. Acute-accented vowels are kept, other
    ''' listed accented letters lose their accent, "ª" and "º" become "*", "´" becomes an
    ''' apostrophe, and anything else becomes "?". Example: "Müller º" gives "Muller *", and a tab
    ''' or "ñ" gives "?".
    ''' </summary>
    Function mValidarCaracteresAdmitidos(ByVal lcCadena As String, Optional ByVal lcCaracteresAdmitidos As String = "") As String Implements giFiscalGenerica.mValidarCaracteresAdmitidos
        'Se deben convertir los caracteres a imprimir para utilizar la codificacion de la impresora (con '?' se reemplazan los caracteres no admitidos)

        Dim lcRetorno As New Text.StringBuilder
        Dim lcCaracter As Char
        Dim lnValor As Integer

        ' lcCadena must not be Nothing, because For Each over Nothing throws a
        ' NullReferenceException.
        For Each lcCaracter In lcCadena
            lnValor = AscW(lcCaracter)
            If lnValor >= 32 AndAlso lnValor <= 127 Then
                lcRetorno.Append(lcCaracter)
            Else
                Select Case lcCaracter
                    Case "ç"c
                        lcRetorno.Append("c")
                    Case "Ç"c
                        lcRetorno.Append("C")
                    Case "Á"c, "É"c, "Í"c, "Ó"c, "Ú"c, _
                        "á"c, "é"c, "í"c, "ó"c, "ú"c
                        lcRetorno.Append(lcCaracter)
                    Case "ù"c, "û"c, "ü"c
                        lcRetorno.Append("u")
                    Case "Ù"c, "Û"c, "Ü"c
                        lcRetorno.Append("U")
                    Case "ò"c, "ô"c, "ö"c
                        lcRetorno.Append("o")
                    Case "Ò"c, "Ô"c, "Ö"c
                        lcRetorno.Append("O")
                    Case "ì"c, "î"c, "ï"c
                        lcRetorno.Append("i")
                    Case "Ì"c, "Î"c, "Ï"c
                        lcRetorno.Append("I")
                    Case "è"c, "ê"c, "ë"c
                        lcRetorno.Append("e")
                    Case "È"c, "Ê"c, "Ë"c
                        lcRetorno.Append("E")
                    Case "à"c, "â"c, "ä"c, "å"c
                        lcRetorno.Append("a")
                    Case "À"c, "Â"c, "Ä"c, "Å"c
                        lcRetorno.Append("A")
                    Case "ª"c, "º"c
                        lcRetorno.Append("*")
                    Case "'"c, "`"c, "´"c
                        lcRetorno.Append("'")
                    Case Else
                        lcRetorno.Append("?")
                End Select
            End If
        Next

        Return lcRetorno.ToString

    End Function
    ''' <summary>
    ''' Devuelve el numero de la última factura (como una cadena de 8 dígitos).
    ''' </summary>
    ''' <param name="loParametros">Puede ser ignorado. Se mantiene por compatibilidad con las versiones actuales.</param>
    ''' <returns>Devuelve el numero de la última factura (como una cadena de 8 dígitos).</returns>
    ''' <remarks></remarks>
    Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaFactura
        Dim loDatos As S1PrinterData

        loDatos = Me.loImpresora.GetS1PrinterData()
        ' The number is zero-padded to 8 digits, so 1234 gives "00001234", a form that
        ' mReimprimirFacturaFiscalNumero accepts after dropping the leading zero.
        Return loDatos.LastInvoiceNumber.ToString("00000000")

    End Function
    ''' <summary>
    ''' Devuelve el numero de la última nota de crédito (como una cadena de 8 dígitos).
    ''' </summary>
    ''' <param name="loParametros">Puede ser ignorado. Se mantiene por compatibilidad con las versiones actuales.</param>
    ''' <returns>Devuelve el número de la última nota de crédito (como una cadena de 8 dígitos).</returns>
    ''' <remarks></remarks>
    Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimaNotaCredito
        Dim loDatos As S1PrinterData

        loDatos = Me.loImpresora.GetS1PrinterData()
        Return loDatos.LastCreditNoteNumber.ToString("00000000")

    End Function
    ''' <summary>
    ''' Devuelve el numero del último documento no fiscal (como una cadena de 8 dígitos).
    ''' </summary>
    ''' <param name="loParametros">Puede ser ignorado. Se mantiene por compatibilidad con las versiones actuales.</param>
    ''' <returns>Devuelve el numero del último documento no fiscal (como una cadena de 8 dígitos).</returns>
    ''' <remarks></remarks>
    Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoDocumentoNoFiscal
        Dim loDatos As S1PrinterData


        loDatos = Me.loImpresora.GetS1PrinterData()
        Return loDatos.LastNonFiscalDocNumber.ToString("00000000")

    End Function
    ''' <summary>
    ''' Devuelve el ultimo numero de cierre de dia (Z) (como una cadena de 4 dígitos).
    ''' </summary>
    ''' <param name="loParametros">Puede ser ignorado. Se mantiene por compatibilidad con las versiones actuales.</param>
    ''' <returns>Devuelve el ultimo numero de cierre de dia (Z) (como una cadena de 4 dígitos).</returns>
    ''' <remarks></remarks>
    Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerUltimoCierreDia
        Dim loDatos As S1PrinterData


        loDatos = Me.loImpresora.GetS1PrinterData()
        ' Example: a counter of 7 gives "0007"; the printing methods convert this back to Integer
        ' and add one to get the next closure number.
        Return loDatos.DailyClosureCounter.ToString("0000")

    End Function
    ''' <summary>
    ''' Devuelve el serial registrado de la impresora.
    ''' </summary>
    ''' <param name="loParametros">Puede ser ignorado. Se mantiene por compatibilidad con las versiones actuales.</param>
    ''' <returns>Devuelve el serial registrado de la impresora.</returns>
    ''' <remarks></remarks>
    Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String Implements giFiscalGenerica.mObtenerSerialImpresora
        Dim loDatos As S1PrinterData

        loDatos = Me.loImpresora.GetS1PrinterData()
        Return loDatos.RegisteredMachineNumber

    End Function
    Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As Date Implements giFiscalGenerica.mObtenerFechaImpresora

        Dim loDatos As S1PrinterData

        loDatos = Me.loImpresora.GetS1PrinterData()
        ' Returns the printer's own clock rather than the PC time; the printing methods save it as
        ' the document's fiscal date.
        Return loDatos.CurrentPrinterDateTime
    End Function

    ''' <summary>
    ''' Every value of lcFormatoPrecio takes the Case Else branch, so both fields are reset to the
    ''' 8.2 price format and the 99999999.99 maximum.
    ''' </summary>
    Sub mCofigurarFormatoPrecio(ByVal lcFormatoPrecio As String) Implements giFiscalGenerica.mCofigurarFormatoPrecio
        Select Case lcFormatoPrecio
            Case Else
                lc_Formato_PU = "00000000.00"
                ln_PU_Maximo = 99999999.99D
        End Select

    End Sub


    ''' <summary>
    ''' Maps a tax rate to one command character, chosen by column: invoice register is 0, invoice
    ''' delete is 1, credit-note register is 2 and credit-note delete is 3. Unknown rates return
    ''' "x", which the item methods turn into an exception.
    ''' </summary>
    Private Function mObtenerCodigoImpuesto(ByVal lnPorcentajeImpuesto As Decimal, _
                                     ByVal llImpuestoFactura As Boolean, _
                                     ByVal llRegistrarArticulo As Boolean) As Char
        '-  Si no se encuentra la tasa de impuesto, se retorna 'x' porque es un
        '-  valor no permitido en los comandos de registro de articulos

        If Me.laCodigoImpuestoRegistrado Is Nothing OrElse Me.laCodigoImpuestoRegistrado.Count = 0 Then
            Dim lcArchivoSalida As String

            ' On first use, the cache is filled from Tax1 to Tax3 of GetS3PrinterData and then
            ' reused for the life of this object, so a rate changed on the printer afterwards is
            ' not picked up.
            Me.laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())

            lcArchivoSalida = System.Guid.NewGuid().ToString("N").ToUpper() & ".txt"

            Dim loDatos As S3PrinterData

            loDatos = Me.loImpresora.GetS3PrinterData()
            Me.loImpresora.UploadStatusCmd("S3", lcArchivoSalida)
            ' Rate 0 is added first with the exempt characters, so if a printer rate is also 0,
            ' these characters are kept and that rate's own characters are skipped.
            Me.laCodigoImpuestoRegistrado.Add(0D, {" "c, ChrW(160), "0"c, "0"c})

            Dim lnTasa As Decimal = loDatos.Tax1

            ' ContainsKey keeps the first entry when two printer rates are equal. Decimal keys
            ' compare by value, so 16 and 16.00 are the same key while 15.99 is a different one.
            If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnTasa) Then
                Me.laCodigoImpuestoRegistrado.Add(lnTasa, {"!"c, "¡"c, "1"c, "1"c})
            End If

            lnTasa = loDatos.Tax2

            If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnTasa) Then
                Me.laCodigoImpuestoRegistrado.Add(lnTasa, {""""c, "¢"c, "2"c, "2"c})
            End If

            lnTasa = loDatos.Tax3

            If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnTasa) Then
                Me.laCodigoImpuestoRegistrado.Add(lnTasa, {"#"c, "£"c, "3"c, "3"c})
            End If

        End If

        ' The lookup is exact: a rate of 16.000 finds 16, but 16.001 returns "x".
        If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnPorcentajeImpuesto) Then
            Return "x"c

        Else

            If llImpuestoFactura Then

                If llRegistrarArticulo Then

                    Return Me.laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(0)

                Else

                    Return Me.laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(1)

                End If

            Else
                If llRegistrarArticulo Then

                    Return Me.laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(2)

                Else

                    Return Me.laCodigoImpuestoRegistrado(lnPorcentajeImpuesto)(3)


                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the cached rates, loading them first if the cache is empty. This path reads the S3
    ''' status text from a file instead of calling GetS3PrinterData, and it follows the same rules
    ''' for rate 0 and duplicate rates as mObtenerCodigoImpuesto.
    ''' </summary>
    Friend Function mObtenerImpuestosRegistrados() As Decimal() Implements giFiscalGenerica.mObtenerImpuestosRegistrados
        Dim laImpuestos(-1) As Decimal

        If Me.laCodigoImpuestoRegistrado Is Nothing OrElse Me.laCodigoImpuestoRegistrado.Count = 0 Then
            Dim lcArchivoSalida As String

            Me.laCodigoImpuestoRegistrado = New Dictionary(Of Decimal, Char())
            ' The name has no folder, so File.Exists and OpenText resolve it against the process's
            ' current directory.
            lcArchivoSalida = System.Guid.NewGuid().ToString("N").ToUpper() & ".txt"
            Me.loImpresora.UploadStatusCmd("S3", lcArchivoSalida)

            If System.IO.File.Exists(lcArchivoSalida) Then
                Dim loFile As System.IO.StreamReader
                Dim lcData As String
                loFile = System.IO.File.OpenText(lcArchivoSalida)
                lcData = loFile.ReadToEnd
                loFile.Close()

                Dim lnTasa0 As Decimal = 0D
                ' Rates are taken from four-character fields starting at positions 4, 9 and 14 and
                ' divided by 100, so a field "1600" gives 16.00; Decimal.Parse throws if a field
                ' is not numeric.
                Dim lnTasa1 As Decimal = Decimal.Parse(Mid$(lcData, 4, 4)) / 100D
                Dim lnTasa2 As Decimal = Decimal.Parse(Mid$(lcData, 9, 4)) / 100D
                Dim lnTasa3 As Decimal = Decimal.Parse(Mid$(lcData, 14, 4)) / 100D

                System.IO.File.Delete(lcArchivoSalida)
                Me.laCodigoImpuestoRegistrado.Add(lnTasa0, {" "c, ChrW(160), "0"c, "0"c})

                If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnTasa1) Then
                    Me.laCodigoImpuestoRegistrado.Add(lnTasa1, {"!"c, "¡"c, "1"c, "1"c})
                End If

                If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnTasa2) Then
                    Me.laCodigoImpuestoRegistrado.Add(lnTasa2, {""""c, "¢"c, "2"c, "2"c})
                End If

                If Not Me.laCodigoImpuestoRegistrado.ContainsKey(lnTasa3) Then
                    Me.laCodigoImpuestoRegistrado.Add(lnTasa3, {"#"c, "£"c, "3"c, "3"c})
                End If
            Else
                ' When no file appears, an empty array is returned and the cache stays empty, so
                ' the next call tries the load again.
                Return laImpuestos
            End If
        End If

        ' The result is the cache keys including 0, so a printer with three distinct nonzero rates
        ' yields four values and duplicates appear only once.
        ReDim laImpuestos(Me.laCodigoImpuestoRegistrado.Keys.Count - 1)
        Me.laCodigoImpuestoRegistrado.Keys.CopyTo(laImpuestos, 0)

        Return laImpuestos
    End Function


End Class
