' Stand-in for the fiscal printer's vendor library (TfhkaNet): the memory of one simulated printer
' per port name, kept as an XML file in the folder named by the setting TFHKA_CARPETA.
Imports System.Xml.Serialization

Namespace TfhkaNet.IF.VE

    ''' <summary>A line registered in a document: tax index (0 exempt, 1-3 the rates), amount and tax.</summary>
    Public Class Renglon
        Public Tasa As Integer
        Public Precio As Decimal
        Public Cantidad As Decimal
        Public Descripcion As String = ""
        Public Monto As Decimal
        ''' <summary>Tax of the line at its rate (the document's taxes are computed on the bases per rate).</summary>
        Public Impuesto As Decimal
    End Class

    Public Class Pago
        Public Forma As String = ""
        Public Monto As Decimal
    End Class

    ''' <summary>A document of the printer: open while DocumentoAbierto, kept in Documentos when closed.</summary>
    Public Class Documento
        ''' <summary>FACTURA, NC (credit note), ND (debit note) or NOFISCAL.</summary>
        Public Tipo As String = ""
        Public Numero As Integer
        Public Fecha As DateTime
        ''' <summary>Number of the Z closing the document belongs to (the one not yet printed).</summary>
        Public CierreZ As Integer
        Public Renglones As New List(Of Renglon)
        Public Pagos As New List(Of Pago)
        ''' <summary>Taxable bases and taxes by index 0 (exempt) to 3, after discounts and surcharges.</summary>
        Public Bases As Decimal() = {0D, 0D, 0D, 0D}
        Public Impuestos As Decimal() = {0D, 0D, 0D, 0D}
        ''' <summary>Discounts (negative) and surcharges (positive) spread over the tax indexes 0 to 3.</summary>
        Public Ajustes As Decimal() = {0D, 0D, 0D, 0D}
        Public Total As Decimal
        ''' <summary>The document's lines as printed on the paper roll, for copies.</summary>
        Public Lineas As New List(Of String)
    End Class

    ''' <summary>A daily closing (Z) as kept in memory.</summary>
    Public Class Cierre
        Public Numero As Integer
        Public Fecha As DateTime
        Public UltimaFactura As Integer
        Public UltimaNotaCredito As Integer
        Public UltimaNotaDebito As Integer
        Public UltimoNoFiscal As Integer
    End Class

    Public Class Memoria
        Public Serial As String = ""
        Public Tasas As Decimal() = {16D, 8D, 31D}
        Public FormatoPrecio As String = "8+2"
        Public UltimaFactura As Integer
        Public UltimaNotaCredito As Integer
        Public UltimaNotaDebito As Integer
        Public UltimoNoFiscal As Integer
        ''' <summary>Number of the last Z closing printed.</summary>
        Public ContadorZ As Integer
        Public Documentos As New List(Of Documento)
        Public Cierres As New List(Of Cierre)
        Public DocumentoAbierto As Documento

        <XmlIgnore> Public Puerto As String = ""

        Public Shared ReadOnly Property Carpeta As String
            Get
                Dim lcCarpeta As String = Environment.GetEnvironmentVariable("TFHKA_CARPETA")
                If String.IsNullOrEmpty(lcCarpeta) Then lcCarpeta = Path.Combine(Environment.CurrentDirectory, "impresora_fiscal")
                Directory.CreateDirectory(lcCarpeta)
                Return lcCarpeta
            End Get
        End Property

        Private Shared Function mNombre(lcPuerto As String) As String
            For Each lcInvalido As Char In Path.GetInvalidFileNameChars()
                lcPuerto = lcPuerto.Replace(lcInvalido, "_"c)
            Next
            Return lcPuerto
        End Function

        Public ReadOnly Property ArchivoRollo As String
            Get
                Return Path.Combine(Carpeta, mNombre(Puerto) & "_rollo.txt")
            End Get
        End Property

        ''' <summary>Reads the port's memory; the settings TFHKA_SERIAL, TFHKA_TASAS (e.g. "16,8,31")
        ''' and TFHKA_FORMATO (e.g. "8+2") override what is kept when they are set.</summary>
        Public Shared Function mCargar(lcPuerto As String) As Memoria
            Dim lcArchivo As String = Path.Combine(Carpeta, mNombre(lcPuerto) & ".xml")
            Dim loMemoria As Memoria = Nothing
            If File.Exists(lcArchivo) Then
                Using loLector As New StreamReader(lcArchivo)
                    loMemoria = CType(New XmlSerializer(GetType(Memoria)).Deserialize(loLector), Memoria)
                End Using
            Else
                loMemoria = New Memoria With {.Serial = "Z1B1234567"}
            End If
            loMemoria.Puerto = lcPuerto
            Dim lcValor As String = Environment.GetEnvironmentVariable("TFHKA_SERIAL")
            If Not String.IsNullOrEmpty(lcValor) Then loMemoria.Serial = lcValor
            lcValor = Environment.GetEnvironmentVariable("TFHKA_TASAS")
            If Not String.IsNullOrEmpty(lcValor) Then
                loMemoria.Tasas = lcValor.Split(","c).Select(Function(x) Decimal.Parse(x.Trim(), Globalization.CultureInfo.InvariantCulture)).ToArray()
            End If
            lcValor = Environment.GetEnvironmentVariable("TFHKA_FORMATO")
            If Not String.IsNullOrEmpty(lcValor) Then loMemoria.FormatoPrecio = lcValor
            Return loMemoria
        End Function

        Public Sub mGuardar()
            Using loEscritor As New StreamWriter(Path.Combine(Carpeta, mNombre(Puerto) & ".xml"))
                Dim loSerializador As New XmlSerializer(GetType(Memoria))
                loSerializador.Serialize(loEscritor, Me)
            End Using
        End Sub

        ''' <summary>Appends lines to the port's paper roll.</summary>
        Public Sub mImprimir(ParamArray laLineas As String())
            File.AppendAllLines(ArchivoRollo, laLineas)
        End Sub

    End Class

End Namespace
