''' <summary>
''' Holds a file name together with a start and an end timestamp, as plain settable properties.
''' </summary>
Public Class FixedResultInfo
    Public Property FileName As String
    Public Property Start As Date
    Public Property [End] As Date


End Class
