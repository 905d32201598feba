' Lists the ipos XML documents waiting in the input folder and those in the rejected-history
' folder, and lets the user send one of them to the print queue. mBuscarArchivosPendientes parses
' each file name with reArchivo, adds one DataTable row per matching file, sorts the rows on a
' composite key and binds a copy to grdArchivos. It runs when the form loads and on every refresh.
' Clicking the first column of a row queues that row's file path through the shared context, logs
' the step and then refreshes the list.
Imports System.Text.RegularExpressions
Public Class frmImprimirPendientes

    ''' <summary>
    ''' Runs against the full path, anchored at the end, so only the file name has to fit. With
    ''' IgnoreCase, TIPO keeps the casing used in the file name. FECHA must be exactly 12 digits.
    ''' </summary>
    Private reArchivo As New Regex("ipos_(?<EMPRESA>.+)_(?<TIPO>Factura|Devolucion|NotaDebito|NotaEntrega|TextoPlano)_(?<NUMERO>.+)_(?<FECHA>\d{12})\.xml$", RegexOptions.Compiled Or RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)

    Private Sub mBuscarArchivosPendientes()
        Dim loColeccion As ObjectModel.ReadOnlyCollection(Of String)
        Dim loTablaArchivos As DataTable

        ' Only top-level files with the ipos_ prefix are read here. The regex then filters them
        ' further.
        loColeccion = My.Computer.FileSystem.GetFiles(goConfiguracion.pcDirectorioEntrada, FileIO.SearchOption.SearchTopLevelOnly, "ipos_*.xml")
        loTablaArchivos = New DataTable("Archivos")
        loTablaArchivos.Columns.Add("Empresa", GetType(String))
        loTablaArchivos.Columns.Add("Tipo", GetType(String))
        loTablaArchivos.Columns.Add("Numero", GetType(String))
        loTablaArchivos.Columns.Add("Fecha", GetType(String))
        loTablaArchivos.Columns.Add("Estado", GetType(String))
        loTablaArchivos.Columns.Add("Archivo", GetType(String))
        loTablaArchivos.Columns.Add("Orden", GetType(String))


        For Each lcArchivo As String In loColeccion
            Dim loFila As DataRow = loTablaArchivos.NewRow()
            Dim loMatch As Match = reArchivo.Match(lcArchivo)
            ' A name that does not fit the pattern is skipped silently, and the row already
            ' created for it is never added.
            If (Not loMatch.Success) Then
                Continue For
            End If

            Dim lcEmpresa As String = reArchivo.Match(lcArchivo).Groups("EMPRESA").Value
            Dim lcTipo As String = reArchivo.Match(lcArchivo).Groups("TIPO").Value
            Dim lcNumero As String = reArchivo.Match(lcArchivo).Groups("NUMERO").Value
            Dim lcFecha As String = reArchivo.Match(lcArchivo).Groups("FECHA").Value

            loFila("Empresa") = lcEmpresa
            loFila("Tipo") = lcTipo
            loFila("Numero") = lcNumero
            ' Splits the 12 digits as 8, 2 and 2, so "123456781234" is shown as "12345678 12:34".
            loFila("Fecha") = lcFecha.Substring(0, 8) & " " & lcFecha.Substring(8, 2) & ":" & lcFecha.Substring(10, 2)
            loFila("Estado") = "Pendiente"
            loFila("Archivo") = lcArchivo
            ' Orden is the sort key. The status prefix puts Pendiente rows before Rechazado rows,
            ' and "ZZ" puts Devolucion after the other types within a status. The number is
            ' compared as text, so "10" sorts before "9".
            loFila("Orden") = "Pendiente_" & IIf(lcTipo.ToLower() = "devolucion", "ZZ", lcTipo) & "_" & lcNumero & "_" & lcFecha
            loTablaArchivos.Rows.Add(loFila)
        Next

        ' Same parsing as above, applied to the rejected-history folder, with the status set to
        ' Rechazado.
        loColeccion = My.Computer.FileSystem.GetFiles(goConfiguracion.pcDirectorioHistoricoRechazado, FileIO.SearchOption.SearchTopLevelOnly, "ipos_*.xml")
        For Each lcArchivo As String In loColeccion
            Dim loFila As DataRow = loTablaArchivos.NewRow()
            Dim loMatch As Match = reArchivo.Match(lcArchivo)
            If (Not loMatch.Success) Then
                Continue For
            End If

            Dim lcEmpresa As String = reArchivo.Match(lcArchivo).Groups("EMPRESA").Value
            Dim lcTipo As String = reArchivo.Match(lcArchivo).Groups("TIPO").Value
            Dim lcNumero As String = reArchivo.Match(lcArchivo).Groups("NUMERO").Value
            Dim lcFecha As String = reArchivo.Match(lcArchivo).Groups("FECHA").Value

            loFila("Empresa") = lcEmpresa
            loFila("Tipo") = lcTipo
            loFila("Numero") = lcNumero
            loFila("Fecha") = lcFecha.Substring(0, 8) & " " & lcFecha.Substring(8, 2) & ":" & lcFecha.Substring(10, 2)
            loFila("Estado") = "Rechazado"
            loFila("Archivo") = lcArchivo
            loFila("Orden") = "Rechazado_" & IIf(lcTipo.ToLower() = "devolucion", "ZZ", lcTipo) & "_" & lcNumero & "_" & lcFecha
            loTablaArchivos.Rows.Add(loFila)
        Next

        loTablaArchivos.DefaultView.Sort = "Orden ASC"

        ' ToTable copies the rows in the sorted view order, so the grid shows them ordered by
        ' Orden.
        Me.grdArchivos.DataSource = loTablaArchivos.DefaultView.ToTable()
    End Sub

    ''' <summary>
    ''' Returns True at once if the shared context already holds a printer. Otherwise it tries to
    ''' load one from configuration, unless the model is empty or the port is "(NINGUNA)". False
    ''' means no printer was obtained.
    ''' </summary>
    Private Function mImpresoraActiva() As Boolean
        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora

        If (loImpresora Is Nothing) Then
            Dim lcModeloImpresora As String = goConfiguracion.pcModeloImpresora
            Dim lcPuertoImpresora As String = goConfiguracion.pcPuertoImpresora
            Dim lcFormatoPrecio As String = goConfiguracion.pcFormatoPrecioImpresora

            If Not String.IsNullOrEmpty(lcModeloImpresora) AndAlso lcPuertoImpresora.ToUpper() <> "(NINGUNA)" Then
                loImpresora = goLanzador.mCargarImpresora(lcModeloImpresora, lcPuertoImpresora, lcFormatoPrecio)

                ' When plCerrarPuertoAuto is set, the printer is disconnected right after it is
                ' loaded.
                If goConfiguracion.plCerrarPuertoAuto Then
                    loImpresora.mDesconectarImpresora()
                End If
            End If

            If (loImpresora Is Nothing) Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Sub frmImprimirPendientes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.galneLinIcon
        Me.mBuscarArchivosPendientes()
    End Sub

    Private Sub cmdActualizar_Click(sender As Object, e As EventArgs) Handles cmdActualizar.Click
        Me.UseWaitCursor = True

        Try
            Me.mBuscarArchivosPendientes()
        Catch ex As Exception
            ' Errors from reading the folders are shown to the user here rather than raised. The
            ' load path has no such handler.
            MsgBox("No fue posible actualizar la lista de documentos. Información Adicional: " & vbNewLine & ex.Message)
        Finally
            Me.UseWaitCursor = False
        End Try

    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        Me.Close()
    End Sub

    Private Sub grdArchivos_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdArchivos.CellClick
        ' Only clicks in column 0 react. RowIndex -1 is the header row.
        If (e.ColumnIndex <> 0 OrElse e.RowIndex < 0) Then
            Return
        End If

        ' Rows are DataRowView items because the grid is bound to a DataTable. Column names are
        ' looked up without regard to case.
        Dim loFila As DataRowView = CType(Me.grdArchivos.Rows(e.RowIndex).DataBoundItem, DataRowView)
        Dim lcArchivo As String = CStr(loFila("archivo"))
        Dim lcNumero As String = CStr(loFila("numero"))
        Dim lcTipo As String = CStr(loFila("tipo"))

        goContexto.mObtenerInstancia().mEncolarArchivoIpos(lcArchivo)

        goServicios.mLog("*******************")
        goServicios.mLog("Documento preparado")
        goServicios.mLog("*******************")
        goServicios.mLog("El archivo está preparado para encolar:" & lcArchivo & ".")

        MsgBox("El documento """ & lcNumero & " (" & lcTipo.Trim() & ")"" seleccionado fue enviado a la impresora. Por favor espere a que termine de imprimirse antes de enviar otro documento")
        ' Reruns the refresh handler, so the list is rebuilt with its wait cursor and error
        ' message.
        cmdActualizar.PerformClick()
    End Sub
End Class
