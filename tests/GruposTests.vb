''' <summary>
''' Exercises the group import. Each test writes DBFs in the CAMPOS layout, runs them through an
''' open FImportar_Grupos_DUI, and then inspects ProfesoresMateriasHorario, Salones and GRUPOS_DUI.
''' The normal case imports two files of different terms in one dialog. The other three tests cancel
''' midway, refuse the unknown-teacher question, or feed files whose fields differ from CAMPOS. Each
''' of those three expects the import to return False and no rows in ProfesoresMateriasHorario
''' afterwards.
''' </summary>
Public Class GruposTests

    ''' <summary>
    ''' Field order matters. GRUPOS supplies values by position, and the test that drops capacidad
    ''' removes element 7 from each row to match.
    ''' </summary>
    Private Shared ReadOnly CAMPOS As String() = {"gpo_ant,C,3", "cve_gpo,C,3", "cic_esc,C,9", "per_imp,C,2", "cve_salon,C,20", "horario,C,40",
        "cve_mat,C,5", "capacidad,N,3", "cve_ent,C,3", "cve_maes,C,5", "inscritos,N,3", "proceso,L,1", "modif,D,8", "sal_ant,C,20"}

    ''' <summary>Group 001 meets in A1 on days 1 and 2; group 002 (5 hours) has an unknown teacher.</summary>
    Private Shared ReadOnly GRUPOS As String()() = {
        New String() {"", "001", "2026-2027", "01", "A1 A1", "07:0009:00 07:0009:00", "75501", "30", "019", "00101", "0", "T", "20261201", ""},
        New String() {"", "002", "2026-2027", "01", "B2", "07:0012:00", "75502", "25", "019", "00999", "0", "F", "20261201", ""}}

    ''' <summary>Runs each DBF in turn in one open dialog; the result is the last run's.</summary>
    Private Shared Function Importar(ByVal r As Respuestas, ByVal ParamArray dbfs As String()) As Boolean
        Using f As New FImportar_Grupos_DUI(CONEXION, "PRUEBA", "019")
            f.Show()
            ' Starts False, so calling with no files reports failure.
            Dim resultado As Boolean = False
            For Each dbf As String In dbfs
                Asignar(f, "strArchivo_Origen", dbf)
                resultado = f.Inicia_Importacion()
            Next
            Return resultado
        End Using
    End Function

    <Fact>
    Public Sub Importa_los_grupos_del_DBF_en_ProfesoresMateriasHorario()
        BaseLimpia()
        ' A group 099 already sits in the current cycle. The later count of two rows for 2026-2027
        ' shows the import replaces that cycle's schedule rather than adding to it.
        Ejecutar("insert into ProfesoresMateriasHorario (rpe_profesor, clave_materia, clave_grupo, clave_ciclo_escolar, periodo) values (101, 75501, '099', '2026-2027', '01')")
        ' A second file, of the term before, imported in the same open dialog.
        Dim anterior As String()() = {New String() {"", "003", "2025-2026", "02", "C3", "10:0012:00", "75501", "20", "019", "00101", "0", "T", "20261201", ""}}
        Using r As New Respuestas()
            Assert.True(Importar(r, EscribirDbf("grupos", CAMPOS, GRUPOS), EscribirDbf("grupos_anterior", CAMPOS, anterior)))
            ' Group 002 names teacher 00999, who is not in Profesores, so the import asks about
            ' him. Respuestas answers Yes and the group is kept.
            Assert.Contains(r.Textos, Function(t) t.Contains("Temporal Desconocido"))
        End Using

        Dim dt As DataTable = Consultar("select clave_grupo, clave_materia, rpe_profesor, clave_salon, dias, hora_inicio, hora_final, firma from ProfesoresMateriasHorario where clave_ciclo_escolar = '2026-2027' order by clave_grupo")
        Assert.Equal(2, dt.Rows.Count)
        ' Worked row: horario "07:0009:00 07:0009:00" holds two identical slots, giving dias "12",
        ' start 7 and end 9. The repeated room "A1 A1" is stored once as A1.
        Assert.Equal({"001", 75501, 101, "A1", "12", 7D, 9D, 1}, dt.Rows(0).ItemArray)
        ' The single 07:00 to 12:00 slot is stored with dias "6". The accepted unknown teacher is
        ' stored as rpe_profesor 0.
        Assert.Equal({"002", 75502, 0, "B2", "6", 7D, 12D, 1}, dt.Rows(1).ItemArray)
        ' The earlier-term file lands under 2025-2026 and leaves the 2026-2027 rows checked above
        ' as they were.
        Assert.Equal({"003"}, Consultar("select clave_grupo from ProfesoresMateriasHorario where clave_ciclo_escolar = '2025-2026'").Rows.Cast(Of DataRow).Select(Function(f) CStr(f(0))))
        ' Three rooms across both files: A1, B2 and C3. A1, named twice in group 001, counts once.
        Assert.Equal(3, Consultar("select * from Salones").Rows.Count)
    End Sub

    <Fact>
    Public Sub Cancelar_mientras_se_insertan_no_deja_el_semestre_a_medias()
        BaseLimpia()
        Using r As New Respuestas(), f As New FImportar_Grupos_DUI(CONEXION, "PRUEBA", "019")
            f.Show()
            ' Cancelar is pressed once the first group is in (the counter shows the second).
            Dim van As Control = f.Controls.Find("lab_van", True)(0)
            ' lab_van shows the group being processed. When it reads 2 the first group has already
            ' been handled, and setting cancelo then must stop the run with nothing of that first
            ' group left behind.
            AddHandler van.TextChanged, Sub() f.cancelo = f.cancelo OrElse van.Text = "2"
            Asignar(f, "strArchivo_Origen", EscribirDbf("grupos", CAMPOS, GRUPOS))
            Assert.False(f.Inicia_Importacion())
        End Using
        ' Zero rows here confirms the first group's inserts did not survive the cancel.
        Assert.Equal(0, Consultar("select * from ProfesoresMateriasHorario").Rows.Count)
    End Sub

    <Fact>
    Public Sub Sin_aceptar_al_profesor_desconocido_no_se_toca_el_horario()
        BaseLimpia()
        Using r As New Respuestas("Temporal Desconocido")
            ' Respuestas answers No to the unknown-teacher question, and the whole import then
            ' reports failure.
            Assert.False(Importar(r, EscribirDbf("grupos", CAMPOS, GRUPOS)))
        End Using
        Assert.Equal(0, Consultar("select * from ProfesoresMateriasHorario").Rows.Count)
    End Sub

    <Fact>
    Public Sub Rechaza_un_DBF_cuyos_campos_no_corresponden()
        BaseLimpia()
        ' Builds two bad layouts: CAMPOS without capacidad (with the rows trimmed at index 7 to
        ' match), and CAMPOS with capacidad declared as text instead of numeric.
        Dim sin_capacidad As String() = CAMPOS.Where(Function(c) Not c.StartsWith("capacidad")).ToArray
        Dim filas As String()() = GRUPOS.Select(Function(g) g.Where(Function(v, i) i <> 7).ToArray).ToArray
        Dim capacidad_texto As String() = CAMPOS.Select(Function(c) If(c.StartsWith("capacidad"), "capacidad,C,3", c)).ToArray

        Using r As New Respuestas()
            Assert.False(Importar(r, EscribirDbf("grupos_tipo", capacidad_texto, GRUPOS)))
            ' A numeric field declared as C is reported as a String type mismatch.
            Assert.Contains(r.Textos, Function(t) t.Contains("Tipo de Dato: String es diferente"))
            ' A missing field also makes the import fail; its message is not checked.
            Assert.False(Importar(r, EscribirDbf("grupos_falta", sin_capacidad, filas)))
        End Using
        ' Neither rejected file leaves rows in GRUPOS_DUI or in the schedule.
        Assert.Equal(0, Consultar("select * from GRUPOS_DUI").Rows.Count)
        Assert.Equal(0, Consultar("select * from ProfesoresMateriasHorario").Rows.Count)
    End Sub

End Class
