' Drivers BIXOLON SRP812 and HKA-04/2022 on the printer stand-in, used directly as goLanzador
' loads them: payments, void, closings and the closing read-back.
Imports TfhkaNet.IF.VE

Public Class Srp812HkaPruebas

    Private Const KC_FACTURA As String = "ipos_DEMO_Factura_0000123_202512161030.xml"

    ''' <summary>A new working folder and the driver of lcModelo connected to the stand-in on COM1.</summary>
    Private Shared Function mConectar(lcModelo As String) As giFiscalGenerica
        mPrepararCarpeta(lcModelo)
        Dim loImpresora As giFiscalGenerica = goLanzador.mCargarImpresora(lcModelo, "COM1", "8+2")
        Assert.NotNull(loImpresora)
        Return loImpresora
    End Function

    ''' <summary>The sample invoice, with lcCambio(0) replaced by lcCambio(1) when given.</summary>
    Private Shared Function mFactura(ParamArray lcCambio As String()) As goDocumentoFiscal
        Dim lcXml As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", KC_FACTURA))
        If lcCambio.Length = 2 Then lcXml = lcXml.Replace(lcCambio(0), lcCambio(1))
        Return New goDocumentoFiscal(lcXml)
    End Function

    Private Shared Sub mAbrirFactura(loImpresora As giFiscalGenerica)
        loImpresora.mAbrirFacturaFiscal(New Dictionary(Of String, Object) From {{"lcLinea01", "CI\RIF   :J-30123456-7"}})
        Assert.True(loImpresora.plComandoValido)
    End Sub

    <Theory>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub PagoParcialSinFormaSePagaConLaFormaUno(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        Dim lcMensaje As String = ""

        Assert.True(loImpresora.mImprimirFacturaFiscal(mFactura("forma=""01""", "forma="""""), lcMensaje))
        Assert.Matches("PAGO FORMA 01 +100\.00", mRollo())
        Assert.Null(Memoria.mCargar("COM1").DocumentoAbierto)
    End Sub

    <Theory>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub AnularFacturaDejaSinDocumentoAbierto(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        mAbrirFactura(loImpresora)

        loImpresora.mAnularFacturaFiscal(Nothing)
        Assert.True(loImpresora.plComandoValido)
        Assert.False(loImpresora.plFacturaFiscalAbierta)
        Assert.False(loImpresora.plAlgunDocumentoAbierto)
    End Sub

    <Fact>
    Public Sub NotaDeDebitoSinTerminarCuentaComoDocumentoAbierto()
        Dim loImpresora As giFiscalGenerica = mConectar("HKA-04/2022")
        loImpresora.mAbrirNotaDeDebito(New Dictionary(Of String, Object) From {{"lcNombreCliente", "Comercial Los Andes C.A."}, {"lcRifCliente", "J-30123456-7"},
                                       {"lcFacturaOrigen", "00000001"}, {"lcImpresoraOrigen", KC_SERIAL}, {"lcFechaOrigen", "16-12-2025"}})
        Assert.True(loImpresora.plComandoValido)

        loImpresora.mImprimirSubTotalND(New Dictionary(Of String, Object))
        Assert.False(loImpresora.plComandoValido)
        Assert.True(loImpresora.plAlgunDocumentoAbierto)
    End Sub

    <Theory>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub CierreRechazadoQuedaEnPlComandoValido(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        Dim laValores As New Dictionary(Of String, Object) From {{"llCierreDetallado", True}, {"llBorrarLuegoDeImprimir", False}}
        mAbrirFactura(loImpresora)

        loImpresora.mImprimirCierreX(laValores)
        Assert.False(loImpresora.plComandoValido)
        mAbrirFactura(loImpresora)
        loImpresora.mImprimirCierreZ(laValores)
        Assert.False(loImpresora.plComandoValido)
        Assert.Equal(0, Memoria.mCargar("COM1").ContadorZ)
    End Sub

    <Theory>
    <InlineData("BIXOLON SRP812")>
    <InlineData("HKA-04/2022")>
    Public Sub CierreZConTitulosDeAjusteSeLee(lcModelo As String)
        Dim loImpresora As giFiscalGenerica = mConectar(lcModelo)
        Environment.SetEnvironmentVariable("TFHKA_TITULOS_AJUSTE", "1")
        Try
            Assert.True(loImpresora.mImprimirFacturaFiscal(mFactura(), ""))
            loImpresora.mImprimirCierreZ(New Dictionary(Of String, Object) From {{"llCierreDetallado", True}, {"llBorrarLuegoDeImprimir", False}})
            Assert.Contains("AJ.EXENTO VV", mRollo())

            Dim loCierre As goDatosCierre = loImpresora.mLeerUltimoCierreDia()
            Assert.Equal("0001", loCierre.pcDocumento)
            Assert.Equal(13.55D, loCierre.pnDescuento)
        Finally
            Environment.SetEnvironmentVariable("TFHKA_TITULOS_AJUSTE", Nothing)
        End Try
    End Sub

End Class
