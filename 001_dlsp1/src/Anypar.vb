' ----------------------------------------------------------------------
' esta clase es un tipo de dato de proposito general para pasar un
' conjunto de elementos que vienen en pares simil diccionario
' cuando queremos pasar elementos a la funcion ExecuteCommand_depurar del adapter con parametros

Public Class Anypar

    ''' <summary>
    ''' The constructor stores key and value exactly as given, with no checks. Either one may be
    ''' Nothing.
    ''' </summary>
    Public _key As String
    Public _value As Object
    ' -----------------------------
    Public Sub New(ByVal _k As String, ByVal _v As Object)
        _key = _k
        _value = _v
    End Sub

End Class
