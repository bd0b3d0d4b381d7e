Namespace Global.BD
    ''' <summary>
    ''' Opens and closes the connections to the database whose SqlClient connection string the
    ''' setting BD_CONEXION (an environment variable) holds.
    ''' </summary>
    Public Class ABD
        Public Sub Abrir(ByVal sqlc As SqlConnection)
            sqlc.ConnectionString = Environment.GetEnvironmentVariable("BD_CONEXION")
            sqlc.Open()
        End Sub

        Public Function Abrir() As SqlConnection
            Dim sqlc As New SqlConnection
            Abrir(sqlc)
            Return sqlc
        End Function

        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
