' Job 2, automatic printing: each ipos_*.xml dropped in the input folder is printed by the configured
' driver on the printer stand-in, rewritten with its fiscal data and moved to the history folder.
Imports System.Xml

''' <summary>
''' Checks automatic printing for each printer model. mIniciarCon prepares a folder for the model
''' and serial and starts the program. Each test drops a sample into entrada and waits on mProcesado
''' for the rewritten XML in historico or in the rejected folder. It then checks the fiscal data
''' written into that XML and the text on the roll. Other tests cover a document the model or file
''' cannot support, a printer serial that does not match, a fiscal dato named in other case, and
''' reading dot decimals under a comma-decimal culture.
''' </summary>
Public Class ImpresionAutomaticaPruebas

    Private lcCarpeta As String

    ''' <summary>
    ''' KC_SERIAL is the default serial because the fiscal data checks expect it.
    ''' </summary>
    Private Sub mIniciarCon(lcModelo As String, Optional lcSerial As String = KC_SERIAL)
        lcCarpeta = mPrepararCarpeta(lcModelo, lcSerial)
        mIniciar()
    End Sub

    Private Shared Function mDato(loXml As XmlDocument, lcNombre As String) As String
        ' The null-conditional returns Nothing when the dato is missing. The XPath matches the
        ' name case-sensitively.
        Return loXml.SelectSingleNode("/documento_ipos/datos/dato[@nombre='" & lcNombre & "']")?.InnerText
    End Function

    ''' <summary>
    ''' Every document checked here is the first or second in a fresh folder with no Z issued, so
    ''' its Z counter is always 1 and its date begins with today as yyyyMMdd.
    ''' </summary>
    Private Shared Sub mVerificarDatosFiscales(loXml As XmlDocument, lnNumero As Integer)
        Assert.Equal(KC_SERIAL, mDato(loXml, "fiscal1_impresora"))
        Assert.Equal(lnNumero, CInt(mDato(loXml, "fiscal2_numero")))
        Assert.Equal(1, CInt(mDato(loXml, "fiscal3_cierrez")))
        Assert.StartsWith(Date.Today.ToString("yyyyMMdd"), mDato(loXml, "fiscal4_fecha"))
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub FacturaSeImprimeConSusDatosFiscalesYLaSiguienteTomaElNumeroSiguiente(lcModelo As String)
        mIniciarCon(lcModelo)
        mDejar("ipos_DEMO_Factura_0000123_202512161030.xml")
        mVerificarDatosFiscales(mProcesado("ipos_DEMO_Factura_0000123_202512161030.xml"), 1)

        Dim lcRollo As String = mRollo()
        Assert.Contains("FACTURA", lcRollo)
        Assert.Contains("J-30123456-7", lcRollo)
        Assert.Contains("Lote 2231 vence 05/2", lcRollo)
        Assert.Contains("281.77", lcRollo)

        ' The same sample under a new name is a new document and must take fiscal number 2.
        mDejar("ipos_DEMO_Factura_0000123_202512161030.xml", "ipos_DEMO_Factura_0000124_202512161031.xml")
        mVerificarDatosFiscales(mProcesado("ipos_DEMO_Factura_0000124_202512161031.xml"), 2)
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub DevolucionSeImprimeComoNotaDeCredito(lcModelo As String)
        mIniciarCon(lcModelo)
        mDejar("ipos_DEMO_Devolucion_0000045_202512161045.xml")
        mVerificarDatosFiscales(mProcesado("ipos_DEMO_Devolucion_0000045_202512161045.xml"), 1)

        Dim lcRollo As String = mRollo()
        Assert.Contains("NOTA DE CREDITO", lcRollo)
        Assert.Contains("165.96", lcRollo)
    End Sub

    <Theory>
    <InlineData("HKA-04/2022", True)>
    <InlineData("BIXOLON", False)>
    <InlineData("DASCOM TALLY 1125", False)>
    <InlineData("BIXOLON SRP812", False)>
    <InlineData("OKI MICROLINE 1120", False)>
    Public Sub NotaDebitoSeImprimeSoloDondeElModeloLasAdmite(lcModelo As String, llAdmite As Boolean)
        mIniciarCon(lcModelo)
        mDejar("ipos_DEMO_NotaDebito_0000012_202512161050.xml")
        If llAdmite Then
            mVerificarDatosFiscales(mProcesado("ipos_DEMO_NotaDebito_0000012_202512161050.xml"), 1)
            Assert.Contains("NOTA DE DEBITO", mRollo())
            Assert.Contains("70.20", mRollo())
        Else
            mProcesado("ipos_DEMO_NotaDebito_0000012_202512161050.xml", Path.Combine("historico", "Rechazados"))
            Assert.Contains(mGlobos(), Function(g) g.StartsWith("Documento No Impreso") AndAlso g.Contains("no permite imprimir Notas de Débito"))
            Assert.DoesNotContain("NOTA DE DEBITO", mRollo())
        End If
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub NotaEntregaSeImprimeComoDocumentoNoFiscal(lcModelo As String)
        mIniciarCon(lcModelo)
        mDejar("ipos_DEMO_NotaEntrega_0000078_202512161055.xml")
        Dim loXml As XmlDocument = mProcesado("ipos_DEMO_NotaEntrega_0000078_202512161055.xml")
        ' Non-fiscal documents keep their own count, so the delivery note gets number 1 on a fresh
        ' folder.
        Assert.Equal(1, CInt(mDato(loXml, "fiscal2_numero")))

        Dim lcRollo As String = mRollo()
        Assert.Contains("NOTA DE ENTREGA", lcRollo)
        Assert.Contains("DESC (2,00%)", lcRollo)
        Assert.Contains("DOCUMENTO NO FISCAL", lcRollo)
    End Sub

    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub TextoPlanoSeImprimeComoDocumentoNoFiscal(lcModelo As String)
        mIniciarCon(lcModelo)
        mDejar("ipos_DEMO_TextoPlano_0000009_202512161100.xml")
        mProcesado("ipos_DEMO_TextoPlano_0000009_202512161100.xml")

        Dim lcRollo As String = mRollo()
        Assert.Contains("RESUMEN DE CAJA 01", lcRollo)
        ' The totals line must appear on the roll with the sample's spacing and comma decimal.
        Assert.Contains("Total:                 281,77", lcRollo)
    End Sub

    <Fact>
    Public Sub DocumentoSinRenglonesSeRechazaSinImprimir()
        mIniciarCon("BIXOLON")
        ' A header with no datos or lines must be rejected without printing. Single requires
        ' exactly one log file, naming the invalid structure.
        File.WriteAllText(Path.Combine(lcCarpeta, "entrada", "ipos_DEMO_Factura_0000999_202512161200.xml"), "<documento_ipos><encabezado><tipo>FACTURA</tipo></encabezado></documento_ipos>")
        mProcesado("ipos_DEMO_Factura_0000999_202512161200.xml", Path.Combine("historico", "Rechazados"))

        Assert.Equal("", mRollo())
        Assert.Contains("no tiene estructura válida", File.ReadAllText(Directory.GetFiles(Path.Combine(lcCarpeta, "temporales"), "log_*.txt").Single()))
    End Sub

    <Fact>
    Public Sub ImpresoraConOtroSerialNoImprimeYDesactivaLaImpresion()
        mIniciarCon("HKA-04/2022")
        goConfiguracion.plCerrarPuertoAuto = True
        ' Sets a serial other than KC_SERIAL before the document is dropped. The expected result
        ' is that printing is turned off in config.xml while the file stays in entrada, unprinted.
        Environment.SetEnvironmentVariable("TFHKA_SERIAL", "Z1B7654321")
        mDejar("ipos_DEMO_Factura_0000123_202512161030.xml")

        Assert.True(mEsperar(Function() File.ReadAllText(Path.Combine(lcCarpeta, "config.xml")).Contains("<activar_impresion>false</activar_impresion>")))
        Threading.Thread.Sleep(2000)
        Assert.True(File.Exists(Path.Combine(lcCarpeta, "entrada", "ipos_DEMO_Factura_0000123_202512161030.xml")))
        Assert.DoesNotContain("FACTURA", mRollo())
    End Sub

    <Fact>
    Public Sub DatoFiscalConMayusculasRecibeElSerialYLaFacturaSeImprimeUnaVez()
        lcCarpeta = mPrepararCarpeta("BIXOLON")
        Dim loXml As New XmlDocument()
        loXml.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", "ipos_DEMO_Factura_0000123_202512161030.xml"))
        ' Appends an empty dato whose name differs only in case from the fiscal serial field,
        ' before the program starts.
        Dim loDato As XmlElement = loXml.CreateElement("dato")
        loDato.SetAttribute("nombre", "Fiscal1_Impresora")
        loXml.SelectSingleNode("//datos").AppendChild(loDato)
        loXml.Save(Path.Combine(lcCarpeta, "entrada", "ipos_DEMO_Factura_0000123_202512161030.xml"))
        mIniciar()

        ' mDato's case-sensitive XPath reads back exactly the capitalised dato, which must now
        ' hold the serial.
        Assert.Equal(KC_SERIAL, mDato(mProcesado("ipos_DEMO_Factura_0000123_202512161030.xml"), "Fiscal1_Impresora"))
        Threading.Thread.Sleep(4000)
        ' Splitting on the sample's text and skipping the first piece counts occurrences; Single
        ' means it was printed once, even after waiting 4 seconds.
        Assert.Single(mRollo().Split({"Lote 2231 vence 05/2026"}, StringSplitOptions.None).Skip(1))
    End Sub

    <Fact>
    Public Sub ParametroYDatoDecimalConPuntoSeLeenIgualEnCulturaDeComaDecimal()
        ' The culture is saved and restored in Finally, so the comma-decimal culture does not leak
        ' into other tests on this thread.
        Dim loCultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("es-VE")
        Try
            ' Built straight from a string, with no program started. Both the parametro and the
            ' dato hold "36.5" with a dot, and both must read as 36.5 even though the thread
            ' culture uses a comma decimal.
            Dim loDocumento As New goDocumentoFiscal("<documento_ipos><encabezado><tipo>OTRO</tipo></encabezado><datos><dato nombre='pnTasa'>36.5</dato></datos><parametros><parametro nombre='pnTasa'>36.5</parametro></parametros></documento_ipos>")
            Assert.Equal(36.5D, CDec(loDocumento.loDocumentoInterno.mParametro("pnTasa", "Decimal")))
            Assert.Equal(36.5D, CDec(loDocumento.loDocumentoInterno.mDato("pnTasa", "Decimal")))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = loCultura
        End Try
    End Sub

End Class
