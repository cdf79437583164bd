' A partial class holding one public DatiAnagrafici field that callers set directly.
Partial Public Class TerzoIntermediarioOSoggettoEmittente
    Public DatiAnagrafici As DatiAnagrafici
End Class
