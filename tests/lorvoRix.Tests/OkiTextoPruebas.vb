' The OKI MICROLINE 1120 driver on the printer stand-in and the plain-text driver (model TEXTO),
' created directly as goLanzador.mCargarImpresora does.
Imports System.Globalization
Imports System.Threading

Public Class OkiTextoPruebas

    Private Shared Function mDocumento(lcMuestra As String) As goDocumentoFiscal
        Return New goDocumentoFiscal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", lcMuestra)))
    End Function

    <Theory>
    <InlineData("ipos_DEMO_Factura_0000123_202512161030.xml", "281.77")>
    <InlineData("ipos_DEMO_Devolucion_0000045_202512161045.xml", "165.96")>
    Public Sub OkiImprimeBajoUnaCulturaConComaDecimal(lcMuestra As String, lcTotal As String)
        mPrepararCarpeta("OKI MICROLINE 1120")
        Dim loDocumento As goDocumentoFiscal = mDocumento(lcMuestra)
        Dim loOki As New goImpresoraFiscalML1120()
        Assert.True(loOki.mConectarImpresora("COM1"))
        Dim lcMensaje As String = ""
        Dim llImpreso As Boolean
        Dim loCultura As CultureInfo = Thread.CurrentThread.CurrentCulture

        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-VE")
        Try
            If lcMuestra.Contains("Factura") Then
                llImpreso = loOki.mImprimirFacturaFiscal(loDocumento, lcMensaje)
            Else
                llImpreso = loOki.mImprimirDevolucionFiscal(loDocumento, lcMensaje)
            End If
        Finally
            Thread.CurrentThread.CurrentCulture = loCultura
        End Try

        Assert.True(llImpreso)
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
        Dim lcMensaje As String = ""
        Dim lnDesfase As Integer = (15 - DateTime.UtcNow.Hour + 24) Mod 24
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(lnDesfase > 12, "+" & (24 - lnDesfase), "-" & lnDesfase))
        TimeZoneInfo.ClearCachedData()
        Dim ldAntes As DateTime = DateTime.Now.AddSeconds(-1)

        Try
            If lcMuestra.Contains("Factura") Then
                Assert.True(loTexto.mImprimirFacturaFiscal(loDocumento, lcMensaje))
            ElseIf lcMuestra.Contains("NotaDebito") Then
                Assert.True(loTexto.mImprimirNDBFiscal(loDocumento, lcMensaje))
            Else
                Assert.True(loTexto.mImprimirDevolucionFiscal(loDocumento, lcMensaje))
            End If
        Finally
            Environment.SetEnvironmentVariable("TZ", Nothing)
            TimeZoneInfo.ClearCachedData()
        End Try

        Dim ldFecha As DateTime = DateTime.ParseExact(loDocumento.loDocumentoInterno.paDatos("fiscal4_fecha"), "yyyyMMdd HH:mm:ss.000", CultureInfo.InvariantCulture)
        Assert.InRange(ldFecha, ldAntes, ldAntes.AddMinutes(1))
    End Sub

End Class
