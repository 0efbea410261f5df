''' <summary>
''' Devolucion creates this class and calls none of its members.
''' </summary>
Public Class SentRangoComprobanteDetalle
End Class
