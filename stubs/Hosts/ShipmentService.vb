' Stand-in for the shipment service behind part 001's contract ILanbemex2Sator. It keeps, per
' dataconn, the shipments, their packs and the pre-invoices that the calls themselves create.
Imports dllMZ4Lanbemex.ServiceReference1

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class ShipmentService
    Implements ILanbemex2Sator

    Public Const DefaultAddress As String = "http://localhost:8091/Lanbemex2Sator/"

    ''' <summary>State 0 open, 1 closed, 2 pre-invoiced (its pre-invoice is then PreInvoice).</summary>
    Private Class Shipment
        Public State As Integer
        Public Packs As New List(Of String)
        Public PreInvoice As Integer
    End Class

    Private ReadOnly shipments As New Dictionary(Of String, Dictionary(Of String, Shipment))
    Private lastPreInvoice As Integer

    Public Shared Function Start(address As String) As ServiceHost
        Return OpenHost(New ShipmentService(), GetType(ILanbemex2Sator), address)
    End Function

    Private Function Held(dataconn As String) As Dictionary(Of String, Shipment)
        If Not shipments.ContainsKey(dataconn) Then shipments(dataconn) = New Dictionary(Of String, Shipment)
        Return shipments(dataconn)
    End Function

    Public Function LanbemexMovePack(dataconn As String, nrPack As String, nrSped As String) As Boolean Implements ILanbemex2Sator.LanbemexMovePack
        SyncLock shipments
            Dim held As Dictionary(Of String, Shipment) = Me.Held(dataconn)
            If Not held.ContainsKey(nrSped) Then held(nrSped) = New Shipment()
            If held(nrSped).State <> 0 Then Return False
            For Each s As Shipment In held.Values
                s.Packs.Remove(nrPack)
            Next
            held(nrSped).Packs.Add(nrPack)
            Return True
        End SyncLock
    End Function

    Public Function LanbemexAvanzaSped(dataconn As String, nrSped As String) As Boolean Implements ILanbemex2Sator.LanbemexAvanzaSped
        SyncLock shipments
            Dim held As Dictionary(Of String, Shipment) = Me.Held(dataconn)
            If Not held.ContainsKey(nrSped) OrElse held(nrSped).State = 2 Then Return False
            held(nrSped).State += 1
            If held(nrSped).State = 2 Then
                lastPreInvoice += 1
                held(nrSped).PreInvoice = lastPreInvoice
            End If
            Return True
        End SyncLock
    End Function

    Public Function LanbemexResumeSped(dataconn As String, nrSped As String) As Boolean Implements ILanbemex2Sator.LanbemexResumeSped
        SyncLock shipments
            Dim held As Dictionary(Of String, Shipment) = Me.Held(dataconn)
            If Not held.ContainsKey(nrSped) OrElse held(nrSped).State = 0 Then Return False
            held(nrSped).State -= 1
            held(nrSped).PreInvoice = 0
            Return True
        End SyncLock
    End Function

    Public Function LanbemexDeleteSped(dataconn As String, nrSped As String) As Boolean Implements ILanbemex2Sator.LanbemexDeleteSped
        SyncLock shipments
            Return Held(dataconn).Remove(nrSped)
        End SyncLock
    End Function

    Public Function LanbemexDeleteFatt(dataconn As String, nrPrefatt As Integer) As Boolean Implements ILanbemex2Sator.LanbemexDeleteFatt
        SyncLock shipments
            For Each s As Shipment In Held(dataconn).Values
                If s.State = 2 AndAlso s.PreInvoice = nrPrefatt Then
                    s.State = 1
                    s.PreInvoice = 0
                    Return True
                End If
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>The number of shipments held for dataconn that are not yet pre-invoiced.</summary>
    Public Function SyncroMaga(dataconn As String) As Short Implements ILanbemex2Sator.SyncroMaga
        SyncLock shipments
            Return CShort(Held(dataconn).Values.Where(Function(s) s.State < 2).Count())
        End SyncLock
    End Function

End Class
