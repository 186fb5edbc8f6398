' definicion de la estructura general usada para el pasaje de parametros
' cada proveedor base de datos debe ser capaz de operar con este string de conexion
Public Class DataLayerAccess

    ''' <summary>
    ''' Fields have no initializers, so connectionString starts as Nothing and isAlive as False.
    ''' </summary>
    Public connectionString As String
    Public isAlive As Boolean


End Class
