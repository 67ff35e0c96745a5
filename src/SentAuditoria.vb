Namespace Global.SentAuditoria
    ''' <summary>Audit trail of the sheets; Orden and OrdenAdelantos create one and call nothing on it yet.</summary>
    Public Class Auditoria
    End Class
End Namespace
