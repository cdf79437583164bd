' Stand-in for the licence and company server that part 002's Service1 calls (SOAP 1.1, the
' namespace and actions of its client). It refuses every request.
Imports System.Data

<ServiceContract(Namespace:="http://tempuri.org/"), XmlSerializerFormat>
Public Interface ILicenceServer
    <OperationContract(Action:="http://tempuri.org/AddAzienda")>
    Function AddAzienda(PID As String, DBasePath As String, NomeAzienda As String, Password As String) As String
    <OperationContract(Action:="http://tempuri.org/GetDBase")>
    Function GetDBase() As DataSet
    <OperationContract(Action:="http://tempuri.org/TestPassword")>
    Function TestPassword(PID As String, Password As String) As Boolean
    <OperationContract(Action:="http://tempuri.org/SendData")>
    Function SendData(PID As String, Password As String, Data As String) As Boolean
    <OperationContract(Action:="http://tempuri.org/GetData")>
    Function GetData(PID As String, Password As String, SQL As String) As String
    <OperationContract(Action:="http://tempuri.org/GetLanbemexLic")>
    Function GetLanbemexLic(pi As String, ll As String) As String
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class LicenceServer
    Implements ILicenceServer

    Public Const DefaultAddress As String = "http://localhost:8090/Service1.asmx"

    Public Shared Function Start(address As String) As ServiceHost
        Return OpenHost(New LicenceServer(), GetType(ILicenceServer), address)
    End Function

    Public Function AddAzienda(PID As String, DBasePath As String, NomeAzienda As String, Password As String) As String Implements ILicenceServer.AddAzienda
        Return ""
    End Function

    Public Function GetDBase() As DataSet Implements ILicenceServer.GetDBase
        Return New DataSet()
    End Function

    Public Function TestPassword(PID As String, Password As String) As Boolean Implements ILicenceServer.TestPassword
        Return False
    End Function

    Public Function SendData(PID As String, Password As String, Data As String) As Boolean Implements ILicenceServer.SendData
        Return False
    End Function

    Public Function GetData(PID As String, Password As String, SQL As String) As String Implements ILicenceServer.GetData
        Return ""
    End Function

    Public Function GetLanbemexLic(pi As String, ll As String) As String Implements ILicenceServer.GetLanbemexLic
        Return ""
    End Function

End Class
