Namespace SentAuditoria
    ''' <summary>IngresoCheque creates it as a field and calls none of its members.</summary>
    Public Class Auditoria
    End Class
End Namespace
