Namespace Global.InformacionDUI

    ''' <summary>
    ''' One kardex record of the DUI: the fields of its kardex DBF.
    ''' </summary>
    Public Class Registro
        Public cve_ent, cve_unica, cve_mat, cve_gpo, cic_esc, per_imp, tipo_exam, calif_fin, edo_mat, rpe_sinod, num_acta As String
        Public fecha_acta As Date
        Public asistencia As Boolean
    End Class

    ''' <summary>
    ''' Client of the DUI web service (address in the urlDUI setting).
    ''' </summary>
    Public Class ClassDUI

        ''' <summary>
        ''' Asks the service for the student's kardex records of the entity (and cycle, when one is
        ''' given), stages each one in Kardex_DUI and returns them by clave unica. Returns Nothing,
        ''' with the service's message or the failure in error, when there are none or the call
        ''' fails. The service answers a header line with the field names, then one record a line
        ''' (fecha_acta as yyyy-MM-dd, asistencia as T or F).
        ''' </summary>
        Public Function Kardex(ByVal facultad As String, ByVal clave_unica As String, ByVal ciclo As String, ByVal prueba As Boolean, ByRef [error] As String, ByVal sqlconexion As SqlClient.SqlConnection) As Dictionary(Of String, List(Of Registro))
            Dim texto As String
            Try
                Using cliente As New Net.WebClient
                    cliente.Encoding = Text.Encoding.UTF8
                    texto = cliente.DownloadString(Global.Importar_DUI_Service.My.Settings.urlDUI & "kardex?entidad=" & Uri.EscapeDataString(facultad) & _
                                                   "&clave_unica=" & Uri.EscapeDataString(clave_unica) & "&ciclo=" & Uri.EscapeDataString(If(ciclo, "")))
                End Using
            Catch ex As Net.WebException
                [error] = ex.Message
                If ex.Response IsNot Nothing Then
                    Using lector As New IO.StreamReader(ex.Response.GetResponseStream)
                        [error] = lector.ReadToEnd
                    End Using
                End If
                Return Nothing
            End Try

            Dim lineas As String() = texto.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim campos As New List(Of String)(lineas(0).Split(","c))
            Dim registros As New Dictionary(Of String, List(Of Registro))
            Dim cmd As New SqlClient.SqlCommand(" insert into Kardex_DUI (cve_ent, cve_unica, cve_mat, cve_gpo, cic_esc, per_imp, tipo_exam, calif_fin, edo_mat, rpe_sinod, num_acta, fecha_acta, asistencia) " & _
                                                " values (@cve_ent, @cve_unica, @cve_mat, @cve_gpo, @cic_esc, @per_imp, @tipo_exam, @calif_fin, @edo_mat, @rpe_sinod, @num_acta, @fecha_acta, @asistencia)", sqlconexion)
            Try
                sqlconexion.Open()
                For Each linea As String In lineas.Skip(1)
                    Dim valores As String() = linea.Split(","c)
                    Dim valor = Function(campo As String) valores(campos.IndexOf(campo)).Trim
                    Dim r As New Registro With {.cve_ent = valor("cve_ent"), .cve_unica = valor("cve_unica"), .cve_mat = valor("cve_mat"), _
                        .cve_gpo = valor("cve_gpo"), .cic_esc = valor("cic_esc"), .per_imp = valor("per_imp"), .tipo_exam = valor("tipo_exam"), _
                        .calif_fin = valor("calif_fin"), .edo_mat = valor("edo_mat"), .rpe_sinod = valor("rpe_sinod"), .num_acta = valor("num_acta"), _
                        .fecha_acta = Date.ParseExact(valor("fecha_acta"), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), _
                        .asistencia = valor("asistencia").ToUpper = "T"}
                    cmd.Parameters.Clear()
                    For Each campo As String In New String() {"cve_ent", "cve_unica", "cve_mat", "cve_gpo", "cic_esc", "per_imp", "tipo_exam", "calif_fin", "edo_mat", "rpe_sinod", "num_acta"}
                        cmd.Parameters.AddWithValue("@" & campo, valor(campo))
                    Next
                    cmd.Parameters.AddWithValue("@fecha_acta", r.fecha_acta)
                    cmd.Parameters.AddWithValue("@asistencia", r.asistencia.ToString)
                    cmd.ExecuteNonQuery()
                    If Not registros.ContainsKey(r.cve_unica) Then registros.Add(r.cve_unica, New List(Of Registro))
                    registros(r.cve_unica).Add(r)
                Next
            Catch ex As Exception
                [error] = ex.Message
                registros = Nothing
            Finally
                sqlconexion.Close()
            End Try
            Return registros
        End Function

    End Class

End Namespace
