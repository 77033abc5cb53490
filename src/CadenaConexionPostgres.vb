''' <summary>
''' Builds connection strings for two back ends. ToString assembles a PostgreSQL key-value string
''' from the host, password and database that callers set. cargacadenaacces writes a Jet OLE DB
''' string for the Access file path into the shared MisVariables field, which Cls_Conexion reads
''' when it opens a connection.
''' </summary>
Public Class CadenaConexionPostgres

    Private m_DataBasePostgres As String = ""
    Private m_HostPostgres As String = ""
    Private m_PassPostgres As String = ""
    ''' <summary>
    ''' Port and user are fixed defaults with no setters, so every string ToString produces uses
    ''' them.
    ''' </summary>
    Private PortPostgres As String = "5432"
    Private UserPostgres As String = "postgres"
    Public DataBaseAcces As String

    Public Property DataBasePostgres() As String
        Get
            Return m_DataBasePostgres
        End Get
        Set(ByVal Value As String)
            m_DataBasePostgres = Value
        End Set
    End Property

    Public Property HostPostgres() As String
        Get
            Return m_HostPostgres
        End Get
        Set(ByVal Value As String)
            m_HostPostgres = Value
        End Set
    End Property
    Public Property PassPostgres() As String
        Get
            Return m_PassPostgres
        End Get
        Set(ByVal Value As String)
            m_PassPostgres = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return "Server=" & HostPostgres & ";Port=" & PortPostgres & ";User Id=" & UserPostgres & ";Password=" & PassPostgres & ";Database=" & DataBasePostgres & ";"
    End Function
    Public Sub cargacadenaacces()
        ' Must run before any Cls_Conexion query, because AbrirBase reads the field this assigns.
        MisVariables.CadenaConexionAccess = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DataBaseAcces & "; User Id=admin;Password=;"
    End Sub
End Class
