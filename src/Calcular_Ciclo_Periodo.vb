Namespace Global.Calcular_Ciclo_Periodo

    Public Class CicloEscolar
        Public Ciclo As String = ""
        Public Periodo As String = ""
    End Class

    ''' <summary>
    ''' Finds school cycles in CiclosEscolares.
    ''' </summary>
    Public Class Calcular

        Private ReadOnly cadena_conexion As String

        Public Sub New(ByVal cadena_conexion As String)
            Me.cadena_conexion = cadena_conexion
        End Sub

        ''' <summary>
        ''' actual gets the cycle whose dates hold fecha and anterior the one that started before it.
        ''' Throws when no cycle holds fecha. detalle, meses and detallado do not change the result.
        ''' </summary>
        Public Sub CalcularCicloEscolar(ByRef actual As CicloEscolar, ByRef anterior As CicloEscolar, ByVal detalle As String, ByVal meses As Integer, ByVal fecha As Date, ByVal detallado As Boolean)
            Dim DA As New SqlClient.SqlDataAdapter(" select top 2 clave_ciclo_escolar, periodo, fecha_fin from CiclosEscolares " & _
                                                   " where fecha_inicio <= @fecha order by fecha_inicio desc", cadena_conexion)
            DA.SelectCommand.Parameters.AddWithValue("@fecha", fecha)
            Dim DT As New DataTable
            DA.Fill(DT)
            If DT.Rows.Count = 0 OrElse CDate(DT.Rows(0)("fecha_fin")) < fecha Then
                Throw New InvalidOperationException("No hay ciclo escolar registrado para el " & fecha.ToShortDateString)
            End If
            actual.Ciclo = CStr(DT.Rows(0)("clave_ciclo_escolar")).Trim
            actual.Periodo = CStr(DT.Rows(0)("periodo")).Trim
            If DT.Rows.Count > 1 Then
                anterior.Ciclo = CStr(DT.Rows(1)("clave_ciclo_escolar")).Trim
                anterior.Periodo = CStr(DT.Rows(1)("periodo")).Trim
            End If
        End Sub

    End Class

End Namespace
