' A stand-in for SQL Server, for runs and tests on machines where SQL Server can't run. It speaks
' just enough TDS for System.Data.SqlClient (pre-login, LOGIN7, SQL batches, RPC sp_executesql,
' begin/commit/rollback) and runs the SQL for real on SQLite, in one database made from the schema
' file at start. Every result column is sent as nvarchar. Usage: SqlServerStandIn.exe PORT SCHEMA
Public Module Servidor
    Private archivo As String

    Sub Main(ByVal args As String())
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Iniciar(CInt(args(0)), args(1)))
        Threading.Thread.Sleep(-1)
    End Sub

    ''' <summary>Makes the database from the schema, serves it in the background on the loopback
    ''' port (0: a free one) and returns the port.</summary>
    Public Function Iniciar(ByVal puerto As Integer, ByVal esquema As String) As Integer
        SqliteFunction.RegisterFunction(GetType(GetDate))
        archivo = "Data Source=" & Path.GetTempFileName()
        Using db As New SqliteConnection(archivo), c As New SqliteCommand(File.ReadAllText(esquema), db)
            db.Open()
            c.ExecuteNonQuery()
        End Using
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Task.Factory.StartNew(Sub()
                                  Do
                                      Dim cliente = oyente.AcceptTcpClient()
                                      Task.Factory.StartNew(Sub() Atender(cliente), TaskCreationOptions.LongRunning)
                                  Loop
                              End Sub, TaskCreationOptions.LongRunning)
        Return CType(oyente.LocalEndpoint, IPEndPoint).Port
    End Function

    ' One client connection, with its own SQLite connection and so its own transaction; it ends
    ' when the client goes.
    Private Sub Atender(ByVal cliente As TcpClient)
        Using red As New BinaryReader(cliente.GetStream()), db As New SqliteConnection(archivo)
            db.Open()
            Do
                Dim tipo As Byte
                Dim l As New BinaryReader(New MemoryStream(Leer(red, tipo)), Encoding.Unicode)
                Dim w As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                Dim c = db.CreateCommand()
                Select Case tipo
                    Case &H12 ' pre-login: version 11, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: collation, LOGINACK of TDS 7.4, DONE
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 11, 0, 0, 0})
                        Done(w, 0, 0)
                    Case 1 ' SQL batch
                        l.ReadBytes(l.ReadInt32() - 4)
                        c.CommandText = New String(l.ReadChars(CInt(l.BaseStream.Length - l.BaseStream.Position) \ 2))
                        Responder(w, c)
                    Case 3 ' RPC sp_executesql: statement, declaration, then named parameters
                        l.ReadBytes(l.ReadInt32() - 4 + 6)
                        Dim n = 0
                        While l.BaseStream.Position < l.BaseStream.Length
                            Dim nombre = New String(l.ReadChars(l.ReadByte()))
                            Dim valor As Object = DBNull.Value
                            If l.ReadBytes(2)(1) = &H26 Then ' status, type
                                Dim largo = l.ReadBytes(2)(1)
                                If largo > 0 Then valor = If(largo = 4, l.ReadInt32(), l.ReadInt64())
                            Else ' nvarchar: max length, collation, length
                                Dim largo = BitConverter.ToUInt16(l.ReadBytes(9), 7)
                                If largo <> &HFFFF Then valor = New String(l.ReadChars(largo \ 2))
                            End If
                            If n = 0 Then c.CommandText = valor
                            If n > 1 Then c.Parameters.AddWithValue(nombre, valor)
                            n += 1
                        End While
                        Responder(w, c)
                    Case &HE ' transaction manager: begin 5, commit 7, rollback 8
                        l.ReadBytes(l.ReadInt32() - 4)
                        Dim pedido = l.ReadUInt16()
                        c.CommandText = If(pedido = 5, "BEGIN", If(pedido = 7, "COMMIT", "ROLLBACK"))
                        c.ExecuteNonQuery()
                        ' ENVCHANGE 8, 9 or 10, the transaction's descriptor as new or old value
                        w.Write(New Byte() {&HE3, 11, 0, If(pedido = 5, 8, pedido + 2)})
                        w.Write(If(pedido = 5, New Byte() {8, 1, 0, 0, 0, 0, 0, 0, 0, 0}, New Byte() {0, 8, 1, 0, 0, 0, 0, 0, 0, 0}))
                        Done(w, 0, 0)
                End Select
                Enviar(red.BaseStream, CType(w.BaseStream, MemoryStream).ToArray())
            Loop
        End Using
    End Sub

    ' Runs the command: COLMETADATA and ROWs for a result, DONE with the count, or ERROR and DONE.
    Private Sub Responder(ByVal w As BinaryWriter, ByVal c As SqliteCommand)
        Dim filas = 0L
        Try
            Using r = c.ExecuteReader()
                If r.FieldCount > 0 Then w.Write(New Byte() {&H81, r.FieldCount, 0})
                For i = 0 To r.FieldCount - 1 ' nullable nvarchar(4000)
                    w.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, r.GetName(i).Length})
                    w.Write(r.GetName(i).ToCharArray())
                Next
                While r.Read()
                    filas += 1
                    w.Write(CByte(&HD1))
                    For i = 0 To r.FieldCount - 1
                        Dim v = r.GetValue(i)
                        If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
                        Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        w.Write(If(IsDBNull(v), &HFFFFUS, CUShort(b.Length)))
                        w.Write(b)
                    Next
                End While
                Done(w, &H10, If(r.FieldCount > 0, filas, r.RecordsAffected))
            End Using
        Catch ex As Exception
            Dim m = ex.Message
            w.BaseStream.SetLength(0)
            w.Write(CByte(&HAA))
            w.Write(CShort(14 + m.Length * 2))
            w.Write(50000)
            w.Write(New Byte() {1, 16}) ' state, class
            w.Write(CShort(m.Length))
            w.Write(m.ToCharArray())
            w.Write(0S)
            w.Write(0)
            Done(w, 2, 0)
        End Try
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(0S)
        w.Write(filas)
    End Sub

    ' Reads one request, which may span several packets (status bit 1 marks the last); past the
    ' end of the stream the header is empty and the session ends.
    Private Function Leer(ByVal red As BinaryReader, ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream
        Dim cabecera() As Byte
        Do
            cabecera = red.ReadBytes(8)
            tipo = cabecera(0)
            Dim cuerpo = red.ReadBytes(cabecera(2) * 256 + cabecera(3) - 8)
            datos.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return datos.ToArray()
    End Function

    ' Sends a reply in packets of at most 4096 bytes.
    Private Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim i = 0
        Do
            Dim n = Math.Min(4088, datos.Length - i)
            red.Write(New Byte() {4, If(i + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            red.Write(datos, i, n)
            i += n
        Loop Until i = datos.Length
    End Sub
End Module

<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDate
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function
End Class
