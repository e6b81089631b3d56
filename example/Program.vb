''' <summary>
''' Does what SIAE does: builds the dialog named by the first argument (kardex, alumnos or grupos)
''' with SIAE's constructor (connection string, user, entity key) and runs it. The second argument,
''' when given, is the connection string.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim cadena_conexion As String = If(args.Length > 1, args(1), "Data Source=localhost,14330;Initial Catalog=importardui;User ID=siae;Password=siae")
        Dim dialogo As Form
        Select Case If(args.Length > 0, args(0), "kardex")
            Case "alumnos"
                dialogo = New Importar_DUI_Service.FImportar_Alumnos_DUI(cadena_conexion, "SIAE", "019")
            Case "grupos"
                dialogo = New Importar_DUI_Service.FImportar_Grupos_DUI(cadena_conexion, "SIAE", "019")
            Case Else
                dialogo = New Importar_DUI_Service.FSeleccionaIndividual_Todos(cadena_conexion, "SIAE", "019")
        End Select
        Application.Run(dialogo)
    End Sub
End Module
