''' <summary>
''' Holds one laser machine's identity and location as four plain properties: a Short machine ID, a
''' name, an IP address string and a file path. The argument constructor fills all four backing
''' fields at once, while the parameterless one leaves them at Nothing or 0 so that serializers can
''' set them property by property. Serializable lets the .NET serializers copy instances.
''' </summary>
<Serializable()> Public Class clsLaser

    Private vIDMachine As Short
    Public Property IDMachine() As Short
        Get
            Return vIDMachine
        End Get
        Set(ByVal value As Short)
            vIDMachine = value
        End Set
    End Property

    Private vName As String
    Public Property Name() As String
        Get
            Return vName
        End Get
        Set(ByVal value As String)
            vName = value
        End Set
    End Property

    Private vIPAddress As String
    Public Property IPAddress() As String
        Get
            Return vIPAddress
        End Get
        Set(ByVal value As String)
            vIPAddress = value
        End Set
    End Property

    Private vFilePath As String
    Public Property FilePath() As String
        Get
            Return vFilePath
        End Get
        Set(ByVal value As String)
            vFilePath = value
        End Set
    End Property


    Public Sub New()

    End Sub

    Public Sub New(IDMachine As Short, Name As String, IPAddress As String, FilePath As String)
        vIDMachine = IDMachine
        vName = Name
        vIPAddress = IPAddress
        vFilePath = FilePath
    End Sub

End Class
