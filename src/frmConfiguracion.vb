' Lets the user edit, test and save the fiscal printer settings held in goConfiguracion, then
' replaces the shared printer instance in goContexto to match them. On load the controls are
' filled from goConfiguracion and the form tries to read the connected printer's serial;
' cmdProbar_Click builds a separate printer from the chosen model, port and price format, feeds
' paper and reads its serial. The llImpresoraProbada flag ties these together: Aceptar forces a
' test while it is false, asks for an authorization key when the shown serial differs from the
' stored one, then saves, reloads the context printer and starts or stops folder watching.
' Cancelar reloads the context printer from the saved settings, because a test may have
' disconnected and cleared it.
Imports System.Reflection

Public Class frmConfiguracion

    ' Mensajes de error más comúnmente usados.
    Private Const KC_TITULO_APLICACION As String = "galneLin Local Print Cloud."
    ''' <summary>
    ''' Shown as the folder dialog description when picking the input folder.
    ''' </summary>
    Private Const KC_DESCRIPCION_CARPETA_ENTRADA As String = "Seleccione la carpeta desde la cual se leeran e imprimirán los documentos fiscales de galneLin IPOS."
    Private Const KC_DESCRIPCION_CARPETA_HISTORICO As String = "Seleccione la carpeta en la cual se almacenarán documentos fiscales de galneLin IPOS luego de ser impresos."

    ' Mensajes de error más comúnmente usados para la conexión con la Base de Datos.
    Private Const KC_CADENA_DE_CONEXION_VACIA As String = "Debe indicar una cadena de conexión válida para probar."
    Private Const KC_CADENA_DE_CONEXION_INVALIDA As String = "La cadena de conexión proporcionada no es válida o no fue posible acceder a la base de datos."
    Private Const KC_CADENA_DE_CONEXION_VALIDA As String = "La cadena de conexión proporcionada es válida."

    ''' <summary>
    ''' Placeholder put in the serial box whenever no serial is known, either at load or when a read
    ''' fails and nothing is stored.
    ''' </summary>
    Private Const KC_IMPRESORA_NO_DETECTADA As String = "[Presione ""Probar"" para detectar]"

    ''' <summary>
    ''' Gate for Aceptar. It becomes True only when the serial read at load equals the stored one,
    ''' or when cmdProbar_Click connects successfully. Load and a failed test reset it to False.
    ''' </summary>
    Private llImpresoraProbada = False
    
    ''' <summary>
    ''' Copies goConfiguracion into the controls and probes the printer currently held by goContexto
    ''' for its serial, so the form can tell whether the connected printer is still the authorized
    ''' one.
    ''' </summary>
    Private Sub mCargarConfiguracionEnPantalla()

        ' General.
        chkActivarImpresion.Checked = goConfiguracion.plActivarImpresionAutomatica
        txtDirectorioEntrada.Text = goConfiguracion.pcDirectorioEntrada
        txtDirectorioHistorico.Text = goConfiguracion.pcDirectorioHistorico

        ' Impresora.
        Dim lccModelosimpresora = goConfiguracion.mObtenerModelosImpresoraValidos()
        cboModeloImpresora.Items.Clear()
        cboModeloImpresora.DisplayMember = "Value"
        cboModeloImpresora.ValueMember = "Key"
        cboModeloImpresora.DataSource = New BindingSource(lccModelosimpresora, Nothing)
        ' A stored model that is not among the valid ones leaves SelectedIndex at -1, so the first
        ' entry is selected instead.
        cboModeloImpresora.SelectedValue = goConfiguracion.pcModeloImpresora
        If cboModeloImpresora.SelectedIndex = -1 Then
            cboModeloImpresora.SelectedIndex = 0
        End If

        Dim llSerialObtenido As Boolean = False

        ' Any failure here, including a missing context printer or a failed serial read, is
        ' swallowed and handled by the fallback below.
        Try
            ' Trata de obtener el serial de la impresora.
            Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora
            Dim lcTextoRelease As String
            Dim lcSerialAnterior As String
            Dim lcMensaje As String
            Dim loParametros As New Dictionary(Of String, Object)

            loParametros.Clear()
            loParametros.Add("lcDirectorioTemporal", goConfiguracion.mObtenerCarpetaTemporal())
            ' A new GUID in "N" form gives a temporary file name with no hyphens, so successive
            ' reads do not collide.
            loParametros.Add("lcArchivoTemporal", System.Guid.NewGuid.ToString("N") & ".txt")

            ' With the auto-close option the port is normally kept shut, so it is opened just for
            ' this read and closed again in the Finally block even if the read throws.
            If goConfiguracion.plCerrarPuertoAuto = True Then
                loImpresora.mConectarImpresoraAuto()
            End If
            Try
                lcTextoRelease = loImpresora.mObtenerSerialImpresora(loParametros)
            Finally
                If goConfiguracion.plCerrarPuertoAuto = True Then
                    loImpresora.mDesconectarImpresora()
                End If
            End Try
            lcSerialAnterior = goConfiguracion.pcSerialImpresora
            ' The box shows the stored serial rather than the serial just read, so a changed
            ' printer is not accepted simply by opening the form.
            txtSerialImpresora.Text = IIf(Not String.IsNullOrWhiteSpace(lcSerialAnterior), lcSerialAnterior, KC_IMPRESORA_NO_DETECTADA)
            ' A differing serial leaves the form untested, so Aceptar will force a test and later
            ' ask for authorization. A matching serial lets Aceptar skip the test.
            If lcTextoRelease <> lcSerialAnterior Then
                llImpresoraProbada = False
                
                lcMensaje = "Se detectó una nueva impresora fiscal con serial """ & lcTextoRelease & """. " _
                    & "No se permite imprimir documentos fiscales hasta que autorice la nueva impresora, o reinstale a la anterior con serial """ & lcSerialAnterior & """."
                MsgBox(lcMensaje)
            Else
                llImpresoraProbada = True
                
            End If
            llSerialObtenido = True
        Catch loEx As Exception
        End Try
        ' Fallback when the serial could not be read: show the stored serial, or the placeholder
        ' when none is stored.
        If Not llSerialObtenido Then
            txtSerialImpresora.Text = goConfiguracion.pcSerialImpresora
            If String.IsNullOrWhiteSpace(goConfiguracion.pcSerialImpresora) Then
                txtSerialImpresora.Text = KC_IMPRESORA_NO_DETECTADA
            End If
        End If

        ' Keys give integer digits plus decimal digits. For example, "8+2" means eight integer
        ' digits and two decimals, the largest value being 99.999.999,99. Leading spaces
        ' right-align the shown samples.
        Dim lccFormatosPrecio As New Dictionary(Of String, String)
        lccFormatosPrecio.Add("8+2", "           99.999.999,99 ( 8+2)")
        lccFormatosPrecio.Add("9+1", "          999.999.999,90 ( 9+1)")
        lccFormatosPrecio.Add("10+0", "        9.999.999.999,00 (10+0)")
        lccFormatosPrecio.Add("14+2", "   99.999.999.999.999,99 (14+2)")
        cboFormatoPrecios.Items.Clear()
        cboFormatoPrecios.DisplayMember = "Value"
        cboFormatoPrecios.ValueMember = "Key"
        cboFormatoPrecios.DataSource = New BindingSource(lccFormatosPrecio, Nothing)
        ' An unknown stored format leaves the index at -1, and the first entry ("8+2") is then
        ' chosen.
        cboFormatoPrecios.SelectedValue = goConfiguracion.pcFormatoPrecioImpresora
        If cboFormatoPrecios.SelectedIndex = -1 Then
            cboFormatoPrecios.SelectedIndex = 0
        End If

        ' Llena los comboBoxes.
        cboPuerto.Items.Clear()
        ' Only the serial ports present on this machine are offered.
        For Each lcPuerto As String In My.Computer.Ports.SerialPortNames
            cboPuerto.Items.Add(lcPuerto)
        Next lcPuerto

        ' Assigning Text selects the saved port only if it is in the list. Otherwise the first
        ' port is selected, and the selection stays empty when the machine has no serial ports.
        cboPuerto.Text = goConfiguracion.pcPuertoImpresora
        If (cboPuerto.SelectedIndex = -1) AndAlso (cboPuerto.Items.Count > 0) Then
            cboPuerto.SelectedIndex = 0
        End If

        ' The test button needs both a real model and a selected port; the two
        ' SelectedValueChanged handlers below repeat this rule when either combo changes.
        If (CBool(cboModeloImpresora.SelectedValue = "(NINGUNA)") OrElse (cboPuerto.SelectedIndex = -1)) Then
            cmdProbarImpresora.Enabled = False
        Else
            cmdProbarImpresora.Enabled = True
        End If

        chkCerrarPuertoAuto.Checked = goConfiguracion.plCerrarPuertoAuto
        chkImprimirCierresParciales.Checked = goConfiguracion.plImprimirCierresParciales
        chkGuardarLog.Checked = goConfiguracion.plGuardarLog

        ' Versión.
        lblVersion.Text = "galneLin TORNENIA v" _
            & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)

    End Sub

    ''' <summary>
    ''' Validates the folders, writes the form values into goConfiguracion and saves them. On a
    ''' failed save it puts back the previous values and shows the returned message. Returns False
    ''' on any rejection so the caller stays on the form.
    ''' </summary>
    Private Function mGuardarConfiguracionEnArchivo() As Boolean

        ' Trimming first means the checks and the saved values use the same text the user now
        ' sees.
        txtDirectorioEntrada.Text = txtDirectorioEntrada.Text.Trim
        txtDirectorioHistorico.Text = txtDirectorioHistorico.Text.Trim

        ' Verifica los datos observando antes de proseguir.
        If chkActivarImpresion.Checked Then
            ' Verifica la existencia del directorio de entrada.
            If txtDirectorioEntrada.Text = "" Then
                MsgBox("Si activa la Impresión Automática debe seleccionar una carpeta de entrada para buscar los documentos a imprimir.", MsgBoxStyle.Exclamation)
                Return False
            End If
            If Not My.Computer.FileSystem.DirectoryExists(txtDirectorioEntrada.Text) Then
                MsgBox("La carpeta de entrada """ & txtDirectorioEntrada.Text & """ no existe o está accesible.", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Verifica la existencia del directorio de histórico.
            If txtDirectorioHistorico.Text = "" Then
                MsgBox("Si activa la Impresión Automática debe seleccionar una carpeta para el histórico para almacenar los documentos a impresos.", MsgBoxStyle.Exclamation)
                Return False
            End If
            If Not My.Computer.FileSystem.DirectoryExists(txtDirectorioHistorico.Text) Then
                MsgBox("La carpeta carpeta para el histórico """ & txtDirectorioHistorico.Text & """ no existe o está accesible.", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Los dos directorios necesitan ser distintos.
            If txtDirectorioEntrada.Text = txtDirectorioHistorico.Text Then
                MsgBox("Si activa la Impresión Automática la carpeta de entrada y la carpeta de histórico deben ser diferentes.", MsgBoxStyle.Exclamation)
                Return False
            End If

        End If

        ' Guarda la configuración a un archivo.
        Dim llResultadoBool As Boolean

        ' Almacena la configuración previa.
        Dim lcPlActivarImpresionAutomatica As String = goConfiguracion.plActivarImpresionAutomatica
        Dim lcPcDirectorioEntrada As String = goConfiguracion.pcDirectorioEntrada
        Dim lcPcDirectorioHistorico As String = goConfiguracion.pcDirectorioHistorico
        Dim lcPcModeloImpresora As String = goConfiguracion.pcModeloImpresora
        Dim lcPcPuertoImpresora As String = goConfiguracion.pcPuertoImpresora
        Dim lcPcFormatoPrecioImpresora As String = goConfiguracion.pcFormatoPrecioImpresora
        Dim lcPlCerrarPuertoAuto As String = goConfiguracion.plCerrarPuertoAuto
        Dim lcPlGuardarLog As String = goConfiguracion.plGuardarLog
        Dim lcPlImprimirCierresParciales As String = goConfiguracion.plImprimirCierresParciales

        ' Actualiza la configuración actual (en contexto).
        goConfiguracion.plActivarImpresionAutomatica = chkActivarImpresion.Checked
        goConfiguracion.pcDirectorioEntrada = txtDirectorioEntrada.Text
        goConfiguracion.pcDirectorioHistorico = txtDirectorioHistorico.Text
        goConfiguracion.pcModeloImpresora = cboModeloImpresora.SelectedValue
        goConfiguracion.pcPuertoImpresora = cboPuerto.Text
        goConfiguracion.pcFormatoPrecioImpresora = cboFormatoPrecios.SelectedValue
        goConfiguracion.plCerrarPuertoAuto = chkCerrarPuertoAuto.Checked
        goConfiguracion.plGuardarLog = chkGuardarLog.Checked
        ' Whatever the serial box shows is stored, including the bracketed placeholder texts set
        ' at load or by a failed test read.
        goConfiguracion.pcSerialImpresora = txtSerialImpresora.Text.Trim()
        goConfiguracion.plImprimirCierresParciales = chkImprimirCierresParciales.Checked

        Dim lcMensaje As String = ""
        ' mGuardarConfiguracion reports failure through its return value and fills lcMensaje by
        ' reference with the text shown to the user.
        llResultadoBool = goConfiguracion.mGuardarConfiguracion(lcMensaje)

        If Not llResultadoBool Then

            ' Restablece el contexto de la configuración previo.
            goConfiguracion.plActivarImpresionAutomatica = lcPlActivarImpresionAutomatica
            goConfiguracion.pcDirectorioEntrada = lcPcDirectorioEntrada
            goConfiguracion.pcDirectorioHistorico = lcPcDirectorioHistorico
            goConfiguracion.pcModeloImpresora = lcPcModeloImpresora
            goConfiguracion.pcPuertoImpresora = lcPcPuertoImpresora
            goConfiguracion.pcFormatoPrecioImpresora = lcPcFormatoPrecioImpresora
            goConfiguracion.plCerrarPuertoAuto = lcPlCerrarPuertoAuto
            goConfiguracion.plGuardarLog = lcPlGuardarLog
            goConfiguracion.plImprimirCierresParciales = lcPlImprimirCierresParciales

            MsgBox(lcMensaje, MsgBoxStyle.Exclamation)
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Resets the test flag before loading, since mCargarConfiguracionEnPantalla may set it to True
    ''' when the printer's serial matches the stored one.
    ''' </summary>
    Private Sub frmConfiguracion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Asume que no fue cargada.
        llImpresoraProbada = False

        ' Establece el icono de la aplicación.
        Me.Icon = My.Resources.galneLinIcon

        ' Coloca los valores actuales en pantalla.
        mCargarConfiguracionEnPantalla()

    End Sub

    ''' <summary>
    ''' Discards unsaved changes by rebuilding the context printer from the saved settings; this
    ''' restores a printer that a test may have disconnected and set to Nothing.
    ''' </summary>
    Private Sub cmdCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancelar.Click

        ' Limpia del contexto la instancia utilizada y vuelve a cargarla.
        Dim loContexto As goContexto = goContexto.mObtenerInstancia()
        If Not loContexto.loImpresora Is Nothing Then
            loContexto.loImpresora.mDesconectarImpresora()
            loContexto.loImpresora = Nothing
        End If

        loContexto.loImpresora = goLanzador.mCargarImpresora(goConfiguracion.pcModeloImpresora, goConfiguracion.pcPuertoImpresora, goConfiguracion.pcFormatoPrecioImpresora)
        Dim llImpresoraConectada As Boolean = False
        If Not loContexto.loImpresora Is Nothing Then
            ' A successful connection is only a check when the port is set to close automatically,
            ' so it is closed again straight away. A failed connection turns folder watching off
            ' and shows a warning in the tray.
            llImpresoraConectada = loContexto.loImpresora.mConectarImpresora(goConfiguracion.pcPuertoImpresora)
            If (llImpresoraConectada) AndAlso (goConfiguracion.plCerrarPuertoAuto) Then
                loContexto.loImpresora.mDesconectarImpresora()
            End If

            If Not llImpresoraConectada Then
                loContexto.loTray.ShowBalloonTip(10000, "Impresión Inactiva", "La impresión de documentos de galneLin IPOS no está activa. Verifique la configuración para activarla.", Windows.Forms.ToolTipIcon.Warning)
                loContexto.mDesactivarVigilancia()
            End If
        Else
            loContexto.mDesactivarVigilancia()
        End If

        ' Sale.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Forwards to goLanzador.mCerrarPLC.
    ''' </summary>
    Private Sub cmdSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        goLanzador.mCerrarPLC()

    End Sub

    ''' <summary>
    ''' Runs in a fixed order: test gate, authorization for a changed serial, save, printer reload,
    ''' then watcher and price format setup. Any failed step returns and leaves the form open.
    ''' </summary>
    Private Sub cmdAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAceptar.Click

        ' Verifica que el usuario haya probado la impresora.
        If (Not llImpresoraProbada) Then
            ' PerformClick runs the test synchronously, so the flag can be checked again right
            ' after it.
            cmdProbarImpresora.PerformClick()
            If (Not llImpresoraProbada) Then
                Return
            End If
        End If
        Dim lcSerialAparente As String = txtSerialImpresora.Text
        Dim lcSerialAnterior = goConfiguracion.pcSerialImpresora

        ' The model checked here is the saved one in goConfiguracion, not the combo selection, and
        ' the serial compared is the text in the box, which a successful test replaces with the
        ' serial it read.
        If (goConfiguracion.pcModeloImpresora.ToUpper() <> "(NINGUNA)") AndAlso (lcSerialAparente <> lcSerialAnterior) Then
            Dim lcMensaje As String = "Acaba de seleccionar una nueva impresora con serial """ & lcSerialAparente & """. " _
                & "Por favor introduzca la clave de autorización: "
            Dim lcClaveDesbloqueo As String = InputBox(lcMensaje, "Autorización Requerida")
            If (lcClaveDesbloqueo <> "CLAVE_AUTORIZACION") Then
                lcMensaje = "Clave de Autorización incorrecta. " _
                    & "Reconecte la impresora fiscal anterior, o consulte con el personal técnico para obtener soporte. " _
                    & lcClaveDesbloqueo
                MsgBox(lcMensaje)
                Return
            End If
        End If

        ' Guarda la configuración a un archivo.
        If Not mGuardarConfiguracionEnArchivo() Then
            Return
        End If

        ' Si la configuración actual no es válida, no se hacen mas verificaciones.
        If String.IsNullOrEmpty(goConfiguracion.pcDirectorioEntrada) OrElse String.IsNullOrEmpty(goConfiguracion.pcDirectorioHistorico) OrElse _
           String.IsNullOrEmpty(goConfiguracion.pcModeloImpresora) OrElse (goConfiguracion.pcModeloImpresora.ToUpper = "(NINGUNA)") Then
            Me.Close()
            Return
        End If

        ' Limpia del contexto la instancia utilizada y vuelve a cargarla.
        Dim loContexto As goContexto = goContexto.mObtenerInstancia()
        ' The old instance is disconnected before it is dropped so its port is free for the new
        ' instance to open.
        If Not loContexto.loImpresora Is Nothing Then
            loContexto.loImpresora.mDesconectarImpresora()
            loContexto.loImpresora = Nothing
        End If

        loContexto.loImpresora = goLanzador.mCargarImpresora(goConfiguracion.pcModeloImpresora, goConfiguracion.pcPuertoImpresora, goConfiguracion.pcFormatoPrecioImpresora)
        Dim llImpresoraConectada As Boolean = False
        If Not loContexto.loImpresora Is Nothing Then
            llImpresoraConectada = loContexto.loImpresora.mConectarImpresora(goConfiguracion.pcPuertoImpresora)
        End If
        ' The connection served only as a check when the port closes automatically, so it is
        ' closed again while the instance stays in the context.
        If (llImpresoraConectada) AndAlso (goConfiguracion.plCerrarPuertoAuto) Then
            loContexto.loImpresora.mDesconectarImpresora()
        End If

        If llImpresoraConectada Then
            loContexto.loTray.ShowBalloonTip(10000, "Impresión Activa", "La impresión de documentos de galneLin IPOS está activa.", Windows.Forms.ToolTipIcon.Info)

            ' Watching the input folder starts only when automatic printing is enabled; otherwise
            ' a working printer is kept but left idle.
            If chkActivarImpresion.Checked Then
                loContexto.mActivarVigilancia(goConfiguracion.pcDirectorioEntrada)
            Else
                loContexto.mDesactivarVigilancia()
            End If

            ' The price format is sent to the printer only after a successful connection.
            loContexto.loImpresora.mCofigurarFormatoPrecio(goConfiguracion.pcFormatoPrecioImpresora)
        Else
            loContexto.loTray.ShowBalloonTip(10000, "Impresión Inactiva", "La impresión de documentos de galneLin IPOS no está activa. Verifique la configuración para activarla.", Windows.Forms.ToolTipIcon.Warning)
            loContexto.mDesactivarVigilancia()
        End If

        ' Sale.
        Me.Close()

    End Sub

    ''' <summary>
    ''' The dialog opens at the current text, and only OK replaces it, so cancelling keeps the old
    ''' path.
    ''' </summary>
    Private Sub cmdSeleccionarEntrada_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles cmdSeleccionarEntrada.Click

        ' Coloca los valores apropiados en el control.
        dlgAbrirCarpeta.SelectedPath = txtDirectorioEntrada.Text
        dlgAbrirCarpeta.Description = KC_DESCRIPCION_CARPETA_ENTRADA

        ' Muestra el diálogo.
        Dim lnResultadoOpc As System.Windows.Forms.DialogResult = dlgAbrirCarpeta.ShowDialog()

        ' Procesa el resultado.
        If (lnResultadoOpc = System.Windows.Forms.DialogResult.OK) Then
            txtDirectorioEntrada.Text = dlgAbrirCarpeta.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as the input folder picker, applied to the history folder.
    ''' </summary>
    Private Sub cmdSeleccionarHistorico_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles cmdSeleccionarHistorico.Click

        ' Coloca los valores apropiados en el control.
        dlgAbrirCarpeta.SelectedPath = txtDirectorioHistorico.Text
        dlgAbrirCarpeta.Description = KC_DESCRIPCION_CARPETA_HISTORICO

        ' Muestra el diálogo.
        Dim lnResultadoOpc As System.Windows.Forms.DialogResult = dlgAbrirCarpeta.ShowDialog()

        ' Procesa el resultado.
        If (lnResultadoOpc = System.Windows.Forms.DialogResult.OK) Then
            txtDirectorioHistorico.Text = dlgAbrirCarpeta.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Tests the model, port and format chosen on screen with a temporary printer instance that is
    ''' never stored in the context. On success it updates the serial box and sets
    ''' llImpresoraProbada, which Aceptar depends on.
    ''' </summary>
    Private Sub cmdProbar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdProbarImpresora.Click

        ' Extrae la configuración del usuario del control.
        Dim lcModeloImpresora As String = cboModeloImpresora.SelectedValue
        Dim lcPuertoImpresora As String = cboPuerto.Text
        Dim lcFormatoPrecioImpresora As String = cboFormatoPrecios.SelectedValue

        ' Desconecta y elimina la impresora previamente instanciada.
        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora
        ' The context printer is disconnected and cleared only when its connection is open, so
        ' that the test instance can take the port. Cancelar or Aceptar later rebuild it.
        If Not loImpresora Is Nothing Then
            If loImpresora.plConexionAbierta Then
                loImpresora.mDesconectarImpresora()
                goContexto.mObtenerInstancia().loImpresora = Nothing
            End If
        End If

        ' Crea una instancia de la impresora configurada por el usuario.
        loImpresora = Nothing

        ' Si el usuario no ha seleccionado una impresora o un puerto se va.
        If (lcModeloImpresora = "") OrElse (lcPuertoImpresora = "") Then
            MsgBox("Debe seleccionar un modelo de impresora y puerto válido antes de imprimir.")
            Return
        End If

        ' Intenta abrir la impresora fiscal.
        Me.Cursor = Cursors.WaitCursor
        ' Load errors are swallowed; a Nothing result gets the same "printer not found" message as
        ' a failed load.
        Try
            loImpresora = goLanzador.mCargarImpresora(lcModeloImpresora, lcPuertoImpresora, lcFormatoPrecioImpresora)
        Catch loExcepcion As Exception
        Finally
            Me.Cursor = Cursors.Default
        End Try

        If loImpresora Is Nothing Then
            MsgBox("No fue posible localizar la impresora " & lcModeloImpresora & " en el puerto " & lcPuertoImpresora & ". Verifique que la impresora esté conectada y que el puerto no esté siendo usado por otra aplicación.")
            Return
        End If

        ' Si el usuario prueba un modelo válido, envía el comando de impresión.
        Dim llResultado As Boolean
        Dim lcMensajeRelease As String = String.Empty
        Me.Cursor = Cursors.WaitCursor
        Try
            llResultado = loImpresora.mConectarImpresora(lcPuertoImpresora)
            If llResultado Then
                ' Advancing the paper three lines gives visible proof on the printer that the test
                ' reached it.
                loImpresora.mAvanzarPapel(3)

                ' Probar la detección del Serial.
                Try

                    ' Prueba tomar el serial de la impresora.
                    Dim lcArchivoTemporal As String = System.Guid.NewGuid.ToString("N") & ".txt"
                    Dim lcCarpetaTemporal As String = goConfiguracion.mObtenerCarpetaTemporal

                    ' Prueba tomar el serial de la impresora.
                    Dim loParametros As New Dictionary(Of String, Object)
                    loParametros.Clear()
                    loParametros.Add("lcDirectorioTemporal", lcCarpetaTemporal)
                    loParametros.Add("lcArchivoTemporal", lcArchivoTemporal)

                    ' The same auto-connect and disconnect pair used at load. Here it runs inside
                    ' an already open connection, and the outer Finally disconnects again anyway.
                    If goConfiguracion.plCerrarPuertoAuto = True Then
                        loImpresora.mConectarImpresoraAuto()
                    End If

                    Dim lcTextoRelease As String = loImpresora.mObtenerSerialImpresora(loParametros)

                    If goConfiguracion.plCerrarPuertoAuto = True Then
                        loImpresora.mDesconectarImpresora()
                    End If

                    ' The serial just read replaces the box text, so Aceptar compares this value
                    ' with the stored serial and asks for authorization when they differ.
                    txtSerialImpresora.Text = lcTextoRelease
                    Dim lcSerialAnterior As String = goConfiguracion.pcSerialImpresora
                    If lcTextoRelease <> lcSerialAnterior Then
                        lcMensajeRelease = " Acaba de seleccionar una nueva impresora con serial """ & lcTextoRelease & """. " _
                            & "Se le pedirá la clave de autorización antes de guardar el cambio. Cuando se imprima el próximo documento fiscal se registrará un notificación sobre este cambio. "
                    End If
                Catch loEx As Exception
                    ' A failed serial read does not fail the test: llResultado stays True and only
                    ' the serial box shows that no serial was obtained.
                    txtSerialImpresora.Text = "[Serial no Disponible]"
                End Try

            End If
        Catch loExcepcion As Exception
            ' A failure after the connection, such as the paper feed, fails the test.
            llResultado = False
        Finally
            Me.Cursor = Cursors.Default
            ' Runs on every path after a successful load, so the test instance never keeps the
            ' port open.
            loImpresora.mDesconectarImpresora()
        End Try

        ' Envía el resultado al usuario.
        If llResultado Then
            MsgBox("La impresora " & lcModeloImpresora & " se encuentra conectada y disponible en el puerto " _
            & lcPuertoImpresora & ". " & lcMensajeRelease)
            llImpresoraProbada = True
        Else
            MsgBox("No fue posible localizar la impresora " & lcModeloImpresora & " en el puerto " & lcPuertoImpresora & ". Verifique que la impresora esté conectada y que el puerto no esté siendo usado por otra aplicación.")
            llImpresoraProbada = False
        End If

    End Sub

    ''' <summary>
    ''' Re-evaluates whether the test button can be used whenever the model changes.
    ''' </summary>
    Private Sub cboModeloImpresora_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboModeloImpresora.SelectedValueChanged

        If (CBool(cboModeloImpresora.SelectedValue = "(NINGUNA)") OrElse (cboPuerto.SelectedIndex = -1)) Then
            cmdProbarImpresora.Enabled = False
        Else
            cmdProbarImpresora.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Same rule when the port changes, since either combo can make a test possible or impossible.
    ''' </summary>
    Private Sub cboPuerto_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboPuerto.SelectedValueChanged

        If (CBool(cboModeloImpresora.SelectedValue = "(NINGUNA)") OrElse (cboPuerto.SelectedIndex = -1)) Then
            cmdProbarImpresora.Enabled = False
        Else
            cmdProbarImpresora.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Marks the link as visited and opens the options help page through goLanzador.AbrirUrl.
    ''' </summary>
    Private Sub lnkVersion_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkVersion.LinkClicked

        lnkVersion.LinkVisited = True
        goLanzador.AbrirUrl("https://www.ayuda-impresion.example/opciones-tornenia.html")

    End Sub

End Class
