Namespace Funcion
    ''' <summary>IngresoCheque creates it as a field and calls none of its members.</summary>
    Public Class Funcion
    End Class
End Namespace
