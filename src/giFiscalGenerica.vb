''' <summary>
''' Declares the contract that every fiscal printer driver in the program implements, so callers can
''' work with any model through one type. Read-only flags report whether the model supports an
''' operation and whether a document is currently open. Methods are grouped by document type:
''' non-fiscal text, fiscal invoice (FF), credit note (NC), debit note (ND), X and Z closing
''' reports, reprints, and device utilities. Most operations receive their inputs through a
''' Dictionary(Of String, Object) passed ByRef instead of typed arguments. In goLanzador the driver
''' is created from a model string, connected with mConectarImpresora, and only then given a price
''' format.
''' </summary>
Public Interface giFiscalGenerica

    ''' <summary>
    ''' Only KN_Ninguna has an explicit value; the rest count up from it, so KN_Bixolon is 0,
    ''' KN_Bixolon_XML 1, KN_Dascom 2, KN_HKA 3 and KN_DascomT1125 4. mCargarImpresora in goLanzador
    ''' chooses a driver by model string, not by this enum.
    ''' </summary>
    Enum enuModeloImpresora As Integer
        KN_Ninguna = -1
        KN_Bixolon
        KN_Bixolon_XML
        KN_Dascom
        KN_HKA
        KN_DascomT1125
    End Enum

    ''' <summary>
    ''' Read-write port name, separate from the port argument that mConectarImpresora takes.
    ''' </summary>
    Property pcPuertoImpresora() As String
    ReadOnly Property plAlgunDocumentoAbierto() As Boolean
    ''' <summary>
    ''' This is the only flag here with a setter, so callers as well as the driver can change it.
    ''' </summary>
    Property plComandoValido() As Boolean
    ReadOnly Property plConexionAbierta() As Boolean

    'Documento No Fiscal (Parámetros Iniciales)
    ReadOnly Property plPermiteDocumentoNoFiscal() As Boolean
    ReadOnly Property plDocumentoNoFiscalAbierto() As Boolean

    'Factura Fiscal (parámetros iniciales)
    ReadOnly Property plPermiteFacturaFiscal() As Boolean
    ReadOnly Property plFacturaFiscalAbierta() As Boolean
    ReadOnly Property plPermiteComentarioArticuloFF() As Boolean
    ReadOnly Property plPermiteEliminarArticuloFF() As Boolean
    ReadOnly Property plPermiteSubTotalFF() As Boolean
    ReadOnly Property plPermitePagoParcialFF() As Boolean
    ReadOnly Property plPermiteDescuentoGlobalFF() As Boolean
    ReadOnly Property plPermiteRecargoGlobalFF() As Boolean

    'Nota de Débito (parámetros iniciales)
    ReadOnly Property plPermiteNotaDeDebito() As Boolean
    ReadOnly Property plNotaDeDebitoAbierta() As Boolean
    ReadOnly Property plPermiteComentarioArticuloND() As Boolean
    ReadOnly Property plPermiteSubTotalND() As Boolean
    ReadOnly Property plPermitePagoParcialND() As Boolean
    ReadOnly Property plPermiteDescuentoGlobalND() As Boolean
    ReadOnly Property plPermiteRecargoGlobalND() As Boolean

    'Nota de Crédito (parámetros iniciales)
    ReadOnly Property plPermiteNotaDeCredito() As Boolean
    ReadOnly Property plNotaDeCreditoAbierta() As Boolean
    ReadOnly Property plPermiteComentarioArticuloNC() As Boolean
    ReadOnly Property plPermiteSubTotalNC() As Boolean
    ReadOnly Property plPermitePagoParcialNC() As Boolean
    ReadOnly Property plPermiteDescuentoGlobalNC() As Boolean
    ReadOnly Property plPermiteRecargoGlobalNC() As Boolean

    'Reportes Cierre Z
    ReadOnly Property plPermiteLeerCierreX() As Boolean
    ReadOnly Property plPermiteLeerCierreZ() As Boolean
    ReadOnly Property plPermiteImprimirReporteFechaCierreX() As Boolean
    ReadOnly Property plPermiteImprimirReporteFechaCierreZ() As Boolean
    ReadOnly Property plPermiteLeerReporteFechaCierreX() As Boolean
    ReadOnly Property plPermiteLeerReporteFechaCierreZ() As Boolean
    ReadOnly Property plPermiteImprimirReporteNumeroCierreX() As Boolean
    ReadOnly Property plPermiteImprimirReporteNumeroCierreZ() As Boolean
    ReadOnly Property plPermiteLeerReporteNumeroCierreX() As Boolean
    ReadOnly Property plPermiteLeerReporteNumeroCierreZ() As Boolean

    'Reimpresión
    ReadOnly Property plPermiteReimprimirFacturaFiscal() As Boolean
    ReadOnly Property plPermiteReimprimirNotaCredito() As Boolean
    ReadOnly Property plPermiteReimprimirDocumentoNoFiscal() As Boolean
    ReadOnly Property plPermiteReimprimirCierreX() As Boolean
    ReadOnly Property plPermiteReimprimirCierreZ() As Boolean
    ReadOnly Property plPermiteReimprimirReporteCierre() As Boolean

    'Documento No Fiscal (Métodos Básicos)
    Sub mAbrirDocumentoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object))
    Sub mImprimirTextoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object))
    Sub mCerrarDocumentoNoFiscal(lcTextoNoFiscal As String, ByRef loParametros As Dictionary(Of String, Object))
    ''' <summary>
    ''' Returns the result as a String rather than a number, so a caller that needs arithmetic on it
    ''' has to convert it.
    ''' </summary>
    Function mObtenerUltimoDocumentoNoFiscal(ByRef loParametros As Dictionary(Of String, Object)) As String

    'Factura Fiscal (Métodos Básicos)
    Function mImprimirFacturaFiscal(ByRef loFactura As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean
    ''' <summary>
    ''' Because every dictionary parameter is ByRef, an implementation may replace the caller's
    ''' dictionary instance, not only change its entries, so callers should read results from the
    ''' variable they passed in.
    ''' </summary>
    Sub mAbrirFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object))
    Sub mRegistrarArticuloFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAnularUltimoArticuloFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mEliminarArticuloFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAnularFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object))
    Sub mImprimirSubTotalFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarPagoParcialFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarPagoTotalFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mCerrarFacturaFiscal(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarDescuentoFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarRecargoFF(ByRef loParametros As Dictionary(Of String, Object))
    Sub mImprimirBarrasPieFF(ByRef loParametros As Dictionary(Of String, Object))
    Function mObtenerUltimaFactura(ByRef loParametros As Dictionary(Of String, Object)) As String

    'Nota de Crédito (Métodos Básicos)
    Function mImprimirDevolucionFiscal(ByRef loDevolucion As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean
    Sub mAbrirNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object))
    Sub mRegistrarArticuloNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAnularUltimoArticuloNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mEliminarArticuloNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAnularNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object))
    Sub mImprimirSubTotalNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarPagoParcialNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarPagoTotalNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mCerrarNotaDeCredito(ByRef loParametros As Dictionary(Of String, Object))
    ''' <summary>
    ''' Takes no parameters, so whatever error text it returns has to come from the driver instance.
    ''' </summary>
    Function mObtenerMensajeError() As String
    Sub mAplicarDescuentoNC(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarRecargoNC(ByRef loParametros As Dictionary(Of String, Object))
    Function mObtenerUltimaNotaCredito(ByRef loParametros As Dictionary(Of String, Object)) As String

    'Nota de Débito (Métodos Básicos)
    Function mImprimirNDBFiscal(ByRef loDebito As goDocumentoFiscal, ByRef lcMensaje As String) As Boolean
    Sub mAbrirNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object))
    Sub mRegistrarArticuloND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAnularUltimoArticuloND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mEliminarArticuloND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAnularNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object))
    Sub mImprimirSubTotalND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarPagoParcialND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarPagoTotalND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mCerrarNotaDeDebito(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarDescuentoND(ByRef loParametros As Dictionary(Of String, Object))
    Sub mAplicarRecargoND(ByRef loParametros As Dictionary(Of String, Object))
    Function mObtenerUltimaNotaDebito(ByRef loParametros As Dictionary(Of String, Object)) As String

    'Reportes X y Z (Métodos Básicos)
    Sub mImprimirCierreX(ByRef loParametros As Dictionary(Of String, Object))
    Sub mImprimirCierreZ(ByRef loParametros As Dictionary(Of String, Object))
    Function mObtenerReporteFacturasFecha(ByRef loParametros As Dictionary(Of String, Object)) As String
    Function mObtenerReporteNotasCreditoFecha(ByRef loParametros As Dictionary(Of String, Object)) As String
    Function mObtenerReporteDNFFecha(ByRef loParametros As Dictionary(Of String, Object)) As String
    Function mObtenerReporteCierresZFecha(ByRef loParametros As Dictionary(Of String, Object)) As String
    ''' <summary>
    ''' These four report printers take no arguments, unlike the mObtenerReporte functions above,
    ''' which read their options from the dictionary and return text.
    ''' </summary>
    Sub mImprimirReporteFechaCierreX()
    Sub mImprimirReporteFechaCierreZ()
    Sub mImprimirReporteNumeroCierreX()
    Sub mImprimirReporteNumeroCierreZ()
    Function mObtenerUltimoCierreDia(ByRef loParametros As Dictionary(Of String, Object)) As String
    ''' <summary>
    ''' Returns a structured goDatosCierre, unlike mObtenerUltimoCierreDia, which returns a String.
    ''' </summary>
    Function mLeerUltimoCierreDia() As goDatosCierre
    ''' <summary>
    ''' The Z number is passed as a String, not an Integer.
    ''' </summary>
    Function mLeerCierreDiaPorNumero(lcNumeroCierreZ As String) As goDatosCierre

    'Reimpresión (Métodos Básicos)
    Sub mReimprimirFacturaFiscalFecha(ByRef loParametros As Dictionary(Of String, Object))
    Sub mReimprimirFacturaFiscalNumero(ByRef loParametros As Dictionary(Of String, Object))
    Sub mReimprimirNotaDeCreditoFecha(ByRef loParametros As Dictionary(Of String, Object))
    Sub mReimprimirNotaDeCreditoNumero(ByRef loParametros As Dictionary(Of String, Object))
    Sub mReimprimirDocumentoNoFiscalFecha()
    Sub mReimprimirDocumentoNoFiscalNumero()
    Sub mReimprimirCierreXFecha()
    Sub mReimprimirCierreXNumero()
    Sub mReimprimirCierreZFecha()
    Sub mReimprimirCierreZNumero()
    Sub mReimprimirReporteCierreFecha()
    Sub mReimprimirReporteCierreNumero()

    'Métodos Miscelaneos
    Sub mAvanzarPapel(lnNumeroLineas As Integer)
    Sub mCortarPapel()
    Sub mAbrirGaveta(lnNumeroGaveta As Integer)

    Function mObtenerSerialImpresora(ByRef loParametros As Dictionary(Of String, Object)) As String
    ''' <summary>
    ''' The date comes back as a DateTime value.
    ''' </summary>
    Function mObtenerFechaImpresora(ByRef loParametros As Dictionary(Of String, Object)) As DateTime
    Sub mResetearImpresora(ByRef loParametros As Dictionary(Of String, Object))
    ''' <summary>
    ''' goLanzador calls this only after mConectarImpresora has returned True.
    ''' </summary>
    Sub mCofigurarFormatoPrecio(lcFormatoPrecio As String)
    ''' <summary>
    ''' The set of allowed characters is optional, and the result comes back as a new String.
    ''' </summary>
    Function mValidarCaracteresAdmitidos(lcCadena As String, Optional lcCaracteresAdmitidos As String = "") As String
    ''' <summary>
    ''' goLanzador treats both a False result and a thrown exception from this call as a failed
    ''' connection and discards the driver.
    ''' </summary>
    Function mConectarImpresora(lcPuerto As String) As Boolean
    Function mConectarImpresoraAuto() As Boolean
    Sub mDesconectarImpresora()
    ''' <summary>
    ''' Returns the rates as a Decimal array.
    ''' </summary>
    Function mObtenerImpuestosRegistrados() As Decimal()

End Interface
