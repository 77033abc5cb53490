''' <summary>
''' Runs OLE DB queries against the Access database named by the connection string that MisVariables
''' holds. Each query method opens its own connection through AbrirBase on a new instance and closes
''' it afterwards. Failures are reported as False or Nothing instead of exceptions.
''' </summary>
Public Class Cls_Conexion
    Public conAcc As New OleDb.OleDbConnection
    Public DaAcc As OleDb.OleDbDataAdapter

    Function AbrirBase() As OleDb.OleDbConnection
        Try
            conAcc = New OleDb.OleDbConnection(MisVariables.CadenaConexionAccess)
            conAcc.Open()
            Return conAcc
        Catch ex As Exception
            ' Any failure to open, including an unset connection string, yields Nothing.
            Return Nothing
        End Try
    End Function


    Function Retornaboolean(ByVal SQL As String) As Boolean
        Try
            Dim Rst As Object
            Dim connection As OleDb.OleDbConnection = Nothing
            Try
                connection = (New Cls_Conexion()).AbrirBase()
                Dim cmd = connection.CreateCommand()
                cmd.CommandText = SQL
                Rst = cmd.ExecuteScalar()
                ' Only a DBNull in the first column of the first row yields False, and any other
                ' scalar counts as True.
                If Rst Is DBNull.Value Then
                    Return False
                End If
                Return True
            Catch ex As Exception
                Return False
            Finally
                ' When AbrirBase returned Nothing, Close throws here, and the outer Try converts
                ' that into False.
                connection.Close()
            End Try

        Catch ex As Exception
            Return False
        End Try
    End Function


    Function Dsacces(ByVal SQL As String, ByVal tabla As String) As DataSet
        Dim DsEmp As New DataSet
        Dim connection As OleDb.OleDbConnection = Nothing
        Dim DataAdappt As OleDb.OleDbDataAdapter
        Dim BDD As New Cls_Conexion()

        Try
            connection = BDD.AbrirBase()
            DataAdappt = New OleDb.OleDbDataAdapter(SQL, connection)
            DataAdappt.Fill(DsEmp, tabla)
            connection.Close()
            Return DsEmp
        Catch ex As Exception
            If connection IsNot Nothing Then connection.Close()
            Return Nothing
        End Try
    End Function
End Class
