''' <summary>
''' Holds the figures of one closure as plain public fields: header data, gross amounts per payment
''' type, invoice and credit note totals with their last numbers, and discounts. mLimpiar resets
''' every field, the constructor resets and then sets the type, and mCargarDatosCierreZ_DUMMY fills
''' fixed values; nothing here computes a total.
''' </summary>
Public Class goDatosCierre

    Public pcTipo As String
    Public pdFecha As Date
    Public pcDocumento As String
    Public pcImpresora As String

    Public pnBrutoEfectivo As Decimal
    Public pnBrutoTarjeta As Decimal
    Public pnBrutoCheque As Decimal

    Public pnFactura_Exento As Decimal
    Public pnFactura_Iva As Decimal
    Public pnFactura_Cantidad As Integer
    Public pcFactura_Ultima As String

    Public pnNcr_Bruto As Decimal
    Public pnNcr_Exento As Decimal
    Public pnNcr_Iva As Decimal
    Public pnNcr_Cantidad As Integer
    Public pcNcr_Ultima As String


    Public pnDescuento As Decimal
    Public pnIvaDescuento As Decimal


    ''' <summary>
    ''' Every field is assigned except pnFactura_Exento and pnNcr_Exento, which keep their current
    ''' values.
    ''' </summary>
    Public Sub mCargarDatosCierreZ_DUMMY()

        pcTipo = "Fiscal"
        pdFecha = #4/27/2011 4:06:44 PM#
        pcDocumento = "0191"
        pcImpresora = "Z1B8005763"

        pnBrutoEfectivo = 1845.22D
        pnBrutoTarjeta = 1322.50D
        pnBrutoCheque = 4200.00D

        pnFactura_Iva = 844.13D
        pnFactura_Cantidad = 14
        pcFactura_Ultima = "00022453"

        pnNcr_Bruto = 325.15D
        pnNcr_Iva = 39.02D
        pnNcr_Cantidad = 2
        pcNcr_Ultima = "00000249"

        pnDescuento = 140.00D
        pnIvaDescuento = 16.80D

    End Sub

    Public Sub mLimpiar()

        pcTipo = ""
        ' Assigning Nothing sets the date to its default value and the numeric fields to zero.
        pdFecha = Nothing
        pcDocumento = ""
        pcImpresora = ""

        pnBrutoEfectivo = Nothing
        pnBrutoTarjeta = Nothing
        pnBrutoCheque = Nothing

        pnFactura_Exento = Nothing
        pnFactura_Iva = Nothing
        pnFactura_Cantidad = Nothing
        ' The last-number fields reset to "0" rather than to an empty string.
        pcFactura_Ultima = "0"

        pnNcr_Bruto = Nothing
        pnNcr_Exento = Nothing
        pnNcr_Iva = Nothing
        pnNcr_Cantidad = Nothing
        pcNcr_Ultima = "0"

        pnDescuento = Nothing
        pnIvaDescuento = Nothing

    End Sub

    Public Sub New()

        pcTipo = ""
        pcDocumento = ""
        pcImpresora = ""
        pcFactura_Ultima = "0"
        pcNcr_Ultima = "0"

        ' mLimpiar overwrites the strings just set and empties pcTipo, so "Fiscal" is assigned
        ' after it; calling mLimpiar later leaves pcTipo empty.
        mLimpiar()

        pcTipo = "Fiscal"

    End Sub


End Class
