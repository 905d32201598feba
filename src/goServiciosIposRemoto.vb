''' <summary>
''' Calls one SOAP web method at the URL given to the constructor, sending nine strings and
''' returning the service's reply as text. The call is delegated to SoapHttpClientProtocol.Invoke,
''' which finds this method by name and serializes its parameters in order.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="wbsServicioExternoIPOS_SOAP", _
 ConformsTo:=System.Web.Services.WsiProfiles.BasicProfile1_1, _
 [Namespace]:="https://erp.example/")> _
Public Class goServiciosIposRemoto
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    <Global.System.Reflection.Obfuscation(Exclude:=True)> _
    <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://erp.example/mActualizarDatosFiscalesRemotosTORNENIA", RequestNamespace:="https://erp.example/", ResponseNamespace:="https://erp.example/", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function mActualizarDatosFiscalesRemotosTORNENIA(ByVal lcSeguridad As String, ByVal lcTipoActualizacion As String, ByVal lcTipoDocumento As String, ByVal lcDocumento As String, ByVal lcDocumentoAdicional As String, ByVal lcImpresoraFiscal As String, ByVal lcNumeroFiscal As String, ByVal lcCierreZFiscal As String, ByVal lcFechaFiscal As String) As String
        ' The order of these Add calls must match the method's parameter order, since Invoke
        ' serializes the array by position.
        Dim laParametros As New ArrayList()
        laParametros.Add(lcSeguridad)
        laParametros.Add(lcTipoActualizacion)
        laParametros.Add(lcTipoDocumento)
        laParametros.Add(lcDocumento)
        laParametros.Add(lcDocumentoAdicional)
        laParametros.Add(lcImpresoraFiscal)
        laParametros.Add(lcNumeroFiscal)
        laParametros.Add(lcCierreZFiscal)
        laParametros.Add(lcFechaFiscal)

        Dim results() As Object
        Try
            results = Me.Invoke("mActualizarDatosFiscalesRemotosTORNENIA", laParametros.ToArray())
        Catch loExcepcion As Exception
            ' Any failure returns the exception message through the same String result as a normal
            ' reply.
            Return loExcepcion.Message
        End Try

        ' The first element of results holds the web method's return value.
        Return results(0).ToString()
    End Function

    Public Sub New(ByVal lcUrlServicio As Object)
        MyBase.New()
        Me.Url = CStr(lcUrlServicio)
    End Sub
End Class
