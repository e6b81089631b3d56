''' <summary>
''' Helper routines that query SQL Server over a caller-supplied connection, opening and closing it
''' themselves and showing any exception in a message box instead of rethrowing. One routine lists
''' Kardex_DUI cycle and period pairs that are missing from CiclosEscolares. Another reads a table's
''' column metadata. Others turn a DataTable's columns into CAMPOS entries, compare type names
''' between the two databases, and report the CAMPOS entries flagged through falto.
''' </summary>
Module MComun

    ''' <summary>
    ''' falto codes a mismatch for the report: 1 means the column is missing, 2 a different type, 3
    ''' a shorter length.
    ''' </summary>
    Public Structure CAMPOS
        Public nombre, tipo, longitud As String
        Public falto As Short
        Sub New(ByVal nombre As String, ByVal tipo As String, _
                ByVal longitud As String, ByVal falto As Short)
            Me.nombre = nombre
            Me.tipo = tipo
            Me.longitud = longitud
            Me.falto = falto
        End Sub
    End Structure

    Public Function Verificar_Ciclos_Existentes_TE(ByVal sqlconexion As SqlClient.SqlConnection) As String

        ' Pairs are matched by joining cycle and period with a hyphen, so cycle "A" with Per_imp
        ' "1" counts as registered only if CiclosEscolares holds "A" with periodo "1".
        Dim DA As New SqlClient.SqlDataAdapter(" select distinct clave_ciclo_escolar ,  Per_imp  " & _
                                               " from Kardex_DUI where  clave_ciclo_escolar + '-' + Per_imp not in " & _
                                               " (select distinct clave_ciclo_escolar + '-' + periodo from CiclosEscolares)", sqlconexion)
        Dim DT As New DataTable, msg As String = ""

        DA.SelectCommand.CommandType = CommandType.Text

        Try
            ' The caller must pass the connection closed, because Open throws on an open one; that
            ' error would be caught and shown.
            sqlconexion.Open()
            DA.Fill(DT)
            sqlconexion.Close()

            ' The result holds one line per unregistered cycle and period, or an empty string when
            ' all exist or the query fails.
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then

                For ind As Short = 0 To DT.Rows.Count - 1
                    If msg = "" Then
                        msg = DT.Rows(ind)(0) & " " & DT.Rows(ind)(1)
                    Else
                        msg += vbNewLine & DT.Rows(ind)(0) & " " & DT.Rows(ind)(1)
                    End If
                Next
            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' This second close covers the path where Fill threw after Open succeeded.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        Return msg

    End Function

    ''' <summary>
    ''' Returns the table's columns in ordinal order, with the name matched case-insensitively.
    ''' Returns Nothing when no columns are found or the query fails.
    ''' </summary>
    Public Function ObtenerColumnas_Tabla_SQL(ByVal tabla As String, ByRef sqlconexion As SqlClient.SqlConnection) As DataTable

        Dim strsql As String = _
            " SELECT c.column_name AS columna, c.data_type as tipo, " & _
            " c.is_nullable AS nullable, C.CHARACTER_MAXIMUM_LENGTH as longitud " & _
            " FROM information_schema.columns c" & _
            " LEFT JOIN information_schema.COLUMNS e ON " & _
            " c.table_catalog = e.TABLE_CATALOG " & _
            " AND c.table_schema = e.TABLE_SCHEMA " & _
            " AND " & _
            " c.table_name = e.TABLE_NAME " & _
            " AND 'TABLA' = e.DATA_TYPE  " & _
            " WHERE UPPER(c.table_name) = upper( @tabla ) " & _
            " ORDER BY c.ordinal_position"

        Dim DT As DataTable = Nothing

        Dim DA As New SqlClient.SqlDataAdapter(strsql, sqlconexion)
        DA.SelectCommand.CommandType = CommandType.Text
        ' A null table name is sent as DBNull. The comparison then matches no rows, so the
        ' function returns Nothing.
        DA.SelectCommand.Parameters.AddWithValue("@tabla", If(tabla, CObj(DBNull.Value)))

        Try
            sqlconexion.Open()
            DT = New DataTable
            DA.Fill(DT)
            sqlconexion.Close()
            If DT.Rows.Count > 0 Then Return DT
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "ERROR", Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        Return Nothing

    End Function

    ''' <summary>
    ''' Makes one CAMPOS per column, not per row, with the .NET type name such as "String" as tipo.
    ''' Longitud becomes "0" and falto 0. A table with no rows yields an empty list even if it has
    ''' columns.
    ''' </summary>
    Public Function ConstruirlCamposDBF(ByVal DT As DataTable) As ArrayList

        Dim lcampos As New ArrayList

        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            For ind As Short = 0 To DT.Columns.Count - 1
                lcampos.Add(New CAMPOS(DT.Columns(ind).ColumnName, _
                                       DT.Columns(ind).DataType.Name, 0, 0))
            Next
        End If

        Return lcampos

    End Function

    ''' <summary>
    ''' The comparison ignores case, and only the listed pairs count; for example, ("DateTime",
    ''' "datetime") returns False.
    ''' </summary>
    Public Function RegularizaTipo(ByVal tipoDBF As String, ByVal tipoSQL As String) As Boolean
        'pARA qUE ME DIGA SI ES COMPATIBLE LOS TIPOS DE DATO ENTRE DOS BD

        If (tipoDBF.ToLower = "string" OrElse tipoDBF.ToLower = "boolean") _
            AndAlso (tipoSQL.ToLower = "char" OrElse tipoSQL.ToLower = "varchar") Then
            Return True
        ElseIf tipoDBF.ToLower = "decimal" AndAlso tipoSQL.ToLower = "decimal" Then
            Return True
        ElseIf tipoDBF.ToLower = "datetime" AndAlso tipoSQL.ToLower = "smalldatetime" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub MuestraCamposFaltantes(ByVal lCampos As ArrayList)

        Dim msg As String = "", campo As CAMPOS, simbolo As String = ""

        For ind As Short = 0 To lCampos.Count - 1
            ' The list must hold CAMPOS values, since each Object item is converted to that
            ' structure.
            campo = lCampos.Item(ind)
            If campo.falto = 1 Then
                simbolo = "Columna: " & campo.nombre & " no existe"
            ElseIf campo.falto = 2 Then
                simbolo = "Tipo de Dato: " & campo.tipo & " es diferente"
            ElseIf campo.falto = 3 Then
                simbolo = "Longitud: " & campo.longitud & " es menor"
            End If
            If msg = "" Then
                ' The header goes before the first entry, so any non-empty list produces a message
                ' box.
                msg = "Verificar los siguientes datos de la tabla.- " & vbNewLine & vbNewLine & simbolo & vbNewLine
            Else
                msg += simbolo & vbNewLine
            End If
        Next
        If msg <> "" Then MessageBox.Show(msg, "ERROR", Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Sub

End Module
