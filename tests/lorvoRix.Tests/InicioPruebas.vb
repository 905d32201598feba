' Job 1, the start: config.xml is read, the driver is loaded, the serial is compared and the input
' folder is watched.
Public Class InicioPruebas

    ''' <summary>
    ''' Each of the five models must start with a driver, an "Impresión Activa" balloon, a serial
    ''' equal to KC_SERIAL and a folder watcher.
    ''' </summary>
    <Theory>
    <InlineData("HKA-04/2022")>
    <InlineData("BIXOLON")>
    <InlineData("BIXOLON SRP812")>
    <InlineData("DASCOM TALLY 1125")>
    <InlineData("OKI MICROLINE 1120")>
    Public Sub InicioConImpresoraAutorizadaActivaLaImpresion(lcModelo As String)
        mPrepararCarpeta(lcModelo)
        Dim loContexto As goContexto = mIniciar()

        Assert.NotNull(loContexto.loImpresora)
        Assert.Contains(mGlobos(), Function(g) g.StartsWith("Impresión Activa"))
        ' The serial query is told to use the temporales folder that mPrepararCarpeta creates,
        ' with a file named s.txt.
        Assert.Equal(KC_SERIAL, loContexto.loImpresora.mObtenerSerialImpresora(New Dictionary(Of String, Object) From {{"lcDirectorioTemporal", "temporales"}, {"lcArchivoTemporal", "s.txt"}}))
        Assert.NotNull(mCampo(loContexto, "loVigilante"))
    End Sub

    <Fact>
    Public Sub InicioSinConfiguracionAvisaConfiguracionNoValida()
        ' With no config.xml written, the start must warn with a balloon and leave loImpresora as
        ' Nothing.
        mPrepararCarpeta("BIXOLON", llConfiguracion:=False)
        Dim loContexto As goContexto = mIniciar()

        Assert.Contains(mGlobos(), Function(g) g.StartsWith("Configuración no Válida"))
        Assert.Null(loContexto.loImpresora)
    End Sub

    <Fact>
    Public Sub InicioConOtraImpresoraPideAutorizarlaYDesactivaLaImpresion()
        ' The printer reports the serial "Z1B7654321" while config.xml keeps KC_SERIAL. The start
        ' must ask for authorization, save activar_impresion as false and create no watcher.
        mPrepararCarpeta("HKA-04/2022", "Z1B7654321")
        Dim laMensajes As New List(Of String)
        Dim loContexto As goContexto = mIniciar(laMensajes)

        Assert.Contains(laMensajes, Function(m) m.Contains("nueva impresora fiscal con serial ""Z1B7654321"""))
        Assert.Contains("<activar_impresion>false</activar_impresion>", File.ReadAllText("config.xml"))
        Assert.Null(mCampo(loContexto, "loVigilante"))
    End Sub

End Class
