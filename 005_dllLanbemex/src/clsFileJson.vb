''' <summary>
''' A file packed as JSON: its name, extension and times, its content as Base64, and that content
''' decoded as text (filtered to the known sections for ".nrp" files).
''' </summary>
Public Class clsFileJson
    Public Property FileName As String
    Public Property Extension As String
    Public Property CreationTime As Date
    Public Property LastAccessTime As Date
    Public Property LastWriteTime As Date
    Public Property Base64FileData As String
    Public Property FileContent As String
End Class
