Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the database behind the SQL Server stand-in, DBF files, private members.
''' </summary>
Friend Module Ayudantes

    Public Const CONEXION As String = "Data Source=localhost,14330;Initial Catalog=importardui;User ID=siae;Password=siae"

    Public Sub Ejecutar(ByVal sql As String)
        Using c As New SqlConnection(CONEXION), cmd As New SqlCommand(sql, c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Consultar(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, CONEXION)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Empty tables, then what every job reads: teacher 101, the English subjects 75501 and
    ''' 75502, the current cycle 2026-2027 01 (around today) and the one before, 2025-2026 02.
    ''' </summary>
    Public Sub BaseLimpia()
        Dim dia = Function(dias As Integer) "'" & Date.Today.AddDays(dias).ToString("yyyy-MM-dd") & "'"
        Ejecutar("truncate Kardex_DUI, Inscripciones_DUI, GRUPOS_DUI, Kardex, AlumnosInscripciones, ProfesoresMateriasHorario, Salones, " &
                 "CiclosEscolares, Materias, Alumnos_Carreras, ALUMNOS_2_REGISTROS, Materias_Plan, Materias_Revalidadas; " &
                 "delete from Profesores where rpe_profesor <> 0; insert into Profesores values (101, 'Profesor Uno'); " &
                 "insert into Materias values (75501, 'Ingles I', 'ING'), (75502, 'Ingles II', 'ING'); " &
                 "insert into CiclosEscolares values ('2026-2027', '01', " & dia(-60) & ", " & dia(60) & "), ('2025-2026', '02', " & dia(-240) & ", " & dia(-61) & ")")
    End Sub

    ''' <summary>
    ''' Writes a dBASE file. campos: "name,type,width"; filas: the text of each field (N right
    ''' aligned, D as yyyyMMdd, L as T or F).
    ''' </summary>
    Public Function EscribirDbf(ByVal nombre As String, ByVal campos As String(), ByVal filas As String()()) As String
        Dim ruta As String = Path.Combine(Path.GetTempPath, nombre & ".dbf")
        Dim definiciones = campos.Select(Function(c) c.Split(","c)).ToList
        Using w As New BinaryWriter(File.Create(ruta))
            w.Write(New Byte() {3, 126, 12, 16})
            w.Write(filas.Length)
            w.Write(CShort(33 + 32 * definiciones.Count))
            w.Write(CShort(1 + definiciones.Sum(Function(d) CInt(d(2)))))
            w.Write(New Byte(19) {})
            For Each d In definiciones
                Dim n(10) As Byte
                Text.Encoding.ASCII.GetBytes(d(0)).CopyTo(n, 0)
                w.Write(n) : w.Write(CByte(AscW(d(1)))) : w.Write(0) : w.Write(CByte(d(2))) : w.Write(New Byte(14) {})
            Next
            w.Write(CByte(&HD))
            For Each fila In filas
                w.Write(CByte(32))
                For i As Integer = 0 To definiciones.Count - 1
                    Dim ancho As Integer = CInt(definiciones(i)(2))
                    w.Write(Text.Encoding.GetEncoding(1252).GetBytes(If(definiciones(i)(1) = "N", fila(i).PadLeft(ancho), fila(i).PadRight(ancho))))
                Next
            Next
            w.Write(CByte(&H1A))
        End Using
        Return ruta
    End Function

    Public Sub Asignar(ByVal objeto As Object, ByVal campo As String, ByVal valor As Object)
        objeto.GetType.GetField(campo, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(objeto, valor)
    End Sub

    Public Function Leer(ByVal objeto As Object, ByVal campo As String) As Object
        Return objeto.GetType.GetField(campo, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objeto)
    End Function

    ''' <summary>The text of a window of the dialog's that is open (RPES, ALUMNOS), or Nothing.</summary>
    Public Function TextoDeVentana(ByVal nombre As String) As String
        Dim ventana As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = nombre)
        Return If(ventana Is Nothing, Nothing, ventana.Controls.Find("TextBox1", True)(0).Text)
    End Function

End Module

''' <summary>
''' While it lives, answers every message box (Yes, or No when its text holds negar) and keeps its
''' text, and closes every other modal window that opens, keeping it in Ventanas.
''' </summary>
Friend Class Respuestas
    Implements IDisposable

    Public ReadOnly Textos As New List(Of String)
    Public ReadOnly Ventanas As New List(Of Form)
    Private ReadOnly negar As String
    Private WithEvents reloj As New Timer With {.Interval = 50}

    Public Sub New(Optional ByVal negar As String = Nothing)
        Me.negar = negar
        reloj.Start()
    End Sub

    Private Sub reloj_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles reloj.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None Then
                Dim texto As String = CStr(Leer(f, "msgbox_text"))
                Textos.Add(texto)
                f.DialogResult = If(negar IsNot Nothing AndAlso texto.Contains(negar), DialogResult.No, DialogResult.Yes)
            ElseIf f.Modal AndAlso Not Ventanas.Contains(f) Then
                Ventanas.Add(f)
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        reloj.Dispose()
    End Sub

End Class
