' Job 3, fiscal data to the ERP: after a printed fiscal document a pendientes/TORNENIA_*.json is
' written; every 5 seconds it is sent to the ERP's SOAP service (the stand-in stubs/ErpServicio) at
' the address carried, encrypted, in pcdatosdeorigen, and moved to temporales/.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Xml

''' <summary>
''' Checks that a printed fiscal document's data reaches the ERP's SOAP service, or is logged as
''' pending when nothing answers, and that a document without origin data is printed once and moved.
''' Each test sets lcCarpeta to a freshly prepared folder and may start the ErpServicio process on a
''' free port. It then builds the encrypted pcdatosdeorigen value with mEncriptarValor aimed at that
''' port and drops the sample with mDejar, which also starts the program. After that it polls the
''' call record, the pending and temporary JSON files and the day's log. xUnit disposes the instance
''' after each test, so Dispose stops the program and kills the service if it is still running.
''' </summary>
Public Class DatosFiscalesPruebas
    Implements IDisposable

    ''' <summary>
    ''' Must be set before the service starts and before mDejar, since the call record, the JSON
    ''' folders and the log are all resolved under it.
    ''' </summary>
    Private lcCarpeta As String
    ''' <summary>
    ''' Stays Nothing in tests that start no service; Dispose checks for that.
    ''' </summary>
    Private loServicio As Process

    ''' <summary>The ERP's token: the JSON encrypted as the program's mDesencriptarValor decrypts it.</summary>
    Friend Shared Function mEncriptarValor(lcClave As String, lcValor As String) As String
        Dim loCifrador As New RijndaelManaged
        Dim loCodificador As New Text.UTF8Encoding
        ' The key is the key text padded with spaces or cut to 32 characters and taken as UTF-8
        ' bytes.
        loCifrador.Key = loCodificador.GetBytes(mAjustar(lcClave, 32))
        ' The IV is the key text without its first 3 characters, fitted to 16 the same way. A key
        ' shorter than 3 characters makes Substring throw.
        loCifrador.IV = loCodificador.GetBytes(mAjustar(lcClave.Substring(3), 16))
        Dim laBytes() As Byte = loCodificador.GetBytes(lcValor)
        ' Encrypts with the RijndaelManaged defaults and returns the result as Base64, the form
        ' that goes into the XML parametro.
        Return Convert.ToBase64String(loCifrador.CreateEncryptor().TransformFinalBlock(laBytes, 0, laBytes.Length))
    End Function

    Private Shared Function mAjustar(lcCadena As String, lnLongitud As Integer) As String
        ' Pads with spaces, then cuts: "ABC" with 5 gives "ABC  ", and a longer text keeps only
        ' its first lnLongitud characters.
        Return Left(lcCadena & Space(lnLongitud), lnLongitud)
    End Function

    Private Shared Function mPuertoLibre() As Integer
        ' Port 0 lets the system pick a free loopback port; the listener is stopped at once so the
        ' port can be handed to the service.
        Dim loEscucha As New TcpListener(IPAddress.Loopback, 0)
        loEscucha.Start()
        Dim lnPuerto As Integer = CType(loEscucha.LocalEndpoint, IPEndPoint).Port
        loEscucha.Stop()
        Return lnPuerto
    End Function

    ''' <summary>Starts the ERP stand-in (mono ErpServicio.exe) on lnPuerto, recording in erp_llamadas.txt.</summary>
    Private Sub mIniciarServicio(lnPuerto As Integer)
        ' Climbs five levels from the test output folder to the solution's stubs folder to find
        ' the built ErpServicio executable.
        Dim lcExe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "ErpServicio", "bin", "Debug", "net48", "ErpServicio.exe"))
        ' Passes the port and the quoted record path to mono. Shell execute is off because output
        ' redirection requires it.
        loServicio = Process.Start(New ProcessStartInfo("mono", """" & lcExe & """ " & lnPuerto & " """ & Path.Combine(lcCarpeta, "erp_llamadas.txt") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' A connection that opens means the service is up. On a SocketException the lambda returns
        ' HasExited, which ends the wait early if the process died, and the trailing check then
        ' fails with the message.
        Assert.True(mEsperar(Function()
                                 Try
                                     Using loCliente As New TcpClient("127.0.0.1", lnPuerto)
                                     End Using
                                     Return True
                                 Catch loError As SocketException
                                     Return loServicio.HasExited
                                 End Try
                             End Function, 20) AndAlso Not loServicio.HasExited, "ErpServicio no arrancó")
    End Sub

    ''' <summary>Drops the sample lcMuestra into entrada with pcdatosdeorigen = lcSeguridad (Nothing removes the parametro) and starts the program.</summary>
    Private Sub mDejar(lcMuestra As String, lcSeguridad As String)
        Dim loXml As New XmlDocument()
        loXml.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", lcMuestra))
        Dim loParametro As XmlNode = loXml.SelectSingleNode("//parametro[@nombre='pcdatosdeorigen']")
        ' Setting or removing the parametro needs it to exist in the sample; if it is missing,
        ' loParametro is Nothing and this line throws.
        If lcSeguridad Is Nothing Then loParametro.ParentNode.RemoveChild(loParametro) Else loParametro.InnerText = lcSeguridad
        loXml.Save(Path.Combine(lcCarpeta, "entrada", lcMuestra))
        ' The program is started only after the file sits in entrada.
        mIniciar()
    End Sub

    Private Function mJson(lcSubcarpeta As String) As String()
        Dim lcRuta As String = Path.Combine(lcCarpeta, lcSubcarpeta)
        ' A missing folder gives an empty array, so polling can start before the program creates
        ' it.
        Return If(Directory.Exists(lcRuta), Directory.GetFiles(lcRuta, "TORNENIA_*.json"), {})
    End Function

    Private Function mRegistro() As String
        Dim lcArchivo As String = Path.Combine(lcCarpeta, "erp_llamadas.txt")
        Return If(File.Exists(lcArchivo), File.ReadAllText(lcArchivo), "")
    End Function

    Private Function mLog() As String
        ' The log is named for today's date in temporales.
        Dim lcArchivo As String = Path.Combine(lcCarpeta, "temporales", "log_" & Date.Now.ToString("yyyy-MM-dd") & ".txt")
        Return If(File.Exists(lcArchivo), File.ReadAllText(lcArchivo), "")
    End Function

    <Theory>
    <InlineData("ipos_DEMO_Factura_0000123_202512161030.xml", "FACTURA", "FACT", "0000123", "0000123")>
    <InlineData("ipos_DEMO_Devolucion_0000045_202512161045.xml", "DEVOLUCION", "N/CR", "0000045", "0000123")>
    <InlineData("ipos_DEMO_NotaDebito_0000012_202512161050.xml", "NOTADEBITO", "N/DB", "0000012", "0000012")>
    Public Sub DocumentoFiscalLlegaAlServicioDelErpYSuArchivoPasaATemporales(lcMuestra As String, lcTipoActualizacion As String, lcTipoDocumento As String, lcDocumento As String, lcAdicional As String)
        lcCarpeta = mPrepararCarpeta("HKA-04/2022")
        Dim lnPuerto As Integer = mPuertoLibre()
        mIniciarServicio(lnPuerto)
        Dim lcSeguridad As String = mEncriptarValor("CLAVE_PLACEHOLDER", "{""lcDireccion"":""http://127.0.0.1:" & lnPuerto & "/servicio""}")
        mDejar(lcMuestra, lcSeguridad)

        ' Waits for the service to record a result, for nothing to be left in pendientes, and for
        ' exactly one JSON in temporales; a failure shows the record and the log.
        Assert.True(mEsperar(Function() mRegistro().Contains("Resultado") AndAlso mJson("pendientes").Length = 0 AndAlso mJson("temporales").Length = 1, 30), "No llegó al ERP: " & mRegistro() & mLog())
        Dim loXml As New XmlDocument()
        loXml.Load(Path.Combine(lcCarpeta, "historico", lcMuestra))
        ' Fiscal values are read from the copy in historico, so the expected call holds exactly
        ' what the program wrote.
        Dim lfDato = Function(n As String) loXml.SelectSingleNode("/documento_ipos/datos/dato[@nombre='" & n & "']").InnerText
        Assert.NotEqual("", lfDato("fiscal2_numero"))
        Dim lcEsperado As String = String.Join(vbCrLf, {"lcSeguridad = " & lcSeguridad, "lcTipoActualizacion = " & lcTipoActualizacion, "lcTipoDocumento = " & lcTipoDocumento,
            "lcDocumento = " & lcDocumento, "lcDocumentoAdicional = " & lcAdicional, "lcImpresoraFiscal = " & KC_SERIAL, "lcNumeroFiscal = " & lfDato("fiscal2_numero"),
            "lcCierreZFiscal = " & lfDato("fiscal3_cierrez"), "lcFechaFiscal = " & lfDato("fiscal4_fecha"), "Resultado = OK"})
        ' Line endings are turned to LF and then all back to CRLF, so the record matches whichever
        ' ending the service wrote.
        Assert.Contains(lcEsperado, mRegistro().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))

        ' Waits past a 5-second send cycle; a single "=== " separator then proves the JSON was
        ' sent only once.
        Threading.Thread.Sleep(6000)
        Assert.Equal(1, mRegistro().Split({"=== "}, StringSplitOptions.None).Length - 1)
        Assert.DoesNotContain("PENDIENTE", mLog())
    End Sub

    <Fact>
    Public Sub ServicioDetenidoQuedaEnElLogComoPendiente()
        lcCarpeta = mPrepararCarpeta("HKA-04/2022")
        ' A free port with nothing started on it, so the call to the service must fail.
        Dim lcSeguridad As String = mEncriptarValor("CLAVE_PLACEHOLDER", "{""lcDireccion"":""http://127.0.0.1:" & mPuertoLibre() & "/servicio""}")
        mDejar("ipos_DEMO_Factura_0000123_202512161030.xml", lcSeguridad)

        Assert.True(mEsperar(Function() mLog().Contains("Web service de datos fiscales no disponible") AndAlso mJson("temporales").Length = 1, 30), "Sin PENDIENTE en el log: " & mLog())
        Dim lcLog As String = mLog()
        Assert.Contains("PENDIENTE:FACTURA|FACT|0000123|0000123|" & KC_SERIAL & "|", lcLog)
        ' Takes the response logged after the token, the CRLF and "|" (hence length + 3), up to
        ' the next line break: "TOKEN\r\n|error\r\n" gives "error".
        Dim lcRespuesta As String = lcLog.Substring(lcLog.IndexOf(lcSeguridad & vbCrLf & "|") + lcSeguridad.Length + 3).Split({vbCr, vbLf}, StringSplitOptions.None)(0)
        Assert.NotEqual("", lcRespuesta.Trim())
        Assert.NotEqual("OK", lcRespuesta.Trim().ToUpper())
        Assert.Empty(mJson("pendientes"))
    End Sub

    <Theory>
    <InlineData("ipos_DEMO_Factura_0000123_202512161030.xml", "Se imprimió la Factura de Venta 0000123")>
    <InlineData("ipos_DEMO_Devolucion_0000045_202512161045.xml", "Se imprimió la Devolución de Venta 0000045")>
    <InlineData("ipos_DEMO_NotaDebito_0000012_202512161050.xml", "Se imprimió la Nota de Débito 0000012")>
    Public Sub DocumentoSinDatosDeOrigenSeImprimeUnaVezYSeMueve(lcMuestra As String, lcTexto As String)
        lcCarpeta = mPrepararCarpeta("HKA-04/2022")
        mDejar(lcMuestra, Nothing)

        ' Printing without origin data still moves the file from entrada to historico.
        Assert.True(mEsperar(Function() File.Exists(Path.Combine(lcCarpeta, "historico", lcMuestra)) AndAlso Not File.Exists(Path.Combine(lcCarpeta, "entrada", lcMuestra))), "No se movió al histórico")
        Assert.True(mEsperar(Function() mGlobos().Any(Function(g) g.StartsWith("Documento Impreso: " & lcTexto & "; pero no fue posible enviar la información fiscal al servidor")), 10), String.Join(vbLf, mGlobos()))
        ' Leaves time for a second print, if any; equal first and last positions prove the
        ' sample's text is on the roll exactly once.
        Threading.Thread.Sleep(4000)
        Dim lcRollo As String = mRollo()
        Assert.Contains(mTextoEnRollo(lcMuestra), lcRollo)
        Assert.Equal(lcRollo.IndexOf(mTextoEnRollo(lcMuestra)), lcRollo.LastIndexOf(mTextoEnRollo(lcMuestra)))
        Assert.Empty(mJson("pendientes"))
    End Sub

    Private Shared Function mTextoEnRollo(lcMuestra As String) As String
        ' Text found on the roll for each sample kind, checked as Devolucion, then Factura, with
        ' the debit note as the fallback.
        Return If(lcMuestra.Contains("Devolucion"), "Empaque dañado", If(lcMuestra.Contains("Factura"), "Lote 2231 vence 05/2026", "NOTA DE DEBITO"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The program is stopped before the service is killed.
        mDetener()
        If loServicio IsNot Nothing AndAlso Not loServicio.HasExited Then loServicio.Kill()
    End Sub

End Class
