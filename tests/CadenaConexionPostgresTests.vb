''' <summary>
''' Tests that CadenaConexionPostgres builds connection strings: cargacadenaacces writes a Jet OLE
''' DB string into the shared MisVariables.CadenaConexionAccess, which the first test reads back,
''' and ToString builds a PostgreSQL string.
''' </summary>
Public Class CadenaConexionPostgresTests

    <Fact>
    Public Sub CargacadenaaccesSetsTheJetStringThatAbrirBaseOpens()
        Dim cadena As New CadenaConexionPostgres With {.DataBaseAcces = "C:\datos\base.mdb"}
        cadena.cargacadenaacces()
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\datos\base.mdb; User Id=admin;Password=;", MisVariables.CadenaConexionAccess)
    End Sub

    <Fact>
    Public Sub ToStringJoinsHostPasswordAndBaseWithFixedPortAndUser()
        Dim cadena As New CadenaConexionPostgres With {.HostPostgres = "servidor", .PassPostgres = "clave", .DataBasePostgres = "7"}
        ' Only host, password and database come from the properties; the port 5432 and user
        ' postgres are fixed in the expected string.
        Assert.Equal("Server=servidor;Port=5432;User Id=postgres;Password=clave;Database=7;", cadena.ToString())
    End Sub
End Class
