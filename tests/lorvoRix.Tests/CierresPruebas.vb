' Issue 4: closings X and Z, the closing read-back, reprints and reset, through the tray menu's
' handlers and the windows, on the printer stand-in for each printer model.
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Xml
Imports TfhkaNet.IF.VE

''' <summary>
''' Checks the tray menu's closing handlers and the closing, reprint and reset windows on each
''' printer model. Each theory first calls mIniciarCon, which prepares a fresh folder for the model
''' and starts the program. It then prints one or two samples so the printer memory holds something
''' to close or reprint. Next it fires a handler through mMenu or a button through mPulsar. Finally
''' it checks the returned messages, the text on the roll, and the printer memory loaded for COM1.
''' The loContexto field is set by mIniciarCon, so that must run before any mMenu call, and windows
''' opened through mAbrir are disposed in Finally blocks.
''' </summary>
Public Class CierresPruebas

    ''' <summary>
    ''' The number and timestamp in the name tell samples apart, so the Z test can print KC_FACTURA
    ''' again as a second invoice by giving it a name with 0000124.
    ''' </summary>
    Private Const KC_FACTURA As String = "ipos_DEMO_Factura_0000123_202512161030.xml"
    Private Const KC_NOTA As String = "ipos_DEMO_Devolucion_0000045_202512161045.xml"
    ''' <summary>
    ''' Running program returned by mIniciar; mMenu acts on it, and the reset test reaches its
    ''' printer object through it.
    ''' </summary>
    Private loContexto As goContexto

    ''' <summary>
    ''' The folder is prepared for lcModelo before the program starts, so the program starts with
    ''' that model configured.
    ''' </summary>
    Private Sub mIniciarCon(lcModelo As String)
        mPrepararCarpeta(lcModelo)
        loContexto = mIniciar()
    End Sub

    ''' <summary>Drops the sample lcMuestra (as lcNombre) in the input folder and waits until it is printed.</summary>
    Private Function mImprimir(lcMuestra As String, Optional lcNombre As String = Nothing) As XmlDocument
        mDejar(lcMuestra, lcNombre)
        ' With no new name, the file is awaited under the sample's own name.
        Return mProcesado(If(lcNombre, lcMuestra))
    End Function

    ''' <summary>
    ''' The New constraint lets the window be built here. Show is passed to mCerrarMensajes as a
    ''' function returning True because that helper takes a function. The window comes back open,
    ''' and the caller must dispose it.
    ''' </summary>
    Private Shared Function mAbrir(Of F As {Form, New})() As F
        Dim loVentana As New F()
        mCerrarMensajes(Function()
                            loVentana.Show()
                            Return True
                        End Function)
        Return loVentana
    End Function

    Private Shared Function mCuenta(lcTexto As String, lcBuscado As String) As Integer
        ' Counts non-overlapping matches from the length removed: "ABAB" with "AB" gives (4 - 0) \
        ' 2 = 2. An empty lcBuscado makes String.Replace throw.
        Return (lcTexto.Length - lcTexto.Replace(lcBuscado, "").Length) \ lcBuscado.Length
    End Function

    ''' <summary>Amount at the end of the line of the last Z report on the roll that starts with lcEtiqueta.</summary>
    Private Shared Function mValorZ(lcEtiqueta As String) As Decimal
        Dim lcRollo As String = mRollo()
        ' Only the text from the last "REPORTE Z FECHA" on is searched, so after several Z reports
        ' the newest one wins. It splits on CRLF or LF, and it throws if there is no Z report or
        ' no line starts with the label.
        Dim lcLinea As String = lcRollo.Substring(lcRollo.LastIndexOf("REPORTE Z FECHA")).Split({vbCrLf, vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith(lcEtiqueta))
        ' Takes the token after the last space and parses it with es-VE rather than the thread
        ' culture, so the result does not depend on the machine's settings.
        Return Decimal.Parse(lcLinea.Substring(lcLinea.LastIndexOf(" "c) + 1), CultureInfo.CreateSpecificCulture("es-VE"))
    End Function

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub CerrarTurnoImprimeReportesXSinBorrarNada(lcModelo As String)
        mIniciarCon(lcModelo)
        mImprimir(KC_FACTURA)
        ' Set on the shared configuration after the invoice prints and before the handler runs;
        ' with it on, the roll must carry two X reports, each counting the one invoice.
        goConfiguracion.plImprimirCierresParciales = True

        Assert.Contains(mMenu(loContexto, "mnuCerrarTurno_Click"), Function(m) m.Contains("""Cierre de Turno"" (o Cierre X)"))
        Dim lcRollo As String = mRollo()
        Assert.Equal(2, mCuenta(lcRollo, "FIN REPORTE X"))
        Assert.Equal(2, mCuenta(lcRollo, "#FACD / #FACT DEL DIA 1"))
        ' An X closing must leave the day open: no Z on the roll, the Z counter still at 0, and
        ' the invoice still in memory.
        Assert.DoesNotContain("REPORTE Z", lcRollo)
        Dim loMemoria As Memoria = Memoria.mCargar("COM1")
        Assert.Equal(0, loMemoria.ContadorZ)
        Assert.Equal(1, loMemoria.Documentos.Count)
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub CerrarDiaImprimeElZYEmpiezaOtroDia(lcModelo As String)
        mIniciarCon(lcModelo)
        mImprimir(KC_FACTURA)

        Assert.Contains(mMenu(loContexto, "mnuCerrarDia_Click"), Function(m) m.Contains("""Cierre de Día"" (o Cierre Z)"))
        Assert.Equal(1, mCuenta(mRollo(), "FIN REPORTE Z"))
        ' The first Z of a fresh folder carries number 0001.
        Assert.Contains("  Z 0001  HORA", mRollo())
        Assert.Equal(1, Memoria.mCargar("COM1").Cierres.Single().Numero)

        Dim loXml As XmlDocument = mImprimir(KC_FACTURA, "ipos_DEMO_Factura_0000124_202512161031.xml")
        ' A document printed after Z 1 is tagged with Z counter 2, the next Z to be issued.
        Assert.Equal(2, CInt(loXml.SelectSingleNode("//dato[@nombre='fiscal3_cierrez']").InnerText))
        Assert.Contains("Z 0002", mRollo())
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub LeerCierreDiaMuestraLosTotalesDelZImpreso(lcModelo As String)
        mIniciarCon(lcModelo)
        mImprimir(KC_FACTURA)
        mImprimir(KC_NOTA)
        mMenu(loContexto, "mnuCerrarDia_Click")
        ' The sample invoice's 281.77 must split across the cash and card lines of the Z, and the
        ' sample credit note's 165.96 across its base and IVA lines.
        Assert.Equal(281.77D, mValorZ("EFECTIVO") + mValorZ("TARJETA"))
        Assert.Equal(165.96D, mValorZ("TTL NC") + mValorZ("TTL IVA NC"))
        Dim loVentana As frmGuardarCierre = mAbrir(Of frmGuardarCierre)()
        Try
            ' Both load paths must fill the same fields. On each pass, closing 41 is first tried
            ' through the search button, and then closing 1 is loaded through the current button,
            ' so each pass also checks that the earlier failure is overwritten.
            For Each loBoton As Button In {loVentana.cmdCargarUltimo, loVentana.cmdBuscarNumero}
                loVentana.txtCargarCierre.Text = "41"
                ' Messages are trimmed before comparing. An unknown number still shows as "[0041]"
                ' padded to four digits, with an invoice total of 0.
                Assert.Equal({"No fue posible localizar el Cierre Z solicitado."}, mPulsar(loVentana.cmdBuscarNumero).Select(Function(m) m.Trim()))
                Assert.Equal("[0041]", loVentana.txtDocumento.Text)
                Assert.Equal("0", loVentana.txtTotalFacturas.Text)

                loVentana.txtCargarCierre.Text = "1"
                ' A successful load returns no messages.
                Assert.Empty(mPulsar(loBoton))
                Assert.Equal(KC_SERIAL, loVentana.txtImpresora.Text)
                Assert.Equal("0001", loVentana.txtDocumento.Text)
                Assert.Equal(Date.Today.ToString("yyyyMMdd"), loVentana.txtFecha.Text.Substring(0, 8))
                ' Each pair holds a text box and the label of its Z line. The box must show that
                ' line's amount formatted to 2 decimals by mFormatear.
                For Each laCampo As Object() In {({loVentana.txtMontoEfectivoFact, "EFECTIVO"}), ({loVentana.txtMontoTarjetaFact, "TARJETA"}), ({loVentana.txtIvaFacturas, "TTL IVA VTA"}),
                                                 ({loVentana.txtMontoDescuentoFact, "AJ.BI"}), ({loVentana.txtIvaDescuentoFact, "AJ.IVA"}), ({loVentana.txtMontoBrutoNcr, "TTL NC"}), ({loVentana.txtIvaNcr, "TTL IVA NC"})}
                    Assert.Equal(goServicios.mFormatear(mValorZ(laCampo(1)), 2), CType(laCampo(0), TextBox).Text)
                Next
                ' The samples carry no cheque payment, so this field must be zero.
                Assert.Equal(goServicios.mFormatear(0D, 2), loVentana.txtMontoChequeFact.Text)
                Assert.Equal("1", loVentana.txtTotalFacturas.Text)
                Assert.Equal("00000001", loVentana.txtUltimaFactura.Text)
                Assert.Equal("1", loVentana.txtTotalNcrs.Text)
                Assert.Equal("00000001", loVentana.txtUltimaNcr.Text)
            Next
        Finally
            loVentana.Dispose()
        End Try
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub ReimprimirFacturaImprimeLaCopiaYRechazaLaQueNoSeImprimio(lcModelo As String)
        mIniciarCon(lcModelo)
        mImprimir(KC_FACTURA)
        Dim loVentana As frmReimprimirFactura = mAbrir(Of frmReimprimirFactura)()
        Try
            Assert.Equal(KC_SERIAL, loVentana.txtSerial.Text)
            loVentana.txtFacturaFiscal.Text = "2"
            ' Only invoice 1 exists, so asking for 2 must fail without putting any copy on the
            ' roll.
            Assert.Contains(mPulsar(loVentana.cmdAceptar), Function(m) m.Contains("No fue posible imprimir la factura seleccionada"))
            Assert.DoesNotContain("COPIA", mRollo())

            loVentana.txtFacturaFiscal.Text = "1"
            Assert.Empty(mPulsar(loVentana.cmdAceptar))
            Dim lcRollo As String = mRollo()
            ' Each copy prints its COPIA mark twice. The roll must also then hold two invoice
            ' headers: the original and the copy.
            Assert.Equal(2, mCuenta(lcRollo, "*** COPIA ***"))
            Assert.Equal(2, mCuenta(lcRollo, "FACTURA N."))
        Finally
            loVentana.Dispose()
        End Try
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub ReimprimirPorFechaImprimeCopiasDeFacturasYNotasDeCredito(lcModelo As String)
        mIniciarCon(lcModelo)
        mImprimir(KC_FACTURA)
        mImprimir(KC_NOTA)
        Dim loVentana As frmReimprimirFacturasPorFecha = mAbrir(Of frmReimprimirFacturasPorFecha)()
        Try
            Assert.Contains(mPulsar(loVentana.cmdAceptar), Function(m) m.Contains("Las Facturas Fiscales impresas el día") AndAlso m.Contains("satisfactoriamente"))
            Assert.Equal(2, mCuenta(mRollo(), "*** COPIA ***"))
            Assert.Equal(2, mCuenta(mRollo(), "FACTURA N."))

            ' Index 1 switches the document type to credit notes.
            loVentana.cboTipoDocumento.SelectedIndex = 1
            Assert.Contains(mPulsar(loVentana.cmdAceptar), Function(m) m.Contains("Las Notas de Crédito impresas el día"))
            Assert.Equal(2, mCuenta(mRollo(), "NOTA DE CREDITO N."))

            ' No documents fall between three days ago and yesterday, so the press fails. The
            ' COPIA count stays at 4: 2 from the invoice copy plus 2 from the note copy.
            loVentana.txtDesdeFecha.Value = Date.Today.AddDays(-3)
            loVentana.txtHastaFecha.Value = Date.Today.AddDays(-1)
            Assert.Contains(mPulsar(loVentana.cmdAceptar), Function(m) m.Contains("No fue posible imprimir los documentos indicados"))
            Assert.Equal(4, mCuenta(mRollo(), "*** COPIA ***"))
        Finally
            loVentana.Dispose()
        End Try
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub ResetearAnulaElDocumentoAbiertoEImprimeElComprobante(lcModelo As String)
        mIniciarCon(lcModelo)
        ' mCampo gives the library's Tfhka object held in the printer's loImpresora field, so raw
        ' commands can go to the printer directly.
        Dim loTfhka As Tfhka = mCampo(loContexto.loImpresora, "loImpresora")
        ' Sends a raw item command so that a document is left open before the reset. Status code 1
        ' is what the printer must report in that state.
        Assert.True(loTfhka.SendCmd("!" & "0000010000" & "00001000" & "Articulo abandonado"))
        Assert.Equal(1, loTfhka.GetPrinterStatus().PrinterStatusCode)

        Assert.Contains(mMenu(loContexto, "mnuResetear_Click"), Function(m) m.Contains("Confirme que desea resetear la impresora fiscal"))
        Dim lcRollo As String = mRollo()
        Assert.Contains("Articulo abandonado", lcRollo)
        Assert.Contains("*** DOCUMENTO ANULADO ***", lcRollo)
        ' The reset receipt must come after the non-fiscal document header; IndexOf returning -1
        ' would make Substring throw.
        Assert.Contains("Comprobante de reseteo de Impresora Fiscal", lcRollo.Substring(lcRollo.IndexOf("DOCUMENTO NO FISCAL N.")))
        Dim loMemoria As Memoria = Memoria.mCargar("COM1")
        Assert.Null(loMemoria.DocumentoAbierto)
        Assert.Equal(0, loMemoria.UltimaFactura)
        ' The reset voids the item without counting an invoice, and the only document counted is
        ' the non-fiscal receipt.
        Assert.Equal(1, loMemoria.UltimoNoFiscal)
        Assert.True(loContexto.loImpresora.plComandoValido)
    End Sub

    <Fact>
    Public Sub VentanasValidanLoQueSeLesIndica()
        ' One model is enough, as all the checks below stop in the windows before anything reaches
        ' the printer.
        mIniciarCon("HKA-04/2022")
        Dim loCierre As frmGuardarCierre = mAbrir(Of frmGuardarCierre)()
        Dim loFactura As frmReimprimirFactura = mAbrir(Of frmReimprimirFactura)()
        Dim loFechas As frmReimprimirFacturasPorFecha = mAbrir(Of frmReimprimirFacturasPorFecha)()
        Try
            loCierre.txtCargarCierre.Text = " "
            Assert.Contains(mPulsar(loCierre.cmdBuscarNumero), Function(m) m.Contains("Debe indicar el número de Cierre Z a leer."))
            loCierre.txtCargarCierre.Text = "1A"
            Assert.Contains(mPulsar(loCierre.cmdBuscarNumero), Function(m) m.Contains("El número de Cierre Z debe estar contener solo dígitos del 0 al 9."))
            ' Unlike an unknown number, invalid input leaves the document field empty.
            Assert.Equal("", loCierre.txtDocumento.Text)

            loFactura.txtFacturaFiscal.Text = ""
            Assert.Contains(mPulsar(loFactura.cmdAceptar), Function(m) m.Contains("Debe indicar el número de factura fiscal a imprimir"))

            loFechas.txtDesdeFecha.Value = Date.Today
            loFechas.txtHastaFecha.Value = Date.Today.AddDays(-1)
            Assert.Contains(mPulsar(loFechas.cmdAceptar), Function(m) m.Contains("La fecha Final debe ser mayor a la fecha Inicial."))
            ' An empty roll proves none of the rejected inputs reached the printer.
            Assert.Equal("", mRollo())
        Finally
            loCierre.Dispose()
            loFactura.Dispose()
            loFechas.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub LimpiarUnCierreLeidoPoneEnCeroLosExentos()
        ' Runs with no program started; mLimpiar must zero the exempt amounts of both invoices and
        ' credit notes.
        Dim loCierre As New goDatosCierre With {.pnFactura_Exento = 71D, .pnNcr_Exento = 35.5D}
        loCierre.mLimpiar()
        Assert.Equal(0D, loCierre.pnFactura_Exento)
        Assert.Equal(0D, loCierre.pnNcr_Exento)
    End Sub

End Class
