' Turns a laser machine's .ldo log into run statistics. Each line of the log is one JSON object.
' GetLaserStat and GetLaserStatSimul make the same pass: the first line gives the machine, the
' program and the start time, and each later line builds a LaserStatRow from the previous one.
' When the new row reports isNew, the finished previous segment is folded into min/max trackers, a
' per-status table and a table of laser power bands 100 units wide. The results become a JSON
' summary and a fixed-width text report; GetLaserStat writes both next to the source file, while
' GetLaserStatSimul returns them in a dictionary. The private helpers turn status codes and second
' counts into report text, and two public helpers convert between strings and UTF-8 Base64.
Imports System.IO
Imports Newtonsoft.Json
Imports SMRemoteCom

Module modStatistics

    ''' <summary>
    ''' Takes the path of a .nc file and works on its sibling files: it reads the .ldo log and
    ''' writes a .stat JSON file and a .txt report. It returns a dictionary with filename (the .txt
    ''' path), dataini and dataend, or Nothing if reading, parsing or writing fails.
    ''' </summary>
    Function GetLaserStat(vFile As String) As Dictionary(Of String, Object)
        Dim rtcMachineType As String = ""
        Dim rtcMachineName As String = ""
        Dim rtcCurProgram As String = ""
        ' The max/min trackers hold power and pressure rounded to whole units, together with the
        ' seconds spent at exactly that rounded value. A Min...Val of 0 means no positive value
        ' has been seen yet, which is why only positive values are ever stored.
        Dim MaxLaserPowerVal As Double = 0
        Dim MaxLaserPowerSec As Long = 0
        Dim MinLaserPowerVal As Double = 0
        Dim MinLaserPowerSec As Long = 0
        Dim MaxGasPressureVal As Double = 0
        Dim MaxGasPressureSec As Long = 0
        Dim MinGasPressureVal As Double = 0
        Dim MinGasPressureSec As Long = 0
        ' Total seconds over all segments folded into the per-status table, summed after the main
        ' loop.
        Dim TotSec As Long
        Dim cnt As Integer = 0
        ' New DateTime is DateTime.MinValue. EndDate keeps this value when no line after the
        ' header carries a DateTime key.
        Dim IniDate As DateTime = New DateTime
        Dim EndDate As DateTime = New DateTime
        Dim retItem As New Dictionary(Of String, Object)

        ' Holds one row per distinct MachineStatus/ProgramStatus/LaserStatus combination. ID gives
        ' the order in which combinations were first seen, LaserPower and GasPressure are
        ' time-weighted means, and Seconds is the total time.
        Dim dtStats As New DataTable("stats")
        dtStats.Columns.Add("ID", GetType(Integer))
        dtStats.Columns.Add("MachineStatus", GetType(Integer))
        dtStats.Columns.Add("ProgramStatus", GetType(Integer))
        dtStats.Columns.Add("LaserStatus", GetType(Integer))
        dtStats.Columns.Add("LaserPower", GetType(Double))
        dtStats.Columns.Add("GasPressure", GetType(Double))
        dtStats.Columns.Add("Seconds", GetType(Long))
        dtStats.Columns.Add("StrTime", GetType(String))

        ' Holds one row per laser power band, where FasciaLaserPower is floor(power / 100). Each
        ' row keeps the time-weighted mean power inside that band and the total seconds.
        Dim dtStatsLaserPwr As New DataTable("statsLaserPwr")
        dtStatsLaserPwr.Columns.Add("FasciaLaserPower", GetType(Long))
        dtStatsLaserPwr.Columns.Add("LaserPower", GetType(Double))
        dtStatsLaserPwr.Columns.Add("Seconds", GetType(Long))

        Try
            Dim rowData As Dictionary(Of String, Object) = Nothing
            ' The path is lowercased and every ".nc" becomes ".ldo", so C:\Jobs\Part1.NC reads
            ' c:\jobs\part1.ldo. Any exception in this Try ends in the outer Catch and returns
            ' Nothing, for example a missing file, a line that is not a JSON object, or a DateTime
            ' not in the given format.
            Dim contenuto As String() = IO.File.ReadAllLines(vFile.ToLower.Replace(".nc", ".ldo"))
            ' Holds the row built from the previous line. It is Nothing only before the first
            ' line, and that is how the header line is recognised below.
            Dim laserStatRow As LaserStatRow = Nothing
            For Each line In contenuto
                rowData = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(line)

                ' Each line that carries a DateTime moves EndDate forward, so EndDate ends as the
                ' time of the last such line.
                If rowData.ContainsKey("DateTime") Then
                    EndDate = DateTime.ParseExact(CStr(rowData("DateTime")), "dd/MM/yyyy HH:mm:ss", Nothing)
                    If IsNothing(IniDate) Then
                        IniDate = EndDate
                    End If
                Else
                    If IsNothing(EndDate) Then
                        EndDate = IniDate
                    End If
                End If

                ' LaserStatRow is given the previous row together with the new line's data. Only
                ' when its isNew flag is set is the previous segment folded into the statistics
                ' below; otherwise nothing is accounted for this line.
                Dim newStatRow As New LaserStatRow(laserStatRow, rowData)
                If Not IsNothing(laserStatRow) Then
                    If newStatRow.isNew Then
                        Dim oldStatRow As LaserStatRow = laserStatRow
                        ' Only powers that round to a positive whole number count. A higher value
                        ' replaces the max and restarts its seconds, and an equal value adds its
                        ' seconds. For example, segments of 1500 for 10 s, 2000 for 3 s and 2000
                        ' for 4 s give a max of 2000 for 7 s.
                        If Math.Round(oldStatRow.laserPower, 0) > 0 Then
                            If Math.Round(oldStatRow.laserPower, 0) > MaxLaserPowerVal Then
                                MaxLaserPowerVal = Math.Round(oldStatRow.laserPower, 0)
                                MaxLaserPowerSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.laserPower, 0) = MaxLaserPowerVal Then
                                MaxLaserPowerSec += oldStatRow.seconds
                            End If
                        End If
                        If Math.Round(oldStatRow.laserPower, 0) > 0 Then
                            ' MinLaserPowerVal = 0 means unset, so the first positive segment
                            ' always sets the minimum. With 1500 for 10 s, then 2000 for 3 s, then
                            ' 1500 for 5 s, the minimum ends at 1500 for 15 s.
                            If MinLaserPowerVal = 0 Or Math.Round(oldStatRow.laserPower, 0) < MinLaserPowerVal Then
                                MinLaserPowerVal = Math.Round(oldStatRow.laserPower, 0)
                                MinLaserPowerSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.laserPower, 0) = MinLaserPowerVal Then
                                MinLaserPowerSec += oldStatRow.seconds
                            End If
                        End If
                        ' Same max rule as for laser power, applied to gas pressure rounded to
                        ' whole units.
                        If Math.Round(oldStatRow.gasPressure, 0) > 0 Then
                            If Math.Round(oldStatRow.gasPressure, 0) > MaxGasPressureVal Then
                                MaxGasPressureVal = Math.Round(oldStatRow.gasPressure, 0)
                                MaxGasPressureSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.gasPressure, 0) = MaxGasPressureVal Then
                                MaxGasPressureSec += oldStatRow.seconds
                            End If
                        End If
                        ' Same min rule, with 0 again meaning no minimum yet.
                        If Math.Round(oldStatRow.gasPressure, 0) > 0 Then
                            If MinGasPressureVal = 0 Or Math.Round(oldStatRow.gasPressure, 0) < MinGasPressureVal Then
                                MinGasPressureVal = Math.Round(oldStatRow.gasPressure, 0)
                                MinGasPressureSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.gasPressure, 0) = MinGasPressureVal Then
                                MinGasPressureSec += oldStatRow.seconds
                            End If
                        End If

                        ' The filter is built from the three integer status codes, e.g.
                        ' "MachineStatus=3 AND ProgramStatus=1 AND LaserStatus=2". A row is added
                        ' only when no row matches, so each combination has at most one row.
                        Dim selExpr As String = "MachineStatus=" & oldStatRow.machineStatus &
                                                " AND ProgramStatus=" & oldStatRow.programStatus &
                                                " AND LaserStatus=" & oldStatRow.laserStatus
                        Dim dtRows() As DataRow = dtStats.Select(selExpr)
                        ' This combination is new, so cnt gives its ID and IDs follow first-seen
                        ' order.
                        If dtRows.Length = 0 Then
                            cnt += 1
                            Dim dtRow As DataRow = dtStats.NewRow
                            dtRow("ID") = cnt
                            dtRow("MachineStatus") = oldStatRow.machineStatus
                            ' DataRow name lookups fall back to case-insensitive matching, so
                            ' names like programStatus and laserPower still reach the columns
                            ' declared with capitals.
                            dtRow("programStatus") = oldStatRow.programStatus
                            dtRow("laserStatus") = oldStatRow.laserStatus
                            dtRow("laserPower") = oldStatRow.laserPower
                            dtRow("gasPressure") = oldStatRow.gasPressure
                            dtRow("seconds") = oldStatRow.seconds
                            dtRow("strTime") = ""
                            dtStats.Rows.Add(dtRow)
                        Else
                            'aggiorno laserpower, gaspressure e secondi
                            Dim dtRowUpd As DataRow = dtRows(0)
                            ' Row values come back as Object and are combined by late binding.
                            ' Power and pressure become time-weighted means: a row at 1000 over 10
                            ' s merged with a segment at 1600 over 5 s gives (10000 + 8000) / 15 =
                            ' 1200 over 15 s.
                            Dim newsecs As Long = dtRowUpd("seconds") + oldStatRow.seconds
                            Dim newlsrpwr As Double = ((dtRowUpd("LaserPower") * dtRowUpd("seconds")) + (oldStatRow.laserPower * oldStatRow.seconds)) / newsecs
                            Dim newgaspress As Double = ((dtRowUpd("GasPressure") * dtRowUpd("seconds")) + (oldStatRow.gasPressure * oldStatRow.seconds)) / newsecs
                            dtRowUpd("laserPower") = newlsrpwr
                            dtRowUpd("GasPressure") = newgaspress
                            dtRowUpd("Seconds") = newsecs
                        End If

                        ' Band statistics take segments with positive power. The machine status 70
                        ' case also admits segments at zero power, and those land in band 0.
                        If oldStatRow.laserPower > 0 Or oldStatRow.machineStatus = 70 Then
                            ' Power is cut into bands of 100, so 1550 goes to band 15 and 99.9
                            ' goes to band 0. A new band row keeps the segment's own power, and
                            ' later merges keep a time-weighted mean as above.
                            Dim flpwr As Long = Math.Floor(oldStatRow.laserPower / 100)
                            selExpr = "FasciaLaserPower=" & flpwr

                            Dim dtRowsLaserPwr() As DataRow = dtStatsLaserPwr.Select(selExpr)
                            If dtRowsLaserPwr.Length = 0 Then
                                Dim dtRow As DataRow = dtStatsLaserPwr.NewRow
                                dtRow("FasciaLaserPower") = flpwr
                                dtRow("LaserPower") = oldStatRow.laserPower
                                dtRow("Seconds") = oldStatRow.seconds
                                dtStatsLaserPwr.Rows.Add(dtRow)
                            Else
                                'aggiorno laserpower e secondi
                                Dim dtRowUpd As DataRow = dtRowsLaserPwr(0)
                                Dim newsecs As Long = dtRowUpd("seconds") + oldStatRow.seconds
                                Dim newlsrpwr As Double = ((dtRowUpd("LaserPower") * dtRowUpd("seconds")) + (oldStatRow.laserPower * oldStatRow.seconds)) / newsecs
                                dtRowUpd("LaserPower") = newlsrpwr
                                dtRowUpd("Seconds") = newsecs
                            End If
                        End If
                        oldStatRow = Nothing
                    End If
                Else
                    ' This is the header line, since there is no previous row. It must carry
                    ' DateTime, MachineType, MachineName and CurrentProgram; a missing key throws
                    ' and the whole call returns Nothing. With a Nothing provider, the current
                    ' culture supplies the / and : separators.
                    IniDate = DateTime.ParseExact(CStr(rowData("DateTime")), "dd/MM/yyyy HH:mm:ss", Nothing)
                    rtcMachineType = CStr(rowData("MachineType"))
                    rtcMachineName = CStr(rowData("MachineName"))
                    rtcCurProgram = CStr(rowData("CurrentProgram"))
                End If
                ' The new row becomes the previous one for the next line, whether or not a segment
                ' was closed.
                laserStatRow = newStatRow
            Next

            ' Builds the DettStat list for the JSON summary.
            Dim stats As New List(Of Dictionary(Of String, Object))
            TotSec = 0
            ' Rows are read in ID order. The rounding to 2 decimals is written back into the
            ' table, so the text report below shows the same rounded values. StrTime is filled
            ' only here, so the status table at the end of the report depends on this loop running
            ' first.
            For Each row As DataRow In dtStats.Select("", "ID")
                Dim retrow As New Dictionary(Of String, Object)
                row("LaserPower") = Math.Round(row("LaserPower"), 2)
                row("GasPressure") = Math.Round(row("GasPressure"), 2)
                row("strTime") = GetStrTime(row("seconds"))
                ' TotSec sums only the seconds of segments folded into dtStats.
                TotSec += row("seconds")
                ' Each exported row is a dictionary keyed by the declared column names, ID through
                ' StrTime.
                For Each cc As DataColumn In dtStats.Columns
                    retrow.Add(cc.ColumnName, row(cc.ColumnName))
                Next
                stats.Add(retrow)
            Next

            'Creo json
            Dim retStat As New Dictionary(Of String, Object)
            retStat.Add("MachineType", rtcMachineType)
            retStat.Add("MachineName", rtcMachineName)
            retStat.Add("CurrentProgram", rtcCurProgram)
            retStat.Add("MaxLaserPowerVal", MaxLaserPowerVal)
            retStat.Add("MaxLaserPowerSec", MaxLaserPowerSec)
            retStat.Add("MinLaserPowerVal", MinLaserPowerVal)
            retStat.Add("MinLaserPowerSec", MinLaserPowerSec)
            retStat.Add("MaxGasPressureVal", MaxGasPressureVal)
            retStat.Add("MaxGasPressureSec", MaxGasPressureSec)
            retStat.Add("MinGasPressureVal", MinGasPressureVal)
            retStat.Add("MinGasPressureSec", MinGasPressureSec)
            retStat.Add("TotSeconds", TotSec)
            retStat.Add("TotalTime", GetStrTime(TotSec))
            retStat.Add("DettStat", stats)
            retStat.Add("IniDate", IniDate)
            retStat.Add("EndDate", EndDate)
            ' Newtonsoft serializes IniDate and EndDate as JSON dates. WriteAllText replaces any
            ' existing .stat file.
            Dim strStat As String = JsonConvert.SerializeObject(retStat)
            IO.File.WriteAllText(vFile.ToLower.Replace(".nc", ".stat"), strStat)

            Dim strStr As String
            Dim strFmt As String

            ' Report header: labels are left-aligned in 25 characters and values in 40.
            strFmt = "{0,-25} {1,-40}"
            strStr = String.Format(strFmt, "Tipologia macchina:", rtcMachineType)
            strStr += vbNewLine & String.Format(strFmt, "Nome macchina:", rtcMachineName)
            strStr += vbNewLine & String.Format(strFmt, "Programma:", rtcCurProgram)
            strStr += vbNewLine & String.Format(strFmt, "Inizio:", Format(IniDate, "dd/MM/yyyy HH:mm:ss"))
            strStr += vbNewLine & String.Format(strFmt, "Fine:", Format(EndDate, "dd/MM/yyyy HH:mm:ss"))
            strStr += vbNewLine & String.Format(strFmt, "Tempo esec:", GetStrTime(TotSec))
            strStr += vbNewLine

            ' One line each for laser power and gas pressure, showing the minimum then the
            ' maximum. Values use #,##0.00, and durations are hh:mm:ss from GetStrTime.
            strFmt = "{0,-25} min:{1,8} x {2,-8} sec.     {3,8} x {4,-8} sec."
            strStr += vbNewLine & String.Format(strFmt, "Potenza Laser", Format(MinLaserPowerVal, "#,##0.00"), GetStrTime(MinLaserPowerSec), Format(MaxLaserPowerVal, "#,##0.00"), GetStrTime(MaxLaserPowerSec))
            strStr += vbNewLine & String.Format(strFmt, "Pressione gas", Format(MinGasPressureVal, "#,##0.00"), GetStrTime(MinGasPressureSec), Format(MaxGasPressureVal, "#,##0.00"), GetStrTime(MaxGasPressureSec))
            strStr += vbNewLine

            strStr += vbNewLine & "Potenze frequenti" & vbNewLine
            Dim cnt2 As Integer = 0

            strFmt = "|{0,12}|{1,10}|"
            strStr += vbNewLine & String.Format(strFmt, "Potenza", "Durata")

            ' Most frequent bands: up to 10 bands by total seconds, highest first, with ties going
            ' to the higher band. When no band row exists, a row of "na" is printed.
            For Each dtRowPot As DataRow In dtStatsLaserPwr.Select("", "Seconds DESC, FasciaLaserPower DESC")
                cnt2 += 1
                strStr += vbNewLine & String.Format(strFmt, Format(dtRowPot("LaserPower"), "#,##0.00"), GetStrTime(dtRowPot("seconds")))
                If cnt2 = 10 Then
                    Exit For
                End If
            Next
            If cnt2 = 0 Then
                strStr += vbNewLine & String.Format(strFmt, "na", "na")
            End If
            strStr += vbNewLine

            strStr += vbNewLine & "Potenze massime" & vbNewLine
            cnt2 = 0
            strFmt = "|{0,12}|{1,10}|"
            strStr += vbNewLine & String.Format(strFmt, "Potenza", "Durata")

            ' Highest bands: up to 10 bands from the top band down, whatever their duration.
            For Each dtRowPot As DataRow In dtStatsLaserPwr.Select("", "FasciaLaserPower DESC")
                cnt2 += 1
                strStr += vbNewLine & String.Format(strFmt, Format(dtRowPot("LaserPower"), "#,##0.00"), GetStrTime(dtRowPot("seconds")))
                If cnt2 = 10 Then
                    Exit For
                End If
            Next
            If cnt2 = 0 Then
                strStr += vbNewLine & String.Format(strFmt, "na", "na")
            End If
            strStr += vbNewLine

            strFmt = "|{0,-15}|{1,-15}|{2,-15}|{3,12}|{4,10}|{5,9}|"
            strStr += vbNewLine & String.Format(strFmt, "Stato macchina", "Stato prg", "Stato laser", "Laser pwr", "Bar gas", "Tempo")

            ' Rows were added in ID order and never removed, so this table follows the same order
            ' as DettStat. Status codes are shown as enum names.
            For Each dtRow As DataRow In dtStats.Rows
                strStr += vbNewLine & String.Format(strFmt,
                                                GetMachineStatus(dtRow("MachineStatus")), GetProgramStatus(dtRow("ProgramStatus")), GetLaserStatus(dtRow("LaserStatus")),
                                                Format(dtRow("LaserPower"), "#,##0.00"), Format(dtRow("GasPressure"), "#,##0.00"),
                                                dtRow("StrTime"))
            Next

            Dim vtxtfile As String = vFile.ToLower.Replace(".nc", ".txt")
            ' A failed delete is ignored. WriteAllText below replaces the file anyway, and if that
            ' write fails the call returns Nothing.
            If IO.File.Exists(vtxtfile) Then
                Try
                    IO.File.Delete(vtxtfile)
                Catch ex As Exception

                End Try
            End If

            Try
                IO.File.WriteAllText(vtxtfile, strStr)
                ' filename is the .txt report path; dataini and dataend are the header time and
                ' the last line time.
                retItem.Add("filename", vtxtfile)
                retItem.Add("dataini", IniDate)
                retItem.Add("dataend", EndDate)
                Return retItem
            Catch ex As Exception
                Return Nothing
            End Try

        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Does the same parsing and statistics as GetLaserStat but writes nothing to disk. It returns
    ''' data (the raw .ldo text), stat (the JSON summary as a string), text (the report), dataini
    ''' and dataend, or Nothing on any exception.
    ''' </summary>
    Function GetLaserStatSimul(vFile As String) As Dictionary(Of String, Object)
        Dim rtcMachineType As String = ""
        Dim rtcMachineName As String = ""
        Dim rtcCurProgram As String = ""
        Dim MaxLaserPowerVal As Double = 0
        Dim MaxLaserPowerSec As Long = 0
        Dim MinLaserPowerVal As Double = 0
        Dim MinLaserPowerSec As Long = 0
        Dim MaxGasPressureVal As Double = 0
        Dim MaxGasPressureSec As Long = 0
        Dim MinGasPressureVal As Double = 0
        Dim MinGasPressureSec As Long = 0
        Dim TotSec As Long
        Dim cnt As Integer = 0
        Dim IniDate As DateTime = New DateTime
        Dim EndDate As DateTime = New DateTime
        Dim retItem As New Dictionary(Of String, Object)
        Dim retData As New Dictionary(Of String, Object)

        Dim dtStats As New DataTable("stats")
        dtStats.Columns.Add("ID", GetType(Integer))
        dtStats.Columns.Add("MachineStatus", GetType(Integer))
        dtStats.Columns.Add("ProgramStatus", GetType(Integer))
        dtStats.Columns.Add("LaserStatus", GetType(Integer))
        dtStats.Columns.Add("LaserPower", GetType(Double))
        dtStats.Columns.Add("GasPressure", GetType(Double))
        dtStats.Columns.Add("Seconds", GetType(Long))
        dtStats.Columns.Add("StrTime", GetType(String))

        Dim dtStatsLaserPwr As New DataTable("statsLaserPwr")
        dtStatsLaserPwr.Columns.Add("FasciaLaserPower", GetType(Long))
        dtStatsLaserPwr.Columns.Add("LaserPower", GetType(Double))
        dtStatsLaserPwr.Columns.Add("Seconds", GetType(Long))

        Try
            Dim rowData As Dictionary(Of String, Object) = Nothing

            'aggiunto x debug dati inviati a dll
            Dim contenuto As String() = IO.File.ReadAllLines(vFile.ToLower.Replace(".nc", ".ldo"))
            ' The file is read a second time as one string, so callers get the raw input alongside
            ' the results.
            retData.Add("data", IO.File.ReadAllText(vFile.ToLower.Replace(".nc", ".ldo")))
            Dim laserStatRow As LaserStatRow = Nothing

            For Each line In contenuto
                rowData = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(line)

                If rowData.ContainsKey("DateTime") Then
                    EndDate = DateTime.ParseExact(CStr(rowData("DateTime")), "dd/MM/yyyy HH:mm:ss", Nothing)
                    If IsNothing(IniDate) Then
                        IniDate = EndDate
                    End If
                Else
                    If IsNothing(EndDate) Then
                        EndDate = IniDate
                    End If
                End If

                ' From here to the report, the logic mirrors GetLaserStat step for step. A change
                ' to the statistics in one method should be made in both for the two outputs to
                ' agree.
                Dim newStatRow As New LaserStatRow(laserStatRow, rowData)
                If Not IsNothing(laserStatRow) Then
                    If newStatRow.isNew Then
                        Dim oldStatRow As LaserStatRow = laserStatRow
                        If Math.Round(oldStatRow.laserPower, 0) > 0 Then
                            If Math.Round(oldStatRow.laserPower, 0) > MaxLaserPowerVal Then
                                MaxLaserPowerVal = Math.Round(oldStatRow.laserPower, 0)
                                MaxLaserPowerSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.laserPower, 0) = MaxLaserPowerVal Then
                                MaxLaserPowerSec += oldStatRow.seconds
                            End If
                        End If
                        If Math.Round(oldStatRow.laserPower, 0) > 0 Then
                            If MinLaserPowerVal = 0 Or Math.Round(oldStatRow.laserPower, 0) < MinLaserPowerVal Then
                                MinLaserPowerVal = Math.Round(oldStatRow.laserPower, 0)
                                MinLaserPowerSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.laserPower, 0) = MinLaserPowerVal Then
                                MinLaserPowerSec += oldStatRow.seconds
                            End If
                        End If
                        If Math.Round(oldStatRow.gasPressure, 0) > 0 Then
                            If Math.Round(oldStatRow.gasPressure, 0) > MaxGasPressureVal Then
                                MaxGasPressureVal = Math.Round(oldStatRow.gasPressure, 0)
                                MaxGasPressureSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.gasPressure, 0) = MaxGasPressureVal Then
                                MaxGasPressureSec += oldStatRow.seconds
                            End If
                        End If
                        If Math.Round(oldStatRow.gasPressure, 0) > 0 Then
                            If MinGasPressureVal = 0 Or Math.Round(oldStatRow.gasPressure, 0) < MinGasPressureVal Then
                                MinGasPressureVal = Math.Round(oldStatRow.gasPressure, 0)
                                MinGasPressureSec = oldStatRow.seconds
                            ElseIf Math.Round(oldStatRow.gasPressure, 0) = MinGasPressureVal Then
                                MinGasPressureSec += oldStatRow.seconds
                            End If
                        End If

                        Dim selExpr As String = "MachineStatus=" & oldStatRow.machineStatus &
                                                " AND ProgramStatus=" & oldStatRow.programStatus &
                                                " AND LaserStatus=" & oldStatRow.laserStatus
                        Dim dtRows() As DataRow = dtStats.Select(selExpr)
                        If dtRows.Length = 0 Then
                            cnt += 1
                            Dim dtRow As DataRow = dtStats.NewRow
                            dtRow("ID") = cnt
                            dtRow("MachineStatus") = oldStatRow.machineStatus
                            dtRow("programStatus") = oldStatRow.programStatus
                            dtRow("laserStatus") = oldStatRow.laserStatus
                            dtRow("laserPower") = oldStatRow.laserPower
                            dtRow("gasPressure") = oldStatRow.gasPressure
                            dtRow("seconds") = oldStatRow.seconds
                            dtRow("strTime") = ""
                            dtStats.Rows.Add(dtRow)
                        Else
                            'aggiorno laserpower, gaspressure e secondi
                            Dim dtRowUpd As DataRow = dtRows(0)
                            Dim newsecs As Long = dtRowUpd("seconds") + oldStatRow.seconds
                            Dim newlsrpwr As Double = ((dtRowUpd("LaserPower") * dtRowUpd("seconds")) + (oldStatRow.laserPower * oldStatRow.seconds)) / newsecs
                            Dim newgaspress As Double = ((dtRowUpd("GasPressure") * dtRowUpd("seconds")) + (oldStatRow.gasPressure * oldStatRow.seconds)) / newsecs
                            dtRowUpd("laserPower") = newlsrpwr
                            dtRowUpd("GasPressure") = newgaspress
                            dtRowUpd("Seconds") = newsecs
                        End If

                        If oldStatRow.laserPower > 0 Or oldStatRow.machineStatus = 70 Then
                            Dim flpwr As Long = Math.Floor(oldStatRow.laserPower / 100)
                            selExpr = "FasciaLaserPower=" & flpwr

                            Dim dtRowsLaserPwr() As DataRow = dtStatsLaserPwr.Select(selExpr)
                            If dtRowsLaserPwr.Length = 0 Then
                                Dim dtRow As DataRow = dtStatsLaserPwr.NewRow
                                dtRow("FasciaLaserPower") = flpwr
                                dtRow("LaserPower") = oldStatRow.laserPower
                                dtRow("Seconds") = oldStatRow.seconds
                                dtStatsLaserPwr.Rows.Add(dtRow)
                            Else
                                'aggiorno laserpower e secondi
                                Dim dtRowUpd As DataRow = dtRowsLaserPwr(0)
                                Dim newsecs As Long = dtRowUpd("seconds") + oldStatRow.seconds
                                Dim newlsrpwr As Double = ((dtRowUpd("LaserPower") * dtRowUpd("seconds")) + (oldStatRow.laserPower * oldStatRow.seconds)) / newsecs
                                dtRowUpd("LaserPower") = newlsrpwr
                                dtRowUpd("Seconds") = newsecs
                            End If
                        End If
                        oldStatRow = Nothing
                    End If
                Else
                    IniDate = DateTime.ParseExact(CStr(rowData("DateTime")), "dd/MM/yyyy HH:mm:ss", Nothing)
                    rtcMachineType = CStr(rowData("MachineType"))
                    rtcMachineName = CStr(rowData("MachineName"))
                    rtcCurProgram = CStr(rowData("CurrentProgram"))
                End If
                laserStatRow = newStatRow
            Next

            Dim stats As New List(Of Dictionary(Of String, Object))
            TotSec = 0
            For Each row As DataRow In dtStats.Select("", "ID")
                Dim retrow As New Dictionary(Of String, Object)
                row("LaserPower") = Math.Round(row("LaserPower"), 2)
                row("GasPressure") = Math.Round(row("GasPressure"), 2)
                row("strTime") = GetStrTime(row("seconds"))
                TotSec += row("seconds")
                For Each cc As DataColumn In dtStats.Columns
                    retrow.Add(cc.ColumnName, row(cc.ColumnName))
                Next
                stats.Add(retrow)
            Next

            'Creo json
            Dim retStat As New Dictionary(Of String, Object)
            retStat.Add("MachineType", rtcMachineType)
            retStat.Add("MachineName", rtcMachineName)
            retStat.Add("CurrentProgram", rtcCurProgram)
            retStat.Add("MaxLaserPowerVal", MaxLaserPowerVal)
            retStat.Add("MaxLaserPowerSec", MaxLaserPowerSec)
            retStat.Add("MinLaserPowerVal", MinLaserPowerVal)
            retStat.Add("MinLaserPowerSec", MinLaserPowerSec)
            retStat.Add("MaxGasPressureVal", MaxGasPressureVal)
            retStat.Add("MaxGasPressureSec", MaxGasPressureSec)
            retStat.Add("MinGasPressureVal", MinGasPressureVal)
            retStat.Add("MinGasPressureSec", MinGasPressureSec)
            retStat.Add("TotSeconds", TotSec)
            retStat.Add("TotalTime", GetStrTime(TotSec))
            retStat.Add("DettStat", stats)
            retStat.Add("IniDate", IniDate)
            retStat.Add("EndDate", EndDate)
            Dim strStat As String = JsonConvert.SerializeObject(retStat)
            ' The summary is stored as a JSON string rather than the dictionary, so its content
            ' matches what GetLaserStat writes to the .stat file.
            retData.Add("stat", strStat)

            Dim strStr As String
            Dim strFmt As String

            strFmt = "{0,-25} {1,-40}"
            strStr = String.Format(strFmt, "Tipologia macchina:", rtcMachineType)
            strStr += vbNewLine & String.Format(strFmt, "Nome macchina:", rtcMachineName)
            strStr += vbNewLine & String.Format(strFmt, "Programma:", rtcCurProgram)
            strStr += vbNewLine & String.Format(strFmt, "Inizio:", Format(IniDate, "dd/MM/yyyy HH:mm:ss"))
            strStr += vbNewLine & String.Format(strFmt, "Fine:", Format(EndDate, "dd/MM/yyyy HH:mm:ss"))
            strStr += vbNewLine & String.Format(strFmt, "Tempo esec:", GetStrTime(TotSec))
            strStr += vbNewLine

            strFmt = "{0,-25} min:{1,8} x {2,-8} sec.     {3,8} x {4,-8} sec."
            strStr += vbNewLine & String.Format(strFmt, "Potenza Laser", Format(MinLaserPowerVal, "#,##0.00"), GetStrTime(MinLaserPowerSec), Format(MaxLaserPowerVal, "#,##0.00"), GetStrTime(MaxLaserPowerSec))
            strStr += vbNewLine & String.Format(strFmt, "Pressione gas", Format(MinGasPressureVal, "#,##0.00"), GetStrTime(MinGasPressureSec), Format(MaxGasPressureVal, "#,##0.00"), GetStrTime(MaxGasPressureSec))
            strStr += vbNewLine

            strStr += vbNewLine & "Potenze frequenti" & vbNewLine
            Dim cnt2 As Integer = 0

            strFmt = "|{0,12}|{1,10}|"
            strStr += vbNewLine & String.Format(strFmt, "Potenza", "Durata")

            For Each dtRowPot As DataRow In dtStatsLaserPwr.Select("", "Seconds DESC, FasciaLaserPower DESC")
                cnt2 += 1
                strStr += vbNewLine & String.Format(strFmt, Format(dtRowPot("LaserPower"), "#,##0.00"), GetStrTime(dtRowPot("seconds")))
                If cnt2 = 10 Then
                    Exit For
                End If
            Next
            If cnt2 = 0 Then
                strStr += vbNewLine & String.Format(strFmt, "na", "na")
            End If
            strStr += vbNewLine

            strStr += vbNewLine & "Potenze massime" & vbNewLine
            cnt2 = 0
            strFmt = "|{0,12}|{1,10}|"
            strStr += vbNewLine & String.Format(strFmt, "Potenza", "Durata")

            For Each dtRowPot As DataRow In dtStatsLaserPwr.Select("", "FasciaLaserPower DESC")
                cnt2 += 1
                strStr += vbNewLine & String.Format(strFmt, Format(dtRowPot("LaserPower"), "#,##0.00"), GetStrTime(dtRowPot("seconds")))
                If cnt2 = 10 Then
                    Exit For
                End If
            Next
            If cnt2 = 0 Then
                strStr += vbNewLine & String.Format(strFmt, "na", "na")
            End If
            strStr += vbNewLine

            strFmt = "|{0,-15}|{1,-15}|{2,-15}|{3,12}|{4,10}|{5,9}|"
            strStr += vbNewLine & String.Format(strFmt, "Stato macchina", "Stato prg", "Stato laser", "Laser pwr", "Bar gas", "Tempo")

            For Each dtRow As DataRow In dtStats.Rows
                strStr += vbNewLine & String.Format(strFmt,
                                                GetMachineStatus(dtRow("MachineStatus")), GetProgramStatus(dtRow("ProgramStatus")), GetLaserStatus(dtRow("LaserStatus")),
                                                Format(dtRow("LaserPower"), "#,##0.00"), Format(dtRow("GasPressure"), "#,##0.00"),
                                                dtRow("StrTime"))
            Next

            ' The report text is returned here instead of being written to a .txt file.
            retData.Add("text", strStr)

            retData.Add("dataini", IniDate)
            retData.Add("dataend", EndDate)
            'non vado a salvare file su file system, ma torno con la dll il risultato delle lavorazioni
            Return retData

        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Casts the code to the SMRemoteCom enum. ToString gives the member name, or the number itself
    ''' as text when no member has that value.
    ''' </summary>
    Private Function GetProgramStatus(prgStatus As Integer) As String
        Dim stato As SMRemoteCom.ProgramStatusType = prgStatus
        Return stato.ToString
    End Function
    ''' <summary>
    ''' Same conversion for laser status codes.
    ''' </summary>
    Private Function GetLaserStatus(laserStatus As Integer) As String
        Dim stato As SMRemoteCom.LaserStatusType = laserStatus
        Return stato.ToString()
    End Function
    ''' <summary>
    ''' Same conversion for machine status codes.
    ''' </summary>
    Private Function GetMachineStatus(machineStatus As Integer) As String
        Dim stato As SMRemoteCom.MachineStatusType = machineStatus
        Return stato.ToString()
    End Function

    Private Function GetStrTime(seconds As Long) As String
        ' Hours include whole days, so durations over 24 h do not wrap: 90061 s gives 25:01:01,
        ' and 3725 s gives 01:02:05.
        Dim hrs As Integer = TimeSpan.FromSeconds(seconds).Hours + (TimeSpan.FromSeconds(seconds).Days * 24)
        Dim mins As Integer = TimeSpan.FromSeconds(seconds).Minutes
        Dim secs As Integer = TimeSpan.FromSeconds(seconds).Seconds
        Return Format(hrs, "00") & ":" & Format(mins, "00") & ":" & Format(secs, "00")
    End Function

    ''' <summary>
    ''' Encodes the text as UTF-8 bytes and then as Base64, so "abc" becomes "YWJj".
    ''' </summary>
    Public Function StringToBase64(s As String) As String
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(s)
        Return Convert.ToBase64String(b)
    End Function

    Public Function Base64ToString(s As String) As String
        ' Reverses StringToBase64. Input that is not valid Base64 throws FormatException.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(s))
    End Function

End Module
