Imports System.Reflection

Public Class goContexto
    Inherits System.Windows.Forms.ApplicationContext

    ''' <summary>
    ''' Tray icon that carries the context menu and is used for the status balloons raised
    ''' throughout the class. The ThreadExit handler hides it again.
    ''' </summary>
    Friend WithEvents loTray As System.Windows.Forms.NotifyIcon
    Private WithEvents loMenuPrincipal As System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' WithEvents lets the Click handlers further down attach through their Handles clauses. The
    ''' items are created and ordered in the constructor.
    ''' </summary>
    Private WithEvents mnuMostrarConfiguracion As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuReimprimirFactura As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuReimprimirDocumentosFecha As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuImprimirDocumentosPendientes As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuCerrarTurno As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuCerrarDia As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuGuardarCierreDia As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuResetear As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuUrlActualizaciones As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuUrlEvroRa As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuUrlBlog As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuUrlYoutube As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mnuSalir As System.Windows.Forms.ToolStripMenuItem

    Private mnuSep1 As System.Windows.Forms.ToolStripSeparator
    Private mnuSep2 As System.Windows.Forms.ToolStripSeparator
    Private mnuSep3 As System.Windows.Forms.ToolStripSeparator
    Private mnuSep4 As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' Created in mActivarVigilancia and Nothing while watching is off. It raises Created for new
    ''' input files, which mArchivoIposCreado queues.
    ''' </summary>
    Private loVigilante As IO.FileSystemWatcher
    ''' <summary>
    ''' Drives mImprimirCola, the pass that prints and then moves the queued files.
    ''' </summary>
    Private loRelojImprimirAuto As Timers.Timer
    ''' <summary>
    ''' Drives mAgregarArchivos. This poll of the input folder queues files that the watcher did not
    ''' report.
    ''' </summary>
    Private loRelojRevisar As Timers.Timer

    ''' <summary>
    ''' Fires mEnviarDatosFiscales every 5 seconds to send the fiscal-data files queued by
    ''' mEncolarDatosFiscales.
    ''' </summary>
    Private loRelojEnviarDatosFiscales As Timers.Timer
    ''' <summary>
    ''' Full paths of input files waiting to be printed. The watcher, the poll timer and the print
    ''' timer call back on thread-pool threads, so every read and write below is done under SyncLock
    ''' on SyncRoot. The Contains checks before each Add keep identical strings from being queued
    ''' twice.
    ''' </summary>
    Private laArchivosEnCola As New ArrayList

    ''' <summary>
    ''' Printer driver. It stays Nothing when no usable model is configured. It is set in the
    ''' constructor or, lazily, by the closure and reset menu handlers.
    ''' </summary>
    Friend loImpresora As giFiscalGenerica

    ''' <summary>
    ''' Single instance handed out by mObtenerInstancia. Code that reads loContexto.loImpresora
    ''' reaches this same object's loImpresora once the instance has been stored.
    ''' </summary>
    Private Shared loContexto As goContexto = Nothing

    ''' <summary>
    ''' Private so instances come only from mObtenerInstancia. It builds the tray menu and shows the
    ''' icon, then loads the configuration. When the setup allows it, it checks the printer serial
    ''' and starts watching the input folder. The fiscal-data timer starts last, whether or not
    ''' printing became active.
    ''' </summary>
    Private Sub New()
        MyBase.new()

        ' Items are created in display order. The separators split the menu into configuration,
        ' reprinting, printer commands, web links and exit.
        mnuMostrarConfiguracion = New ToolStripMenuItem("Configuración...")
        mnuMostrarConfiguracion.Image = My.Resources.FactoryGenerico24

        mnuSep1 = New ToolStripSeparator()

        mnuReimprimirFactura = New ToolStripMenuItem("Reimprimir Factura...")
        mnuReimprimirDocumentosFecha = New ToolStripMenuItem("Reimprimir documentos por fecha...")
        mnuImprimirDocumentosPendientes = New ToolStripMenuItem("Imprimir documentos pendientes...")


        mnuSep2 = New ToolStripSeparator()

        mnuCerrarTurno = New ToolStripMenuItem("Cerrar Turno (X)...")
        mnuCerrarDia = New ToolStripMenuItem("Cerrar Día (Z)...")
        mnuGuardarCierreDia = New ToolStripMenuItem("Leer cierre de Día (Z)...")
        mnuResetear = New ToolStripMenuItem("Resetear Impresora...")

        mnuSep3 = New ToolStripSeparator()

        mnuUrlActualizaciones = New ToolStripMenuItem("Buscar Actualizaciones...")
        mnuUrlActualizaciones.Image = My.Resources.BotonActualizar
        mnuUrlEvroRa = New ToolStripMenuItem("Ir a proveedor.example...")
        mnuUrlBlog = New ToolStripMenuItem("Ayuda de galneLin TORNENIA...")
        mnuUrlBlog.Image = My.Resources.BotonAyuda
        mnuUrlYoutube = New ToolStripMenuItem("Evrora en YouTube...")
        mnuUrlYoutube.Image = My.Resources.LogoYouTube16

        mnuSep4 = New ToolStripSeparator()

        mnuSalir = New ToolStripMenuItem("Salir")
        mnuSalir.Image = My.Resources.BotonCancelar24

        ' The order of these Add calls is the order the menu shows.
        loMenuPrincipal = New ContextMenuStrip
        loMenuPrincipal.Items.Add(mnuMostrarConfiguracion)
        loMenuPrincipal.Items.Add(mnuSep1)

        loMenuPrincipal.Items.Add(mnuReimprimirFactura)
        loMenuPrincipal.Items.Add(mnuReimprimirDocumentosFecha)
        loMenuPrincipal.Items.Add(mnuImprimirDocumentosPendientes)

        loMenuPrincipal.Items.Add(mnuSep2)

        loMenuPrincipal.Items.Add(mnuCerrarTurno)
        loMenuPrincipal.Items.Add(mnuCerrarDia)
        loMenuPrincipal.Items.Add(mnuGuardarCierreDia)
        loMenuPrincipal.Items.Add(mnuResetear)

        loMenuPrincipal.Items.Add(mnuSep3)

        loMenuPrincipal.Items.Add(mnuUrlActualizaciones)
        loMenuPrincipal.Items.Add(mnuUrlEvroRa)
        loMenuPrincipal.Items.Add(mnuUrlBlog)
        loMenuPrincipal.Items.Add(mnuUrlYoutube)

        loMenuPrincipal.Items.Add(mnuSep4)

        loMenuPrincipal.Items.Add(mnuSalir)


        ' The icon is made visible before the configuration is loaded, so the balloons raised
        ' below have somewhere to appear.
        loTray = New System.Windows.Forms.NotifyIcon
        loTray.Icon = My.Resources.galneLinIcon
        loTray.ContextMenuStrip = loMenuPrincipal
        loTray.Text = "galneLin TORNENIA"
        loTray.Visible = True

        Dim lcMensajeErr As String = ""
        ' mCargarConfiguracion returns False and fills lcMensajeErr when the configuration can't
        ' be used. In that case only the warning balloon is shown and neither branch below runs.
        Dim llRta As Boolean = goConfiguracion.mCargarConfiguracion(lcMensajeErr)

        If Not llRta Then
            loTray.ShowBalloonTip(10000, "Configuración no Válida", lcMensajeErr, System.Windows.Forms.ToolTipIcon.Warning)
        End If

        ' Printing is attempted only when the configuration loaded and the input folder, history
        ' folder and model are all set. The model must also differ from "(NINGUNA)", compared in
        ' upper case. A loaded configuration that fails these checks falls to the ElseIf and its
        ' inactive balloon.
        If llRta AndAlso
            Not String.IsNullOrEmpty(goConfiguracion.pcDirectorioEntrada) AndAlso
            Not String.IsNullOrEmpty(goConfiguracion.pcDirectorioHistorico) AndAlso
            Not String.IsNullOrEmpty(goConfiguracion.pcModeloImpresora) AndAlso
            Not goConfiguracion.pcModeloImpresora.ToUpper() = "(NINGUNA)" Then

            ' mCargarImpresora can return Nothing, for instance for an unknown model. That case
            ' ends in the inactive balloon of the Else branch.
            loImpresora = goLanzador.mCargarImpresora(goConfiguracion.pcModeloImpresora, goConfiguracion.pcPuertoImpresora, goConfiguracion.pcFormatoPrecioImpresora)

            If loImpresora IsNot Nothing Then
                Try
                    ' The serial query is given a temporary folder and a fresh file name. Guid
                    ' format "N" yields 32 hex digits without hyphens, so each query uses its own
                    ' file.
                    Dim laParametros As New Dictionary(Of String, Object)

                    laParametros.Clear()
                    laParametros.Add("lcDirectorioTemporal", goConfiguracion.mObtenerCarpetaTemporal())
                    laParametros.Add("lcArchivoTemporal", Guid.NewGuid().ToString("N") & ".txt")

                    Dim lcSerialActual As String = loImpresora.mObtenerSerialImpresora(laParametros)
                    Dim lcSerialHomologado As String = goConfiguracion.pcSerialImpresora

                    ' An empty stored serial accepts whatever printer answers. A non-empty stored
                    ' serial that differs turns automatic printing off and saves that setting. It
                    ' then shows a modal box that blocks the constructor until it is closed. The
                    ' watcher is not started on this path.
                    If Not String.IsNullOrEmpty(lcSerialHomologado) AndAlso lcSerialActual <> lcSerialHomologado Then
                        Dim lcMensaje As String = String.Empty
                        goConfiguracion.plActivarImpresionAutomatica = False
                        goConfiguracion.mGuardarConfiguracion(lcMensaje)
                        Dim lcMsg As String = "Se detectó una nueva impresora fiscal con serial """ & lcSerialActual & """. " &
                                                "No se permite imprimir documentos fiscales hasta que autorice la nueva impresora, o reinstale a la anterior con serial """ & lcSerialHomologado & """."
                        MsgBox(lcMsg)
                    Else
                        loTray.ShowBalloonTip(10000, "Impresión Activa", "La impresión de documentos de galneLin IPOS está activa.", System.Windows.Forms.ToolTipIcon.Info)
                        ' Watching of the input folder starts only on this accepted path.
                        mActivarVigilancia(goConfiguracion.pcDirectorioEntrada)
                    End If
                Catch loError As Exception
                    loTray.ShowBalloonTip(10000, "Impresión Inactiva",
                                          "La impresión de documentos de galneLin IPOS no está activa. Verifique la configuración para activarla.",
                                          System.Windows.Forms.ToolTipIcon.Warning)
                End Try

            Else
                loTray.ShowBalloonTip(10000, "Impresión Inactiva",
                                      "La impresión de documentos de galneLin IPOS no está activa. Verifique la configuración para activarla.",
                                      System.Windows.Forms.ToolTipIcon.Warning)
            End If

        ElseIf llRta Then
            loTray.ShowBalloonTip(10000, "Impresión Inactiva",
                                  "La impresión de documentos de galneLin IPOS no está activa. Verifique la configuración para activarla.",
                                  System.Windows.Forms.ToolTipIcon.Warning)
        End If

        goServicios.mLog("*********************")
        goServicios.mLog("galneLin TORNENIA Iniciado")
        goServicios.mLog("*********************")

        ' This timer is started even when printing stayed inactive. Fiscal-data files left pending
        ' by earlier runs are still sent.
        loRelojEnviarDatosFiscales = New Timers.Timer(5000)
        AddHandler loRelojEnviarDatosFiscales.Elapsed, AddressOf mEnviarDatosFiscales
        loRelojEnviarDatosFiscales.Start()

    End Sub

    ''' <summary>
    ''' Timer handler. It stops its own timer first because System.Timers.Timer raises Elapsed on
    ''' pool threads. A slow pass over the network would otherwise overlap the next tick. The timer
    ''' is restarted after the loop.
    ''' </summary>
    Private Sub mEnviarDatosFiscales(sender As Object, e As Timers.ElapsedEventArgs)
        loRelojEnviarDatosFiscales.Stop()
        Dim laYaEnviados As New ArrayList

        ' Files are read from the pending folder. Those whose remote call returned are moved to
        ' the temporary folder.
        Dim lcCarpetaOrigen As String = goConfiguracion.mObtenerCarpetaPendientesActualizar() & "\"
        Dim lcCarpetaDestino As String = goConfiguracion.mObtenerCarpetaTemporal() & "\"

        ' Only top-level files with the name pattern written by mEncolarDatosFiscales are picked
        ' up.
        Dim laArchivos As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(lcCarpetaOrigen, FileIO.SearchOption.SearchTopLevelOnly, "TORNENIA_*.json")
        Dim loSerializador As New Web.Script.Serialization.JavaScriptSerializer

        Dim lcDatosFiscales As String = String.Empty

        For Each lcArchivo As String In laArchivos
            ' Each file has its own Try so one bad file does not stop the rest. A file that throws
            ' before the move stays in the pending folder and is tried again on the next tick.
            Try
                lcDatosFiscales = My.Computer.FileSystem.ReadAllText(lcArchivo)
                Dim lodatosFiscales As goDatosFiscales = loSerializador.Deserialize(lcDatosFiscales, GetType(goDatosFiscales))

                ' pcSeguridad holds base64 ciphertext of a JSON object. Once decrypted, its
                ' lcDireccion entry gives the address of the remote service for this record.
                Dim lcSeguridad As String = mDesencriptarValor("CLAVE_PLACEHOLDER", lodatosFiscales.pcSeguridad)
                Dim laParametros As Dictionary(Of String, Object) = loSerializador.Deserialize(Of Dictionary(Of String, Object))(lcSeguridad)
                ' A record without an address is skipped but not moved. It is therefore
                ' reconsidered on every tick.
                If laParametros Is Nothing OrElse Not laParametros.ContainsKey("lcDireccion") Then
                    Continue For
                End If

                Dim lcDireccion As String = laParametros("lcDireccion")
                ' A service object is built per file because each record carries its own address.
                Dim loServicio As New goServiciosIposRemoto(lcDireccion)
                ' The still-encrypted pcSeguridad is forwarded unchanged together with the other
                ' fields.
                Dim lcResultado As String = loServicio.mActualizarDatosFiscalesRemotosTORNENIA(lodatosFiscales.pcSeguridad, lodatosFiscales.pcTipoActualizacion, lodatosFiscales.pcTipoDocumento, lodatosFiscales.pcDocumento, lodatosFiscales.pcDocumentoAdicional, lodatosFiscales.pcImpresoraFiscal, lodatosFiscales.pcNumeroFiscal, lodatosFiscales.pcCierreZFiscal, lodatosFiscales.pcFechaFiscal)

                ' The move happens as soon as the call returns, whatever it answered, so a non-OK
                ' answer is not retried and survives only in the log. A failed move is ignored,
                ' and the file stays pending and is sent again on the next tick.
                Try
                    My.Computer.FileSystem.MoveFile(lcArchivo, lcCarpetaDestino & IO.Path.GetFileName(lcArchivo))
                Catch loEx As Exception
                End Try

                ' The check ignores case, so "ok" also counts as success. A Nothing result would
                ' throw here after the move and be logged by the Catch below.
                If lcResultado.ToUpper <> "OK" Then
                    '- Generar archivo de TXT con los datos fiscales enviados para tomar acción en caso de ser necesario
                    Dim lcMensaje As New Text.StringBuilder()
                    lcMensaje.Append("PENDIENTE:")
                    lcMensaje.Append(lodatosFiscales.pcTipoActualizacion)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcTipoDocumento)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcDocumento)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcDocumentoAdicional)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcImpresoraFiscal)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcNumeroFiscal)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcCierreZFiscal)
                    lcMensaje.Append("|")
                    lcMensaje.Append(lodatosFiscales.pcFechaFiscal)
                    lcMensaje.Append("|")
                    lcMensaje.AppendLine(lodatosFiscales.pcSeguridad)
                    lcMensaje.Append("|")
                    lcMensaje.AppendLine(lcResultado)

                    goServicios.mLog("*******************")
                    goServicios.mLog("Web service de datos fiscales no disponible")
                    goServicios.mLog("*******************")
                    goServicios.mLog(lcMensaje.ToString())
                    goServicios.mLog("*******************")

                End If

            Catch loError As Exception
                goServicios.mLog("*******************")
                goServicios.mLog("Documento descartado")
                goServicios.mLog("*******************")
                goServicios.mLog("El archivo " & lcArchivo & " no se puede leer:" & vbCrLf & loError.Message)
            End Try
        Next

        loRelojEnviarDatosFiscales.Start()
    End Sub

    ''' <summary>
    ''' Lazy singleton. The first call runs the constructor, with its menu, configuration, serial
    ''' check and timers. Later calls return the stored instance. There is no lock around the check.
    ''' </summary>
    Public Shared Function mObtenerInstancia() As goContexto

        If loContexto Is Nothing Then
            loContexto = New goContexto
        End If

        Return loContexto
    End Function

    ''' <summary>
    ''' The parameter is typed Object and handed straight to the watcher's Path property.
    ''' </summary>
    Friend Sub mActivarVigilancia(ByVal lcDirectorio As Object)

        ' Tearing down the previous watcher and print timer first keeps a second activation from
        ' leaving two of them feeding and draining the same queue.
        mDesactivarVigilancia()

        loVigilante = New System.IO.FileSystemWatcher

        ' The Path setter throws when the directory is invalid or missing. In that case the method
        ' returns before events are enabled or any timer is created.
        Try
            loVigilante.Path = lcDirectorio
        Catch ex As Exception
            Exit Sub
        End Try

        ' The filter matches the input file names. A file created between enabling events and
        ' attaching the handler is not reported, but the poll timer below queues it within about 5
        ' seconds.
        loVigilante.Filter = "ipos_*.xml"
        loVigilante.EnableRaisingEvents = True

        AddHandler loVigilante.Created, AddressOf mArchivoIposCreado

        ' The print pass runs about every 1.7 seconds and the folder poll every 5 seconds. Both
        ' restart themselves only after finishing a pass.
        loRelojImprimirAuto = New System.Timers.Timer(1733)
        AddHandler loRelojImprimirAuto.Elapsed, AddressOf mImprimirCola
        loRelojImprimirAuto.Start()

        loRelojRevisar = New System.Timers.Timer(5000)
        AddHandler loRelojRevisar.Elapsed, AddressOf mAgregarArchivos
        loRelojRevisar.Start()

    End Sub

    ''' <summary>
    ''' Safe to call when nothing is active, because each part is checked for Nothing. Events are
    ''' disabled before the handler is removed and the watcher disposed, so no Created call arrives
    ''' during teardown. The fields are set to Nothing so the next activation recreates them.
    ''' </summary>
    Friend Sub mDesactivarVigilancia()

        If Not loVigilante Is Nothing Then
            loVigilante.EnableRaisingEvents = False
            RemoveHandler loVigilante.Created, AddressOf mArchivoIposCreado

            loVigilante.Dispose()
            loVigilante = Nothing
        End If

        If Not loRelojImprimirAuto Is Nothing Then
            loRelojImprimirAuto.Stop()
            RemoveHandler loRelojImprimirAuto.Elapsed, AddressOf mImprimirCola

            loRelojImprimirAuto.Dispose()
            loRelojImprimirAuto = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on a pool thread. GetFullPath turns the event path into a full path so it can be
    ''' compared with other queued entries. The file may still be open by its writer at this point;
    ''' mImprimirCola leaves unreadable files queued.
    ''' </summary>
    Private Sub mArchivoIposCreado(sender As Object, e As System.IO.FileSystemEventArgs)
        Dim lcArchivo As String = IO.Path.GetFullPath(e.FullPath)

        SyncLock laArchivosEnCola.SyncRoot
            If Not laArchivosEnCola.Contains(lcArchivo) Then
                laArchivosEnCola.Add(lcArchivo)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Unlike the watcher handler, the path is queued exactly as given, with no normalisation.
    ''' </summary>
    Friend Sub mEncolarArchivoIpos(ByVal lcArchivo As String)

        ' Se usa este método cuando no se puede borrar el archivo, para forzar su impresión. 
        SyncLock laArchivosEnCola.SyncRoot
            If Not laArchivosEnCola.Contains(lcArchivo) Then
                laArchivosEnCola.Add(lcArchivo)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Print pass. It snapshots the queue, checks the printer serial, then prints each file by
    ''' document type. Printed files are moved to the history folder and rejected ones to the
    ''' rejected folder. Handled paths are removed from the queue, and the rest stay for the next
    ''' tick.
    ''' </summary>
    Private Sub mImprimirCola(sender As Object, e As Timers.ElapsedEventArgs)
        ' The timer is stopped first so a long batch is not re-entered by the next Elapsed on
        ' another thread. Every exit path below restarts it.
        loRelojImprimirAuto.Stop()

        ' OJO con este cambio de Cultura...
        If Not Threading.Thread.CurrentThread.CurrentCulture.Name = "en-US" Then
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        End If

        ' With no model or port configured, nothing is printed and the queue is left as is.
        Dim lcModeloImpresora As String = goConfiguracion.pcModeloImpresora
        Dim lcPuertoImpresora As String = goConfiguracion.pcPuertoImpresora

        If lcModeloImpresora = "" OrElse lcPuertoImpresora = "" Then
            loRelojImprimirAuto.Start()
            Exit Sub
        End If

        ' The printer can be missing when startup could not load it. The pass then just logs and
        ' waits for the next tick.
        If loImpresora Is Nothing Then
            goServicios.mLog("loImpresora Is Nothing!")
            loRelojImprimirAuto.Start()
            Exit Sub
        End If

        Dim laArchivos() As String

        Dim laArchivosYaImpresos As New List(Of String)
        Dim laArchivosNoImpresos As New List(Of String)
        Dim laArchivosImpresosYMovidos As New List(Of String)

        ' The snapshot is taken under the lock so the watcher and poll can keep adding while
        ' printing runs. Distinct ignores case, so two entries differing only in letter case are
        ' printed once.
        SyncLock laArchivosEnCola.SyncRoot
            laArchivos = (From lcItem As String In laArchivosEnCola
                    Select lcItem).Distinct(StringComparer.CurrentCultureIgnoreCase).ToArray()
        End SyncLock

        ' En caso de que la impresora esté apagada, ignorar la impresión, y seguir vigilando:
        If goConfiguracion.plCerrarPuertoAuto Then
            ' When plCerrarPuertoAuto is set, the port is opened just for the serial query below
            ' and closed again right after it.
            loContexto.loImpresora.mConectarImpresoraAuto()
        End If

        ' llSerialNoValidado ends True when the printer's serial equals the stored one, or when
        ' the query throws. It stays False only on a mismatch. An empty stored serial matches only
        ' an empty reading here.
        Dim llSerialNoValidado As Boolean = False
        Try
            Dim laParametros As New Dictionary(Of String, Object)

            laParametros.Clear()
            laParametros.Add("lcDirectorioTemporal", goConfiguracion.mObtenerCarpetaTemporal())
            laParametros.Add("lcArchivoTemporal", Guid.NewGuid().ToString("N") & ".txt")

            Dim lcSerialActual As String = loContexto.loImpresora.mObtenerSerialImpresora(laParametros)
            Dim lcSerialHomologado As String = goConfiguracion.pcSerialImpresora
            If lcSerialActual = lcSerialHomologado Then
                llSerialNoValidado = True
            End If

            If goConfiguracion.plCerrarPuertoAuto Then
                loContexto.loImpresora.mDesconectarImpresora()
            End If

        Catch loError As Exception
            llSerialNoValidado = True
        End Try

        ' On a mismatch, automatic printing is switched off and saved once. Nothing is printed,
        ' and the queued files remain for later ticks.
        If Not llSerialNoValidado Then
            If goConfiguracion.plActivarImpresionAutomatica Then
                goConfiguracion.plActivarImpresionAutomatica = False
                Dim lcMensaje As String = ""
                goConfiguracion.mGuardarConfiguracion(lcMensaje)
            End If

            loRelojImprimirAuto.Start()
            Exit Sub
        End If

        ' An empty queue ends the pass after the serial check, so the printer is queried on every
        ' tick.
        If laArchivos.Length = 0 Then
            loRelojImprimirAuto.Start()
            Exit Sub
        End If

        ' The port is reopened for the batch. Each print branch below closes it again right after
        ' its print call when plCerrarPuertoAuto is set.
        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mConectarImpresoraAuto()
        End If

        goServicios.mLog("mImprimirCola - Archivos: " & laArchivos.Length)

        ' llRta is reset per file so the Catch below can tell whether this file had already been
        ' printed when something failed.
        For Each lcArchivo As String In laArchivos
            Dim llRta As Boolean = False

            Try
                goServicios.mLog("Procesando:*" & lcArchivo.Split("\").Last & "*")

                ' A vanished file is only removed from the queue. It is not moved anywhere.
                If Not My.Computer.FileSystem.FileExists(lcArchivo) Then
                    goServicios.mLog("*******************")
                    goServicios.mLog("Documento descartado")
                    goServicios.mLog("*******************")
                    goServicios.mLog("El archivo " & lcArchivo & " no existe.")
                    laArchivosYaImpresos.Add(lcArchivo)
                    Continue For
                End If

                Dim lcArchivoXml As String

                ' A file that can't be read yet, for example because it is still being written, is
                ' put in no list. It stays queued and is read again on the next tick.
                Try
                    lcArchivoXml = My.Computer.FileSystem.ReadAllText(lcArchivo)
                Catch ex As Exception
                    goServicios.mLog("*******************")
                    goServicios.mLog("Documento descartado")
                    goServicios.mLog("*******************")
                    goServicios.mLog("El archivo " & lcArchivo & " no se puede leer:" & vbCrLf & ex.Message)
                    Continue For
                End Try

                ' goDocumentoFiscal parses the XML text. An invalid document goes to both lists:
                ' it is moved to the rejected folder and then removed from the queue.
                Dim loDocumento As New goDocumentoFiscal(lcArchivoXml)

                If Not loDocumento.plDocumentoValido Then
                    goServicios.mLog("*******************")
                    goServicios.mLog("Documento descartado")
                    goServicios.mLog("*******************")
                    goServicios.mLog("El archivo " & lcArchivo & " no tiene estructura válida. ")

                    laArchivosYaImpresos.Add(lcArchivo)
                    laArchivosNoImpresos.Add(lcArchivo)
                    Continue For
                End If

                goServicios.mLog("Tipo de archivo:*" & loDocumento.loDocumentoInterno.pcTipo.ToUpper & "* (" & lcArchivo.Split("\").Last & ")")

                Dim lcMensaje As String = ""

                ' Dispatch is by document type in upper case. The three fiscal types call the
                ' driver, while NOTAENTREGA and TEXTOPLANO are rendered by the functions of this
                ' class.
                Select Case loDocumento.loDocumentoInterno.pcTipo.ToUpper()
                    Case "FACTURA"
                        ' The driver returns True when the invoice printed. lcMensaje is passed
                        ' ByRef for any message it sets.
                        llRta = loImpresora.mImprimirFacturaFiscal(loDocumento, lcMensaje)
                        If goConfiguracion.plCerrarPuertoAuto Then
                            loContexto.loImpresora.mDesconectarImpresora()
                        End If

                        If llRta Then
                            ' The document's XML is written back over the input file before the
                            ' move, without appending. The file kept in history therefore holds
                            ' the XML as the document object has it after printing.
                            My.Computer.FileSystem.WriteAllText(lcArchivo, loDocumento.loDocumentoInterno.loDocumentoXml.OuterXml, False)

                            '- Nuevo proceso de carga de datos a la WEB
                            Try
                                ' paParametros("pcdatosdeorigen") is the encrypted block later
                                ' decrypted by mEnviarDatosFiscales. A missing key or fiscal field
                                ' throws inside this Try and produces the warning balloon, while
                                ' the invoice still counts as printed.
                                Dim lcSeguridad As String = loDocumento.loDocumentoInterno.paParametros("pcdatosdeorigen")

                                ' Invoices are queued with type "FACT" and their own number
                                ' repeated as the additional document.
                                mEncolarDatosFiscales(lcSeguridad, "FACTURA", "FACT", loDocumento.loDocumentoInterno.pcDocumento, loDocumento.loDocumentoInterno.pcDocumento, loDocumento.loDocumentoInterno.paDatos("fiscal1_impresora"), loDocumento.loDocumentoInterno.paDatos("fiscal2_numero"), loDocumento.loDocumentoInterno.paDatos("fiscal3_cierrez"), loDocumento.loDocumentoInterno.paDatos("fiscal4_fecha"))

                                loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Factura de Venta " & loDocumento.loDocumentoInterno.pcDocumento & ". ", ToolTipIcon.Info)
                            Catch loExR As Exception
                                loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Factura de Venta " & loDocumento.loDocumentoInterno.pcDocumento & "; pero no fue posible enviar la información fiscal al servidor. Información Adicional: " & vbCrLf & loExR.ToString(), ToolTipIcon.Warning)
                            End Try

                            laArchivosImpresosYMovidos.Add(lcArchivo)
                        Else
                            ' The driver's last error text is shown in the balloon and written to
                            ' the log.
                            Dim lcError As String = loImpresora.mObtenerMensajeError()
                            loTray.ShowBalloonTip(5000, "Documento No Impreso", "No fue posible imprimir la Factura de Venta " & loDocumento.loDocumentoInterno.pcDocumento & ". Intente imprimirla manualmente. Detalles: " & vbCrLf & lcError, ToolTipIcon.Warning)

                            laArchivosNoImpresos.Add(lcArchivo)

                            goServicios.mLog("*******************")
                            goServicios.mLog("Documento no impreso")
                            goServicios.mLog("*******************")
                            goServicios.mLog("No fue posible imprimir la Factura de Venta " & loDocumento.loDocumentoInterno.pcDocumento & ". Detalles: " & vbCrLf & lcError)

                        End If

                    Case "DEVOLUCION"
                        llRta = loImpresora.mImprimirDevolucionFiscal(loDocumento, lcMensaje)
                        If goConfiguracion.plCerrarPuertoAuto Then
                            loContexto.loImpresora.mDesconectarImpresora()
                        End If

                        If llRta Then
                            My.Computer.FileSystem.WriteAllText(lcArchivo, loDocumento.loDocumentoInterno.loDocumentoXml.OuterXml, False)

                            '- Nuevo proceso de carga de datos a la WEB
                            Try
                            ' For returns, documento_generado is optional. When absent it stays
                            ' empty, and the fiscal-data file name then has no "(…)" part.
                            Dim lcSeguridad As String = loDocumento.loDocumentoInterno.paParametros("pcdatosdeorigen")
                            Dim lcDocumentoGenerado As String = String.Empty
                            If loDocumento.loDocumentoInterno.paDatos.ContainsKey("documento_generado") Then
                                lcDocumentoGenerado = loDocumento.loDocumentoInterno.paDatos("documento_generado")
                            End If

                            ' Returns are queued with type "N/CR". The slash is stripped from the
                            ' file name by mEncolarDatosFiscales.
                            mEncolarDatosFiscales(lcSeguridad, "DEVOLUCION", "N/CR", loDocumento.loDocumentoInterno.pcDocumento, lcDocumentoGenerado, loDocumento.loDocumentoInterno.paDatos("fiscal1_impresora"), loDocumento.loDocumentoInterno.paDatos("fiscal2_numero"), loDocumento.loDocumentoInterno.paDatos("fiscal3_cierrez"), loDocumento.loDocumentoInterno.paDatos("fiscal4_fecha"))

                            loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Devolución de Venta " & loDocumento.loDocumentoInterno.pcDocumento & ". ", ToolTipIcon.Info)
                            Catch loExR As Exception
                                loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Devolución de Venta " & loDocumento.loDocumentoInterno.pcDocumento & "; pero no fue posible enviar la información fiscal al servidor. Información Adicional: " & vbCrLf & loExR.ToString(), ToolTipIcon.Warning)
                            End Try

                            laArchivosImpresosYMovidos.Add(lcArchivo)
                        Else
                            Dim lcError As String = loImpresora.mObtenerMensajeError()
                            loTray.ShowBalloonTip(5000, "Documento No Impreso", "No fue posible imprimir la Devolución de Venta " & loDocumento.loDocumentoInterno.pcDocumento & ". Intente imprimirla manualmente. Detalles:  " & vbCrLf & lcError, ToolTipIcon.Warning)

                            laArchivosNoImpresos.Add(lcArchivo)

                            goServicios.mLog("*******************")
                            goServicios.mLog("Documento no impreso")
                            goServicios.mLog("*******************")
                            goServicios.mLog("No fue posible imprimir la Devolución de Venta " & loDocumento.loDocumentoInterno.pcDocumento & ". Detalles: " & vbCrLf & lcError)
                        End If

                    Case "NOTADEBITO"
                        llRta = loImpresora.mImprimirNDBFiscal(loDocumento, lcMensaje)
                        If goConfiguracion.plCerrarPuertoAuto Then
                            loContexto.loImpresora.mDesconectarImpresora()
                        End If

                        If llRta Then
                            My.Computer.FileSystem.WriteAllText(lcArchivo, loDocumento.loDocumentoInterno.loDocumentoXml.OuterXml, False)

                            '- Nuevo proceso de carga de datos a la WEB
                            Try
                                Dim lcSeguridad As String = loDocumento.loDocumentoInterno.paParametros("pcdatosdeorigen")
                                ' Debit notes are queued with type "N/DB" and their own number as
                                ' the additional document.
                                mEncolarDatosFiscales(lcSeguridad, "NOTADEBITO", "N/DB", loDocumento.loDocumentoInterno.pcDocumento, loDocumento.loDocumentoInterno.pcDocumento, loDocumento.loDocumentoInterno.paDatos("fiscal1_impresora"), loDocumento.loDocumentoInterno.paDatos("fiscal2_numero"), loDocumento.loDocumentoInterno.paDatos("fiscal3_cierrez"), loDocumento.loDocumentoInterno.paDatos("fiscal4_fecha"))
                                loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Nota de Débito " & loDocumento.loDocumentoInterno.pcDocumento & ". ", ToolTipIcon.Info)
                            Catch loExR As Exception
                                loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Nota de Débito " & loDocumento.loDocumentoInterno.pcDocumento & "; pero no fue posible enviar la información fiscal al servidor. Información Adicional: " & vbCrLf & loExR.ToString(), ToolTipIcon.Warning)
                            End Try

                            laArchivosImpresosYMovidos.Add(lcArchivo)
                        Else
                            Dim lcError As String = loImpresora.mObtenerMensajeError()
                            ' Only this branch adds the lcMensaje returned by the print call to
                            ' the driver's error text.
                            If Not String.IsNullOrEmpty(lcMensaje) Then
                                lcError &= lcMensaje
                            End If
                            loTray.ShowBalloonTip(5000, "Documento No Impreso", "No fue posible imprimir la Nota de Débito " & loDocumento.loDocumentoInterno.pcDocumento & ". Intente imprimirla manualmente. Detalles:  " & vbCrLf & lcError, ToolTipIcon.Warning)

                            laArchivosNoImpresos.Add(lcArchivo)

                            goServicios.mLog("*******************")
                            goServicios.mLog("Documento no impreso")
                            goServicios.mLog("*******************")
                            goServicios.mLog("No fue posible imprimir la Nota de Débito " & loDocumento.loDocumentoInterno.pcDocumento & ". Detalles: " & vbCrLf & lcError)
                        End If

                    Case "NOTAENTREGA"
                        ' Delivery notes are laid out by mImprimirEntregaNoFiscal and printed as
                        ' non-fiscal text. No fiscal data is queued for them.
                        llRta = mImprimirEntregaNoFiscal(loImpresora, loDocumento, lcMensaje)
                        If goConfiguracion.plCerrarPuertoAuto Then
                            loContexto.loImpresora.mDesconectarImpresora()
                        End If

                        If llRta Then
                            My.Computer.FileSystem.WriteAllText(lcArchivo, loDocumento.loDocumentoInterno.loDocumentoXml.OuterXml, False)
                            loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió la Nota de Entrega " & loDocumento.loDocumentoInterno.pcDocumento & ". ", ToolTipIcon.Info)
                            laArchivosImpresosYMovidos.Add(lcArchivo)
                        Else
                            loTray.ShowBalloonTip(5000, "Documento No Impreso", "No fue posible imprimir la Nota de Entrega " & loDocumento.loDocumentoInterno.pcDocumento & ". Intente imprimirla manualmente.", ToolTipIcon.Warning)
                            laArchivosNoImpresos.Add(lcArchivo)
                        End If

                    Case "TEXTOPLANO"
                        ' Plain-text documents print their paTextos lines as they come, through
                        ' mImprimirGenericoNoFiscal.
                        llRta = mImprimirGenericoNoFiscal(loImpresora, loDocumento, lcMensaje)
                        If goConfiguracion.plCerrarPuertoAuto Then
                            loContexto.loImpresora.mDesconectarImpresora()
                        End If

                        If llRta Then
                            My.Computer.FileSystem.WriteAllText(lcArchivo, loDocumento.loDocumentoInterno.loDocumentoXml.OuterXml, False)
                            loTray.ShowBalloonTip(5000, "Documento Impreso", "Se imprimió el documento """ & loDocumento.loDocumentoInterno.pcDocumento & """ (" & loDocumento.loDocumentoInterno.pcTipoDocumento & "). ", ToolTipIcon.Info)
                            laArchivosImpresosYMovidos.Add(lcArchivo)
                        Else
                            loTray.ShowBalloonTip(5000, "Documento No Impreso", "No fue posible imprimir el documento """ & loDocumento.loDocumentoInterno.pcDocumento & """ (" & loDocumento.loDocumentoInterno.pcTipoDocumento & "). Intente imprimirla manualmente.", ToolTipIcon.Warning)
                            laArchivosNoImpresos.Add(lcArchivo)
                        End If


                    Case Else
                        ' An unrecognised type is treated as rejected and moved to the rejected
                        ' folder.
                        laArchivosNoImpresos.Add(lcArchivo)

                End Select

            Catch loEx As Exception
                ' Ya impreso: se mueve como los demás impresos, para no imprimirlo otra vez.
                If llRta Then
                    ' Without this the file would stay in the input folder, be queued again by the
                    ' poll, and be printed twice. When llRta is False nothing is added, so the
                    ' file stays queued and printing is tried again on the next tick.
                    laArchivosImpresosYMovidos.Add(lcArchivo)
                    loTray.ShowBalloonTip(5000, "Documento Impreso", "El documento """ & IO.Path.GetFileName(lcArchivo) & """ fue impreso, pero no fue posible guardar sus datos fiscales. Información Adicional: " & vbCrLf & loEx.Message, ToolTipIcon.Warning)
                End If
            End Try
            ' Cuando termina de imprimir los documentos, debe mover los archivos impresos
        Next

        ' Printed files are moved to the history folder with overwrite on, so an older file of the
        ' same name there is replaced.
        For Each lcArchivo As String In laArchivosImpresosYMovidos
            Dim lcNombre As String = System.IO.Path.GetFileName(lcArchivo)

            Try
                My.Computer.FileSystem.MoveFile(lcArchivo, goConfiguracion.pcDirectorioHistorico & "\" & lcNombre, True)
            Catch loEx As Exception
                loTray.ShowBalloonTip(5000, "Archivo ocupado", "El documento """ & lcNombre & """ fue impreso, pero no pudo ser movido a la carpeta de histórico. ", ToolTipIcon.Warning)
            End Try

            ' The path is removed from the queue even when the move failed.
            laArchivosYaImpresos.Add(lcArchivo)

        Next

        ' Rejected files go to the rejected folder and are then removed from the queue.
        For Each lcArchivo As String In laArchivosNoImpresos
            Dim lcNombre As String = System.IO.Path.GetFileName(lcArchivo)

            Try
                ' If a same-named file is already in the rejected folder and the source is gone
                ' from the input folder, the path is only removed from the queue. If the source is
                ' still there, the old rejected copy is deleted before the move. Errors in this
                ' check are ignored and the move is attempted anyway.
                If My.Computer.FileSystem.FileExists(goConfiguracion.pcDirectorioHistoricoRechazado & "\" & lcNombre) Then
                    If Not My.Computer.FileSystem.FileExists(goConfiguracion.pcDirectorioEntrada & "\" & lcNombre) Then
                        laArchivosYaImpresos.Add(lcArchivo)
                        Continue For
                    Else
                        My.Computer.FileSystem.DeleteFile(goConfiguracion.pcDirectorioHistoricoRechazado & "\" & lcNombre)
                    End If
                End If
            Catch loEx As Exception
            End Try

            Try
                My.Computer.FileSystem.MoveFile(lcArchivo, goConfiguracion.pcDirectorioHistoricoRechazado & "\" & lcNombre, True)
            Catch loEx As Exception
                loTray.ShowBalloonTip(5000, "Archivo ocupado", "El documento """ & lcNombre & """ fue rechazado, pero no pudo ser movido a la carpeta de histórico rechazado. ", ToolTipIcon.Warning)
            End Try
            laArchivosYaImpresos.Add(lcArchivo)

        Next

        ' Only the paths listed as handled are removed. Remove matches exact strings, so
        ' unreadable files and files whose print failed before succeeding stay queued for the next
        ' pass.
        SyncLock laArchivosEnCola.SyncRoot
            For Each lcArchivo As String In laArchivosYaImpresos
                laArchivosEnCola.Remove(lcArchivo)
            Next
        End SyncLock

        loRelojImprimirAuto.Start()

    End Sub


    ''' <summary>
    ''' Poll of the input folder. It covers files that already existed when watching began and
    ''' events the watcher did not deliver. Like the print pass, it stops its timer while running.
    ''' </summary>
    Private Sub mAgregarArchivos(sender As Object, e As Timers.ElapsedEventArgs)
        loRelojRevisar.Stop()

        ' OJO con este cambio de Cultura...
        If Not Threading.Thread.CurrentThread.CurrentCulture.Name = "en-US" Then
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        End If

        Dim laArchivos() As String = {}
        Dim lcDirectorioEntrada As String = goConfiguracion.pcDirectorioEntrada

        Try
            If Not String.IsNullOrWhiteSpace(lcDirectorioEntrada) Then
                ' The call searches with empty text, top level only, for the ipos_*.xml pattern.
                ' Any exception, such as a missing folder or denied access, leaves the list empty
                ' for this tick.
                laArchivos = FileIO.FileSystem.FindInFiles(lcDirectorioEntrada, "",
                                                           True, FileIO.SearchOption.SearchTopLevelOnly,
                                                           "ipos_*.xml").ToArray()
            End If
        Catch loEx As Exception
        End Try

        SyncLock laArchivosEnCola.SyncRoot
            For Each lcArchivo As String In laArchivos
                ' Contains compares exact strings, so a path the watcher already queued in the
                ' same spelling is not added a second time.
                If Not laArchivosEnCola.Contains(lcArchivo) Then
                    laArchivosEnCola.Add(lcArchivo)
                End If
            Next
        End SyncLock

        loRelojRevisar.Start()


    End Sub



#Region "Enviar datos de Documentos Fiscales APIs galneLin"

    ''' <summary>
    ''' Stores the fiscal data of a printed document as a JSON file in the pending folder, for the
    ''' 5-second timer to send later. The network call is thereby kept out of the print pass.
    ''' Exceptions, such as from a short date, reach the caller.
    ''' </summary>
    Public Sub mEncolarDatosFiscales(lcSeguridad As String, lcTipoActualizacion As String, lcTipoDocumento As String,
                                     lcDocumento As String, lcDocumentoAdicional As String, lcImpresoraFiscal As String,
                                     lcNumeroFiscal As String, lcCierreZFiscal As String, lcFechaFiscal As String)

        Dim lodatosFiscales As New goDatosFiscales
        lodatosFiscales.pcSeguridad = lcSeguridad
        lodatosFiscales.pcTipoActualizacion = lcTipoActualizacion
        lodatosFiscales.pcTipoDocumento = lcTipoDocumento
        lodatosFiscales.pcDocumento = lcDocumento
        lodatosFiscales.pcDocumentoAdicional = lcDocumentoAdicional
        lodatosFiscales.pcImpresoraFiscal = lcImpresoraFiscal
        lodatosFiscales.pcNumeroFiscal = lcNumeroFiscal
        lodatosFiscales.pcCierreZFiscal = lcCierreZFiscal
        lodatosFiscales.pcFechaFiscal = lcFechaFiscal
        Dim lodatosFiscalesSerializado As String

        Dim loSerializador As New Web.Script.Serialization.JavaScriptSerializer
        ' JavaScriptSerializer writes the public fields of goDatosFiscales by name. Those names
        ' are the keys that mEnviarDatosFiscales reads back.
        lodatosFiscalesSerializado = loSerializador.Serialize(lodatosFiscales)

        ' The name is the fixed prefix, the type without "/", "_(additional)" when present, then
        ' "_number_", eight date characters, "_", three hex digits and ".json". Example: type
        ' "N/CR", number "A12", additional "B7" gives prefix + "_NCR_(B7)_A12_" + eight date
        ' characters + "_" + three hex digits + ".json".
        Dim lcArchivoDatosFiscales As New Text.StringBuilder
        lcArchivoDatosFiscales.Append("TORNENIA_")
        lcArchivoDatosFiscales.Append(lcTipoDocumento.Replace("/", ""))
        If Not String.IsNullOrWhiteSpace(lcDocumentoAdicional) Then
            lcArchivoDatosFiscales.Append("_(")
            lcArchivoDatosFiscales.Append(lcDocumentoAdicional)
            lcArchivoDatosFiscales.Append(")")
        End If
        lcArchivoDatosFiscales.Append("_")
        lcArchivoDatosFiscales.Append(lcDocumento)
        lcArchivoDatosFiscales.Append("_")
        ' lcFechaFiscal must have at least 8 characters, or Substring throws. With the "yyyyMMdd
        ' HH:mm:ss.000" format used in this file, these are the yyyyMMdd part.
        lcArchivoDatosFiscales.Append(lcFechaFiscal.Substring(0, 8))
        lcArchivoDatosFiscales.Append("_")
        ' Three hex digits of a new Guid make it unlikely that two records for the same document
        ' and day get the same name.
        lcArchivoDatosFiscales.Append(Guid.NewGuid().ToString("N").Substring(0, 3))
        lcArchivoDatosFiscales.Append(".json")

        ' The pieces come from document data, so characters not allowed in file names are replaced
        ' before the path is built.
        Dim lcArchivoDatos As String = goConfiguracion.mObtenerCarpetaPendientesActualizar() & "\" & mNombreArchivoValido(lcArchivoDatosFiscales.ToString())

        ' Append is False, so a file of the same name is overwritten rather than extended.
        My.Computer.FileSystem.WriteAllText(lcArchivoDatos, lodatosFiscalesSerializado, False)

    End Sub

    ''' <summary>
    ''' Each character listed by GetInvalidFileNameChars is replaced by "_" and all others are kept.
    ''' Example: "12/3" becomes "12_3".
    ''' </summary>
    Private Shared Function mNombreArchivoValido(lcNombre As String) As String
        Dim laInvalidos() As Char = IO.Path.GetInvalidFileNameChars()
        Dim lcResultado As New Text.StringBuilder(lcNombre.Length)
        For Each lcCaracter As Char In lcNombre
            If Array.IndexOf(laInvalidos, lcCaracter) >= 0 Then
                lcResultado.Append("_"c)
            Else
                lcResultado.Append(lcCaracter)
            End If
        Next
        Return lcResultado.ToString()
    End Function

    ''' <summary>
    ''' Sends one record straight to the remote service, with the same decryption, address lookup
    ''' and logging as the timer handler. No file is written or moved, and exceptions go to the
    ''' caller.
    ''' </summary>
    Private Sub mEnviarDatosFiscales(lcSeguridad As String, lcTipoActualizacion As String, lcTipoDocumento As String,
                                     lcDocumento As String, lcDocumentoAdicional As String, lcImpresoraFiscal As String,
                                     lcNumeroFiscal As String, lcCierreZFiscal As String, lcFechaFiscal As String)

        Dim loSerializador As New Web.Script.Serialization.JavaScriptSerializer
        Dim lcSeguridadDesencriptada As String = mDesencriptarValor("CLAVE_PLACEHOLDER", lcSeguridad)
        Dim laParametros As Dictionary(Of String, Object) = loSerializador.Deserialize(Of Dictionary(Of String, Object))(lcSeguridadDesencriptada)
        If laParametros Is Nothing OrElse Not laParametros.ContainsKey("lcDireccion") Then
            Exit Sub
        End If

        Dim lcDireccion As String = laParametros("lcDireccion")
        Dim loServicio As New goServiciosIposRemoto(lcDireccion)
        Dim lcResultado As String = loServicio.mActualizarDatosFiscalesRemotosTORNENIA(lcSeguridad, lcTipoActualizacion, lcTipoDocumento, lcDocumento, lcDocumentoAdicional, lcImpresoraFiscal, lcNumeroFiscal, lcCierreZFiscal, lcFechaFiscal)

        If lcResultado.ToUpper <> "OK" Then
            '- Generar archivo de TXT con los datos fiscales enviados para tomar acción en caso de ser necesario
            Dim lcMensaje As New Text.StringBuilder()
            lcMensaje.Append("PENDIENTE:")
            lcMensaje.Append(lcTipoActualizacion)
            lcMensaje.Append("|")
            lcMensaje.Append(lcTipoDocumento)
            lcMensaje.Append("|")
            lcMensaje.Append(lcDocumento)
            lcMensaje.Append("|")
            lcMensaje.Append(lcDocumentoAdicional)
            lcMensaje.Append("|")
            lcMensaje.Append(lcImpresoraFiscal)
            lcMensaje.Append("|")
            lcMensaje.Append(lcNumeroFiscal)
            lcMensaje.Append("|")
            lcMensaje.Append(lcCierreZFiscal)
            lcMensaje.Append("|")
            lcMensaje.Append(lcFechaFiscal)
            lcMensaje.Append("|")
            lcMensaje.AppendLine(lcSeguridad)
            lcMensaje.Append("|")
            lcMensaje.AppendLine(lcResultado)

            goServicios.mLog("*******************")
            goServicios.mLog("Web service de datos fiscales no disponible")
            goServicios.mLog("*******************")
            goServicios.mLog(lcMensaje.ToString())
            goServicios.mLog("*******************")

        End If

    End Sub


    ''' <summary>
    ''' Decrypts a base64 value with Rijndael. The key and IV are both derived from lcClave. The
    ''' result is the text up to the first control character.
    ''' </summary>
    Private Shared Function mDesencriptarValor(lcClave As String, lcValor As String) As String
        '- Crear la clase proveedor de cifrado
        Dim loCifrador As New System.Security.Cryptography.RijndaelManaged
        '- Convertir la cadena a bytes
        Dim loCodificador As New System.Text.UTF8Encoding
        ' The key is lcClave padded or cut to 32 characters, which gives 32 bytes when the
        ' characters are ASCII. The IV uses lcClave from its fourth character on, adjusted to 16.
        ' lcClave needs at least 3 characters for Substring(3). Non-ASCII characters encode to
        ' more than one byte each, which yields a key or IV length Rijndael rejects.
        loCifrador.Key = loCodificador.GetBytes(mAjustarLongitudCadena(lcClave, 32))
        loCifrador.IV = loCodificador.GetBytes(mAjustarLongitudCadena(lcClave.Substring(3), 16))

        ' RijndaelManaged keeps its defaults here: a 128-bit block, CBC mode and PKCS7 padding.
        Dim myDecryptor As System.Security.Cryptography.ICryptoTransform = loCifrador.CreateDecryptor(loCifrador.Key, loCifrador.IV)

        ' lcValor must be valid base64, or FromBase64String throws a FormatException.
        Dim bytesCrudos() As Byte = Convert.FromBase64String(lcValor)
        'creating the memory stream with the encrypted bytes
        Dim msPasswordDecrypted As IO.MemoryStream = New IO.MemoryStream(bytesCrudos)
        Dim csPasswordDecryptor As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(msPasswordDecrypted, myDecryptor, System.Security.Cryptography.CryptoStreamMode.Read)
        ' The buffer is as long as the ciphertext, which is never shorter than the unpadded
        ' plaintext. Bytes the Read does not fill stay zero.
        Dim decryptedBytes(bytesCrudos.Length - 1) As Byte
        'the third step is the decryption of the password.
        csPasswordDecryptor.Read(decryptedBytes, 0, decryptedBytes.Length)
        Dim decryptedPassword As String = loCodificador.GetString(decryptedBytes)


        '- Convertir en el string final
        Dim lcResultado As New Text.StringBuilder
        ' The loop stops at the first control character, and the zero bytes at the tail count as
        ' one. Example: a 40-byte plaintext in a 48-byte buffer stops at position 40.
        For lnPos As Integer = 0 To decryptedPassword.Length - 1
            Dim lcCaracter As String = decryptedPassword.Substring(lnPos, 1)
            If Char.IsControl(lcCaracter) Then
                Exit For
            End If
            lcResultado.Append(lcCaracter)
        Next

        Return lcResultado.ToString().Replace(Chr(0), "")

    End Function

    ''' <summary>
    ''' Pads with spaces or cuts to exactly lnLongitud characters. Example: "abc" with 5 gives "abc
    ''' ", and "abcdefg" with 5 gives "abcde".
    ''' </summary>
    Private Shared Function mAjustarLongitudCadena(lcCadena As String, lnLongitud As Integer) As String
        Dim lcResultado As String

        If lcCadena.Length < lnLongitud Then
            lcResultado = lcCadena & Space(lnLongitud - lcCadena.Length)
        ElseIf lcCadena.Length = lnLongitud Then
            lcResultado = lcCadena
        Else
            lcResultado = lcCadena.Substring(0, lnLongitud)
        End If

        Return lcResultado
    End Function

#End Region

#Region "Imprimir Documentos No Fiscales"

    ''' <summary>
    ''' Prints paTextos as a non-fiscal document, then stores the printer serial, the last
    ''' non-fiscal number, the next day-closure number and the printer date in the document data.
    ''' That data is what mImprimirCola writes back to the file.
    ''' </summary>
    Private Shared Function mImprimirGenericoNoFiscal(ByVal loImpresora As giFiscalGenerica, ByRef loDocumento As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean

        Dim laDatos As goDocumentoFiscal.strDocumento = loDocumento.loDocumentoInterno
        Dim laParametros As New Dictionary(Of String, Object)
        Dim laLineas As List(Of String) = loDocumento.loDocumentoInterno.paTextos
        Dim lcDirectorioSalida As String

        laParametros.Clear()
        ' The first line opens the document, the middle lines are printed and the last line closes
        ' it. With a single line, that line is used to both open and close. An empty list makes
        ' laLineas(0) throw into the caller's Catch.
        loImpresora.mAbrirDocumentoNoFiscal(laLineas(0), laParametros)

        ' Exit Function leaves the Boolean result at its default, False, which mImprimirCola
        ' treats as not printed.
        If Not loImpresora.plComandoValido Then
            Exit Function
        End If

        For i As Integer = 1 To laLineas.Count - 2
            loImpresora.mImprimirTextoNoFiscal(laLineas(i), laParametros)
        Next
        loImpresora.mCerrarDocumentoNoFiscal(laLineas(laLineas.Count - 1), laParametros)

        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") & ".txt"
        lcDirectorioSalida = goConfiguracion.mObtenerCarpetaTemporal()

        laParametros.Clear()
        laParametros.Add("lcDirectorioTemporal", lcDirectorioSalida)
        laParametros.Add("lcArchivoTemporal", lcArchivoTemporal)


        '* Estos parámetros de entrada no se usan en todas las impresoras, por ahora, hacen referencia al último comprobante impreso.
        laDatos.mGuardarImpresoraFiscal(loImpresora.mObtenerSerialImpresora(laParametros))
        laDatos.mGuardarNumeroFiscal(loImpresora.mObtenerUltimoDocumentoNoFiscal(laParametros))
        ' The stored closure number is the last closed day plus one, padded to four digits.
        ' Example: "0041" gives 41 + 1 = 42 and then "0042".
        laDatos.mGuardarCierreZFiscal((CInt(loImpresora.mObtenerUltimoCierreDia(laParametros)) + 1).ToString("0000"))
        ' The printer's clock supplies the date, formatted as "yyyyMMdd HH:mm:ss.000".
        ' mEncolarDatosFiscales later takes its first eight characters.
        laDatos.mGuardarFechaFiscal(loImpresora.mObtenerFechaImpresora(laParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True


    End Function

    ''' <summary>
    ''' Lays out a delivery note as 56-column text lines and prints it as a non-fiscal document. The
    ''' layout is header, customer data, comments, item lines, discount and surcharge, destination
    ''' line, tax bases and taxes, then total. It then stores the same printer data as
    ''' mImprimirGenericoNoFiscal.
    ''' </summary>
    Private Shared Function mImprimirEntregaNoFiscal(ByVal loImpresora As giFiscalGenerica, ByRef loEntrega As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean

        Dim laDatos As goDocumentoFiscal.strDocumento = loEntrega.loDocumentoInterno
        Dim laParametros As New Dictionary(Of String, Object)
        ' 56 dashes match the width of the amount lines: a 40-column text part plus a 16-column
        ' amount.
        Dim lcLinea As String = StrDup(56, "-")
        Dim lcComentario As String = ""
        Dim lcDirectorioSalida As String

        ' mParametro reads a document parameter as the named type. The vendor and cashier lines
        ' are added only when their flags are set.
        If laDatos.mParametro("plIncluirVendedorAlImprimir", "Boolean") Then
            lcComentario = "VENDEDOR :" & laDatos.pcCodigoVendedor & "(" & laDatos.pcNombreVendedor & ")" & vbCrLf
        End If

        If laDatos.mParametro("plIncluirCajeroAlImprimir", "Boolean") Then
            lcComentario &= "CAJERO   :" & laDatos.pcCodigoCajero & "(" & laDatos.pcNombreCajero & ")" & vbCrLf
        End If

        If Not String.IsNullOrEmpty(laDatos.mParametro("pcComentarioInicioFacturaFiscal", "String")) Then
            lcComentario = lcComentario & laDatos.mParametro("pcComentarioInicioFacturaFiscal", "String") & vbCrLf
        End If

        If Not String.IsNullOrEmpty(laDatos.pcComentario) Then
            lcComentario &= laDatos.pcComentario
        End If


        laParametros.Clear()

        Dim laRenglones As New List(Of String)
        ' Comment text wraps at 55 characters. Customer fields get 45 (55 − 10) characters after
        ' their 10-character labels.
        Dim lnAnchoLinea As Integer = 55

        ' This first line is what mAbrirDocumentoNoFiscal receives when printing starts.
        laRenglones.Add(Space(20) & "NOTA DE ENTREGA")
        laRenglones.Add(lcLinea)
        If Not String.IsNullOrEmpty(laDatos.pcRifCliente) Then
            Dim lcTexto As String = "CI\RIF   :" & Left(laDatos.pcRifCliente, lnAnchoLinea - 10)
            laRenglones.Add(lcTexto)
        End If
        If Not String.IsNullOrEmpty(laDatos.pcNombreCliente) Then
            ' Names and addresses may use a second, indented line for characters 46 to 90, and
            ' anything longer is dropped. Example: a 60-character name prints 45 characters and
            ' then 15 on the continuation line.
            Dim lcTexto As String = "NOMBRE   :" & Left(laDatos.pcNombreCliente, lnAnchoLinea - 10)
            Dim lcContinuacion As String = Mid(laDatos.pcNombreCliente, lnAnchoLinea - 10 + 1, lnAnchoLinea - 10)
            laRenglones.Add(lcTexto)
            If lcContinuacion.Length > 0 Then
                laRenglones.Add("          " & lcContinuacion)
            End If
        End If
        If Not String.IsNullOrEmpty(laDatos.pcDireccionCliente) Then
            Dim lcTexto As String = "DIRECCIÓN:" & Left(laDatos.pcDireccionCliente, lnAnchoLinea - 10)
            Dim lcContinuacion As String = Mid(laDatos.pcDireccionCliente, lnAnchoLinea - 10 + 1, lnAnchoLinea - 10)
            laRenglones.Add(lcTexto)
            If lcContinuacion.Length > 0 Then
                laRenglones.Add("          " & lcContinuacion)
            End If
        End If
        If Not String.IsNullOrEmpty(laDatos.pcTelefonoCliente) Then
            Dim lcTexto As String = "TELÉFONO :" & Left(laDatos.pcTelefonoCliente, lnAnchoLinea - 10)
            laRenglones.Add(lcTexto)
        End If

        ' Splitting on both CR and LF with empty entries removed keeps CRLF pairs from producing
        ' blank lines.
        Dim laLineasComentrario As String() = lcComentario.Split(New Char() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        For Each lcLinea1 As String In laLineasComentrario
            Dim lnLong1 As Integer = lcLinea1.Length
            Dim lcComentario2 As String
            ' Each comment line is cut into 55-character pieces. Once the note has more than 12
            ' lines, counting header and customer lines, further comment text is dropped. Example:
            ' a 120-character line with room gives pieces of 55, 55 and 10.
            Do While lnLong1 > 0
                If laRenglones.Count > 12 Then Exit Do
                lcComentario2 = Mid(lcLinea1, 1, lnAnchoLinea)
                lcLinea1 = Mid(lcLinea1, lnAnchoLinea + 1)
                laRenglones.Add(lcComentario2)
                lnLong1 = lcLinea1.Length
            Loop
        Next

        laRenglones.Add(lcLinea)

        '* Para formar e imprimir los renglones
        Dim lnSubTotal As Decimal = 0.0
        Dim laImpuestos As New SortedDictionary(Of Decimal, Decimal)
        For lnDocRenglon As Integer = 0 To laDatos.paRenglones.Count - 1
            Dim laRenglon As goDocumentoFiscal.strRenglonesDocumento = laDatos.paRenglones(lnDocRenglon)
            ' Math.Round uses banker's rounding by default. Example: 2 × 1.1125 = 2.225 rounds to
            ' 2.22, not 2.23.
            Dim lnTotalRenglon As Decimal = Math.Round(laRenglon.pnCantidad * laRenglon.pnPrecio, 2)
            If laRenglon.pnCantidad <> 1 Then
                ' A quantity line appears only when the quantity is not 1. Example: 2 and 12.5
                ' give "2,000 x Bs 12,50". The comma comes from replacing the en-US period that
                ' mImprimirCola's culture produces.
                laRenglones.Add(laRenglon.pnCantidad.ToString("0.000").Replace(".", ",") & " x Bs " & Format(laRenglon.pnPrecio, "0.00").Replace(".", ","))
            End If
            If Not String.IsNullOrEmpty(laRenglon.poComentario.pcContenido) Then
                laRenglones.Add(Left(laRenglon.poComentario.pcContenido & Space(40), 40))
            End If
            ' The short name is cut to 31 characters and followed by the rate. Exempt items also
            ' get "(E)". The whole line is then padded or cut to 40 columns.
            Dim lcLineaRenglon As String = Left(laRenglon.pcNombreCorto, 31) & " (" & laRenglon.pnPorImpuesto.ToString("0.00").Replace(".", ",") & "%)"
            If laRenglon.pnPorImpuesto = 0 Then
                lcLineaRenglon &= "(E)"
            End If
            lcLineaRenglon = Left(lcLineaRenglon & Space(40), 40)
            ' The amount is right-aligned in the last 16 columns. Together with the 40-column text
            ' this fills the 56-column width.
            Dim lcTotalRenglon As String = Right(Space(18) & "Bs " & Format(lnTotalRenglon, "0.00").Replace(".", ","), 16)
            laRenglones.Add(lcLineaRenglon & lcTotalRenglon)
            lnSubTotal += lnTotalRenglon

            ' Amounts are summed per tax rate. SortedDictionary keeps the rates in ascending order
            ' for the tax section.
            If laImpuestos.ContainsKey(laRenglon.pnPorImpuesto) Then
                laImpuestos(laRenglon.pnPorImpuesto) += lnTotalRenglon
            Else
                laImpuestos.Add(laRenglon.pnPorImpuesto, lnTotalRenglon)
            End If
        Next

        ' Discount and surcharge are spread over the tax bases in proportion. Example: subtotal
        ' 100, surcharge 10, discount 20 gives a factor of 0.9, so a base of 100 becomes 90.00.
        Dim lnFactor As Decimal = (lnSubTotal + laDatos.poRecargo.pnMonto - laDatos.poDescuento.pnMonto) / lnSubTotal
        Dim lanKeys() As Decimal
        ' The keys are copied to an array first. Assigning values while enumerating Keys of a
        ' SortedDictionary would invalidate the enumerator and throw.
        ReDim lanKeys(laImpuestos.Keys.Count - 1)
        laImpuestos.Keys.CopyTo(lanKeys, 0)

        For Each lnKey As Decimal In lanKeys
            laImpuestos(lnKey) = Math.Round(laImpuestos(lnKey) * lnFactor, 2)
        Next

        laRenglones.Add(lcLinea)
        Dim lnTotal As Decimal = lnSubTotal
        Dim lcTituloSt As String = ""
        ' With a discount, the subtotal and discount lines show the discount percentage. A
        ' surcharge then follows with its own subtotal, without a percentage. With only a
        ' surcharge, the ElseIf branch shows its percentage.
        If laDatos.poDescuento.pnMonto > 0 Then
            lcTituloSt = Left("SUBTTL" & Space(40), 40)
            lcTituloSt &= Right(Space(16) & "Bs " & lnTotal.ToString("0.00").Replace(".", ","), 16)
            Dim lcDescuento As String = "DESC (" & (Format(laDatos.poDescuento.pnPorcentaje, "0.00").Replace(".", ",")) & "%)"
            lcDescuento = Left(lcDescuento & Space(40), 40)
            lcDescuento &= Right(Space(16) & "-Bs " & laDatos.poDescuento.pnMonto.ToString("0.00").Replace(".", ","), 16)

            laRenglones.Add(lcTituloSt)
            laRenglones.Add(lcDescuento)

            lnTotal = lnTotal - laDatos.poDescuento.pnMonto

            If laDatos.poRecargo.pnMonto > 0 Then
                laRenglones.Add(lcLinea)
                lcTituloSt = Left("SUBTTL" & Space(40), 40)
                lcTituloSt &= Right(Space(16) & "Bs " & lnTotal.ToString("0.00").Replace(".", ","), 16)
                Dim lcRecargo As String = Left("RECARGO" & Space(40), 40)
                lcRecargo &= Right(Space(16) & "Bs " & laDatos.poRecargo.pnMonto.ToString("0.00").Replace(".", ","), 16)

                laRenglones.Add(lcTituloSt)
                laRenglones.Add(lcRecargo)

                lnTotal = lnTotal + laDatos.poRecargo.pnMonto
            End If

        ElseIf laDatos.poRecargo.pnMonto > 0 Then
            lcTituloSt = Left("SUBTTL" & Space(40), 40)
            lcTituloSt &= Right(Space(16) & "Bs " & lnTotal.ToString("0.00").Replace(".", ","), 16)
            Dim lcRecargo As String = "RECARGO (" & (Format(laDatos.poRecargo.pnPorcentaje, "0.00").Replace(".", ",")) & "%)"
            lcRecargo = Left(lcRecargo & Space(40), 40)
            lcRecargo &= Right(Space(16) & "Bs " & laDatos.poRecargo.pnMonto.ToString("0.00").Replace(".", ","), 16)

            laRenglones.Add(lcTituloSt)
            laRenglones.Add(lcRecargo)

            lnTotal = lnTotal + laDatos.poRecargo.pnMonto

        End If


        ' Imprimir DESTINO: y manejar datos del documento original
        laRenglones.Add(lcLinea)
        ' This subtotal is the amount after discount and surcharge, before tax.
        lcTituloSt = Left("SUBTTL" & Space(40), 40)
        lcTituloSt &= Right(Space(16) & "Bs " & lnTotal.ToString("0.00").Replace(".", ","), 16)
        laRenglones.Add(lcTituloSt)

        ' The first eight digits of the document date are read as year, month and day and
        ' rewritten as "dd-MM-yyyy". Anything after them is ignored.
        Dim laPatron As New System.Text.RegularExpressions.Regex("^(\d{4})(\d{2})(\d{2})(.*)$")
        Dim lcFechaDoc As String = laPatron.Match(laDatos.mDato("pdfechadocumento", "String")).Result("$3-$2-$1")
        laRenglones.Add("|DESTINO: N.ENT-" & laDatos.pcDocumento & "/Fecha: " & lcFechaDoc & "|")

        laRenglones.Add(lcLinea)

        Dim lcLinea2 As String = ""
        ' Rate 0 holds the exempt base after the discount and surcharge factor was applied.
        If laImpuestos.ContainsKey(0) Then
            lcLinea2 = Left("EXENTO (E)" & Space(40), 40)
            lcLinea2 &= Right(Space(16) & "Bs " & laImpuestos(0).ToString("0.00").Replace(".", ","), 16)
            laRenglones.Add(lcLinea2)
        End If

        ' The driver's registered rates decide the letter of each rate by its position in the
        ' array.
        Dim laImpuestosRegistrados() As Decimal = loImpresora.mObtenerImpuestosRegistrados()
        Dim lnImpuestosHistorico As Decimal = 0
        For Each lnImpuesto As Decimal In laImpuestosRegistrados
            lnImpuestosHistorico = Math.Max(lnImpuestosHistorico, lnImpuesto)
        Next

        Dim lnTotalImpuestos As Decimal = 0.0
        For Each lnPorImpuesto As Decimal In laImpuestos.Keys
            If lnPorImpuesto = 0 Then
                Continue For
            End If

            ' The tax is rate × base / 100. Example: a base of 90.00 at 16 gives 14.40. The
            ' unrounded value goes into the running total, and the rounded value is printed.
            Dim lnMontoImpuesto As Decimal = (lnPorImpuesto * laImpuestos(lnPorImpuesto)) / 100
            lnTotalImpuestos += lnMontoImpuesto
            lnMontoImpuesto = Math.Round(lnMontoImpuesto, 2)

            Dim lcTasa As String

            ' IndexOf needs an exact decimal match. Position 1 gives "G", 2 gives "R" and 3 gives
            ' "L". Position 0 and a rate not found (−1) both give "O".
            Select Case Array.IndexOf(laImpuestosRegistrados, lnPorImpuesto)
                Case 1
                    lcTasa = "G"
                Case 2
                    lcTasa = "R"
                Case 3
                    lcTasa = "L"
                Case Else
                    lcTasa = "O"
            End Select

            lcLinea2 = Left("BI (" & lcTasa & ") (" & lnPorImpuesto.ToString("0.00").Replace(".", ",") & "%)" & Space(40), 40)
            lcLinea2 &= Right(Space(16) & "Bs " & laImpuestos(lnPorImpuesto).ToString("0.00").Replace(".", ","), 16)
            laRenglones.Add(lcLinea2)

            lcLinea2 = Left("IVA (" & lcTasa & ") (" & lnPorImpuesto.ToString("0.00").Replace(".", ",") & "%)" & Space(40), 40)
            lcLinea2 &= Right(Space(16) & "Bs " & lnMontoImpuesto.ToString("0.00").Replace(".", ","), 16)

            laRenglones.Add(lcLinea2)

        Next
        ' The total adds the rounded sum of the unrounded taxes, which can differ from the printed
        ' tax lines. Example: two taxes of 0.005 each print as 0.00 and 0.00, while the total
        ' gains 0.01.
        lnTotal += Math.Round(lnTotalImpuestos, 2)


        laRenglones.Add(lcLinea)
        lcTituloSt = Left("TOTAL" & Space(40), 40)
        lcTituloSt &= Right(Space(16) & "Bs " & lnTotal.ToString("0.00").Replace(".", ","), 16)
        laRenglones.Add(lcTituloSt)


        laParametros.Clear()
        ' The same open, middle lines, close scheme as mImprimirGenericoNoFiscal. The header line
        ' opens the document and the TOTAL line closes it.
        loImpresora.mAbrirDocumentoNoFiscal(laRenglones(0), laParametros)

        If Not loImpresora.plComandoValido Then
            Exit Function
        End If

        For i As Integer = 1 To laRenglones.Count - 2
            loImpresora.mImprimirTextoNoFiscal(laRenglones(i), laParametros)
        Next
        loImpresora.mCerrarDocumentoNoFiscal(laRenglones(laRenglones.Count - 1), laParametros)

        Dim lcArchivoTemporal As String = Guid.NewGuid().ToString("N") & ".txt"
        lcDirectorioSalida = goConfiguracion.mObtenerCarpetaTemporal()

        laParametros.Clear()
        laParametros.Add("lcDirectorioTemporal", lcDirectorioSalida)
        laParametros.Add("lcArchivoTemporal", lcArchivoTemporal)


        '* Estos parámetros de entrada no se usan en todas las impresoras, por ahora, hacen referencia al último comprobante impreso.
        laDatos.mGuardarImpresoraFiscal(loImpresora.mObtenerSerialImpresora(laParametros))
        laDatos.mGuardarNumeroFiscal(loImpresora.mObtenerUltimoDocumentoNoFiscal(laParametros))
        ' Same derivation as in mImprimirGenericoNoFiscal: the last closed day plus one, padded to
        ' four digits.
        laDatos.mGuardarCierreZFiscal((CInt(loImpresora.mObtenerUltimoCierreDia(laParametros)) + 1).ToString("0000"))
        laDatos.mGuardarFechaFiscal(loImpresora.mObtenerFechaImpresora(laParametros).ToString("yyyyMMdd HH:mm:ss.000"))

        Return True

    End Function

#End Region

#Region "Cerrar Aplicación"

    Private Sub AppContext_ThreadExit(sender As Object, e As EventArgs) Handles Me.ThreadExit
        ' Hiding the icon when the message loop ends keeps a dead icon from staying in the
        ' notification area.
        loTray.Visible = False
    End Sub

    Private Sub mnuMostrarConfiguracion_Click(sender As Object, e As EventArgs) Handles mnuMostrarConfiguracion.Click
        goLanzador.mMostrarConfiguracion()
    End Sub

    Private Sub mnuSalir_Click(sender As Object, e As EventArgs) Handles mnuSalir.Click
        ' Closing the application is left to goLanzador.mCerrarPLC.
        goLanzador.mCerrarPLC()
    End Sub

    Private Sub loTray_MouseUp(sender As Object, e As MouseEventArgs) Handles loTray.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' NotifyIcon opens its context menu only on a right click. The non-public
            ' ShowContextMenu method is invoked through reflection so a left click opens the same
            ' menu.
            GetType(NotifyIcon).GetMethod("ShowContextMenu", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(loTray, Nothing)
        End If
    End Sub

#End Region

#Region "Sitios Web"

    Private Sub Tray_DoubleClick(sender As Object, e As EventArgs) Handles loTray.DoubleClick
        ' A double click opens the configuration, the same as the first menu item.
        goLanzador.mMostrarConfiguracion()
    End Sub

    ''' <summary>
    ''' Each of the four web-link handlers hands a fixed address to goLanzador.AbrirUrl.
    ''' </summary>
    Private Sub mnuUrlActualizaciones_Click(sender As Object, e As EventArgs) Handles mnuUrlActualizaciones.Click
        goLanzador.AbrirUrl("https://proveedor.example/descargas.html#Instaladores")
    End Sub

    Private Sub mnuUrlEvroRa_Click(sender As Object, e As EventArgs) Handles mnuUrlEvroRa.Click
        goLanzador.AbrirUrl("https://proveedor.example/")
    End Sub

    Private Sub mnuUrlBlog_Click(sender As Object, e As EventArgs) Handles mnuUrlBlog.Click
        goLanzador.AbrirUrl("https://www.proveedor.example/modulo-punto-de-venta/software-de-punto-de-ventas-web-en-la-nube-opciones-de-galnelin-tornenia.html")
    End Sub

    Private Sub mnuUrlYoutube_Click(sender As Object, e As EventArgs) Handles mnuUrlYoutube.Click
        goLanzador.AbrirUrl("http://www.youtube.com/results?search_query=galneLin+Punto+de+Venta+iPOS")
    End Sub

#End Region

#Region "Enviar Comandos"

    ''' <summary>
    ''' Prints a shift closure (X) after confirmation. It loads the printer first if startup did
    ''' not, and opens and closes the port around the commands when plCerrarPuertoAuto is set.
    ''' </summary>
    Private Sub mnuCerrarTurno_Click(sender As Object, e As EventArgs) Handles mnuCerrarTurno.Click
        Dim lcMensaje As String = "Confirme que desea imprimir un ""Cierre de Turno"" (o Cierre X). "
        ' The OK/Cancel button style is combined with icon flags. Any answer but OK, including
        ' closing the box, cancels.
        Dim lnRespuesta As MsgBoxResult = MsgBox(lcMensaje, MsgBoxStyle.OkCancel + vbCritical + vbQuestion, "galneLin TORNENIA - Resetear Impresora")

        If lnRespuesta <> MsgBoxResult.Ok Then
            Exit Sub
        End If

        ' The printer is loaded lazily with the same model check as the constructor. Unlike the
        ' constructor, the folders are not checked here.
        If loImpresora Is Nothing Then
            If Not String.IsNullOrEmpty(goConfiguracion.pcModeloImpresora) AndAlso
                Not goConfiguracion.pcModeloImpresora.ToUpper = "(NINGUNA)" Then

                loImpresora = goLanzador.mCargarImpresora(goConfiguracion.pcModeloImpresora, goConfiguracion.pcPuertoImpresora, goConfiguracion.pcFormatoPrecioImpresora)
            End If

            If loImpresora Is Nothing Then
                loTray.ShowBalloonTip(5000, "Impresión Inactiva",
                                      "No fue posible iniciar la impresora fiscal. Verifique la configuración e intente de nuevo.",
                                      System.Windows.Forms.ToolTipIcon.Warning)

                Exit Sub
            End If

        End If

        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mConectarImpresoraAuto()
        End If

        ' The first report is detailed and not cleared. When plImprimirCierresParciales is set, a
        ' second summary report follows with llBorrarLuegoDeImprimir on. The driver interprets
        ' both keys.
        Dim laValores As New Dictionary(Of String, Object)
        laValores.Add("llCierreDetallado", True)
        laValores.Add("llBorrarLuegoDeImprimir", False)
        loImpresora.mImprimirCierreX(laValores)

        If goConfiguracion.plImprimirCierresParciales Then
            laValores.Clear()
            laValores.Add("llCierreDetallado", False)
            laValores.Add("llBorrarLuegoDeImprimir", True)
            loImpresora.mImprimirCierreX(laValores)
        End If

        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mDesconectarImpresora()
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the shift closure, with day-closure (Z) reports in place of X.
    ''' </summary>
    Private Sub mnuCerrarDia_Click(sender As Object, e As EventArgs) Handles mnuCerrarDia.Click
        Dim lcMensaje As String = "Confirme que desea imprimir un ""Cierre de Día"" (o Cierre Z). "
        Dim lnRespuesta As MsgBoxResult = MsgBox(lcMensaje, MsgBoxStyle.OkCancel + vbCritical + vbQuestion, "galneLin TORNENIA - Resetear Impresora")

        If lnRespuesta <> MsgBoxResult.Ok Then
            Exit Sub
        End If

        If loImpresora Is Nothing Then
            If Not String.IsNullOrEmpty(goConfiguracion.pcModeloImpresora) AndAlso
                Not goConfiguracion.pcModeloImpresora.ToUpper = "(NINGUNA)" Then

                loImpresora = goLanzador.mCargarImpresora(goConfiguracion.pcModeloImpresora, goConfiguracion.pcPuertoImpresora, goConfiguracion.pcFormatoPrecioImpresora)
            End If

            If loImpresora Is Nothing Then
                loTray.ShowBalloonTip(5000, "Impresión Inactiva",
                                      "No fue posible iniciar la impresora fiscal. Verifique la configuración e intente de nuevo.",
                                      System.Windows.Forms.ToolTipIcon.Warning)

                Exit Sub
            End If
        End If

        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mConectarImpresoraAuto()
        End If

        Dim laValores As New Dictionary(Of String, Object)
        laValores.Add("llCierreDetallado", True)
        laValores.Add("llBorrarLuegoDeImprimir", False)
        loImpresora.mImprimirCierreZ(laValores)

        If goConfiguracion.plImprimirCierresParciales Then
            laValores.Clear()
            laValores.Add("llCierreDetallado", False)
            laValores.Add("llBorrarLuegoDeImprimir", True)
            loImpresora.mImprimirCierreZ(laValores)
        End If

        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mDesconectarImpresora()
        End If
    End Sub

    Private Sub mnuGuardarCierreDia_Click(sender As Object, e As EventArgs) Handles mnuGuardarCierreDia.Click
        goLanzador.mMostrarGuardarCierre()
    End Sub

    Private Sub mnuResetear_Click(sender As Object, e As EventArgs) Handles mnuResetear.Click
        Dim lcMensaje As String = "Confirme que desea resetear la impresora fiscal. Este proceso " &
                                  "intentará anular cualquier documento que haya quedado abierto debido " &
                                  "a alguna falla mecánica o eléctrica."

        Dim lnRespuesta As MsgBoxResult = MsgBox(lcMensaje, MsgBoxStyle.OkCancel + vbCritical + vbQuestion, "galneLin TORNENIA - Resetear Impresora")

        If lnRespuesta <> MsgBoxResult.Ok Then
            Exit Sub
        End If

        If loImpresora Is Nothing Then
            If Not String.IsNullOrEmpty(goConfiguracion.pcModeloImpresora) AndAlso
                Not goConfiguracion.pcModeloImpresora.ToUpper = "(NINGUNA)" Then

                loImpresora = goLanzador.mCargarImpresora(goConfiguracion.pcModeloImpresora, goConfiguracion.pcPuertoImpresora, goConfiguracion.pcFormatoPrecioImpresora)
            End If

            If loImpresora Is Nothing Then
                loTray.ShowBalloonTip(5000, "Impresión Inactiva",
                                      "No fue posible iniciar la impresora fiscal. Verifique la configuración e intente de nuevo.",
                                      System.Windows.Forms.ToolTipIcon.Warning)

                Exit Sub
            End If
        End If

        ' The reset is sent with an empty parameter dictionary. The port is opened and closed
        ' around it when plCerrarPuertoAuto is set.
        Dim laValores As New Dictionary(Of String, Object)
        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mConectarImpresoraAuto()
        End If
        loImpresora.mResetearImpresora(laValores)

        If goConfiguracion.plCerrarPuertoAuto Then
            loContexto.loImpresora.mDesconectarImpresora()
        End If
    End Sub

    Private Sub mnuReimprimirFactura_Click(sender As Object, e As EventArgs) Handles mnuReimprimirFactura.Click
        ' The reprint and pending-document menu items hand their windows to goLanzador.
        goLanzador.mMostrarReimprimir()
    End Sub

    Private Sub mnuReimprimirDocumentosFecha_Click(sender As Object, e As EventArgs) Handles mnuReimprimirDocumentosFecha.Click
        goLanzador.mMostrarReimprimirDocumentosFecha()
    End Sub

    Private Sub mnuImprimirDocumentosPendientes_Click(sender As Object, e As EventArgs) Handles mnuImprimirDocumentosPendientes.Click
        goLanzador.mMostrarImprimirPendientes()
    End Sub

#End Region

#Region "Clases propias"

    ''' <summary>
    ''' Record written to and read from the pending fiscal-data JSON files. JavaScriptSerializer
    ''' maps the public fields by name, so renaming a field stops older pending files from filling
    ''' it. The Object-typed fields start as empty strings and are passed to the remote call as
    ''' read.
    ''' </summary>
    Public Class goDatosFiscales
        Public pcSeguridad As Object = String.Empty

        Public pcTipoActualizacion As Object = String.Empty
        Public pcTipoDocumento As Object = String.Empty
        Public pcDocumento As Object = String.Empty
        Public pcDocumentoAdicional As Object = String.Empty
        Public pcImpresoraFiscal As Object = String.Empty
        Public pcNumeroFiscal As Object = String.Empty
        Public pcCierreZFiscal As Object = String.Empty
        Public pcFechaFiscal As Object = String.Empty
    End Class

#End Region



End Class
