Namespace Global.ComunesCalif

    ''' <summary>
    ''' Grade formatting shared by the imports. Grades are read and written with a point as the
    ''' decimal separator.
    ''' </summary>
    Public Class Comunes

        Public Enum TIPOSEXAMEN_MEDICINA
            NORMAL_1y3 = 1
        End Enum

        ''' <summary>
        ''' One decimal, half away from zero, in the "dd.d" shape: "08.55" gives "08.6".
        ''' </summary>
        Public Function Redondea_Calificacion_Decimales(ByVal calificacion As String) As String
            Dim valor As Decimal = Decimal.Parse(calificacion.Trim, Globalization.CultureInfo.InvariantCulture)
            Return Math.Round(valor, 1, MidpointRounding.AwayFromZero).ToString("00.0", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A numeric grade comes back with no decimals when entero is set (one otherwise), rounded
        ''' half away from zero when redondear is set and cut otherwise: "8.5" with both gives "9".
        ''' Any other text comes back trimmed.
        ''' </summary>
        Public Function Formatear_Calificacion_WEB(ByVal calificacion As String, ByVal entidad As String, ByVal tipo_examen As TIPOSEXAMEN_MEDICINA, ByVal redondear As Boolean, ByVal entero As Boolean) As String
            Dim valor As Decimal
            If Not Decimal.TryParse(calificacion, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, valor) Then
                Return calificacion.Trim
            End If
            Dim decimales As Integer = If(entero, 0, 1)
            If redondear Then
                valor = Math.Round(valor, decimales, MidpointRounding.AwayFromZero)
            Else
                valor = Math.Truncate(valor * CDec(10 ^ decimales)) / CDec(10 ^ decimales)
            End If
            Return valor.ToString(If(entero, "0", "0.0"), Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
