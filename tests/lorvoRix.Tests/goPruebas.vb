' Shared setup for the tests: a working folder with config.xml, the printer stand-in's folder, and
' a fresh goContexto as Sub Main creates it.
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module goPruebas

    Friend Const KC_SERIAL As String = "Z1B1234567"

    ''' <summary>Makes a new working folder (entrada, historico, printer memory) and its config.xml.</summary>
    Friend Function mPrepararCarpeta(lcModelo As String, Optional lcSerial As String = KC_SERIAL, Optional llConfiguracion As Boolean = True) As String
        mDetener()
        Dim lcCarpeta As String = Path.Combine(Path.GetTempPath(), "lorvoRix_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Path.Combine(lcCarpeta, "entrada"))
        Directory.CreateDirectory(Path.Combine(lcCarpeta, "historico", "Rechazados"))
        Directory.CreateDirectory(Path.Combine(lcCarpeta, "temporales"))
        Environment.CurrentDirectory = lcCarpeta
        Environment.SetEnvironmentVariable("TFHKA_CARPETA", Path.Combine(lcCarpeta, "impresora"))
        Environment.SetEnvironmentVariable("TFHKA_SERIAL", lcSerial)
        If llConfiguracion Then
            File.WriteAllText("config.xml", "<configuracion><activar_impresion>true</activar_impresion>" &
                              "<directorio_entrada>" & Path.Combine(lcCarpeta, "entrada") & "</directorio_entrada>" &
                              "<directorio_historico>" & Path.Combine(lcCarpeta, "historico") & "</directorio_historico>" &
                              "<modelo_impresora>" & lcModelo & "</modelo_impresora><puerto_impresora>COM1</puerto_impresora>" &
                              "<serial_impresora>" & KC_SERIAL & "</serial_impresora><formato_precio_impresora>8+2</formato_precio_impresora>" &
                              "<guardar_log>true</guardar_log></configuracion>")
        End If
        Return lcCarpeta
    End Function

    ''' <summary>Stops the context a former test started: its folder watching, timers and icon.</summary>
    Friend Sub mDetener()
        Dim loCampo As FieldInfo = GetType(goContexto).GetField("loContexto", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim loContexto As goContexto = loCampo.GetValue(Nothing)
        If loContexto Is Nothing Then Exit Sub
        loContexto.mDesactivarVigilancia()
        For Each lcReloj As String In {"loRelojRevisar", "loRelojEnviarDatosFiscales"}
            CType(GetType(goContexto).GetField(lcReloj, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(loContexto), Timers.Timer)?.Stop()
        Next
        loContexto.loTray.Visible = False
        loCampo.SetValue(Nothing, Nothing)
        For Each loGlobo As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "BalloonWindow").ToList()
            loGlobo.Close()
        Next
    End Sub

    ''' <summary>The balloons the tray icon shows, as "title: text".</summary>
    Friend Function mGlobos() As List(Of String)
        Application.DoEvents()
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "BalloonWindow").
            Select(Function(f) CStr(mCampo(f, "title")) & ": " & CStr(mCampo(f, "text"))).ToList()
    End Function

    Friend Function mCampo(loObjeto As Object, lcNombre As String) As Object
        Return loObjeto.GetType().GetField(lcNombre, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).GetValue(loObjeto)
    End Function

    ''' <summary>Creates the context anew, as Sub Main does at start, and answers every message box
    ''' with OK; the texts of the boxes go to laMensajes.</summary>
    Friend Function mIniciar(Optional laMensajes As List(Of String) = Nothing) As goContexto
        mDetener()
        Return mCerrarMensajes(Function() goContexto.mObtenerInstancia(), laMensajes)
    End Function

    ''' <summary>Runs lfAccion; each message box it opens is recorded and closed.</summary>
    Friend Function mCerrarMensajes(Of T)(lfAccion As Func(Of T), Optional laMensajes As List(Of String) = Nothing) As T
        Dim loReloj As New Timer With {.Interval = 200}
        AddHandler loReloj.Tick, Sub()
                                     For Each loVentana As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                         If loVentana.GetType().Name = "MessageBoxForm" Then
                                             laMensajes?.Add(String.Join(" ", loVentana.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) f.GetValue(loVentana))))
                                             loVentana.DialogResult = DialogResult.OK
                                             loVentana.Close()
                                         End If
                                     Next
                                 End Sub
        loReloj.Start()
        Try
            Return lfAccion()
        Finally
            loReloj.Stop()
        End Try
    End Function

    ''' <summary>Waits up to lnSegundos for lfCondicion, letting the program's timers work.</summary>
    Friend Function mEsperar(lfCondicion As Func(Of Boolean), Optional lnSegundos As Integer = 20) As Boolean
        Dim ldLimite As DateTime = DateTime.Now.AddSeconds(lnSegundos)
        Do Until lfCondicion()
            If DateTime.Now > ldLimite Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>The paper roll of the printer stand-in on COM1.</summary>
    Friend Function mRollo() As String
        Dim lcArchivo As String = Path.Combine(Environment.GetEnvironmentVariable("TFHKA_CARPETA"), "COM1_rollo.txt")
        Return If(File.Exists(lcArchivo), File.ReadAllText(lcArchivo), "")
    End Function

    ''' <summary>Runs lfAccion; each modal window it opens that is no message box (InputBox, folder
    ''' dialog) gets lcRespuesta in its text box and OK, or Cancel when lcRespuesta is Nothing; its
    ''' title goes to laMensajes. Message boxes are answered as in mCerrarMensajes.</summary>
    Friend Function mResponderDialogos(Of T)(lfAccion As Func(Of T), lcRespuesta As String, Optional laMensajes As List(Of String) = Nothing) As T
        Dim loReloj As New Timer With {.Interval = 300}
        AddHandler loReloj.Tick, Sub()
                                     For Each loVentana As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible AndAlso f.GetType().Name <> "MessageBoxForm").ToList()
                                         laMensajes?.Add(loVentana.Text)
                                         If lcRespuesta IsNot Nothing Then loVentana.Controls.OfType(Of TextBox)().First().Text = lcRespuesta
                                         loVentana.DialogResult = If(lcRespuesta Is Nothing, DialogResult.Cancel, DialogResult.OK)
                                     Next
                                 End Sub
        loReloj.Start()
        Try
            Return mCerrarMensajes(lfAccion, laMensajes)
        Finally
            loReloj.Stop()
        End Try
    End Function

    ''' <summary>Copies the sample document lcMuestra of tests/datos into the input folder, as lcNombre when given.</summary>
    Friend Sub mDejar(lcMuestra As String, Optional lcNombre As String = Nothing)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", lcMuestra), Path.Combine("entrada", If(lcNombre, lcMuestra)))
    End Sub

    ''' <summary>Waits for the document lcNombre to leave the input folder for lcDestino and reads it there.</summary>
    Friend Function mProcesado(lcNombre As String, Optional lcDestino As String = "historico") As XmlDocument
        Dim lcArchivo As String = Path.Combine(Environment.CurrentDirectory, lcDestino, lcNombre)
        Assert.True(mEsperar(Function() File.Exists(lcArchivo) AndAlso Not File.Exists(Path.Combine("entrada", lcNombre))), lcNombre & " no llegó a " & lcDestino)
        Dim loXml As New XmlDocument()
        loXml.Load(lcArchivo)
        Return loXml
    End Function

    ''' <summary>Runs the tray's handler lcManejador (a menu item or the double click) as the menu does;
    ''' returns the messages shown, each answered OK.</summary>
    Friend Function mMenu(loContexto As goContexto, lcManejador As String) As List(Of String)
        Dim laMensajes As New List(Of String)
        mCerrarMensajes(Function() GetType(goContexto).GetMethod(lcManejador, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loContexto, {Nothing, EventArgs.Empty}), laMensajes)
        Return laMensajes
    End Function

    ''' <summary>Clicks loBoton; dialogs get lcRespuesta (Nothing: Cancel). Returns the messages shown.</summary>
    Friend Function mPulsar(loBoton As Button, Optional lcRespuesta As String = Nothing) As List(Of String)
        Dim laMensajes As New List(Of String)
        mResponderDialogos(Function()
                               loBoton.PerformClick()
                               Return True
                           End Function, lcRespuesta, laMensajes)
        Return laMensajes
    End Function

End Module
