Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class FImportar_Grupos_DUI
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set by b_cancelar_Click and read between the import steps.
    ''' </summary>
    Public cancelo As Boolean = False
    ''' <summary>
    ''' Every method opens this shared connection itself and closes it again on every exit, because
    ''' Open on an already open SqlConnection throws.
    ''' </summary>
    Dim sqlconexion As SqlConnection                 'conexion que se usará para comunicar con el servidor 
    Dim cadena_conexion As String                    'cadena de conexion que se tomará del App.config
    Dim usuario As String                            ' clave del usuario que ejecuta la aplicacion
    Private Const RUTA1 = "C:\Program Files\Instituto Ejemplo\SIAE\"
    Private Const RUTA2 = "C:\Archivos de Programa\Instituto Ejemplo\SIAE\"
    Private oledbconexion As OleDbConnection        'conexion para conectar OleDB con Visual Studio

    Dim strArchivo_Origen As String = ""
    ''' <summary>
    ''' Filled by Regresa_Ciclo_Periodo_TE from one row of GRUPOS_DUI.
    ''' </summary>
    Dim clave_ciclo_escolar As String = ""
    Dim periodo As String = ""
    ''' <summary>
    ''' Holds the GRUPOS values built by Valida_Salon_vs_Horario. Each run empties it before the
    ''' first entry is added.
    ''' </summary>
    Dim lgrupos As ArrayList

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only one .dbf file can be chosen.
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.Filter = "(*.dbf)|*.dbf"
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        cadena_conexion = My.Settings.conexion
        ' One connection object shared by every method except the bulk copy.
        sqlconexion = New SqlConnection(cadena_conexion)
        usuario = "YO"

    End Sub

    Public Sub New(ByVal cad_conexion As String, ByVal modifico As String, ByVal clave_entidad As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        My.Settings.ChangeConnectionString = cad_conexion
        cadena_conexion = cad_conexion
        sqlconexion = New SqlConnection(cadena_conexion)
        usuario = modifico
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' One room/time slot of a group. orai and oraf hold "hh:mm". dia holds one digit per position
    ''' in the horario column, e.g. "13". materia and rpe hold numeric codes as text without leading
    ''' zeros, and capacidad keeps the Short passed in, as text.
    ''' </summary>
    Public Structure GRUPOS
        Friend id As Long
        Friend salon As String
        Friend orai As String
        Friend oraf As String
        Friend materia As String
        Friend grupo As String
        Friend capacidad As String
        Friend rpe As String
        Friend dia As String

        Sub New( _
        ByVal id1 As Long, _
        ByVal salon1 As String, _
        ByVal i As String, _
        ByVal f As String, _
        ByVal grupo1 As String, _
        ByVal rpe1 As String, _
        ByVal capacidad1 As Short, _
        ByVal materia1 As String, _
        ByVal dia1 As String)

            Me.id = id1
            Me.salon = salon1
            Me.orai = i
            Me.oraf = f
            Me.grupo = grupo1
            Me.rpe = rpe1
            Me.capacidad = capacidad1
            Me.materia = materia1
            Me.dia = dia1

        End Sub

    End Structure

    ''' <summary>
    ''' Result of one insert: BIEN when the procedure returns 1, MAL when it returns -1, EXTRAMAL
    ''' for anything else or an exception.
    ''' </summary>
    Enum INSERCION
        BIEN = 1
        MAL = 2
        EXTRAMAL = 3
    End Enum

    ''' <summary>
    ''' Runs the whole import after a file was chosen. It copies the DBF into GRUPOS_DUI, runs
    ''' Actualizar_GRUPOS_DUI, cleans teacher codes, checks cycles and confirms unknown teachers.
    ''' Then it splits the groups, deletes the term's English groups and inserts the new entries.
    ''' Returns True only when the last step finishes. Every other path returns False.
    ''' </summary>
    Public Function Inicia_Importacion() As Boolean

        'Aplicar permisos en el procedimiento almacenado Inserta_ProfesoresMateriasHorario2

        Application.DoEvents()
        ' AndAlso keeps Actualizar_GRUPOS_DUI from running when the copy failed.
        If Iniciar_Copia_DBF_SQL() = True AndAlso Ejecuta_Importacion_Grupos_BD() = True Then

            Application.DoEvents()
            ProgressBar2.Style = ProgressBarStyle.Blocks
            ProgressBar2.Increment(100)
            ProgressBar2.Refresh()
            Application.DoEvents()

            ProgressBar3.Enabled = True
            ProgressBar3.Style = ProgressBarStyle.Marquee
            ProgressBar3.Refresh()
            Mostrar_Ocultar_Texto_Estado(3)
            Application.DoEvents()                          'libera la superviciencia de la aplicacion

            ' DoEvents lets the Cancelar button run while this method is busy. b_cancelar_Click
            ' only sets cancelo, so the flag is checked between steps and the method stops at the
            ' next check.
            If cancelo = True Then : Return False : Exit Function : End If
            ' Codes containing T, blank codes and null codes become 0 first. The next query casts
            ' cve_maes to numeric(5,0), and those values would make the cast fail.
            Actualiza_RPES_que_NO_Validos_TE()
            Application.DoEvents()
            Dim ciclos_no_registrados As String = MComun.Verificar_Ciclos_Existentes_TE(sqlconexion)
            If ciclos_no_registrados <> "" Then
                MessageBox.Show("No es posible continuar con el proceso." + vbCrLf + "Es necesario registrar los siguientes ciclos escolares: " + vbCrLf + vbCrLf + ciclos_no_registrados + vbCrLf + vbCrLf + "en la tabla de Ciclos Escolares", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' With cancelo set, the cancel handler called from b_iniciar_proceso_Click skips
                ' its confirmation and resets the form directly.
                cancelo = True
                Return False
                Exit Function
            End If

            Dim DT_RPES_NO_Existen_SQL As DataTable = Consulta_RPES_que_NO_Existen_TE()
            Dim formap As RPES = Nothing
            Application.DoEvents()                          'libera la superviciencia de la aplicacion

            If cancelo = True Then : Return False : Exit Function : End If
            ' Nothing here means either that every teacher exists or that the query failed after
            ' showing its message; a failed query also set cancelo, which stops the run below.
            If DT_RPES_NO_Existen_SQL IsNot Nothing AndAlso DT_RPES_NO_Existen_SQL.Rows.Count > 0 Then

                formap = New RPES                                           'duplicamos el Registro para pasarlo como parametro } 
                ' The list opens just right of this form at the same height: a form at X 100 with
                ' width 510 puts it at X 611. Owning it lets Cerrar_Dialogo close it when the form
                ' is reset.
                formap.Location = New Point(Me.Location.X + Me.Width + 1, Me.Location.Y)
                formap.AllowTransparency = True
                Me.AddOwnedForm(formap)
                formap.Carga_RPES(DT_RPES_NO_Existen_SQL, "cve_maes")       'mandamos un datatable (campo) con los RPES que no existen 
                Application.DoEvents()
                formap.Show()                                               'mostramos el formulario
                Application.DoEvents()
                ' TopMost is turned off while the list and the questions are shown, and turned
                ' back on once the step is accepted.
                Me.TopMost = False

                If MessageBox.Show("Se encontraron RPES de Profesores, " + vbCrLf + _
                               "que NO están registrados en la Base de Datos." + vbCrLf + vbCrLf + _
                               "Estos serán sustituidos por un Profesor 'Temporal Desconocido'." + vbCrLf + vbCrLf + _
                               "¿ Desea comenzar con la Importación de Datos?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                    Application.DoEvents()
                    ProgressBar3.Style = ProgressBarStyle.Blocks
                    ProgressBar3.Increment(0)
                    ProgressBar3.Refresh()
                    Application.DoEvents()
                    Mostrar_Ocultar_Texto_Estado(6)
                    Return False
                    Exit Function
                Else
                    Application.DoEvents()
                    ' Unknown teacher codes become 0, the substitution announced in the question
                    ' above.
                    If Actualiza_RPES_que_NO_Encontrados_TE() = False Then
                        Application.DoEvents()
                        ProgressBar3.Style = ProgressBarStyle.Blocks
                        ProgressBar3.Increment(0)
                        ProgressBar3.Refresh()
                        Application.DoEvents()
                        Mostrar_Ocultar_Texto_Estado(6)
                        Return False
                        Exit Function
                    End If

                    Application.DoEvents()
                    If cancelo = True Then : Return False : Exit Function : End If

                End If
            End If

            Application.DoEvents()
            Me.TopMost = True

            ProgressBar3.Style = ProgressBarStyle.Blocks
            ProgressBar3.Increment(100)
            ProgressBar3.Refresh()
            Application.DoEvents()     'libera la superviciencia de la aplicacion

            ProgressBar4.Enabled = True
            ProgressBar4.Style = ProgressBarStyle.Marquee
            ProgressBar4.Refresh()
            Mostrar_Ocultar_Texto_Estado(4)
            Application.DoEvents()                 'libera la superviciencia de la aplicacion


            ' The cycle and period come from GRUPOS_DUI and are used both for the deletion and for
            ' every insert.
            If Regresa_Ciclo_Periodo_TE(clave_ciclo_escolar, periodo) = True Then
                Me.TopMost = False
                Dim clave_carrera_materia As String = ""
                If MessageBox.Show("A continuación serán eliminados los GRUPOS de INGLÉS " + vbCrLf + vbCrLf + _
                                   "del ciclo: " + Me.clave_ciclo_escolar + " periodo: " + Me.periodo + vbCrLf + vbCrLf + _
                                   "¿ Desea Continuar ?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then

                    If cancelo = True Then : Return False : Exit Function : End If
                    ' Fills clave_carrera_materia from the procedure's second result set; the
                    ' value is passed to every insert.
                    Dim DT_Grupos As DataTable = Consulta_GRUPOS_DUI_BD(clave_carrera_materia)
                    Dim berror As Boolean = False
                    lgrupos = Nothing

                    If cancelo = True Then : Return False : Exit Function : End If
                    If DT_Grupos IsNot Nothing AndAlso DT_Grupos.Rows.Count > 0 Then

                        ' The Short loop counter limits this step to 32767 rows.
                        For v As Short = 0 To DT_Grupos.Rows.Count - 1
                            If cancelo = True Then : Return False : Exit Function : End If
                            berror = False
                            ' lgrupos is shared by all rows of this run, so entries from later rows
                            ' can merge into entries from earlier rows.
                            lgrupos = Valida_Salon_vs_Horario(DT_Grupos.Rows(v), lgrupos, berror)

                            If cancelo = True Then : Return False : Exit Function : End If
                            If berror = True Then
                                Application.DoEvents()
                                ProgressBar4.Style = ProgressBarStyle.Blocks
                                ProgressBar4.Increment(0)
                                ProgressBar4.Refresh()
                                Mostrar_Ocultar_Texto_Estado(6)
                                Application.DoEvents()
                                Return False
                                Exit Function
                            End If


                        Next

                    End If
                    ' With no entries, nothing is deleted or inserted, and the run still ends
                    ' below as completed.
                    If lgrupos IsNot Nothing AndAlso lgrupos.Count > 0 Then

                        Application.DoEvents()
                        If cancelo = True Then : Return False : Exit Function : End If
                        ' Runs on the merged list before the deletion, so only entries that passed
                        ' parsing reach the database.
                        lgrupos = Validacion_Sabados_lGrupos(lgrupos)
                        Application.DoEvents()                                  'para efecto visual durante el proceso
                        If cancelo = True Then : Return False : Exit Function : End If
                        ' The term's existing English groups are deleted only here, after all
                        ' parsing has succeeded. Any earlier failure leaves them untouched, and a
                        ' failed deletion stops the run before anything is inserted.
                        If Eliminar_Ingles_ProfesoresMateriasHorario_BD() Is Nothing Then Return False
                        Application.DoEvents()                                  'para efecto visual durante el proceso
                        If cancelo = True Then : Return False : Exit Function : End If

                        Application.DoEvents()
                        ' The total is the number of merged entries, not the number of DBF rows.
                        lab_son.Text = lgrupos.Count
                        lab_son.Refresh()
                        Dim firma As Boolean = False
                        ' Asked once; the answer applies to every entry inserted below.
                        If MessageBox.Show("¿ Los Profesores Firman ? ", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            firma = True
                        End If
                        Dim mensaje_error As String = ""
                        For a As Int64 = 0 To lgrupos.Count - 1
                            ' Shows the 1-based position, e.g. "3 de 40".
                            lab_van.Text = a + 1
                            lab_van.Refresh()
                            Application.DoEvents()                                  'para efecto visual durante el proceso
                            ' A cancel from here on clears the term's English groups, as a failed
                            ' insert does below, so the term is not left half imported.
                            If cancelo = True Then : Eliminar_Ingles_ProfesoresMateriasHorario_BD() : Return False : End If
                            If Insertar_GruposMateriasHorario_BD(lgrupos.Item(a), mensaje_error, clave_carrera_materia, firma) <> INSERCION.BIEN Then
                                MessageBox.Show(mensaje_error, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                ' Clears the term's English groups again, including the entries
                                ' inserted so far in this run, so the term is not left half
                                ' imported.
                                Eliminar_Ingles_ProfesoresMateriasHorario_BD()
                                Application.DoEvents()
                                ProgressBar4.Style = ProgressBarStyle.Blocks
                                ProgressBar4.Increment(0)
                                ProgressBar4.Refresh()
                                Mostrar_Ocultar_Texto_Estado(6)
                                Application.DoEvents()
                                Return False
                                Exit Function
                            End If
                            Application.DoEvents()                                  'para efecto visual durante el proceso
                            If cancelo = True Then : Eliminar_Ingles_ProfesoresMateriasHorario_BD() : Return False : End If
                        Next
                    End If
                    Application.DoEvents()
                    ProgressBar4.Style = ProgressBarStyle.Blocks
                    ProgressBar4.Increment(100)
                    ProgressBar4.Refresh()
                    Mostrar_Ocultar_Texto_Estado(5)
                    Application.DoEvents()
                    b_iniciar_proceso.Enabled = True
                    b_iniciar_proceso.Refresh()
                    b_cancelar.Visible = False
                    b_cancelar.Refresh()
                    Return True
                    Exit Function
                Else
                    Application.DoEvents()
                    Me.TopMost = True
                    ProgressBar4.Style = ProgressBarStyle.Blocks
                    ProgressBar4.Increment(0)
                    ProgressBar4.Refresh()
                    Mostrar_Ocultar_Texto_Estado(6)
                    Application.DoEvents()
                End If
            Else
                Application.DoEvents()
                MessageBox.Show("Ocurrió un error al buscar el ciclo y periodo", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.DoEvents()
                ProgressBar4.Style = ProgressBarStyle.Blocks
                ProgressBar4.Increment(0)
                ProgressBar4.Refresh()
                Mostrar_Ocultar_Texto_Estado(6)
                Application.DoEvents()
            End If
        Else
            Application.DoEvents()
            MessageBox.Show("Ocurrió un error al realizar la importacion de los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
            ProgressBar2.Style = ProgressBarStyle.Blocks
            ProgressBar2.Increment(0)
            ProgressBar2.Refresh()
            Mostrar_Ocultar_Texto_Estado(6)
            Application.DoEvents()
        End If

        ' Reached only on failure paths that don't return early. Clearing the flag keeps the next
        ' run from stopping at its first check.
        cancelo = False
        Return False
    End Function

    ''' <summary>
    ''' Runs Elimina_Ingles_ProfesoresMateriasHorario2 for the current cycle and period, and shows
    ''' -1 or -2 as errors. Returns Nothing when the deletion did not succeed.
    ''' </summary>
    Private Function Eliminar_Ingles_ProfesoresMateriasHorario_BD() As DataSet

        'Aplicar permisos en el procedimiento almacenado Elimina_Ingles_ProfesoresMateriasHorario2

        Dim DA As New SqlDataAdapter("Elimina_Ingles_ProfesoresMateriasHorario2", sqlconexion)  'declaracion e inicializacion del adaptador a la BD
        DA.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        DA.SelectCommand.Parameters("@ciclo").Value = Me.clave_ciclo_escolar
        DA.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        DA.SelectCommand.Parameters("@periodo").Value = Me.periodo
        DA.SelectCommand.CommandType = CommandType.StoredProcedure              'estableciendo que mandaremos ejecutar un procedimiento almacenado

        Dim DS As DataSet       'declaramos el datatable que tendrá contendios}
        ' Try: Intenta ejecutar las instrucciones y si NO puede pasa a la parte CATCH
        Try
            Application.DoEvents()
            sqlconexion.Open()                         'abrimos la conexionsi es que no existe o se puede realizar 
            Application.DoEvents()
            DS = New DataSet                              'inicializamos el datatable,lo llenamos y cerramos la conexion con el servidor {
            DA.Fill(DS)
            DA.Dispose()
            sqlconexion.Close()
            If DS IsNot Nothing Then
                Application.DoEvents()
                If DS.Tables(0).Rows(0).Item(0) = (-1) Then
                    MessageBox.Show("Ocurrió un error. NO se encontraron datos en GRUPOS", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf DS.Tables(0).Rows(0).Item(0) = (-2) Then
                    MessageBox.Show("Ocurrió un error. Al eliminar Datos de GRUPOS", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    If DS.Tables(0).Rows.Count > 0 Then
                        Return DS                                       'si hay datos los regresamos
                    Else
                        MessageBox.Show("Ocurrió un error. NO se encontraron datos en GRUPOS", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Else
                MessageBox.Show("Ocurrió un error. NO se encontraron datos en GRUPOS", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            'Este bloque se ejecuta en caso de haber un error
            'se muestra un mensaje y cerramos la conexion y liberamos el adaptador

            MessageBox.Show("Ocurrió un error. favor de volver a intentar la IMPORTACIÓN", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        DA.Dispose()
        sqlconexion.Close()

        DS = Nothing            'liberamos memoria del DS

        Application.DoEvents()                  ' libera la superviciencia de la aplicacion
        Return Nothing

    End Function

    Private Sub Validar_Alumno_2_Registros_AlumnosCarreras(ByVal DT_Alumnos_2_Registros As DataTable, _
                                                           ByVal clave_unica As String, _
                                                           ByRef carrera As String, _
                                                           ByRef plan As Short, _
                                                           ByVal DT_Alumnos_Carreras As DataTable)


        If DT_Alumnos_2_Registros IsNot Nothing AndAlso DT_Alumnos_2_Registros.Rows.Count > 0 Then
            For k As Short = 0 To DT_Alumnos_2_Registros.Rows.Count - 1
                Application.DoEvents()
                If DT_Alumnos_2_Registros.Rows(k).Item("clave_unica") = clave_unica Then
                    For w As Long = 0 To DT_Alumnos_Carreras.Rows.Count - 1
                        Application.DoEvents()
                        If DT_Alumnos_Carreras.Rows(w).Item("clave_unica") = clave_unica Then
                            If IIf(DT_Alumnos_Carreras.Rows(w).Item("activo") = True, 1, 0) = 1 Then
                                carrera = DT_Alumnos_Carreras.Rows(w).Item("clave_carrera")
                                plan = DT_Alumnos_Carreras.Rows(w).Item("clave_plan_estudios")
                                Application.DoEvents()
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Lists each teacher code in GRUPOS_DUI that has no Profesores row, once per code because of
    ''' DISTINCT. Returns Nothing when none is missing or the query fails; a failed query also sets
    ''' cancelo.
    ''' </summary>
    Private Function Consulta_RPES_que_NO_Existen_TE() As DataTable

        Dim sql As String = " select distinct cast(k.cve_maes as numeric(5,0)) as cve_maes, p.RPE_PROFESOR " & _
                            " from GRUPOS_DUI k left join Profesores p on cast(k.cve_maes  as numeric(5,0)) = p.rpe_profesor " & _
                            " where rpe_profesor is null "

        Dim DA As New SqlDataAdapter(sql, sqlconexion)                  'declaracion e inicializacion del adaptador a la BD

        DA.SelectCommand.CommandType = CommandType.Text             'estableciendo que mandaremos ejecutar un texto sql

        Dim DT As DataTable       'declaramos el datatable que tendrá contendios}
        ' Try: Intenta ejecutar las instrucciones y si NO puede pasa a la parte CATCH
        Try
            Application.DoEvents()
            sqlconexion.Open()                         'abrimos la conexionsi es que no existe o se puede realizar 
            Application.DoEvents()
            DT = New DataTable                              'inicializamos el datatable,lo llenamos y cerramos la conexion con el servidor {
            DA.Fill(DT)
            DA.Dispose()
            sqlconexion.Close()

            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                Application.DoEvents()
                Return DT                           'si hay datos los regresamos
            End If

        Catch ex As Exception
            'Este bloque se ejecuta en caso de haber un error}
            'se muestra un mensaje y cerramos la conexion y liberamos el adaptador}
            MessageBox.Show("Ocurrió un error. Al realizar la consulta", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cancelo = True
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        'regresamos nada si llegamos aqui}
        DT = Nothing
        Application.DoEvents()                  ' libera la superviciencia de la aplicacion
        Return Nothing
    End Function
    ''' <summary>
    ''' Expects two result sets: the groups, and a single value returned through
    ''' clave_carrera_materia. Both must have rows, or Nothing is returned after a message.
    ''' </summary>
    Private Function Consulta_GRUPOS_DUI_BD(ByRef clave_carrera_materia As String) As DataTable

        'Aplicar permisos en el procedimiento almacenado Consulta_GRUPOS_DUI

        Dim DA As New SqlDataAdapter("Consulta_GRUPOS_DUI", sqlconexion)         'declaracion e inicializacion del adaptador a la BD
        ' CommandType.Text with only the procedure name still runs the procedure, because SQL
        ' Server executes a batch whose first statement is a procedure name.
        DA.SelectCommand.CommandType = CommandType.Text             'estableciendo que mandaremos ejecutar un texto sql

        Dim DS As DataSet       'declaramos el datatable que tendrá contendios}
        ' Try: Intenta ejecutar las instrucciones y si NO puede pasa a la parte CATCH
        Try
            Application.DoEvents()
            sqlconexion.Open()                         'abrimos la conexionsi es que no existe o se puede realizar 
            Application.DoEvents()
            DS = New DataSet                              'inicializamos el datatable,lo llenamos y cerramos la conexion con el servidor {
            DA.Fill(DS)
            DA.Dispose()
            sqlconexion.Close()

            If DS IsNot Nothing AndAlso DS.Tables(0).Rows.Count > 0 AndAlso DS.Tables(1).Rows.Count > 0 Then
                clave_carrera_materia = DS.Tables(1).Rows(0).Item(0)
                Application.DoEvents()
                Return DS.Tables(0)                           'si hay datos los regresamos
            Else
                MessageBox.Show("Ocurrió un error. NO se encontraron datos de Materias", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            'Este bloque se ejecuta en caso de haber un error}
            'se muestra un mensaje y cerramos la conexion y liberamos el adaptador}
            MessageBox.Show("Ocurrió un error. Al realizar la consulta", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        'regresamos nada si llegamos aqui}
        DS = Nothing
        Application.DoEvents()                  ' libera la superviciencia de la aplicacion
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets unusable teacher codes to 0 before any numeric cast. Zero updated rows is normal here,
    ''' and the caller doesn't check the result.
    ''' </summary>
    Private Function Actualiza_RPES_que_NO_Validos_TE() As Boolean

        Dim sql As String = " update GRUPOS_DUI " & _
                            " set cve_maes = 0" & _
                            " where rtrim(ltrim(cve_maes)) like '%T%' or rtrim(ltrim(cve_maes)) = '' or rtrim(ltrim(cve_maes)) is null "

        Dim DA As New SqlDataAdapter(sql, sqlconexion)                  'declaracion e inicializacion del adaptador a la BD
        Dim funciono As Boolean = True
        DA.SelectCommand.CommandType = CommandType.Text             'estableciendo que mandaremos ejecutar un texto sql

        Try

            Application.DoEvents()
            sqlconexion.Open()                         'abrimos la conexionsi es que no existe o se puede realizar 
            Application.DoEvents()
            If DA.SelectCommand.ExecuteNonQuery > 0 Then
                Application.DoEvents()
                DA.Dispose()
                sqlconexion.Close()
                funciono = True
            End If

        Catch ex As Exception
            funciono = False
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        funciono = True
        Application.DoEvents()
        Return funciono

    End Function
    ''' <summary>
    ''' Sets every teacher code with no Profesores row to 0. It is called only after such codes were
    ''' found, so zero updated rows counts as failure.
    ''' </summary>
    Private Function Actualiza_RPES_que_NO_Encontrados_TE() As Boolean

        Dim sql As String = " Update GRUPOS_DUI " & _
                            " Set cve_maes = 0" & _
                            " where  rtrim(ltrim(cve_maes)) in (select distinct cast(k.cve_maes as numeric(5,0)) as cve_maes " & _
                            " from GRUPOS_DUI k left join Profesores p on cast(k.cve_maes  as numeric(5,0)) = p.rpe_profesor " & _
                            " where rpe_profesor is null) "

        Dim DA As New SqlDataAdapter(sql, sqlconexion)                  'declaracion e inicializacion del adaptador a la BD
        Dim funciono As Boolean = True
        DA.SelectCommand.CommandType = CommandType.Text             'estableciendo que mandaremos ejecutar un texto sql
        Try

            Application.DoEvents()
            sqlconexion.Open()                         'abrimos la conexionsi es que no existe o se puede realizar 
            Application.DoEvents()
            If DA.SelectCommand.ExecuteNonQuery > 0 Then
                DA.Dispose()
                sqlconexion.Close()
                funciono = True
                Application.DoEvents()
            Else
                MessageBox.Show("Ocurrió un error. NO se encontraron datos en KARDEX", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                funciono = False
            End If

        Catch ex As Exception
            funciono = False
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        Application.DoEvents()
        Return funciono

    End Function


    Private Function Actualizar_Ingleses_Activos_TE() As Boolean

        Dim sql As String = " update kardex_DUI " & _
                            " set rpe_sinod = 0" & _
                            " where rtrim(ltrim(rpe_sinod)) like '%T%' or rtrim(ltrim(rpe_sinod)) = '' or rtrim(ltrim(rpe_sinod)) is null "

        Dim DA As New SqlDataAdapter(sql, sqlconexion)                  'declaracion e inicializacion del adaptador a la BD

        DA.SelectCommand.CommandType = CommandType.Text             'estableciendo que mandaremos ejecutar un texto sql
        Try
            sqlconexion.Open()                         'abrimos la conexionsi es que no existe o se puede realizar 
            If DA.SelectCommand.ExecuteNonQuery > 0 Then
                DA.Dispose()
                sqlconexion.Close()
                Return True
            Else
                MessageBox.Show("Ocurrió un error. NO se encontraron datos en KARDEX", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            'Este bloque se ejecuta en caso de haber un error
            'se muestra un mensaje y cerramos la conexion y liberamos el adaptador

            MessageBox.Show("Ocurrió un error. favor de volver a intentar la Publicación", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        Return False

    End Function

    Private Function Alumno_Verificado(ByRef lalumnos As ArrayList, ByVal clave_unica As String) As Boolean

        If lalumnos.Count = 0 Then
            lalumnos.Add(clave_unica)
        Else
            For r As Integer = 0 To lalumnos.Count - 1
                If lalumnos(r) = clave_unica Then
                    Return True
                End If
            Next
            lalumnos.Add(clave_unica)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Step labels: 1 to 4 mark step n as running and step n-1 as done, and 5 marks step 4 as done.
    ''' 6 hides all four labels. 7 empties the bars and counters, closes the RPES list and enables
    ''' Iniciar again. Failures call 6 and then 7, so the form starts from scratch.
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
        ElseIf numero = 7 Then
            Application.DoEvents()

            ProgressBar1.Style = ProgressBarStyle.Blocks
            ' Value is reset directly because Increment(0) leaves it unchanged. Elsewhere
            ' Increment(100) fills a bar, since Maximum stays at its default of 100.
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
            Cerrar_Dialogo("RPES", "___")
            b_iniciar_proceso.Enabled = True
            b_iniciar_proceso.Refresh()

            Application.DoEvents()

        End If

    End Sub


    ''' <summary>
    ''' Asks for the .dbf file and marks step 1. Returns False, after a message, when no file is
    ''' chosen.
    ''' </summary>
    Private Function psCopiar_Archivo(ByRef strArchivo_Origen As String) As Boolean

        ProgressBar1.Enabled = True
        ProgressBar1.Style = ProgressBarStyle.Marquee
        ProgressBar1.Refresh()

        Mostrar_Ocultar_Texto_Estado(1)
        Application.DoEvents()

        ' The parameter shadows the field. b_iniciar_proceso_Click passes the field by reference,
        ' so the chosen path is what Importar_DBF_SQL later reads.
        strArchivo_Origen = ""
        Try
            OpenFileDialog1.Title = "BUSCAR ubicación del archivo '.dbf' para la IMPORTACIÓN."
            ' Clearing the name first means a closed or cancelled dialog shows up as an empty
            ' FileName.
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
        Catch EX As Exception
            MessageBox.Show(EX.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Application.DoEvents()
        ProgressBar1.Style = ProgressBarStyle.Blocks
        ProgressBar1.Increment(0)
        ProgressBar1.Refresh()

        Mostrar_Ocultar_Texto_Estado(6)
        Application.DoEvents()
        Return False
    End Function


    Private Sub b_iniciar_proceso_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_iniciar_proceso.Click

        Application.DoEvents()
        ' Cleared so a new run never reuses the cycle and period of the last one.
        clave_ciclo_escolar = ""
        periodo = ""

        If psCopiar_Archivo(strArchivo_Origen) = True Then

            b_cancelar.Visible = True
            b_cancelar.Refresh()
            Application.DoEvents()

            ' Disabled so a click reaching the queue through DoEvents cannot start a second run.
            ' It is enabled again at the end of a successful run or by state 7.
            b_iniciar_proceso.Enabled = False
            b_iniciar_proceso.Refresh()

            ProgressBar2.Enabled = True
            ProgressBar2.Style = ProgressBarStyle.Marquee
            ProgressBar2.Refresh()

            Mostrar_Ocultar_Texto_Estado(2)
            Application.DoEvents()

            ' On failure the form is reset and the cancel handler is run directly. It asks for
            ' confirmation only if cancelo is still False.
            If Inicia_Importacion() = False Then
                Mostrar_Ocultar_Texto_Estado(7)
                b_cancelar_Click(sender, Nothing)
                ' Cleared so the next run doesn't stop at its first cancel check.
                cancelo = False
            End If

        Else
            Mostrar_Ocultar_Texto_Estado(6)
            Mostrar_Ocultar_Texto_Estado(7)

            cancelo = False
        End If

    End Sub

    ''' <summary>
    ''' Reads cycle and period from a single row of GRUPOS_DUI with no ORDER BY, so the whole file
    ''' is taken as one cycle and one period. The parameters shadow the fields of the same names.
    ''' The caller passes those fields by reference, which is how the form's values get set.
    ''' </summary>
    Private Function Regresa_Ciclo_Periodo_TE(ByRef clave_ciclo_escolar As String, ByRef periodo As String) As Boolean

        Dim sql As String = " select top 1 clave_ciclo_escolar, periodo " & _
                            " from GRUPOS_DUI"

        Dim DA As New SqlDataAdapter(sql, sqlconexion)            'adaptador con el que accederemos a los datos
        Dim DT As DataTable = Nothing                         'datatable que llenaremos con los datos

        DA.SelectCommand.CommandType = CommandType.Text       'Indicamos que tipo de comando ejecutara, por que si estuviera llamando al proceso almacenado sería procedimiento almacenado 
        Try
            sqlconexion.Open()        'abrimos la conexion con el servidor

            DT = New DataTable                                    'incializamos la tabla datatable
            DA.Fill(DT)                                           'la llenamos con los datos devueltos por el adaptador

            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                clave_ciclo_escolar = DT.Rows(0).Item("CLAVE_CICLO_ESCOLAR")
                periodo = DT.Rows(0).Item("PERIODO")
                DA.Dispose()                                          'liberamos el adaptador
                sqlconexion.Close()
                DT = Nothing
                Return True

            Else
                MessageBox.Show("Ocurrió un error. NO se encontraron datos en GRUPOS DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show("Ocurrió un error. favor de volver a intentar la IMPORTACIÓN", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        DT = Nothing
        Return False

    End Function

    ''' <summary>
    ''' Pairs the space-separated tokens of cve_salon and horario by position. The position, counted
    ''' from 1, is the day digit. For "A1 A2" with "07:0009:00 07:0009:00" it adds A1 on day 1 and
    ''' A2 on day 2. "A1 A1" with the same two times becomes one entry with dia "12". Pairing stops
    ''' when either list runs out, so extra tokens in the longer column are not used.
    ''' </summary>
    Private Function Valida_Salon_vs_Horario(ByVal row As DataRow, ByVal lgrupos As ArrayList, ByRef errore As Boolean) As ArrayList

        Try
            Dim tmp_salon As String = row("cve_salon")
            Dim tmp_horario As String = row("horario")
            Dim id As Long = row("id")
            Dim permit As Boolean = True
            Dim tmpSalon As String = ""                         '' sala1 sala3
            Dim tmpHorario As String = ""
            Dim conta1 As Short = 0
            Dim conta2 As Short = 0
            ' Position 1 is the first token pair, and c goes up by one per pair.
            Dim c As Short = 1                                  '' condicional para ver que dia es el que se esta insertando
            tmp_salon = tmp_salon.Trim
            tmp_horario = tmp_horario.Trim

            While permit = True
                ' No space left means this is the last token. The remaining text is kept as is and
                ' its length is recorded in conta1.
                If tmp_salon.IndexOf(" ") = (-1) Then
                    tmpSalon = tmp_salon.Substring(0)
                    conta1 = conta1 + tmpSalon.Length
                Else
                    tmpSalon = tmp_salon.Substring(0, tmp_salon.IndexOf(" "))
                    tmp_salon = tmp_salon.Remove(0, tmp_salon.IndexOf(" "))
                    tmp_salon = tmp_salon.Trim
                End If

                If conta1 > tmp_salon.Length Then
                    permit = False
                Else
                    If tmp_horario.IndexOf(" ") = (-1) Then
                        tmpHorario = tmp_horario.Substring(0)
                        conta2 = conta2 + tmpHorario.Length
                    Else
                        tmpHorario = tmp_horario.Substring(0, tmp_horario.IndexOf(" "))
                        tmp_horario = tmp_horario.Remove(0, tmp_horario.IndexOf(" "))
                        tmp_horario = tmp_horario.Trim
                    End If

                    If conta2 > tmp_horario.Length Then
                        permit = False
                    Else


                        lgrupos = Insertar_lGrupos(lgrupos, tmpSalon, tmpHorario, id, row, c)               ' y encargado(insertar en la variable GRUPOS
                        c += 1

                        ' conta1 and conta2 become non-zero only after the last token of a list
                        ' was taken. Equality with the remaining length therefore means that list
                        ' is finished.
                        If conta1 = tmp_salon.Length OrElse conta2 = tmp_horario.Length Then
                            permit = False
                        End If

                    End If
                End If

            End While
        Catch ex As Exception
            ' errore makes Inicia_Importacion reset the form and stop before anything is deleted.
            MessageBox.Show("error valida Salon vs horario.  " + ex.ToString)
            errore = True
        End Try
        Return lgrupos

    End Function
    ''' <summary>
    ''' Adds one room/time slot to the list. If an entry with the same subject, group, teacher,
    ''' room, start and end already exists, the day digit is appended to it instead. Merging runs
    ''' over the whole list, so matching slots from different DBF rows join too, and the first
    ''' entry's id and capacity are kept. Example: slots at positions 1, 3 and 5 with the same key
    ''' become one entry with dia "135".
    ''' </summary>
    Private Function Insertar_lGrupos(ByVal lgrupos As ArrayList, ByVal tmp_salon As String, ByVal tmp_horario As String, ByVal id As Long, ByVal row As DataRow, ByVal dia As Short) As ArrayList

        If lgrupos Is Nothing OrElse lgrupos.Count = 0 Then
            lgrupos = New ArrayList
            ' CShort requires the capacity to fit in a Short (up to 32767). A non-numeric
            ' capacity, subject or teacher code throws and ends in the caller's Catch.
            lgrupos.Add(New GRUPOS(id, _
                                   tmp_salon, _
                                   Regresa_Horai(tmp_horario), _
                                   Regresa_Horaf(tmp_horario), _
                                   row("cve_gpo"), _
                                   CStr(CLng(row("cve_maes"))), _
                                   CShort(row("capacidad")), _
                                   CStr(CLng(row("cve_mat"))), _
                                   CStr(dia)))
        Else
            For c As Short = 0 To lgrupos.Count - 1
                ' materia and rpe hold CStr(CLng(...)) values, so codes compare without leading
                ' zeros: "042" in the DBF matches a stored "42".
                If CType(lgrupos.Item(c), GRUPOS).materia = CLng(row("cve_mat")) AndAlso CType(lgrupos.Item(c), GRUPOS).grupo = CStr(row("cve_gpo")) AndAlso CType(lgrupos.Item(c), GRUPOS).rpe = CLng(row("cve_maes")) AndAlso CType(lgrupos.Item(c), GRUPOS).salon = tmp_salon AndAlso CType(lgrupos.Item(c), GRUPOS).orai = Regresa_Horai(tmp_horario) AndAlso CType(lgrupos.Item(c), GRUPOS).oraf = Regresa_Horaf(tmp_horario) Then
                    ' GRUPOS is a structure, so the ArrayList hands back a boxed copy. The copy is
                    ' changed and put back in the same slot; without the remove and insert the
                    ' appended day would be lost.
                    Dim b As GRUPOS = lgrupos.Item(c)
                    lgrupos.RemoveAt(c)
                    b.dia = b.dia + CStr(dia)
                    lgrupos.Insert(c, b)
                    Return lgrupos
                End If
            Next
            lgrupos.Add(New GRUPOS(id, _
                                   tmp_salon, _
                                   Regresa_Horai(tmp_horario), _
                                   Regresa_Horaf(tmp_horario), _
                                   row("cve_gpo"), _
                                   CStr(CLng(row("cve_maes"))), _
                                   CShort(row("capacidad")), _
                                   CStr(CLng(row("cve_mat"))), _
                                   CStr(dia)))
        End If
        Return lgrupos
    End Function

    ''' <summary>
    ''' "07:0009:00" gives "07:00". A token shorter than 5 characters yields "0".
    ''' </summary>
    Private Function Regresa_Horai(ByVal tmp_horario As String) As String
        Try
            Return tmp_horario.Substring(0, 5)
        Catch ex As Exception

        End Try
        Return "0"
    End Function

    ''' <summary>
    ''' Takes characters 5 to 9, so "07:0009:00" gives "09:00". A token shorter than 10 characters
    ''' yields "0".
    ''' </summary>
    Private Function Regresa_Horaf(ByVal tmp_horario As String) As String
        Try
            Return tmp_horario.Substring(5, 5)
        Catch ex As Exception

        End Try
        Return "0"
    End Function

    ''' <summary>
    ''' Inserts one GRUPOS entry for the cycle and period read from GRUPOS_DUI. The teacher code is
    ''' sent both as teacher and as substitute, and the capacity both as capacity and as
    ''' intermediate capacity.
    ''' </summary>
    Private Function Insertar_GruposMateriasHorario_BD(ByVal gpos As GRUPOS, ByRef errore As String, ByVal clave_carrera_materia As String, ByVal firma As Boolean) As INSERCION

        Dim DA As New SqlDataAdapter("Inserta_ProfesoresMateriasHorario2", sqlconexion)      'procedimiento almacenado
        Dim DT As DataTable = Nothing

        Try
            DA.SelectCommand.CommandType = CommandType.StoredProcedure     ' establecemos que será un procedimiento almacenado

            DA.SelectCommand.Parameters.Add("@rpe_profesor", SqlDbType.Int, 5)     'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@rpe_profesor").Value = gpos.rpe

            DA.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)     'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_materia").Value = gpos.materia

            DA.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)              'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_grupo").Value = gpos.grupo

            DA.SelectCommand.Parameters.Add("@clave_ciclo_escolar", SqlDbType.Char, 9)         'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_ciclo_escolar").Value = Me.clave_ciclo_escolar

            DA.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@periodo").Value = Me.periodo

            DA.SelectCommand.Parameters.Add("@clave_salon", SqlDbType.VarChar, 5) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_salon").Value = gpos.salon

            DA.SelectCommand.Parameters.Add("@dias", SqlDbType.VarChar, 7) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@dias").Value = gpos.dia

            DA.SelectCommand.Parameters.Add("@hora_inicio", SqlDbType.Decimal, 5, "2") 'establecemos los parametros de entrada del procedimiento almacenado
            ' "07:00" is sent as "07.00", i.e. 7.00. 07:30 becomes 7.30, not 7.5.
            DA.SelectCommand.Parameters("@hora_inicio").Value = gpos.orai.Replace(":", ".")

            DA.SelectCommand.Parameters.Add("@hora_final", SqlDbType.Decimal, 5, "2") 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@hora_final").Value = gpos.oraf.Replace(":", ".")

            DA.SelectCommand.Parameters.Add("@clave_materia_estatus", SqlDbType.Int, 1) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_materia_estatus").Value = 1

            DA.SelectCommand.Parameters.Add("@clave_carrera_materia", SqlDbType.VarChar, 3) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_carrera_materia").Value = clave_carrera_materia

            DA.SelectCommand.Parameters.Add("@capacidad", SqlDbType.Int, 3) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@capacidad").Value = gpos.capacidad

            DA.SelectCommand.Parameters.Add("@clave_paquete", SqlDbType.VarChar, 3) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@clave_paquete").Value = "00"

            DA.SelectCommand.Parameters.Add("@capacidad_intermedia", SqlDbType.Int, 3) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@capacidad_intermedia").Value = gpos.capacidad

            DA.SelectCommand.Parameters.Add("@id_motivo_disponibilidad", SqlDbType.Int, 4) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@id_motivo_disponibilidad").Value = "3011"

            DA.SelectCommand.Parameters.Add("@rpe_profesor_sustituye", SqlDbType.Int, 5) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@rpe_profesor_sustituye").Value = gpos.rpe

            DA.SelectCommand.Parameters.Add("@nombre_salon", SqlDbType.VarChar, 50) 'establecemos los parametros de entrada del procedimiento almacenado
            ' Room A1 is stored with name "DUI-A1" and location "DUI".
            DA.SelectCommand.Parameters("@nombre_salon").Value = "DUI-" + gpos.salon

            DA.SelectCommand.Parameters.Add("@ubicacion", SqlDbType.VarChar, 50) 'establecemos los parametros de entrada del procedimiento almacenado
            DA.SelectCommand.Parameters("@ubicacion").Value = "DUI"

            DA.SelectCommand.Parameters.Add("@firma", SqlDbType.Int, 1) 'establecemos los parametros de entrada del procedimiento almacenado
            ' The single answer given before the loop is sent as 1 or 0 for every entry.
            DA.SelectCommand.Parameters("@firma").Value = IIf(firma = True, 1, 0)

            sqlconexion.Open()             'abrimos la conexion con el servidor

            Application.DoEvents()
            DT = New DataTable
            DA.Fill(DT)                                           'la llenamos con los datos devueltos por el adaptador
            DA.Dispose()
            sqlconexion.Close()

            ' 1 means inserted and -1 a reported failure. Any other first value, no rows, or an
            ' exception falls through to EXTRAMAL below.
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                If DT.Rows(0).Item(0) = 1 Then
                    Return INSERCION.BIEN
                ElseIf DT.Rows(0).Item(0) = (-1) Then
                    errore = "Ocurrió un error al insertar el GRUPO"
                    Return INSERCION.MAL
                End If
            End If

        Catch ex As Exception
            errore = ex.ToString
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        ' Every path that reaches here without an exception's text reports this message.
        If errore = "" Then errore = "NO se pudo conectar al SERVIDOR"
        Application.DoEvents()
        Return INSERCION.EXTRAMAL
    End Function

    Private Function Validacion_Sabados_lGrupos(ByVal lgrupos As ArrayList) As ArrayList

        Dim hora_inicio As Decimal = 0.0
        Dim hora_fin As Decimal = 0.0
        Dim g As GRUPOS
        For l As Short = 0 To lgrupos.Count - 1
            g = lgrupos.Item(l)
            ' Hours stay in hh.mm form, with minutes as hundredths. 07:00 to 11:30 gives 11.30 -
            ' 7.00 = 4.30, which is over 4. 08:30 to 12:20 gives 3.90, which is not.
            hora_inicio = CDec(g.orai.Replace(":", "."))
            hora_fin = CDec(g.oraf.Replace(":", "."))
            If hora_fin - hora_inicio > 4 Then                       'No debe de haber cursos con más de 4 horas de duración
                ' As in Insertar_lGrupos, g is a copy of the boxed structure. It is removed and
                ' reinserted at index l so the change takes effect and the order stays the same.
                lgrupos.RemoveAt(l)
                ' The whole day list is replaced by "6", so an entry merged as "135" ends up as
                ' "6" alone.
                g.dia = 6
                lgrupos.Insert(l, g)
            End If
        Next
        Return lgrupos
    End Function

    Private Sub b_cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_cancelar.Click

        ' When cancelo is already True the question is skipped, which is what happens when the
        ' import stopped itself.
        If cancelo = True OrElse MessageBox.Show("¿Está seguro que desea CANCELAR el proceso?", "PREGUNTA", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then

            Application.DoEvents()
            cancelo = True

            Mostrar_Ocultar_Texto_Estado(6)
            Mostrar_Ocultar_Texto_Estado(7)
            Application.DoEvents()

        End If

    End Sub


    ''' <summary>
    ''' Closes the owned window named nombre_form. Returns True only when the form owns no windows.
    ''' </summary>
    Private Function Cerrar_Dialogo(ByVal nombre_form As String, ByVal texto As String) As Boolean
        If Me.OwnedForms IsNot Nothing AndAlso Me.OwnedForms.Length > 0 Then
            For i As Short = 0 To Me.OwnedForms.Length - 1
                If Me.OwnedForms(i).Name = nombre_form Then
                    Me.OwnedForms(i).TopMost = False
                    Me.OwnedForms(i).Close()
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    Private Function Regresa_Ruta_Valida() As String

        If My.Computer.FileSystem.DirectoryExists(RUTA1) = True Then
            Return RUTA1                            'si existe el directorio entonces regresamos la ruta
        ElseIf My.Computer.FileSystem.DirectoryExists(RUTA2) = True Then
            Return RUTA2
        Else
            Return ""                               'no existe el directrio, entonces regresamos nada
        End If

    End Function

    ''' <summary>
    ''' GRUPOS_DUI is emptied first because the check after the copy counts every row in the table,
    ''' and that count must equal the rows read from the DBF. Every DBF column must exist in
    ''' GRUPOS_DUI with a matching type before anything is copied.
    ''' </summary>
    Private Function Iniciar_Copia_DBF_SQL() As Boolean

        'Aplicar permisos en los procedimientos almacenados Elimina_Datos_Grupos_DUI y Actualizar_GRUPOS_DUI

        'vaciamos matrices de trabajo
        If Elimina_Datos_Grupos_DUI_BD() = True Then

            'indicamos donde esta el archivo de texto
            Dim DT As DataTable = Importar_DBF_SQL()          ' obtenemos el archivo de texto

            Dim a_copiar As Long = 0
            Dim arrcampFaltantes As ArrayList = Compara_Campos_SQL_vs_DBF("GRUPOS_DUI", DT)

            ' Entries come back with 1 for a missing column and 2 for a type mismatch.
            If arrcampFaltantes.Count > 0 Then
                MComun.MuestraCamposFaltantes(arrcampFaltantes)
                Return False
                Exit Function
            End If

            If Copiar_DT_SQL(DT, a_copiar) = True Then

                If Verificar_Archivos_Copiados_TE(a_copiar) Then
                    Return True                             'si la importacion se realizo correctamente regresamos verdadero
                    Exit Function
                End If
            Else
                Return False
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Empties GRUPOS_DUI through Elimina_Datos_Grupos_DUI. -1 and -2 are shown as errors; any
    ''' other value besides 0 and 1 returns False without a message.
    ''' </summary>
    Private Function Elimina_Datos_Grupos_DUI_BD() As Boolean
        'semaforo naranja 
        Dim DA As New SqlDataAdapter("Elimina_Datos_Grupos_DUI", sqlconexion)       'usa un procedimiento almacenado
        Dim DT As New DataTable

        DA.SelectCommand.CommandType = CommandType.StoredProcedure          'el comando que usa el adaptador es del almacenado

        Try
            Application.DoEvents()
            sqlconexion.Open()                      'abre la conexion con el servidor
            Application.DoEvents()
            DA.Fill(DT)                             'llena el datatable que contiene el resultado de la ejecucion del procedimiento almacenado
            DA.Dispose()
            sqlconexion.Close()

            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                Application.DoEvents()
                If DT.Rows(0).Item(0) = 1 OrElse DT.Rows(0).Item(0) = 0 Then 'si el procedimiento almacenado retorno 1 o 0  significa éxito
                    Return True
                ElseIf DT.Rows(0).Item(0) = (-1) Then
                    MessageBox.Show("Ocurrió un error al actualizar datos 1", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf DT.Rows(0).Item(0) = (-2) Then
                    MessageBox.Show("Ocurrió un error al actualizar datos 2", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error" + vbCrLf + ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()
        Application.DoEvents()
        Return False

    End Function

    ''' <summary>
    ''' Opens the chosen file with the Visual FoxPro OLE DB provider and reads it whole as a table.
    ''' Returns Nothing when the file has no rows or cannot be read.
    ''' </summary>
    Private Function Importar_DBF_SQL() As DataTable

        Dim DT As New DataTable         'declaramos el adaptador que hara la conexion con la BD
        Dim OleDB_DA As OleDb.OleDbDataAdapter
        Dim proveedor As String = "Provider=VFPOLEDB.1;Data Source="
        Dim decodificador As String = ";CODEPAGE=1252"
        Dim cadenaConexion As String = proveedor + Chr(34) + strArchivo_Origen + Chr(34) + decodificador

        oledbconexion = New OleDbConnection(cadenaConexion)                    ' se intanacia la conexion con todo y la cadena de conexion para accesar a los archivos *.dbf
        Dim archivo As String = strArchivo_Origen.Substring(strArchivo_Origen.LastIndexOf("\") + 1)             'obtermos el indice donde esta el filename, esto esta entre el ultimo \, y el punto
        ' The table name is the file name up to its first dot: "C:\datos\grupos.dbf" gives
        ' "grupos".
        OleDB_DA = New OleDb.OleDbDataAdapter(archivo.Substring(0, archivo.IndexOf(".")), oledbconexion)
        Try
            OleDB_DA.SelectCommand.CommandType = CommandType.TableDirect ' establecemos el tipo de estructura a recupera (archivo, tabla, procedimiento)
            oledbconexion.Open()                                        ' abrimos la conexion
            Application.DoEvents()
            OleDB_DA.Fill(DT)               ' llenamos el adaptador
            Application.DoEvents()
            oledbconexion.Close()           ' cerramos la conexion
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)                             ' se presentó un problema al obtener la información
            Application.DoEvents()
            If oledbconexion.State = ConnectionState.Open Then : oledbconexion.Close() : End If
        End Try

        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            Return DT
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' copiar gets the row count before the copy so the caller can compare it with what arrived.
    ''' Only the twelve mapped columns are written; other DBF columns are not copied.
    ''' </summary>
    Private Function Copiar_DT_SQL(ByVal dt As DataTable, ByRef copiar As Long) As Boolean

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            copiar = dt.Rows.Count                  'obtenemos el total de registros a copiar para el control posterior
            Try
                ' Uses its own connection from My.Settings.Conexion, not sqlconexion.
                Using sqlconec As New SqlConnection(My.Settings.Conexion)
                    Application.DoEvents()
                    sqlconec.Open()

                    Using sqlcopy As New SqlBulkCopy(sqlconec)
                        sqlcopy.DestinationTableName = "GRUPOS_DUI"
                        ' In seconds, so about 2 hours 46 minutes.
                        sqlcopy.BulkCopyTimeout = 10000
                        sqlcopy.ColumnMappings.Add("cve_gpo", "cve_gpo")
                        sqlcopy.ColumnMappings.Add("cic_esc", "cic_esc")
                        sqlcopy.ColumnMappings.Add("per_imp", "per_imp")
                        sqlcopy.ColumnMappings.Add("cve_salon", "cve_salon")
                        sqlcopy.ColumnMappings.Add("horario", "horario")
                        sqlcopy.ColumnMappings.Add("cve_mat", "cve_mat")
                        sqlcopy.ColumnMappings.Add("capacidad", "capacidad")
                        sqlcopy.ColumnMappings.Add("cve_ent", "cve_ent")
                        sqlcopy.ColumnMappings.Add("cve_maes", "cve_maes")
                        sqlcopy.ColumnMappings.Add("inscritos", "inscritos")
                        sqlcopy.ColumnMappings.Add("proceso", "proceso")
                        sqlcopy.ColumnMappings.Add("modif", "modif")

                        Application.DoEvents()
                        sqlcopy.WriteToServer(dt)
                        Application.DoEvents()

                        sqlcopy.Close()

                    End Using
                    sqlconec.Close()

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

    ''' <summary>
    ''' Compares the row count of the whole Grupos_DUI table with the rows read; 350 rows read must
    ''' give 350 counted.
    ''' </summary>
    Private Function Verificar_Archivos_Copiados_TE(ByVal copiar As Long) As Boolean

        Dim copiados As Long = 0

        Dim DA As New SqlDataAdapter("select count(*) from Grupos_DUI", sqlconexion)        'creamos el adaptador que accesara y accionara
        ' Closed first because Open throws on a connection that is already open.
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.SelectCommand.CommandType = CommandType.Text                         'Indicamos que tipo de comando ejecutara, por que si estuviera llamando al proceso almacenado sería procedimiento almacenado 
        Try
            Application.DoEvents()
            sqlconexion.Open()                            'abrimos la conexion con el servidor
            Application.DoEvents()
            copiados = DA.SelectCommand.ExecuteScalar     'ejecutamos el adaptador para obtener el total de registros copiados
            Application.DoEvents()
            sqlconexion.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.DoEvents()
            If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
            Return False
        End Try
        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        If copiar <> copiados Then
            MessageBox.Show("NO coinciden los registros a Copiar" & vbCrLf & vbCrLf & "A copiar : " & copiar & "   Copiados: " & copiados.ToString)
            Application.DoEvents()
            Return False
        Else
            Application.DoEvents()
            Return True
        End If

    End Function

    Private Sub b_ver_estructura_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_ver_estructura.Click

        ' gpo_ant and sal_ant are listed here but are not among the columns mapped in
        ' Copiar_DT_SQL.
        Dim cad_campo As String = "gpo_ant  -  cve_gpo   -   cic_esc  -  per_imp   -  cve_salon   -  horario  -  cve_mat  -  capacidad -  cve_ent  -  cve_maes  -  inscritos  -  proceso  -   modif  -  sal_ant."
        MessageBox.Show("Los campos que debe tener la tabla a importar son: " + vbCrLf + vbCrLf + cad_campo, "INFO..", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Runs Actualizar_GRUPOS_DUI on the copied rows. Only a first value of 1 counts as success; -1
    ''' is an update error, and anything else is reported as no data.
    ''' </summary>
    Private Function Ejecuta_Importacion_Grupos_BD() As Boolean
        'semaforo amarillo 
        Dim DA As New SqlDataAdapter("Actualizar_GRUPOS_DUI", sqlconexion)         'inicializacion del adaptador y corre procedimiento almacenado
        Dim DT As DataTable                                         'datatable que regresa resultados de la ejecucion del proceso
        DA.SelectCommand.CommandType = CommandType.StoredProcedure 'se avisa que se usa un procedimiento almacenado para recuperar la info
        ' 10000 seconds is about 2 hours 46 minutes.
        DA.SelectCommand.CommandTimeout = 10000 'permite indicarle al servidor que el proceso puede tomar mucho tiempo 
        Try
            Application.DoEvents()
            sqlconexion.Open()                                          'abrimos la conexionsi es que no existe o se puede realizar 
            Application.DoEvents()
            DT = New DataTable                                          'inicializamos la tabla, la llenamos y cerramos la conexion con el servidor 
            DA.Fill(DT)
            DA.Dispose()
            sqlconexion.Close()

            If DT IsNot Nothing Then
                Application.DoEvents()
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 AndAlso DT.Rows(0).Item(0) = 1 Then
                    Return True                         'si la ejecucion regreso 1, es que todo fue bien
                ElseIf DT IsNot Nothing AndAlso DT.Rows.Count > 0 AndAlso DT.Rows(0).Item(0) = (-1) Then
                    MessageBox.Show("Ocurrió un error. Al Actualizar GRUPOS DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show("Ocurrió un error. NO habia datos en GRUPOS DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Ocurrió un error. NO habia datos en GRUPOS DUI", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error." + ex.ToString, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If sqlconexion.State = ConnectionState.Open Then : sqlconexion.Close() : End If
        DA.Dispose()
        sqlconexion.Close()

        DT = Nothing    'liberamos memoria del DT
        Application.DoEvents()
        Return False
    End Function

    Private Sub b_iniciar_proceso_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_iniciar_proceso.MouseLeave

        CType(sender, Button).ForeColor = Color.Blue
        CType(sender, Button).BackColor = Color.White

    End Sub

    Private Sub b_iniciar_proceso_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_iniciar_proceso.MouseMove

        CType(sender, Button).ForeColor = Color.White
        CType(sender, Button).BackColor = Color.Blue

    End Sub

    Private Sub b_cancelar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_cancelar.MouseLeave

        CType(sender, Button).ForeColor = Color.Red
        CType(sender, Button).BackColor = Color.White

    End Sub

    Private Sub b_cancelar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_cancelar.MouseMove

        CType(sender, Button).ForeColor = Color.White
        CType(sender, Button).BackColor = Color.Red

    End Sub

    Private Function ObtenerColumnas_Archivo_DBF(ByVal archivo As String) As DataTable

        Dim entro As Integer
        Dim dui As Integer
        Dim terminar As Integer
        Dim dato_tipo() As Byte = New Byte(31) {}
        Dim dato_longitud(0) As Byte
        Dim caracteres As String
        Dim DT_Campos As DataTable
        Dim arch_campos As FileStream

        DT_Campos = New DataTable
        arch_campos = File.OpenRead(archivo)
        DT_Campos.Columns.Add("FIELDNAME", GetType(String))
        DT_Campos.Columns.Add("TYPE", GetType(String))
        DT_Campos.Columns.Add("LENGTH", GetType(Integer))
        DT_Campos.Columns.Add("DECIMALS", GetType(Integer))

        terminar = arch_campos.Read(dato_tipo, 0, 32) 'Leer la Tabla Index
        If terminar <> 32 Then   'Este archivo no contiene Registros.
            arch_campos.Close()
            Return DT_Campos
            Exit Function
        End If
        entro = (dato_tipo(8) + dato_tipo(9)) * 256
        dui = (entro / 32) - 1  'Menos uno porque la última colummna es del manejador
        Try
            For I As Short = 0 To dui
                Dim Getindex As Short = 0
                caracteres = ""
                Application.DoEvents()
                Do Until (dato_tipo(Getindex) < 32 OrElse dato_tipo(Getindex) > 127) OrElse Getindex > 10
                    Application.DoEvents()
                    caracteres = caracteres & Convert.ToChar(dato_tipo(Getindex))
                    Getindex += 1
                    Application.DoEvents()
                Loop
                If caracteres.Equals("") = False Then

                    DT_Campos.Rows.Add()
                    terminar = arch_campos.Read(dato_tipo, 0, 32) 'Leer la Tabla Index
                    Dim elem As String
                    elem = System.Text.Encoding.ASCII.GetString(dato_tipo, 0, 10) 'Nombre del Campo en DBF
                    DT_Campos.Rows(I)(0) = elem.Trim(New Char())
                    DT_Campos.Rows(I)(1) = System.Text.Encoding.ASCII.GetString(dato_tipo, 11, 1) 'Tipo del Campo en DBF
                    dato_longitud(0) = dato_tipo(16) 'Lonitud del campo en DBF
                    DT_Campos.Rows(I)(2) = CInt(dato_longitud(0))
                    dato_longitud(0) = dato_tipo(17) 'Lonitud del campo en DBF
                    DT_Campos.Rows(I)(3) = CInt(dato_longitud(0))

                    If CStr(DT_Campos.Rows(I)(0)).Equals("") Then
                        DT_Campos.Rows.Remove(DT_Campos.Rows(I))
                    End If
                End If
                Application.DoEvents()
            Next
            DT_Campos.Rows.RemoveAt(DT_Campos.Rows.Count - 1) 'Eliminar la última fila que es del DataRow
            Return DT_Campos
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks each DBF column against the SQL table, matching names without regard to case (SQL
    ''' names are trimmed). A missing column is added with code 1, and a type rejected by
    ''' MComun.RegularizaTipo with code 2. Extra SQL columns are allowed. If either column list
    ''' can't be read, the message is shown and an empty list comes back, which the caller treats as
    ''' nothing missing.
    ''' </summary>
    Private Function Compara_Campos_SQL_vs_DBF(ByVal tabla As String, ByVal DT As DataTable) As ArrayList

        Dim dt_CSQL As DataTable = MComun.ObtenerColumnas_Tabla_SQL(tabla, sqlconexion)
        Dim lcampDBF As ArrayList = MComun.ConstruirlCamposDBF(DT)  'obtenemos los nombres de los campos del DBF


        Dim existio As Boolean = False

        Dim lcampFaltantes As New ArrayList

        If dt_CSQL IsNot Nothing AndAlso dt_CSQL.Rows.Count > 0 AndAlso lcampDBF IsNot Nothing AndAlso lcampDBF.Count > 0 Then
            Dim c As MComun.CAMPOS
            For k As Short = 0 To lcampDBF.Count - 1
                c = lcampDBF(k)
                For g As Short = 0 To dt_CSQL.Rows.Count - 1
                    If CStr(dt_CSQL.Rows(g).Item("columna")).Trim.ToUpper = c.nombre.ToUpper Then
                        existio = True
                        If MComun.RegularizaTipo(c.tipo, CStr(dt_CSQL.Rows(g).Item("tipo"))) = False Then
                            lcampFaltantes.Add(New MComun.CAMPOS(c.nombre, c.tipo, c.longitud, 2))
                        End If
                        Exit For
                    End If
                Next
                ' existio is reset for the next DBF column.
                If existio = True Then
                    existio = False
                Else
                    lcampFaltantes.Add(New MComun.CAMPOS(c.nombre, c.tipo, c.longitud, 1))
                End If
            Next
        Else
            MessageBox.Show("No fué posible verificar las columnas requisito", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return lcampFaltantes

    End Function

End Class
