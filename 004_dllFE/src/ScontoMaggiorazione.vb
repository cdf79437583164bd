''' <summary>
''' Plain holder of three strings; Percentuale and Importo are stored as text and never parsed.
''' </summary>
Public Class ScontoMaggiorazione
    Public Tipo As String
    Public Percentuale As String
    Public Importo As String
End Class
