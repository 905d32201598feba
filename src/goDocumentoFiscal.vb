Imports System.Text.RegularExpressions

''' <summary>
''' Loads a documento_ipos XML into loDocumentoInterno and sets plDocumentoValido. The flag becomes
''' True only at the end of mCargarDesdeXml. Every early return leaves it False, with
''' loDocumentoInterno possibly only partly filled.
''' </summary>
Public Class goDocumentoFiscal

    Private llDocumentoValido As Boolean
    Friend loDocumentoInterno As strDocumento
    ''' <summary>
    ''' Matches unsigned digits only. "12" matches, while "-5", "1.0" and "" do not.
    ''' </summary>
    Private Shared reEntero As New System.Text.RegularExpressions.Regex("^[0-9]+$")
    ''' <summary>
    ''' Accepts ".5", "12", "12." and "12.50". Rejects a sign, a comma, a second point or a lone
    ''' ".".
    ''' </summary>
    Private Shared reDecimal As New System.Text.RegularExpressions.Regex("(^\.[0-9]+$)|(^[0-9]+\.?[0-9]*?$)")


    ''' <summary>
    ''' Propiedad que indica si el XML del documento cargó correctamente y el documento puede ser impreso
    ''' </summary>
    Public ReadOnly Property plDocumentoValido() As Boolean
        Get
            Return llDocumentoValido
        End Get
    End Property

    ''' <summary>
    ''' Constructor de la clase apartir de XML en para del documento fiscal
    ''' </summary>
    ''' <param name="lcContenidoXML">XML en formato String del documento fiscal o texto no fiscal a imprimir</param>
    Public Sub New(lcContenidoXML As String)
        Dim loDocumento As New Xml.XmlDocument
        ' With no resolver, external DTDs and entities named in the XML are not fetched during
        ' LoadXml.
        loDocumento.XmlResolver = Nothing

        ' Any failure ends here with the document marked invalid. That includes malformed XML and
        ' a field that does not convert, such as a non-numeric numero.
        Try
            loDocumento.LoadXml(lcContenidoXML)
            mCargarDesdeXml(loDocumento)
        Catch loExcepcion As Exception
            llDocumentoValido = False
        End Try
    End Sub

    ''' <summary>
    ''' Constructor de la clase apartir de XmlDocument del documento fiscal
    ''' </summary>
    ''' <param name="loDocumento">Objeto XmlDocument que contiene el XML para el documento fiscal o texto no fiscal a imprimir</param>
    Public Sub New(loDocumento As Xml.XmlDocument)
        ' Unlike the String overload, nothing is caught here, so a conversion failure inside
        ' mCargarDesdeXml reaches the caller.
        mCargarDesdeXml(loDocumento)
    End Sub

    ''' <summary>
    ''' Cargar documento desde XML y validar estructura
    ''' </summary>
    ''' <param name="loDocumento">Archivo XML para el documento a imprimir (en fiscal o texto no fiscal)</param>
    Private Sub mCargarDesdeXml(loDocumento As Xml.XmlDocument)
        loDocumentoInterno = New strDocumento
        ' The structure keeps the caller's XmlDocument itself, so the mGuardar* methods write into
        ' that same object.
        loDocumentoInterno.loDocumentoXml = loDocumento
        Dim loRaiz As Xml.XmlElement
        Dim loEncabezado As Xml.XmlElement
        Dim loDato As Xml.XmlElement
        Dim loAtributo As Xml.XmlAttribute

        loRaiz = loDocumento.SelectSingleNode("/documento_ipos")
        If loRaiz Is Nothing Then
            llDocumentoValido = False
            Return
        End If


        ' Only header fields come from encabezado. Renglones, descuento, recargo, formas_pago,
        ' textos, datos and parametros are looked up directly under documento_ipos.
        loEncabezado = loRaiz.SelectSingleNode("encabezado")
        If loEncabezado Is Nothing Then
            llDocumentoValido = False
            Return
        End If

        'Primero determinamos si todo esta completo
        loDato = loEncabezado.SelectSingleNode("tipo")
        If loDato Is Nothing Then
            llDocumentoValido = False
            Return
        End If

        loDocumentoInterno.pcTipo = loDato.InnerText

        ' A tipo outside these five loads only datos and parametros and is still marked valid.
        Select Case loDocumentoInterno.pcTipo

            Case "FACTURA", "DEVOLUCION", "NOTAENTREGA", "NOTADEBITO"

                'Extraemos datos de la cabecera
                loDato = loEncabezado.SelectSingleNode("documento")
                If loDato IsNot Nothing Then loDocumentoInterno.pcDocumento = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("tipo_documento")
                If loDato IsNot Nothing Then loDocumentoInterno.pcTipoDocumento = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("cod_cli")
                If loDato IsNot Nothing Then loDocumentoInterno.pcCodigoCliente = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("nom_cli")
                If loDato IsNot Nothing Then loDocumentoInterno.pcNombreCliente = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("rif")
                If loDato IsNot Nothing Then loDocumentoInterno.pcRifCliente = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("direccion")
                If loDato IsNot Nothing Then loDocumentoInterno.pcDireccionCliente = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("telefono")
                If loDato IsNot Nothing Then loDocumentoInterno.pcTelefonoCliente = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("cod_caj")
                If loDato IsNot Nothing Then loDocumentoInterno.pcCodigoCajero = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("nom_caj")
                If loDato IsNot Nothing Then loDocumentoInterno.pcNombreCajero = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("cod_ven")
                If loDato IsNot Nothing Then loDocumentoInterno.pcCodigoVendedor = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("nom_ven")
                If loDato IsNot Nothing Then loDocumentoInterno.pcNombreVendedor = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("comentario")
                If loDato IsNot Nothing Then loDocumentoInterno.pcComentario = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("barras")
                loDocumentoInterno.poBarras = New strBarras
                If loDato IsNot Nothing Then
                    ' imprimir must read "true" or "false". A missing attribute yields "", which
                    ' does not convert to Boolean and throws.
                    loDocumentoInterno.poBarras.plImprimir = loDato.GetAttribute("imprimir")
                    loDocumentoInterno.poBarras.pcTipo = loDato.GetAttribute("tipo")
                    loDocumentoInterno.poBarras.pcContenido = loDato.InnerText
                Else
                    loDocumentoInterno.poBarras.plImprimir = False
                    loDocumentoInterno.poBarras.pcTipo = ""
                    loDocumentoInterno.poBarras.pcContenido = ""
                End If

            Case "TEXTOPLANO"

                loDato = loEncabezado.SelectSingleNode("documento")
                If loDato IsNot Nothing Then loDocumentoInterno.pcDocumento = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("comentario")
                If loDato IsNot Nothing Then loDocumentoInterno.pcComentario = loDato.InnerText

                loDato = loEncabezado.SelectSingleNode("tipo_documento")
                If loDato IsNot Nothing Then loDocumentoInterno.pcTipoDocumento = loDato.InnerText

                'Obtenemos los textos a imprimir
                Dim loTextos As Xml.XmlNodeList = loRaiz.SelectNodes("textos/texto")
                ' A plain text document needs at least one textos/texto, otherwise it is invalid.
                If loTextos.Count = 0 Then
                    llDocumentoValido = False
                    Return
                End If

                loDocumentoInterno.paTextos = New List(Of String)
                For Each loTexto As Xml.XmlElement In loTextos
                    loDocumentoInterno.paTextos.Add(loTexto.InnerText)
                Next

        End Select


        'Extraemos el resto de los datos y validamos estructura y contenido

        If loDocumentoInterno.pcTipo = "FACTURA" OrElse loDocumentoInterno.pcTipo = "DEVOLUCION" OrElse loDocumentoInterno.pcTipo = "NOTAENTREGA" OrElse loDocumentoInterno.pcTipo = "NOTADEBITO" Then

            'Obtenemos todos los renglones
            Dim laRenglones As New List(Of strRenglonesDocumento)
            Dim loRenglones As Xml.XmlNodeList = loRaiz.SelectNodes("renglones/renglon")
            If loRenglones.Count = 0 Then
                llDocumentoValido = False
                Return
            End If

            ' Every renglon must carry all of these children, including comentario even when it is
            ' empty. One missing child invalidates the whole document.
            For Each loRenglon As Xml.XmlNode In loRenglones

                'Declaramos el strRenglonesDocumento que contendrá toda  la informacion de este renglon
                Dim loRenglonDocumento As New strRenglonesDocumento

                'Validar que cada elemento obligatorio del renglon exista
                'renglon
                loDato = loRenglon.SelectSingleNode("numero")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                ' numero must convert to Integer. The field is a String, so it holds the converted
                ' form, e.g. "007" is stored as "7".
                loRenglonDocumento.pnRenglon = CInt(loDato.InnerText)


                'cod_art
                loDato = loRenglon.SelectSingleNode("cod_art")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRenglonDocumento.pcCodigo = loDato.InnerText

                'nom_art
                loDato = loRenglon.SelectSingleNode("nom_art")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRenglonDocumento.pcNombre = loDato.InnerText

                'nom_cor
                loDato = loRenglon.SelectSingleNode("nom_cor")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRenglonDocumento.pcNombreCorto = loDato.InnerText

                'can_art
                loDato = loRenglon.SelectSingleNode("can_art")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                ' Quantity, price and tax percent are converted from text to Decimal. Empty or
                ' non-numeric text throws, which the String constructor turns into an invalid
                ' document.
                loRenglonDocumento.pnCantidad = loDato.InnerText

                'pre_art
                loDato = loRenglon.SelectSingleNode("precio")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRenglonDocumento.pnPrecio = loDato.InnerText

                'clave Impuesto
                loDato = loRenglon.SelectSingleNode("cod_imp")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRenglonDocumento.pnCodImpuesto = loDato.InnerText

                'por_imp
                loDato = loRenglon.SelectSingleNode("por_imp")
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRenglonDocumento.pnPorImpuesto = loDato.InnerText

                'comentario
                loDato = loRenglon.SelectSingleNode("comentario")
                Dim loComentario As New goDocumentoFiscal.strComentario
                If loDato Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loComentario.pcContenido = loDato.InnerText
                ' antes_de_subtotal is optional and defaults to False. When present, it must
                ' convert to Boolean.
                loAtributo = loDato.Attributes("antes_de_subtotal")
                If loAtributo IsNot Nothing Then loComentario.plImprimirAntes = loAtributo.Value.ToLower
                loRenglonDocumento.poComentario = loComentario

                'Fin de validación del renglon
                'Si por algun motivo el renglon no es valido saldríamos en el paso anterior


                laRenglones.Add(loRenglonDocumento)

            Next
            'Fin de lectura y validacion de renglones

            loDocumentoInterno.paRenglones = laRenglones

            'Extraemos el descuento
            loDato = loRaiz.SelectSingleNode("descuento")
            ' The descuento element is optional. When it is absent, poDescuento keeps zeros and
            ' plGlobal False. When it is present, all three attributes are required.
            If loDato IsNot Nothing Then
                Dim loDescuento As New strDescuentoRecargo
                'por_des
                loAtributo = loDato.Attributes("porcentaje")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loDescuento.pnPorcentaje = loAtributo.Value

                'mon_des
                loAtributo = loDato.Attributes("monto")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loDescuento.pnMonto = loAtributo.Value

                'glo_des
                loAtributo = loDato.Attributes("global")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loDescuento.plGlobal = loAtributo.Value.ToLower

                'Asigna
                loDocumentoInterno.poDescuento = loDescuento
            End If

            'Extraemos el recargo
            loDato = loRaiz.SelectSingleNode("recargo")
            ' Same rules as descuento.
            If loDato IsNot Nothing Then
                Dim loRecargo As New strDescuentoRecargo
                'por_rec
                loAtributo = loDato.Attributes("porcentaje")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRecargo.pnPorcentaje = loAtributo.Value

                'mon_rec
                loAtributo = loDato.Attributes("monto")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRecargo.pnMonto = loAtributo.Value

                'glo_rec
                loAtributo = loDato.Attributes("global")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loRecargo.plGlobal = loAtributo.Value.ToLower

                'Asigna
                loDocumentoInterno.poRecargo = loRecargo
            End If

            'Empieza extraer las formas de pago
            Dim laFormasPago As New List(Of strFormaPago)
            Dim loFormasPago As Xml.XmlNodeList = loRaiz.SelectNodes("formas_pago/forma_pago")
            ' At least one forma_pago is required for the four fiscal types.
            If loFormasPago.Count = 0 Then
                llDocumentoValido = False
                Return
            End If

            For Each loFormaPago As Xml.XmlNode In loFormasPago
                Dim loFormaPagoActual As New strFormaPago

                'Extrayendo Monto de la Forma de Pago
                'mon_fpg
                loFormaPagoActual.pnMonto = loFormaPago.InnerText

                'cod_fpg
                loAtributo = loFormaPago.Attributes("forma")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loFormaPagoActual.pcForma = loAtributo.Value

                'efe_tpv
                loAtributo = loFormaPago.Attributes("tipo")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loFormaPagoActual.pcTipo = loAtributo.Value

                'Totalizar
                loAtributo = loFormaPago.Attributes("totalizar")
                If loAtributo Is Nothing Then
                    llDocumentoValido = False
                    Return
                End If
                loFormaPagoActual.plTotalizar = loAtributo.Value.ToLower

                laFormasPago.Add(loFormaPagoActual)
            Next
            loDocumentoInterno.paFormasPago = laFormasPago

        End If

        'Obtenemos elementos datos del XML
        Dim loDatos As New Dictionary(Of String, String)
        ' Names are lowercased, and a dato without nombre is skipped. On a repeated name the first
        ' one wins, e.g. "Fiscal2_Numero"="7" followed by "fiscal2_numero"="8" keeps "7".
        Dim loElementoDatos As Xml.XmlNodeList = loRaiz.SelectNodes("datos/dato")
        For Each loDatoX As Xml.XmlNode In loElementoDatos

            loAtributo = loDatoX.Attributes("nombre")

            If loAtributo Is Nothing Then Continue For

            Dim lcDatoMin As String = loAtributo.Value.ToLower
            Dim lcValor As String = loDatoX.InnerText

            If Not loDatos.ContainsKey(lcDatoMin) Then
                loDatos.Add(lcDatoMin, lcValor)
            End If
        Next

        Dim loElementoDatosCabecera As Xml.XmlElement
        Dim loElementoDato As Xml.XmlElement

        ' Only the first datos element receives new entries. If none exists, one is appended to
        ' the root, so the /documento_ipos/datos XPath in the mGuardar* methods can reach the
        ' entries added below.
        loElementoDatosCabecera = loRaiz.SelectSingleNode("datos")
        If loElementoDatosCabecera Is Nothing Then
            loElementoDatosCabecera = loRaiz.AppendChild(loDocumentoInterno.loDocumentoXml.CreateElement("datos"))
        End If

        ' Ensures the four fiscal keys exist in paDatos. For each missing key, an empty dato
        ' element is also added so the later writes have a target.
        If Not loDatos.ContainsKey("fiscal1_impresora") Then
            loDatos.Add("fiscal1_impresora", "")
            loElementoDato = loDocumentoInterno.loDocumentoXml.CreateElement("dato")
            loElementoDato.SetAttribute("nombre", "fiscal1_impresora")
            loElementoDato.InnerText = ""
            loElementoDatosCabecera.AppendChild(loElementoDato)
        End If

        If Not loDatos.ContainsKey("fiscal2_numero") Then
            loDatos.Add("fiscal2_numero", "")
            loElementoDato = loDocumentoInterno.loDocumentoXml.CreateElement("dato")
            loElementoDato.SetAttribute("nombre", "fiscal2_numero")
            loElementoDato.InnerText = ""
            loElementoDatosCabecera.AppendChild(loElementoDato)
        End If

        If Not loDatos.ContainsKey("fiscal3_cierrez") Then
            loDatos.Add("fiscal3_cierrez", "")
            loElementoDato = loDocumentoInterno.loDocumentoXml.CreateElement("dato")
            loElementoDato.SetAttribute("nombre", "fiscal3_cierrez")
            loElementoDato.InnerText = ""
            loElementoDatosCabecera.AppendChild(loElementoDato)
        End If

        If Not loDatos.ContainsKey("fiscal4_fecha") Then
            loDatos.Add("fiscal4_fecha", "")
            loElementoDato = loDocumentoInterno.loDocumentoXml.CreateElement("dato")
            loElementoDato.SetAttribute("nombre", "fiscal4_fecha")
            loElementoDato.InnerText = ""
            loElementoDatosCabecera.AppendChild(loElementoDato)
        End If

        loDocumentoInterno.paDatos = loDatos

        'Obtenemos los parametros
        Dim loParametros As New Dictionary(Of String, String)
        Dim lcValorAtributo As String
        Dim loParametrosElements As Xml.XmlNodeList = loRaiz.SelectNodes("parametros/parametro")
        ' Same rules as datos: names are lowercased, nameless entries are skipped, and the first
        ' duplicate wins.
        For Each loParametroXml As Xml.XmlNode In loParametrosElements

            loAtributo = loParametroXml.Attributes("nombre")
            If loAtributo Is Nothing Then Continue For
            lcValorAtributo = loAtributo.Value.ToLower

            If Not loParametros.ContainsKey(lcValorAtributo) Then
                loParametros.Add(lcValorAtributo, loParametroXml.InnerText)
            End If
        Next
        loDocumentoInterno.paParametros = loParametros


        'Obtenemos Activar IGTF
        Dim llActivarIGTF As Boolean = False
        ' Boolean.TryParse accepts "true" or "false" in any case, with surrounding spaces.
        ' Anything else, or no such parametro, leaves IGTF off.
        If loParametros.ContainsKey("plActivarIGTF".ToLower) Then Boolean.TryParse(loParametros("plActivarIGTF".ToLower), llActivarIGTF)
        loDocumentoInterno.plActivarIGTF = llActivarIGTF

        ' Reached only when every required part above was present and converted.
        llDocumentoValido = True
    End Sub

    ''' <summary>
    ''' Estructure que contiene toda la información del documento
    ''' </summary>
    Public Structure strDocumento
        Public loDocumentoXml As Xml.XmlDocument
        Public pcTipo As String
        Public pcDocumento As String
        Public pcTipoDocumento As String
        Public pcCodigoCliente As String
        Public pcNombreCliente As String
        Public pcRifCliente As String
        Public pcDireccionCliente As String
        Public pcTelefonoCliente As String
        Public pcCodigoVendedor As String
        Public pcNombreVendedor As String
        Public pcCodigoCajero As String
        Public pcNombreCajero As String
        Public pcComentario As String
        Public poBarras As strBarras
        Public poDescuento As strDescuentoRecargo
        Public poRecargo As strDescuentoRecargo
        Public paFormasPago As List(Of strFormaPago)
        Public paRenglones As List(Of strRenglonesDocumento)
        Public paDatos As Dictionary(Of String, String)
        Public paParametros As Dictionary(Of String, String)
        Public paTextos As List(Of String)

        Public plActivarIGTF As Boolean

        ' nombre in lowercase for the XPath lookups, as mCargarDesdeXml lowercases it.
        Private Const KC_NOMBRE_EN_MINUSCULAS As String = "translate(@nombre,'ABCDEFGHIJKLMNOPQRSTUVWXYZ','abcdefghijklmnopqrstuvwxyz')"

        ''' <summary>
        ''' Guardar el Nombre de la impresora fiscal donde se imprime el documento
        ''' </summary>
        ''' <param name="lcImpresoraFiscal">Nombre de la impresora fiscal</param>
        Public Sub mGuardarImpresoraFiscal(lcImpresoraFiscal As String)
            ' paDatos is changed before the XML element is looked up.
            paDatos("fiscal1_impresora") = lcImpresoraFiscal

            Dim loElement As Xml.XmlElement
            ' The XPath compares nombre in lowercase, as loading does, and takes the first match,
            ' so a dato loaded as "Fiscal1_Impresora" is the one written. Its former content is
            ' removed and the value goes in as a CDATA section, so saving "A" and then "B" reads
            ' back as "B", as in paDatos.
            loElement = loDocumentoXml.SelectSingleNode("/documento_ipos/datos/dato[" & KC_NOMBRE_EN_MINUSCULAS & "=""fiscal1_impresora""]")

            'El siguiente codigo sucio es porque el Innertext y SelectSingleNode de Xml.XmlElement, afecta a todos los elementos de ese nombre, lo que en una impresora Epson borra los especificos de las demas impresoras
            loElement.IsEmpty = True
            loElement.AppendChild(loDocumentoXml.CreateCDataSection(lcImpresoraFiscal))

        End Sub

        ''' <summary>
        ''' Guardar el número fiscal del documento
        ''' </summary>
        ''' <param name="lcNumeroFiscal">Número fiscal del documento</param>
        Public Sub mGuardarNumeroFiscal(lcNumeroFiscal As String)
            paDatos("fiscal2_numero") = lcNumeroFiscal

            Dim loElement As Xml.XmlElement
            ' Same lookup and write rules as mGuardarImpresoraFiscal.
            loElement = loDocumentoXml.SelectSingleNode("/documento_ipos/datos/dato[" & KC_NOMBRE_EN_MINUSCULAS & "=""fiscal2_numero""]")

            'El siguiente codigo sucio es porque el Innertext y SelectSingleNode de Xml.XmlElement, afecta a todos los elementos de ese nombre, lo que en una impresora Epson borra los especificos de las demas impresoras
            loElement.IsEmpty = True
            loElement.AppendChild(loDocumentoXml.CreateCDataSection(lcNumeroFiscal))
        End Sub

        ''' <summary>
        ''' Guardar el número de cierre Z del documento
        ''' </summary>
        ''' <param name="lcCierreZFiscal">Número de cierre Z del documento</param>
        Public Sub mGuardarCierreZFiscal(lcCierreZFiscal As String)
            paDatos("fiscal3_cierrez") = lcCierreZFiscal

            Dim loElement As Xml.XmlElement
            ' Same lookup and write rules as mGuardarImpresoraFiscal.
            loElement = loDocumentoXml.SelectSingleNode("/documento_ipos/datos/dato[" & KC_NOMBRE_EN_MINUSCULAS & "=""fiscal3_cierrez""]")

            'El siguiente codigo sucio es porque el Innertext y SelectSingleNode de Xml.XmlElement, afecta a todos los elementos de ese nombre, lo que en una impresora Epson borra los especificos de las demas impresoras
            loElement.IsEmpty = True
            loElement.AppendChild(loDocumentoXml.CreateCDataSection(lcCierreZFiscal))
        End Sub

        ''' <summary>
        ''' Guardar la fecha de emisión del documento
        ''' </summary>
        ''' <param name="lcFechaFiscal">fecha de emision del documento</param>
        Public Sub mGuardarFechaFiscal(lcFechaFiscal As String)
            paDatos("fiscal4_fecha") = lcFechaFiscal

            Dim loElement As Xml.XmlElement
            ' Same lookup and write rules as mGuardarImpresoraFiscal.
            loElement = loDocumentoXml.SelectSingleNode("/documento_ipos/datos/dato[" & KC_NOMBRE_EN_MINUSCULAS & "=""fiscal4_fecha""]")

            'El siguiente codigo sucio es porque el Innertext y SelectSingleNode de Xml.XmlElement, afecta a todos los elementos de ese nombre, lo que en una impresora Epson borra los especificos de las demas impresoras
            loElement.IsEmpty = True
            loElement.AppendChild(loDocumentoXml.CreateCDataSection(lcFechaFiscal))
        End Sub

        ''' <summary>
        ''' Extraer el valor de un parámetro del documento 
        ''' </summary>
        ''' <param name="lcNombreParametro">Nombre del parámetro</param>
        ''' <param name="lcTipo">Tipo de dato del parámetro (String, Integer, Decimal, Boolean)</param>
        ''' <returns>Valor del parámtero en formato String </returns>
        Public Function mParametro(lcNombreParametro As String, lcTipo As String) As String
            ' Every result is text. The Boolean branch gives "True" or "False", and the Integer
            ' and Decimal branches give digits. A missing parametro gives "", "False", "0" or "0"
            ' by type.
            If paParametros.ContainsKey(lcNombreParametro.ToLower) Then
                Dim lcParametro As String = paParametros(lcNombreParametro.ToLower)
                ' lcTipo is matched case-sensitively, so "string" or any other spelling falls to
                ' Case Else and returns the raw text.
                Select Case lcTipo
                    Case "String"
                        Return lcParametro
                    Case "Boolean"
                        ' Only "true" in any case counts, so "1" or "yes" give "False".
                        If Not String.IsNullOrEmpty(lcParametro) AndAlso lcParametro.ToLower = "true" Then
                            Return True
                        Else
                            Return False
                        End If
                    Case "Integer"
                        ' A digit string beyond Integer range, e.g. "3000000000", passes the
                        ' pattern and then throws OverflowException in CInt.
                        If Not String.IsNullOrEmpty(lcParametro) AndAlso reEntero.IsMatch(lcParametro.Trim) Then
                            Return CInt(lcParametro)
                        Else
                            Return 0
                        End If
                    Case "Decimal"
                        ' Text that fails the pattern, such as "-1" or "1,5", gives "0" instead of
                        ' an error.
                        If Not String.IsNullOrEmpty(lcParametro) AndAlso reDecimal.IsMatch(lcParametro.Trim) Then
                            Return Decimal.Parse(lcParametro, Globalization.CultureInfo.InvariantCulture)
                        Else
                            Return 0D
                        End If
                    Case Else
                        Return paParametros(lcNombreParametro.ToLower)
                End Select
            Else
                Select Case lcTipo
                    Case "String"
                        Return ""
                    Case "Boolean"
                        Return False
                    Case "Integer"
                        Return 0
                    Case "Decimal"
                        Return 0D
                    Case Else
                        Return ""
                End Select

            End If
        End Function

        ''' <summary>
        ''' Same conversion rules as mParametro, applied to paDatos. After a successful load the
        ''' four fiscal keys are always present, empty until written. On an invalid document paDatos
        ''' may be Nothing.
        ''' </summary>
        Public Function mDato(lcNombreDato As String, lcTipo As String) As String
            If paDatos.ContainsKey(lcNombreDato.ToLower) Then
                Dim lcDato As String = paDatos(lcNombreDato.ToLower)
                Select Case lcTipo
                    Case "String"
                        Return lcDato
                    Case "Boolean"
                        If Not String.IsNullOrEmpty(lcDato) AndAlso lcDato.ToLower = "true" Then
                            Return True
                        Else
                            Return False
                        End If
                    Case "Integer"
                        If Not String.IsNullOrEmpty(lcDato) AndAlso reEntero.IsMatch(lcDato.Trim) Then
                            Return CInt(lcDato)
                        Else
                            Return 0
                        End If
                    Case "Decimal"
                        If Not String.IsNullOrEmpty(lcDato) AndAlso reDecimal.IsMatch(lcDato.Trim) Then
                            Return Decimal.Parse(lcDato, Globalization.CultureInfo.InvariantCulture)
                        Else
                            Return 0D
                        End If
                    Case Else
                        Return paDatos(lcNombreDato.ToLower)
                End Select
            Else
                Select Case lcTipo
                    Case "String"
                        Return ""
                    Case "Boolean"
                        Return False
                    Case "Integer"
                        Return 0
                    Case "Decimal"
                        Return 0D
                    Case Else
                        Return ""
                End Select

            End If
        End Function

    End Structure

    Public Structure strBarras
        Public plImprimir As Boolean
        Public pcTipo As String
        Public pcContenido As String
    End Structure

    Public Structure strComentario
        Public plImprimirAntes As Boolean
        Public pcContenido As String
    End Structure

    Public Structure strDescuentoRecargo
        Public plGlobal As Boolean
        Public pnPorcentaje As Decimal
        Public pnMonto As Decimal
    End Structure

    Public Structure strFormaPago
        Public pcForma As String
        Public pcTipo As String
        Public plTotalizar As Boolean
        Public pnMonto As Decimal
    End Structure

    Public Structure strRenglonesDocumento
        Public pnRenglon As String
        Public pcCodigo As String
        Public pcNombre As String
        Public pcNombreCorto As String
        Public pnCantidad As Decimal
        Public pnPrecio As Decimal
        Public pnCodImpuesto As String
        Public pnPorImpuesto As Decimal
        Public poComentario As strComentario

    End Structure


End Class
