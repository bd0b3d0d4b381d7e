Namespace Global.Funcion
    ''' <summary>The shared helper class that each Productosucursal creates.</summary>
    Public Class Funcion
    End Class
End Namespace
