' Stand-in for the fiscal printer's vendor library (TfhkaNet): closings, closing read-back and copies.
Imports System.Globalization

Namespace TfhkaNet.IF.VE
    Partial Public Class Tfhka
        ''' <summary>Amounts of the X and Z reports as the drivers' readers parse them (es-VE: 1.234,56).</summary>
        Private Shared ReadOnly loFormatoVE As New NumberFormatInfo With {.NumberDecimalSeparator = ",", .NumberGroupSeparator = "."}

        ''' <summary>Runs the report and copy commands: I0X/I1X (X report), I0Z/I1Z (Z report, which closes the day),
        ''' X1X/X1Z (accepted), RF (invoices by number), Rf/Rc (invoices/credit notes by date, "0yyMMdd");
        ''' False when lcComando is none of them.</summary>
        Private Function mComandoReporte(lcComando As String, ByRef llResultado As Boolean) As Boolean
            If loMemoria Is Nothing OrElse lcComando Is Nothing OrElse Not (lcComando Like "[IX][01][XZ]" OrElse lcComando Like "R[Ffc]*") Then Return False
            llResultado = False
            If loMemoria.DocumentoAbierto IsNot Nothing Then mRechazar(2, "Documento en curso") : Return True
            If lcComando(0) = "I"c Then
                Dim loCierre As New Cierre With {.Numero = loMemoria.ContadorZ + 1, .Fecha = DateTime.Now, .UltimaFactura = loMemoria.UltimaFactura,
                    .UltimaNotaCredito = loMemoria.UltimaNotaCredito, .UltimaNotaDebito = loMemoria.UltimaNotaDebito, .UltimoNoFiscal = loMemoria.UltimoNoFiscal}
                loMemoria.mImprimir(mReporte(lcComando(2), loCierre).ToArray())
                If lcComando(2) = "Z"c Then
                    loMemoria.ContadorZ = loCierre.Numero
                    loMemoria.Cierres.Add(loCierre)
                    loMemoria.mGuardar()
                End If
            ElseIf lcComando(0) = "R"c Then
                Dim ldDesde, ldHasta As Date
                Dim laDocumentos As List(Of Documento) = Nothing
                If lcComando Like "RF##############" Then
                    Dim lnDesde As Integer = CInt(lcComando.Substring(2, 7)), lnHasta As Integer = CInt(lcComando.Substring(9, 7))
                    laDocumentos = loMemoria.Documentos.Where(Function(d) d.Tipo = "FACTURA" AndAlso d.Numero >= lnDesde AndAlso d.Numero <= lnHasta).ToList()
                ElseIf lcComando Like "R[fc]0######0######" AndAlso Date.TryParseExact(lcComando.Substring(3, 6), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, ldDesde) _
                        AndAlso Date.TryParseExact(lcComando.Substring(10, 6), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, ldHasta) Then
                    Dim lcTipo As String = If(lcComando(1) = "f"c, "FACTURA", "NC")
                    laDocumentos = loMemoria.Documentos.Where(Function(d) d.Tipo = lcTipo AndAlso d.Fecha.Date >= ldDesde AndAlso d.Fecha.Date <= ldHasta).ToList()
                End If
                If laDocumentos Is Nothing Then mRechazar(3, "Rango inválido: " & lcComando) : Return True
                If laDocumentos.Count = 0 Then mRechazar(5, "No hay documentos en el rango " & lcComando.Substring(2)) : Return True
                For Each loDocumento As Documento In laDocumentos
                    loMemoria.mImprimir({"*** COPIA ***"}.Concat(loDocumento.Lineas).Concat({"*** COPIA ***"}).ToArray())
                Next
            End If
            mRechazar(0, "")
            llResultado = True
            Return True
        End Function

        ''' <summary>U4Z + first and last Z number (7 digits each): writes the kept closings of the range as their
        ''' Z report text; an empty file (and False) when there is none.</summary>
        Public Function UploadReportCmd(lcComando As String, lcArchivo As String) As Boolean
            If loMemoria Is Nothing OrElse Not lcComando Like "U4Z##############" Then mRechazar(1, "Comando desconocido: " & lcComando) : Return False
            Dim lnDesde As Integer = CInt(lcComando.Substring(3, 7)), lnHasta As Integer = CInt(lcComando.Substring(10, 7))
            Dim laLineas As New List(Of String)
            For Each loCierre As Cierre In loMemoria.Cierres.Where(Function(c) c.Numero >= lnDesde AndAlso c.Numero <= lnHasta)
                laLineas.AddRange(mReporte("Z"c, loCierre))
            Next
            File.WriteAllText(lcArchivo, String.Join(vbCrLf, laLineas))
            If laLineas.Count = 0 Then mRechazar(5, "No hay cierres Z en el rango " & lcComando.Substring(3)) : Return False
            mRechazar(0, "")
            Return True
        End Function

        ''' <summary>The X or Z report of the documents of closing loCierre. Its labels are those every driver's
        ''' reader looks for: "A / B" lines carry the label of two printer families, payment lines repeat the
        ''' amount in a second column, and the sections are the headings the DASCOM reader follows.</summary>
        Private Function mReporte(lcTipo As Char, loCierre As Cierre) As List(Of String)
            Dim laDocumentos As List(Of Documento) = loMemoria.Documentos.Where(Function(d) d.CierreZ = loCierre.Numero).ToList()
            Dim laFacturas As List(Of Documento) = laDocumentos.Where(Function(d) d.Tipo = "FACTURA").ToList()
            Dim laNotas As List(Of Documento) = laDocumentos.Where(Function(d) d.Tipo = "NC").ToList()
            Dim laDebitos As List(Of Documento) = laDocumentos.Where(Function(d) d.Tipo = "ND").ToList()
            Dim lfMonto As Func(Of Decimal, String) = Function(n) n.ToString("#,##0.00", loFormatoVE)
            Dim lfBase As Func(Of List(Of Documento), Integer, Decimal) = Function(la, i) la.Sum(Function(d) d.Bases(i))
            Dim lfIva As Func(Of List(Of Documento), Integer, Decimal) = Function(la, i) la.Sum(Function(d) d.Impuestos(i))
            Dim lcFecha As String = loCierre.Fecha.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            Dim lcHora As String = loCierre.Fecha.ToString("HH:mm", CultureInfo.InvariantCulture)
            Dim lnDescuento As Decimal = -laFacturas.Sum(Function(d) d.Ajustes.Sum())
            Dim lnIvaDescuento As Decimal

            Dim laLineas As New List(Of String) From {StrDup(40, "="),
                "REPORTE " & lcTipo & " FECHA: " & lcFecha & " HORA: " & lcHora,
                "SERIAL " & loMemoria.Serial,
                "FECHA: " & lcFecha & "  Z " & loCierre.Numero.ToString("0000") & "  HORA: " & lcHora,
                "VENTAS",
                "#FACD / #FACT DEL DIA " & laFacturas.Count,
                "ULT.FACTURA / ULTIMA FACTURA " & loCierre.UltimaFactura.ToString("00000000"),
                "EXENTO " & lfMonto(lfBase(laFacturas, 0))}
            For lnIndice As Integer = 1 To 3
                Dim lnTasa As Decimal = loMemoria.Tasas(lnIndice - 1)
                Dim lcTasa As String = " " & "EGRL"(lnIndice) & " " & lfMonto(lnTasa) & "% "
                laLineas.Add("BI" & lcTasa & lfMonto(lfBase(laFacturas, lnIndice)) & "  NC.BI " & lfMonto(lfBase(laNotas, lnIndice)))
                laLineas.Add("IVA" & lcTasa & lfMonto(lfIva(laFacturas, lnIndice)) & "  NC.IVA " & lfMonto(lfIva(laNotas, lnIndice)))
                lnIvaDescuento += Math.Round(-laFacturas.Sum(Function(d) d.Ajustes(lnIndice)) * lnTasa / 100, 2, MidpointRounding.AwayFromZero)
            Next
            laLineas.AddRange({"TTL IVA VTA / IVA VENTA " & lfMonto(Enumerable.Range(1, 3).Sum(Function(i) lfIva(laFacturas, i))),
                "NOTAS DE CREDITO",
                "#NCD / #NC DEL DIA " & laNotas.Count,
                "ULT.NOTA.CREDITO " & loCierre.UltimaNotaCredito.ToString("00000000"),
                "NC.EXENTO " & lfMonto(lfBase(laNotas, 0)),
                "TTL NC / SUBTTL NOTA CREDITO " & lfMonto(Enumerable.Range(0, 4).Sum(Function(i) lfBase(laNotas, i))),
                "TTL IVA NC / IVA NOTA CREDITO " & lfMonto(Enumerable.Range(1, 3).Sum(Function(i) lfIva(laNotas, i))),
                "NOTAS DE DEBITO",
                "#NDD " & laDebitos.Count,
                "ULT.NOTA.DEBITO " & loCierre.UltimaNotaDebito.ToString("00000000"),
                "TTL ND " & lfMonto(Enumerable.Range(0, 4).Sum(Function(i) lfBase(laDebitos, i))),
                "TTL IVA ND " & lfMonto(Enumerable.Range(1, 3).Sum(Function(i) lfIva(laDebitos, i))),
                "DESCUENTOS",
                "AJ.BI / SUBTTL DESCUENTOS " & lfMonto(lnDescuento),
                "AJ.IVA / IVA DESCUENTOS " & lfMonto(lnIvaDescuento),
                "MEDIOS DE PAGO"})
            ' TFHKA_TITULOS_AJUSTE=1 adds the adjustment heading rows that end in text, not in an amount.
            If Environment.GetEnvironmentVariable("TFHKA_TITULOS_AJUSTE") = "1" Then laLineas.InsertRange(laLineas.IndexOf("DESCUENTOS") + 1, {"AJ.EXENTO VV", "AJ.EXENTO N/S N/T", "AJ.IVA"})
            For Each loForma In laFacturas.SelectMany(Function(d) d.Pagos).GroupBy(Function(p) Math.Max(CInt(Val(p.Forma)), 1)).OrderBy(Function(g) g.Key)
                Dim lcMonto As String = lfMonto(loForma.Sum(Function(p) p.Monto))
                laLineas.Add(mNombrePago(loForma.Key) & " " & lcMonto & "  Bs " & lcMonto)
            Next
            laLineas.AddRange({"DOCUMENTOS NO FISCALES",
                "#DNF " & laDocumentos.Where(Function(d) d.Tipo = "NOFISCAL").Count(),
                "ULT.DNF " & loCierre.UltimoNoFiscal.ToString("00000000"),
                "FIN REPORTE " & lcTipo, StrDup(40, "=")})
            Return laLineas
        End Function

        ''' <summary>Name of a payment form code: 01 cash, 02 debit card, 03 credit card, 04 cheque, then OTROS 1, 2...</summary>
        Private Shared Function mNombrePago(lnForma As Integer) As String
            Return If(lnForma <= 4, {"EFECTIVO 1", "TARJETA 1 DEBITO", "TARJETA 2 CREDITO", "CHEQUE 1"}(lnForma - 1), "OTROS " & (lnForma - 4))
        End Function

    End Class
End Namespace
