Imports System.Reflection

''' <summary>
''' Tests FImportar_DUI reading a kardex DBF in its all-students and one-term modes. It also covers
''' the selector dialog that opens that import with a chosen scope, and the grade formatting and
''' state rules.
''' </summary>
Public Class KardexTests

    Private Shared ReadOnly CAMPOS As String() = {"cve_ent,C,3", "cve_unica,C,7", "cve_mat,C,5", "cve_gpo,C,3", "cic_esc,C,9", "per_imp,C,2", "tipo_exam,C,2",
        "calif_fin,C,4", "edo_mat,C,1", "rpe_sinod,C,5", "num_acta,C,6", "fecha_acta,D,8", "asistencia,L,1"}

    Private Shared Function Fila(ByVal cve_mat As String, ByVal ciclo As String, ByVal periodo As String, ByVal tipo As String, ByVal calificacion As String) As String()
        ' Every row is student 200001, entity 019, group 001, examiner 00101, state A and
        ' attended. Only subject, cycle, term, exam type and grade vary between rows.
        Return {"019", "200001", cve_mat, "001", ciclo, periodo, tipo, calificacion, "A", "00101", "A00001", "20261210", "T"}
    End Function

    ''' <summary>Student 200001 of ABC plan 1; an English row of the earlier term and one of this term.</summary>
    Private Shared Sub Alumno()
        BaseLimpia()
        ' The 2025-2026 failure counts as an earlier opportunity. The 2026-2027 row with grade
        ' VIEJ is the one an import of that term is expected to replace.
        Ejecutar("insert into Alumnos_Carreras values (200001, 'ABC', 1, 'L', true, 2020); insert into Materias_Plan values ('ABC', 1, 75501), ('ABC', 1, 75502), ('ABC', 1, 1001); " &
                 "insert into Kardex (clave_unica, clave_ciclo_escolar, periodo, clave_materia, tipo_examen, calificacion, edo_materia, numero_oportunidad) values " &
                 "(200001, '2025-2026', '02', 75501, 1, '5', 'R', 1), (200001, '2026-2027', '01', 75501, 1, 'VIEJ', 'A', 1)")
    End Sub

    Private Shared Function Importar(ByVal entidad As String, ByVal ciclo As String, ByVal periodo As String, ByVal r As Respuestas, ByVal ParamArray filas As String()()) As Boolean
        ' An empty clave unica selects the file-driven mode. Empty ciclo and periodo mean every
        ' term, while set values restrict the import to that one term.
        Using f As New FImportar_DUI(CONEXION, "PRUEBA", entidad, "", ciclo, periodo)
            f.Show()
            Asignar(f, "strArchivo_Origen", EscribirDbf("kardex", CAMPOS, filas))
            ' strArchivo_Origen is written by reflection after Show and before the import starts,
            ' since it is a private field.
            Return f.Inicia_Importacion("", entidad, ciclo, False)
        End Using
    End Function

    <Fact>
    Public Sub Todos_los_alumnos_del_DBF_llegan_a_Kardex()
        Alumno()
        Using r As New Respuestas()
            ' Three rows are imported: OR 8.5 and EU 9 for 75501, and OR AC for the four-digit key
            ' 1001.
            Assert.True(Importar("019", "", "", r, Fila("75501", "2026-2027", "01", "OR", "8.5"), Fila("75501", "2026-2027", "01", "EU", "9"), Fila("1001", "2026-2027", "01", "OR", "AC")))
        End Using

        ' The grade is rounded as in the single-student import; the four-digit key stays a plain subject (4).
        Dim dt As DataTable = Consultar("select clave_ciclo_escolar, tipo_examen, numero_oportunidad, rtrim(calificacion), edo_materia, rpe_profesor, modifico, tipo_modalidad from Kardex order by clave_ciclo_escolar, tipo_examen, clave_materia")
        ' Four rows: the kept 2025-2026 failure plus three current rows. VIEJ is gone.
        Assert.Equal(4, dt.Rows.Count)
        Assert.Equal({"2026-2027", 1, 1, "AC", "A", 101, "PRUEBA", 4}, dt.Rows(1).ItemArray)
        ' OR 8.5 rounds to 9 and takes opportunity 2, because the 2025-2026 failure counts as 1.
        Assert.Equal({"2026-2027", 1, 2, "9", "A", 101, "PRUEBA", 4}, dt.Rows(2).ItemArray)
        ' The EU row becomes exam type 4 with opportunity 3, one after this term's OR.
        Assert.Equal({"2026-2027", 4, 3, "9", "A", 101, "PRUEBA", 4}, dt.Rows(3).ItemArray)
    End Sub

    <Fact>
    Public Sub Por_semestre_solo_cambia_ese_semestre()
        Alumno()
        Using r As New Respuestas()
            ' The scope is 2026-2027 term 01, so the file's 2025-2026 row with grade 7 is ignored.
            Assert.True(Importar("018", "2026-2027", "01", r, Fila("75501", "2026-2027", "01", "OR", "8"), Fila("75501", "2025-2026", "02", "OR", "7")))
        End Using

        ' Entity 018 (CONTADURIA) stores its grades as dd.d.
        Dim dt As DataTable = Consultar("select clave_ciclo_escolar, rtrim(calificacion) from Kardex order by clave_ciclo_escolar")
        ' Still two rows: the seeded 2025-2026 grade 5 survives, and VIEJ is replaced by the
        ' file's 8.
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal({"2025-2026", "5"}, dt.Rows(0).ItemArray)
        Assert.Equal({"2026-2027", "08.0"}, dt.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub Un_ciclo_que_no_esta_en_CiclosEscolares_detiene_la_importacion()
        Alumno()
        Using r As New Respuestas()
            ' 2030-2031 is missing from CiclosEscolares, so the import stops and names the cycle
            ' in its message.
            Assert.False(Importar("019", "", "", r, Fila("75501", "2030-2031", "01", "OR", "8")))
            Assert.Contains(r.Textos, Function(t) t.Contains("Es necesario registrar los siguientes ciclos escolares") AndAlso t.Contains("2030-2031"))
        End Using
        ' Both seeded rows, VIEJ included, are left as they were.
        Assert.Equal(2, Consultar("select * from Kardex").Rows.Count)
    End Sub

    <Fact>
    Public Sub El_selector_abre_la_importacion_con_el_alcance_elegido()
        BaseLimpia()
        ' Each radio button maps to the clave_unica, ciclo and periodo handed to the import.
        ' rb_XSemestre takes the first combo entry, which is the current cycle 2026-2027 01.
        Dim alcances As New Dictionary(Of String, String()) From {
            {"rb_todos", {"", "", ""}}, {"rb_individual", {"200001", "", ""}}, {"rb_XSemestre", {"", "2026-2027", "01"}}}
        For Each alcance In alcances
            Using r As New Respuestas(), s As New FSeleccionaIndividual_Todos(CONEXION, "PRUEBA", "019")
                s.Show()
                CType(s.Controls.Find(alcance.Key, True)(0), RadioButton).Checked = True
                s.Controls.Find("TextBox1", True)(0).Text = "200001"
                CType(s.Controls.Find("cbCiclos", True)(0), ComboBox).SelectedIndex = 0
                CType(s.Controls.Find("b_continuar", True)(0), Button).PerformClick()
                ' Respuestas closes the modal import window but keeps a reference, so its private
                ' fields can still be read here.
                Dim importar As Form = r.Ventanas.Single
                Assert.Equal(alcance.Value, {Leer(importar, "clave_unica"), Leer(importar, "ciclo"), Leer(importar, "periodo")})
            End Using
        Next

        Using r As New Respuestas(), s As New FSeleccionaIndividual_Todos(CONEXION, "PRUEBA", "019")
            s.Show()
            CType(s.Controls.Find("rb_individual", True)(0), RadioButton).Checked = True
            ' A key containing a letter is refused with a message, and no import window opens.
            s.Controls.Find("TextBox1", True)(0).Text = "20A001"
            CType(s.Controls.Find("b_continuar", True)(0), Button).PerformClick()
            Assert.Empty(r.Ventanas)
            Assert.Equal({"La clave única debe tener sólo números"}, r.Textos)
        End Using

        ' With CiclosEscolares empty, the selector reports an error as soon as it opens and hides
        ' itself.
        Ejecutar("truncate CiclosEscolares")
        Using r As New Respuestas(), s As New FSeleccionaIndividual_Todos(CONEXION, "PRUEBA", "019")
            s.Show()
            Assert.Equal({"Ocurrió un error al buscar el ciclo escolar"}, r.Textos)
            Assert.False(s.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Reglas_de_calificacion()
        Using f As New FImportar_DUI(CONEXION, "PRUEBA", "019", "", "", "")
            ' Grades become dd.d: 8 gives 08.0, .5 gives 00.5, 8.55 gives 08.5 but 8.555 gives
            ' 08.6, and 100 gives -1. Text is trimmed and upper-cased, so " np " becomes NP.
            For Each caso In {({"8", "08.0"}), ({"8.5", "08.5"}), ({".5", "00.5"}), ({"10.", "10.0"}), ({"8.55", "08.5"}), ({"8.555", "08.6"}), ({"100", "-1"}), ({" np ", "NP"})}
                Assert.Equal(caso(1), f.Formatear_Calificacion_DUI(caso(0)))
            Next

            ' Regresa_Estado_Materia is private and is invoked by reflection. Passing an array
            ' lets the test see the change the method makes to its grade argument.
            Dim estado As MethodInfo = GetType(FImportar_DUI).GetMethod("Regresa_Estado_Materia", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' Each case is input, expected state, and the grade after the call. For example, 8.5
            ' gives A with grade 9, 5.99 gives R with grade 6, and NP gives R with NA.
            For Each caso In {({"8.5", "A", "9"}), ({"5.99", "R", "6"}), ({"AC", "A", "AC"}), ({"NA", "R", "NA"}), ({"NP", "R", "NA"})}
                Dim argumentos As Object() = {caso(0)}
                Assert.Equal(caso(1)(0), estado.Invoke(f, argumentos))
                Assert.Equal(caso(2), argumentos(0))
            Next
        End Using
    End Sub

End Class
