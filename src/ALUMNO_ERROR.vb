' Holds one record of a numeric unique key, subject key, group key and message, all set together
' by the constructor.
Imports System.Data.SqlClient
Public Structure ALUMNO_ERROR

    Friend clave_unica As Long
    Friend clave_materia As String
    Friend clave_grupo As String
    Friend msg As String

    ''' <summary>
    ''' Copies each argument unchecked into its field, so null strings stay null.
    ''' </summary>
    Friend Sub New(ByVal cve_unica As Long, ByVal cve_materia As String, ByVal cve_grupo As String, ByVal msg1 As String)
        clave_unica = cve_unica : clave_materia = cve_materia
        clave_grupo = cve_grupo
        msg = msg1
    End Sub

End Structure
