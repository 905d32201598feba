' Runs SQL against SQL Server through the connection string in goConfiguracion.pcBaseDeDatos.
' mSeleccionar loads every result set of a query into a DataSet, and mEjecutar runs a batch of
' statements inside one transaction. The mFormatoSQL overloads turn strings, numbers and dates
' into literal text for those batches. Each method opens and closes its own connection, so no
' connection is shared between calls; mProbarConexion tests a connection string passed in rather
' than the configured one.
Imports System.Data.SqlClient
Public Class goDatos


	Public Enum enuFormatoFecha
		KN_SOLO_FECHA
		KN_FECHA_HORA
	End Enum

	''' <summary>
	''' Returns True only when Open succeeds and leaves the connection not Closed; any exception
	''' from Open is swallowed and gives False.
	''' </summary>
	Public Shared Function mProbarConexion(ByVal lcConexion As String) As Boolean

		Dim loConexion As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(lcConexion)
		Dim lbRetorno As Boolean = False

		Try

			loConexion.Open()
			If loConexion.State <> ConnectionState.Closed Then
				lbRetorno = True
			End If

		Catch loExcepcion As Exception

		Finally

			Try
				loConexion.Close()
			Catch loExcepcion As Exception
			End Try

		End Try

		Return lbRetorno

	End Function

	Public Shared Function mSeleccionar(ByVal lcConsulta As String) As System.Data.DataSet

		Dim loDts As New System.Data.DataSet()
		Dim lcBaseDatos As String = goConfiguracion.pcBaseDeDatos

		If (String.IsNullOrEmpty(lcBaseDatos)) Then Throw New System.Exception("Debe configurar la cadena de conexión a la base de datos.")

		Dim loConexion As New System.Data.SqlClient.SqlConnection(lcBaseDatos)
		Dim loCmd As New SqlCommand(lcConsulta, loConexion)

		Try
			loConexion.Open()
		Catch loExcepcion As Exception
			Throw New ArgumentException("No se pudo establecer conexión con la base de datos. Verifique que la cadena y las credenciales de conexión sean correctas y que la base de datos esté disponible.")
		End Try

		Try

			Dim loRdr As SqlDataReader = loCmd.ExecuteReader

			' DataTable.Load moves the reader to its next result set and closes it after the last
			' one, so the loop adds one table per result set: a batch "SELECT 1; SELECT 2" yields
			' two tables.
			While loRdr.IsClosed = False
				Dim ltsTabla As New DataTable()

				ltsTabla.Load(loRdr)
				loDts.Tables.Add(ltsTabla)
			End While

		Catch loExcepcion As Exception
			Throw loExcepcion

		Finally
			loConexion.Close()
		End Try

		Return loDts

	End Function

	Public Shared Sub mEjecutar(ByVal lcSentencias As String)

		Dim lcBaseDatos As String = goConfiguracion.pcBaseDeDatos

		If String.IsNullOrWhiteSpace(lcBaseDatos) Then Throw New System.Exception("Debe configurar la cadena de conexión a la base de datos.")

		Dim loConexion As New SqlConnection(lcBaseDatos)
		Dim loCmd As SqlCommand
		Dim loTrn As SqlTransaction

		' Open sits outside the Try, so a connection failure surfaces as its own exception before
		' any transaction exists.
		loConexion.Open()

		loCmd = loConexion.CreateCommand()
		loTrn = loConexion.BeginTransaction()

		loCmd.Connection = loConexion
		loCmd.Transaction = loTrn

		Try

			loCmd.CommandText = lcSentencias

			loCmd.ExecuteNonQuery()

			' Se confirman los cambios realizados en SQL Server.
			loTrn.Commit()

		Catch loEx As Exception

			' Si hubo algún error, se revierten los cambios.
			Try
				' A failing rollback is ignored so that the statement's original exception is the
				' one rethrown.
				loTrn.Rollback()
			Catch loExRollback As Exception
			End Try

			Throw loEx

		Finally
			If loConexion.State <> ConnectionState.Closed Then loConexion.Close()
		End Try

	End Sub

	Public Shared Function mFormatoSQL(ByVal lcValor As String) As String

		' Null, empty or whitespace-only input becomes the empty literal ''; otherwise single
		' quotes are doubled, so O'Neil becomes 'O''Neil'.
		If String.IsNullOrWhiteSpace(lcValor) Then Return "''"

		Return "'" + lcValor.Replace("'", "''") + "'"

	End Function

	Public Shared Function mFormatoSQL(ByVal lnValor As Decimal) As String

		' The current culture may write 1,5; the comma becomes a point so SQL reads 1.5.
		Return lnValor.ToString.Replace(",", ".")

	End Function

	Public Shared Function mFormatoSQL(ByVal lnValor As Integer) As String

		Return lnValor.ToString

	End Function

	Public Shared Function mFormatoSQL(ByVal ldValor As Date, ByVal lnFormato As goDatos.enuFormatoFecha) As String


		' Invariant culture with the unseparated yyyyMMdd form; any enum value other than
		' KN_SOLO_FECHA adds a 24-hour time.
		If lnFormato = goDatos.enuFormatoFecha.KN_SOLO_FECHA Then
			Return "'" + ldValor.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) + "'"
		Else
			Return "'" + ldValor.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) + "'"
		End If

	End Function

End Class
