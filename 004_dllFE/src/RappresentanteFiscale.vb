''' <summary>
''' Holds one public DatiAnagrafici field and has no behaviour of its own.
''' </summary>
Public Class RappresentanteFiscale
    Public DatiAnagrafici As DatiAnagrafici
End Class
