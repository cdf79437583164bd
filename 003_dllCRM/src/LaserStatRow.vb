' Builds one sample of laser machine state from a dictionary of newly read values, filling any
' missing field from the previous row or, without one, from defaults. The constructor compares the
' sample with the previous row: a new timestamp or a changed machine, program or laser status
' starts a new row. An unchanged sample at the same timestamp merges into the previous row,
' keeping the larger power and pressure. Each new row also writes the previous row's duration into
' its seconds field, so rows must be built in time order, each from its predecessor.
Imports System.Collections.Generic

Public Class LaserStatRow
    Public Property timeStat As Date = Date.MinValue
    ''' <summary>
    ''' -1 marks a status that neither the new values nor a previous row supplied.
    ''' </summary>
    Public Property machineStatus As Integer = -1
    Public Property programStatus As Integer = -1
    Public Property laserStatus As Integer = -1
    Public Property laserPower As Double = 0.0
    Public Property gasPressure As Double = 0.0
    Public Property seconds As Long = 0
    Public Property nrElements As Integer = 0
    ''' <summary>
    ''' Set to False only when the constructor merges this sample into the previous row.
    ''' </summary>
    Public Property isNew As Boolean = True


    Public Sub New(oldStatus As LaserStatRow, newStatus As Dictionary(Of String, Object))
        ' The "DateTime" key is required; a missing key or an unparsable value makes the
        ' constructor throw.
        Me.timeStat = Date.Parse(newStatus.Item("DateTime"))

        'Machine status
        If newStatus.ContainsKey("MachineStatus") Then
            Me.machineStatus = CType(newStatus.Item("MachineStatus"), Integer)
        Else
            If IsNothing(oldStatus) Then
                Me.machineStatus = -1
            Else
                Me.machineStatus = oldStatus.machineStatus
            End If
        End If

        'Machine program
        If newStatus.ContainsKey("ProgramStatus") Then
            Me.programStatus = CType(newStatus.Item("ProgramStatus"), Integer)
        Else
            If IsNothing(oldStatus) Then
                Me.programStatus = -1
            Else
                Me.programStatus = oldStatus.programStatus
            End If
        End If

        'Laser status
        If newStatus.ContainsKey("LaserStatus") Then
            Me.laserStatus = CType(newStatus.Item("LaserStatus"), Integer)
        Else
            If IsNothing(oldStatus) Then
                Me.laserStatus = -1
            Else
                Me.laserStatus = oldStatus.laserStatus
            End If
        End If

        'Laser power
        If newStatus.ContainsKey("LaserPower") Then
            Me.laserPower = CType(newStatus.Item("LaserPower"), Double)
        Else
            If IsNothing(oldStatus) Then
                Me.laserPower = 0.0
            Else
                Me.laserPower = oldStatus.laserPower
            End If
        End If

        'Gas Pressure
        If newStatus.ContainsKey("GasPressure") Then
            Me.gasPressure = CType(newStatus.Item("GasPressure"), Double)
        Else
            If IsNothing(oldStatus) Then
                Me.gasPressure = 0.0
            Else
                Me.gasPressure = oldStatus.gasPressure
            End If
        End If

        ' Without a previous row, this sample always starts a new row with no duration yet.
        If IsNothing(oldStatus) Then
            Me.isNew = True
            Me.nrElements = 1
            Me.seconds = 0
        Else
            If Me.timeStat <> oldStatus.timeStat Then
                Me.isNew = True
                Me.nrElements = 1
                Me.seconds = 0
                ' Closes the previous row: an old time of 10:00:00 and a new time of 10:00:15 give
                ' it 15 seconds.
                oldStatus.seconds = DateDiff(DateInterval.Second, oldStatus.timeStat, Me.timeStat)
            Else
                If oldStatus.machineStatus = Me.machineStatus And oldStatus.programStatus = Me.programStatus And oldStatus.laserStatus = Me.laserStatus Then
                    Me.isNew = False
                    ' Here nrElements and seconds keep their initial value of 0.
                    Me.laserPower = IIf(oldStatus.laserPower > Me.laserPower, oldStatus.laserPower, Me.laserPower)
                    Me.gasPressure = IIf(oldStatus.gasPressure > Me.gasPressure, oldStatus.gasPressure, Me.gasPressure)
                Else
                    Me.isNew = True
                    Me.nrElements = 1
                    Me.seconds = 0
                    ' The timestamps are equal on this branch, so the difference is 0.
                    oldStatus.seconds = DateDiff(DateInterval.Second, Me.timeStat, oldStatus.timeStat)
                End If
            End If
        End If

    End Sub

End Class
