''' <summary>
''' A form for choosing the scope of an import: everything, a single numeric key, or one school
''' cycle and period out of the current and previous ones. Each radio button handler records the
''' choice in objTipo, opens the matching part of SplitContainer2 and resizes the form. The Load
''' handler resets the choice to SIN_ELEGIR and fills cbCiclos. The continue handler validates the
''' input for the recorded choice, then hands the connection, user, entity key and either the key or
''' the cycle and period to FImportar_DUI, shown modally.
''' </summary>
Public Class FSeleccionaIndividual_Todos

#Region "Atributos"
    Enum TIPO
        SIN_ELEGIR = -1
        TODOS = 1
        INDIVIDUAL = 2
        POR_SEMESTRE = 3
    End Enum

    ''' <summary>
    ''' Set to SIN_ELEGIR by the Load handler and changed only by the radio button handlers.
    ''' b_continuar_Click branches on it.
    ''' </summary>
    Private objTipo As TIPO
    ''' <summary>
    ''' Filled by the constructors and passed unchanged to FImportar_DUI.
    ''' </summary>
    Private modifico, clave_entidad As String
    ''' <summary>
    ''' Shown in lbDescripcion when index 0 (current cycle) or index 1 (previous cycle) of cbCiclos
    ''' is selected.
    ''' </summary>
    Private detalleMesesActual As String = ""
    Private detalleMesesAnterior As String = ""
#End Region 'Atributos

#Region "Constructores"
    ''' <summary>
    ''' Uses the connection string already in My.Settings and fixed user and entity values instead
    ''' of the caller's.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        My.Settings.ChangeConnectionString = My.Settings.conexion
        modifico = "YO"
        clave_entidad = "019"
        SplitContainer2.Visible = False
        Me.TextBox1.Text = ""
        Me.SplitContainer2.Refresh()
    End Sub

    ''' <summary>
    ''' The user and entity key given here reach the import form through b_continuar_Click.
    ''' </summary>
    Public Sub New(ByVal cadena_conexion As String, ByVal usuario As String, ByVal cve_entidad As String)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        My.Settings.ChangeConnectionString = cadena_conexion
        modifico = usuario
        clave_entidad = cve_entidad
        SplitContainer2.Visible = False
        Me.TextBox1.Text = ""
        Me.SplitContainer2.Refresh()
    End Sub
#End Region 'Constructores

#Region "Metodos"
    ''' <summary>
    ''' Returns True only when every character passes Char.IsNumber: "123" gives True, while "12a"
    ''' gives False at index 2. An empty key gets its own message here. Non-numeric input returns
    ''' False without a message, so the caller has to report that case.
    ''' </summary>
    Private Function EsNumero(ByVal clave As String) As Boolean
        If clave = "" OrElse clave.Length <= 0 Then
            MessageBox.Show("Es necesario escribir la clave única", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            For i As Int16 = 0 To clave.Length - 1
                If Not Char.IsNumber(clave.Chars(i)) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function


#End Region 'metodos

#Region "Manejadores de eventos"

    Private Sub b_cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_cancelar.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the import with the chosen scope: no key and no cycle for all students, the key for
    ''' one student, the cycle and period of the chosen item for one semester.
    ''' </summary>
    Private Sub b_continuar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles b_continuar.Click
        Dim clave_unica As String = "", ciclo As String = "", periodo As String = ""
        If objTipo = TIPO.INDIVIDUAL Then
            If Not EsNumero(Me.TextBox1.Text.Trim) Then
                ' An empty key was already reported by EsNumero, so this check keeps the user from
                ' seeing two messages for it.
                If Me.TextBox1.Text.Trim <> "" Then
                    MessageBox.Show("La clave única debe tener sólo números", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return
            End If
            clave_unica = Me.TextBox1.Text.Trim
        ElseIf objTipo = TIPO.POR_SEMESTRE Then
            If Me.cbCiclos.SelectedIndex = -1 Then
                MessageBox.Show("Es necesario seleccionar el ciclo escolar", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            ' Items read "ciclo  periodo", as the Load handler writes them.
            Dim partes As String() = CStr(Me.cbCiclos.SelectedItem).Split(New String() {"  "}, StringSplitOptions.RemoveEmptyEntries)
            ' An item "X  Y" splits into {"X", "Y"}, giving ciclo "X" and periodo "Y".
            ciclo = partes(0).Trim
            periodo = partes(1).Trim
        ElseIf objTipo <> TIPO.TODOS Then
            MessageBox.Show("Es necesario elegir una opción", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Dim importar As New FImportar_DUI(My.Settings.conexion, modifico, clave_entidad, clave_unica, ciclo, periodo)
        ' Hiding the form first leaves only the import dialog on screen. Close runs after
        ' ShowDialog returns, so this form ends when the import form closes, whatever its result.
        Me.Hide()
        importar.ShowDialog()
        Me.Close()
    End Sub


    ''' <summary>
    ''' Each radio handler acts only when its button becomes checked. Unchecking the other two
    ''' raises their CheckedChanged with Checked False, which they ignore. This layout is the
    ''' compact one: the form is 222 high and the buttons sit at y=145.
    ''' </summary>
    Private Sub rb_todos_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rb_todos.CheckedChanged
        If DirectCast(sender, RadioButton).Checked Then
            Me.rb_individual.Checked = False
            Me.rb_individual.Refresh()
            Me.rb_XSemestre.Checked = False
            Me.rb_XSemestre.Refresh()
            objTipo = TIPO.TODOS
            ' Hiding SplitContainer2 hides both the key panel and the cycle panel at once.
            SplitContainer2.Visible = False
            Me.Size = New Point(499, 222)
            Me.b_continuar.Location = New Point(387, 145)
            Me.b_cancelar.Location = New Point(290, 145)
            'Por semestre
            Me.cbCiclos.Visible = False
            Me.lbCiclo.Visible = False
            Me.lbDescripcion.Visible = False
            Me.Refresh()
        End If
    End Sub

    Private Sub rb_individual_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rb_individual.CheckedChanged
        If DirectCast(sender, RadioButton).Checked Then
            Me.rb_todos.Checked = False
            Me.rb_todos.Refresh()
            Me.rb_XSemestre.Checked = False
            Me.rb_XSemestre.Refresh()
            objTipo = TIPO.INDIVIDUAL
            ' Panel2 is collapsed and Panel1 kept open, matching the layout the Load handler
            ' starts with.
            SplitContainer2.Panel1Collapsed = False
            SplitContainer2.Panel2Collapsed = True
            SplitContainer2.Visible = True
            SplitContainer2.Refresh()
            ' Clears any earlier key, so returning to this option always starts empty.
            Me.TextBox1.Text = ""
            Me.TextBox1.Select()
            Me.TextBox1.Focus()
            ' The taller layout, 286 high with the buttons at y=208, leaves room for the open
            ' panel: 64 and 63 pixels more than the compact layout.
            Me.Size = New Point(499, 286)
            Me.b_continuar.Location = New Point(387, 208)
            Me.b_cancelar.Location = New Point(290, 208)
            Me.Refresh()
        End If
    End Sub

    Private Sub rb_XSemestre_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rb_XSemestre.CheckedChanged
        If DirectCast(sender, RadioButton).Checked Then
            Me.rb_todos.Checked = False
            Me.rb_todos.Refresh()
            Me.rb_individual.Checked = False
            Me.rb_individual.Refresh()
            objTipo = TIPO.POR_SEMESTRE
            ' The reverse of the individual layout: Panel1 is collapsed and Panel2 kept open.
            SplitContainer2.Panel1Collapsed = True
            SplitContainer2.Panel2Collapsed = False
            Me.cbCiclos.Select()
            Me.cbCiclos.Focus()
            SplitContainer2.Visible = True
            SplitContainer2.Refresh()
            Me.Size = New Point(499, 286)
            Me.b_continuar.Location = New Point(387, 208)
            Me.b_cancelar.Location = New Point(290, 208)
            'Por semestre
            Me.cbCiclos.Visible = True
            Me.cbCiclos.Text = "[Selecciona]"
            Me.lbCiclo.Visible = False
            Me.lbDescripcion.Visible = False
            Me.Refresh()
        End If
    End Sub
    
    Private Sub FSeleccionaInscripcion_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    ''' <summary>
    ''' Fills both ByRef cycles from today's date through CalcularCicloEscolar. Any exception is
    ''' turned into False, so the caller only learns that the lookup failed.
    ''' </summary>
    Private Function ObtenerCicloEscolarActual(ByRef cicloEscolarActual As Calcular_Ciclo_Periodo.CicloEscolar, ByRef cicloEscolarAnterior As Calcular_Ciclo_Periodo.CicloEscolar) As Boolean
        Try
            Dim obj = New Calcular_Ciclo_Periodo.Calcular(My.Settings.conexion)
            obj.CalcularCicloEscolar(cicloEscolarActual, cicloEscolarAnterior, "", 6, Date.Today, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub FSeleccionaInscripcion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starting at SIN_ELEGIR makes Continue refuse to proceed until an option is picked.
        Me.objTipo = TIPO.SIN_ELEGIR
        SplitContainer2.Panel1Collapsed = False
        SplitContainer2.Panel2Collapsed = True
        Me.TextBox1.Text = ""
        Me.SplitContainer2.Visible = False
        Me.SplitContainer2.Refresh()
        Dim ciclo As New Calcular_Ciclo_Periodo.CicloEscolar
        Dim ciclo_anterior As New Calcular_Ciclo_Periodo.CicloEscolar
        ' The previous cycle is inserted at 0 first and then pushed to index 1 by the current
        ' cycle. cbCiclos_SelectedIndexChanged depends on this order: current at 0, previous at 1.
        If ObtenerCicloEscolarActual(ciclo, ciclo_anterior) Then
            Me.cbCiclos.Items.Clear()
            Me.cbCiclos.Text = "[seleccionar]"
            Me.cbCiclos.Items.Insert(0, ciclo_anterior.Ciclo & "  " & ciclo_anterior.Periodo)

            Me.cbCiclos.Items.Insert(0, ciclo.Ciclo & "  " & ciclo.Periodo)
        Else
            MessageBox.Show("Ocurrió un error al buscar el ciclo escolar", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Without a cycle list the semester option could not work, so the form closes.
            Me.Close()
        End If

        ' Starts in the compact layout, the same one rb_todos uses.
        Me.Size = New Point(499, 222)
        Me.b_continuar.Location = New Point(387, 145)
        Me.b_cancelar.Location = New Point(290, 145)
        'Por semestre
        Me.cbCiclos.Visible = False
        Me.lbCiclo.Visible = False
        Me.lbDescripcion.Visible = False
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' MouseMove sets the inverted blue colors on every pointer movement, and MouseLeave restores
    ''' white with blue text.
    ''' </summary>
    Private Sub b_continuar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_continuar.MouseLeave
        Dim w As Button = CType(sender, Button)
        w.ForeColor = Color.Blue
        w.BackColor = Color.White
    End Sub

    Private Sub b_continuar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_continuar.MouseMove
        Dim w As Button = CType(sender, Button)
        w.ForeColor = Color.White
        w.BackColor = Color.Blue
    End Sub

    ''' <summary>
    ''' The same hover pattern in red for the cancel button.
    ''' </summary>
    Private Sub b_cancelar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_cancelar.MouseLeave
        Dim w As Button = CType(sender, Button)
        w.ForeColor = Color.Red
        w.BackColor = Color.White
    End Sub

    Private Sub b_cancelar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles b_cancelar.MouseMove
        Dim w As Button = CType(sender, Button)
        w.ForeColor = Color.White
        w.BackColor = Color.Red
    End Sub

    ''' <summary>
    ''' The same hover pattern in green, restoring the normal colors.
    ''' </summary>
    Private Sub b_regresar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim w As Button = CType(sender, Button)
        w.ForeColor = Color.Green
        w.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' A selection index of -1 changes nothing, so the labels keep their last state. Only the
    ''' current cycle (index 0) shows lbCiclo. Any index past 1 clears the description.
    ''' </summary>
    Private Sub cbCiclos_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbCiclos.SelectedIndexChanged
        Dim cb As ComboBox = CType(sender, ComboBox)
        If cb.SelectedIndex <> -1 Then
            If cb.SelectedIndex = 1 Then 'Index = 1, el ciclo anterior
                lbCiclo.Visible = False
                lbDescripcion.Text = Me.detalleMesesAnterior
            Else
                If cb.SelectedIndex = 0 Then 'Index = 0, el ciclo actual
                    lbCiclo.Visible = True
                    lbDescripcion.Text = Me.detalleMesesActual
                Else
                    lbCiclo.Visible = False
                    lbDescripcion.Text = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The green hover colors, undone by b_regresar_MouseLeave.
    ''' </summary>
    Private Sub b_regresar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim w As Button = CType(sender, Button)
        w.ForeColor = Color.White
        w.BackColor = Color.Green
    End Sub
#End Region 'Manejadores de eventos

End Class
