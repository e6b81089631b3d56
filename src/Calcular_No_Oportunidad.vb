Namespace Global.Calcular_No_Oportunidad

    ''' <summary>
    ''' The opportunity numbers of one student's subject in one term, from the student's Kardex rows
    ''' for that subject.
    ''' </summary>
    Public Class CCalcularNoOportunidad

        Private ReadOnly clave_unica, clave_materia, ciclo, periodo, cadena_conexion As String

        Public Sub New(ByVal clave_unica As String, ByVal clave_materia As String, ByVal ciclo As String, ByVal periodo As String, ByVal cadena_conexion As String, ByVal clave_tipo_examen As Short, ByVal carrera As String, ByVal plan As Short, ByVal parcialesxmateria As Short)
            Me.clave_unica = clave_unica
            Me.clave_materia = clave_materia
            Me.ciclo = ciclo
            Me.periodo = periodo
            Me.cadena_conexion = cadena_conexion
        End Sub

        ''' <summary>
        ''' With N rows in earlier terms and M in the same term: oportunidad = N + 1 and
        ''' no_oportunidad = N + M + 1; estado is the state of the latest earlier row. When the query
        ''' fails, error holds its message and the outputs stay as they were.
        ''' </summary>
        Public Sub Calcula_Oportunidad_Nueva_DUI(ByRef [error] As String, ByRef oportunidad As Short, ByRef no_oportunidad As Short, ByRef estado As String, ByVal generacion As Short)
            Dim DA As New SqlClient.SqlDataAdapter(" select clave_ciclo_escolar, periodo, edo_materia from Kardex " & _
                                                   " where clave_unica = @clave_unica and clave_materia = @clave_materia " & _
                                                   " order by clave_ciclo_escolar, periodo", cadena_conexion)
            DA.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int).Value = clave_unica
            DA.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int).Value = clave_materia
            Dim DT As New DataTable
            Try
                DA.Fill(DT)
            Catch ex As Exception
                [error] = ex.Message
                Return
            End Try
            Dim termino As String = ciclo.Trim & "-" & periodo.Trim
            Dim anteriores As Short = 0, mismo_termino As Short = 0
            For Each fila As DataRow In DT.Rows
                Dim comparacion As Integer = String.CompareOrdinal(CStr(fila("clave_ciclo_escolar")).Trim & "-" & CStr(fila("periodo")).Trim, termino)
                If comparacion < 0 Then
                    anteriores += 1S
                    estado = CStr(fila("edo_materia")).Trim
                ElseIf comparacion = 0 Then
                    mismo_termino += 1S
                End If
            Next
            oportunidad = anteriores + 1S
            no_oportunidad = anteriores + mismo_termino + 1S
        End Sub

    End Class

End Namespace
