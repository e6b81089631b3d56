''' <summary>
''' Form that appends numbers from one DataTable column to TextBox1.
''' </summary>
Public Class RPES

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub RPES_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Public Sub Carga_RPES(ByVal dt As DataTable, ByVal campo As String)

        For ind As Short = 0 To dt.Rows.Count - 1
            ' CLng rounds decimals, and it throws on DBNull or non-numeric values.
            Me.TextBox1.Text = Me.TextBox1.Text + vbNewLine + CStr(CLng(dt.Rows(ind)(campo)))
        Next

        Me.TextBox1.Refresh()

    End Sub

End Class
