''' <summary>
''' Formats decimals in the application culture and appends timestamped lines to a daily log file,
''' whose path is fixed by the first logged line.
''' </summary>
Public Class goServicios


    ''' <summary>
    ''' Set once per process, so lines written after midnight still go to the first day's file.
    ''' </summary>
    Private Shared lcArchivoLog As String = String.Empty
  
    Public Shared Function mFormatear(ByVal lnNumero As Decimal, Optional ByVal lnDecimales As Integer = 2) As String

        Dim lcMascara As String
        ' Any positive count gives two decimals and zero or less gives none, so 3.14159 becomes
        ' 3.14 or 3.
        If lnDecimales > 0 Then
            lcMascara = "0.00"
        Else
            lcMascara = "0"
        End If

        Return lnNumero.ToString(lcMascara, My.Application.Culture)

    End Function


    Public Shared Sub mLog(ByVal lcTexto As String)

        If goConfiguracion.plGuardarLog = False Then Exit Sub

        If String.IsNullOrEmpty(lcArchivoLog) Then
            lcArchivoLog = String.Format("{0}/log_{1}.txt", goConfiguracion.mObtenerCarpetaTemporal(), Date.Now.ToString("yyyy-MM-dd"))
        End If

        My.Computer.FileSystem.WriteAllText(lcArchivoLog, Date.Now.ToString("yyyy.MM.dd HH:mm:ss.fff") & " - " & lcTexto & vbNewLine, True)

    End Sub


End Class
