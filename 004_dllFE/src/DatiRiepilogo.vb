''' <summary>
''' One VAT summary line. Amounts are strings with "." as the decimal point, written unchanged in
''' the schema's order.
''' </summary>
Public Class DatiRiepilogo
    Public AliquotaIVA As String
    Public ImponibileImporto As String
    Public Imposta As String
    Public EsigibilitaIVA As String
End Class
