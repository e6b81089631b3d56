' Stand-in for the DUI web service (see README): an HTTP server on localhost that answers
' GET /kardex?entidad=&clave_unica=&ciclo= with the matching records of the CSV file given at its
' start (a header line with the kardex DBF fields, then one record a line), read anew on each
' request. No record: 404 with the service's message.
Imports System.IO
Imports System.Net
Imports System.Text

Module Program
    Sub Main(args As String())
        Dim puerto As String = If(args.Length > 0, args(0), "5081")
        Dim archivo As String = If(args.Length > 1, args(1), "kardex.csv")
        Dim escucha As New HttpListener()
        escucha.Prefixes.Add("http://localhost:" & puerto & "/")
        escucha.Start()
        Console.WriteLine("DUI en http://localhost:" & puerto & "/ con " & archivo)
        Do
            Dim contexto As HttpListenerContext = escucha.GetContext()
            Dim consulta = contexto.Request.QueryString
            Dim lineas As String() = File.ReadAllLines(archivo, Encoding.UTF8)
            Dim campos As New List(Of String)(lineas(0).Split(","c))
            Dim respuesta As New StringBuilder(lineas(0) & vbLf)
            Dim encontrados As Integer = 0
            For Each linea As String In lineas.Skip(1)
                Dim valores As String() = linea.Split(","c)
                If valores.Length <> campos.Count Then Continue For
                If Coincide(valores(campos.IndexOf("cve_unica")), consulta("clave_unica")) AndAlso
                   Coincide(valores(campos.IndexOf("cve_ent")), consulta("entidad")) AndAlso
                   Coincide(valores(campos.IndexOf("cic_esc")), consulta("ciclo")) Then
                    respuesta.Append(linea & vbLf)
                    encontrados += 1
                End If
            Next
            Dim texto As String = respuesta.ToString()
            If encontrados = 0 Then
                contexto.Response.StatusCode = 404
                texto = "No se encontraron registros de kardex para la clave unica " & consulta("clave_unica")
            End If
            Dim b As Byte() = Encoding.UTF8.GetBytes(texto)
            contexto.Response.ContentType = "text/csv; charset=utf-8"
            contexto.Response.OutputStream.Write(b, 0, b.Length)
            contexto.Response.Close()
        Loop
    End Sub

    ''' <summary>An empty filter takes every value; keys compare as numbers when both are numbers.</summary>
    Private Function Coincide(valor As String, filtro As String) As Boolean
        If String.IsNullOrWhiteSpace(filtro) Then Return True
        Dim a, b As Long
        If Long.TryParse(valor, a) AndAlso Long.TryParse(filtro, b) Then Return a = b
        Return valor.Trim() = filtro.Trim()
    End Function
End Module
