' Imports a student enrolment .dbf file into SQL Server and then rebuilds each student's subject
' enrolments through stored procedures, showing progress on one Windows form. The start button
' picks the file, and Inicia_Importacion then runs the stages in order: clear the
' Inscripciones_DUI staging table, read the .dbf through OLE DB, bulk-copy it, check the row
' count, and run the update procedure. After that it reads the cycle and period, asks for
' confirmation, and gets a multi-table DataSet from Elimina_Ingles_AlumnosInscripciones2. Each
' staged subject row is inserted through Inserta_AlumnosInscripcion_DUI4, and failures are
' collected for the ALUMNOS form. All database methods share one SqlConnection that each opens and
' closes around a single call. Frequent Application.DoEvents calls let the cancel button set the
' shared cancelo flag, which the loops check while they run.
Imports System.Windows.Forms
Imports Calcular_No_Oportunidad
Imports Calcular_Ciclo_Periodo
Imports InformacionDUI

Public Class FImportar_Alumnos_DUI
    ''' <summary>
    ''' Set to True by b_cancelar_Click after the user confirms. Inicia_Importacion checks it after
    ''' each DoEvents and returns False as soon as it is True. It is reset to False at the end of a
    ''' failed run and by the start button's handler.
    ''' </summary>
    Public cancelo As Boolean = False 'Indica si el usuario presiona BOTON Cancelar
    ''' <summary>
    ''' One connection is shared by every query method. Each method opens it, runs one call, and
    ''' closes it before returning, so it is closed between calls. Opening it while it is already
    ''' open would throw.
    ''' </summary>
    Private sqlconexion As SqlClient.SqlConnection
    Dim cadena_conexion, usuario As String 'cadena que indica la conexion bd
    ''' <summary>
    ''' Holds the full path picked in the dialog. It is cleared at each start, and Importar_DBF_SQL
    ''' builds both its connection string and its table name from it.
    ''' </summary>
    Dim strArchivo_Origen As String = ""
    Dim clave_ciclo_escolar As String
    Dim periodo As String
    ''' <summary>
    ''' Regresa_Ruta_Valida checks these two folders in this order.
    ''' </summary>
    Private Const RUTA1 As String = "C:\Program Files\Escuela Modelo\SIAE\"
    Private Const RUTA2 As String = "C:\Archivos de Programa\Escuela Modelo\SIAE\"
    ''' <summary>
    ''' A new OLE DB connection is created on each call to Importar_DBF_SQL.
    ''' </summary>
    Private oledbconexion As System.Data.OleDb.OleDbConnection

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub New
    ' Objetivo: Crear formulario con los valores por default.
    ' ---------------------------------------------------------------------------------------------------------------------------
    Public Sub New()
        ' Crea el formulario con la informacion default
        InitializeComponent()

        ' The default constructor uses the connection string from settings and a fixed user name
        ' that is recorded as @inserto.
        cadena_conexion = My.Settings.conexion
        sqlconexion = New SqlClient.SqlConnection(cadena_conexion)
        usuario = "YO"
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub New
    ' Objetivo: Crear formulario con los valores pasados como argumento.
    ' ---------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal cad_conexion As String, ByVal modifico As String, ByVal clave_entidad As String)
        'crea el formualrio conla informacion que le pasaron.
        InitializeComponent()

        ' The connection string passed in is also assigned to the settings member, and modifico
        ' becomes the name recorded on each insert.
        My.Settings.ChangeConnectionString = cad_conexion
        cadena_conexion = cad_conexion
        sqlconexion = New SqlClient.SqlConnection(cadena_conexion)
        usuario = modifico
    End Sub

    ''' <summary>
    ''' Limits the file dialog to picking a single .dbf file. Importar_DBF_SQL depends on this,
    ''' because it cuts the table name at the first dot of the file name.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.Filter = "(*.dbf)|*.dbf"
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Inicia_Importacion
    ' Objetivo: Copiar archivo .DBF a .SQL e iniciar la Insercion de los Datos a la BD
    ' Devuelve: [Boolean] TRUE=SI Logro Inscribir el registro, FALSE=No lo Inscribio
    ' ---------------------------------------------------------------------------------------------------------------------------
    Public Function Inicia_Importacion() As Boolean
        ' Runs after a file has been chosen and ProgressBar2 has started its marquee. It returns
        ' True only when every stage succeeds and the enrolment loop finishes. On a cancel it
        ' returns False right away, and the caller then clears the progress bars and the flag.
        Application.DoEvents()
        ' AndAlso short-circuits here, so the update procedure runs only if the staging table was
        ' cleared, filled and its row count confirmed.
        If Iniciar_Copia_DBF_SQL() AndAlso Ejecuta_Importacion_Inscripciones_DUI_BD() Then
            ' ProgressBar2 is filled to mark the staging stage done, and ProgressBar3 starts its
            ' marquee for the enrolment stage.
            Actualiza_ProgressBar(ProgressBar3, ProgressBar2)
            Mostrar_Ocultar_Texto_Estado(3) 'muestra ok a Insersion
            Application.DoEvents()
            If cancelo Then Return False
            ' The ByRef call fills the class fields clave_ciclo_escolar and periodo. On failure
            ' the method falls through to Cancela_Progressbar and returns False.
            If Regresa_Ciclo_Periodo_TE(clave_ciclo_escolar, periodo) Then
                If cancelo Then Return False
                ' The delete procedure runs only if the user answers Yes. Answering No stops the
                ' marquee and hides the status labels.
                If MessageBox.Show("A continuación serán eliminados los registros de INGLÉS " & vbCrLf & vbCrLf & _
                                   "de INSCRIPCIONES para ser Actualizados." & vbCrLf & vbCrLf & _
                                   "¿ Desea Continuar ?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Application.DoEvents()
                    If cancelo Then Return False

                    ' Returns Nothing on every error path. Otherwise it returns the tables read by
                    ' index below. Table 1 has one row per student with career, plan, generation
                    ' and active columns, and table 2 is the lookup passed to
                    ' Validar_Alumno_2_Registros_AlumnosCarreras. Table 3 holds the staged subject
                    ' rows, table 4's first cell is a career code, table 5 holds plan subjects and
                    ' table 6 holds revalidations.
                    Dim Datos As DataSet = Eliminar_Ingles_AlumnosInscripciones_BD()

                    Application.DoEvents()
                    If cancelo Then Return False

                    Dim grupo As Short
                    Dim oportunidad_deinscripcion As Short
                    Dim tipo_modalidad As Short 'tipo de inscripcion (RECURSA, NUEVO, NUEVO MODALIDAD SEMIESCOLARIZADO, RECUSA MODALIDAD SEMIESCOLARIZADO)
                    Dim clave_carrera As String = ""
                    Dim plan As Short = 0
                    ' Keys already handled, so that a student listed on several table-1 rows is
                    ' processed only once.
                    Dim lalumnos_verificado As New ArrayList()
                    ' Created on the first failure by Inserta_lalumnos_error. If it is still
                    ' Nothing after the loop, no insert failed.
                    Dim lalumnos_error As ArrayList = Nothing
                    ' clave_errore receives the status code returned for each insert.
                    Dim clave_errore As Short = 0, generacion As Short = 0
                    Dim clave_carrera_materia As String = ""

                    ' When Datos is Nothing the delete step has already shown its error. The code
                    ' falls to Cancela_Progressbar and returns False.
                    If Datos IsNot Nothing Then
                        ' ------------------------- inicio de copiar ------------------------
                        Application.DoEvents()
                        ' lab_son shows the total of table-1 rows and lab_van shows the 1-based
                        ' position in the loop, for example 3 of 120.
                        lab_son.Text = Datos.Tables(1).Rows.Count 'escribe total de lunos a inscribrir
                        lab_son.Refresh()
                        ' Table 4 must hold at least one row. Its first cell is sent as
                        ' @clave_carrera_materia for every insert of this run.
                        clave_carrera_materia = Datos.Tables(4).Rows(0)(0)

                        ' The outer loop goes over students. The inner loop below finds that
                        ' student's subject rows in table 3.
                        For i As Long = 0 To Datos.Tables(1).Rows.Count - 1
                            lab_van.Text = i + 1
                            lab_van.Refresh()
                            Application.DoEvents()
                            If cancelo Then Return False

                            ' Alumno_Verificado records the key on first sight. The first row for
                            ' a clave_unica goes on, and any later row with the same key skips all
                            ' inserts.
                            If Not Alumno_Verificado(lalumnos_verificado, Datos.Tables(1).Rows(i)("clave_unica")) Then
                                If cancelo Then Return False

                                ' These values from the current row are defaults. The call below
                                ' may replace career and plan with those of the student's active
                                ' record.
                                clave_carrera = Datos.Tables(1).Rows(i)("clave_carrera") 'obtiene clave carrera
                                plan = Datos.Tables(1).Rows(i)("clave_plan_estudios") 'obtiene clave plan de estudios
                                generacion = Datos.Tables(1).Rows(i)("generacion") 'obtiene el gneracion

                                ' ----------------------------------------------------------------------------------------------------------------------------------
                                ' busca si el alumno tiene 2 registros y me devueve el plan
                                ' yo se ke tiene 2 registros porke si no no estaria aki
                                ' ----------------------------------------------------------------------------------------------------------------------------------
                                Application.DoEvents()
                                ' clave_carrera and plan are overwritten only when the student is
                                ' in Tables(2) and has an active Tables(1) row. Otherwise the
                                ' values from the current row stay. generacion is never replaced.
                                Validar_Alumno_2_Registros_AlumnosCarreras(Datos.Tables(2), Datos.Tables(1).Rows(i)("clave_unica"), clave_carrera, plan, Datos.Tables(1))
                                Application.DoEvents()
                                If cancelo Then Return False

                                'verifica oportunidad

                                For j As Long = 0 To Datos.Tables(3).Rows.Count - 1
                                    Application.DoEvents()
                                    ' Both keys are converted to Long before comparing, so a text
                                    ' key such as "00123" matches a numeric 123.
                                    If CLng(Datos.Tables(1).Rows(i)("clave_unica")) = CLng(Datos.Tables(3).Rows(j)("cve_unica")) Then
                                        ' Returns the trimmed cve_mat unchanged when it belongs to
                                        ' the student's plan or no revalidation matches. Otherwise
                                        ' it returns the revalidated key from table 6.
                                        Dim claveMateria As String = ActualizaClaveMateria2(CStr(Datos.Tables(3).Rows(j)("cve_mat")).Trim(), Datos.Tables(3).Rows(j)("cve_unica"), clave_carrera, plan, Datos.Tables(5), Datos.Tables(6))

                                        If cancelo Then Return False

                                        oportunidad_deinscripcion = grupo 'del procedimietno calcula oportunidad

                                        ' A changed key marks a revalidated subject and gives
                                        ' modality 5. For example, " 101" trimmed to "101" against
                                        ' a result of "205" gives 5, while an unchanged key gives
                                        ' 4.
                                        If CStr(Datos.Tables(3).Rows(j)("cve_mat")).Trim() <> claveMateria Then
                                            tipo_modalidad = 5 'materia revalidada (Semiescolarizada)
                                        Else
                                            tipo_modalidad = 4 'escolarizado
                                        End If

                                        Application.DoEvents()
                                        ' CStr(CLng()) and CStr(CInt()) normalise the keys, so
                                        ' "00123" is sent as "123". The cupo argument is fixed at
                                        ' 30 for every insert.
                                        clave_errore = Inserta_AlumnosInscripcion_BD(CStr(CLng(Datos.Tables(3).Rows(j)("cve_unica"))), CStr(CInt(Datos.Tables(3).Rows(j)("cve_mat"))), _
                                                Datos.Tables(3).Rows(j)("cve_gpo"), clave_ciclo_escolar, _
                                                periodo, clave_carrera, 30, oportunidad_deinscripcion, tipo_modalidad, sqlconexion, plan, clave_carrera_materia, generacion, _
                                                Datos.Tables(3).Rows(j)("fecha"), usuario, claveMateria)

                                        ' Codes 1 (enrolled) and 11 (stored in the two-registers
                                        ' table) count as success. Any other code, whether -2, -1,
                                        ' 0 or 12, adds an entry to the error list.
                                        If clave_errore <> 1 AndAlso clave_errore <> 11 Then
                                            Application.DoEvents()
                                            ' The list is reassigned because it is created on the
                                            ' first failure. Code -2 has no case in
                                            ' Regresa_Msg_Error, so its message is empty.
                                            lalumnos_error = Inserta_lalumnos_error(lalumnos_error, CLng(Datos.Tables(3).Rows(j)("cve_unica")), _
                                            CStr(CInt(Datos.Tables(3).Rows(j)("cve_mat"))), Datos.Tables(3).Rows(j)("cve_gpo"), Regresa_Msg_Error(clave_errore))
                                        End If

                                        Application.DoEvents()
                                        If cancelo Then Return False
                                    End If
                                    If cancelo Then Return False
                                Next
                            End If
                            Application.DoEvents()
                            If cancelo Then Return False
                        Next
                        ' Fills ProgressBar3 and marks the third status label "Hecho" once every
                        ' student has been processed.
                        Termina_Progressbar(ProgressBar3)
                        ' The error form opens only when at least one insert failed.
                        If lalumnos_error IsNot Nothing AndAlso lalumnos_error.Count > 0 Then
                            ' The form is placed just right of this one and added as an owned
                            ' form, so Windows Forms keeps it in front of this form and minimizes
                            ' it together with this form.
                            Dim g As New ALUMNOS
                            g.Location = New System.Drawing.Point(Me.Location.X + Me.Width + 1, Me.Location.Y)
                            g.AllowTransparency = True
                            Me.AddOwnedForm(g)
                            ' Consulta_Materias_BD runs here and returns Nothing if the query
                            ' fails or returns no rows.
                            g.Carga_ALUMNO(lalumnos_error, Consulta_Materias_BD)
                            Application.DoEvents()
                            g.Show()
                            Application.DoEvents()
                        End If

                        ' On the success path the start button is enabled again and the cancel
                        ' button is hidden before returning True.
                        b_iniciar_proceso.Enabled = True
                        b_iniciar_proceso.Refresh()
                        b_cancelar.Visible = False
                        b_cancelar.Refresh()

                        Return True 'importacion realizada correctamente
                        ' -------------------------  fin de Copiar ----------------------------
                    End If
                    ' Reached when Datos is Nothing. The marquee stops and the labels are hidden.
                    Cancela_Progressbar(ProgressBar3)

                Else
                    Cancela_Progressbar(ProgressBar3)
                End If
            Else
                Cancela_Progressbar(ProgressBar3)
            End If
        Else
            ' Reached when the copy, count check or update procedure failed. Those methods have
            ' already shown their own message, and this generic one follows.
            Application.DoEvents()
            MessageBox.Show("Ocurrió un error al realizar la importacion de los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()

            ' Switching back to Blocks stops the marquee. Increment(0) leaves the value where it
            ' was.
            ProgressBar2.Style = ProgressBarStyle.Blocks
            ProgressBar2.Increment(0)
            ProgressBar2.Refresh()

            ' State 6 hides all three status labels.
            Mostrar_Ocultar_Texto_Estado(6)
            Application.DoEvents()
        End If

        ' Clears the flag so the next run does not stop at once. The early cancel returns skip
        ' this line, and the caller clears the flag instead.
        cancelo = False
        Return False 'algo paso y IMPORTACION FALLO
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Inserta_AlumnosInscripcion_BD
    ' Objetivo: Insertar el alumno en la materia que se inscribio
    ' Devuelve: [Short] Regresa el numero de alumnos inscritos 1=si se incribio con exito, 0=NO se Inscribio
    '                                                          11=Solo se metio a ALUMNOS_2_REGISTROS
    ' ---------------------------------------------------------------------------------------------------------------------------
    Friend Function Inserta_AlumnosInscripcion_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal ciclo_inscribir As String, ByVal periodo_inscribir As String, _
                                                  ByVal clave_carrera As String, ByVal cupo As Short, ByVal oportunidad As Short, ByVal tipo_modalidad As Int32, _
                                                  ByVal sqlconexion As SqlClient.SqlConnection, ByVal plan As Short, ByVal clave_carrera_materia As String, ByVal generacion As Short, ByVal fecha_inscripion As String, ByVal inserto As String, ByVal clave_materia_revalidada As String) As Short
        ' The stored procedure is run through a data adapter so its one-row result set can be read
        ' as a status code.
        Dim cmd As New SqlClient.SqlDataAdapter("Inserta_AlumnosInscripcion_DUI4", sqlconexion)
        Dim dt As DataTable = Nothing

        ' ----- inserto los parametros del procedimiento Inserta_AlumnosInscripcion_DUI4
        cmd.SelectCommand.CommandType = CommandType.StoredProcedure

        ' Keys come in as strings and are converted to Int when the command runs. A non-numeric
        ' key fails inside Fill and is caught below.
        cmd.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        cmd.SelectCommand.Parameters("@clave_unica").Value = clave_unica

        cmd.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        cmd.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        cmd.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        cmd.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

        cmd.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        cmd.SelectCommand.Parameters("@ciclo").Value = ciclo_inscribir

        cmd.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        cmd.SelectCommand.Parameters("@periodo").Value = periodo_inscribir

        cmd.SelectCommand.Parameters.Add("@clave_carrera", SqlDbType.Char, 3)
        cmd.SelectCommand.Parameters("@clave_carrera").Value = clave_carrera

        cmd.SelectCommand.Parameters.Add("@cupo", SqlDbType.Int, 3)
        cmd.SelectCommand.Parameters("@cupo").Value = cupo

        cmd.SelectCommand.Parameters.Add("@oportunidad", SqlDbType.Int, 1)
        cmd.SelectCommand.Parameters("@oportunidad").Value = oportunidad

        cmd.SelectCommand.Parameters.Add("@tipo_modalidad", SqlDbType.Int, 2)
        cmd.SelectCommand.Parameters("@tipo_modalidad").Value = tipo_modalidad

        cmd.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        cmd.SelectCommand.Parameters("@plan").Value = plan

        cmd.SelectCommand.Parameters.Add("@clave_carrera_materia", SqlDbType.Char, 3)
        cmd.SelectCommand.Parameters("@clave_carrera_materia").Value = clave_carrera_materia

        cmd.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        cmd.SelectCommand.Parameters("@generacion").Value = generacion

        cmd.SelectCommand.Parameters.Add("@fecha_inscripcion", SqlDbType.SmallDateTime)
        ' fecha must be a date that CDate can parse in the current culture. This conversion runs
        ' before the Try, so a bad date raises into Inicia_Importacion.
        cmd.SelectCommand.Parameters("@fecha_inscripcion").Value = CDate(fecha_inscripion).ToShortDateString

        cmd.SelectCommand.Parameters.Add("@inserto", SqlDbType.VarChar, 80)
        cmd.SelectCommand.Parameters("@inserto").Value = inserto

        cmd.SelectCommand.Parameters.Add("@clave_materia_revalidacion_normal", SqlDbType.Int, 5)
        ' Receives the result of ActualizaClaveMateria2, which equals clave_materia when the
        ' subject was not revalidated.
        cmd.SelectCommand.Parameters("@clave_materia_revalidacion_normal").Value = clave_materia_revalidada

        Try
            ' The connection is closed right after Fill, so it is closed again before the next
            ' student's insert opens it.
            sqlconexion.Open()
            dt = New DataTable
            cmd.Fill(dt)
            cmd.Dispose()
            sqlconexion.Close()

            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' First cell mapping: any positive value other than 11 or 12 returns 1. Then
                    ' -1, 0, 11 and 12 are returned as they are. Any other negative, such as -3,
                    ' matches no branch and falls to the cleanup below, which returns -2.
                    If dt.Rows(0)(0) > 0 AndAlso dt.Rows(0)(0) <> 11 AndAlso dt.Rows(0)(0) <> 12 Then
                        'Se inserto en la tabla de inscripciones
                        If dt IsNot Nothing Then
                            dt.Dispose()
                            dt = Nothing
                        End If
                        Return 1
                    ElseIf dt.Rows(0)(0) = -1 Then
                        Return -1 'NO se logro inscribir
                    ElseIf dt.Rows(0)(0) = 0 Then
                        Return 0 'Error al insertar
                    ElseIf dt.Rows(0)(0) = 11 Then
                        Return 11 'se inserto en la tabla de 2 registros
                    ElseIf dt.Rows(0)(0) = 12 Then
                        Return 12 'No esta registro el GRUPO
                    End If
                Else
                    ' A procedure that returns no rows is treated as failure -2.
                    Return -2
                End If
            Else
                Return -2 'Error al insertar
            End If
        Catch ex As Exception
            ' An exception shows a message and continues to the cleanup, which returns -2.
            MessageBox.Show("Ocurrió un error al realizar su inscripción, favor de volver a intentarlo", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Shared cleanup for the exception path and for codes that match no branch. The connection
        ' is closed so the next call can open it.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        cmd.Dispose()

        If dt IsNot Nothing Then
            dt.Dispose()
            dt = Nothing
        End If

        Return -2 ' error al insertar
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub Validar_Alumno_2_Registros_AlumnosCarreras
    ' Objetivo: Encontrar la carrera y planestudios de los ALUMNOS_2_REGISTROS
    ' Regresa: [ByRef] [String] carrera, [Short] plan (referencias)
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Sub Validar_Alumno_2_Registros_AlumnosCarreras(ByVal DT_Alumnos_2_Registros As DataTable, ByVal clave_unica As String, ByRef carrera As String, ByRef plan As Short, ByVal DT_Alumnos_Carreras As DataTable)
        ' Finds the first row in the two-registers table with this key, then the first row of the
        ' careers table with the same key and activo True. Example: career rows (123, ABC, plan 2,
        ' inactive) and (123, XYZ, plan 3, active) give XYZ and 3.
        If DT_Alumnos_2_Registros IsNot Nothing AndAlso DT_Alumnos_2_Registros.Rows.Count > 0 Then
            ' checa en ALUMNOS_2_REGISTROS si el alumno tuvo 2 registros para hallar cual es el bueno
            For j As Short = 0 To DT_Alumnos_2_Registros.Rows.Count - 1
                Application.DoEvents()
                ' The cell is compared with the string key through late binding, so the two
                ' compare by value after conversion.
                If DT_Alumnos_2_Registros.Rows(j)("clave_unica") = clave_unica Then
                    ' se encontro el primer registro del alumno (no importa porke la materia tiene 2 registros y sabemos ke es de EXCEL).
                    ' Ahora hay ke buscar los registros en BD (Alumnos_Carreras)
                    For i As Long = 0 To DT_Alumnos_Carreras.Rows.Count - 1
                        Application.DoEvents()
                        ' The IIf maps activo True to 1, so only an active row can supply the
                        ' career and plan.
                        If DT_Alumnos_Carreras.Rows(i)("clave_unica") = clave_unica AndAlso IIf(DT_Alumnos_Carreras.Rows(i)("activo") = True, 1, 0) = 1 Then
                            ' yo se ke al alumno tiene sus 2 registros pero uno esata bien y el otro no. Por eso hay ke buscar el registro Actual
                            carrera = DT_Alumnos_Carreras.Rows(i)("clave_carrera") 'obtiene clave carrera buena
                            plan = DT_Alumnos_Carreras.Rows(i)("clave_plan_estudios") 'obtiene clave plan de estudios
                            Application.DoEvents()
                            ' The first active match wins. If no active row exists, the loop goes
                            ' on to later rows of the two-registers table and the ByRef values
                            ' stay unchanged.
                            Exit Sub 'lo encontro
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Alumno_Verificado
    ' Objetivo: verificar si el alumno ya fue inscrito
    ' Regresa: [Boolean] TRUE=fue verificado, FALSE=NO fue verificado
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Alumno_Verificado(ByRef lalumnos As ArrayList, ByVal clave_unica As String) As Boolean
        ' The empty list and the not-found case both end the same way: the key is added and False
        ' is returned. The first call for a key returns False and every later call returns True.
        ' Example: for list {"5"}, "7" returns False and is added, and a second "7" returns True.
        If lalumnos.Count = 0 Then
            lalumnos.Add(clave_unica)
            Return False
        End If
        For i As Integer = 0 To lalumnos.Count - 1
            ' A linear scan. The late-bound equality compares the stored string with the new key.
            If lalumnos(i) = clave_unica Then
                Return True
            End If
        Next
        lalumnos.Add(clave_unica)
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub Mostrar_Ocultar_Texto_Estado
    ' Objetivo: Indicar que seccio ya se realizo y fue completada
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Sub Mostrar_Ocultar_Texto_Estado(ByVal numero As Short)
        ' Drives the three status labels and the progress bars. State 1 marks step 1 as
        ' processing, 2 finishes step 1 and starts step 2, and 3 finishes step 2 and starts step
        ' 3. State 4 finishes step 3, 5 does nothing, 6 hides all three labels, and 7 clears the
        ' bars and counters. Any other number changes nothing.
        If numero = 1 Then
            'ESTA EJECUTANDO Copiar
            lab_p1.Visible = True
            lab_p1.ForeColor = System.Drawing.Color.Blue
            lab_p1.Text = "procesando..."
            lab_p1.Refresh()
        ElseIf numero = 2 Then
            'HECHO LO DE COPIAR ARCHIVO
            lab_p1.Visible = True
            lab_p1.ForeColor = System.Drawing.Color.Green
            lab_p1.Text = "Hecho"
            lab_p1.Refresh()

            lab_p2.Visible = True
            lab_p2.ForeColor = System.Drawing.Color.Blue
            lab_p2.Text = "procesando..."
            lab_p2.Refresh()
        ElseIf numero = 3 Then
            'HECHO LO DE alumnos verificar
            lab_p2.Visible = True
            lab_p2.ForeColor = System.Drawing.Color.Green
            lab_p2.Text = "Hecho"
            lab_p2.Refresh()

            lab_p3.Visible = True
            lab_p3.ForeColor = System.Drawing.Color.Blue
            lab_p3.Text = "procesando..."
            lab_p3.Refresh()

        ElseIf numero = 4 Then
            'HECHO LO DE INSERTAR
            lab_p3.Visible = True
            lab_p3.ForeColor = System.Drawing.Color.Green
            lab_p3.Text = "Hecho"
            lab_p3.Refresh()
        ElseIf numero = 5 Then
            'ESTA EJECUTANDO AQUI

        ElseIf numero = 6 Then
            'OCULTAR TODOS

            lab_p1.Visible = False
            lab_p1.ForeColor = System.Drawing.Color.Blue
            lab_p1.Text = "procesando..."
            lab_p1.Refresh()

            lab_p2.Visible = False
            lab_p2.ForeColor = System.Drawing.Color.Blue
            lab_p2.Text = "procesando..."
            lab_p2.Refresh()

            lab_p3.Visible = False
            lab_p3.ForeColor = System.Drawing.Color.Blue
            lab_p3.Text = "procesando..."
            lab_p3.Refresh()
        ElseIf numero = 7 Then
            ' LIMPIAR PROGRESSBAR
            Application.DoEvents()
            ' Value is set to 0 before the redraw so each bar shows empty for the next run.
            ProgressBar1.Style = ProgressBarStyle.Blocks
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

            lab_van.Text = "0"
            lab_van.Refresh()
            lab_son.Text = "0"
            lab_son.Refresh()
            Application.DoEvents()
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function psCopiar_Archivo
    ' Objetivo: Abrir Dialogo para que el usuario ingrese el archivo a importar y lo copia en RUTA1 o RUTA 2
    '           NOTA: No copia el archivo aqui mismo, asigna el archivo a 'strArchivo_Origen', que es donde se Copiara el archivo
    ' Regresa: [Boolean] TRUE=SI le asigno su ubicacion al archivo a copiar FALSE=NO le asigno su ubicacion.
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function psCopiar_Archivo() As Boolean
        ' Starts ProgressBar1's marquee and marks step 1 as processing before the dialog opens.
        Inicia_Progressbar(ProgressBar1)
        strArchivo_Origen = ""
        Try
            OpenFileDialog1.Title = "BUSCAR ubicación del archivo '.dbf' para la IMPORTACIÓN."
            OpenFileDialog1.FileName = ""
            ' The dialog result is not read. Because FileName was cleared first, closing the
            ' dialog leaves it empty and leads to the error message below.
            OpenFileDialog1.ShowDialog()
            Application.DoEvents()

            If OpenFileDialog1.FileName <> "" Then
                strArchivo_Origen = OpenFileDialog1.FileName
                Application.DoEvents()

                Application.DoEvents()
                ProgressBar1.Style = ProgressBarStyle.Blocks
                ' Adds 100, which fills a bar that uses the default 0 to 100 range, to show the
                ' file was picked.
                ProgressBar1.Increment(100)
                ProgressBar1.Refresh()

                Application.DoEvents()

                Return True
            End If
            ' Reached only when no file was chosen. The method then stops the bar and returns
            ' False.
            MessageBox.Show("NO Seleccionó el Archivo, es necesario que lo Seleccione", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Cancela_Progressbar(ProgressBar1)
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub b_iniciar_proceso_Click
    ' Objetivo: Iniciar el proceso de Copia
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Sub b_iniciar_proceso_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_iniciar_proceso.Click
        ' Order of events: the cycle and period are cleared, a file is picked, the cancel button
        ' appears, and the first bar is completed while the second starts. Start is disabled so it
        ' cannot be pressed again during the run, and then the import runs.
        Application.DoEvents()
        clave_ciclo_escolar = "" : periodo = ""
        If psCopiar_Archivo() Then
            b_cancelar.Visible = True
            b_cancelar.Refresh()
            Actualiza_ProgressBar(ProgressBar2, ProgressBar1)
            b_iniciar_proceso.Enabled = False
            b_iniciar_proceso.Refresh()
            Mostrar_Ocultar_Texto_Estado(2) 'muestra ok a copiar archivos
            Application.DoEvents()
            ' On any failure or cancel, state 7 clears the bars and counters. The status labels
            ' were already hidden by the failure paths inside Inicia_Importacion.
            If Not Inicia_Importacion() Then 'algo paso, NO se copio Bien
                Mostrar_Ocultar_Texto_Estado(7) 'LIMPIAR datos de progressbars
                cancelo = False
            End If
        Else
            ' When no file was picked, the labels are hidden, the bars are reset, and the flag is
            ' cleared.
            Mostrar_Ocultar_Texto_Estado(6) 'categorizar Todo
            Mostrar_Ocultar_Texto_Estado(7) 'LIMPIAR datos de progressbars
            cancelo = False
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Funtion Regresa_Ciclo_Periodo_TE
    ' Objetivo: obtener el ciclo y el periodo de la tabla INSCRIPCIONES_DUI
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Regresa_Ciclo_Periodo_TE(ByRef clave_ciclo_escolar As String, ByRef periodo As String) As Boolean
        ' TOP 1 has no ORDER BY, so any staging row may be read. The cycle and period therefore
        ' come from whichever row the server returns.
        Dim comandobusca As String = " select top 1 clave_ciclo_escolar, periodo from INSCRIPCIONES_DUI"
        Dim dataadapter As New SqlClient.SqlDataAdapter(comandobusca, sqlconexion)
        Dim datatable As DataTable = Nothing
        dataadapter.SelectCommand.CommandType = CommandType.Text

        Try
            sqlconexion.Open()
            datatable = New DataTable
            dataadapter.Fill(datatable)

            If datatable IsNot Nothing AndAlso datatable.Rows.Count > 0 Then
                ' DataRow column lookup by name ignores case when there is no exact match, so
                ' these upper-case names find the columns.
                clave_ciclo_escolar = datatable.Rows(0)("CLAVE_CICLO_ESCOLAR")
                periodo = datatable.Rows(0)("PERIODO")

                dataadapter.Dispose()
                sqlconexion.Close()

                datatable = Nothing
                Return True
            End If

            ' An empty staging table ends up here and the method returns False.
            MessageBox.Show("Ocurrió un error. NO se encontraron datos en INSCRIPCIONES DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error. favor de volver a intentar la IMPORTACIÓN", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Cleanup for the failure paths. Calling Close on an already closed connection does
        ' nothing, so the second Close is harmless.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()

        dataadapter.Dispose()
        sqlconexion.Close()
        datatable = Nothing

        Return False
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Funtion Eliminar_Ingles_AlumnosInscripciones_BD
    ' Objetivo: Eliminar la materia de Ingles del alumno en la tabla de INSCRIPCIONES
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Eliminar_Ingles_AlumnosInscripciones_BD() As DataSet
        ' Runs the delete procedure for the current cycle and period and returns its whole
        ' DataSet. Inicia_Importacion reads tables 1 to 6 of it by index.
        Dim comandoelimina As New SqlClient.SqlDataAdapter("Elimina_Ingles_AlumnosInscripciones2", sqlconexion)

        ' inserto los parametros del procedimiento Elimina_Ingles_AlumnosInscripciones
        comandoelimina.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        comandoelimina.SelectCommand.Parameters("@ciclo").Value = clave_ciclo_escolar
        comandoelimina.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        comandoelimina.SelectCommand.Parameters("@periodo").Value = periodo

        ' Setting CommandType after the parameters still works, because it only has to be set
        ' before Fill.
        comandoelimina.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim ds As DataSet

        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            ds = New DataSet
            comandoelimina.Fill(ds)
            comandoelimina.Dispose()
            sqlconexion.Close()

            If ds IsNot Nothing Then
                Application.DoEvents()
                ' The first cell of table 0 is a status: -1 means no data and -2 means the delete
                ' failed. Any other value returns the DataSet. An empty table 0 throws on Rows(0),
                ' and the Catch reports it.
                If ds.Tables(0).Rows(0)(0) = -1 Then 'esto indica que no hay datos en struct o en LAlumnosBien
                    MessageBox.Show("Ocurrió un error. NO se encontraron datos en INSCRIPCIONES", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf ds.Tables(0).Rows(0)(0) = -2 Then
                    MessageBox.Show("Ocurrió un error. Al eliminar Datos de INSCRIPCIONES", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    If ds.Tables(0).Rows.Count > 0 Then
                        Return ds
                    Else
                        MessageBox.Show("Ocurrió un error. NO se encontraron datos en INSCRIPCIONES", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Else
                MessageBox.Show("Ocurrió un error. NO se encontraron datos en INSCRIPCIONES", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error. favor de volver a intentar la IMPORTACIÓN", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Every failure path ends here and returns Nothing, which Inicia_Importacion treats as a
        ' stop.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        comandoelimina.Dispose()
        sqlconexion.Close()
        ds = Nothing

        Application.DoEvents()
        Return Nothing
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Funtion Inserta_lalumnos_error
    ' Objetivo: Agregar Alumnos a la Clase Alumno Error
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Inserta_lalumnos_error(ByVal lalumnos_error As ArrayList, ByVal clave_unica As Long, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal msg_error As String)
        ' The list is created on the first call and the same list is returned, so the caller must
        ' assign the result back.
        If lalumnos_error Is Nothing Then lalumnos_error = New ArrayList
        lalumnos_error.Add(New ALUMNO_ERROR(clave_unica, clave_materia, clave_grupo, msg_error))
        Return lalumnos_error
    End Function

    ''' <summary>
    ''' Turns an insert status into the text shown on the error form. Codes -1, 0 and 12 have
    ''' messages, and any other code such as -2 gives an empty string.
    ''' </summary>
    Private Function Regresa_Msg_Error(ByVal errore As Short) As String
        Select Case errore
            Case -1
                Return "Ocurrió un error al inscribir" 'si en SP devuelve -1, es porke NO se inserto en ninguno de los archivos
            Case 0
                Return "NO se logró inscribió" 'si en SP devuelve 0, es porke NO se logro inscribir al alumno
            Case 12
                Return "NO esta registrado el GRUPO"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' pbf is the stage that just finished and is filled, while pbi is the next stage and starts
    ''' its marquee. Example: (ProgressBar2, ProgressBar1) completes bar 1 and starts bar 2.
    ''' </summary>
    Private Sub Actualiza_ProgressBar(ByRef pbi As ProgressBar, ByRef pbf As ProgressBar)
        Application.DoEvents()
        pbf.Style = ProgressBarStyle.Blocks
        pbf.Increment(100)
        pbf.Refresh()
        Application.DoEvents()

        pbi.Enabled = True
        pbi.Style = ProgressBarStyle.Marquee
        pbi.Refresh()
    End Sub

    ''' <summary>
    ''' Stops the marquee without filling the bar, then hides the status labels through state 6.
    ''' </summary>
    Private Sub Cancela_Progressbar(ByRef pb As ProgressBar)
        Application.DoEvents()
        pb.Style = ProgressBarStyle.Blocks
        pb.Increment(0)
        pb.Refresh()

        Application.DoEvents()
        Mostrar_Ocultar_Texto_Estado(6)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Fills the bar and marks step 3 "Hecho" through state 4.
    ''' </summary>
    Private Sub Termina_Progressbar(ByRef pb As ProgressBar)
        Application.DoEvents()
        pb.Style = ProgressBarStyle.Blocks
        pb.Increment(100)
        pb.Refresh()

        Mostrar_Ocultar_Texto_Estado(4) 'mostrar Finalizado
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Starts the marquee on a bar and marks step 1 as processing through state 1.
    ''' </summary>
    Private Sub Inicia_Progressbar(ByRef pb As ProgressBar)
        pb.Enabled = True
        pb.Style = ProgressBarStyle.Marquee
        pb.Refresh()
        Mostrar_Ocultar_Texto_Estado(1)
        Application.DoEvents()
    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub b_cancelar_Click
    ' Objetivo: Cancelar la IMPORTACION de DBF a SQL
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Sub b_cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_cancelar.Click
        ' This handler can run during an import because the import loops call DoEvents. It sets
        ' cancelo, which the running loop sees at its next check, and resets the labels and bars
        ' right away.
        If MessageBox.Show("¿Está seguro que desea CANCELAR el proceso?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Application.DoEvents()
            cancelo = True
            Mostrar_Ocultar_Texto_Estado(6) 'categorizar Todo
            Mostrar_Ocultar_Texto_Estado(7) 'LIMPIAR datos de progressbars
            b_iniciar_proceso.Enabled = True
            b_iniciar_proceso.Refresh()

            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Returns the first of the two install folders that exists, or an empty string if neither
    ''' does.
    ''' </summary>
    Private Function Regresa_Ruta_Valida() As String
        If My.Computer.FileSystem.DirectoryExists(RUTA1) Then
            Return RUTA1
        ElseIf My.Computer.FileSystem.DirectoryExists(RUTA2) Then
            Return RUTA2
        Else
            Return ""
        End If
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Sub Iniciar_Copia_DBF_SQL
    ' Objetivo: Copiar la informacion del archivo .DBF a la tabla Inscripcion_DUI de .SQL   (no hay tabla .MST) 
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Iniciar_Copia_DBF_SQL() As Boolean 'Boolean indica si se realizo bien
        ' Stage order: clear the staging table, read the .dbf, bulk-copy it, then check that the
        ' server's count equals the rows read. A Nothing or empty table from Importar_DBF_SQL
        ' makes Copiar_DT_SQL return False.
        If Elimina_Datos_Inscripciones_DUI_BD() Then
            Dim dt_DBF As DataTable = Importar_DBF_SQL()
            Dim copiar As Long = 0

            If Copiar_DT_SQL(dt_DBF, copiar) Then
                If Verificar_Archivos_Copiados_TE(copiar) Then

                    Return True 'TODO SALIO BIEN
                End If
            End If
        End If
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Elimina_Datos_Inscripciones_DUI_BD
    ' Objetivo: eliminar los datos de la tabla Inscripcion_DUI antes de iniciar con la actualizacion que se hace por .dbf
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Elimina_Datos_Inscripciones_DUI_BD() As Boolean
        ' Empties the staging table through a procedure so that the later row count covers only
        ' this import.
        Dim dataadapter As New SqlClient.SqlDataAdapter("Elimina_Datos_INSCRIPCIONES_DUI", sqlconexion)
        Dim datatable As New DataTable
        dataadapter.SelectCommand.CommandType = CommandType.StoredProcedure

        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            dataadapter.Fill(datatable)
            dataadapter.Dispose()
            sqlconexion.Close()

            If datatable IsNot Nothing AndAlso datatable.Rows.Count > 0 Then
                Application.DoEvents()

                ' Status 1 or 0 counts as success. -1 and -2 show messages, and any other value or
                ' an empty result returns False without a message.
                If datatable.Rows(0)(0) = 1 OrElse datatable.Rows(0)(0) = 0 Then
                    Return True 'SE PUDO DELETE
                ElseIf datatable.Rows(0)(0) = -1 Then
                    MessageBox.Show("Ocurrió un error al actualizar datos 1", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf datatable.Rows(0)(0) = -2 Then
                    MessageBox.Show("Ocurrió un error al actualizar datos 2", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error" & vbCrLf & ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        dataadapter.Dispose()
        sqlconexion.Close()
        Application.DoEvents()
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Importar_DBF_SQL
    ' Objetivo: crear un Datatable con los datos sacados del archivo DBF para despues copiarlos a la BD
    ' asigna: dt_DBF, devuelve dt_DBF con la informacion obtenida del archivo
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Importar_DBF_SQL() As DataTable
        Dim DT_DBF As New DataTable
        Dim adapter As Data.OleDb.OleDbDataAdapter

        ' The connection string puts the chosen file path in double quotes and asks for code page
        ' 1252 when reading text.
        Dim proveedor As String = "Provider=VFPOLEDB.1;Data Source="
        Dim decodificador As String = ";CODEPAGE=1252"
        Dim cadenaConexion As String = proveedor & Chr(34) & strArchivo_Origen & Chr(34) & decodificador
        oledbconexion = New System.Data.OleDb.OleDbConnection(cadenaConexion)
        ' The table name is the file name without its folder and extension. Example:
        ' "C:\datos\insc.dbf" becomes "insc.dbf" and then "insc". Cutting at the first dot means
        ' "a.b.dbf" gives "a".
        Dim Quitar_Ruta As String = strArchivo_Origen.Substring(strArchivo_Origen.LastIndexOf("\") + 1)
        adapter = New Data.OleDb.OleDbDataAdapter(Quitar_Ruta.Substring(0, Quitar_Ruta.IndexOf(".")), oledbconexion)

        Try
            ' TableDirect reads the whole table named by the command text, with no SQL query.
            adapter.SelectCommand.CommandType = CommandType.TableDirect
            oledbconexion.Open()
            Application.DoEvents()
            adapter.Fill(DT_DBF)
            Application.DoEvents()
            oledbconexion.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
            If oledbconexion.State = ConnectionState.Open Then oledbconexion.Close()
        End Try

        ' Returns Nothing when reading failed or the file has no rows, which makes Copiar_DT_SQL
        ' return False.
        If DT_DBF IsNot Nothing AndAlso DT_DBF.Rows.Count > 0 Then
            Return DT_DBF
        Else
            Return Nothing
        End If
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Copiar_DT_SQL
    ' Objetivo: Copiar las Columnas y la informacion del archivo .DBF a la tabla Inscripciones_DUI
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Copiar_DT_SQL(ByVal dt As DataTable, ByRef copiar As Long) As Boolean 'Boolean indica ke todo se realizo bien
        ' copiar is set to the number of rows read before copying, and
        ' Verificar_Archivos_Copiados_TE compares it with the server count.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            copiar = dt.Rows.Count
            Try
                ' The bulk copy opens its own connection from My.Settings.conexion instead of
                ' using sqlconexion.
                Using cnstring As New System.Data.SqlClient.SqlConnection(My.Settings.conexion)
                    Application.DoEvents()
                    cnstring.Open()

                    Using blkcopy As New System.Data.SqlClient.SqlBulkCopy(cnstring)
                        ' No column mappings are set, so SqlBulkCopy matches columns by position.
                        ' The .dbf column order must match Inscripciones_DUI.
                        blkcopy.DestinationTableName = "Inscripciones_DUI"
                        ' The timeout is in seconds.
                        blkcopy.BulkCopyTimeout = 10000
                        Application.DoEvents()

                        blkcopy.WriteToServer(dt)
                        Application.DoEvents()

                        blkcopy.Close()
                    End Using

                    cnstring.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.DoEvents()
                Return False
            End Try
            dt = Nothing
        Else
            Return False
        End If
        Return True
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Verificar_Archivos_Copiados_TE
    ' Objetivo: Verificar si los datos enviados a la BD se copiaron bien el numero de veces esperado
    '           Cuenta los datos ke hay en la tabla de insceipiones dul, y los compara con el numero de datos ke quiero copiar
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Verificar_Archivos_Copiados_TE(ByVal copiar As Long) As Boolean
        ' The staging table was emptied first, so COUNT(*) should equal the rows just copied.
        ' Example: 500 read and 498 counted shows the mismatch message and returns False.
        Dim copiados As Long = 0
        Dim dataadapter As New SqlClient.SqlDataAdapter("select count(*) from Inscripciones_DUI", sqlconexion)
        dataadapter.SelectCommand.CommandType = CommandType.Text
        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            ' ExecuteScalar runs the adapter's own command directly on the opened shared
            ' connection. The count is converted to Long for the comparison.
            copiados = dataadapter.SelectCommand.ExecuteScalar()
            Application.DoEvents()
            sqlconexion.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
            If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
            Return False
        End Try

        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()

        If copiar <> copiados Then
            MessageBox.Show("NO coinciden los registros a Copiar" & vbCrLf & vbCrLf & "A copiar : " & copiar & "   Copiados: " & copiados.ToString)
            Application.DoEvents()
            Return False
        End If

        Application.DoEvents()
        Return True
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------
    ' Function Ejecuta_Importacion_Inscripciones_DUI_BD
    ' Objetivo: Hacer el UPDATE de la tabla Inscripcion_DUI
    ' devuelve: [Boolean] indica si se relizo bien o no
    ' ---------------------------------------------------------------------------------------------------------------------------
    Private Function Ejecuta_Importacion_Inscripciones_DUI_BD() As Boolean
        ' Runs the update procedure on the staged rows with a 10000-second timeout. Only a first
        ' cell of 1 counts as success.
        Dim dataadapter As New SqlClient.SqlDataAdapter("Actualizar_INSCRIPCIONES_DUI", sqlconexion)
        dataadapter.SelectCommand.CommandType = CommandType.StoredProcedure
        dataadapter.SelectCommand.CommandTimeout = 10000
        Dim datatable As DataTable

        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            datatable = New DataTable
            dataadapter.Fill(datatable)
            dataadapter.Dispose()
            sqlconexion.Close()

            If datatable IsNot Nothing Then
                Application.DoEvents()
                ' A first cell of -1 gets its own message. Any other value, or no rows, is
                ' reported as missing data.
                If datatable IsNot Nothing AndAlso datatable.Rows.Count > 0 AndAlso datatable.Rows(0)(0) = 1 Then
                    Return True 'SE ACTUALIZO BIEN
                ElseIf datatable IsNot Nothing AndAlso datatable.Rows.Count > 0 AndAlso datatable.Rows(0)(0) = -1 Then
                    MessageBox.Show("Ocurrió un error. Al Actualizar INSCRIPCIONES DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show("Ocurrió un error. NO habia datos en INSCRIPCIONES DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Ocurrió un error. NO habia datos en INSCRIPCIONES DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error." & ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        dataadapter.Dispose()
        sqlconexion.Close()
        datatable = Nothing
        Application.DoEvents()
        Return False
    End Function

    ''' <summary>
    ''' Loads the subject list passed to the error form. It returns the table when it has rows, and
    ''' Nothing otherwise, because datatable is set to Nothing before the final return.
    ''' </summary>
    Private Function Consulta_Materias_BD() As DataTable
        Dim dataadapter As New SqlClient.SqlDataAdapter("Consulta_Materias", sqlconexion)
        dataadapter.SelectCommand.CommandType = CommandType.StoredProcedure
        dataadapter.SelectCommand.CommandTimeout = 10000
        Dim datatable As DataTable

        Try
            Application.DoEvents()
            sqlconexion.Open()
            Application.DoEvents()
            datatable = New DataTable
            dataadapter.Fill(datatable)
            dataadapter.Dispose()
            sqlconexion.Close()

            If datatable IsNot Nothing Then
                Application.DoEvents()

                If datatable IsNot Nothing AndAlso datatable.Rows.Count > 0 Then
                    Return datatable
                Else
                    MessageBox.Show("Ocurrió un error.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Ocurrió un error.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show("Ocurrió un error." & ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        dataadapter.Dispose()
        sqlconexion.Close()
        datatable = Nothing
        Application.DoEvents()
        Return datatable
    End Function

    ' ******************* CAMBIO EFECTOS VISULES DE LOS BOTONES ******************* 
    Private Sub b_iniciar_proceso_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_iniciar_proceso.MouseLeave
        ' While the pointer is over the start button its colours are inverted, and they are
        ' restored when it leaves. The cancel button below does the same with red.
        DirectCast(sender, Button).ForeColor = Color.Blue
        DirectCast(sender, Button).BackColor = Color.White
    End Sub

    Private Sub b_iniciar_proceso_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_iniciar_proceso.MouseMove
        DirectCast(sender, Button).ForeColor = Color.White
        DirectCast(sender, Button).BackColor = Color.Blue
    End Sub

    Private Sub b_cancelar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_cancelar.MouseLeave
        DirectCast(sender, Button).ForeColor = Color.Red
        DirectCast(sender, Button).BackColor = Color.White
    End Sub

    Private Sub b_cancelar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_cancelar.MouseMove
        DirectCast(sender, Button).ForeColor = Color.White
        DirectCast(sender, Button).BackColor = Color.Red
    End Sub

    ''' <summary>
    ''' Step 1 returns the key unchanged when table 5 lists it under the student's career and plan.
    ''' Step 2 takes the first other plan of the same career that lists it. Step 3 looks that plan
    ''' up in table 6. Example: plan 3, career ABC, subject 101, found only under plan 2, with table
    ''' 6 mapping (ABC, 101, 2) to 205, returns "205".
    ''' </summary>
    Private Function ActualizaClaveMateria2(ByVal claveMateria As String, ByVal cve_unica As String, ByVal carrera As String, ByVal plan As Short, ByVal DT_MateriasPlan As DataTable, ByVal DT_MateriasRev As DataTable) As String

        For i As Short = 0 To DT_MateriasPlan.Rows.Count - 1
            If DT_MateriasPlan.Rows(i)("clave_plan_estudios") = plan AndAlso DT_MateriasPlan.Rows(i)("clave_carrera") = carrera AndAlso DT_MateriasPlan.Rows(i)("clave_materia") = claveMateria Then
                Return claveMateria
            End If
        Next

        ' planNuevo stays 0 when no other plan lists the subject. Step 3 then searches table 6 for
        ' plan 0.
        Dim planNuevo As Short = 0

        For j As Short = 0 To DT_MateriasPlan.Rows.Count - 1
            If DT_MateriasPlan.Rows(j)("clave_plan_estudios") <> plan AndAlso DT_MateriasPlan.Rows(j)("clave_carrera") = carrera AndAlso DT_MateriasPlan.Rows(j)("clave_materia") = claveMateria Then
                planNuevo = DT_MateriasPlan.Rows(j)("clave_plan_estudios")
                plan = planNuevo
                Exit For
            End If
        Next

        For iss As Short = 0 To DT_MateriasRev.Rows.Count - 1
            If DT_MateriasRev.Rows(iss)("clave_carrera") = carrera AndAlso DT_MateriasRev.Rows(iss)("clave_materia") = claveMateria AndAlso DT_MateriasRev.Rows(iss)("clave_plan_estudios") = planNuevo Then
                Return DT_MateriasRev.Rows(iss)("clave_materia_revalidada")
            End If
        Next

        ' Returned when no revalidation matches. Inicia_Importacion then sees an unchanged key and
        ' uses modality 4.
        Return claveMateria

    End Function

    Enum INSERCION
        BIEN = 1
        MAL = 2
        EXTRAMAL = 3
    End Enum

End Class
