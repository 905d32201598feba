' Loads and saves the application settings as a small XML file kept in shared fields, and provides
' the app's working folders and the list of printer models. mCargarConfiguracion reads config.xml
' into the shared fields, and mGuardarConfiguracion writes those same fields back, so a settings
' screen can change the fields and then save them. Both functions report failure by returning
' False and placing a user-facing message in the ByRef argument. The folder helpers create the
' "temporales" and "pendientes" folders on demand. They return a relative path, or an empty string
' when the folder cannot be created.
Imports System.Xml
Public Class goConfiguracion

    '###############################################
    ' Constantes que apuntan a la ubicación del 
    ' archivo de configuración y de carpetas
    ' temporales de la aplicación
    '###############################################
    Private Const KC_ARCHIVO_CONFIGURACION As String = "config.xml"
    ''' <summary>
    ''' These texts go back to the caller through lcMensaje. This one covers any failure of
    ''' XmlDocument.Load, so a malformed file gets the same message as a missing or unreadable one.
    ''' </summary>
    Private Const KC_CONFIGURACION_NO_ENCONTRADA As String = "No fue posible leer el archivo de configuración. Verifique el que el archivo existea y tenga permiso de lectura."
    Private Const KC_CONFIGURACION_NO_VALIDA As String = "El archivo de configuración de la aplicación no tiene un formato válido."
    Private Const KC_CONFIGURACION_INCOMPLETA As String = "El archivo de configuración de la aplicación parece incompleto. Revise la configuración antes de comenzar a usarlo."
    ''' <summary>
    ''' Shown whenever the file write in mGuardarConfiguracion throws, whatever the cause.
    ''' </summary>
    Private Const KC_ERROR_AL_GUARDAR_CONFIGURACION As String = "No fue posible guardar la configuración. Asegurese de tener permisos de escritura en el directorio de la aplicación y que el archivo de configuración no esté siendo utilizado por otra persona o programa."

    ''' <summary>
    ''' Folder names are relative, so they resolve against the process's current directory rather
    ''' than a fixed install path.
    ''' </summary>
    Friend Const KC_CARPETA_TEMPORAL As String = "temporales"
    Friend Const KC_CARPETA_PENDIENTES As String = "pendientes"

    '###############################################
    ' Otras constantes de uso global
    '###############################################
    Friend Const KC_LINK_ACTUALIZACIONES As String = "https://vendor.example/descargas.html#Instaladores"
    Friend Const KC_LINK_AYUDA As String = "https://www.vendor.example/ayuda/punto-de-venta.html"

    '###############################################
    ' Propiedades de la configuración
    '###############################################
    Friend Shared plActivarImpresionAutomatica As Boolean = False
    ''' <summary>
    ''' Shared state with no locking: mCargarConfiguracion assigns these fields and
    ''' mGuardarConfiguracion serializes them. Fields whose elements are missing from the file keep
    ''' their current value, which is the initializer or whatever an earlier load set.
    ''' </summary>
    Friend Shared pcDirectorioEntrada As String = ""
    Friend Shared pcDirectorioHistorico As String = ""
    ''' <summary>
    ''' Derived on every read, so it follows later changes to pcDirectorioHistorico. For "C:\hist"
    ''' it gives "C:\hist\Rechazados"; for an empty historico it gives "\Rechazados".
    ''' </summary>
    Friend Shared ReadOnly Property pcDirectorioHistoricoRechazado As String
        Get
            Return pcDirectorioHistorico & "\Rechazados"
        End Get
    End Property
    Friend Shared pcModeloImpresora As String = ""
    Friend Shared pcFormatoPrecioImpresora As String = ""
    Friend Shared plGuardarLog As Boolean = False
    Friend Shared plCerrarPuertoAuto As Boolean = False
    Friend Shared plImprimirCierresParciales As Boolean = False
    Friend Shared pcPuertoImpresora As String = ""
    Friend Shared pcSerialImpresora As String = ""
    Friend Shared pcBaseDeDatos As String = ""

    '###############################################
    ' Metodos de la configuración
    '###############################################

    ''' <summary>
    ''' Lee la configuración y carga en la aplicación
    ''' </summary>
    ''' <param name="lcMensaje">Mensaje de error de ser el caso</param>
    ''' <returns>Falso de haber ocurrido un problema</returns>
    Public Shared Function mCargarConfiguracion(ByRef lcMensaje As String) As Boolean
        ' Returns False at the first fatal problem, which is a load error or a wrong root. Missing
        ' required elements only clear lbRetorno, so every later element is still read before the
        ' final check.
        Dim loDocumento As New XmlDocument
        Dim loElemento As XmlElement
        Dim lbRetorno As Boolean = True

        ' Clearing the resolver keeps Load from fetching external resources, such as a referenced
        ' DTD, while it parses the file.
        loDocumento.XmlResolver = Nothing

        Try
            ' The file name has no directory, so the file is looked up in the current working
            ' directory.
            loDocumento.Load(KC_ARCHIVO_CONFIGURACION)
        Catch ex As Exception
            lcMensaje = KC_CONFIGURACION_NO_ENCONTRADA
            Return False
        End Try

        ' Obtengo el elemento principal
        Dim loXMLRoot As XmlElement = loDocumento.SelectSingleNode("/configuracion")
        ' A document whose root is not "configuracion" is rejected as not valid.
        If loXMLRoot Is Nothing Then
            lcMensaje = KC_CONFIGURACION_NO_VALIDA
            Return False
        End If

        ' Leo la opción de activar impresión
        loElemento = loXMLRoot.SelectSingleNode("activar_impresion")
        If loElemento Is Nothing Then
            ' A missing activar_impresion element turns automatic printing on, unlike the other
            ' flags, which default to False.
            plActivarImpresionAutomatica = True
        Else
            ' Only the text "true", after trimming and ignoring case, yields True. Values such as
            ' "1", "yes" or an empty element all yield False.
            plActivarImpresionAutomatica = IIf(loElemento.InnerText.Trim().ToLower() = "true", True, False)
        End If

        ' Leo el directorio de entrada
        loElemento = loXMLRoot.SelectSingleNode("directorio_entrada")
        If loElemento Is Nothing Then
            ' A missing required element marks the file incomplete but does not stop reading. The
            ' directory, model and port elements are all required.
            lbRetorno = False
        Else
            ' The directory values are trimmed, but the model, port, serial and price-format
            ' values below are stored exactly as written, surrounding whitespace included.
            pcDirectorioEntrada = loElemento.InnerText.Trim()
        End If

        ' Leo el directorio de hitórico
        loElemento = loXMLRoot.SelectSingleNode("directorio_historico")
        If loElemento Is Nothing Then
            lbRetorno = False
        Else
            pcDirectorioHistorico = loElemento.InnerText.Trim()
        End If

        ' Leo el modelo de impresora
        loElemento = loXMLRoot.SelectSingleNode("modelo_impresora")
        If loElemento Is Nothing Then
            lbRetorno = False
        Else
            pcModeloImpresora = loElemento.InnerText
        End If

        loElemento = loXMLRoot.SelectSingleNode("formato_precio_impresora")
        If loElemento Is Nothing Then
            lbRetorno = False
            ' When the element is absent, the price format still gets the value "8+2", yet the
            ' load also counts as incomplete and returns False.
            pcFormatoPrecioImpresora = "8+2"
        Else
            pcFormatoPrecioImpresora = loElemento.InnerText
        End If

        ' Activar impresion automaticamente
        loElemento = loXMLRoot.SelectSingleNode("activar_impresion")
        If loElemento Is Nothing Then
            plActivarImpresionAutomatica = True
        Else
            plActivarImpresionAutomatica = IIf(loElemento.InnerText.Trim().ToLower() = "true", True, False)
        End If

        ' Leo el puerto de la impresora
        loElemento = loXMLRoot.SelectSingleNode("puerto_impresora")
        If loElemento Is Nothing Then
            lbRetorno = False
        Else
            pcPuertoImpresora = loElemento.InnerText
        End If

        ' Leo el serial de la impresora(no obligatorio)
        loElemento = loXMLRoot.SelectSingleNode("serial_impresora")
        ' The serial is optional. Its absence neither fails the load nor resets pcSerialImpresora,
        ' so any earlier value stays.
        If loElemento Is Nothing Then
        Else
            pcSerialImpresora = loElemento.InnerText
        End If

        ' Leo la opción de cerrar el puerto automáticamente
        loElemento = loXMLRoot.SelectSingleNode("cerrar_puerto_automaticamente")
        If loElemento Is Nothing Then
            ' The three flags read below default to False when their element is absent, and none
            ' of them makes the file incomplete.
            plCerrarPuertoAuto = False
        Else
            plCerrarPuertoAuto = IIf(loElemento.InnerText.Trim().ToLower() = "true", True, False)
        End If

        ' Leo la opción de imprimir cierres parciales
        loElemento = loXMLRoot.SelectSingleNode("imprimir_cierres_parciales")
        If loElemento Is Nothing Then
            plImprimirCierresParciales = False
        Else
            plImprimirCierresParciales = IIf(loElemento.InnerText.Trim().ToLower() = "true", True, False)
        End If

        ' Obtengo la opción de guardar log
        loElemento = loXMLRoot.SelectSingleNode("guardar_log")
        If loElemento Is Nothing Then
            plGuardarLog = False
        Else
            plGuardarLog = IIf(loElemento.InnerText.Trim().ToLower() = "true", True, False)
        End If

        ' On this path the shared fields already hold every value that was found, so the
        ' application runs with partly loaded settings, and lcMensaje explains why True was not
        ' returned.
        If Not lbRetorno Then
            lcMensaje = KC_CONFIGURACION_INCOMPLETA
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Guarda los datos de la configuración
    ''' </summary>
    ''' <param name="lcMensaje">Mensaje de error de ser el caso</param>
    ''' <returns>Falso de haber ocurrido un problema</returns>
    Public Shared Function mGuardarConfiguracion(ByRef lcMensaje As String) As Boolean
        Dim loDocumento As New XmlDocument
        Dim loElemento As XmlElement
        ' The document is rebuilt from scratch on every save, so elements or comments that exist
        ' only in the old file are not kept.
        Dim loXMLRoot As XmlElement = loDocumento.AppendChild(loDocumento.CreateElement("configuracion"))

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("version"))
        ' The assembly version is saved with the settings, but mCargarConfiguracion never reads it
        ' back.
        loElemento.InnerText = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("activar_impresion"))
        ' Booleans are written in lowercase so they match the "true" comparison used when loading.
        loElemento.InnerText = plActivarImpresionAutomatica.ToString().ToLower()

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("directorio_entrada"))
        loElemento.InnerText = pcDirectorioEntrada

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("directorio_historico"))
        loElemento.InnerText = pcDirectorioHistorico

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("modelo_impresora"))
        loElemento.InnerText = pcModeloImpresora

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("puerto_impresora"))
        loElemento.InnerText = pcPuertoImpresora

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("serial_impresora"))
        loElemento.InnerText = pcSerialImpresora

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("formato_precio_impresora"))
        loElemento.InnerText = pcFormatoPrecioImpresora

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("imprimir_cierres_parciales"))
        loElemento.InnerText = plImprimirCierresParciales.ToString().ToLower()

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("guardar_log"))
        loElemento.InnerText = plGuardarLog.ToString().ToLower()

        loElemento = loXMLRoot.AppendChild(loDocumento.CreateElement("cerrar_puerto_automaticamente"))
        loElemento.InnerText = plCerrarPuertoAuto.ToString().ToLower()

        Try
            ' The file is replaced rather than appended to, using UTF-8. Only the root's OuterXml
            ' is written, so the file has no XML declaration.
            My.Computer.FileSystem.WriteAllText(KC_ARCHIVO_CONFIGURACION, loXMLRoot.OuterXml, False, System.Text.Encoding.UTF8)
        Catch ex As Exception
            lcMensaje = KC_ERROR_AL_GUARDAR_CONFIGURACION
            Return False
        End Try

        ' Guardo los datos en el log, en caso de estar activado
        If plGuardarLog Then
            goServicios.mLog("*********************************")
            goServicios.mLog("Nueva configuración guardada:")
            goServicios.mLog("*********************************")
            goServicios.mLog("version: " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
            goServicios.mLog("activar_impresion: " & plActivarImpresionAutomatica.ToString().ToLower())
            goServicios.mLog("directorio_entrada: " & pcDirectorioEntrada)
            goServicios.mLog("directorio_historico: " & pcDirectorioHistorico)
            goServicios.mLog("modelo_impresora: " & pcModeloImpresora)
            goServicios.mLog("puerto_impresora: " & pcPuertoImpresora)
            goServicios.mLog("serial_impresora: " & pcSerialImpresora)
            goServicios.mLog("formato_precio_impresora: " & pcFormatoPrecioImpresora)
            goServicios.mLog("cerrar_puerto_automaticamente: " & plCerrarPuertoAuto.ToString().ToLower())
            goServicios.mLog("imprimir_cierres_parciales: " & plImprimirCierresParciales.ToString().ToLower())
            goServicios.mLog("guardar_log: " & plGuardarLog.ToString().ToLower())
        End If

        Return True
    End Function

    ''' <summary>
    ''' Obtiene una carpeta temporal de la aplicación, de no existir la crea
    ''' </summary>
    ''' <returns>La ubicación relativa de la carpeta temporal</returns>
    Friend Shared Function mObtenerCarpetaTemporal() As String
        ' Returns the relative folder name, never an absolute path. An existing folder is reused
        ' as it is.
        If My.Computer.FileSystem.DirectoryExists(KC_CARPETA_TEMPORAL) Then
            Return KC_CARPETA_TEMPORAL
        End If

        Try
            My.Computer.FileSystem.CreateDirectory(KC_CARPETA_TEMPORAL)
            Return KC_CARPETA_TEMPORAL
        Catch ex As Exception
            MsgBox("No fue posible crear ni acceder a la carpeta ""temporales"" en el directorio de la aplicación. Verifique los permisos de acceso y escritura de la misma.")
            ' An empty return means the folder is unavailable. The user has already seen a message
            ' box, so callers need to check for the empty string rather than build paths from it.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Obtiene la ruta a la carpeta con los archivos pendientes por actualizar
    ''' </summary>
    ''' <returns>La carpeta con los archivos pendientes por actualizar</returns>
    Friend Shared Function mObtenerCarpetaPendientesActualizar() As String
        ' Works the same way as mObtenerCarpetaTemporal, but for the pendientes folder, including
        ' the empty-string return after a message box on failure.
        If My.Computer.FileSystem.DirectoryExists(KC_CARPETA_PENDIENTES) Then
            Return KC_CARPETA_PENDIENTES
        End If

        Try
            My.Computer.FileSystem.CreateDirectory(KC_CARPETA_PENDIENTES)
            Return KC_CARPETA_PENDIENTES
        Catch ex As Exception
            MsgBox("No fue posible crear ni acceder a la carpeta ""pendientes"" en el directorio de la aplicación. Verifique los permisos de acceso y escritura de la misma.")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lista los modelos de impresora validos
    ''' </summary>
    ''' <returns>Diccionario con los modelos de impresora</returns>
    Friend Shared Function mObtenerModelosImpresoraValidos() As Dictionary(Of String, String)
        ' Keys are the values stored in pcModeloImpresora and saved as modelo_impresora, and the
        ' values are display text. The "(Ninguna)" key stands for no printer. A new dictionary is
        ' built on each call, so callers may change it freely.
        Dim laModelos As New Dictionary(Of String, String) From {{"(Ninguna)", "(Ninguna)"},
                                                                 {"HKA-04/2022", "HKA de 80mm (HKA80, SRP812, PP9, DT230) 04/2022"},
                                                                 {"BIXOLON", "BIXOLON (HKA 2018)"},
                                                                 {"BIXOLON SRP812", "BIXOLON SRP812 (HKA 2021)"},
                                                                 {"DASCOM TALLY 1125", "DASCOM TALLY 1125  (HKA 2018)"},
                                                                 {"OKI MICROLINE 1120", "OKI MICROLINE 1120  (HKA 2018)"}}

        Return laModelos
    End Function

End Class
