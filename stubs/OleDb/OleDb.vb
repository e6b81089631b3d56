' Stand-in for the Visual FoxPro OLE DB provider (see README): a Windows COM DLL that Mono cannot
' load. Declares, in System.Data.OleDb, only what the import dialogs call; Fill reads the DBF file
' named by the connection's Data Source (dBASE/FoxPro layout, code page 1252) into a DataTable with
' the types that the provider gives: C String, N and F Decimal, D DateTime, L Boolean.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly cadena As String
        Private estado As ConnectionState = ConnectionState.Closed

        Public Sub New(ByVal connectionString As String)
            cadena = connectionString
        End Sub

        ''' <summary>The file named by Data Source, with or without quotes.</summary>
        Friend ReadOnly Property Archivo As String
            Get
                Return Regex.Match(cadena, "Data Source\s*=\s*""?([^"";]*)", RegexOptions.IgnoreCase).Groups(1).Value
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return estado
            End Get
        End Property

        Public Sub Open()
            ' Only checks that the file exists; the library opens the source through the provider
            ' named in the connection string.
            If Not File.Exists(Archivo) Then Throw New FileNotFoundException("No se encontró el archivo", Archivo)
            estado = ConnectionState.Open
        End Sub

        Public Sub Close()
            estado = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandType As CommandType
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly conexion As OleDbConnection

        Public ReadOnly Property SelectCommand As New OleDbCommand

        ''' <summary>
        ''' tabla is ignored and Fill reads the whole file, where the library runs this select text
        ''' through the provider.
        ''' </summary>
        Public Sub New(ByVal tabla As String, ByVal conexion As OleDbConnection)
            Me.conexion = conexion
        End Sub

        Public Function Fill(ByVal dt As DataTable) As Integer
            Dim datos As Byte() = File.ReadAllBytes(conexion.Archivo)
            Dim texto As Encoding = Encoding.GetEncoding(1252)
            Dim registros As Integer = BitConverter.ToInt32(datos, 4)
            Dim inicio As Integer = BitConverter.ToUInt16(datos, 8)
            Dim largo As Integer = BitConverter.ToUInt16(datos, 10)
            Dim tipos As New List(Of Char), anchos As New List(Of Integer)
            Dim pos As Integer = 32
            While datos(pos) <> &HD
                Dim nombre As String = Encoding.ASCII.GetString(datos, pos, 11).TrimEnd(ChrW(0), " "c)
                Dim tipo As Char = ChrW(datos(pos + 11))
                tipos.Add(tipo) : anchos.Add(datos(pos + 16))
                dt.Columns.Add(nombre, If(tipo = "N"c OrElse tipo = "F"c, GetType(Decimal), If(tipo = "D"c, GetType(DateTime), If(tipo = "L"c, GetType(Boolean), GetType(String)))))
                pos += 32
            End While
            For r As Integer = 0 To registros - 1
                Dim p As Integer = inicio + r * largo
                If datos(p) = AscW("*"c) Then Continue For
                p += 1
                Dim fila As DataRow = dt.NewRow()
                For c As Integer = 0 To tipos.Count - 1
                    Dim valor As String = texto.GetString(datos, p, anchos(c))
                    p += anchos(c)
                    Select Case tipos(c)
                        Case "N"c, "F"c
                            If valor.Trim <> "" Then fila(c) = Decimal.Parse(valor.Trim, Globalization.CultureInfo.InvariantCulture)
                        Case "D"c
                            If valor.Trim <> "" Then fila(c) = DateTime.ParseExact(valor, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                        Case "L"c
                            If "TtYy".Contains(valor) Then fila(c) = True Else If "FfNn".Contains(valor) Then fila(c) = False
                        Case Else
                            fila(c) = valor
                    End Select
                Next
                dt.Rows.Add(fila)
            Next
            ' The table's total row count, where the library returns only the rows this call
            ' added.
            Return dt.Rows.Count
        End Function
    End Class

End Namespace
