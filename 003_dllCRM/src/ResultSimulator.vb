' Generates simulated machine result logs for NC program files, one JSON-like line per event.
' SimulateResults lists a folder's top-level .nc files and groups them by write date. For each day
' it reserves the caller's fixed slots, spreads the other files over the free minutes in
' proportion to file size, back-dates the NC files, and writes each file's lines from
' BuildResultForOneNc to a .tmp file stamped with the last event time. SimulateSingleResult runs
' the same line builder for one file and returns the text. Each file's events come from a Random
' seeded from its name and start time, and placement problems go to an anomaly log that
' SimulateResults clears first.
Imports System
Imports System.IO
Imports System.Text
Imports System.Linq
Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' All module-level state is read-only, and each call builds its own Random, so separate calls
''' share only the anomaly log file.
''' </summary>
Public Module ResultSimulator

    ' Log anomalie su D:\result.log
    Private Const LogPath As String = "D:\result.log"
    ''' <summary>
    ''' Used for every event timestamp, so dd/MM/yyyy HH:mm:ss is written and parsed the same way
    ''' whatever the current culture of the process.
    ''' </summary>
    Private ReadOnly ItCulture As CultureInfo = CultureInfo.GetCultureInfo("it-IT")

    ' Codici tecnologia ammessi
    Private ReadOnly AllowedTechCodes As Integer() = {
            &H3EA, &H3ED, &H3EE, &H3F0, &H3F2, &H3F4, &H3F7, &H3F9,
            &H3FD, &H3FE, &H400, &H401, &H403, &H404, &H405, &H409,
            &H40A, &H40F, &H410, &H411, &H415, &H417, &H419, &H41E,
            &H41F, &H420, &H424, &H426, &H429, &H42A, &H42B, &H42C,
            &H42D, &H42E, &H42F, &H432, &H433, &H435, &H436, &H437,
            &H43B, &H43E, &H445, &H447, &H44F, &H450, &H452, &H453,
            &H455, &H457, &H458, &H45A, &H45B, &H45C, &H48A, &H4A7
        }

    ''' <summary>
    ''' Returns the event lines for one NC file joined with Environment.NewLine, without touching
    ''' the disk. maxPausesPerJob caps the pause/resume sequences. burstWeights weights burst sizes
    ''' 1 to 5 only when it has exactly five entries with a positive sum.
    ''' </summary>
    Public Function SimulateSingleResult(
        ByVal machineType As String,
        ByVal machineName As String,
        ByVal ncFileName As String,
        ByVal iniTime As DateTime,
        ByVal endTime As DateTime,
        Optional ByVal maxPausesPerJob As Integer = 2,
        Optional ByVal burstWeights As Integer() = Nothing) As String

        ' An empty or reversed window is replaced by ten minutes from iniTime, so the builder
        ' always gets a positive span; e.g. ini 10:00 and end 09:00 give end 10:10.
        If endTime <= iniTime Then endTime = iniTime.AddMinutes(10)

        ' One generator feeds the tech code pick and then every event, so the order of draws
        ' decides the output for a given seed.
        Dim rnd = MakeDeterministicRandom(ncFileName, iniTime)
        Dim tecCode = PickTechCode(rnd)

        Dim lines = BuildResultForOneNc(machineType, machineName, ncFileName,
                                    iniTime, endTime, rnd, maxPausesPerJob, burstWeights, tecCode)
        Return String.Join(Environment.NewLine, lines)
    End Function


    ''' <summary>
    ''' Writes one res_&lt;name&gt;.tmp per NC file into resultsFolder. sDate limits the work to
    ''' files last written on that date. fixedResults pins listed files to given start and end
    ''' times, and every other file is placed around them.
    ''' </summary>
    Public Sub SimulateResults(
        machineType As String,
        machineName As String,
        currentProgramFolder As String,
        Optional resultsFolder As String = "D:\results",
        Optional maxPausesPerJob As Integer = 2,
        Optional burstWeights As Integer() = Nothing,
        Optional RemoveFileInDir As Boolean = False,
        Optional sDate As DateTime? = Nothing,
        Optional fixedResults As List(Of FixedResultInfo) = Nothing)

        ' Cancella result.log (se presente) all'avvio
        Try
            ' Delete failures are swallowed so a locked log cannot stop the run; after a
            ' successful delete the log holds only this run's anomalies.
            If File.Exists(LogPath) Then
                File.Delete(LogPath)
            End If
        Catch
        End Try

        If Not Directory.Exists(currentProgramFolder) Then
            Throw New DirectoryNotFoundException($"Cartella non trovata: {currentProgramFolder}")
        End If

        ' With RemoveFileInDir the whole folder is deleted and recreated, subfolders included;
        ' without it, older results with other names stay in place.
        If Directory.Exists(resultsFolder) Then
            If RemoveFileInDir = True Then RemoveFilesInDir(resultsFolder)
        Else
            Directory.CreateDirectory(resultsFolder)
        End If

        ' Elenco NC nella cartella corrente
        Dim ncFiles = Directory.GetFiles(currentProgramFolder, "*.nc", SearchOption.TopDirectoryOnly) _
                               .Select(Function(p) New NcFile With {
                                   .Path = p,
                                   .Name = Path.GetFileName(p),
                                   .WriteTime = File.GetLastWriteTime(p)
                               }) _
                               .OrderBy(Function(f) f.WriteTime) _
                               .ThenBy(Function(f) f.Name) _
                               .ToList()

        ' ===== FILTRO PER DATA OPZIONALE =====
        If sDate IsNot Nothing Then
            ' Only the calendar date counts; e.g. sDate 05/03 14:30 keeps files written at any
            ' time on 05/03.
            Dim targetDate As Date = sDate.Value.Date

            ncFiles = ncFiles.Where(Function(f) f.WriteTime.Date = targetDate).ToList()
        End If

        ' By this point the results folder already exists or has been emptied, even though nothing
        ' is written.
        If ncFiles.Count = 0 Then Exit Sub


        ' Processa per GIORNO (basato sulla WriteTime), per evitare sovrapposizioni
        For Each dayGroup In ncFiles.GroupBy(Function(f) f.WriteTime.Date).OrderBy(Function(g) g.Key)
            ' Within the day, files are ordered by write time and then by name for ties; every
            ' per-job array index below refers to this order.
            Dim filesOfDay = dayGroup.OrderBy(Function(f) f.WriteTime).ThenBy(Function(f) f.Name).ToList()
            If filesOfDay.Count = 0 Then Continue For

            ' Finestra temporale del giorno: dalle 00:00:00 alle 23:59:00
            Dim dayStart As DateTime = dayGroup.Key
            ' The window ends at 23:59:00, so the last minute of the day is never used, and the
            ' free time is 1439 minutes when nothing is fixed.
            Dim dayEndLimit As DateTime = dayGroup.Key.AddHours(23).AddMinutes(59)

            Dim totalJobs As Integer = filesOfDay.Count


            ' === RESULT FISSI (priorità totale sul giorno) ===
            Dim fixedForDay As List(Of FixedResultInfo) = Nothing
            Dim fixedByFileName As Dictionary(Of String, FixedResultInfo) = Nothing

            If fixedResults IsNot Nothing AndAlso fixedResults.Count > 0 Then
                ' A fixed result belongs to this day only when its Start falls on the same date;
                ' an End past the window is clipped below.
                fixedForDay = fixedResults.Where(Function(fr) fr.Start.Date = dayStart).ToList()

                If fixedForDay.Count > 0 Then
                    ' Names match case-insensitively, and for duplicate names only the first entry
                    ' is kept.
                    fixedByFileName = fixedForDay _
                    .GroupBy(Function(fr) fr.FileName, StringComparer.OrdinalIgnoreCase) _
                    .ToDictionary(Function(g) g.Key, Function(g) g.First(),
                                  StringComparer.OrdinalIgnoreCase)
                End If
            End If

            ' Array risultati fissi per NC del giorno
            Dim fixedStartByFile(totalJobs - 1) As DateTime?
            ' Both arrays start as Nothing. After allocation, every index holds its chosen start
            ' and end, whether the job was fixed or simulated.
            Dim fixedEndByFile(totalJobs - 1) As DateTime?

            ' Intervalli fissi nel giorno
            Dim fixedIntervals As New List(Of TimeInterval)()

            If fixedByFileName IsNot Nothing Then
                For idx As Integer = 0 To totalJobs - 1
                    Dim fInfo = filesOfDay(idx)
                    Dim fixedRes As FixedResultInfo = Nothing

                    ' Fixed results whose FileName matches none of this day's NC files are
                    ' ignored.
                    If fixedByFileName.TryGetValue(fInfo.Name, fixedRes) Then

                        Dim fStart As DateTime = fixedRes.Start
                        Dim fEnd As DateTime = fixedRes.End

                        ' Clip all'intervallo della giornata
                        If fStart < dayStart Then fStart = dayStart
                        If fEnd > dayEndLimit Then fEnd = dayEndLimit
                        ' A fixed slot that ends before it starts, including after clipping,
                        ' becomes one minute long.
                        If fEnd < fStart Then fEnd = fStart.AddMinutes(1)

                        fixedStartByFile(idx) = fStart
                        fixedEndByFile(idx) = fEnd

                        fixedIntervals.Add(New TimeInterval With {
                            .Start = fStart,
                            .End = fEnd,
                            .Cursor = fStart
                        })
                    End If
                Next
            End If

            ' Sottrai i fissi dall'intervallo libero (00:00–23:59)
            Dim freeIntervals As New List(Of TimeInterval)()

            If fixedIntervals.Count = 0 Then
                freeIntervals.Add(New TimeInterval With {
                .Start = dayStart,
                .End = dayEndLimit,
                .Cursor = dayStart
            })
            Else
                ' Ordina e fonde gli intervalli fissi sovrapposti
                Dim fixedSorted = fixedIntervals.OrderBy(Function(iv) iv.Start).ToList()
                Dim merged As New List(Of TimeInterval)()
                Dim curMerged As New TimeInterval With {
                .Start = fixedSorted(0).Start,
                .End = fixedSorted(0).End,
                .Cursor = fixedSorted(0).Start
            }

                ' Slots that overlap or touch (Start equal to the current End) are merged; e.g.
                ' 08:00–09:00 and 08:30–10:00 become 08:00–10:00.
                For i As Integer = 1 To fixedSorted.Count - 1
                    Dim iv = fixedSorted(i)
                    If iv.Start <= curMerged.End Then
                        If iv.End > curMerged.End Then
                            curMerged.End = iv.End
                        End If
                    Else
                        merged.Add(curMerged)
                        curMerged = New TimeInterval With {
                        .Start = iv.Start,
                        .End = iv.End,
                        .Cursor = iv.Start
                    }
                    End If
                Next
                merged.Add(curMerged)

                ' Costruisci intervalli liberi complementari
                Dim curPos As DateTime = dayStart

                ' Walks the merged slots in order and adds the gap before each one as a free
                ' interval; zero-length gaps are skipped.
                For Each mi In merged
                    If mi.Start > curPos Then
                        freeIntervals.Add(New TimeInterval With {
                        .Start = curPos,
                        .End = mi.Start,
                        .Cursor = curPos
                    })
                    End If
                    curPos = mi.End
                Next

                ' Adds the tail gap from the last fixed end to 23:59; when fixed slots cover the
                ' whole window, no free interval is left.
                If curPos < dayEndLimit Then
                    freeIntervals.Add(New TimeInterval With {
                    .Start = curPos,
                    .End = dayEndLimit,
                    .Cursor = curPos
                })
                End If
            End If

            If freeIntervals.Count = 0 Then
                ' Only logged. Simulated jobs then keep zero durations and end up in the
                ' last-resort slot below.
                LogAnomaly($"[NO-FREE] {dayStart:dd/MM/yyyy} nessun intervallo libero per job simulati.")
            End If


            ' ===== DISTRIBUZIONE DEI JOB "SIMULATI" NEGLI INTERVALLI LIBERI =====

            ' Indici dei job che NON hanno un risultato fisso
            Dim simulatedIndices As New List(Of Integer)()

            ' Every file without a fixed slot is simulated.
            For idx As Integer = 0 To totalJobs - 1
                If fixedStartByFile(idx) Is Nothing Then
                    simulatedIndices.Add(idx)
                End If
            Next

            ' Preparo durata e offset per ogni job simulato
            Dim cycleOffsetByIndex(totalJobs - 1) As Double
            ' For each job, the offset is the idle minutes before the program starts and the
            ' duration is its run minutes; both stay 0 for fixed jobs.
            Dim cycleDurByIndex(totalJobs - 1) As Double

            If simulatedIndices.Count > 0 AndAlso freeIntervals.Count > 0 Then

                ' All free minutes are shared out, so the simulated jobs together fill the free
                ' time end to end.
                Dim totalFreeMinutes As Double =
                freeIntervals.Sum(Function(iv) (iv.End - iv.Start).TotalMinutes)

                If totalFreeMinutes <= 0 Then

                    LogAnomaly($"[NO-FREE-MINUTES] {dayStart:dd/MM/yyyy}")

                Else
                    ' Pesi in base alla dimensione dei file NC
                    Dim sizeBytesByIndex As New Dictionary(Of Integer, Double)()
                    Dim totalSizeBytes As Double = 0

                    For Each idx In simulatedIndices
                        Dim fi As New FileInfo(filesOfDay(idx).Path)
                        Dim sz As Long = fi.Length
                        ' An empty file counts as one byte, so it still gets a share and the total
                        ' cannot be zero.
                        If sz <= 0 Then sz = 1
                        sizeBytesByIndex(idx) = CDbl(sz)
                        totalSizeBytes += sz
                    Next

                    If totalSizeBytes <= 0 Then totalSizeBytes = simulatedIndices.Count

                    ' Durata complessiva assegnata a ciascun job simulato (proporzionale al peso)
                    Dim cycleDurForSimIndex As New Dictionary(Of Integer, Double)()

                    ' Example: 1439 free minutes and two files of 3000 and 1000 bytes give 1079.25
                    ' and 359.75 minutes.
                    For Each idx In simulatedIndices
                        Dim proportion =
                            sizeBytesByIndex(idx) / totalSizeBytes
                        cycleDurForSimIndex(idx) = totalFreeMinutes * proportion
                    Next

                    ' There is one generator per day, seeded from the day and the first file's
                    ' name, and offsets are drawn in simulatedIndices order.
                    Dim rnd = New Random(
                        dayStart.GetHashCode() Xor filesOfDay(0).Name.GetHashCode()
                    )

                    For Each idx In simulatedIndices
                        Dim totalDur = cycleDurForSimIndex(idx)

                        ' Short shares are split in half; e.g. 8 minutes gives 4 offset and 4 run.
                        ' Below 2 minutes the 1-minute floors make the total exceed the share, so
                        ' a 1-minute share becomes 1 + 1.
                        If totalDur <= 10 Then
                            ' Caso semplice: split 50/50
                            Dim cc = totalDur / 2
                            cycleOffsetByIndex(idx) = Math.Max(1, cc)
                            cycleDurByIndex(idx) = Math.Max(1, totalDur - cycleOffsetByIndex(idx))
                        Else
                            ' Valore casuale tra 5 e 30 minuti (entro la durata disponibile)
                            Dim minOff As Double = 5
                            ' The offset is drawn in [5, min(30, total−5)], which leaves at least
                            ' 5 run minutes. For example, 100 minutes with a draw of 0.4 gives
                            ' offset 15 and run 85, and a 12-minute share gets an offset between 5
                            ' and 7.
                            Dim maxOff = Math.Min(30, totalDur - 5)

                            If maxOff < minOff Then maxOff = minOff

                            Dim rnd01 = rnd.NextDouble()
                            Dim offMinutes = minOff + rnd01 * (maxOff - minOff)

                            cycleOffsetByIndex(idx) = offMinutes
                            cycleDurByIndex(idx) = Math.Max(5, totalDur - offMinutes)
                        End If
                    Next
                End If
            End If

            ' ===== ALLOCAZIONE FINALE SU intervalli liberi =====

            For Each idx In simulatedIndices

                ' cycleOffsetByIndex is the gap from the interval cursor to the program start.
                ' cycleDurByIndex is the length from start to end.
                Dim totalDur = cycleOffsetByIndex(idx) + cycleDurByIndex(idx)

                ' Reached when no durations were computed because there was no free time; the job
                ' then asks for a 5 + 5 minute slot.
                If totalDur <= 0 Then
                    totalDur = 10
                    cycleOffsetByIndex(idx) = 5
                    cycleDurByIndex(idx) = 5
                End If

                Dim assigned As Boolean = False

                ' 1) Prova a incastrarlo nello spazio libero che resta
                For Each fi In freeIntervals
                    ' First pass is first fit: the first free interval whose cursor plus offset
                    ' plus run still fits takes the job. Its cursor then moves past the job, so
                    ' jobs placed in one interval never overlap.
                    Dim cursor = fi.Cursor
                    Dim freeEnd = fi.End

                    If cursor >= freeEnd Then Continue For

                    If cursor.AddMinutes(totalDur) <= freeEnd Then
                        Dim s = cursor.AddMinutes(cycleOffsetByIndex(idx))
                        Dim e = s.AddMinutes(cycleDurByIndex(idx))

                        fixedStartByFile(idx) = s
                        fixedEndByFile(idx) = e

                        fi.Cursor = cursor.AddMinutes(totalDur)
                        assigned = True
                        Exit For
                    End If
                Next

                ' 2) Se non trova spazio, prova a incastrare solo la durata di offset;
                '    in ultima istanza lo colloca alla fine della giornata.
                If Not assigned Then

                    Dim s As DateTime

                    ' Second pass drops the offset: the job starts exactly at a cursor if its run
                    ' alone fits, and that cursor moves to the job's end.
                    Dim forcedDur = cycleDurByIndex(idx)

                    Dim forcedAssigned As Boolean = False

                    For Each fi In freeIntervals
                        Dim cursor = fi.Cursor
                        Dim freeEnd = fi.End

                        If cursor >= freeEnd Then Continue For

                        If cursor.AddMinutes(forcedDur) <= freeEnd Then
                            s = cursor

                            Dim e = s.AddMinutes(cycleDurByIndex(idx))

                            fixedStartByFile(idx) = s
                            fixedEndByFile(idx) = e

                            fi.Cursor = e
                            forcedAssigned = True
                            Exit For
                        End If
                    Next

                    ' Every job that reaches this point gets the same 23:54–23:59 slot, and the
                    ' log records the total minutes it asked for.
                    If Not forcedAssigned Then
                        LogAnomaly($"[NO-SLOT] {dayStart:dd/MM/yyyy} {filesOfDay(idx).Name} richiesti {totalDur.ToString("0.0", CultureInfo.InvariantCulture)} minuti.")

                        ' Ultima risorsa: ultimi 5 minuti della giornata
                        Dim lastFreeTime As DateTime = dayEndLimit
                        fixedStartByFile(idx) = lastFreeTime.AddMinutes(-5)
                        fixedEndByFile(idx) = lastFreeTime
                    End If

                End If
            Next

            ' ===== AGGIORNA TIMESTAMP NC =====
            AdjustNcTimestamps(filesOfDay, dayStart)

            ' ===== GENERA RESULTS =====
            For idx As Integer = 0 To totalJobs - 1
                Dim f = filesOfDay(idx)

                Dim s, e As DateTime
                If fixedStartByFile(idx) IsNot Nothing AndAlso fixedEndByFile(idx) IsNot Nothing Then
                    s = fixedStartByFile(idx).Value
                    e = fixedEndByFile(idx).Value
                Else
                    ' fallback improbabile: distribuisci leggermente
                    s = dayStart.AddMinutes(5 * idx)
                    e = s.AddMinutes(10)
                End If

                ' Each result gets its own generator, seeded from the file name and its assigned
                ' start, separate from the day generator.
                Dim rnd = MakeDeterministicRandom(f.Name, s)
                Dim tecCode = PickTechCode(rnd)

                Dim lines = BuildResultForOneNc(machineType, machineName, f.Name,
                                        s, e, rnd, maxPausesPerJob, burstWeights, tecCode)

                Dim baseName = Path.GetFileNameWithoutExtension(f.Name)
                Dim outTmp = Path.Combine(resultsFolder, $"res_{baseName}.tmp")

                ' Written as UTF-8 without a byte-order mark.
                File.WriteAllLines(outTmp, lines, New UTF8Encoding(False))

                ' The last line is always the tail event, so the result file is stamped with the
                ' job's end time; failures to set the times are ignored.
                Dim finalDate As DateTime? = ExtractLastDateTime(lines)
                If finalDate.HasValue Then
                    Try
                        File.SetCreationTime(outTmp, finalDate.Value)
                        File.SetLastWriteTime(outTmp, finalDate.Value)
                    Catch
                    End Try
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Deletes the folder and everything in it, then recreates it empty; exceptions from either
    ''' call reach SimulateResults.
    ''' </summary>
    Private Sub RemoveFilesInDir(folderPath As String)
        ' Svuota completamente la cartella
        Directory.Delete(folderPath, True)
        Directory.CreateDirectory(folderPath)
    End Sub


    ' ----- Helpers robustezza / trasparenza -----
    Private Sub AdjustNcTimestamps(files As List(Of NcFile), dayStart As DateTime)
        ' Retrodata i file NC prima del dayStart, a passi di 2 minuti:
        ' l'ultimo NC risulta 2 minuti prima del dayStart.
        Dim totalJobs As Integer = files.Count
        ' Files are moved back in two-minute steps, and the first file in the day order is moved
        ' farthest back.
        Dim intervalVirtualTime As Integer = 2

        For idx As Integer = 0 To totalJobs - 1

            Dim f = files(idx)

            ' Indici minori ricevono orari più lontani nel passato
            Dim minuteDiff As Integer = (totalJobs - idx) * intervalVirtualTime

            ' Example with three files and a midnight dayStart: indices 0, 1 and 2 get 23:54,
            ' 23:56 and 23:58 of the previous day. The NC files then carry that earlier date, so a
            ' later run groups or filters them under it.
            Dim virtualEnd As DateTime = dayStart.AddMinutes(-minuteDiff)

            ' aggiorna date-time del file NC
            Try
                File.SetCreationTime(f.Path, virtualEnd)
                File.SetLastAccessTime(f.Path, virtualEnd)
                File.SetLastWriteTime(f.Path, virtualEnd)
            Catch
                ' errori ignorati
            End Try

            ' The in-memory entry is updated even when setting the file times failed.
            f.WriteTime = virtualEnd
        Next
    End Sub


    ''' <summary>
    ''' Produces a head record with the full machine state at startTime, then intermediate records
    ''' that carry only the changed fields plus DateTime, then a tail record at endTime.
    ''' </summary>
    Private Function BuildResultForOneNc(machineType As String, machineName As String,
                                         currentProgram As String,
                                         startTime As DateTime, endTime As DateTime,
                                         rnd As Random,
                                         maxPausesPerJob As Integer,
                                         burstWeights As Integer(),
                                         technologyCode As Integer) As List(Of String)

        Dim lines As New List(Of String)()
        Dim dtFmt As String = "dd/MM/yyyy HH:mm:ss"

        ' ===== Evento iniziale =====
        Dim head = New With {
            .MachineType = machineType,
            .MachineName = machineName,
            .DataValid = 1,
            .MachineStatus = 70,
            .CurrentProgram = currentProgram,
            .ProgramStatus = 2,
            .ProgramDateTimePreview = String.Format("0001-01-01T{0:00}:{1:00}:{2:00}", rnd.Next(0, 3), rnd.Next(0, 60), rnd.Next(0, 60)),
            .CurrentTechnologyCode = technologyCode,
            .TubePieceCounter = 0,
            .ExeProgramDoneCounter = 0,
            .LaserComm = 1,
            .LaserStatus = 2,
            .LaserPower = BasePower(rnd),
            .DateTime = startTime.ToString(dtFmt, ItCulture)
        }
        lines.Add(ToFlatJson(head))

        ' ===== Eventi intermedi =====
        Dim t As DateTime = startTime
        Dim pausesUsed As Integer = 0

        ' Continua a emettere eventi a intervalli di tempo randomici, fino a che il tempo arriva a circa 5 secondi da endTime
        While t < endTime.AddSeconds(-5)

            ' intervalli casuali tra altri eventi: da 0 a 5 secondi
            Dim [step] As Integer = rnd.Next(0, 6)
            ' Steps are 0 to 5 seconds, so several records can share one timestamp.
            t = t.AddSeconds([step])

            If t >= endTime Then Exit While

            ' Inserisce o meno una pausa, con probabilità molto bassa
            Dim doPause As Boolean = pausesUsed < maxPausesPerJob AndAlso (endTime - t).TotalSeconds > 15
            ' Pauses are possible only while under the cap and with more than 15 seconds left. A
            ' pause needs r < 0.06; otherwise r < 0.95 gives a burst and the rest give a preview
            ' record. When no pause is possible, r < 0.06 also gives a burst.
            Dim r = rnd.NextDouble()

            If doPause AndAlso r < 0.06 Then
                ' t is passed ByRef and comes back 4 to 10 seconds later, so the loop resumes
                ' after the pause.
                EmitPauseResume(lines, t, endTime, rnd, dtFmt)
                pausesUsed += 1
            ElseIf r < 0.95 Then
                ' Evento normale a distribuzione della potenza
                EmitPowerBurst(lines, t, rnd, dtFmt, burstWeights)
            Else
                ' 1 record con anteprima data/ora programma
                lines.Add(ToFlatJson(New With {
                    .ProgramDateTimePreview = String.Format("0001-01-01T{0:00}:{1:00}:{2:00}", rnd.Next(0, 3), rnd.Next(0, 60), rnd.Next(0, 60)),
                    .DateTime = t.ToString(dtFmt, ItCulture)
                }))
            End If
        End While

        ' ===== Evento finale: stato programma 3 =====
        Dim tail = New With {
            .DataValid = 1,
            .MachineStatus = 100,
            .ProgramStatus = 3,
            .CurrentTechnologyCode = technologyCode,
            .TubePieceCounter = 0,
            .ExeProgramDoneCounter = 1,
            .LaserComm = 1,
            .LaserStatus = 2,
            .LaserPower = 0,
            .DateTime = endTime.ToString(dtFmt, ItCulture)
        }
        ' Always the final line, and it carries endTime, which ExtractLastDateTime later reads
        ' back.
        lines.Add(ToFlatJson(tail))

        Return lines
    End Function

    ''' <summary>
    ''' Writes 1 to 5 power records at the same timestamp, with the count chosen by
    ''' WeightedBurstCount.
    ''' </summary>
    Private Sub EmitPowerBurst(lines As List(Of String), atTime As DateTime, rnd As Random, dtFmt As String, burstWeights As Integer())
        Dim n As Integer = WeightedBurstCount(rnd, burstWeights)
        For i As Integer = 1 To n
            lines.Add(ToFlatJson(New With {.LaserPower = PowerJitter(rnd), .DateTime = atTime.ToString(dtFmt, ItCulture)}))
        Next
    End Sub


    ''' <summary>
    ''' Always writes the first state record at t. Each next record comes 2 to 5 seconds after the
    ''' previous one and is dropped once t reaches endLimit. A burst at the resume time follows only
    ''' while t is still before endLimit.
    ''' </summary>
    Private Sub EmitPauseResume(lines As List(Of String), ByRef t As DateTime, endLimit As DateTime, rnd As Random, dtFmt As String)

        lines.Add(ToFlatJson(New With {.MachineStatus = 50, .DateTime = t.ToString(dtFmt, ItCulture)}))

        t = t.AddSeconds(rnd.Next(2, 6))
        If t < endLimit Then
            lines.Add(ToFlatJson(New With {.MachineStatus = 100, .DateTime = t.ToString(dtFmt, ItCulture)}))
        End If

        t = t.AddSeconds(rnd.Next(2, 6))
        If t < endLimit Then
            lines.Add(ToFlatJson(New With {.MachineStatus = 70, .ProgramStatus = 2, .DateTime = t.ToString(dtFmt, ItCulture)}))
        End If

        ' ===== Piccolo "burst" di risultati dopo la ripartenza =====
        If t < endLimit Then
            ' Uses the default weights and ignores the caller's burstWeights.
            Dim n As Integer = Math.Max(1, WeightedBurstCount(rnd, Nothing))
            For i As Integer = 1 To n
                lines.Add(ToFlatJson(New With {.LaserPower = PowerJitter(rnd), .DateTime = t.ToString(dtFmt, ItCulture)}))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prefixes the local time, appends one line, and drops any I/O error.
    ''' </summary>
    Private Sub LogAnomaly(msg As String)
        Try
            Dim line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg & Environment.NewLine
            File.AppendAllText(LogPath, line, Encoding.UTF8)
        Catch
            ' log mai bloccante
        End Try
    End Sub

    ''' <summary>
    ''' Uniform pick over the table; Next excludes its upper bound, so every entry, and only those
    ''' entries, can be returned.
    ''' </summary>
    Private Function PickTechCode(rnd As Random) As Integer
        Dim i As Integer = rnd.Next(0, AllowedTechCodes.Length)
        Return AllowedTechCodes(i)
    End Function


    ''' <summary>
    ''' Uses the defaults unless weights has exactly five entries with a positive sum. With the
    ''' defaults the total is 54 and pick is 1..54, so 1–21 gives 1, 22–36 gives 2, 37–46 gives 3,
    ''' 47–51 gives 4 and 52–54 gives 5.
    ''' </summary>
    Private Function WeightedBurstCount(rnd As Random, weights As Integer()) As Integer
        Dim w = weights
        If w Is Nothing OrElse w.Length <> 5 OrElse w.Sum() <= 0 Then
            w = {21, 15, 10, 5, 3} ' default per 1..5
        End If
        Dim total As Integer = w.Sum()
        Dim pick As Integer = rnd.Next(1, total + 1)

        Dim acc As Integer = 0
        For i As Integer = 0 To 4
            acc += w(i)
            If pick <= acc Then Return i + 1
        Next
        Return 1 ' fallback sicurezza
    End Function


    Private Function BasePower(rnd As Random) As Integer
        Return 4000 + rnd.Next(-150, 151) ' 3850..4150
    End Function

    Private Function PowerJitter(rnd As Random) As Integer
        Return 4000 + rnd.Next(-250, 251) ' 3750..4250
    End Function

    ''' <summary>
    ''' Serialises an object's public properties into a one-line JSON object by hand. Strings get
    ''' their quotes escaped, integer types are written bare with invariant digits, DateTime values
    ''' use the dd/MM/yyyy pattern, Booleans become true/false, and anything else is quoted via the
    ''' Italian culture.
    ''' </summary>
    Private Function ToFlatJson(obj As Object) As String
        Dim sb As New StringBuilder()
        sb.Append("{"c)
        Dim first As Boolean = True

        For Each p In obj.GetType().GetProperties()
            ' Adds a comma before every property except the first.
            If Not first Then sb.Append(","c) Else first = False
            Dim name = p.Name
            Dim val = p.GetValue(obj, Nothing)

            sb.Append("""").Append(name).Append(""":")
            If TypeOf val Is String Then
                sb.Append("""").Append(CStr(val).Replace("""", "\""")).Append(""""c)
            ElseIf TypeOf val Is Integer OrElse TypeOf val Is Long OrElse TypeOf val Is Short OrElse TypeOf val Is Byte Then
                sb.Append(Convert.ToString(val, CultureInfo.InvariantCulture))
            ElseIf TypeOf val Is DateTime Then
                ' Se hai proprietà DateTime, formattale in stile it
                sb.Append("""").Append(CDate(val).ToString("dd/MM/yyyy HH:mm:ss", ItCulture)).Append(""""c)
            ElseIf TypeOf val Is Boolean Then
                sb.Append(If(CBool(val), "true", "false"))
            Else
                sb.Append("""").Append(Convert.ToString(val, ItCulture)).Append(""""c)
            End If
        Next

        sb.Append("}"c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Scans from the last line backward and returns the first DateTime that parses exactly as
    ''' dd/MM/yyyy HH:mm:ss, or Nothing when no line has one.
    ''' </summary>
    Private Function ExtractLastDateTime(lines As List(Of String)) As DateTime?
        ' Prende l'ultimo record che contiene "DateTime":"dd/MM/yyyy HH:mm:ss"
        For i = lines.Count - 1 To 0 Step -1
            Dim ln = lines(i)
            Dim pos = ln.IndexOf("""DateTime"":""", StringComparison.Ordinal)
            If pos >= 0 Then
                pos += """DateTime"":""".Length
                Dim endPos = ln.IndexOf("""", pos, StringComparison.Ordinal)
                If endPos > pos Then
                    Dim dtStr = ln.Substring(pos, endPos - pos)
                    Dim res As DateTime
                    If DateTime.TryParseExact(dtStr, "dd/MM/yyyy HH:mm:ss", ItCulture, DateTimeStyles.None, res) Then
                        Return res
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The seed is the XOR of the name's and the time's hash codes, so equal inputs in the same
    ''' process give the same sequence.
    ''' </summary>
    Private Function MakeDeterministicRandom(name As String, referenceTime As DateTime) As Random
        ' Seed deterministico per file+tempo
        Dim seed = name.GetHashCode() Xor referenceTime.GetHashCode()
        Return New Random(seed)
    End Function

    ''' <summary>
    ''' One listed NC file. WriteTime is used for sorting and grouping, and AdjustNcTimestamps
    ''' overwrites it afterwards.
    ''' </summary>
    Private Class NcFile
        Public Property Path As String
        Public Property Name As String
        Public Property WriteTime As DateTime
    End Class

    ''' <summary>
    ''' A time span used for fixed, merged and free slots; only free slots use Cursor during
    ''' allocation.
    ''' </summary>
    Private Class TimeInterval
        Public Property Start As DateTime   ' inizio intervallo
        Public Property [End] As DateTime   ' fine intervallo
        ''' <summary>
        ''' Starts at Start and only moves forward as jobs are placed; once it reaches End, the
        ''' interval is skipped.
        ''' </summary>
        Public Property Cursor As DateTime   ' "puntatore" usato in fase di assegnazione
    End Class

End Module
