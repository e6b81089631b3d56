Public Class ALUMNOS

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' One line per failed enrollment: clave unica, subject (with its name when materias lists
    ''' it), group and message.
    ''' </summary>
    Public Sub Carga_ALUMNO(ByVal lalumnos As ArrayList, ByVal materias As DataTable)

        For Each alumno As ALUMNO_ERROR In lalumnos
            Dim materia As String = alumno.clave_materia
            If materias IsNot Nothing Then
                Dim filas As DataRow() = materias.Select("clave_materia = " & CLng(alumno.clave_materia))
                If filas.Length > 0 Then materia &= " " & CStr(filas(0)("nombre")).Trim
            End If
            Me.TextBox1.Text = Me.TextBox1.Text + vbNewLine + CStr(alumno.clave_unica) + "  " + materia + "  " + alumno.clave_grupo + "  " + alumno.msg
        Next

        Me.TextBox1.Refresh()

    End Sub

End Class
