' Runs the library's three jobs against the database that BD_CONEXION names.
Module Ejemplo
    Sub Main()
        Dim ps As New SentProductosucursal.Productosucursal
        ' The cost strings 5,25 and 5,30 use commas; the tests check that such commas reach the
        ' database as decimal points.
        Console.WriteLine("Insertar 101: " & ps.Insertar("101", "1", "10", "10", "2026-01-31", "A-1", "", "5.25", "2", "5,25", "5,30", "ADMIN", "1"))
        ' Every optional field is left blank here; the tests check that blanks are stored as NULL.
        Console.WriteLine("Insertar 102: " & ps.Insertar("102", "1", "", "", "", "", "", "", "", "", "", "ADMIN", "1"))
        Console.WriteLine("Actualizar 101: " & ps.Actualizar(101, 1, "6.10", "5.60", "ADMIN", "1"))
        ' Per the tests, this gives the largest CODPRODUCTO among branch 1's rows matching the
        ' filter, or 0 when none match.
        Console.WriteLine("GET_COD: " & ps.GET_COD("CODPRODUCTO", "PRODUCTOSUCURSAL", "CODSUCURSAL", "1", "1"))
    End Sub
End Module
