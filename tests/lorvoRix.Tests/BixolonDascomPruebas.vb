' The BIXOLON and DASCOM TALLY 1125 drivers, created directly on the printer stand-in: a refused
' closing payment, the open-invoice flag after a void, refused closings and the payment amount
' width before the price format is set.

Public Class BixolonDascomPruebas

    Private Shared Function mConectar(lcModelo As String, Optional llConfigurarFormato As Boolean = True) As giFiscalGenerica
        mPrepararCarpeta(lcModelo)
        Dim loImpresora As giFiscalGenerica = If(lcModelo = "BIXOLON", CType(New goImpresoraFiscalBixolon(), giFiscalGenerica), New goImpresoraFiscalDascomT1125())
        Assert.True(loImpresora.mConectarImpresora("COM1"))
        If llConfigurarFormato Then loImpresora.mCofigurarFormatoPrecio("8+2")
        Return loImpresora
    End Function

    Private Shared Sub mAbrirFactura(loImpresora As giFiscalGenerica)
        loImpresora.mAbrirFacturaFiscal(New Dictionary(Of String, Object) From {{"lcLinea01", "CI\RIF   :J-30123456-7"}})
        Assert.True(loImpresora.plComandoValido)
    End Sub

    <Theory>
    <InlineData("BIXOLON")>
    <InlineData("DASCOM TALLY 1125")>
    Public Sub FacturaSinPagoQueTotaliceFallaSiLaImpresoraRechazaElPagoTotal(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        Dim lcXml As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", "ipos_DEMO_Factura_0000123_202512161030.xml"))
        Dim loFactura As New goDocumentoFiscal(lcXml.Replace("totalizar=""true""", "totalizar=""false"""))
        ' A folder where the paper roll goes: the printer cannot print the invoice and refuses the payment that closes it.
        Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("TFHKA_CARPETA"), "COM1_rollo.txt"))

        Assert.False(loImpresora.mImprimirFacturaFiscal(loFactura, ""))
        Assert.False(loImpresora.plComandoValido)
    End Sub

    <Fact>
    Public Sub AnularLaFacturaAbiertaLaDaPorCerrada()
        Dim loImpresora As giFiscalGenerica = mConectar("BIXOLON")
        mAbrirFactura(loImpresora)
        Assert.True(loImpresora.plAlgunDocumentoAbierto)

        loImpresora.mAnularFacturaFiscal(New Dictionary(Of String, Object))
        Assert.True(loImpresora.plComandoValido)
        Assert.False(loImpresora.plAlgunDocumentoAbierto)
    End Sub

    <Theory>
    <InlineData("BIXOLON", "Z")>
    <InlineData("BIXOLON", "X")>
    <InlineData("DASCOM TALLY 1125", "Z")>
    <InlineData("DASCOM TALLY 1125", "X")>
    Public Sub CierreRechazadoConUnDocumentoAbiertoQuedaEnPlComandoValido(lcModelo As String, lcCierre As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        mAbrirFactura(loImpresora)
        Dim laValores As New Dictionary(Of String, Object) From {{"llCierreDetallado", True}, {"llBorrarLuegoDeImprimir", False}}

        If lcCierre = "Z" Then loImpresora.mImprimirCierreZ(laValores) Else loImpresora.mImprimirCierreX(laValores)
        Assert.False(loImpresora.plComandoValido)
    End Sub

    <Theory>
    <InlineData("BIXOLON")>
    <InlineData("DASCOM TALLY 1125")>
    Public Sub PagoParcialAntesDeConfigurarElFormatoSaleComoConElFormatoPorDefecto(lcModelo As String)
        goConfiguracion.plGuardarLog = True
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo, False)
        mAbrirFactura(loImpresora)
        loImpresora.mRegistrarArticuloFF(New Dictionary(Of String, Object) From {{"lnCantidad", 1D}, {"lnPrecio", 200D}, {"lcDescripcion", "ARTICULO"}, {"lcCodigoImpuesto", "e"}, {"lnPorcentajeImpuesto", 0D}})
        Dim laPago As New Dictionary(Of String, Object) From {{"lnFormaPago", "01"}, {"lnMontoPago", 150.5D}}

        loImpresora.mAplicarPagoParcialFF(laPago)
        loImpresora.mCofigurarFormatoPrecio("8+2")
        loImpresora.mAplicarPagoParcialFF(laPago)
        Dim laPagos As String() = File.ReadAllLines(Path.Combine("temporales", "log_" & Date.Now.ToString("yyyy-MM-dd") & ".txt")).
            Select(Function(l) l.Substring(l.IndexOf(" - ") + 3)).Where(Function(l) l.StartsWith("201")).ToArray()
        Assert.Equal(2, laPagos.Length)
        Assert.Equal(laPagos(1), laPagos(0))
    End Sub

End Class
