' Stand-in del servicio web SOAP del ERP (mActualizarDatosFiscalesRemotosTORNENIA), para pruebas y ensayos.
' Uso: mono ErpServicio.exe <puerto> [archivo_registro]
Imports System.Net
Imports System.Text
Imports System.Xml

Module goErpServicio
    Private Const lcEspacio As String = "https://erp.example/"
    Private Const lcMetodo As String = "mActualizarDatosFiscalesRemotosTORNENIA"
    Private ReadOnly laCampos() As String = {"lcSeguridad", "lcTipoActualizacion", "lcTipoDocumento", "lcDocumento", "lcDocumentoAdicional", "lcImpresoraFiscal", "lcNumeroFiscal", "lcCierreZFiscal", "lcFechaFiscal"}

    Function Main(laArgumentos() As String) As Integer
        If laArgumentos.Length < 1 Then
            Console.WriteLine("Uso: ErpServicio.exe <puerto> [archivo_registro]")
            Return 1
        End If
        Dim lcRegistro As String = If(laArgumentos.Length > 1, laArgumentos(1), "erp_llamadas.txt")
        Dim loEscucha As New HttpListener()
        loEscucha.Prefixes.Add("http://127.0.0.1:" & CInt(laArgumentos(0)) & "/")
        loEscucha.Start()
        Console.WriteLine("ErpServicio escuchando en http://127.0.0.1:" & laArgumentos(0) & "/ registro: " & Path.GetFullPath(lcRegistro))
        Do
            Dim loContexto As HttpListenerContext = loEscucha.GetContext()
            Try
                mAtender(loContexto, lcRegistro)
            Catch loError As Exception
                Console.WriteLine("Error: " & loError.Message)
            End Try
        Loop
    End Function

    Private Sub mAtender(loContexto As HttpListenerContext, lcRegistro As String)
        Dim lcCuerpo As String
        Using loLector As New StreamReader(loContexto.Request.InputStream, Encoding.UTF8)
            lcCuerpo = loLector.ReadToEnd()
        End Using
        Dim loMetodo As XmlElement = Nothing
        If loContexto.Request.HttpMethod = "POST" Then
            Try
                Dim loDocumento As New XmlDocument()
                loDocumento.LoadXml(lcCuerpo)
                Dim loNombres As New XmlNamespaceManager(loDocumento.NameTable)
                loNombres.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
                loNombres.AddNamespace("e", lcEspacio)
                loMetodo = loDocumento.SelectSingleNode("/s:Envelope/s:Body/e:" & lcMetodo, loNombres)
            Catch loError As XmlException
            End Try
        End If
        If loMetodo Is Nothing Then
            Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & loContexto.Request.HttpMethod & " rechazado: no es un sobre SOAP de " & lcMetodo)
            mResponder(loContexto, 500, "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>Solicitud no reconocida: se espera un sobre SOAP 1.1 con " & lcMetodo & "</faultstring></soap:Fault>")
            Return
        End If

        Dim laValores As New Dictionary(Of String, String)
        Dim loBloque As New StringBuilder()
        loBloque.AppendLine("=== " & Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & lcMetodo)
        For Each lcCampo As String In laCampos
            Dim loNodo As XmlElement = loMetodo.Item(lcCampo, lcEspacio)
            laValores(lcCampo) = If(loNodo Is Nothing, "", loNodo.InnerText)
            loBloque.AppendLine(lcCampo & " = " & laValores(lcCampo))
        Next

        Dim lcResultado As String = "OK"
        If laValores("lcTipoActualizacion") = "" OrElse laValores("lcTipoDocumento") = "" OrElse laValores("lcDocumento") = "" Then
            lcResultado = "ERROR: faltan datos del documento"
        ElseIf laValores("lcImpresoraFiscal") = "" OrElse laValores("lcNumeroFiscal") = "" OrElse laValores("lcCierreZFiscal") = "" OrElse laValores("lcFechaFiscal") = "" Then
            lcResultado = "ERROR: faltan datos fiscales"
        End If
        loBloque.AppendLine("Resultado = " & lcResultado)
        loBloque.AppendLine()
        File.AppendAllText(lcRegistro, loBloque.ToString(), New UTF8Encoding(False))
        Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & lcMetodo & " " & laValores("lcTipoDocumento") & " " & laValores("lcDocumento") & " fiscal " & laValores("lcNumeroFiscal") & " -> " & lcResultado)

        mResponder(loContexto, 200, "<" & lcMetodo & "Response xmlns=""" & lcEspacio & """><" & lcMetodo & "Result>" & _
                   Global.System.Security.SecurityElement.Escape(lcResultado) & "</" & lcMetodo & "Result></" & lcMetodo & "Response>")
    End Sub

    Private Sub mResponder(loContexto As HttpListenerContext, lnEstado As Integer, lcContenido As String)
        Dim laBytes() As Byte = New UTF8Encoding(False).GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">" & _
            "<soap:Body>" & lcContenido & "</soap:Body></soap:Envelope>")
        loContexto.Response.StatusCode = lnEstado
        loContexto.Response.ContentType = "text/xml; charset=utf-8"
        loContexto.Response.ContentLength64 = laBytes.Length
        loContexto.Response.OutputStream.Write(laBytes, 0, laBytes.Length)
        loContexto.Response.OutputStream.Close()
    End Sub
End Module
