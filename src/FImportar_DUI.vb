' Imports kardex rows (student exam records) from a `.dbf` file or from a web service into the SQL
' staging table `kardex_DUI`, cleans them there, and then inserts them one by one into the kardex
' through stored procedures. Clicking Start chooses the file, or skips that step when one student
' key was given. `Iniciar_Copia_DBF_SQL` fills the staging table, and
' `Ejecuta_Importacion_Kardex_BD` runs the server-side update. RPE and cycle checks follow, then
' English records are deleted, and `ImportarUno` or `ImportaTodos` writes each row through
' `Inserta_Kardex_BD`. Most database methods share the one `sqlconexion`, opening and closing it
' around each call. The shared `cancelo` flag is polled after `Application.DoEvents` so the Cancel
' button can stop long loops. `Mostrar_Ocultar_Texto_Estado` drives four progress stages.
Imports System.IO

Public Class FImportar_DUI
    ''' <summary>
    ''' Set by the Cancel button and by failed checks such as missing cycles or a failed RPE query.
    ''' Loops test it right after `Application.DoEvents`, because that is the only point where a
    ''' click on Cancel can be processed while the UI thread is busy.
    ''' </summary>
    Public cancelo As Boolean = False
    ''' <summary>
    ''' Shared by most query methods, each of which opens and closes it itself. The calls must run
    ''' one after another, because `Open` on a `SqlConnection` that is already open throws.
    ''' `Copiar_DT_SQL` opens its own separate connection instead.
    ''' </summary>
    Private sqlconexion As System.Data.SqlClient.SqlConnection
    Private cadena_conexion As String
    Private usuario As String
    Private strArchivo_Origen As String = ""
    ''' <summary>
    ''' An empty key selects the whole-file path: file dialog, DBF bulk copy and `ImportaTodos`. A
    ''' non-empty key selects the single-student path: no dialog, the web service, `ImportarUno`,
    ''' and key-filtered queries.
    ''' </summary>
    Private clave_unica As String = ""
    ''' <summary>
    ''' Read once in `Form1_Load` from the facultad table and passed unchanged to every opportunity
    ''' calculation.
    ''' </summary>
    Private parcialesxmateria As Short
    ''' <summary>
    ''' Compared with `CONTADURIA` in `Inserta_Kardex_BD` to decide whether grades are reformatted.
    ''' It is also passed to the grade-formatting library and to the web service.
    ''' </summary>
    Private strFacultad As String = ""
    ''' <summary>
    ''' The three install folders are probed by `Regresa_Ruta_Valida` in the order `RUTA2`, `RUTA1`,
    ''' `RUTA3`.
    ''' </summary>
    Private Const RUTA1 As String = "C:\Program Files\Instituto Ejemplo\SIAE\"
    Private Const RUTA2 As String = "C:\Archivos de Programa\Instituto Ejemplo\SIAE\"
    Private Const RUTA3 As String = "C:\Program Files (x86)\Instituto Ejemplo\SIAE\"
    Private oledbconexion As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Used only for rounding grades longer than four characters in `Formatear_Calificacion_DUI`.
    ''' </summary>
    Private OBJ_COMUNES As New ComunesCalif.Comunes
    ''' <summary>
    ''' When `ciclo` is non-empty, `Eliminar_Ingles_Kardex_BD` deletes English records by cycle and
    ''' period, even if a student key is also set.
    ''' </summary>
    Private ciclo As String
    Private periodo As String
    Private Const CONTADURIA As String = "018"

#Region "COPIAR_ARCHIVO"
    ''' <summary>
    ''' Runs after the constructor, so `sqlconexion` already exists when `parcialesxmateria` is
    ''' queried here. If that query fails, `parcialesxmateria` ends as 0.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Single selection and the `.dbf` filter match `Importar_DBF_SQL`, which reads exactly one
        ' table named after the chosen file.
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.Filter = "(*.dbf)|*.dbf"
        parcialesxmateria = ConsultaParcialesxMateria_TE()
    End Sub
    ''' <summary>
    ''' With this constructor `clave_unica` and `strFacultad` stay empty, so Start always takes the
    ''' whole-file path and no grade is reformatted for `CONTADURIA`.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        cadena_conexion = My.Settings.conexion
        sqlconexion = New System.Data.SqlClient.SqlConnection(cadena_conexion)
        usuario = "YO"
    End Sub
    Public Sub New(ByVal cad_conexion As String, ByVal modifico As String, ByVal clave_entidad As String, ByVal cve_unica As String, ByVal ciclo As String, ByVal periodo As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        My.Settings.ChangeConnectionString = cad_conexion
        cadena_conexion = cad_conexion
        sqlconexion = New System.Data.SqlClient.SqlConnection(cadena_conexion)
        usuario = modifico
        clave_unica = cve_unica
        strFacultad = clave_entidad
        Me.ciclo = ciclo
        Me.periodo = periodo
    End Sub

    ''' <summary>
    ''' Runs the stages after the file has been chosen. Stage 2 is staging plus the server update;
    ''' stage 3 is RPE cleanup and the cycle check; stage 4 is deletion of English records and the
    ''' per-row kardex insert. The only `True` result is at the end of stage 4. Early returns caused
    ''' by `cancelo` leave the flag set for the caller to reset. The fall-through paths reset it at
    ''' the bottom.
    ''' </summary>
    Public Function Inicia_Importacion(ByVal clave_unica As String, ByVal facultad As String, ByVal clave_ciclo_escolar As String, ByVal prueba As Boolean) As Boolean
        Application.DoEvents()
        ' `AndAlso` makes the server-side update run only after the staging table was filled
        ' successfully. Otherwise it would work on an empty or stale `kardex_DUI`.
        If Iniciar_Copia_DBF_SQL(clave_unica, facultad, clave_ciclo_escolar, prueba) AndAlso Ejecuta_Importacion_Kardex_BD() Then
            'INICIA PROCESO BUSCAR RPES QUE NO SE ENCUENTRAN Y ASIGNARLES EL "0"
            Application.DoEvents()
            ' Switching to `Blocks` stops the marquee animation, and the increment marks the stage
            ' as finished.
            ProgressBar2.Style = ProgressBarStyle.Blocks
            ProgressBar2.Increment(100)
            ProgressBar2.Refresh()

            Application.DoEvents()
            ProgressBar3.Enabled = True
            ProgressBar3.Style = ProgressBarStyle.Marquee
            ProgressBar3.Refresh()
            ' Step 3 turns the stage-2 label to "Hecho" and shows stage 3 as processing.
            Mostrar_Ocultar_Texto_Estado(3)

            Application.DoEvents()
            If cancelo Then
                Return False
            End If
            'Actualizar los RPES que NO EXISTEN
            Actualiza_RPES_que_NO_Validos_TE()

            Application.DoEvents()
            ' A non-empty result lists cycles used in the staged rows that are not registered. The
            ' import stops with `cancelo` set, so the caller's Cancel handler resets the screen
            ' without asking.
            Dim Existen_Ciclos As String = MComun.Verificar_Ciclos_Existentes_TE(sqlconexion)
            If Existen_Ciclos <> "" Then
                MessageBox.Show("No es posible continuar con el proceso." & vbNewLine & "Es necesario registrar los siguientes ciclos escolares: " & vbNewLine & vbNewLine & Existen_Ciclos & vbNewLine & " en la tabla de Ciclos Escolares", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                cancelo = True
                Return False
            End If


            ' `Nothing` here means either that every RPE was found or that the query failed. The
            ' failure case is told apart by `cancelo`, which the next check tests.
            Dim DT_RPRES_NO_EXISTEN As DataTable = Consulta_RPES_que_NO_Existen_TE(clave_unica)
            Dim FrmRPES As RPES = Nothing
            Application.DoEvents()
            If cancelo Then
                Return False
            End If
            If DT_RPRES_NO_EXISTEN IsNot Nothing AndAlso DT_RPRES_NO_EXISTEN.Rows.Count > 0 Then
                'MUESTRA MENSAJE SI QUIERES COMENZAR CON LA IMPORTACION DE DATOS
                FrmRPES = New RPES
                ' The RPE list opens just to the right of this form. Making it an owned form lets
                ' step 7 find it among `OwnedForms` and close it by name.
                FrmRPES.Location = New Point(Me.Location.X + Me.Width + 1, Me.Location.Y)
                FrmRPES.AllowTransparency = True
                Me.AddOwnedForm(FrmRPES)
                FrmRPES.Carga_RPES(DT_RPRES_NO_EXISTEN, "rpe_SINOD")
                Application.DoEvents()
                FrmRPES.Show()
                Application.DoEvents()

                ' Answering No leaves the unknown RPEs untouched, hides all stage labels through
                ' step 6, and returns `False` before anything is written to the kardex.
                If MessageBox.Show("Se encontraron RPES de Profesores," & vbNewLine & "que NO están registrados en la Base de Datos." & vbNewLine & vbNewLine & "Estos serán sustituidos por un Profesor 'Temporal Desconocido'." & vbNewLine & vbNewLine & "¿ Desea comenzar con la Importación de Datos?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
                    Application.DoEvents()
                    'Si NO Actualiza RPES NO Encontrados, se cancela la importación
                    ProgressBar3.Style = ProgressBarStyle.Blocks
                    ProgressBar3.Increment(0)
                    ProgressBar3.Refresh()

                    Application.DoEvents()
                    Mostrar_Ocultar_Texto_Estado(6)
                    Return False
                End If
                Application.DoEvents()
                ' Sets every unknown RPE to 0. A `False` result, whether from an error or because
                ' no row was updated, abandons the import the same way as answering No.
                If Not Actualiza_RPES_que_NO_Encontrados_TE() Then
                    'Se canceló la Importación
                    Application.DoEvents()
                    ProgressBar3.Style = ProgressBarStyle.Blocks
                    ProgressBar3.Increment(0)
                    ProgressBar3.Refresh()

                    Application.DoEvents()
                    Mostrar_Ocultar_Texto_Estado(6)
                    Return False
                End If
                Application.DoEvents()
                If cancelo Then
                    Return False
                End If
            End If

            Application.DoEvents()
            ProgressBar3.Style = ProgressBarStyle.Blocks
            ProgressBar3.Increment(100)
            ProgressBar3.Refresh()

            ' FINALIZA PROCESO DE BUSQUEDA DE RPES QUE NO SE ENCUENTRAN

            'INICIA PROCESO DE ACTUALIZACIÓN DE KARDEX
            Application.DoEvents()
            ProgressBar4.Enabled = True
            ProgressBar4.Style = ProgressBarStyle.Marquee
            ProgressBar4.Refresh()
            Mostrar_Ocultar_Texto_Estado(4)

            Application.DoEvents()
            ' Answering No skips both the deletion and the insert. Execution then falls through to
            ' the reset at the bottom and returns `False`.
            If MessageBox.Show("A continuación serán eliminados los registros de INGLÉS " & vbNewLine & vbNewLine & "de KARDEX para ser Actualizados." & vbNewLine & vbNewLine & "¿ Desea Continuar ?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                If cancelo Then
                    Return False
                End If
                'ELIMINAR ALUMNOS DE INGLES DE KARDEX
                Application.DoEvents()
                ' Deletes the English records and returns the `DataSet` whose five tables feed the
                ' import loops: 0 students, 1 staged kardex rows, 2 students with two records, 3
                ' subjects per plan, 4 revalidations. If it returns `Nothing`, no row is inserted,
                ' yet stage 4 is still marked done and `True` is returned.
                Dim DS_ARCHIVOS_DBF As DataSet = Eliminar_Ingles_Kardex_BD(clave_unica, ciclo, periodo)

                Application.DoEvents()
                If cancelo Then
                    Return False
                End If
                If DS_ARCHIVOS_DBF IsNot Nothing Then
                    Application.DoEvents()
                    ' The result of either import method is not read. A cancel inside the loops
                    ' therefore still reaches the `Return True` below, unless a later `cancelo`
                    ' check returns first.
                    If clave_unica <> "" Then
                        ImportarUno(DS_ARCHIVOS_DBF, clave_unica)
                    Else
                        ImportaTodos(DS_ARCHIVOS_DBF)
                    End If
                End If

                Application.DoEvents()
                ProgressBar4.Style = ProgressBarStyle.Blocks
                ProgressBar4.Increment(100)
                ProgressBar4.Refresh()

                Mostrar_Ocultar_Texto_Estado(5)
                Application.DoEvents()
                ' On success the Start button is re-enabled and Cancel is hidden. Step 6 is not
                ' used here, so the four green "Hecho" labels stay visible.
                b_iniciar_proceso.Enabled = True
                b_iniciar_proceso.Refresh()
                b_cancelar.Visible = False
                b_cancelar.Refresh()
                Return True

            Else
                'FINALIZA PROCESO DE ACTUALIZACIÓN DE KARDEX SIN EJECUTAR
                Application.DoEvents()
                ProgressBar4.Style = ProgressBarStyle.Blocks
                ProgressBar4.Increment(0)
                ProgressBar4.Refresh()

                Mostrar_Ocultar_Texto_Estado(6)
                Application.DoEvents()
            End If
        Else
            Application.DoEvents()
            ' Reached when clearing or filling the staging table failed, or when
            ' `Actualizar_KARDEX_DUI` did not report 1.
            MessageBox.Show("Ocurrió un error al realizar la importacion de los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
            ProgressBar2.Style = ProgressBarStyle.Blocks
            ProgressBar2.Increment(0)
            ProgressBar2.Refresh()

            Mostrar_Ocultar_Texto_Estado(6)
            Application.DoEvents()
        End If
        ' Reached after a declined deletion or a failed stage 2. Clearing `cancelo` means the
        ' caller's Cancel handler will ask the user for confirmation.
        cancelo = False
        Return False

    End Function



    ''' <summary>
    ''' Imports one student. The first loop takes career, plan, active flag and generation from the
    ''' student's row in table 0, corrected through table 2. The second loop walks table 1 and, for
    ''' each row with the same key, reclassifies English exams, maps the subject key, computes the
    ''' opportunity and inserts the row. Returns `False` on cancel or when the student is not found.
    ''' </summary>
    Private Function ImportarUno(ByVal DS_ALUMNOS As DataSet, ByVal cve_unica As String) As Boolean
        Dim carrera As String = ""
        Dim plan As Short = 0
        Dim cve_error As String = ""
        Dim Act_x_alumno As Short = 0
        Dim no_opor As Short = 0
        Dim activo_alumno As Short = 0
        Dim generacion As Short
        ' 4 is the normal modality; 5 marks a row whose subject key was revalidated into a higher
        ' plan.
        Dim tipo_modalidad As Short = 4

        ' The total is unknown until the student is found, so "?" is shown until table 1 has been
        ' counted.
        lab_son.Text = "?"
        lab_son.Refresh()
        For i As Long = 0 To DS_ALUMNOS.Tables(0).Rows.Count - 1
            Application.DoEvents()
            If cancelo Then
                Return False
            End If

            ' Both keys go through `CLng`, so leading zeros or padding do not prevent a match. A
            ' non-numeric key raises an exception that is not caught here.
            If CLng(DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica")) = CLng(cve_unica) Then
                carrera = DS_ALUMNOS.Tables(0).Rows(i).Item("clave_carrera")
                plan = DS_ALUMNOS.Tables(0).Rows(i).Item("clave_plan_estudios")
                activo_alumno = IIf(DS_ALUMNOS.Tables(0).Rows(i).Item("activo") = True, 1, 0)
                generacion = DS_ALUMNOS.Tables(0).Rows(i).Item("generacion")
                'Verifica si el Alumno está en 2 registros, saca sus datos
                Validar_Alumno_2_Registros_AlumnosCarreras(DS_ALUMNOS.Tables(2), DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), carrera, plan, DS_ALUMNOS.Tables(0), activo_alumno)
                Exit For
            End If
        Next i

        Dim Tipo_Examen As String = ""
        Dim claveTipoExamen As Short = 0

        ' An empty career means no row in table 0 matched the key.
        If carrera <> "" Then
            Dim planNuevo As Short = 0
            ' The total shown is every row in table 1, and `lab_van` shows the position `j + 1`.
            ' The counter can therefore jump, because rows of other students are skipped silently.
            lab_son.Text = DS_ALUMNOS.Tables(1).Rows.Count.ToString
            lab_son.Refresh()
            For j As Long = 0 To DS_ALUMNOS.Tables(1).Rows.Count - 1
                Application.DoEvents()
                If (CLng(cve_unica) = CLng(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_unica"))) Then
                    'Se realiza 
                    claveTipoExamen = DS_ALUMNOS.Tables(1).Rows(j).Item("clave_tipo_examen")
                    ' Only type-1 rows with exam code EU, DC or EA are candidates for
                    ' reclassification. Every other row keeps the exam type read from the staging
                    ' table.
                    If DS_ALUMNOS.Tables(1).Rows(j).Item("clave_tipo_examen") = 1 AndAlso (DS_ALUMNOS.Tables(1).Rows(j).Item("tipo_exam") = "EU" OrElse DS_ALUMNOS.Tables(1).Rows(j).Item("tipo_exam") = "DC" OrElse DS_ALUMNOS.Tables(1).Rows(j).Item("tipo_exam") = "EA") Then

                        ' `True` when, for this subject, cycle and period, the staged rows include
                        ' both an EU, DC or EA record and a type-1 record with another code. Those
                        ' staged rows are then set to type 4, and this row is inserted as type 4.
                        If Modificar_Registro_Ingles_a_Regu(cve_unica, DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat"), DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), DS_ALUMNOS.Tables(1), Tipo_Examen) Then
                            If Actualizar_Kardex_DUI_TipoExamen_TE(cve_unica, DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat"), DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), Tipo_Examen) = False Then

                            Else
                                claveTipoExamen = 4
                            End If
                        End If

                    End If
                    'BUSCA SI HA CAMBIADO DE CLAVE DE MATERIA, SI ES CASO LO ACTUALIZA
                    Dim claveMateria As String = ActualizaClaveMateria(CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat")).Trim, cve_unica, carrera, plan, DS_ALUMNOS.Tables(3), DS_ALUMNOS.Tables(4), planNuevo)
                    'OBTIENE EL NUMERO DE OPORTUNIDAD
                    Dim Opor_Insertar As Short = Cacular_Numero_Oportunidad_Nueva(cve_unica, claveMateria, DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), Me.cadena_conexion, claveTipoExamen, carrera, plan, Act_x_alumno, no_opor, False, Me.parcialesxmateria, generacion)
                    Dim Tipo_Exam_Insertar As Short = claveTipoExamen
                    ' As in ImportaTodos: type 4 rows take the opportunity returned above; every
                    ' other type takes Act_x_alumno.
                    If claveTipoExamen <> 4 Then
                        Opor_Insertar = Act_x_alumno
                    End If

                    Application.DoEvents()
                    If cancelo Then
                        Return False
                    End If

                    Application.DoEvents()
                    ' The staged state is only a starting value. `Ajusta_Datos_Excepcion` replaces
                    ' it with one derived from the grade.
                    Dim edoMateria As Char = CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("edo_mat")).Trim
                    ' Unlike `ImportaTodos`, the grade is not trimmed here. If a padded "AC "
                    ' arrives, it fails the exact "AC" test in `Regresa_Estado_Materia` and is
                    ' rewritten to "NA".
                    Dim calificacion As String = DS_ALUMNOS.Tables(1).Rows(j).Item("calif_fin")
                    ' Example: a key revalidated under a higher plan (plan 1, planNuevo 3)
                    ' gives 5. An unchanged key gives 4. A key swapped by the exception table
                    ' leaves planNuevo equal to plan, which also gives 4.
                    If claveMateria <> CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat")).Trim AndAlso Not plan = planNuevo Then
                        tipo_modalidad = 5
                    Else
                        tipo_modalidad = 4
                    End If
                    Ajusta_Datos_Excepcion(CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_ent")).Trim, plan, edoMateria, calificacion)

                    ' The 1/0 attendance flag goes in as numero_asistencias. A failed insert
                    ' shows its error and does not stop the loop.
                    If Inserta_Kardex_BD(DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), claveMateria, DS_ALUMNOS.Tables(1).Rows(j).Item("cve_gpo"), Tipo_Exam_Insertar, CInt(DS_ALUMNOS.Tables(1).Rows(j).Item("rpe_sinod")), DS_ALUMNOS.Tables(1).Rows(j).Item("num_acta"), DS_ALUMNOS.Tables(1).Rows(j).Item("fecha_acta"), usuario, Opor_Insertar, cve_error, IIf(DS_ALUMNOS.Tables(1).Rows(j).Item("asistencia") = True, 1, 0), tipo_modalidad, calificacion, edoMateria, cve_unica, carrera, plan, activo_alumno, generacion) <> INSERCION.BIEN Then
                        MessageBox.Show(cve_error, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ' Advances the visible counter after each attempted insert, including failed
                    ' ones.
                    lab_van.Text = j + 1
                    lab_van.Refresh()
                    Application.DoEvents()
                    If cancelo Then
                        Return False
                    End If
                End If
                If cancelo Then
                    Return False
                End If
            Next j
        Else
            MessageBox.Show("Ocurrió un error no se encontraron Datos del Alumno", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Imports every staged student. Each student row in table 0 is handled once; then all of table
    ''' 1 is scanned for rows with that key, so the work grows with students times rows. Per row the
    ''' steps match `ImportarUno`, except that the opportunity calculator is built directly and the
    ''' grade is trimmed. Returns silently on cancel.
    ''' </summary>
    Private Sub ImportaTodos(ByVal DS_ALUMNOS As DataSet)

        Dim alumnos_verificados As New ArrayList
        Dim carrera As String = ""
        Dim plan As Short = 0
        Dim cve_error As String = ""
        Dim Act_x_alumno As Short = 0
        Dim no_opor As Short = 0
        Dim edo_materia As String = ""
        Dim activo_alumno As Short = 0
        Dim tipo_modalidad As Short = 4

        lab_son.Text = DS_ALUMNOS.Tables(0).Rows.Count
        lab_son.Refresh()
        For i As Long = 0 To DS_ALUMNOS.Tables(0).Rows.Count - 1
            lab_van.Text = i + 1
            lab_van.Refresh()
            ' Only the active flag is cleared per student. Career and plan are overwritten by the
            ' next student's row before they are used, so they never carry over.
            activo_alumno = 0

            Application.DoEvents()
            If cancelo Then
                Return
            End If

            'SI NO HA SIDO VERIFICADO EL ALUMNO ENTRA AL IF
            If Not Alumno_Verificado(alumnos_verificados, DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica")) Then

                carrera = DS_ALUMNOS.Tables(0).Rows(i).Item("clave_carrera")
                plan = DS_ALUMNOS.Tables(0).Rows(i).Item("clave_plan_estudios")
                activo_alumno = IIf(DS_ALUMNOS.Tables(0).Rows(i).Item("activo") = True, 1, 0)
                Application.DoEvents()
                'Verifica si el Alumno está en 2 registros, saca sus datos
                Validar_Alumno_2_Registros_AlumnosCarreras(DS_ALUMNOS.Tables(2), DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), carrera, plan, DS_ALUMNOS.Tables(0), activo_alumno)

                Application.DoEvents()
                If cancelo Then
                    Return
                End If

                Dim Tipo_Examen As String = ""
                Dim claveTipoExamen As Short = 0
                Dim planNuevo As Short = 0
                For j As Long = 0 To DS_ALUMNOS.Tables(1).Rows.Count - 1
                    Application.DoEvents()
                    If CLng(DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica")) = CLng(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_unica")) Then

                        'Se realiza 
                        claveTipoExamen = DS_ALUMNOS.Tables(1).Rows(j).Item("clave_tipo_examen")
                        If DS_ALUMNOS.Tables(1).Rows(j).Item("clave_tipo_examen") = 1 AndAlso (DS_ALUMNOS.Tables(1).Rows(j).Item("tipo_exam") = "EU" OrElse DS_ALUMNOS.Tables(1).Rows(j).Item("tipo_exam") = "DC" OrElse DS_ALUMNOS.Tables(1).Rows(j).Item("tipo_exam") = "EA") Then

                            If Modificar_Registro_Ingles_a_Regu(DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat"), DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), DS_ALUMNOS.Tables(1), Tipo_Examen) Then
                                If Actualizar_Kardex_DUI_TipoExamen_TE(DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat"), DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), Tipo_Examen) = False Then

                                Else
                                    claveTipoExamen = 4
                                End If
                            End If

                        End If
                        'BUSCA SI HA CAMBIADO DE CLAVE DE MATERIA, SI ES CASO LO ACTUALIZA
                        Dim claveMateria As String = ActualizaClaveMateria(CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat")).Trim, DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), carrera, plan, DS_ALUMNOS.Tables(3), DS_ALUMNOS.Tables(4), planNuevo)
                        'OBTIENE EL NUMERO DE OPORTUNIDAD
                        Dim Calcular_No_Opor As New Calcular_No_Oportunidad.CCalcularNoOportunidad(DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), claveMateria, DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), Me.cadena_conexion, claveTipoExamen, carrera, plan, parcialesxmateria)
                        Application.DoEvents()
                        Calcular_No_Opor.Calcula_Oportunidad_Nueva_DUI(cve_error, Act_x_alumno, no_opor, edo_materia, DS_ALUMNOS.Tables(0).Rows(i).Item("generacion"))
                        Application.DoEvents()
                        Calcular_No_Opor = Nothing
                        Dim Tipo_Exam_Insertar As Short
                        Dim Opor_Insertar As Short
                        If cancelo Then
                            Return
                        End If
                        If claveTipoExamen <> 4 Then
                            Opor_Insertar = Act_x_alumno
                            Tipo_Exam_Insertar = claveTipoExamen
                        Else
                            Opor_Insertar = no_opor
                            Tipo_Exam_Insertar = claveTipoExamen
                        End If

                        Application.DoEvents()
                        Dim edoMateria As Char = CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("edo_mat")).Trim
                        ' Trimming here lets letter grades such as "AC" match exactly in
                        ' `Regresa_Estado_Materia`.
                        Dim calificacion As String = CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("calif_fin")).Trim
                        If claveMateria <> CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_mat")).Trim AndAlso Not plan = planNuevo Then
                            tipo_modalidad = 5
                        Else
                            tipo_modalidad = 4
                        End If
                        ' As in ImportarUno, both the state and the grade are rewritten.
                        Ajusta_Datos_Excepcion(CStr(DS_ALUMNOS.Tables(1).Rows(j).Item("cve_ent")).Trim, plan, edoMateria, calificacion)

                        ' Each row is inserted with its own call. A failure shows the error text
                        ' from `Inserta_Kardex_BD` and moves on to the next row, so one bad row
                        ' does not stop the student or the batch.
                        If Inserta_Kardex_BD(DS_ALUMNOS.Tables(1).Rows(j).Item("clave_ciclo_escolar"), DS_ALUMNOS.Tables(1).Rows(j).Item("per_imp"), claveMateria, DS_ALUMNOS.Tables(1).Rows(j).Item("cve_gpo"), Tipo_Exam_Insertar, CInt(DS_ALUMNOS.Tables(1).Rows(j).Item("rpe_sinod")), DS_ALUMNOS.Tables(1).Rows(j).Item("num_acta"), DS_ALUMNOS.Tables(1).Rows(j).Item("fecha_acta"), usuario, Opor_Insertar, cve_error, IIf(DS_ALUMNOS.Tables(1).Rows(j).Item("asistencia") = True, 1, 0), tipo_modalidad, calificacion, edoMateria, DS_ALUMNOS.Tables(0).Rows(i).Item("clave_unica"), carrera, plan, activo_alumno, DS_ALUMNOS.Tables(0).Rows(i).Item("generacion")) <> INSERCION.BIEN Then
                            MessageBox.Show(cve_error, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                        Application.DoEvents()
                        If cancelo Then
                            Return
                        End If
                    End If
                    If cancelo Then
                        Return
                    End If
                Next j
            End If
            Application.DoEvents()
            If cancelo Then
                Return
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Runs the stored procedure `Actualizar_KARDEX_DUI`, which works on the staged rows, and reads
    ''' its status from the first cell of the result. 1 returns `True`. -1 shows an update error.
    ''' Any other value, or an empty result, shows "no data". Those two cases, and exceptions,
    ''' return `False`.
    ''' </summary>
    Private Function Ejecuta_Importacion_Kardex_BD() As Boolean
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter("Actualizar_KARDEX_DUI", sqlconexion)
        dataadapter_SQL.SelectCommand.CommandType = CommandType.StoredProcedure
        ' `CommandTimeout` is in seconds, so the procedure may run for close to three hours before
        ' the client gives up.
        dataadapter_SQL.SelectCommand.CommandTimeout = 10000
        Dim dtEjecuta As DataTable
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            dtEjecuta = New DataTable
            dataadapter_SQL.Fill(dtEjecuta)
            dataadapter_SQL.Dispose()
            sqlconexion.Close()

            If dtEjecuta IsNot Nothing Then
                Application.DoEvents()
                If dtEjecuta IsNot Nothing AndAlso dtEjecuta.Rows.Count > 0 AndAlso dtEjecuta.Rows(0).Item(0) = 1 Then
                    Return True

                ElseIf dtEjecuta IsNot Nothing AndAlso dtEjecuta.Rows.Count > 0 AndAlso dtEjecuta.Rows(0).Item(0) = -1 Then
                    MessageBox.Show("Ocurrió un error. Al Actualizar KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Else
                    MessageBox.Show("Ocurrió un error. NO habia datos en KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If
            Else
                MessageBox.Show("Ocurrió un error. NO habia datos en KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If

        Catch ex As Exception
            MessageBox.Show("Ocurrió un error." & ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Closing again after the success path does no harm, because `Close` on a closed
        ' `SqlConnection` is allowed. This cleanup is needed for the exception path.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        dtEjecuta = Nothing
        Application.DoEvents()
        Return False
    End Function

    ''' <summary>
    ''' String values for Int parameters are converted when the command runs; a non-numeric one
    ''' throws and the row ends as EXTRAMAL. The sizes given for Int parameters have no effect.
    ''' Returns BIEN for 1 and MAL for -1. Every other path returns EXTRAMAL; errorr then holds the
    ''' exception's text, or the fixed connection message when there was none.
    ''' </summary>
    Private Function Inserta_Kardex_BD(ByVal clave_ciclo_escolar As String, ByVal periodo As String, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal tipo_examen As Short, ByVal rpe_profesor As String, ByVal no_acta As String, ByVal fecha_acta As String, ByVal modifico As String, ByVal no_oportunidad As Short, ByRef errorr As String, ByVal numero_asistencias As Short, ByVal tipo_modalidad As Short, ByVal calificacion As String, ByVal edo_materia As String, ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Short, ByVal activo As Short, ByVal generacion As Short) As INSERCION
        ' Each parameter is added by name, so its position in the stored procedure's signature
        ' does not matter, but every name must match a parameter of `Inserta_kardex_para_dui2`.
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter("Inserta_kardex_para_dui2", sqlconexion)
        Dim dtInserta As DataTable = Nothing
        errorr = ""
        Try
            With dataadapter_SQL
                .SelectCommand.CommandType = CommandType.StoredProcedure
                .SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
                .SelectCommand.Parameters("@clave_unica").Value = clave_unica

                .SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
                .SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar

                .SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
                .SelectCommand.Parameters("@periodo").Value = periodo

                .SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
                .SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

                .SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
                .SelectCommand.Parameters("@clave_materia").Value = clave_materia

                .SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 2)
                .SelectCommand.Parameters("@tipo_examen").Value = tipo_examen

                .SelectCommand.Parameters.Add("@num_asistencias", SqlDbType.Int, 3)
                .SelectCommand.Parameters("@num_asistencias").Value = numero_asistencias

                Dim calFormateada As String = calificacion
                ' Only for the `CONTADURIA` faculty is the grade normalized to the NN.N form; for
                ' example "8" becomes "08.0". Other faculties send the grade as it comes from
                ' `Ajusta_Datos_Excepcion`.
                If strFacultad = CONTADURIA Then
                    calFormateada = Formatear_Calificacion_DUI(calFormateada)
                End If

                .SelectCommand.Parameters.Add("@calif", SqlDbType.Char, 4)
                .SelectCommand.Parameters("@calif").Value = calFormateada.Trim

                .SelectCommand.Parameters.Add("@edo_materia", SqlDbType.Char, 1)
                .SelectCommand.Parameters("@edo_materia").Value = edo_materia

                .SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)
                .SelectCommand.Parameters("@rpe_profesor").Value = rpe_profesor

                .SelectCommand.Parameters.Add("@numero_acta", SqlDbType.Char, 6)
                .SelectCommand.Parameters("@numero_acta").Value = no_acta.Trim

                .SelectCommand.Parameters.Add("@fecha_acta", SqlDbType.SmallDateTime)
                ' An empty act date is replaced by today's date as a short date string. That text,
                ' like a supplied date string, is parsed into a `SmallDateTime` under the current
                ' culture when the command runs.
                .SelectCommand.Parameters("@fecha_acta").Value = IIf(fecha_acta = "", System.DateTime.Today.ToShortDateString, fecha_acta)

                .SelectCommand.Parameters.Add("@num_oportunidad", SqlDbType.Int, 2)
                .SelectCommand.Parameters("@num_oportunidad").Value = no_oportunidad

                .SelectCommand.Parameters.Add("@modifico", SqlDbType.Char, 50)
                .SelectCommand.Parameters("@modifico").Value = modifico.Trim

                .SelectCommand.Parameters.Add("@fecha_modificacion", SqlDbType.SmallDateTime)
                ' The modification date carries today's date without a time of day.
                .SelectCommand.Parameters("@fecha_modificacion").Value = System.DateTime.Today.ToShortDateString

                .SelectCommand.Parameters.Add("@tipo_modalidad", SqlDbType.Int, 2)
                .SelectCommand.Parameters("@tipo_modalidad").Value = tipo_modalidad

                .SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
                .SelectCommand.Parameters("@carrera").Value = carrera

                .SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
                .SelectCommand.Parameters("@plan").Value = plan

                .SelectCommand.Parameters.Add("@activo", SqlDbType.Int, 1)
                .SelectCommand.Parameters("@activo").Value = activo

                .SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
                .SelectCommand.Parameters("@generacion").Value = generacion
            End With

            sqlconexion.Open()
            Application.DoEvents()

            dtInserta = New DataTable
            dataadapter_SQL.Fill(dtInserta)
            dataadapter_SQL.Dispose()
            sqlconexion.Close()

            ' The status is the first cell of the procedure's first result row.
            If dtInserta IsNot Nothing AndAlso dtInserta.Rows.Count > 0 AndAlso dtInserta.Rows(0).Item(0) = 1 Then
                Return INSERCION.BIEN

            ElseIf dtInserta IsNot Nothing AndAlso dtInserta.Rows.Count > 0 AndAlso dtInserta.Rows(0).Item(0) = -1 Then
                errorr = "Ocurrió un error al insertar en KARDEX"
                Return INSERCION.MAL

            End If
        Catch ex As Exception
            errorr = ex.ToString
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        ' An empty error text at this point means no status row with 1 or -1 came back and nothing
        ' was thrown. The fixed message is used for that case.
        If errorr = "" Then errorr = "NO se pudo conectar al SERVIDOR"
        Application.DoEvents()
        Return INSERCION.EXTRAMAL

    End Function


    ''' <summary>
    ''' Picks one of three deletion procedures. With a cycle it deletes by cycle and period;
    ''' otherwise by student key; with neither, across all students. Each procedure must return the
    ''' status or student table first and the staged kardex rows second, because the import loops
    ''' read the tables by position.
    ''' </summary>
    Private Function Eliminar_Ingles_Kardex_BD(ByVal cve_unica As String, ByVal ciclo As String, ByVal periodo As String) As DataSet
        Dim str_kardex As String = ""
        If ciclo <> "" Then
            str_kardex = "Elimina_Ingles_Kardex_x_Ciclo"
        ElseIf cve_unica <> "" Then
            str_kardex = "Elimina_Ingles_Kardex_x_claveunica2"
        Else
            str_kardex = "Elimina_Ingles_Kardex2"
        End If
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter(str_kardex, sqlconexion)
        If ciclo <> "" Then
            dataadapter_SQL.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            dataadapter_SQL.SelectCommand.Parameters("@ciclo").Value = ciclo
            dataadapter_SQL.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            dataadapter_SQL.SelectCommand.Parameters("@periodo").Value = periodo
        ElseIf cve_unica <> "" Then
            dataadapter_SQL.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
            dataadapter_SQL.SelectCommand.Parameters("@clave_unica").Value = cve_unica
        End If

        dataadapter_SQL.SelectCommand.CommandType = CommandType.StoredProcedure
        dataadapter_SQL.SelectCommand.CommandTimeout = 10000
        Dim dssDoblesArchivos As DataSet
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            dssDoblesArchivos = New DataSet
            dataadapter_SQL.Fill(dssDoblesArchivos)
            dataadapter_SQL.Dispose()
            sqlconexion.Close()

            If dssDoblesArchivos IsNot Nothing Then
                Application.DoEvents()
                ' Table 0 serves both as the status row and as the student table. Its first cell
                ' is checked for -1 (no data) and -2 (delete error) before the set is treated as
                ' import data.
                If dssDoblesArchivos.Tables(0) IsNot Nothing AndAlso dssDoblesArchivos.Tables(0).Rows.Count > 0 AndAlso dssDoblesArchivos.Tables(0).Rows(0).Item(0) = -1 Then
                    MessageBox.Show("Ocurrió un error. NO habia datos en KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)

                ElseIf dssDoblesArchivos.Tables(0) IsNot Nothing AndAlso dssDoblesArchivos.Tables(0).Rows.Count > 0 AndAlso dssDoblesArchivos.Tables(0).Rows(0).Item(0) = -2 Then
                    MessageBox.Show("Ocurrió un error. Al eliminar Datos de KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    ' The set is returned only when table 0 and table 1 both have rows. If the
                    ' procedure returns just one table, reading `Tables(1)` throws, and the
                    ' `Catch` shows the message and returns `Nothing`.
                    If dssDoblesArchivos.Tables(0) IsNot Nothing AndAlso dssDoblesArchivos.Tables(0).Rows.Count > 0 AndAlso dssDoblesArchivos.Tables(1).Rows.Count > 0 Then
                        Return dssDoblesArchivos
                    End If
                    MessageBox.Show("Ocurrió un error. NO habia datos en KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Ocurrió un error. NO habia datos en KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error." + ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        dssDoblesArchivos = Nothing
        Application.DoEvents()
        Return Nothing
    End Function
    ''' <summary>
    ''' Acts only when the key is listed in `DT_Alumnos_2_Registros`. In that case the first row of
    ''' the student table with the same key and grade `"L"` overwrites career, plan and active flag.
    ''' If there is no such row, the values passed in are kept unchanged.
    ''' </summary>
    Private Sub Validar_Alumno_2_Registros_AlumnosCarreras(ByVal DT_Alumnos_2_Registros As DataTable, ByVal clave_unica As String, ByRef carrera As String, ByRef plan As Short, ByVal DT_Alumnos_Carreras As DataTable, ByRef activo As Short)

        If DT_Alumnos_2_Registros IsNot Nothing AndAlso DT_Alumnos_2_Registros.Rows.Count > 0 Then
            'VERIFICA SI EL ALUMNO TIENE 2 REGISTROS, PARA OBTENER LOS DATOS CORRECTOS
            For i As Short = 0 To DT_Alumnos_2_Registros.Rows.Count - 1
                Application.DoEvents()
                'SI LA CLAVE_UNICA DE LA TABLA ALUMNOS_2_REGISTROS, ES IGUAL A LA DE LA TABLA ALUMNOS ENTONCES BUSCA
                If DT_Alumnos_2_Registros.Rows(i).Item("clave_unica") = clave_unica Then
                    For j As Long = 0 To DT_Alumnos_Carreras.Rows.Count - 1
                        Application.DoEvents()
                        'DE LA TABLA ALUMNOS_CARRERAS, BUSCA EL ALUMNO E INGRESA LOS DATOS CORRECTOS
                        If DT_Alumnos_Carreras.Rows(j).Item("clave_unica") = clave_unica AndAlso DT_Alumnos_Carreras.Rows(j).Item("clave_grado") = "L"c Then
                            carrera = DT_Alumnos_Carreras.Rows(j).Item("clave_carrera")
                            plan = DT_Alumnos_Carreras.Rows(j).Item("clave_plan_estudios")
                            activo = IIf(DT_Alumnos_Carreras.Rows(j).Item("activo") = True, 1, 0)
                            Application.DoEvents()
                            Exit Sub
                        End If
                    Next j
                End If
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing both when every RPE exists (after the notice) and when the query fails. A
    ''' failed query also sets cancelo, so the caller stops instead of reading Nothing as "no
    ''' unknown RPEs". Rows set to 0 earlier appear here unless Profesores has an RPE 0.
    ''' </summary>
    Private Function Consulta_RPES_que_NO_Existen_TE(ByVal claveUnica As String) As DataTable
        Dim str_DT_rpe_no_existen As String = ""
        ' Both queries cast `rpe_sinod` to numeric(5,0), which is why text RPEs must be zeroed by
        ' `Actualiza_RPES_que_NO_Validos_TE` before this runs. The left join keeps only RPEs with
        ' no matching professor.
        If claveUnica = "" Then
            str_DT_rpe_no_existen = " select distinct cast(k.rpe_SINOD as numeric(5,0)) as rpe_sinod, p.RPE_PROFESOR " & _
                                    " from kardex_DUI k left join Profesores p on cast(k.rpe_sinod  as numeric(5,0)) = p.rpe_profesor " & _
                                    " where rpe_profesor is null "
        Else
            str_DT_rpe_no_existen = " select distinct cast(k.rpe_SINOD as numeric(5,0)) as rpe_sinod, p.RPE_PROFESOR " & _
                                    " from kardex_DUI k left join Profesores p on cast(k.rpe_sinod  as numeric(5,0)) = p.rpe_profesor " & _
                                    " where rpe_profesor is null  AND  cast(rtrim(ltrim(cve_unica)) as numeric(7,0)) = @clave_unica "
        End If
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter(str_DT_rpe_no_existen, sqlconexion)
        dataadapter_SQL.SelectCommand.CommandType = CommandType.Text
        If claveUnica <> "" Then
            dataadapter_SQL.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
            ' The string key is converted to `Int` when the command runs. A non-numeric key makes
            ' the fill throw, which sets `cancelo`.
            dataadapter_SQL.SelectCommand.Parameters("@clave_unica").Value = claveUnica
        End If
        Dim dtRPES_NO_EXISTEN As DataTable
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()

            dtRPES_NO_EXISTEN = New DataTable
            dataadapter_SQL.Fill(dtRPES_NO_EXISTEN)
            dataadapter_SQL.Dispose()
            sqlconexion.Close()

            If dtRPES_NO_EXISTEN IsNot Nothing AndAlso dtRPES_NO_EXISTEN.Rows.Count > 0 Then
                Application.DoEvents()
                Return dtRPES_NO_EXISTEN

            Else
                MessageBox.Show("Todos los RPES, fueron encontrados.", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error. Al realizar la consulta KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cancelo = True
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        dtRPES_NO_EXISTEN = Nothing
        Application.DoEvents()
        Return Nothing
    End Function


    ''' <summary>
    ''' Sets `rpe_sinod` to 0 on every staged row whose trimmed value contains a T, is empty, or is
    ''' null. This makes the numeric casts in the later RPE queries succeed. An update that touches
    ''' no row is not treated as an error.
    ''' </summary>
    Private Function Actualiza_RPES_que_NO_Validos_TE() As Boolean
        Dim str_ActualizaRPES As String = " update kardex_DUI " & _
                                          " set rpe_sinod = 0 " & _
                                          " where rtrim(ltrim(rpe_sinod)) like '%T%' or rtrim(ltrim(rpe_sinod)) = '' or rtrim(ltrim(rpe_sinod)) is null "
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter(str_ActualizaRPES, sqlconexion)
        Dim Exito As Boolean = True
        dataadapter_SQL.SelectCommand.CommandType = CommandType.Text
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            If dataadapter_SQL.SelectCommand.ExecuteNonQuery > 0 Then
                Application.DoEvents()
                dataadapter_SQL.Dispose()
                sqlconexion.Close()
                Exito = True
            Else
            End If
        Catch ex As Exception
            Exito = False
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        Exito = True
        Application.DoEvents()
        Return Exito
    End Function
    ''' <summary>
    ''' Sets `rpe_sinod` to 0 on every staged row whose value, as a number, has no row in
    ''' Profesores. For example, " 1234" with no professor 1234 trims to "1234", matches the list
    ''' and becomes 0. A run that changes no row shows an error and returns `False`; an exception
    ''' returns `False` without a message.
    ''' </summary>
    Private Function Actualiza_RPES_que_NO_Encontrados_TE() As Boolean
        Dim str_ActualizaRPES As String = " Update kardex_DUI " & _
                                          " Set rpe_sinod = 0 " & _
                                          " where  rtrim(ltrim(rpe_sinod)) in (select distinct cast(k.rpe_SINOD as numeric(5,0)) as rpe_sinod " & _
                                          " from kardex_DUI k left join Profesores p on cast(k.rpe_sinod  as numeric(5,0)) = p.rpe_profesor " & _
                                          " where rpe_profesor is null) "
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter(str_ActualizaRPES, sqlconexion)
        Dim Exito As Boolean = True
        dataadapter_SQL.SelectCommand.CommandType = CommandType.Text
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            If dataadapter_SQL.SelectCommand.ExecuteNonQuery > 0 Then
                dataadapter_SQL.Dispose()
                sqlconexion.Close()
                Exito = True
                Application.DoEvents()
            Else
                MessageBox.Show("Ocurrió un error. NO se actualizaron datos en KARDEX DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exito = False
            End If

        Catch ex As Exception
            Exito = False
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        Application.DoEvents()
        Return Exito
    End Function
    ''' <summary>
    ''' Returns `True` only for a key seen before. An unseen key is appended and `False` is
    ''' returned, so the list grows as a side effect. Each call is a linear scan.
    ''' </summary>
    Private Function Alumno_Verificado(ByRef lalumnos As ArrayList, ByVal clave_unica As String) As Boolean
        'ESTE FUNCION RECONOCE SI EL ALUMNO YA SE VERIFICO INICIALMENTE CON SUS DATOS
        If lalumnos.Count = 0 Then
            lalumnos.Add(clave_unica)
        Else
            For i As Integer = 0 To lalumnos.Count - 1
                If lalumnos.Item(i) = clave_unica Then
                    Return True
                End If
            Next
            lalumnos.Add(clave_unica)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each step from 2 to 5 turns the previous stage label green with "Hecho" and shows the next
    ''' one as blue "procesando...". Step 1 starts label 1. Step 6 hides and resets all four labels
    ''' and re-enables Start. Step 7 empties the bars and counters and closes the RPE list. Any
    ''' other number does nothing.
    ''' </summary>
    Private Sub Mostrar_Ocultar_Texto_Estado(ByVal numero As Short)
        If numero = 1 Then
            lab_p1.Visible = True
            lab_p1.ForeColor = Color.Blue
            lab_p1.Text = "procesando..."
            lab_p1.Refresh()

        ElseIf numero = 2 Then
            lab_p1.Visible = True
            lab_p1.ForeColor = Color.Green
            lab_p1.Text = "Hecho"
            lab_p1.Refresh()

            lab_p2.Visible = True
            lab_p2.ForeColor = Color.Blue
            lab_p2.Text = "procesando..."
            lab_p2.Refresh()

        ElseIf numero = 3 Then
            lab_p2.Visible = True
            lab_p2.ForeColor = Color.Green
            lab_p2.Text = "Hecho"
            lab_p2.Refresh()

            lab_p3.Visible = True
            lab_p3.ForeColor = Color.Blue
            lab_p3.Text = "procesando..."
            lab_p3.Refresh()

        ElseIf numero = 4 Then
            lab_p3.Visible = True
            lab_p3.ForeColor = Color.Green
            lab_p3.Text = "Hecho"
            lab_p3.Refresh()

            lab_p4.Visible = True
            lab_p4.ForeColor = Color.Blue
            lab_p4.Text = "procesando..."
            lab_p4.Refresh()

        ElseIf numero = 5 Then
            lab_p4.Visible = True
            lab_p4.ForeColor = Color.Green
            lab_p4.Text = "Hecho"
            lab_p4.Refresh()
        ElseIf numero = 6 Then
            lab_p1.Visible = False
            lab_p1.ForeColor = Color.Blue
            lab_p1.Text = "procesando..."
            lab_p1.Refresh()

            lab_p2.Visible = False
            lab_p2.ForeColor = Color.Blue
            lab_p2.Text = "procesando..."
            lab_p2.Refresh()

            lab_p3.Visible = False
            lab_p3.ForeColor = Color.Blue
            lab_p3.Text = "procesando..."
            lab_p3.Refresh()

            lab_p4.Visible = False
            lab_p4.ForeColor = Color.Blue
            lab_p4.Text = "procesando..."
            lab_p4.Refresh()
            b_iniciar_proceso.Enabled = True
            b_iniciar_proceso.Refresh()
        ElseIf numero = 7 Then
            Application.DoEvents()
            ProgressBar1.Style = ProgressBarStyle.Blocks
            ' Setting `Value` to 0 is what empties the bar; `Increment(0)` leaves it unchanged.
            ProgressBar1.Value = 0
            ProgressBar1.Increment(0)
            ProgressBar1.Refresh()

            ProgressBar2.Style = ProgressBarStyle.Blocks
            ProgressBar2.Value = 0
            ProgressBar2.Increment(0)
            ProgressBar2.Refresh()

            ProgressBar3.Style = ProgressBarStyle.Blocks
            ProgressBar3.Value = 0
            ProgressBar3.Increment(0)
            ProgressBar3.Refresh()

            ProgressBar4.Style = ProgressBarStyle.Blocks
            ProgressBar4.Value = 0
            ProgressBar4.Increment(0)
            ProgressBar4.Refresh()

            lab_van.Text = "0"
            lab_van.Refresh()

            lab_son.Text = "0"
            lab_son.Refresh()
            ' Closes the RPE list window that `Inicia_Importacion` added as an owned form.
            Cerrar_Dialogo("RPES", "___")
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' For a single student the data comes from the web service, so no file is needed and `True` is
    ''' returned at once. Otherwise the user must pick a `.dbf` file, whose path is stored in
    ''' `strArchivo_Origen` for `Importar_DBF_SQL`. Cancelling the dialog shows an error, resets the
    ''' labels and returns `False`.
    ''' </summary>
    Private Function psCopiar_Archivo(ByVal clave_unica As String) As Boolean
        If clave_unica <> "" Then
            'SI SE VA A REALIZAR POR ALUMNO EXISTE EL PATH NO SE SELECCIONARA
            Return True
        End If
        ProgressBar1.Enabled = True
        ProgressBar1.Style = ProgressBarStyle.Marquee
        ProgressBar1.Refresh()
        Mostrar_Ocultar_Texto_Estado(1)

        Application.DoEvents()
        strArchivo_Origen = ""
        'Debes capturar tu información entre los try catch para poder capturar los errores.
        Try
            OpenFileDialog1.Title = "BUSCAR ubicación del archivo '.dbf' para la IMPORTACIÓN."
            ' Clearing the name first means a cancelled dialog leaves it empty. That empty name is
            ' how cancellation is detected, since the dialog result is not read.
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.ShowDialog()
            Application.DoEvents()
            If OpenFileDialog1.FileName <> "" Then
                strArchivo_Origen = OpenFileDialog1.FileName
                Application.DoEvents()
                Application.DoEvents()
                ProgressBar1.Style = ProgressBarStyle.Blocks
                ProgressBar1.Increment(100)
                ProgressBar1.Refresh()

                Application.DoEvents()
                Return True
            Else
                MessageBox.Show("NO Seleccionó el Archivo, es necesario que lo Seleccione", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Application.DoEvents()
        ProgressBar1.Style = ProgressBarStyle.Blocks
        ProgressBar1.Increment(0)
        ProgressBar1.Refresh()
        Mostrar_Ocultar_Texto_Estado(6)
        Application.DoEvents()
        Return False
    End Function

    ''' <summary>
    ''' Chooses the file, disables Start, marks stage 2 as running and starts the import. After a
    ''' failure the screen is reset through step 7 and the Cancel handler, and `cancelo` is cleared
    ''' so the next run starts clean.
    ''' </summary>
    Private Sub b_iniciar_proceso_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_iniciar_proceso.Click
        Application.DoEvents()
        If psCopiar_Archivo(clave_unica) Then
            Application.DoEvents()
            b_iniciar_proceso.Enabled = False
            b_iniciar_proceso.Refresh()

            ProgressBar2.Enabled = True
            ProgressBar2.Style = ProgressBarStyle.Marquee
            ProgressBar2.Refresh()
            Mostrar_Ocultar_Texto_Estado(2)
            Application.DoEvents()
            If Not Inicia_Importacion(clave_unica, strFacultad, ciclo, False) Then
                Mostrar_Ocultar_Texto_Estado(7)
                ' If the import already cleared `cancelo`, this asks the user to confirm. If
                ' `cancelo` is still set, for example after a cycle error, the reset happens
                ' without a question.
                b_cancelar_Click(sender, Nothing)
                cancelo = False
            End If
        Else
            Mostrar_Ocultar_Texto_Estado(6)
            Mostrar_Ocultar_Texto_Estado(7)
            cancelo = False
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation only when no cancel is pending. Setting `cancelo` does not interrupt a
    ''' running step; loops notice it at their next check after `Application.DoEvents`.
    ''' </summary>
    Private Sub b_cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_cancelar.Click
        If Not cancelo Then
            If MessageBox.Show("¿Está seguro que desea CANCELAR el proceso?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Application.DoEvents()
                cancelo = True
                Mostrar_Ocultar_Texto_Estado(6)
                Mostrar_Ocultar_Texto_Estado(7)
                Application.DoEvents()
            End If
        Else
            Application.DoEvents()
            cancelo = True
            Mostrar_Ocultar_Texto_Estado(6)
            Mostrar_Ocultar_Texto_Estado(7)
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Closes the first owned window named nombre_form. Returns True only when the form owns
    ''' nothing.
    ''' </summary>
    Private Function Cerrar_Dialogo(ByVal nombre_form As String, ByVal texto As String) As Boolean
        If OwnedForms IsNot Nothing AndAlso OwnedForms.Length > 0 Then
            For i As Short = 0 To OwnedForms.Length - 1
                If OwnedForms(i).Name = nombre_form Then
                    OwnedForms(i).TopMost = False
                    OwnedForms(i).Close()
                    Return False
                End If
            Next i
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the first existing install folder, checked in the order `RUTA2`, `RUTA1`, `RUTA3`,
    ''' or an empty string when none exists.
    ''' </summary>
    Private Function Regresa_Ruta_Valida() As String
        If My.Computer.FileSystem.DirectoryExists(RUTA2) Then
            Return RUTA2
        ElseIf My.Computer.FileSystem.DirectoryExists(RUTA1) Then
            Return RUTA1
        ElseIf My.Computer.FileSystem.DirectoryExists(RUTA3) Then
            Return RUTA3
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Counts the type-1 staged rows for the same student, subject, cycle and period. Rows with
    ''' code EU, DC or EA go into `Ingles_EU`, and their code is copied to `tipo_exam`, so the last
    ''' such row wins. All other codes go into `Ingles_DC_AC`. For example, an EU row plus a row
    ''' with any other code gives `True` and "EU". With only EU rows, `tipo_exam` is cleared and
    ''' `False` is returned.
    ''' </summary>
    Private Function Modificar_Registro_Ingles_a_Regu(ByVal clave_unica As Long, ByVal cve_mat As String, ByVal clave_ciclo_escolar As String, ByVal per_imp As String, ByVal dt_kardex As DataTable, ByRef tipo_exam As String) As Boolean
        Dim Ingles_EU As Short = 0
        Dim Ingles_DC_AC As Short = 0
        For i As Integer = 0 To dt_kardex.Rows.Count - 1
            If CLng(dt_kardex.Rows(i).Item("cve_unica")) = clave_unica AndAlso dt_kardex.Rows(i).Item("cve_mat") = cve_mat AndAlso dt_kardex.Rows(i).Item("clave_ciclo_escolar") = clave_ciclo_escolar AndAlso dt_kardex.Rows(i).Item("per_imp") = per_imp AndAlso dt_kardex.Rows(i).Item("clave_tipo_examen") = 1 Then
                If (CStr(dt_kardex.Rows(i).Item("tipo_exam")).Trim = "EU" OrElse CStr(dt_kardex.Rows(i).Item("tipo_exam")).Trim = "DC") OrElse CStr(dt_kardex.Rows(i).Item("tipo_exam")).Trim = "EA" Then
                    tipo_exam = CStr(dt_kardex.Rows(i).Item("tipo_exam")).Trim
                    Ingles_EU += 1
                Else
                    Ingles_DC_AC += 1
                End If
            End If
        Next
        If (Ingles_EU > 0 AndAlso Ingles_DC_AC > 0) Then
            Return True
        Else
            tipo_exam = ""
            Return False
        End If
    End Function
    ''' <summary>
    ''' Marks as type 4 the staged rows that match the student, trimmed subject key, cycle, period
    ''' and exam code. The key is a `Long`, so its text inserted into the query is digits only; the
    ''' other values go in as parameters. No return type is declared, so the result is an `Object`
    ''' that callers compare with `False`.
    ''' </summary>
    Private Function Actualizar_Kardex_DUI_TipoExamen_TE(ByVal clave_unica As Long, ByVal cve_mat As String, ByVal clave_ciclo_escolar As String, ByVal per_imp As String, ByVal tipo_exam As String)

        Dim str_update_kardex_DUI As String = " update kardex_DUI " & _
                                               " set clave_tipo_examen = 4 " & _
                                               " where cast(cve_unica  as numeric(7,0)) = " & clave_unica.ToString & _
                                               " and rtrim(ltrim(cve_mat)) = @cve_mat and  " & _
                                               " clave_ciclo_escolar = @clave_ciclo_escolar and per_imp = @per_imp and " & _
                                               " rtrim(ltrim(tipo_exam)) = @tipo_exam "
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter(str_update_kardex_DUI, sqlconexion)
        dataadapter_SQL.SelectCommand.Parameters.Add("@cve_mat", SqlDbType.VarChar)
        dataadapter_SQL.SelectCommand.Parameters("@cve_mat").Value = cve_mat.Trim
        dataadapter_SQL.SelectCommand.Parameters.Add("@clave_ciclo_escolar", SqlDbType.VarChar)
        dataadapter_SQL.SelectCommand.Parameters("@clave_ciclo_escolar").Value = clave_ciclo_escolar
        dataadapter_SQL.SelectCommand.Parameters.Add("@per_imp", SqlDbType.VarChar)
        dataadapter_SQL.SelectCommand.Parameters("@per_imp").Value = per_imp
        dataadapter_SQL.SelectCommand.Parameters.Add("@tipo_exam", SqlDbType.VarChar)
        dataadapter_SQL.SelectCommand.Parameters("@tipo_exam").Value = tipo_exam
        Dim Exito As Boolean = True
        dataadapter_SQL.SelectCommand.CommandType = CommandType.Text
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            If dataadapter_SQL.SelectCommand.ExecuteNonQuery > 0 Then
                Application.DoEvents()
                dataadapter_SQL.Dispose()
                sqlconexion.Close()
                Exito = True
            Else
            End If
        Catch ex As Exception
            Exito = False
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        Exito = True
        Application.DoEvents()
        Return Exito
    End Function
#End Region

#Region "COPIAR_RPES"
    ''' <summary>
    ''' Clears `kardex_DUI` through `Elimina_Datos_Kardex_DUI2`. An empty key is sent as 0. A status
    ''' of 1 or 0 returns `True`; -1 and -2 show their own messages; any other status, an empty
    ''' result or an exception returns `False`.
    ''' </summary>
    Private Function Elimina_Datos_Kardex_DUI_BD(ByRef sqlconexion As System.Data.SqlClient.SqlConnection, ByVal clave_unica As String) As Boolean
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter("Elimina_Datos_Kardex_DUI2", sqlconexion)
        Dim DT_TABLAS As New DataTable
        dataadapter_SQL.SelectCommand.CommandType = CommandType.StoredProcedure

        dataadapter_SQL.SelectCommand.Parameters.Add("@cveUnica", SqlDbType.Int, 7)
        dataadapter_SQL.SelectCommand.Parameters("@cveUnica").Value = IIf(clave_unica = "", 0, clave_unica)

        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            dataadapter_SQL.Fill(DT_TABLAS)
            dataadapter_SQL.Dispose()
            sqlconexion.Close()
            If DT_TABLAS IsNot Nothing AndAlso DT_TABLAS.Rows.Count > 0 Then
                Application.DoEvents()
                If DT_TABLAS.Rows(0).Item(0) = 1 OrElse DT_TABLAS.Rows(0).Item(0) = 0 Then
                    Return True
                ElseIf DT_TABLAS.Rows(0).Item(0) = -1 Then
                    MessageBox.Show("Ocurrió un error al actualizar datos 1", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf DT_TABLAS.Rows(0).Item(0) = -2 Then
                    MessageBox.Show("Ocurrió un error al actualizar datos 2", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Ocurrió un error" & vbNewLine & ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        Application.DoEvents()
        Return False
    End Function
    ''' <summary>
    ''' Bulk-copies every row into `Kardex_DUI`. No column mappings are given, so `SqlBulkCopy` maps
    ''' columns by ordinal position and the DBF column order must match the table. `copiar` receives
    ''' the row count before the copy, so `Verificar_Archivos_Copiados_TE` can compare it
    ''' afterwards. A null or empty table returns `False`.
    ''' </summary>
    Private Function Copiar_DT_SQL(ByVal dt As DataTable, ByRef copiar As Long) As Boolean

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            copiar = dt.Rows.Count
            Try
                Using sqlconexion As New SqlClient.SqlConnection(My.Settings.conexion)
                    Application.DoEvents()
                    sqlconexion.Open()
                    Using bulkcopy As New SqlClient.SqlBulkCopy(sqlconexion)
                        bulkcopy.DestinationTableName = "Kardex_DUI"
                        bulkcopy.BulkCopyTimeout = 10000
                        Application.DoEvents()
                        bulkcopy.WriteToServer(dt)
                        Application.DoEvents()
                        bulkcopy.Close()
                    End Using
                    sqlconexion.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.DoEvents()
                Return False
            End Try
            ' Only the local parameter is cleared; the caller's reference is not affected.
            dt = Nothing
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clears the staging table first, then fills it from one of two sources. The whole-file path
    ''' reads the DBF, rejects the file when a column is missing or of the wrong type, bulk-copies
    ''' it and checks the row count. The single-student path asks the web service for that student's
    ''' kardex.
    ''' </summary>
    Private Function Iniciar_Copia_DBF_SQL(ByVal clave_unica As String, ByVal facultad As String, ByVal clave_ciclo_escolar As String, ByVal prueba As Boolean) As Boolean
        If Elimina_Datos_Kardex_DUI_BD(sqlconexion, clave_unica) Then
            If clave_unica = "" Then
                'SI SE VA A COPIAR TODOS LOS ALUMNOS VERIFICA COINCIDENCIA DE CAMPOS
                Dim dt As DataTable = Importar_DBF_SQL()
                Dim copiar As Long = 0
                ' The comparison runs before any row is copied, so a DBF with missing or
                ' mismatched columns leaves the staging table empty.
                Dim campos_faltantes As ArrayList = Compara_Campos_SQL_vs_DBF("Kardex_DUI", dt, sqlconexion)
                If campos_faltantes.Count > 0 Then
                    MComun.MuestraCamposFaltantes(campos_faltantes)
                    Return False
                Else
                    If Copiar_DT_SQL(dt, copiar) Then
                        If Verificar_Archivos_Copiados_TE(copiar, sqlconexion) Then
                            Return True
                        End If
                        Return True
                    End If
                End If
            Else
                '*****************************************
                'CONSUMO DEL WEBSERVICE PARA DUI
                '*****************************************
                Dim ObjIDUI As New InformacionDUI.ClassDUI
                Dim ErrorKardex As String = ""
                Dim ErrorMsg As String = ""
                ' Only whether the dictionary is `Nothing` is tested here. `ErrorKardex` supplies
                ' the service's own text when it has one.
                Dim matriculaInscritosDUI As Dictionary(Of String, List(Of InformacionDUI.Registro)) = ObjIDUI.Kardex(facultad, clave_unica, clave_ciclo_escolar, prueba, ErrorKardex, sqlconexion)

                If matriculaInscritosDUI Is Nothing Then
                    If Not ErrorKardex = "" Then
                        ErrorMsg = "DUI reporta: " & ErrorKardex
                    Else
                        ErrorMsg = "DUI reporta: Ocurrió un Error al consultar Kardex..."
                    End If
                    MessageBox.Show(ErrorMsg, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Return True
                End If

            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Opens the selected file through the OLE DB provider named in the connection string, with the
    ''' path quoted and code page 1252. It reads the table named after the file up to its first dot;
    ''' for example, "C:\datos\KARD.DBF" reads table "KARD" with `TableDirect`. Returns `Nothing`
    ''' when the read fails or finds no rows.
    ''' </summary>
    Private Function Importar_DBF_SQL() As DataTable
        Dim dt As New DataTable
        Dim proveedor As String = "Provider=VFPOLEDB.1;Data Source="
        Dim decodificador As String = ";CODEPAGE=1252"
        Dim cadenaConexion As String = proveedor & """" & strArchivo_Origen & """" & decodificador
        oledbconexion = New OleDb.OleDbConnection(cadenaConexion)
        Dim sNombreArchivo As String = strArchivo_Origen.Substring(strArchivo_Origen.LastIndexOf("\") + 1)
        Dim dataadapter As New OleDb.OleDbDataAdapter(sNombreArchivo.Substring(0, sNombreArchivo.IndexOf(".")), oledbconexion)
        Try
            dataadapter.SelectCommand.CommandType = CommandType.TableDirect
            oledbconexion.Open()
            Application.DoEvents()
            dataadapter.Fill(dt)
            Application.DoEvents()
            oledbconexion.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
        End Try
        If oledbconexion.State = ConnectionState.Open Then
            oledbconexion.Close()
        End If
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Counts every row in `kardex_dui` and compares the count with the number of rows copied. This
    ''' works because the staging table was emptied just before the copy. For example, 1250 read and
    ''' 1250 counted passes; 1250 against 1248 shows both numbers and returns `False`.
    ''' </summary>
    Private Function Verificar_Archivos_Copiados_TE(ByVal copiar As Long, ByRef sqlconexion As System.Data.SqlClient.SqlConnection) As Boolean
        Dim cuantos As Long = 0
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter("select count(*) from kardex_dui", sqlconexion)
        dataadapter_SQL.SelectCommand.CommandType = CommandType.Text
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            cuantos = dataadapter_SQL.SelectCommand.ExecuteScalar
            Application.DoEvents()
            sqlconexion.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
            If sqlconexion.State = ConnectionState.Open Then
                sqlconexion.Close()
            End If
            Return False
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        If copiar <> cuantos Then
            MessageBox.Show("NO coinciden los registros a Copiar" & vbNewLine & vbNewLine & "A copiar : " & copiar & "   Copiados: " & cuantos.ToString)
            Application.DoEvents()
            Return False
        Else
            Application.DoEvents()
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Reads `parcialesxmateria` from the first row of facultad. On no rows or an exception it
    ''' returns `Nothing`, which for a `Short` function is 0.
    ''' </summary>
    Private Function ConsultaParcialesxMateria_TE() As Short
        Dim strParcialesxMateria As String = " select parcialesxmateria from facultad "
        Dim dt As New DataTable
        Dim dataadapter_SQL As New System.Data.SqlClient.SqlDataAdapter(strParcialesxMateria, sqlconexion)
        dataadapter_SQL.SelectCommand.CommandType = CommandType.Text
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            dataadapter_SQL.Fill(dt)
            If dt.Rows.Count > 0 Then
                dataadapter_SQL.Dispose()
                sqlconexion.Close()
                Return dt.Rows(0).Item(0)
            Else
                MessageBox.Show("Ocurrió un error. NO hay Parciales", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK)
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dataadapter_SQL.Dispose()
        sqlconexion.Close()
        Application.DoEvents()
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the opportunity calculator for `ImportarUno`. It zeroes both `ByRef` outputs, passes
    ''' an empty subject state, and returns the calculator's third output, while
    ''' `oportunidad_insertar` receives its second output. `tipo_examen_insertar` is not passed to
    ''' the calculator, so it stays 0.
    ''' </summary>
    Friend Overloads Function Cacular_Numero_Oportunidad_Nueva(ByVal clave_unica As String, ByVal clave_materia As String, ByVal ciclo As String, ByVal periodo As String, ByVal cadena_conexion As String, ByVal clave_tipo_examen As Short, ByVal carrera As String, ByVal plan As Short, ByRef oportunidad_insertar As Short, ByRef tipo_examen_insertar As Short, ByVal insertar_kardex As Boolean, ByVal parcialesxmateria As Short, ByVal generacion As Short) As Short
        Dim cve_error As String = ""
        Dim retorno_oportunidad As Short = 0
        oportunidad_insertar = 0
        tipo_examen_insertar = 0

        Dim Calcular_No_Opor As New Calcular_No_Oportunidad.CCalcularNoOportunidad(clave_unica, clave_materia, ciclo, periodo, cadena_conexion, clave_tipo_examen, carrera, plan, parcialesxmateria)
        Calcular_No_Opor.Calcula_Oportunidad_Nueva_DUI(cve_error, oportunidad_insertar, retorno_oportunidad, "", generacion)
        Calcular_No_Opor = Nothing
        Return retorno_oportunidad
    End Function

    ''' <summary>
    ''' Hovering inverts the button colors; `MouseLeave` restores them. `b_cancelar` uses red
    ''' instead of blue.
    ''' </summary>
    Private Sub b_iniciar_proceso_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_iniciar_proceso.MouseLeave
        CType(sender, Button).ForeColor = Color.Blue
        CType(sender, Button).BackColor = Color.White
    End Sub

    Private Sub b_iniciar_proceso_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_iniciar_proceso.MouseMove
        CType(sender, Button).ForeColor = Color.White
        CType(sender, Button).BackColor = Color.Blue
    End Sub

    Private Sub b_cancelar_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_cancelar.MouseLeave
        CType(sender, Button).ForeColor = Color.Red
        CType(sender, Button).BackColor = Color.White
    End Sub

    Private Sub b_cancelar_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_cancelar.MouseMove
        CType(sender, Button).ForeColor = Color.White
        CType(sender, Button).BackColor = Color.Red
    End Sub

    ''' <summary>
    ''' The subject state is derived from the grade alone, and `Regresa_Estado_Materia` may also
    ''' rewrite the grade passed in by reference.
    ''' </summary>
    Private Sub Ajusta_Datos_Excepcion(ByVal cve_ent As String, ByVal plan As Short, ByRef estado_materia As Char, ByRef calificacion As String)
        estado_materia = Regresa_Estado_Materia(calificacion)
    End Sub
    ''' <summary>
    ''' A numeric grade gives A at 6 or above and R below, and is then reformatted by the shared
    ''' library for this faculty. "AC" gives A and "NA" gives R, both left as they are. Any other
    ''' text becomes "NA" with state R. For example, "7.5" gives A, and "NP" becomes "NA" with R.
    ''' </summary>
    Private Function Regresa_Estado_Materia(ByRef calificacion As String) As Char
        Dim estado_materia As Char = "R"c
        If Not Calificacion_Numerica_Estado_Materia(calificacion, estado_materia) Then
            If calificacion = "AC" Then
                estado_materia = "A"c
            ElseIf calificacion = "NA" Then
                estado_materia = "R"c
            Else
                calificacion = "NA"
            End If
        Else
            'LLAMA A LA FUNCION DE FORMATEO DESDE LAS DLL
            Dim OBJ_WEB As New ComunesCalif.Comunes
            calificacion = OBJ_WEB.Formatear_Calificacion_WEB(calificacion, strFacultad, ComunesCalif.Comunes.TIPOSEXAMEN_MEDICINA.NORMAL_1y3, True, True)

        End If
        Return estado_materia
    End Function
    ''' <summary>
    ''' `CDbl` parses using the current culture, so whether a decimal separator is accepted depends
    ''' on the machine's settings. Any parse failure is swallowed and returns `False`, leaving the
    ''' state unchanged. For example, "5.9" gives R and `True`, and "AC" gives `False`.
    ''' </summary>
    Private Function Calificacion_Numerica_Estado_Materia(ByVal calificacion As String, ByRef estado_materia As Char) As Boolean
        Try
            Dim cal_numerica As Double = CDbl(calificacion)
            If cal_numerica >= 6 Then
                estado_materia = "A"c
            Else
                estado_materia = "R"c
            End If
            Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The `Short` counters limit both tables to 32,768 rows. In the plan search, the first higher
    ''' plan found in table order wins, not the lowest one. For example, if the key is missing from
    ''' plan 1 but listed for plan 3, `planNuevo` becomes 3, and the revalidation table is searched
    ''' for career, key and plan 3.
    ''' </summary>
    Private Function ActualizaClaveMateria(ByVal claveMateria As String, ByVal cve_unica As String, ByVal carrera As String, ByVal plan As Short, ByVal DT_MateriasPlan As DataTable, ByVal DT_MateriasRev As DataTable, ByRef planNuevo As Short) As String
        'EN ESTA FUNCION SE VERIFICA SI LA MATERIA ES LA MISMA QUE ESTA EN EL SIAE
        'SI NO LO ES REGRESA LA ORIGINAL, EN CASO DE QUE SI SEAN DIFERENTES 
        'BUSCA SI LA HAN CAMBIADO DE PLAN, SI ES CASO SI TOMA LA DEL PLAN NUEVO
        'DE NO SER ASI BUSCA SI EL ALUMNO CURSO MATERIAS CON EQUIVALENCIAS, DE SER CASO
        ' REGRESA LA CLAVE DE LA MATERIA NUEVA

        'AQUI SE BUSCA SI LA MATERIA DEL DBF SIGUE PERTENECIENDO A LA MISMA CARRERA Y PLAN DE ESTUDIO
        For i As Short = 0 To DT_MateriasPlan.Rows.Count - 1
            If DT_MateriasPlan.Rows(i).Item("clave_plan_estudios") = plan AndAlso DT_MateriasPlan.Rows(i).Item("clave_carrera") = carrera AndAlso DT_MateriasPlan.Rows(i).Item("clave_materia") = claveMateria Then
                Return claveMateria
            End If
        Next i

        'SI NO SIGUE PERTENECIENDO AL MISMO PLAN, CARRERA, ENTONCES BUSCA SI SE CAMBIO A OTRO PLAN
        planNuevo = plan
        For j As Short = 0 To DT_MateriasPlan.Rows.Count - 1
            'SI LA MATERIA ES IGUAL PERO EL PLAN ES MAYOR (es decir 2) y la carrera sigue siendo la misma
            'EL PLAN NUEVO SE CONVIERTE A ESE
            If DT_MateriasPlan.Rows(j).Item("clave_plan_estudios") > plan AndAlso DT_MateriasPlan.Rows(j).Item("clave_carrera") = carrera AndAlso DT_MateriasPlan.Rows(j).Item("clave_materia") = claveMateria Then
                planNuevo = DT_MateriasPlan.Rows(j).Item("clave_plan_estudios")
                Exit For
            End If
        Next j

        'SI AUN ASI NO EXISTE EL PLAN, ENTONCES VERIFICA SI LE HAN CAMBIADO LA CLAVE DE LA MATERIA
        If plan = planNuevo Then
            'EN ESTE MOMENTO SE QUE LA MATERIA ES LA MISMA QUE EXISTE EN EL SIAE, Y LLAMO LA FUNCION
            'PARA QUE ME REGRESE LA MATERIA EXACTAMENTE IGUAL EN CASO TENER 
            'UNA EXCEPCION
            Return Regresa_ClaveMateria_Excepcion(claveMateria)
        End If

        'AQUI CAMBIA DE PLAN () EN DEL SIAE
        'REGRESA LA CLAVE NUEVA DE LA MATERIA DE SER CASO
        For y As Short = 0 To DT_MateriasRev.Rows.Count - 1
            If DT_MateriasRev.Rows(y).Item("clave_carrera") = carrera AndAlso DT_MateriasRev.Rows(y).Item("clave_materia") = claveMateria AndAlso DT_MateriasRev.Rows(y).Item("clave_plan_estudios") = planNuevo Then
                Return DT_MateriasRev.Rows(y).Item("clave_materia_revalidada")
            End If
        Next y

        Return claveMateria
    End Function

    ''' <summary>
    ''' Swaps subject keys pairwise in both directions: 75501 to 75505 map to 75510 to 75514 and
    ''' back. For example, "75503" gives "75512" and "75512" gives "75503". Any other key is
    ''' returned unchanged.
    ''' </summary>
    Private Function Regresa_ClaveMateria_Excepcion(ByVal claveMateria As String) As String
        'EXCEPCION POR CLAVES DE MATERIA QUE NO PUEDEN duplicarse
        If claveMateria = "75501" Then
            Return "75510"
        ElseIf claveMateria = "75502" Then
            Return "75511"
        ElseIf claveMateria = "75503" Then
            Return "75512"
        ElseIf claveMateria = "75504" Then
            Return "75513"
        ElseIf claveMateria = "75505" Then
            Return "75514"
        ElseIf claveMateria = "75510" Then
            Return "75501"
        ElseIf claveMateria = "75511" Then
            Return "75502"
        ElseIf claveMateria = "75512" Then
            Return "75503"
        ElseIf claveMateria = "75513" Then
            Return "75504"
        ElseIf claveMateria = "75514" Then
            Return "75505"
        Else
            Return claveMateria
        End If
    End Function
    ''' <summary>
    ''' Null or blank input comes back unchanged. NP, SD, AC and NA are upper-cased and trimmed.
    ''' Other values lose their spaces and are padded toward the NN.N form by length; text that
    ''' cannot be normalized becomes "-1".
    ''' </summary>
    Public Function Formatear_Calificacion_DUI(ByVal calificacion As String) As String
        If Not calificacion Is Nothing AndAlso calificacion.Trim <> "" AndAlso calificacion.Trim.Length > 0 Then
            If calificacion.ToUpper.Trim = "NP" OrElse calificacion.ToUpper.Trim = "SD" OrElse calificacion.ToUpper.Trim = "AC" OrElse calificacion.ToUpper.Trim = "NA" Then
                calificacion = calificacion.ToUpper.Trim
            Else
                If calificacion.IndexOf(" ") <> -1 Then
                    calificacion = calificacion.Replace(" ", "")
                End If

                ' For example, "8" becomes "08.0"; "8." becomes "08.0"; ".5" becomes "00.5"; and
                ' "10" becomes "10.0".
                If calificacion.Length = 1 Then
                    calificacion = "0" & calificacion & ".0"
                ElseIf calificacion.Length = 2 Then
                    If calificacion.IndexOf(".") <> -1 Then
                        Dim si_punt As Integer = calificacion.IndexOf(".")
                        If si_punt = 1 Then
                            calificacion = "0" & calificacion & "0"
                        Else
                            calificacion = "00" & calificacion
                        End If
                    Else
                        calificacion = calificacion & ".0"
                    End If
                ElseIf calificacion.Length = 3 Then
                    ' For example, "8.5" becomes "08.5"; ".55" keeps one decimal and becomes
                    ' "00.5"; "10." becomes "10.0"; and three characters without a dot, such as
                    ' "100", become "-1".
                    If calificacion.IndexOf(".") <> -1 Then
                        If calificacion = "10." Then
                            calificacion = calificacion & "0"
                        Else
                            Dim si_punt As Integer = calificacion.IndexOf(".")
                            If si_punt = 0 Then
                                calificacion = "00" & calificacion.Remove(si_punt + 2, 1)
                            Else
                                calificacion = "0" & calificacion
                            End If
                        End If
                    Else
                        If calificacion.IndexOf(".") = -1 Then
                            calificacion = "-1"
                        Else
                            calificacion = "0" & calificacion
                        End If
                    End If
                ElseIf calificacion.Length = 4 Then
                    ' For example, "8.50" becomes "08.5" and "10.0" stays as it is. Without a dot
                    ' at position 1 or 2, "0000" becomes "00.0", another numeric value is kept,
                    ' and non-numeric text becomes "-1".
                    Dim si_punt As Integer = calificacion.IndexOf(".")
                    If si_punt = 1 Then
                        calificacion = "0" & calificacion.Remove(calificacion.Length - 1, 1)
                    ElseIf si_punt = 2 Then
                        calificacion = calificacion
                    Else
                        Try
                            If CDbl(calificacion) = 0 Then
                                calificacion = "00.0"
                            Else

                            End If
                        Catch ex As Exception
                            calificacion = "-1"
                        End Try
                    End If
                ElseIf calificacion.Length > 4 Then
                    ' For example, "8.555" is cut to "08.55" and then rounded by the shared
                    ' library; "10.00" is kept. Other numeric values are kept unless they equal 0,
                    ' which gives "00.0". Non-numeric text gives "-1".
                    Dim si_punt As Integer = calificacion.IndexOf(".")
                    If si_punt = 1 Then
                        calificacion = "0" & calificacion.Remove(4)
                        calificacion = OBJ_COMUNES.Redondea_Calificacion_Decimales(calificacion)
                    ElseIf calificacion = "10.00" Then
                        calificacion = calificacion
                    Else
                        Try
                            If CDbl(calificacion) = 0 Then
                                calificacion = "00.0"
                            Else

                            End If
                        Catch ex As Exception
                            calificacion = "-1"
                        End Try
                    End If

                End If
            End If
        End If
        Return calificacion
    End Function


    ''' <summary>
    ''' For each DBF column, the matching SQL column is found by name, ignoring case, with the SQL
    ''' name trimmed. A DBF column with no matching SQL column is added with code 1, and one whose
    ''' type `RegularizaTipo` rejects is added with code 2. If either side has no columns, a message
    ''' is shown and the empty list is returned.
    ''' </summary>
    Private Function Compara_Campos_SQL_vs_DBF(ByVal tabla As String, ByVal DT As DataTable, ByRef sqlconexion As System.Data.SqlClient.SqlConnection) As ArrayList
        Dim DT_Estruct_SQL As DataTable = MComun.ObtenerColumnas_Tabla_SQL(tabla, sqlconexion)
        Dim list_campos_dbf As ArrayList = MComun.ConstruirlCamposDBF(DT)
        Dim concidencia_campos As Boolean = False
        Dim lista_campos_faltantes As New ArrayList

        If DT_Estruct_SQL IsNot Nothing AndAlso DT_Estruct_SQL.Rows.Count > 0 AndAlso list_campos_dbf IsNot Nothing AndAlso list_campos_dbf.Count > 0 Then
            Dim campo As MComun.CAMPOS
            For i As Short = 0 To list_campos_dbf.Count - 1
                campo = list_campos_dbf.Item(i)
                For s As Short = 0 To DT_Estruct_SQL.Rows.Count - 1
                    'SI ENCUENTRA CAMPO, ENTONCES VERIFICA TIPO DE CAMPO, PARA SER RENGLON INVALIDO
                    If CStr(DT_Estruct_SQL.Rows(s).Item("columna")).Trim.ToUpper = campo.nombre.ToUpper Then
                        concidencia_campos = True
                        If Not MComun.RegularizaTipo(campo.tipo, CStr(DT_Estruct_SQL.Rows(s).Item("tipo"))) Then
                            lista_campos_faltantes.Add(New MComun.CAMPOS(campo.nombre, campo.tipo, campo.longitud, 2))
                        Else

                        End If
                        Exit For
                    End If
                Next s
                'SI LLEGA Y NO ENCONTRO COINCIDENCIA ENTONCES QUE VERIFIQUE, DE LO CONTRARIO AUMENTA
                If Not concidencia_campos Then
                    lista_campos_faltantes.Add(New MComun.CAMPOS(campo.nombre, campo.tipo, campo.longitud, 1))
                Else
                    ' The match flag is cleared before the next DBF column; otherwise one match
                    ' would hide every later missing column.
                    concidencia_campos = False
                End If
            Next i
        Else
            MessageBox.Show("No fué posible verificar las columnas requisito", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return lista_campos_faltantes
    End Function

    ''' <summary>
    ''' Both import loops treat only `BIEN` as success; `MAL` and `EXTRAMAL` both show the error
    ''' text and the loop continues.
    ''' </summary>
    Public Enum INSERCION
        BIEN = 1
        MAL = 2
        EXTRAMAL = 3
    End Enum

End Class
