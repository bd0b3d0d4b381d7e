Namespace Global.SentAuditoria
    ''' <summary>
    ''' Holds no state of its own; each call uses the caller's open command, and with it that
    ''' command's connection and transaction.
    ''' </summary>
    Public Class Auditoria
        ''' <summary>Writes one audit row through the command it is handed, in its transaction.</summary>
        Public Sub InsertarTabla(ByVal tabla As String, ByVal clave As String, ByVal detalle As String, ByVal insertar As Integer, ByVal modificar As Integer, _
                                 ByVal eliminar As Integer, ByVal codUsuario As String, ByVal codEmpresa As String, ByVal cmd As SqlCommand)
            ' Clears whatever parameters the caller's last statement left, so one command can be
            ' reused; the caller must set CommandText again afterwards.
            cmd.Parameters.Clear()
            ' FECHA is filled in by the database's GETDATE().
            cmd.CommandText = "INSERT INTO AUDITORIA (TABLA, CLAVE, DETALLE, INSERTAR, MODIFICAR, ELIMINAR, CODUSUARIO, CODEMPRESA, FECHA) " & _
                              "VALUES (@TABLA, @CLAVE, @DETALLE, @INSERTAR, @MODIFICAR, @ELIMINAR, @CODUSUARIO, @CODEMPRESA, GETDATE())"
            cmd.Parameters.AddWithValue("@TABLA", tabla)
            cmd.Parameters.AddWithValue("@CLAVE", clave)
            cmd.Parameters.AddWithValue("@DETALLE", detalle)
            ' The tests pass 1, 0, 0 for inserts and 0, 1, 0 for updates.
            cmd.Parameters.AddWithValue("@INSERTAR", insertar)
            cmd.Parameters.AddWithValue("@MODIFICAR", modificar)
            cmd.Parameters.AddWithValue("@ELIMINAR", eliminar)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
