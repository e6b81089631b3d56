''' <summary>
''' Checks the student-enrollment import from start to finish. It seeds a clean database with plans,
''' a revalidation, group schedules and one earlier enrollment, then writes a four-row DBF and runs
''' FImportar_Alumnos_DUI on it. Afterwards it reads AlumnosInscripciones back. The run is expected
''' to succeed. The one line whose group has no schedule should be listed in the ALUMNOS window, and
''' the other three should be stored with their modality and revalidation key.
''' </summary>
Public Class AlumnosTests

    <Fact>
    Public Sub Inscribe_las_lineas_del_DBF_y_lista_las_que_fallan()
        BaseLimpia()
        ' Only group 001 gets schedule rows. A line that asks for any other group therefore has no
        ' schedule to match. Student 200009 is enrolled before the import but is not in the DBF.
        Ejecutar("insert into Alumnos_Carreras values (200001, 'ABC', 1, 'L', true, 2020), (200002, 'ABC', 1, 'L', true, 2020), (200003, 'ABC', 2, 'L', true, 2021); " &
                 "insert into Materias_Plan values ('ABC', 1, 75501), ('ABC', 1, 1001); insert into Materias_Revalidadas values ('ABC', 1, 75501, 75600); " &
                 "insert into ProfesoresMateriasHorario (rpe_profesor, clave_materia, clave_grupo, clave_ciclo_escolar, periodo) values (101, 75501, '001', '2026-2027', '01'), (101, 1001, '001', '2026-2027', '01'); " &
                 "insert into AlumnosInscripciones (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo) values (200009, 75501, '001', '2026-2027', '01')")
        Dim dbf As String = EscribirDbf("inscripciones", {"cve_unica,C,7", "cve_mat,C,5", "cve_gpo,C,3", "cic_esc,C,9", "per_imp,C,2", "fecha,D,8"}, {
            New String() {"200001", "75501", "001", "2026-2027", "01", "20261201"},
            New String() {"200001", "1001", "001", "2026-2027", "01", "20261201"},
            New String() {"200002", "75501", "009", "2026-2027", "01", "20261201"},
            New String() {"200003", "75501", "001", "2026-2027", "01", "20261202"}})

        ' Respuestas lives for the whole import, so any message box raised on the way is answered
        ' Yes and the run never waits on the UI.
        Using f As New FImportar_Alumnos_DUI(CONEXION, "PRUEBA", "019"), r As New Respuestas()
            f.Show()
            Asignar(f, "strArchivo_Origen", dbf)
            Assert.True(f.Inicia_Importacion())
            ' Only 200002 fails, because its group 009 has no row in ProfesoresMateriasHorario.
            ' The three lines that use group 001 go through.
            Assert.Equal("200002  75501 Ingles I  009  NO esta registrado el GRUPO", TextoDeVentana("ALUMNOS").Trim)
        End Using

        ' The four-digit key 1001 comes padded from its five-character field and is still a plain subject (4).
        Dim dt As DataTable = Consultar("select clave_unica, clave_materia, clave_grupo, tipo_modalidad, clave_materia_revalidacion_normal, inserto from AlumnosInscripciones order by clave_unica, clave_materia")
        ' Three rows means the enrollment of 200009 that was seeded before the import does not
        ' remain after it.
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal({200001, 1001, "001", 4, 1001, "PRUEBA"}, dt.Rows(0).ItemArray)
        Assert.Equal({200001, 75501, "001", 4, 75501, "PRUEBA"}, dt.Rows(1).ItemArray)
        ' For 75501, 200003 gets modality 5 and revalidation key 75600. 200001 gets the plain
        ' modality 4, with its own key repeated.
        Assert.Equal({200003, 75501, "001", 5, 75600, "PRUEBA"}, dt.Rows(2).ItemArray)
    End Sub

End Class
