' Inserts and updates rows of the PRODUCTOSUCURSAL table and looks up the largest value of a
' column for one branch. Insertar and Actualizar share the class-level connection, command and
' transaction fields. Each call opens the connection through ser, begins a named transaction, runs
' its statement and then writes an audit record through the same command, so both commit or roll
' back together. A failure rolls back, shows the exception in a message box and returns False, and
' Finally always clears parameters and closes the connection.
Imports Funcion
Imports System.Data
Imports System.Data.SqlClient
Public Class Productosucursal
#Region "Instanciaciacion"
    Dim funcion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    Dim sqlc As SqlClient.SqlConnection
    Dim cmd As SqlClient.SqlCommand
    Dim myTrans As SqlClient.SqlTransaction
    Dim sql As String
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    'Variables que se ocupan para cargar el archivo de la tabla Producto
    Dim file As System.IO.FileStream
    Dim datos() As Byte
    Dim i As Integer
#End Region

    Public Sub New()
        cmd = New SqlClient.SqlCommand
        sqlc = New SqlClient.SqlConnection
    End Sub

#Region "INSERTAR"
    Public Function Insertar(ByVal codProducto As String, ByVal codSucursal As String, ByVal cantidad As String, ByVal stockInicial As String, ByVal ultimoInventario As String, _
                             ByVal ubicacion As String, ByVal fecgra As String, ByVal costoPPalcierre As String, ByVal cantidadimite As String, ByVal ultimocostoSuc As String, _
                             ByVal costoPPsuc As String, ByVal codUsuario As String, ByVal codEmpresa As String) As Boolean

        ' Empty arguments become the marker text "NULL", which ValorParametro later turns into
        ' DBNull, so a caller passing the literal "NULL" also stores a database null. codProducto
        ' is not converted, and fecgra is never used because FECGRA is set by GETDATE().
        If codSucursal = "" Then codSucursal = "NULL"
        If cantidad = "" Then cantidad = "NULL"
        If stockInicial = "" Then stockInicial = "NULL"
        If ultimoInventario = "" Then ultimoInventario = "NULL"
        If ubicacion = "" Then ubicacion = "NULL"
        If costoPPalcierre = "" Then costoPPalcierre = "NULL"
        If cantidadimite = "" Then cantidadimite = "NULL"
        If ultimocostoSuc = "" Then ultimocostoSuc = "NULL"
        If costoPPsuc = "" Then costoPPsuc = "NULL"

        ser.Abrir(sqlc)
        ' The transaction name is repeated in Rollback below, so both strings must match.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarProducto")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL ,CANTIDAD ,STOCKINICIAL ,ULTIMOINVENTARIO ,UBICACION ,FECGRA ,COSTOPPALCIERRE" & _
                  " ,CANTIDADLIMITE ,ULTIMOCOSTOSUC ,COSTOPPSUC ) " & _
                  "VALUES (@CODPRODUCTO, @CODSUCURSAL, @CANTIDAD,  @STOCKINICIAL," & "@ULTIMOINVENTARIO" & ", " & "@UBICACION" & ", GETDATE(),  " & _
                  "@COSTOPPALCIERRE, @CANTIDADLIMITE, @ULTIMOCOSTOSUC, @COSTOPPSUC) "

            ' OpenMode.Output overwrites LOCO.TXT in the temp folder on every call, and it
            ' receives only the statement text with placeholders, not the values.
            FileOpen(1, IO.Path.GetTempPath() & "LOCO.TXT", OpenMode.Output, OpenAccess.Write)
            WriteLine(1, sql)
            FileClose(1)
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@CODPRODUCTO", ValorParametro(codProducto))
            cmd.Parameters.AddWithValue("@CODSUCURSAL", ValorParametro(codSucursal))
            cmd.Parameters.AddWithValue("@CANTIDAD", ValorParametro(cantidad))
            cmd.Parameters.AddWithValue("@STOCKINICIAL", ValorParametro(stockInicial))
            cmd.Parameters.AddWithValue("@COSTOPPALCIERRE", ValorParametro(costoPPalcierre))
            cmd.Parameters.AddWithValue("@CANTIDADLIMITE", ValorParametro(cantidadimite))
            ' Only these two costs swap a comma for a period, so "12,5" is sent as "12.5". The
            ' marker "NULL" passes through unchanged.
            cmd.Parameters.AddWithValue("@ULTIMOCOSTOSUC", ValorParametro(ultimocostoSuc.Replace(",", ".")))
            cmd.Parameters.AddWithValue("@COSTOPPSUC", ValorParametro(costoPPsuc.Replace(",", ".")))
            cmd.Parameters.AddWithValue("@ULTIMOINVENTARIO", If(ultimoInventario = "NULL", CObj(DBNull.Value), ultimoInventario))
            cmd.Parameters.AddWithValue("@UBICACION", If(ubicacion = "NULL", CObj(DBNull.Value), ubicacion))
            ' The reader is closed at once because auditoria reuses this command on the same
            ' connection, and an open reader would block that.
            dr = cmd.ExecuteReader
            dr.Close()

            ' Passing cmd makes the audit insert run inside myTrans, so if it throws, the product
            ' row is rolled back too. Empty fields are logged as the text "NULL".
            auditoria.InsertarTabla("Migracion ProductoSucursal", "CodProducto : " & codProducto & " CodSucursal : " & codSucursal & " ", "Cantidad : " & cantidad & " StockInicial : " & stockInicial & " CostoPPalCierre =  " & costoPPalcierre & "  CantidadLimite :  " & cantidadimite & " UltimoCostoSucursal : " & ultimocostoSuc & " CostoPPsucursal : " & costoPPsuc & " ", 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarProducto")
            Catch ExRoll As Exception
                ' If the rollback itself fails while the transaction still has a connection, the
                ' method returns False without showing the message box.
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ' cmd is a field reused by later calls, so without this the next AddWithValue would
            ' add a second parameter with the same name.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Maps the "NULL" marker set by Insertar to DBNull.Value and passes any other string through
    ''' unchanged.
    ''' </summary>
    Private Function ValorParametro(ByVal valor As String) As Object
        If valor = "NULL" Then Return DBNull.Value
        Return valor
    End Function
#End Region

#Region "Actualizar"
    Public Function Actualizar(ByVal codProducto As Long, ByVal codSucursal As Long, _
                               ByVal ultimocostoSuc As String, _
                               ByVal costoPPsuc As String, ByVal codUsuario As String, ByVal codEmpresa As String) As Boolean

        ' These values are concatenated into the SQL text, so an empty cost becomes the SQL
        ' keyword NULL, for example "ULTIMOCOSTOSUC = NULL". Non-empty values must already be
        ' valid SQL numeric literals.
        If ultimocostoSuc = "" Then ultimocostoSuc = "NULL"
        If costoPPsuc = "" Then costoPPsuc = "NULL"
        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarProducto")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = " UPDATE PRODUCTOSUCURSAL SET FECGRA = GETDATE(), ULTIMOCOSTOSUC = " & ultimocostoSuc & " , COSTOPPSUC = " & costoPPsuc & _
            "  WHERE CODPRODUCTO = " & codProducto & " AND CODSUCURSAL = " & codSucursal & " "

            cmd.CommandText = sql
            ' The affected row count is not checked, so the method returns True even when no row
            ' matches the product and branch.
            cmd.ExecuteNonQuery()

            auditoria.InsertarTabla("Migracion ProductoSucursal", "CodProducto : " & codProducto & " CodSucursal : " & codSucursal & " ", "UltimoCostoSucursal : " & ultimocostoSuc & " CostoPPsucursal : " & costoPPsuc & " ", 0, 1, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarProducto")
            Catch ExRoll As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try

    End Function
#End Region

#Region "Conseguir el Codigo del Producto"
    ''' <summary>
    ''' Returns MAX(nombre_campo) over rows where campo_buscado equals variable_ingresada and
    ''' CODSUCURSAL equals var_sucursal. Column and table names are inserted as text, while the two
    ''' values are parameters, and a Nothing value becomes "".
    ''' </summary>
    Public Function GET_COD(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal var_sucursal As String) As Long
        ' ser, sqlc and cmd are replaced with new objects here. Later Insertar and Actualizar
        ' calls use these replacements and set the command's connection again.
        ser = New BD.ABD
        sqlc = ser.Abrir()
        sql = ""
        sql = "SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @VALOR AND CODSUCURSAL= @SUCURSAL "
        Try
            cmd = New SqlClient.SqlCommand(sql, sqlc)
            cmd.Parameters.AddWithValue("@VALOR", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@SUCURSAL", If(var_sucursal, ""))
            dr = cmd.ExecuteReader
            Try
                ' When no row matches, MAX still returns one row holding NULL, and converting
                ' DBNull to Long throws. The Catch below turns that into 0.
                dr.Read()
                GET_COD = dr("maximo")
            Catch
                GET_COD = 0
            Finally
                dr.Close()
            End Try

        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region
End Class
