' Starts the program as a single instance and offers helpers that the rest of the UI calls. Main
' fixes the thread culture, takes a named global mutex and runs goContexto's shared instance as
' the application context only when this process created that mutex. Each of the five module-level
' form fields keeps at most one open window of its type. mCargarImpresora turns a model name into
' a connected giFiscalGenerica driver, or returns Nothing.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Module goLanzador

    Dim loConfiguracion As frmConfiguracion
    Dim loReimprimir As frmReimprimirFactura
    Dim loImprimirPendientes As frmImprimirPendientes
    Dim loReimprimirFacturasPorFecha As frmReimprimirFacturasPorFecha
    Dim loFormularioGuardarCierre As frmGuardarCierre

    Sub Main()

        ' Fixes number and date formatting for this thread, so 1234.5 is written with a period
        ' whatever the machine's regional settings are.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        Dim llCreadoNuevo As Boolean = False
        ' The "Global\" prefix makes the mutex visible across all Windows sessions, so a second
        ' launch by another logged-on user is also blocked.
        Dim lcName As String = "Global\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim loMutex As Threading.Mutex = Nothing


        Try
            ' llCreadoNuevo becomes True only if this call created the mutex; if another instance
            ' already holds it, this process skips Run and exits without any message.
            loMutex = New Threading.Mutex(False, lcName, llCreadoNuevo)

        Catch loEx As Exception
            MessageBox.Show(loEx.Message & vbCrLf & vbCrLf & loEx.StackTrace & vbCrLf & vbCrLf & "Application Exiting...", "Exception thrown")
            ' llCreadoNuevo stays False after a failure, so the check below skips startup and Main
            ' returns.
            Application.Exit()
        End Try

        If llCreadoNuevo Then

            Application.EnableVisualStyles()
            Application.Run(goContexto.mObtenerInstancia())

        End If

        ' Keeps the mutex alive until the program ends; otherwise a release build may collect it
        ' and let a second instance start.
        GC.KeepAlive(loMutex)

    End Sub

    Friend Sub mCerrarPLC()
        ' The context instance is deactivated before Application.Exit closes the forms and ends
        ' the Run loop started in Main.
        goContexto.mObtenerInstancia().mDesactivarVigilancia()
        Application.Exit()
    End Sub

    Friend Sub mMostrarConfiguracion()

        ' A form shown with Show is disposed when it is closed, so an existing, undisposed form
        ' makes this a no-op; the open window is not activated or brought to the front.
        If Not (loConfiguracion Is Nothing) Then

            If (Not loConfiguracion.IsDisposed) Then Exit Sub

        End If

        loConfiguracion = New frmConfiguracion()
        loConfiguracion.Show()

    End Sub

    Friend Sub mMostrarGuardarCierre()

        If Not (loFormularioGuardarCierre Is Nothing) Then

            If (Not loFormularioGuardarCierre.IsDisposed) Then Exit Sub

        End If

        loFormularioGuardarCierre = New frmGuardarCierre()
        loFormularioGuardarCierre.Show()

    End Sub

    Friend Sub mMostrarReimprimir()

        If Not (loReimprimir Is Nothing) Then

            If (Not loReimprimir.IsDisposed) Then Exit Sub

        End If

        loReimprimir = New frmReimprimirFactura()
        loReimprimir.Show()

    End Sub

    Friend Sub mMostrarReimprimirDocumentosFecha()

        If Not (loReimprimirFacturasPorFecha Is Nothing) Then

            If (Not loReimprimirFacturasPorFecha.IsDisposed) Then Exit Sub

        End If

        loReimprimirFacturasPorFecha = New frmReimprimirFacturasPorFecha()
        loReimprimirFacturasPorFecha.Show()

    End Sub

    Friend Sub mMostrarImprimirPendientes()

        If Not (loImprimirPendientes Is Nothing) Then

            If (Not loImprimirPendientes.IsDisposed) Then Exit Sub

        End If

        loImprimirPendientes = New frmImprimirPendientes()
        loImprimirPendientes.Show()

    End Sub

    ''' <summary>
    ''' An empty URL does nothing; any error from Process.Start is swallowed, and Finally always
    ''' restores the cursor.
    ''' </summary>
    Friend Sub AbrirUrl(lcUrl As String)
        If String.IsNullOrEmpty(lcUrl) Then Exit Sub
        Try
            Cursor.Current = Cursors.WaitCursor
            System.Diagnostics.Process.Start(lcUrl)
        Catch loEx As Exception

        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The model is matched to an exact string; both "HKA80" and "BIXOLON" create
    ''' goImpresoraFiscalBixolon. An unknown model returns Nothing without trying to connect, and
    ''' callers must check for Nothing because every failure path ends that way.
    ''' </summary>
    Friend Function mCargarImpresora(lcModelo As String, lcPuerto As String, lcFormatoPrecio As String) As giFiscalGenerica

        Dim loImpresoraFiscal As giFiscalGenerica = Nothing
        Dim llConectada As Boolean

        Select Case lcModelo
            Case "HKA-04/2022"
                loImpresoraFiscal = New goImpresoraFiscalHKAx80mm()
            Case "BIXOLON"
                loImpresoraFiscal = New goImpresoraFiscalBixolon()
            Case "BIXOLON SRP812"
                loImpresoraFiscal = New goImpresoraFiscalBixolon812()
            Case "DASCOM TALLY 1125"
                loImpresoraFiscal = New goImpresoraFiscalDascomT1125()
            Case "OKI MICROLINE 1120"
                loImpresoraFiscal = New goImpresoraFiscalML1120()
            Case "HKA80"
                loImpresoraFiscal = New goImpresoraFiscalBixolon()
            Case "TEXTO"
                loImpresoraFiscal = New goImpresoraTexto()
            Case Else 'Default
                Return Nothing
        End Select

        'Conectar Impresora 
        llConectada = False
        Try

            llConectada = loImpresoraFiscal.mConectarImpresora(lcPuerto)

        Catch loExcepcionGenerica As Exception

        End Try

        ' The price format is applied only to a driver that connected successfully.
        If (llConectada = True) Then
            loImpresoraFiscal.mCofigurarFormatoPrecio(lcFormatoPrecio)
            Return loImpresoraFiscal
        Else
            Return Nothing
        End If


    End Function


End Module
