''' <summary>
''' Reads a daily Z closing from the fiscal printer, either the latest one or one chosen by number,
''' shows its totals on the form, and can store it in the Cierres_Diarios table. Both read handlers
''' follow one pattern: get the printer from the shared context, open the port first when the
''' configuration closes it automatically, read into loUltimoCierre, and close the port again in a
''' Finally block. loUltimoCierre is the state that links the steps, since mMostrarCierre and
''' mGuardarCierre both work from whatever record it last held, including a newly constructed one
''' left by a failed read.
''' </summary>
Public Class frmGuardarCierre
    ''' <summary>
    ''' Holds the last record read, or a newly constructed goDatosCierre after a failed attempt; it
    ''' is Nothing until one of the read handlers has run.
    ''' </summary>
    Private loUltimoCierre As goDatosCierre

    Private Sub cmdCerrar_Click(sender As System.Object, e As System.EventArgs) Handles cmdCerrar.Click
        Close()
    End Sub

    Private Sub cmdCargarUltimo_Click(sender As System.Object, e As System.EventArgs) Handles cmdCargarUltimo.Click
        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora

        ' When the configuration closes the port after each use, it must be reopened here;
        ' otherwise the connection is expected to be open already, and the check below decides.
        If loImpresora IsNot Nothing AndAlso goConfiguracion.plCerrarPuertoAuto Then
            loImpresora.mConectarImpresoraAuto()
        End If

        ' Covers both a missing printer instance and a port that did not open. The record is reset
        ' but mMostrarCierre is not called, so the text boxes keep their earlier values.
        If loImpresora Is Nothing OrElse Not loImpresora.plConexionAbierta Then
            loUltimoCierre = New goDatosCierre()
            MsgBox("No fue posible consultar en Cierre Z solicitado. Información Adicional: No fue posible conectarse a la impresora fiscal.", MsgBoxStyle.Exclamation)
        Else
            Cursor = Cursors.WaitCursor
            ' The inner Try turns a read error into a new record plus a message, so the outer
            ' Finally restores the cursor and, in auto mode, closes the port whether or not the
            ' read worked.
            Try
                Try
                    loUltimoCierre = loImpresora.mLeerUltimoCierreDia()
                Catch ex As Exception
                    loUltimoCierre = New goDatosCierre()
                    MsgBox("No fue posible consultar en Cierre Z solicitado. Información Adicional: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                End Try
            Finally
                Cursor = Cursors.Default
                If goConfiguracion.plCerrarPuertoAuto Then
                    loImpresora.mDesconectarImpresora()
                End If
            End Try

            ' Also runs after a failed read, so the form then shows the values of the newly
            ' constructed record.
            mMostrarCierre()
        End If
    End Sub

    Private Sub cmdBuscarNumero_Click(sender As System.Object, e As System.EventArgs) Handles cmdBuscarNumero.Click
        Dim lcCierre As String = txtCargarCierre.Text.Trim()

        ' An empty box is rejected before the printer is touched.
        If lcCierre = "" Then
            MsgBox("Debe indicar el número de Cierre Z a leer.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim lnCierre As Int32 = 0
        ' TryParse only validates the input. The trimmed text, not lnCierre, is what goes to the
        ' printer, so leading zeros are kept. NumberStyles.None refuses a sign.
        If Not Int32.TryParse(lcCierre, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, lnCierre) Then
            MsgBox("El número de Cierre Z debe estar contener solo dígitos del 0 al 9.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim loImpresora As giFiscalGenerica = goContexto.mObtenerInstancia().loImpresora

        ' This is the same connect, read and disconnect sequence as the latest-closing handler,
        ' with the lookup done by number instead.
        If loImpresora IsNot Nothing AndAlso goConfiguracion.plCerrarPuertoAuto Then
            loImpresora.mConectarImpresoraAuto()
        End If

        If loImpresora Is Nothing OrElse Not loImpresora.plConexionAbierta Then
            loUltimoCierre = New goDatosCierre()
            MsgBox("No fue posible consultar en Cierre Z solicitado. Información Adicional: No fue posible conectarse a la impresora fiscal.", MsgBoxStyle.Exclamation)
        Else
            Cursor = Cursors.WaitCursor
            Try
                Try
                    loUltimoCierre = loImpresora.mLeerCierreDiaPorNumero(lcCierre)
                Catch ex As Exception
                    loUltimoCierre = New goDatosCierre()
                    MsgBox("No fue posible consultar en Cierre Z solicitado. Información Adicional: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                End Try
            Finally
                Cursor = Cursors.Default
                If goConfiguracion.plCerrarPuertoAuto Then
                    loImpresora.mDesconectarImpresora()
                End If
            End Try

            mMostrarCierre()

            ' After a search, a document value of exactly six characters that begins with [ and
            ' ends with ] is treated as the printer's reply for a closing it could not find. The
            ' record has already been shown before this warning appears.
            If loUltimoCierre.pcDocumento.Length = 6 AndAlso loUltimoCierre.pcDocumento.StartsWith("[") AndAlso loUltimoCierre.pcDocumento.EndsWith("]") Then
                MsgBox("No fue posible localizar el Cierre Z solicitado.", MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

    Private Sub mMostrarCierre()
        txtImpresora.Text = loUltimoCierre.pcImpresora
        txtDocumento.Text = loUltimoCierre.pcDocumento
        txtFecha.Text = loUltimoCierre.pdFecha.ToString("yyyyMMdd HH:mm:ss")

        ' Amounts are formatted with two decimals, while the invoice and credit-note counts
        ' further down use zero.
        txtMontoEfectivoFact.Text = goServicios.mFormatear(loUltimoCierre.pnBrutoEfectivo, 2)
        txtMontoTarjetaFact.Text = goServicios.mFormatear(loUltimoCierre.pnBrutoTarjeta, 2)
        txtMontoChequeFact.Text = goServicios.mFormatear(loUltimoCierre.pnBrutoCheque, 2)
        txtIvaFacturas.Text = goServicios.mFormatear(loUltimoCierre.pnFactura_Iva, 2)
        txtMontoDescuentoFact.Text = goServicios.mFormatear(loUltimoCierre.pnDescuento, 2)
        txtIvaDescuentoFact.Text = goServicios.mFormatear(loUltimoCierre.pnIvaDescuento, 2)
        txtTotalFacturas.Text = goServicios.mFormatear(loUltimoCierre.pnFactura_Cantidad, 0)
        txtUltimaFactura.Text = loUltimoCierre.pcFactura_Ultima

        txtMontoBrutoNcr.Text = goServicios.mFormatear(loUltimoCierre.pnNcr_Bruto, 2)
        txtIvaNcr.Text = goServicios.mFormatear(loUltimoCierre.pnNcr_Iva, 2)
        txtTotalNcrs.Text = goServicios.mFormatear(loUltimoCierre.pnNcr_Cantidad, 0)
        txtUltimaNcr.Text = loUltimoCierre.pcNcr_Ultima
    End Sub

    ''' <summary>
    ''' Stores loUltimoCierre in two steps. First it counts rows with the same tipo, documento and
    ''' ser_imp, and refuses to insert a closing already recorded for that printer and number. Then
    ''' it builds one INSERT with every field. Each failure shows a message and leaves the method
    ''' without inserting.
    ''' </summary>
    Private Sub mGuardarCierre()
        Dim laSB As New Text.StringBuilder()
        laSB.AppendLine("SELECT COUNT(*) AS Cantidad")
        laSB.AppendLine("FROM    Cierres_Diarios")
        laSB.AppendLine("WHERE   tipo = " & goDatos.mFormatoSQL(loUltimoCierre.pcTipo))
        laSB.AppendLine("    AND documento = " & goDatos.mFormatoSQL(loUltimoCierre.pcDocumento))
        laSB.AppendLine("    AND ser_imp = " & goDatos.mFormatoSQL(loUltimoCierre.pcImpresora))

        Dim laTabla As DataTable = Nothing
        ' A failing query is reported as either a connection problem or a missing table, because
        ' both cases end up here.
        Try
            laTabla = goDatos.mSeleccionar(laSB.ToString()).Tables(0)
        Catch ex As Exception
            MsgBox("No fue posible establecer comunicación con la base de datos, o esta no tiene creada la tabla Cierres_Diarios. Verifique y pruebe la configuración de la misma.", MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        ' Cantidad comes from COUNT(*), so one row is expected, and any count above zero blocks
        ' the insert.
        If laTabla.Rows.Count > 0 AndAlso CInt(laTabla.Rows(0)!Cantidad) > 0 Then
            MsgBox("No se puede guardar el Cierre Z: ya hay un cierre Z de la impresora """ & loUltimoCierre.pcImpresora & """ registrado con el número """ & loUltimoCierre.pcDocumento & """.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Setting Length to zero reuses the same builder for the INSERT text.
        laSB.Length = 0
        laSB.AppendLine("INSERT INTO Cierres_Diarios(")
        laSB.AppendLine("    tipo, fecha, documento, ser_imp,")
        laSB.AppendLine("    bas_efe, bas_tar, bas_che, tot_imp,")
        laSB.AppendLine("    num_fac, ult_num_fac,")
        laSB.AppendLine("    bas_ncr, imp_ncr, num_ncr, ult_num_ncr,")
        laSB.AppendLine("    bas_des, imp_des,")
        laSB.AppendLine("    equipo)")
        laSB.AppendLine("VALUES(")
        ' Values must match the column list position by position, so adding a column means adding
        ' it in both places.
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pcTipo) & ",")
        ' The KN_FECHA_HORA format writes both the date and the time of the closing.
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pdFecha, goDatos.enuFormatoFecha.KN_FECHA_HORA) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pcDocumento) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pcImpresora) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnBrutoEfectivo) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnBrutoTarjeta) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnBrutoCheque) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnFactura_Iva) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnFactura_Cantidad) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pcFactura_Ultima) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnNcr_Bruto) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnNcr_Iva) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnNcr_Cantidad) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pcNcr_Ultima) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnDescuento) & ",")
        laSB.AppendLine("    " & goDatos.mFormatoSQL(loUltimoCierre.pnIvaDescuento) & ",")
        ' equipo records the name of the machine that saved the closing.
        laSB.AppendLine("    " & goDatos.mFormatoSQL(My.Computer.Name) & ");")
        laSB.AppendLine("")
        laSB.AppendLine("")

        Try
            goDatos.mEjecutar(laSB.ToString())
        Catch ex As Exception
            MsgBox("No fue posible guardar el Cierre Z. Información Adicional: " & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        ' Reached only when mEjecutar returned without throwing.
        MsgBox("El Cierre Z número """ & loUltimoCierre.pcDocumento & """ fue guardado exitosamente.", MsgBoxStyle.Information)
    End Sub

    Private Sub txtCargarCierre_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtCargarCierre.KeyUp
        ' Enter triggers the button's own handler, so validation and printer handling are
        ' identical to a click.
        If e.KeyCode = Keys.Enter Then
            cmdBuscarNumero.PerformClick()
        End If
    End Sub
End Class
