''' <summary>
''' The DUI stand-in answers from stubs/DUI/kardex.csv: student 200001 has 75501 (OR 8.5) and 75502 (EX 5);
''' student 200003 has 75501 twice in one term (OR 5, then EU 8).
''' </summary>
Public Class KardexIndividualTests

    Private Shared Function Importar(ByVal clave_unica As String, ByVal r As Respuestas) As Boolean
        ' The single-student form: the clave unica goes to the constructor with empty cycle and
        ' term, and again to Inicia_Importacion with the entity.
        Using f As New FImportar_DUI(CONEXION, "PRUEBA", "019", clave_unica, "", "")
            f.Show()
            Return f.Inicia_Importacion(clave_unica, "019", "", False)
        End Using
    End Function

    <Fact>
    Public Sub Un_alumno_llega_a_Kardex_desde_el_servicio_DUI()
        BaseLimpia()
        Ejecutar("insert into Alumnos_Carreras values (200001, 'ABC', 1, 'L', true, 2020); insert into Materias_Plan values ('ABC', 1, 75501), ('ABC', 1, 75502)")
        Using r As New Respuestas()
            Assert.True(Importar("200001", r))
        End Using

        Dim dt As DataTable = Consultar("select clave_unica, clave_materia, tipo_examen, numero_oportunidad, rtrim(calificacion), edo_materia from Kardex order by clave_materia")
        Assert.Equal(2, dt.Rows.Count)
        ' 75501 with OR 8.5 is stored as exam type 1, grade 9, state A. 75502 with EX 5 becomes
        ' type 2 and state R.
        Assert.Equal({200001, 75501, 1, 1, "9", "A"}, dt.Rows(0).ItemArray)
        Assert.Equal({200001, 75502, 2, 1, "5", "R"}, dt.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub Tras_dos_oportunidades_el_examen_EU_toma_tipo_4_y_la_oportunidad_siguiente()
        BaseLimpia()
        ' Two failed ordinary attempts in 2025-2026 already hold opportunities 1 and 2 for 75501.
        Ejecutar("insert into Alumnos_Carreras values (200003, 'ABC', 1, 'L', true, 2020); insert into Materias_Plan values ('ABC', 1, 75501); " &
                 "insert into Kardex (clave_unica, clave_ciclo_escolar, periodo, clave_materia, tipo_examen, calificacion, edo_materia, numero_oportunidad) values " &
                 "(200003, '2025-2026', '01', 75501, 1, '5', 'R', 1), (200003, '2025-2026', '02', 75501, 1, '5', 'R', 2)")
        Using r As New Respuestas()
            Assert.True(Importar("200003", r))
        End Using

        Dim dt As DataTable = Consultar("select tipo_examen, numero_oportunidad, rtrim(calificacion) from Kardex where clave_ciclo_escolar = '2026-2027' order by tipo_examen")
        ' The current OR 5 continues the count at opportunity 3.
        Assert.Equal({1, 3, "5"}, dt.Rows(0).ItemArray)
        ' The EU 8 that follows is stored as exam type 4 with opportunity 4.
        Assert.Equal({4, 4, "8"}, dt.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub Una_clave_que_el_servicio_no_conoce_termina_en_error()
        BaseLimpia()
        Using r As New Respuestas()
            Assert.False(Importar("999999", r))
            ' Exactly two messages appear in order: the service's own error for the unknown key,
            ' then the generic import error.
            Assert.Equal({"DUI reporta: No se encontraron registros de kardex para la clave unica 999999", "Ocurrió un error al realizar la importacion de los datos"}, r.Textos)
        End Using
        ' The failed lookup writes nothing to either Kardex_DUI or Kardex.
        Assert.Equal(0, Consultar("select * from Kardex_DUI").Rows.Count + Consultar("select * from Kardex").Rows.Count)
    End Sub

End Class
