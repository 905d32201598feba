' Stand-in for the fiscal printer's vendor library (TfhkaNet): one simulated printer per port name.
Imports System.Globalization

Namespace TfhkaNet.IF.VE
    Partial Public Class Tfhka
        ''' <summary>Memory of the printer on the open port; Nothing while the port is closed.</summary>
        Private loMemoria As Memoria
        ''' <summary>Error of the last refused command (0 none), answered by GetPrinterStatus.</summary>
        Private lnCodigoError As Integer
        Private lcDescripcionError As String = ""
        ''' <summary>Invoice item prefixes by tax index (exempt, rate 1, 2, 3); the same character + 128 removes an item.</summary>
        Private Const KC_TASAS As String = " !""#"
        Private Const KN_ANCHO As Integer = 40
        Private Shared ReadOnly loCultura As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' Always returns True after loading or creating the port's memory file, without opening
        ''' any serial port. The real library opens the named port and can report a failure with
        ''' False.
        ''' </summary>
        Public Function OpenFpCtrl(lcPuerto As String) As Boolean
            loMemoria = Memoria.mCargar(lcPuerto)
            Return True
        End Function
        Public Function CloseFpCtrl() As Boolean
            loMemoria = Nothing
            Return True
        End Function
        Public ReadOnly Property StatusPort As Boolean
            Get
                Return loMemoria IsNot Nothing
            End Get
        End Property
        ''' <summary>
        ''' Returns True whenever a port's memory is loaded, and nothing is sent to a device. The
        ''' real library asks the printer itself whether it answers.
        ''' </summary>
        Public Function CheckFPrinter() As Boolean
            Return loMemoria IsNot Nothing
        End Function
        Public Function SendCmd(lcComando As String) As Boolean
            Dim llResultado As Boolean
            If mComandoReporte(lcComando, llResultado) Then Return llResultado
            lnCodigoError = 0
            lcDescripcionError = ""
            If loMemoria Is Nothing Then Return mRechazar(4, "Puerto cerrado")
            Try
                llResultado = mEjecutar(If(lcComando, ""))
            Catch
                llResultado = mRechazar(3, "Dato inválido o incompleto en el comando " & Left(lcComando, 20))
            End Try
            If llResultado Then loMemoria.mGuardar()
            Return llResultado
        End Function
        Public Function GetPrinterStatus() As TfhkaNet.IF.PrinterStatus
            Dim loDoc As Documento = loMemoria?.DocumentoAbierto
            Dim lnEstado As Integer = If(loDoc Is Nothing, 0, If(loDoc.Tipo = "NOFISCAL", 2, 1))
            Return New TfhkaNet.IF.PrinterStatus With {.PrinterStatusCode = lnEstado, .PrinterStatusDescription = {"En espera", "Documento fiscal abierto", "Documento no fiscal abierto"}(lnEstado),
                                                       .PrinterErrorCode = lnCodigoError, .PrinterErrorDescription = lcDescripcionError}
        End Function
        Public Function GetS1PrinterData() As S1PrinterData
            ' CurrentPrinterDateTime is the host's clock here, not a time read from the printer as
            ' in the real library.
            Return New S1PrinterData With {.RegisteredMachineNumber = loMemoria.Serial, .LastInvoiceNumber = loMemoria.UltimaFactura, .LastCreditNoteNumber = loMemoria.UltimaNotaCredito, .LastDebitNoteNumber = loMemoria.UltimaNotaDebito, .LastNonFiscalDocNumber = loMemoria.UltimoNoFiscal, .DailyClosureCounter = loMemoria.ContadorZ, .CurrentPrinterDateTime = DateTime.Now}
        End Function
        Public Function GetS3PrinterData() As S3PrinterData
            Return New S3PrinterData With {.Tax1 = loMemoria.Tasas(0), .Tax2 = loMemoria.Tasas(1), .Tax3 = loMemoria.Tasas(2)}
        End Function
        Public Function UploadStatusCmd(lcComando As String, lcArchivo As String) As Boolean
            ' Only S3 writes lcArchivo. Any other status command still returns True and leaves the
            ' file untouched, whereas the real library uploads the requested status to it.
            If lcComando = "S3" Then
                File.WriteAllText(lcArchivo, String.Format("S3{0}{1:0000}{0}{2:0000}{0}{3:0000}", Chr(10), loMemoria.Tasas(0) * 100, loMemoria.Tasas(1) * 100, loMemoria.Tasas(2) * 100))
            End If
            Return True
        End Function

        ''' <summary>Acts on one document command; False, with the error set, when the printer refuses it.</summary>
        Private Function mEjecutar(lcComando As String) As Boolean
            Dim loDoc As Documento = loMemoria.DocumentoAbierto
            Dim llFiscal As Boolean = loDoc IsNot Nothing AndAlso loDoc.Tipo <> "NOFISCAL"
            Dim lnTasa As Integer = If(lcComando = "", -1, KC_TASAS.IndexOf(lcComando(0)))
            Dim lnAnula As Integer = If(lcComando = "", -1, KC_TASAS.IndexOf(ChrW(AscW(lcComando(0)) - 128)))

            If lcComando = "7" Then                                        ' void of the open document
                If loDoc IsNot Nothing Then
                    loDoc.Lineas.InsertRange(0, {StrDup(KN_ANCHO, "="), mNombreTipo(loDoc.Tipo)})
                    loDoc.Lineas.AddRange({"*** DOCUMENTO ANULADO ***", StrDup(KN_ANCHO, "=")})
                    loMemoria.mImprimir(loDoc.Lineas.ToArray())
                    loMemoria.DocumentoAbierto = Nothing
                End If
                Return True
            ElseIf lcComando = "199" AndAlso loDoc Is Nothing Then         ' closing after the total payment
                Return True
            ElseIf lcComando Like "i##*" OrElse lcComando Like "i[SRFID][*]*" Then   ' header, customer and note origin lines
                If loDoc IsNot Nothing AndAlso (Not llFiscal OrElse loDoc.Renglones.Count > 0) Then Return mRechazar(2, "Encabezado con un documento en curso")
                If loDoc Is Nothing Then loDoc = mAbrir("")
                Dim lnCampo As Integer = "SRFID".IndexOf(lcComando(1))
                loDoc.Lineas.Add(If(lnCampo < 0, "", {"RAZON SOCIAL: ", "RIF/C.I.: ", "FACTURA AFECTADA: ", "SERIAL ORIGEN: ", "FECHA ORIGEN: "}(lnCampo)) & lcComando.Substring(3).TrimEnd())
                Return True
            ElseIf lcComando Like "[@B]*" Then                             ' comments
                If Not llFiscal Then Return mRechazar(2, "Comentario sin documento fiscal abierto")
                loDoc.Lineas.Add(lcComando.Substring(1).TrimEnd())
                Return True
            ElseIf lnTasa >= 0 Then                                        ' invoice item
                Return mRenglon("FACTURA", lnTasa, lcComando.Substring(1), False)
            ElseIf lnAnula >= 0 Then                                       ' removal of an invoice item
                Return mRenglon("FACTURA", lnAnula, lcComando.Substring(1), True)
            ElseIf lcComando Like "[d`][0-3]*" Then                        ' credit note / debit note item
                Return mRenglon(If(lcComando(0) = "d"c, "NC", "ND"), AscW(lcComando(1)) - 48, lcComando.Substring(2), False)
            ElseIf lcComando = "k" Then                                    ' void of the last item
                If Not llFiscal OrElse loDoc.Renglones.Count = 0 OrElse loDoc.Pagos.Count > 0 Then Return mRechazar(2, "No hay renglón que anular")
                Return mQuitar(loDoc, loDoc.Renglones.Last())
            ElseIf lcComando = "3" Then                                    ' subtotal
                If Not llFiscal OrElse loDoc.Renglones.Count = 0 Then Return mRechazar(2, "Subtotal sin renglones")
                loDoc.Lineas.Add(mLinea("SUBTOTAL", mCalcular(loDoc)))
                Return True
            ElseIf lcComando Like "[pq][-+]#*" Then                        ' discount / surcharge, percent or amount
                Return mAjuste(loDoc, lcComando)
            ElseIf lcComando Like "y#*" Then                               ' bar code
                If Not llFiscal OrElse loDoc.Renglones.Count = 0 Then Return mRechazar(2, "Código de barras sin documento fiscal")
                loDoc.Lineas.Add("||| " & lcComando.Substring(1) & " |||")
                Return True
            ElseIf lcComando Like "2##*#" Then                             ' partial payment: form and amount
                Return mPagar(loDoc, lcComando.Substring(1, 2), mNumero(lcComando.Substring(3), mDecimales()), False)
            ElseIf lcComando Like "[1f]##" Then                            ' total payment, which closes the document
                If lcComando(0) = "f"c AndAlso llFiscal AndAlso loDoc.Tipo = "FACTURA" Then Return mRechazar(2, "Pago de nota en una factura")
                Return mPagar(loDoc, lcComando.Substring(1, 2), 0D, True)
            ElseIf lcComando Like "8[01]?*" Then                           ' non-fiscal line; "81" closes the document
                If llFiscal Then Return mRechazar(2, "Documento fiscal en curso")
                If loDoc Is Nothing AndAlso lcComando(1) = "1"c Then Return mRechazar(2, "No hay documento no fiscal abierto")
                If loDoc Is Nothing Then loDoc = mAbrir("NOFISCAL")
                If lcComando(1) = "0"c OrElse lcComando.Substring(3).Trim() <> "" Then loDoc.Lineas.Add(lcComando.Substring(3).TrimEnd())
                If lcComando(1) = "1"c Then mCerrar(loDoc)
                Return True
            End If
            Return mRechazar(1, "Comando desconocido: " & Left(lcComando, 10))
        End Function

        Private Function mRechazar(lnCodigo As Integer, lcDescripcion As String) As Boolean
            lnCodigoError = lnCodigo
            lcDescripcionError = lcDescripcion
            Return False
        End Function

        Private Function mAbrir(lcTipo As String) As Documento
            loMemoria.DocumentoAbierto = New Documento With {.Tipo = lcTipo}
            Return loMemoria.DocumentoAbierto
        End Function

        ''' <summary>Registers (or, with llAnular, removes the equal one of) an item: price and quantity digits in the price format, then the description.</summary>
        Private Function mRenglon(lcTipo As String, lnTasa As Integer, lcDatos As String, llAnular As Boolean) As Boolean
            Dim loDoc As Documento = loMemoria.DocumentoAbierto
            If loDoc IsNot Nothing AndAlso (loDoc.Pagos.Count > 0 OrElse (loDoc.Tipo <> "" AndAlso loDoc.Tipo <> lcTipo)) Then Return mRechazar(2, "Renglón fuera de secuencia")
            If lnTasa > loMemoria.Tasas.Length Then Return mRechazar(3, "Tasa no programada")
            Dim lnAnchoPrecio As Integer = CInt(loMemoria.FormatoPrecio.Split("+"c)(0)) + mDecimales()
            Dim lnAnchoCantidad As Integer = If(lnAnchoPrecio >= 16, 17, 8)          ' 5+3 digits; 14+3 with "14+2"
            Dim loRenglon As New Renglon With {.Tasa = lnTasa, .Precio = mNumero(lcDatos.Substring(0, lnAnchoPrecio), mDecimales()),
                .Cantidad = mNumero(lcDatos.Substring(lnAnchoPrecio, lnAnchoCantidad), 3), .Descripcion = lcDatos.Substring(lnAnchoPrecio + lnAnchoCantidad).Trim()}
            loRenglon.Monto = mRedondear(loRenglon.Precio * loRenglon.Cantidad)
            loRenglon.Impuesto = mRedondear(loRenglon.Monto * mTasa(lnTasa) / 100)
            If llAnular Then
                Dim loIgual As Renglon = loDoc?.Renglones.LastOrDefault(Function(r) r.Tasa = lnTasa AndAlso r.Precio = loRenglon.Precio AndAlso r.Cantidad = loRenglon.Cantidad)
                If loIgual Is Nothing Then Return mRechazar(2, "No hay un renglón igual que anular")
                Return mQuitar(loDoc, loIgual)
            End If
            If loDoc Is Nothing Then loDoc = mAbrir(lcTipo)
            loDoc.Tipo = lcTipo
            loDoc.Renglones.Add(loRenglon)
            loDoc.Lineas.Add(String.Format(loCultura, "{0:0.000} x {1:#,##0.00}", loRenglon.Cantidad, loRenglon.Precio))
            loDoc.Lineas.Add(mLinea(loRenglon.Descripcion & " (" & "EGRL"(lnTasa) & ")", loRenglon.Monto))
            Return True
        End Function

        Private Function mQuitar(loDoc As Documento, loRenglon As Renglon) As Boolean
            loDoc.Renglones.Remove(loRenglon)
            loDoc.Lineas.Add(mLinea("ANULA " & loRenglon.Descripcion, -loRenglon.Monto))
            Return True
        End Function

        ''' <summary>p-/p+ (percent, 4 digits) or q-/q+ (amount) on the subtotal, spread over the rates in proportion to their bases.</summary>
        Private Function mAjuste(loDoc As Documento, lcComando As String) As Boolean
            If loDoc Is Nothing OrElse loDoc.Tipo = "NOFISCAL" OrElse loDoc.Renglones.Count = 0 OrElse loDoc.Pagos.Count > 0 Then Return mRechazar(2, "Descuento o recargo fuera de secuencia")
            Dim lnSigno As Decimal = If(lcComando(1) = "-"c, -1D, 1D)
            Dim lnSubtotal As Decimal = mCalcular(loDoc)
            Dim lnMonto As Decimal = mNumero(lcComando.Substring(2), If(lcComando(0) = "p"c, 2, mDecimales()))
            Dim lcTexto As String = If(lnSigno < 0, "DESCUENTO", "RECARGO")
            If lcComando(0) = "p"c Then
                lcTexto &= " " & lnMonto.ToString("0.00", loCultura) & "%"
                lnMonto = mRedondear(lnSubtotal * lnMonto / 100)
            End If
            If lnSubtotal <= 0 OrElse (lnSigno < 0 AndAlso lnMonto > lnSubtotal) Then Return mRechazar(3, "Monto de descuento inválido")
            Dim lnMayor As Integer = Array.IndexOf(loDoc.Bases, loDoc.Bases.Max())
            Dim lnResto As Decimal = lnMonto
            For lnIndice As Integer = 0 To 3
                If lnIndice = lnMayor Then Continue For
                Dim lnParte As Decimal = mRedondear(lnMonto * loDoc.Bases(lnIndice) / lnSubtotal)
                loDoc.Ajustes(lnIndice) += lnSigno * lnParte
                lnResto -= lnParte
            Next
            loDoc.Ajustes(lnMayor) += lnSigno * lnResto
            loDoc.Lineas.Add(mLinea(lcTexto, lnSigno * lnMonto))
            Return True
        End Function

        ''' <summary>Partial payment (amount) or total payment (the rest), which closes the document; the totals are printed at the first payment.</summary>
        Private Function mPagar(loDoc As Documento, lcForma As String, lnMonto As Decimal, llTotal As Boolean) As Boolean
            If loDoc Is Nothing OrElse loDoc.Tipo = "NOFISCAL" OrElse loDoc.Renglones.Count = 0 Then Return mRechazar(2, "Pago sin documento fiscal abierto")
            mCalcular(loDoc)
            If loDoc.Pagos.Count = 0 Then
                loDoc.Lineas.Add(StrDup(KN_ANCHO, "-"))
                For lnIndice As Integer = 0 To 3
                    If loDoc.Bases(lnIndice) = 0 Then Continue For
                    If lnIndice = 0 Then loDoc.Lineas.Add(mLinea("EXENTO (E)", loDoc.Bases(0))) : Continue For
                    Dim lcTasa As String = " (" & "EGRL"(lnIndice) & ") " & mTasa(lnIndice).ToString("0.00", loCultura) & "%"
                    loDoc.Lineas.Add(mLinea("BI" & lcTasa, loDoc.Bases(lnIndice)))
                    loDoc.Lineas.Add(mLinea("IVA" & lcTasa, loDoc.Impuestos(lnIndice)))
                Next
                loDoc.Lineas.Add(mLinea("TOTAL Bs", loDoc.Total))
            End If
            Dim lnPagado As Decimal = loDoc.Pagos.Sum(Function(p) p.Monto)
            If llTotal Then lnMonto = Math.Max(loDoc.Total - lnPagado, 0D)
            If lnMonto > 0 OrElse Not llTotal Then
                loDoc.Pagos.Add(New Pago With {.Forma = lcForma, .Monto = lnMonto})
                loDoc.Lineas.Add(mLinea("PAGO FORMA " & lcForma, lnMonto))
            End If
            If Not llTotal Then Return True
            If lnPagado + lnMonto > loDoc.Total Then loDoc.Lineas.Add(mLinea("CAMBIO", lnPagado + lnMonto - loDoc.Total))
            mCerrar(loDoc)
            Return True
        End Function

        ''' <summary>Gives the document the next number of its kind, keeps it among the day's documents and prints it.</summary>
        Private Sub mCerrar(loDoc As Documento)
            With loMemoria
                Select Case loDoc.Tipo
                    Case "FACTURA" : .UltimaFactura += 1 : loDoc.Numero = .UltimaFactura
                    Case "NC" : .UltimaNotaCredito += 1 : loDoc.Numero = .UltimaNotaCredito
                    Case "ND" : .UltimaNotaDebito += 1 : loDoc.Numero = .UltimaNotaDebito
                    Case Else : .UltimoNoFiscal += 1 : loDoc.Numero = .UltimoNoFiscal
                End Select
                loDoc.Fecha = DateTime.Now
                loDoc.CierreZ = .ContadorZ + 1
                loDoc.Lineas.InsertRange(0, {StrDup(KN_ANCHO, "="), "SERIAL " & .Serial, mLinea(mNombreTipo(loDoc.Tipo) & " N.", loDoc.Numero, "00000000"),
                                             loDoc.Fecha.ToString("'FECHA: 'dd-MM-yyyy'   HORA: 'HH:mm:ss", loCultura), StrDup(KN_ANCHO, "-")})
                loDoc.Lineas.AddRange({StrDup(KN_ANCHO, "-"), If(loDoc.Tipo = "NOFISCAL", "NO FISCAL", "MH " & .Serial & "   Z " & loDoc.CierreZ.ToString("0000")), StrDup(KN_ANCHO, "=")})
                .Documentos.Add(loDoc)
                .DocumentoAbierto = Nothing
                .mImprimir(loDoc.Lineas.ToArray())
            End With
        End Sub

        ''' <summary>Computes the bases (lines plus discounts and surcharges), taxes per rate and total; returns the subtotal before taxes.</summary>
        Private Function mCalcular(loDoc As Documento) As Decimal
            For lnIndice As Integer = 0 To 3
                Dim lnTasa As Integer = lnIndice
                loDoc.Bases(lnIndice) = loDoc.Renglones.Where(Function(r) r.Tasa = lnTasa).Sum(Function(r) r.Monto) + loDoc.Ajustes(lnIndice)
                loDoc.Impuestos(lnIndice) = mRedondear(loDoc.Bases(lnIndice) * mTasa(lnIndice) / 100)
            Next
            loDoc.Total = loDoc.Bases.Sum() + loDoc.Impuestos.Sum()
            Return loDoc.Bases.Sum()
        End Function

        Private Function mNombreTipo(lcTipo As String) As String
            Select Case lcTipo
                Case "FACTURA" : Return "FACTURA"
                Case "NC" : Return "NOTA DE CREDITO"
                Case "ND" : Return "NOTA DE DEBITO"
                Case "NOFISCAL" : Return "DOCUMENTO NO FISCAL"
            End Select
            Return "DOCUMENTO"
        End Function

        Private Function mTasa(lnIndice As Integer) As Decimal
            Return If(lnIndice = 0, 0D, loMemoria.Tasas(lnIndice - 1))
        End Function

        Private Function mDecimales() As Integer
            Return CInt(loMemoria.FormatoPrecio.Split("+"c)(1))
        End Function

        ''' <summary>Digits with lnDecimales implied decimals: "0000123450" with 2 is 1234.50.</summary>
        Private Shared Function mNumero(lcDigitos As String, lnDecimales As Integer) As Decimal
            If lcDigitos = "" OrElse Not lcDigitos.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Throw New FormatException(lcDigitos)
            Return Decimal.Parse(lcDigitos, loCultura) / CDec(10 ^ lnDecimales)
        End Function

        Private Shared Function mRedondear(lnValor As Decimal) As Decimal
            Return Math.Round(lnValor, 2, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>A paper-roll line: text on the left, amount on the right.</summary>
        Private Shared Function mLinea(lcTexto As String, lnMonto As Decimal, Optional lcFormato As String = "#,##0.00") As String
            Dim lcMonto As String = lnMonto.ToString(lcFormato, loCultura)
            Return Left(lcTexto, KN_ANCHO - lcMonto.Length - 1).PadRight(KN_ANCHO - lcMonto.Length) & lcMonto
        End Function
    End Class

    Public Class S1PrinterData
        Public Property RegisteredMachineNumber As String
        Public Property LastInvoiceNumber As Integer
        Public Property LastCreditNoteNumber As Integer
        Public Property LastDebitNoteNumber As Integer
        Public Property LastNonFiscalDocNumber As Integer
        Public Property DailyClosureCounter As Integer
        Public Property CurrentPrinterDateTime As DateTime
    End Class

    Public Class S3PrinterData
        Public Property Tax1 As Double
        Public Property Tax2 As Double
        Public Property Tax3 As Double
    End Class
End Namespace

Namespace TfhkaNet.IF
    Public Class PrinterStatus
        Public Property PrinterStatusCode As Integer
        Public Property PrinterStatusDescription As String = ""
        Public Property PrinterErrorCode As Integer
        Public Property PrinterErrorDescription As String = ""
    End Class
End Namespace
