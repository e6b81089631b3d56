' Stand-in for SQL Server (see README): a small TDS 7.4 server on loopback that hands every
' command of System.Data.SqlClient on to a local PostgreSQL database through Npgsql.
' Arguments: port (14330) and the Npgsql connection string.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Module Program
    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim puerto As Integer = If(args.Length > 0, Integer.Parse(args(0)), 14330)
        Dim cadena As String = If(args.Length > 1, args(1), "Host=/tmp;Port=5439;Username=postgres;Database=importardui")
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("TDS en 127.0.0.1:" & puerto)
        Do
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Call New Sesion(cliente, cadena).Atender())
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub
End Module

''' <summary>A column or parameter type as TDS describes it.</summary>
Friend Class Tipo
    Public Id As Byte, Largo As Integer, Precision As Byte, Escala As Byte, Nombre As String = ""
    Public ReadOnly Property EsPlp As Boolean
        Get
            Return Largo = &HFFFF AndAlso (Id = &HA7 OrElse Id = &HAF OrElse Id = &HE7 OrElse Id = &HEF)
        End Get
    End Property
End Class

''' <summary>Reads little-endian TDS data from one message.</summary>
Friend Class Lector
    Public Datos As Byte(), Pos As Integer
    Sub New(d As Byte())
        Datos = d
    End Sub
    Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Datos, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Function UnByte() As Byte
        Pos += 1
        Return Datos(Pos - 1)
    End Function
    Function Corto() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Datos, Pos - 2)
    End Function
    Function Entero() As UInteger
        Pos += 4
        Return BitConverter.ToUInt32(Datos, Pos - 4)
    End Function
    Function Texto(caracteres As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(caracteres * 2))
    End Function

    Function LeerTipo() As Tipo
        Dim t As New Tipo With {.Id = UnByte()}
        Select Case t.Id
            Case &H1F : t.Largo = 0
            Case &H30, &H32 : t.Largo = 1
            Case &H34 : t.Largo = 2
            Case &H38, &H3A, &H3B : t.Largo = 4
            Case &H3D, &H3E, &H7F : t.Largo = 8
            Case &H26, &H68, &H6D, &H6F : t.Largo = UnByte()
            Case &H6A, &H6C
                t.Largo = UnByte() : t.Precision = UnByte() : t.Escala = UnByte()
            Case &HA7, &HAF, &HE7, &HEF
                t.Largo = Corto() : Pos += 5
            ' Any other type id, money and binary types among them, throws. During an RPC or bulk
            ' load that read is outside the Try, so the whole connection closes, where SQL Server
            ' accepts those types.
            Case Else : Throw New NotSupportedException("Tipo TDS no soportado: " & t.Id)
        End Select
        Return t
    End Function

    Function LeerValor(t As Tipo) As Object
        Dim n As Integer
        Select Case t.Id
            Case &H1F, &H30, &H32, &H34, &H38, &H3A, &H3B, &H3D, &H3E, &H7F : n = t.Largo
            Case &HA7, &HAF, &HE7, &HEF
                If t.EsPlp Then
                    Dim total As ULong = BitConverter.ToUInt64(Datos, Pos)
                    Pos += 8
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim trozo As Integer = CInt(Entero())
                        If trozo = 0 Then Exit Do
                        ms.Write(Bytes(trozo), 0, trozo)
                    Loop
                    Return Decodificar(t, ms.ToArray())
                End If
                n = Corto()
                If n = &HFFFF Then Return DBNull.Value
            Case Else
                n = UnByte()
                If n = 0 Then Return DBNull.Value
        End Select
        Return Decodificar(t, Bytes(n))
    End Function

    Private Shared Function Decodificar(t As Tipo, b As Byte()) As Object
        Select Case t.Id
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H32, &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H6A, &H6C
                Dim m(11) As Byte
                Array.Copy(b, 1, m, 0, Math.Min(12, b.Length - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, t.Escala)
            Case &HA7, &HAF : Return Encoding.GetEncoding(1252).GetString(b)
            Case Else : Return Encoding.Unicode.GetString(b)
        End Select
    End Function
End Class

''' <summary>One client connection, with its own PostgreSQL connection.</summary>
Friend Class Sesion
    Private Const TAMANO_PAQUETE As Integer = 4096
    Private Shared ReadOnly COLACION As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly cliente As TcpClient
    Private ReadOnly flujo As NetworkStream
    Private ReadOnly pg As NpgsqlConnection
    Private tablaCarga As String
    Private ReadOnly bitacora As Boolean = Environment.GetEnvironmentVariable("TDS_LOG") <> ""

    Sub New(c As TcpClient, cadena As String)
        cliente = c
        flujo = c.GetStream()
        pg = New NpgsqlConnection(cadena)
    End Sub

    Sub Atender()
        Try
            pg.Open()
            Do
                Dim tipo As Byte
                Dim datos As Byte() = Leer(tipo)
                If datos Is Nothing Then Exit Do
                If bitacora Then Console.Error.WriteLine("<- " & tipo & " " & datos.Length)
                Dim w As New BinaryWriter(New MemoryStream)
                Select Case tipo
                    Case &H12 : Prelogin(w)
                    Case &H10 : Login(w)
                    Case &H1 : Lote(w, datos)
                    Case &H3 : Rpc(w, datos)
                    Case &H7 : Carga(w, datos)
                    Case &H6 : Hecho(w, &HFD, &H20, 0)
                    ' Any other packet, such as a transaction manager request, gets a bare DONE.
                    ' No transaction is begun, committed or rolled back and no transaction
                    ' descriptor comes back, where SQL Server carries the request out.
                    Case Else : Hecho(w, &HFD, 0, 0)
                End Select
                Enviar(CType(w.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As Exception
            If bitacora Then Console.Error.WriteLine(ex.ToString())
        Finally
            pg.Dispose()
            cliente.Close()
        End Try
    End Sub

    Private Function Leer(ByRef tipo As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not LeerExacto(cabecera, 8) Then Return Nothing
            tipo = cabecera(0)
            Dim largo As Integer = (CInt(cabecera(2)) << 8) Or cabecera(3)
            Dim cuerpo(largo - 9) As Byte
            If Not LeerExacto(cuerpo, largo - 8) Then Return Nothing
            ms.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function LeerExacto(b As Byte(), n As Integer) As Boolean
        Dim leidos As Integer = 0
        While leidos < n
            Dim r As Integer = flujo.Read(b, leidos, n - leidos)
            If r <= 0 Then Return False
            leidos += r
        End While
        Return True
    End Function

    Private Sub Enviar(datos As Byte())
        Dim pos As Integer = 0, id As Byte = 1
        Do
            Dim n As Integer = Math.Min(TAMANO_PAQUETE - 8, datos.Length - pos)
            Dim paquete(n + 7) As Byte
            paquete(0) = 4
            paquete(1) = CByte(If(pos + n >= datos.Length, 1, 0))
            paquete(2) = CByte((n + 8) >> 8) : paquete(3) = CByte((n + 8) And &HFF)
            paquete(6) = id
            Array.Copy(datos, pos, paquete, 8, n)
            flujo.Write(paquete, 0, paquete.Length)
            pos += n : id = CByte((id + 1) Mod 256)
        Loop While pos < datos.Length
    End Sub

    Private Sub Prelogin(w As BinaryWriter)
        ' VERSION, ENCRYPTION (2 = not supported, so no TLS), INSTOPT, MARS.
        Dim opciones As Byte() = {0, 1, 2, 4}
        Dim largos As Integer() = {6, 1, 1, 1}
        Dim desplazamiento As Integer = opciones.Length * 5 + 1
        For i As Integer = 0 To opciones.Length - 1
            w.Write(opciones(i))
            w.Write(CByte(desplazamiento >> 8)) : w.Write(CByte(desplazamiento And &HFF))
            w.Write(CByte(0)) : w.Write(CByte(largos(i)))
            desplazamiento += largos(i)
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Any login is accepted: the LOGIN7 packet, with its user, password and requested database, is
    ''' never read, where SQL Server checks the credentials and answers a failure with an error.
    ''' </summary>
    Private Sub Login(w As BinaryWriter)
        ' The database is always reported as the PostgreSQL one, whatever Initial Catalog the
        ' client asked for.
        Cambio(w, 1, pg.Database, "master")
        Dim cuerpo As New BinaryWriter(New MemoryStream)
        cuerpo.Write(CByte(7)) : cuerpo.Write(CByte(5)) : cuerpo.Write(COLACION) : cuerpo.Write(CByte(0))
        Ficha(w, &HE3, cuerpo)
        ' The packet size is always 4096, whatever size the client asked for at login.
        Cambio(w, 4, CStr(TAMANO_PAQUETE), CStr(TAMANO_PAQUETE))
        cuerpo = New BinaryWriter(New MemoryStream)
        cuerpo.Write(CByte(1)) : cuerpo.Write(New Byte() {&H74, 0, 0, 4})
        BTexto(cuerpo, "Microsoft SQL Server")
        cuerpo.Write(New Byte() {15, 0, 7, &HD0})
        Ficha(w, &HAD, cuerpo)
        Hecho(w, &HFD, 0, 0)
    End Sub

    Private Sub Cambio(w As BinaryWriter, tipo As Byte, nuevo As String, viejo As String)
        Dim cuerpo As New BinaryWriter(New MemoryStream)
        cuerpo.Write(tipo) : BTexto(cuerpo, nuevo) : BTexto(cuerpo, viejo)
        Ficha(w, &HE3, cuerpo)
    End Sub

    Private Shared Sub Ficha(w As BinaryWriter, ficha As Byte, cuerpo As BinaryWriter)
        Dim b As Byte() = CType(cuerpo.BaseStream, MemoryStream).ToArray()
        w.Write(ficha) : w.Write(CUShort(b.Length)) : w.Write(b)
    End Sub

    Private Shared Sub BTexto(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub Hecho(w As BinaryWriter, ficha As Byte, estado As Integer, cuenta As Long)
        w.Write(ficha) : w.Write(CUShort(estado)) : w.Write(CUShort(0)) : w.Write(cuenta)
    End Sub

    Private Shared Sub Falla(w As BinaryWriter, mensaje As String)
        Dim cuerpo As New BinaryWriter(New MemoryStream)
        cuerpo.Write(50000) : cuerpo.Write(CByte(1)) : cuerpo.Write(CByte(16))
        cuerpo.Write(CUShort(mensaje.Length)) : cuerpo.Write(Encoding.Unicode.GetBytes(mensaje))
        BTexto(cuerpo, "SqlServer") : BTexto(cuerpo, "") : cuerpo.Write(1)
        Ficha(w, &HAA, cuerpo)
    End Sub

    ''' <summary>Text batch: ALL_HEADERS, then the T-SQL text.</summary>
    Private Sub Lote(w As BinaryWriter, datos As Byte())
        Dim cabeceras As Integer = BitConverter.ToInt32(datos, 0)
        Dim sql As String = Encoding.Unicode.GetString(datos, cabeceras, datos.Length - cabeceras)
        If bitacora Then Console.Error.WriteLine("SQL: " & sql)
        Dim carga As Match = Regex.Match(sql, "^\s*insert\s+bulk\s+([^\s(]+)", RegexOptions.IgnoreCase)
        If carga.Success Then
            ' Only the table name of insert bulk is kept; any column list or WITH options after it
            ' are ignored, and the table is not checked until the rows arrive.
            tablaCarga = carga.Groups(1).Value.Replace("[", "").Replace("]", "")
            Hecho(w, &HFD, 0, 0)
            Return
        End If
        Dim procedimiento As Match = Regex.Match(sql, "^\s*(?:exec(?:ute)?\s+)?([\w.\[\]]+)\s*;?\s*$", RegexOptions.IgnoreCase)
        Try
            If procedimiento.Success AndAlso Not Regex.IsMatch(procedimiento.Groups(1).Value, "^(begin|commit|rollback)$", RegexOptions.IgnoreCase) Then
                Procedimiento_Pg(w, procedimiento.Groups(1).Value, New List(Of Object), &HFD)
                Hecho(w, &HFD, 0, 0)
            Else
                Using cmd As New NpgsqlCommand(Traducir(sql), pg)
                    Resultados(w, cmd, &HFD)
                End Using
                Hecho(w, &HFD, 0, 0)
            End If
        Catch ex As Exception
            Falla(w, ex.Message)
            Hecho(w, &HFD, 2, 0)
        End Try
    End Sub

    ''' <summary>The T-SQL that PostgreSQL lacks, rewritten the same way for every query.</summary>
    Friend Shared Function Traducir(sql As String) As String
        sql = Regex.Replace(sql, "\bN'", "'")
        sql = Regex.Replace(sql, "@@trancount", "0", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SET\s+FMTONLY\s+ON\s+(.*?)\s*SET\s+FMTONLY\s+OFF", "$1 limit 0;", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        sql = Regex.Replace(sql, "\bexec(?:ute)?\s+(?:[\w\[\]]*\.)*\[?(\w+)\]?\s*([^;]*)", "select * from $1($2)", RegexOptions.IgnoreCase)
        ' TOP is rewritten only when the whole text is a single select starting with it; a TOP
        ' anywhere else reaches PostgreSQL unchanged.
        sql = Regex.Replace(sql, "^\s*select\s+top\s+(\d+)\s+(.*?)\s*;?\s*$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        sql = Regex.Replace(sql, "\binformation_schema\.columns\b", "compat.columns", RegexOptions.IgnoreCase)
        Return sql
    End Function

    ''' <summary>RPC: a stored procedure by name, or sp_executesql (text with parameters).</summary>
    Private Sub Rpc(w As BinaryWriter, datos As Byte())
        Dim r As New Lector(datos)
        r.Pos = BitConverter.ToInt32(datos, 0)
        Dim largo As Integer = r.Corto()
        Dim nombre As String
        If largo = &HFFFF Then
            ' Of the procedures sent by number, only sp_executesql is understood; any other id,
            ' such as sp_prepare or sp_execute, leaves the name empty and the call fails.
            nombre = If(r.Corto() = 10, "sp_executesql", "")
        Else
            nombre = r.Texto(largo)
        End If
        r.Corto()
        Dim nombres As New List(Of String), valores As New List(Of Object)
        While r.Pos < datos.Length AndAlso datos(r.Pos) <> &H80 AndAlso datos(r.Pos) <> &HFF
            nombres.Add(r.Texto(r.UnByte()))
            ' The parameter's status flags are skipped, so output parameters are never sent back.
            r.UnByte()
            valores.Add(r.LeerValor(r.LeerTipo()))
        End While
        If bitacora Then Console.Error.WriteLine("RPC: " & nombre & " " & String.Join(", ", valores))
        Try
            If nombre = "sp_executesql" Then
                Using cmd As New NpgsqlCommand(Traducir(CStr(valores(0))), pg)
                    ' The declaration list in the second parameter is not used; values are bound
                    ' by their names and types as sent.
                    For i As Integer = 2 To valores.Count - 1
                        cmd.Parameters.AddWithValue(nombres(i).TrimStart("@"c), valores(i))
                    Next
                    Resultados(w, cmd, &HFF)
                End Using
            Else
                Procedimiento_Pg(w, nombre, valores, &HFF)
            End If
            ' The return status is always 0, where SQL Server returns the procedure's own RETURN
            ' value.
            w.Write(CByte(&H79)) : w.Write(0)
            Hecho(w, &HFE, 0, 0)
        Catch ex As Exception
            Falla(w, ex.Message)
            Hecho(w, &HFE, 2, 0)
        End Try
    End Sub

    ''' <summary>
    ''' A procedure is the PostgreSQL function of that name, called with the arguments in the order
    ''' sent. A function that returns refcursors gives one result set per cursor.
    ''' </summary>
    Private Sub Procedimiento_Pg(w As BinaryWriter, nombre As String, valores As List(Of Object), ficha As Byte)
        ' Parameter names are dropped and arguments are passed in the order sent, where SQL Server
        ' matches named RPC parameters by name.
        nombre = nombre.Replace("[", "").Replace("]", "")
        nombre = nombre.Substring(nombre.LastIndexOf("."c) + 1)
        Dim marcas As New List(Of String)
        For i As Integer = 0 To valores.Count - 1
            marcas.Add("@p" & i)
        Next
        Using tx As NpgsqlTransaction = pg.BeginTransaction()
            Try
                Dim cursores As New List(Of String)
                Using cmd As New NpgsqlCommand("select * from " & nombre & "(" & String.Join(", ", marcas) & ")", pg, tx)
                    For i As Integer = 0 To valores.Count - 1
                        cmd.Parameters.AddWithValue("p" & i, valores(i))
                    Next
                    Using lector As NpgsqlDataReader = cmd.ExecuteReader()
                        If lector.FieldCount = 1 AndAlso lector.GetDataTypeName(0) = "refcursor" Then
                            While lector.Read()
                                cursores.Add(lector.GetString(0))
                            End While
                        Else
                            Escribir(w, lector, ficha)
                        End If
                    End Using
                End Using
                For Each cursor As String In cursores
                    Using cmd As New NpgsqlCommand("fetch all from """ & cursor.Replace("""", """""") & """", pg, tx)
                        Resultados(w, cmd, ficha)
                    End Using
                Next
                tx.Commit()
            Catch
                tx.Rollback()
                Throw
            End Try
        End Using
    End Sub

    Private Sub Resultados(w As BinaryWriter, cmd As NpgsqlCommand, ficha As Byte)
        Using lector As NpgsqlDataReader = cmd.ExecuteReader()
            Escribir(w, lector, ficha)
        End Using
    End Sub

    ''' <summary>
    ''' Every result set as COLMETADATA, ROW and DONE (more to come); a statement without one as its
    ''' row count. The caller writes the final token.
    ''' </summary>
    Private Shared Sub Escribir(w As BinaryWriter, lector As NpgsqlDataReader, ficha As Byte)
        Dim conjuntos As Integer = 0
        Do
            If lector.FieldCount > 0 Then
                conjuntos += 1
                Dim filas As New List(Of Object())
                While lector.Read()
                    Dim fila(lector.FieldCount - 1) As Object
                    lector.GetValues(fila)
                    filas.Add(fila)
                End While
                Dim columnas As New List(Of Tipo)
                For i As Integer = 0 To lector.FieldCount - 1
                    columnas.Add(Describir(lector, i, filas))
                Next
                Metadatos(w, columnas)
                For Each fila As Object() In filas
                    w.Write(CByte(&HD1))
                    For i As Integer = 0 To fila.Length - 1
                        Valor(w, columnas(i), fila(i))
                    Next
                Next
                Hecho(w, ficha, &H11, filas.Count)
            End If
        Loop While lector.NextResult()
        If conjuntos = 0 Then Hecho(w, ficha, &H11, Math.Max(lector.RecordsAffected, 0))
    End Sub

    Private Shared Function Describir(lector As NpgsqlDataReader, i As Integer, filas As List(Of Object())) As Tipo
        Dim t As New Tipo With {.Nombre = lector.GetName(i)}
        Dim modificador As Match = Regex.Match(lector.GetDataTypeName(i), "\((\d+)(?:,\s*(\d+))?\)")
        Dim clase As Type = lector.GetFieldType(i)
        If clase Is GetType(Short) Then
            t.Id = &H26 : t.Largo = 2
        ElseIf clase Is GetType(Integer) Then
            t.Id = &H26 : t.Largo = 4
        ElseIf clase Is GetType(Long) Then
            t.Id = &H26 : t.Largo = 8
        ElseIf clase Is GetType(Boolean) Then
            t.Id = &H68 : t.Largo = 1
        ElseIf clase Is GetType(Double) OrElse clase Is GetType(Single) Then
            t.Id = &H6D : t.Largo = 8
        ElseIf clase Is GetType(DateTime) Then
            t.Id = &H6F : t.Largo = 8
        ElseIf clase Is GetType(Decimal) Then
            t.Id = &H6A : t.Largo = 17 : t.Precision = 38
            If modificador.Success Then
                t.Precision = CByte(modificador.Groups(1).Value)
                t.Escala = CByte(If(modificador.Groups(2).Success, modificador.Groups(2).Value, "0"))
            Else
                ' Without a declared scale, the largest scale among the fetched rows is used, so
                ' the reported scale can change with the data, unlike a SQL Server column's fixed
                ' declared scale.
                For Each fila As Object() In filas
                    If TypeOf fila(i) Is Decimal Then t.Escala = Math.Max(t.Escala, CByte((Decimal.GetBits(CDec(fila(i)))(3) >> 16) And &HFF))
                Next
            End If
        Else
            ' Every column type not matched above is sent as nvarchar carrying its ToString text,
            ' where SQL Server reports the column's own type.
            t.Id = &HE7 : t.Largo = 8000
            If modificador.Success AndAlso CInt(modificador.Groups(1).Value) <= 4000 Then t.Largo = 2 * CInt(modificador.Groups(1).Value)
        End If
        Return t
    End Function

    Private Shared Sub Metadatos(w As BinaryWriter, columnas As List(Of Tipo))
        w.Write(CByte(&H81)) : w.Write(CUShort(columnas.Count))
        For Each t As Tipo In columnas
            w.Write(0UI) : w.Write(CUShort(&H9)) : w.Write(t.Id)
            Select Case t.Id
                Case &H6A
                    w.Write(CByte(17)) : w.Write(t.Precision) : w.Write(t.Escala)
                Case &HE7
                    w.Write(CUShort(t.Largo)) : w.Write(COLACION)
                Case Else
                    w.Write(CByte(t.Largo))
            End Select
            BTexto(w, t.Nombre)
        Next
    End Sub

    Private Shared Sub Valor(w As BinaryWriter, t As Tipo, v As Object)
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If t.Id = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case t.Id
            Case &H26
                w.Write(CByte(t.Largo))
                If t.Largo = 2 Then w.Write(Convert.ToInt16(v)) Else If t.Largo = 4 Then w.Write(Convert.ToInt32(v)) Else w.Write(Convert.ToInt64(v))
            Case &H68
                w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case &H6D
                w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
            Case &H6F
                Dim d As DateTime = CDate(v)
                w.Write(CByte(8)) : w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case &H6A
                Dim d As Decimal = Math.Round(CDec(v), t.Escala, MidpointRounding.AwayFromZero)
                Dim magnitud As Byte() = New BigInteger(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, t.Escala)))).ToByteArray()
                Dim b(15) As Byte
                Array.Copy(magnitud, b, Math.Min(16, magnitud.Length))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b)
            Case Else
                Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v))
                w.Write(CUShort(b.Length)) : w.Write(b)
        End Select
    End Sub

    ''' <summary>SqlBulkCopy's rows: COLMETADATA, then ROWs, inserted into the table named by "insert bulk".</summary>
    Private Sub Carga(w As BinaryWriter, datos As Byte())
        Dim r As New Lector(datos)
        Dim columnas As New List(Of Tipo)
        Dim filas As New List(Of Object())
        While r.Pos < datos.Length
            Dim ficha As Byte = r.UnByte()
            If ficha = &H81 Then
                Dim cuantas As Integer = r.Corto()
                For i As Integer = 1 To cuantas
                    r.Entero() : r.Corto()
                    Dim t As Tipo = r.LeerTipo()
                    t.Nombre = r.Texto(r.UnByte())
                    columnas.Add(t)
                Next
            ElseIf ficha = &HD1 Then
                Dim fila(columnas.Count - 1) As Object
                For i As Integer = 0 To columnas.Count - 1
                    fila(i) = r.LeerValor(columnas(i))
                Next
                filas.Add(fila)
            Else
                Exit While
            End If
        End While
        Try
            Dim nombres As New List(Of String), marcas As New List(Of String)
            For i As Integer = 0 To columnas.Count - 1
                nombres.Add(columnas(i).Nombre) : marcas.Add("@p" & i)
            Next
            Using tx As NpgsqlTransaction = pg.BeginTransaction()
                For Each fila As Object() In filas
                    Using cmd As New NpgsqlCommand("insert into " & tablaCarga & " (" & String.Join(", ", nombres) & ") values (" & String.Join(", ", marcas) & ")", pg, tx)
                        For i As Integer = 0 To fila.Length - 1
                            cmd.Parameters.AddWithValue("p" & i, fila(i))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
            Hecho(w, &HFD, &H10, filas.Count)
        Catch ex As Exception
            Falla(w, ex.Message)
            Hecho(w, &HFD, 2, 0)
        End Try
    End Sub
End Class
