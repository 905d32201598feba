' Issue 6, the tray menu windows: Configuración, Imprimir documentos pendientes, the reprint windows
' and Leer cierre de Día open from the menu's own handlers and do their work.
Imports System.Reflection
Imports System.Windows.Forms

Public Class VentanasPruebas

    ''' <summary>Runs the tray's handler lcManejador (a menu item or the double click) and returns the
    ''' window it opened (one a failed test left open is closed first).</summary>
    Private Shared Function mAbrir(Of F As Form)(loContexto As goContexto, lcManejador As String) As F
        ' Leftover windows of type F are closed first. Single then finds exactly the one window
        ' the handler opened, and throws if it finds none or several.
        Application.OpenForms.OfType(Of F)().ToList().ForEach(Sub(v) v.Close())
        mMenu(loContexto, lcManejador)
        Return Application.OpenForms.OfType(Of F)().Single()
    End Function

    ''' <summary>Chooses the stand-in's port COM1 as a user would on Windows (Mono lists /dev/ttyS*).</summary>
    Private Shared Sub mElegirCOM1(loVentana As frmConfiguracion)
        ' COM1 is added when it is missing, because setting SelectedItem to a value that is not in
        ' Items selects nothing.
        If Not loVentana.cboPuerto.Items.Contains("COM1") Then loVentana.cboPuerto.Items.Add("COM1")
        loVentana.cboPuerto.SelectedItem = "COM1"
    End Sub

    <Fact>
    Public Sub ConfiguracionMuestraPruebaYGuarda()
        Dim lcCarpeta As String = mPrepararCarpeta("HKA-04/2022")
        Dim loContexto As goContexto = mIniciar()
        ' The watcher from before is kept so the test can later check that accepting the window
        ' replaced it with another instance.
        Dim loVigilante As Object = mCampo(loContexto, "loVigilante")
        Dim loVentana As frmConfiguracion = mAbrir(Of frmConfiguracion)(loContexto, "Tray_DoubleClick")

        Assert.True(loVentana.chkActivarImpresion.Checked)
        Assert.Equal(Path.Combine(lcCarpeta, "entrada"), loVentana.txtDirectorioEntrada.Text)
        Assert.Equal(Path.Combine(lcCarpeta, "historico"), loVentana.txtDirectorioHistorico.Text)
        Assert.Equal("HKA-04/2022", loVentana.cboModeloImpresora.SelectedValue)
        Assert.Equal(goConfiguracion.mObtenerModelosImpresoraValidos().Keys, loVentana.cboModeloImpresora.Items.Cast(Of KeyValuePair(Of String, String)).Select(Function(p) p.Key))
        ' The port list must equal the system's port names exactly. This is why mElegirCOM1 only
        ' runs after this check.
        Assert.Equal(IO.Ports.SerialPort.GetPortNames(), loVentana.cboPuerto.Items.Cast(Of String))
        Assert.Equal({"8+2", "9+1", "10+0", "14+2"}, loVentana.cboFormatoPrecios.Items.Cast(Of KeyValuePair(Of String, String)).Select(Function(p) p.Key))
        Assert.Equal("8+2", loVentana.cboFormatoPrecios.SelectedValue)
        Assert.Equal(KC_SERIAL, loVentana.txtSerialImpresora.Text)

        mElegirCOM1(loVentana)
        loVentana.cboModeloImpresora.SelectedValue = "BIXOLON"
        loVentana.cboFormatoPrecios.SelectedValue = "9+1"
        ' The test is run with the new model and the new format not yet saved. It must report the
        ' printer as connected on COM1 and leave the serial unchanged.
        Assert.Contains(mPulsar(loVentana.cmdProbarImpresora), Function(m) m.Contains("La impresora BIXOLON se encuentra conectada y disponible en el puerto COM1"))
        Assert.Equal(KC_SERIAL, loVentana.txtSerialImpresora.Text)

        ' Aceptar must show no message. Afterwards config.xml holds the new values, the context
        ' holds a Bixolon driver and a new watcher, and the window is disposed.
        Assert.Empty(mPulsar(loVentana.cmdAceptar))
        Dim lcConfiguracion As String = File.ReadAllText("config.xml")
        Assert.Contains("<modelo_impresora>BIXOLON</modelo_impresora>", lcConfiguracion)
        Assert.Contains("<formato_precio_impresora>9+1</formato_precio_impresora>", lcConfiguracion)
        Assert.Contains("<puerto_impresora>COM1</puerto_impresora>", lcConfiguracion)
        Assert.IsType(Of goImpresoraFiscalBixolon)(loContexto.loImpresora)
        Assert.NotNull(mCampo(loContexto, "loVigilante"))
        Assert.NotSame(loVigilante, mCampo(loContexto, "loVigilante"))
        Assert.True(loVentana.IsDisposed)
    End Sub

    <Fact>
    Public Sub ConfiguracionAceptarRevisaLasCarpetas()
        Dim lcCarpeta As String = mPrepararCarpeta("HKA-04/2022")
        Dim loContexto As goContexto = mIniciar()
        Dim lcConfiguracion As String = File.ReadAllText("config.xml")
        Dim loVentana As frmConfiguracion = mAbrir(Of frmConfiguracion)(loContexto, "mnuMostrarConfiguracion_Click")
        Dim lcEntrada As String = Path.Combine(lcCarpeta, "entrada")
        Dim lcHistorico As String = Path.Combine(lcCarpeta, "historico")
        Dim lcNoExiste As String = Path.Combine(lcCarpeta, "no_existe")

        ' Each case gives the entrada text, the historico text and a piece of the message
        ' expected. A historico of " " must count as empty, and equal folders must be refused.
        For Each laCaso As String() In {({"", lcHistorico, "debe seleccionar una carpeta de entrada"}),
                                        ({lcNoExiste, lcHistorico, "La carpeta de entrada """ & lcNoExiste & """ no existe"}),
                                        ({lcEntrada, " ", "debe seleccionar una carpeta para el histórico"}),
                                        ({lcEntrada, lcNoExiste, "histórico """ & lcNoExiste & """ no existe"}),
                                        ({lcEntrada, lcEntrada, "deben ser diferentes"})}
            loVentana.txtDirectorioEntrada.Text = laCaso(0)
            loVentana.txtDirectorioHistorico.Text = laCaso(1)
            Dim laMensajes As List(Of String) = mPulsar(loVentana.cmdAceptar)
            Assert.Contains(laMensajes, Function(m) m.Contains(laCaso(2)))
            ' After every refused case, config.xml must be unchanged byte for byte and the window
            ' must stay open for the next case.
            Assert.Equal(lcConfiguracion, File.ReadAllText("config.xml"))
            Assert.False(loVentana.IsDisposed)
        Next

        mPulsar(loVentana.cmdCancelar)
    End Sub

    <Fact>
    Public Sub ConfiguracionConOtroSerialRechazaClaveErradaOVacia()
        mPrepararCarpeta("HKA-04/2022")
        Dim loContexto As goContexto = mIniciar()
        Dim lcConfiguracion As String = File.ReadAllText("config.xml")
        ' The serial is changed after the start, so only the printer tested from the window
        ' reports the other serial.
        Environment.SetEnvironmentVariable("TFHKA_SERIAL", "Z1B7654321")
        Dim loVentana As frmConfiguracion = mAbrir(Of frmConfiguracion)(loContexto, "Tray_DoubleClick")
        mElegirCOM1(loVentana)
        Assert.Contains(mPulsar(loVentana.cmdProbarImpresora), Function(m) m.Contains("nueva impresora con serial ""Z1B7654321"""))

        ' mPulsar answers the authorization InputBox with lcClave. "" is not Nothing, so the empty
        ' key is sent with OK; it is not treated as Cancel.
        For Each lcClave As String In {"0000", ""}
            Dim laMensajes As List(Of String) = mPulsar(loVentana.cmdAceptar, lcClave)
            Assert.Contains("Autorización Requerida", laMensajes)
            Assert.Contains(laMensajes, Function(m) m.Contains("Clave de Autorización incorrecta"))
            Assert.Equal(lcConfiguracion, File.ReadAllText("config.xml"))
            ' A refused key must leave both config.xml and the serial held in goConfiguracion
            ' untouched.
            Assert.Equal(KC_SERIAL, goConfiguracion.pcSerialImpresora)
            Assert.False(loVentana.IsDisposed)
        Next

        mPulsar(loVentana.cmdCancelar)
    End Sub

    <Fact>
    Public Sub ConfiguracionCancelarRecargaLaImpresoraYSeleccionarYAyudaAbren()
        mPrepararCarpeta("HKA-04/2022")
        Dim loContexto As goContexto = mIniciar()
        Dim loVentana As frmConfiguracion = mAbrir(Of frmConfiguracion)(loContexto, "Tray_DoubleClick")
        mElegirCOM1(loVentana)
        loVentana.cboModeloImpresora.SelectedValue = "BIXOLON"
        ' Testing another model leaves the context with no driver, and the assert checks this
        ' before Cancel.
        mPulsar(loVentana.cmdProbarImpresora)
        Assert.Null(loContexto.loImpresora)

        ' The folder dialog is cancelled because no answer is given. Single checks that exactly
        ' one dialog title was recorded.
        Assert.Single(mPulsar(loVentana.cmdSeleccionarEntrada))
        ' The link handler is private, so it is invoked through reflection with a link argument of
        ' Nothing.
        GetType(frmConfiguracion).GetMethod("lnkVersion_LinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loVentana, {Nothing, New LinkLabelLinkClickedEventArgs(Nothing)})
        Assert.True(loVentana.lnkVersion.LinkVisited)
        mPulsar(loVentana.cmdCancelar)

        ' Cancel must load the HKA driver again from the saved configuration and leave its
        ' connection open.
        Assert.IsType(Of goImpresoraFiscalHKAx80mm)(loContexto.loImpresora)
        Assert.True(loContexto.loImpresora.plConexionAbierta)
        Assert.True(loVentana.IsDisposed)
    End Sub

    <Fact>
    Public Sub ImprimirPendientesListaEImprimeUnRechazado()
        Dim lcCarpeta As String = mPrepararCarpeta("HKA-04/2022")
        Dim loContexto As goContexto = mIniciar()
        ' Watching is switched off so that the dropped samples stay in entrada and are listed
        ' instead of printed.
        loContexto.mDesactivarVigilancia()
        For Each lcNombre As String In {"ipos_DEMO_TextoPlano_0000009_202512161100.xml", "ipos_DEMO_Devolucion_0000045_202512161045.xml", "ipos_DEMO_NotaEntrega_0000078_202512161055.xml"}
            mDejar(lcNombre)
        Next
        ' This empty file matches the ipos_ prefix but must yield no row; the list expects only
        ' four rows.
        File.WriteAllText(Path.Combine(lcCarpeta, "entrada", "ipos_otro.xml"), "")
        Dim lcRechazado As String = Path.Combine(lcCarpeta, "historico", "Rechazados", "ipos_DEMO_Factura_0000123_202512161030.xml")
        ' The invoice is placed in historico\Rechazados, where the list must show it with the
        ' state Rechazado.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", "ipos_DEMO_Factura_0000123_202512161030.xml"), lcRechazado)

        Dim loVentana As frmImprimirPendientes = mAbrir(Of frmImprimirPendientes)(loContexto, "mnuImprimirDocumentosPendientes_Click")
        Dim lfFilas As Func(Of String()) = Function() loVentana.grdArchivos.Rows.Cast(Of DataGridViewRow)().
            Select(Function(r) String.Join(" ", {"Tipo", "Numero", "Fecha", "Estado"}.Select(Function(c) CType(r.DataBoundItem, DataRowView)(c)))).ToArray()
        Assert.Equal({"NotaEntrega 0000078 20251216 10:55 Pendiente", "TextoPlano 0000009 20251216 11:00 Pendiente",
                      "Devolucion 0000045 20251216 10:45 Pendiente", "Factura 0000123 20251216 10:30 Rechazado"}, lfFilas())

        Dim laMensajes As New List(Of String)
        ' Column 0 of row 3 is the rejected invoice's row, because DataGridViewCellEventArgs takes
        ' the column index first and the row index second. The click must report the document as
        ' sent and queue its full path in laArchivosEnCola.
        mCerrarMensajes(Function() GetType(frmImprimirPendientes).GetMethod("grdArchivos_CellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loVentana, {Nothing, New DataGridViewCellEventArgs(0, 3)}), laMensajes)
        Assert.Contains(laMensajes, Function(m) m.Contains("""0000123 (Factura)"" seleccionado fue enviado a la impresora"))
        Assert.Contains(lcRechazado, CType(mCampo(loContexto, "laArchivosEnCola"), ArrayList).Cast(Of String))

        ' The entrada files are deleted before watching restarts. The test then waits up to 20
        ' seconds for the queued invoice to reach historico, leave Rechazados and put its item on
        ' the roll.
        Array.ForEach(Directory.GetFiles(Path.Combine(lcCarpeta, "entrada")), AddressOf File.Delete)
        loContexto.mActivarVigilancia(goConfiguracion.pcDirectorioEntrada)
        Assert.True(mEsperar(Function() File.Exists(Path.Combine(lcCarpeta, "historico", "ipos_DEMO_Factura_0000123_202512161030.xml"))))
        Assert.False(File.Exists(lcRechazado))
        Assert.Contains("HARINA PAN 1KG", mRollo())

        ' With entrada emptied and Rechazados now empty, refreshing must leave the grid with no
        ' rows.
        mPulsar(loVentana.cmdActualizar)
        Assert.Empty(lfFilas())
        mPulsar(loVentana.cmdCancelar)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ReimprimirMuestranElSerialYActivanSusCampos(llConfiguracionCompleta As Boolean)
        mPrepararCarpeta("HKA-04/2022")
        ' "directorio_historico>" matches both the opening tag and the closing tag, so both are
        ' renamed and config.xml lacks the historico folder. The test asserts that the start then
        ' loads no driver.
        If Not llConfiguracionCompleta Then File.WriteAllText("config.xml", File.ReadAllText("config.xml").Replace("directorio_historico>", "x_historico>"))
        Dim loContexto As goContexto = mIniciar()
        Assert.Equal(llConfiguracionCompleta, loContexto.loImpresora IsNot Nothing)

        Dim loFactura As frmReimprimirFactura = mAbrir(Of frmReimprimirFactura)(loContexto, "mnuReimprimirFactura_Click")
        Assert.Equal(KC_SERIAL, loFactura.txtSerial.Text)
        ' The serial and the enabled fields are expected in both cases, whether or not a driver
        ' was loaded.
        Assert.True(loFactura.txtFacturaFiscal.Enabled AndAlso loFactura.cmdAceptar.Enabled)
        mPulsar(loFactura.cmdCancelar)
        ' In the incomplete case the driver is reset to Nothing again, so the by-date window also
        ' opens without one.
        If Not llConfiguracionCompleta Then loContexto.loImpresora = Nothing

        Dim loFecha As frmReimprimirFacturasPorFecha = mAbrir(Of frmReimprimirFacturasPorFecha)(loContexto, "mnuReimprimirDocumentosFecha_Click")
        Assert.Equal(KC_SERIAL, loFecha.txtSerial.Text)
        Assert.True(loFecha.txtDesdeFecha.Enabled AndAlso loFecha.txtHastaFecha.Enabled AndAlso loFecha.cmdAceptar.Enabled)
        mPulsar(loFecha.cmdCancelar)
        Assert.True(loFactura.IsDisposed AndAlso loFecha.IsDisposed)
    End Sub

    <Fact>
    Public Sub LeerCierreDeDiaAbre()
        mPrepararCarpeta("HKA-04/2022")
        ' The window is opened from a context created inline. It must be visible, and Cerrar must
        ' dispose it.
        Dim loVentana As frmGuardarCierre = mAbrir(Of frmGuardarCierre)(mIniciar(), "mnuGuardarCierreDia_Click")
        Assert.True(loVentana.Visible)
        mPulsar(loVentana.cmdCerrar)
        Assert.True(loVentana.IsDisposed)
    End Sub

End Class
