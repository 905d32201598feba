' The printer drivers on the printer stand-in, loaded as goLanzador.mCargarImpresora loads them:
' refused payments and closings, the open-document flags, payment forms and widths, the closing
' read-back, and the fields under a comma-decimal culture and a 24-hour clock.
Imports System.Globalization
Imports System.Threading
Imports TfhkaNet.IF.VE

Public Class ImpresorasPruebas

    ''' <summary>
    ''' Sample invoice in the datos folder next to the test binaries. mDocumento can rewrite its
    ''' text before a test prints it.
    ''' </summary>
    Private Const KC_FACTURA As String = "ipos_DEMO_Factura_0000123_202512161030.xml"

    ''' <summary>A new working folder and the driver of lcModelo connected to the stand-in on COM1.</summary>
    Private Shared Function mConectar(lcModelo As String) As giFiscalGenerica
        ' The driver is loaded with port COM1 and price format "8+2", which match the
        ' puerto_impresora and formato_precio_impresora that mPrepararCarpeta writes to
        ' config.xml. The preparation must run first, because it sets the working folder and the
        ' TFHKA_CARPETA and TFHKA_SERIAL variables the printer is reached through.
        mPrepararCarpeta(lcModelo)
        Dim loImpresora As giFiscalGenerica = goLanzador.mCargarImpresora(lcModelo, "COM1", "8+2")
        Assert.NotNull(loImpresora)
        Return loImpresora
    End Function

    ''' <summary>A sample document, with lcCambio(0) replaced by lcCambio(1) when given.</summary>
    Private Shared Function mDocumento(lcMuestra As String, ParamArray lcCambio As String()) As goDocumentoFiscal
        ' The path is built from the binaries' folder, not from the working directory, because
        ' mPrepararCarpeta has moved Environment.CurrentDirectory to a new temporary folder.
        Dim lcXml As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", lcMuestra))
        ' Only exactly two arguments cause a replacement. With none, or with any other count, the
        ' sample is used unchanged. Replace changes every occurrence, so a pattern that appears
        ' twice is rewritten twice.
        If lcCambio.Length = 2 Then lcXml = lcXml.Replace(lcCambio(0), lcCambio(1))
        Return New goDocumentoFiscal(lcXml)
    End Function

    Private Shared Sub mAbrirFactura(loImpresora As giFiscalGenerica)
        ' The invoice is opened with one header line. The assert stops the test at once if the
        ' printer refused the opening, so later asserts never run against a document that was
        ' never opened.
        loImpresora.mAbrirFacturaFiscal(New Dictionary(Of String, Object) From {{"lcLinea01", "CI\RIF   :J-30123456-7"}})
        Assert.True(loImpresora.plComandoValido)
    End Sub

    <Theory>
    <InlineData("BIXOLON")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub FacturaSinPagoQueTotaliceFallaSiLaImpresoraRechazaElPagoTotal(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        ' A folder where the paper roll goes: the printer cannot print the invoice and refuses the payment that closes it.
        Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("TFHKA_CARPETA"), "COM1_rollo.txt"))

        ' The sample's totalizar="true" becomes totalizar="false". Both the method's False result
        ' and plComandoValido must report the refusal: a printer that failed but still returned
        ' True would not pass.
        Assert.False(loImpresora.mImprimirFacturaFiscal(mDocumento(KC_FACTURA, "totalizar=""true""", "totalizar=""false"""), ""))
        Assert.False(loImpresora.plComandoValido)
    End Sub

    <Theory>
    <InlineData("BIXOLON")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub AnularFacturaDejaSinDocumentoAbierto(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        mAbrirFactura(loImpresora)
        Assert.True(loImpresora.plAlgunDocumentoAbierto)

        ' An empty dictionary is enough to void the invoice. The test then checks that both the
        ' invoice flag and the any-document flag are cleared.
        loImpresora.mAnularFacturaFiscal(New Dictionary(Of String, Object))
        Assert.True(loImpresora.plComandoValido)
        Assert.False(loImpresora.plFacturaFiscalAbierta)
        Assert.False(loImpresora.plAlgunDocumentoAbierto)
    End Sub

    <Fact>
    Public Sub NotaDeDebitoSinTerminarCuentaComoDocumentoAbierto()
        Dim loImpresora As giFiscalGenerica = mConectar("HKA-04/2022")
        ' Only the HKA-04/2022 driver is exercised here. The debit note names its origin invoice
        ' "00000001" on the printer with serial KC_SERIAL.
        loImpresora.mAbrirNotaDeDebito(New Dictionary(Of String, Object) From {{"lcNombreCliente", "Comercial Los Andes C.A."}, {"lcRifCliente", "J-30123456-7"},
                                       {"lcFacturaOrigen", "00000001"}, {"lcImpresoraOrigen", KC_SERIAL}, {"lcFechaOrigen", "16-12-2025"}})
        Assert.True(loImpresora.plComandoValido)

        ' The subtotal is given an empty dictionary and is refused. The debit note must still
        ' count as an open document afterwards, so a refused command does not clear the open
        ' state.
        loImpresora.mImprimirSubTotalND(New Dictionary(Of String, Object))
        Assert.False(loImpresora.plComandoValido)
        Assert.True(loImpresora.plAlgunDocumentoAbierto)
    End Sub

    <Theory>
    <InlineData("BIXOLON")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub CierreRechazadoQuedaEnPlComandoValido(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        ' The same values serve both closings: a detailed report that is not erased after
        ' printing. The OKI model is not in this theory's data.
        Dim laValores As New Dictionary(Of String, Object) From {{"llCierreDetallado", True}, {"llBorrarLuegoDeImprimir", False}}
        mAbrirFactura(loImpresora)

        loImpresora.mImprimirCierreX(laValores)
        Assert.False(loImpresora.plComandoValido)
        ' The invoice is opened again before the Z closing, and mAbrirFactura asserts that this
        ' opening is accepted. The Z closing is therefore tried with an invoice open as well.
        mAbrirFactura(loImpresora)
        loImpresora.mImprimirCierreZ(laValores)
        Assert.False(loImpresora.plComandoValido)
        ' Memoria.mCargar("COM1") reads the printer memory for the port. A ContadorZ of 0 shows
        ' that the refused Z closing was never counted.
        Assert.Equal(0, Memoria.mCargar("COM1").ContadorZ)
    End Sub

    <Theory>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub PagoParcialSinFormaSePagaConLaFormaUno(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)

        ' The sample's forma="01" becomes an empty forma attribute. The regex " +" allows any
        ' number of spaces between the form and the amount, so the column padding on the roll does
        ' not matter.
        Assert.True(loImpresora.mImprimirFacturaFiscal(mDocumento(KC_FACTURA, "forma=""01""", "forma="""""), ""))
        Assert.Matches("PAGO FORMA 01 +100\.00", mRollo())
        ' A DocumentoAbierto of Nothing in the printer memory shows that the payment closed the
        ' invoice.
        Assert.Null(Memoria.mCargar("COM1").DocumentoAbierto)
    End Sub

    <Theory>
    <InlineData("BIXOLON")>
    <InlineData("DASCOM TALLY 1125")>
    Public Sub PagoParcialAntesDeConfigurarElFormatoSaleComoConElFormatoPorDefecto(lcModelo As String)
        mPrepararCarpeta(lcModelo)
        goConfiguracion.plGuardarLog = True
        ' The driver is built directly, not through goLanzador. Because of this,
        ' mCofigurarFormatoPrecio has not run before the first payment. plGuardarLog is switched
        ' on so that the commands sent reach the log file.
        Dim loImpresora As giFiscalGenerica = If(lcModelo = "BIXOLON", CType(New goImpresoraFiscalBixolon(), giFiscalGenerica), New goImpresoraFiscalDascomT1125())
        Assert.True(loImpresora.mConectarImpresora("COM1"))
        mAbrirFactura(loImpresora)
        loImpresora.mRegistrarArticuloFF(New Dictionary(Of String, Object) From {{"lnCantidad", 1D}, {"lnPrecio", 200D}, {"lcDescripcion", "ARTICULO"}, {"lcCodigoImpuesto", "e"}, {"lnPorcentajeImpuesto", 0D}})
        Dim laPago As New Dictionary(Of String, Object) From {{"lnFormaPago", "01"}, {"lnMontoPago", 150.5D}}

        ' The same payment of 150.5 is sent twice: once before the "8+2" format is set and once
        ' after it.
        loImpresora.mAplicarPagoParcialFF(laPago)
        loImpresora.mCofigurarFormatoPrecio("8+2")
        loImpresora.mAplicarPagoParcialFF(laPago)
        ' Each log line is cut after its " - " separator; for example "x - 201abc" becomes
        ' "201abc". Only the lines that start with "201" are kept. Exactly two such lines, and
        ' equal ones, mean the payment before configuration was sent just as the one under "8+2".
        Dim laPagos As String() = File.ReadAllLines(Path.Combine("temporales", "log_" & Date.Now.ToString("yyyy-MM-dd") & ".txt")).
            Select(Function(l) l.Substring(l.IndexOf(" - ") + 3)).Where(Function(l) l.StartsWith("201")).ToArray()
        Assert.Equal(2, laPagos.Length)
        Assert.Equal(laPagos(1), laPagos(0))
    End Sub

    <Theory>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub CierreZConTitulosDeAjusteSeLee(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        ' The variable is set only after connecting. The Finally block clears it, so the later
        ' tests that share the process run without it.
        Environment.SetEnvironmentVariable("TFHKA_TITULOS_AJUSTE", "1")
        Try
            Assert.True(loImpresora.mImprimirFacturaFiscal(mDocumento(KC_FACTURA), ""))
            loImpresora.mImprimirCierreZ(New Dictionary(Of String, Object) From {{"llCierreDetallado", True}, {"llBorrarLuegoDeImprimir", False}})
            Assert.Contains("AJ.EXENTO VV", mRollo())

            ' The closing is read back after the Z report: its document number must be "0001" and
            ' its discount 13.55.
            Dim loCierre As goDatosCierre = loImpresora.mLeerUltimoCierreDia()
            Assert.Equal("0001", loCierre.pcDocumento)
            Assert.Equal(13.55D, loCierre.pnDescuento)
        Finally
            Environment.SetEnvironmentVariable("TFHKA_TITULOS_AJUSTE", Nothing)
        End Try
    End Sub

    <Theory>
    <InlineData("ipos_DEMO_Factura_0000123_202512161030.xml", "281.77")>
    <InlineData("ipos_DEMO_Devolucion_0000045_202512161045.xml", "165.96")>
    Public Sub OkiImprimeBajoUnaCulturaConComaDecimal(lcMuestra As String, lcTotal As String)
        Dim loOki As giFiscalGenerica = mConectar("OKI MICROLINE 1120")
        Dim loDocumento As goDocumentoFiscal = mDocumento(lcMuestra)
        Dim llImpreso As Boolean
        Dim loCultura As CultureInfo = Thread.CurrentThread.CurrentCulture

        ' es-VE uses a comma as its decimal separator. The previous culture is restored in
        ' Finally, before the asserts, so a failed print cannot leave the thread in that culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-VE")
        Try
            ' The file name picks the call: samples with "Factura" go to the invoice method, and
            ' all others to the return method.
            If lcMuestra.Contains("Factura") Then
                llImpreso = loOki.mImprimirFacturaFiscal(loDocumento, "")
            Else
                llImpreso = loOki.mImprimirDevolucionFiscal(loDocumento, "")
            End If
        Finally
            Thread.CurrentThread.CurrentCulture = loCultura
        End Try

        Assert.True(llImpreso)
        ' The expected total is written with a period. The roll must therefore show that format
        ' even though the document was printed under a comma culture.
        Assert.Contains(lcTotal, mRollo())
    End Sub

    ''' <summary>The stamped time is the clock's, on a 24-hour clock: the run takes a time zone where it is 15:xx now.</summary>
    <Theory>
    <InlineData("ipos_DEMO_Factura_0000123_202512161030.xml")>
    <InlineData("ipos_DEMO_NotaDebito_0000012_202512161050.xml")>
    <InlineData("ipos_DEMO_Devolucion_0000045_202512161045.xml")>
    Public Sub TextoGuardaLaFechaFiscalConRelojDe24Horas(lcMuestra As String)
        Dim loDocumento As goDocumentoFiscal = mDocumento(lcMuestra)
        Dim loTexto As New goImpresoraTexto()
        ' lnDesfase is the number of hours to add to UTC to reach 15:00. At 10 UTC it is
        ' (15-10+24) Mod 24 = 5, giving "Etc/GMT-5", which is UTC+5 because the Etc names invert
        ' the sign, and so 15 local. At 20 UTC it is 19, which is above 12, so the zone is
        ' "Etc/GMT+5" (UTC-5), again 15 local.
        Dim lnDesfase As Integer = (15 - DateTime.UtcNow.Hour + 24) Mod 24
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(lnDesfase > 12, "+" & (24 - lnDesfase), "-" & lnDesfase))
        ' The zone cache is cleared so that DateTime.Now picks up the new TZ value. It is cleared
        ' again in Finally after TZ is removed.
        TimeZoneInfo.ClearCachedData()
        ' The start time is taken one second early, so a stamp cut to whole seconds still falls
        ' inside the range.
        Dim ldAntes As DateTime = DateTime.Now.AddSeconds(-1)

        Try
            If lcMuestra.Contains("Factura") Then
                Assert.True(loTexto.mImprimirFacturaFiscal(loDocumento, ""))
            ElseIf lcMuestra.Contains("NotaDebito") Then
                Assert.True(loTexto.mImprimirNDBFiscal(loDocumento, ""))
            Else
                Assert.True(loTexto.mImprimirDevolucionFiscal(loDocumento, ""))
            End If
        Finally
            Environment.SetEnvironmentVariable("TZ", Nothing)
            TimeZoneInfo.ClearCachedData()
        End Try

        ' The stamp is parsed with HH. A 12-hour stamp would read 03 instead of 15 and fall
        ' outside the one-minute window that starts at ldAntes.
        Dim ldFecha As DateTime = DateTime.ParseExact(loDocumento.loDocumentoInterno.paDatos("fiscal4_fecha"), "yyyyMMdd HH:mm:ss.000", CultureInfo.InvariantCulture)
        Assert.InRange(ldFecha, ldAntes, ldAntes.AddMinutes(1))
    End Sub

End Class
