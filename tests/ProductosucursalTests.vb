' The jobs against the SQL Server stand-in of stubs/, started here on a free port.
Public Class ProductosucursalTests
    Private Shared ReadOnly Conexion As String = "Data Source=127.0.0.1," &
        SqlServerStandIn.Servidor.Iniciar(0, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) & ";User ID=sa;Password=sa"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own Productosucursal.
    ''' </summary>
    Private ReadOnly ps As New Productosucursal

    Public Sub New()
        ' ABD reads BD_CONEXION each time it opens a connection, so this must be set before any
        ' job or the rollback test connects.
        Environment.SetEnvironmentVariable("BD_CONEXION", Conexion)
    End Sub

    ' Runs SQL and returns the first row's values, or Nothing when there is none.
    Private Shared Function Fila(ByVal sql As String) As Object()
        Using c As New SqlConnection(Conexion)
            c.Open()
            Dim r = New SqlCommand(sql, c).ExecuteReader()
            ' Setup INSERTs also run through here: Read finds no row and Nothing comes back.
            If Not r.Read() Then Return Nothing
            Dim valores(r.FieldCount - 1) As Object
            r.GetValues(valores)
            Return valores
        End Using
    End Function

    <Fact>
    Public Sub Insertar_escribe_la_fila_y_su_auditoria()
        Assert.True(ps.Insertar("101", "1", "10", "8", "2026-01-31", "A-1", "", "5.5", "2", "7", "6", "ADMIN", "1"))
        Assert.Equal(New Object() {"10", "8", "2026-01-31 00:00:00.000", "A-1", "5.5", "2", "7", "6"},
                     Fila("SELECT CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, UBICACION, COSTOPPALCIERRE, CANTIDADLIMITE, ULTIMOCOSTOSUC, COSTOPPSUC " &
                          "FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 101 AND CODSUCURSAL = 1 AND FECGRA IS NOT NULL"))
        ' The audit key takes the form "CodProducto : 101 CodSucursal : 1 ", with a trailing
        ' space.
        Assert.NotNull(Fila("SELECT 1 FROM AUDITORIA WHERE CLAVE = 'CodProducto : 101 CodSucursal : 1 ' AND INSERTAR = 1 AND MODIFICAR = 0"))
    End Sub

    <Fact>
    Public Sub Actualizar_cambia_los_costos_y_FECGRA_y_audita()
        ' An old FECGRA is seeded so the check below can prove that Actualizar moved it forward.
        Fila("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, FECGRA) VALUES (201, 2, '2000-01-01')")
        Assert.True(ps.Actualizar(201, 2, "12.5", "11", "ADMIN", "1"))
        Assert.Equal(New Object() {"12.5", "11"}, Fila("SELECT ULTIMOCOSTOSUC, COSTOPPSUC FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 201 AND FECGRA > '2000-01-01'"))
        ' COUNT(*) also comes back as the string "1".
        Assert.Equal("1", Fila("SELECT COUNT(*) FROM AUDITORIA WHERE CLAVE = 'CodProducto : 201 CodSucursal : 2 ' AND MODIFICAR = 1 AND INSERTAR = 0")(0))
    End Sub

    <Fact>
    Public Sub GET_COD_da_el_mayor_valor_de_la_sucursal()
        ' Products 3 and 7 match UBICACION X in branch 5, and product 9 is in branch 6, so the
        ' expected maximum is 7, not 9.
        Fila("INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, UBICACION) VALUES (3, 5, 'X'), (7, 5, 'X'), (9, 6, 'X')")
        Assert.Equal(7L, ps.GET_COD("CODPRODUCTO", "PRODUCTOSUCURSAL", "UBICACION", "X", "5"))
    End Sub

    <Fact>
    Public Sub GET_COD_da_0_sin_filas()
        Assert.Equal(0L, ps.GET_COD("CODPRODUCTO", "PRODUCTOSUCURSAL", "UBICACION", "NINGUNA", "5"))
    End Sub

    <Fact>
    Public Sub Los_campos_en_blanco_se_guardan_como_NULL()
        Assert.True(ps.Insertar("102", "1", "", "", "", "", "", "", "", "7", "6", "ADMIN", "1"))
        ' Blank costs here overwrite the 7 and 6 inserted just above with NULL.
        Assert.True(ps.Actualizar(102, 1, "", "", "ADMIN", "1"))
        Assert.All(Fila("SELECT CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, UBICACION, COSTOPPALCIERRE, CANTIDADLIMITE, ULTIMOCOSTOSUC, COSTOPPSUC " &
                        "FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 102"), Sub(v) Assert.IsType(Of DBNull)(v))
    End Sub

    <Fact>
    Public Sub Las_comas_de_los_costos_se_envian_como_puntos()
        Assert.True(ps.Insertar("103", "1", "1", "1", "", "", "", "", "", "1234,50", "99,9", "ADMIN", "1"))
        ' 1234,50 is stored as the number 1234.5 and read back in invariant format, so the
        ' trailing zero is dropped.
        Assert.Equal(New Object() {"1234.5", "99.9"}, Fila("SELECT ULTIMOCOSTOSUC, COSTOPPSUC FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 103"))
    End Sub

    ' Insertar's error path: the audit row goes through the job's transaction, so a change that
    ' fails there (a product and branch inserted twice) rolls it back too.
    <Fact>
    Public Sub La_auditoria_se_deshace_con_la_transaccion()
        Dim alta = "INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL) VALUES (301, 3)"
        Dim c = New BD.ABD().Abrir()
        ' Rollback below names this same transaction.
        Dim cmd As New SqlCommand(alta, c, c.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarProducto"))
        cmd.ExecuteNonQuery()
        Call New SentAuditoria.Auditoria().InsertarTabla("Prueba", "301", "", 1, 0, 0, "ADMIN", "1", cmd)
        ' InsertarTabla replaced both the text and the parameters, so the duplicate insert is set
        ' again.
        cmd.CommandText = alta
        Assert.Throws(Of SqlException)(Sub() cmd.ExecuteNonQuery())
        cmd.Transaction.Rollback("InsertarProducto")
        Call New BD.ABD().Cerrar(c)
        Assert.Null(Fila("SELECT 1 FROM AUDITORIA WHERE CLAVE = '301'"))
    End Sub
End Class
