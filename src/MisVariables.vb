Namespace Global.Variables
    ''' <summary>
    ''' Values shared across the program: the server host and the Access connection string.
    ''' </summary>
    Public Module MisVariables
        Public IPServer As String
        Public CadenaConexionAccess As String
    End Module
End Namespace
