' Reads a weather station's history file of fixed 56-byte records and hands every record newer
' than the last stored one to DB.db for storage and to formexe for display. Lit_Fichier drives
' each pass. History_exists and Date_fichier check the file, and Ouvre_histo opens it into the
' shared F_S. Each record is unpacked into HRec, converted by Calc_decal_horaire and TS2Dat,
' filtered and cleaned, then passed on. The shared running flag can stop a pass before reading or
' between records, and DB.db.LastDBTstamp moves forward as records are stored, so later records in
' the same pass are compared with the newest one.
Imports System.IO
Imports System.Runtime.InteropServices
Public Class WS3600Dll
    Public Shared DataRecord As DB.db._DATARECORD

    Public Shared lastTimestamp As String
    Public Shared NomFich As String
    ''' <summary>
    ''' Wraps F_S during a pass; closing the reader also closes the underlying stream.
    ''' </summary>
    Private Shared binreader As BinaryReader
    Public Shared LastFichRecTZ As ULong
    Public Shared LastFichTstamp As ULong
    Public Shared LastDBTZ As ULong
    Public Shared LastDBTstamp As ULong
    Public Shared lastTimestampUnix As ULong
    ''' <summary>
    ''' Checked before reading and before each record; History_exists clears it when the user
    ''' chooses to stop.
    ''' </summary>
    Public Shared running As Boolean
    Private Shared NumOfRows As Integer
    Public Shared D_F As DateTime
    ''' <summary>
    ''' Set by Ouvre_histo and closed and cleared by Lit_Fichier, so every pass must open the file
    ''' again.
    ''' </summary>
    Public Shared F_S As FileStream
    Public Shared X_50 As Boolean
    Private Shared Decalage_horaire As Short
    ''' <summary>
    ''' Fields are read in declared order from each record. Their marshaled sizes (8 for the OLE date, 4
    ''' for each Single and Integer) add up to the 56 bytes per record that Lit_Fichier checks.
    ''' Adding, removing or reordering fields breaks every read.
    ''' </summary>
    Structure HRec
        Dim Data As Double
        Dim PAbs As Single
        Dim PRel As Single
        Dim Vent As Single
        Dim DirV As Integer
        Dim Gust As Single
        Dim Pluja As Single
        Dim PlujaR As Single
        Dim TempI As Single
        Dim TempO As Single
        Dim HumI As Single
        Dim HumO As Single
        Dim Marca As Integer
    End Structure
    ''' <summary>
    ''' Blocks the calling thread for the given milliseconds; used for the one-second waits between
    ''' retries.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Shared Function Date2Ts(ByRef MaDate As ULong) As ULong
        Dim DD As ULong
        Dim DD1 As DateTime = New Date(1970, 1, 1, 0, 0, 0)
        DD = DateDiff("s", DD1, MaDate)
        Date2Ts = DD
    End Function
    ''' <summary>
    ''' Converts the local time to UTC, counts seconds since 1970-01-01 00:00 and adds 3600; the
    ''' Double is rounded into the ULong, so a UTC instant 10 seconds past that origin gives 3610.
    ''' </summary>
    Shared Function Calc_decal_horaire(ByVal MaDate As DateTime) As ULong
        Dim d_f_u As DateTime
        d_f_u = MaDate.ToUniversalTime
        Dim DD1 As DateTime = New Date(1970, 1, 1, 0, 0, 0)
        Calc_decal_horaire = ((d_f_u - DD1).TotalSeconds) + 3600
    End Function

    Public Shared Sub Lit_Fichier()

        Dim Enregistrement As HRec
        ' Starting point for the newness test below; it moves forward each time a record is
        ' stored.
        DB.db.LastDBTstamp = DB.db.TestTS1
        If (History_exists(NomFich) = False) Then ' erreur
            Exit Sub
        Else
            If (Ouvre_histo(NomFich) = False) Then
                Exit Sub
            Else
                ' Checked after opening, so a stop request closes the file before anything is
                ' read.
                If running = False Then
                    F_S.Close()
                    Exit Sub
                End If

                binreader = New BinaryReader(F_S)
                Try
                    ' A truncated file is logged by the Catch below and read again at the next pass.
                    If (binreader.BaseStream.Length Mod 56 <> 0) Then
                        Throw New Exception
                    End If
                    If binreader.BaseStream.Length >= 56 Then
                        ' The length is a multiple of 56 here, so the division is exact.
                        NumOfRows = binreader.BaseStream.Length / 56
                        binreader.BaseStream.Seek(0, SeekOrigin.Begin)
                        ' The marshaled HRec size must equal 56 for each read to stay aligned with
                        ' the records.
                        Dim bufferSize As Integer = Marshal.SizeOf(GetType(HRec))
                        For v1 = 1 To NumOfRows
                            If running = False Then
                                binreader.Close()
                                binreader = Nothing
                                GC.Collect()
                                Exit Sub
                            End If
                            Enregistrement = Nothing
                            Dim buffer() As Byte = binreader.ReadBytes(bufferSize)
                            ' The array is pinned so that PtrToStructure reads from a fixed
                            ' address; the handle is freed at the end of the iteration.
                            Dim pinnedBuffer As GCHandle = GCHandle.Alloc(buffer, _
                                                        GCHandleType.Pinned)
                            Enregistrement = _
                               DirectCast(Marshal.PtrToStructure(pinnedBuffer.AddrOfPinnedObject(), _
                                                                 Enregistrement.GetType),  _
                                                                 HRec)
                            Dim DataRecord As New DB.db._DATARECORD


                            ' The record's OLE date becomes a DateTime and then a seconds count
                            ' through Calc_decal_horaire.
                            DataRecord.packedTime = Calc_decal_horaire(Date.FromOADate(Enregistrement.Data))

                            Console.WriteLine(" ")
                            DataRecord.recdate = TS2Dat(DataRecord.packedTime)
                            LastFichRecTZ = DB.db.Ts2DatTZ(DataRecord.packedTime)
                            LastFichTstamp = DataRecord.packedTime

                            Dim ShortVal As Int64
                            ' Minutes since the last stored record. VB's / gives a Double that is
                            ' rounded to even on assignment, so 90 seconds gives 2, and 30 seconds
                            ' gives 0, which skips the record.
                            ShortVal = ((CLng(DataRecord.packedTime) - CLng(DB.db.LastDBTstamp)) / 60)
                            If ShortVal > 0 Then
                                ' A two-day gap of 2880 minutes is stored as 255.
                                If ShortVal > 255 Then ShortVal = 255
                                DataRecord.archiveInterval = ShortVal
                                DataRecord.recdateTZ = DB.db.Ts2DatTZ(DataRecord.packedTime)

                                ' The checks below compare against DB.db.Old_datarecord, read
                                ' after Last_DB_DATA is called with DataRecordLive set to this
                                ' record's time.
                                DB.db.DataRecordLive = DataRecord.packedTime
                                DB.db.Last_DB_DATA()

                                If (DataRecord.packedTime) > DB.db.LastDBTstamp Then
                                    ' Raw readings above 50 keep the previous wind values;
                                    ' otherwise speed is multiplied by 3.6 and the direction index
                                    ' by 22.5, so DirV 4 gives 90.
                                    If Enregistrement.Vent > 50 Then
                                        DataRecord.windSpeed = DB.db.Old_datarecord.windSpeed
                                        DataRecord.windDirection = DB.db.Old_datarecord.windDirection
                                    Else
                                        DataRecord.windSpeed = Enregistrement.Vent * 3.6
                                        DataRecord.windDirection = Math.Round(Enregistrement.DirV * 22.5)
                                    End If
                                    ' A rise of more than 60 over the previous speed is also
                                    ' replaced by it; falls are not limited.
                                    If (DataRecord.windSpeed - DB.db.Old_datarecord.windSpeed) > 60 Then DataRecord.windSpeed = DB.db.Old_datarecord.windSpeed
                                    ' The gust falls back to the current wind speed when its raw
                                    ' value is above 50 or its rise over the previous gust is
                                    ' above 60.
                                    If Enregistrement.Gust > 50 Then DataRecord.hiWindSpeed = DataRecord.windSpeed Else DataRecord.hiWindSpeed = Enregistrement.Gust * 3.6
                                    If (DataRecord.hiWindSpeed - DB.db.Old_datarecord.hiWindSpeed) > 60 Then DataRecord.hiWindSpeed = DataRecord.windSpeed
                                    DataRecord.barometer = Enregistrement.PAbs
                                    DataRecord.sealevelpressure = Enregistrement.PRel
                                    ' With ws3650 checked, PlujaR is taken as this record's rain
                                    ' and added to the previous total; otherwise Pluja is taken as
                                    ' the total and rain is its change since the previous record.
                                    If formexe.ws3650.Checked = True Then
                                        DataRecord.rain_total = DB.db.Old_datarecord.rain_total + Enregistrement.PlujaR
                                        DataRecord.rain = Enregistrement.PlujaR
                                    Else

                                        DataRecord.rain_total = Enregistrement.Pluja
                                        ' With no previous total above 0, the first difference is
                                        ' not counted; negative results and rises above 100 both
                                        ' become 0. Totals of 12.5 then 13.0 give 0.5.
                                        If DB.db.Old_datarecord.rain_total > 0 Then
                                            DataRecord.rain = DataRecord.rain_total - DB.db.Old_datarecord.rain_total
                                        Else
                                            DataRecord.rain = 0
                                        End If
                                        If DataRecord.rain < 0 Then DataRecord.rain = 0
                                        If DataRecord.rain > 100 Then DataRecord.rain = 0
                                    End If


                                    DataRecord.insideTemp = Enregistrement.TempI
                                    DataRecord.outsideTemp = Enregistrement.TempO
                                    DataRecord.insideHum = Enregistrement.HumI
                                    DataRecord.outsideHum = Enregistrement.HumO
                                    ' Published to DB.db.DataRecord before Calcul_standards and
                                    ' the two form refreshes are called.
                                    DB.db.DataRecord = DataRecord
                                    DB.db.Calcul_standards()
                                    formexe.MaJ_textB()
                                    formexe.Affiche_Data()

                                    ' Written only past TstampInit; TstampInit and LastDBTstamp
                                    ' then take this time, so the next record's interval and
                                    ' newness are measured from it.
                                    If DataRecord.packedTime > DB.db.TstampInit Then
                                        DB.db.scharge_DB()
                                        DB.db.TstampInit = DB.db.DataRecord.packedTime
                                        DB.db.LastDBTstamp = DataRecord.packedTime
                                        formexe.LastDBRecTZ.Text = DataRecord.recdateTZ.ToString
                                        formexe.LastDBTstamp.Text = DataRecord.packedTime.ToString
                                    End If


                                End If
                            End If
                            ' Runs for every record, stored or skipped, before the pinned handle
                            ' is released.
                            Enregistrement = Nothing
                            DataRecord = Nothing
                            GC.Collect()
                            pinnedBuffer.Free()
                        Next v1
                    End If
                    binreader.Close()
                    binreader = Nothing
                    F_S.Close()
                    F_S.Dispose()
                    F_S = Nothing
                    GC.Collect()
                Catch x As Exception
                    DB.db.log(Now.ToString)
                    DB.db.log("lecture history " & x.ToString)
                    DB.db.log(" ")
                    binreader.Close()
                    binreader = Nothing
                    F_S.Close()
                    F_S.Dispose()
                    F_S = Nothing
                    GC.Collect()
                End Try

                ' Reached after either outcome of the Try, but not after the early exits above.
                DB.db.Lecture_en_cours = False
            End If
        End If
    End Sub
    '**********************************************
    Private Shared Function DatUTC2TS(ByVal recdate As String) As Long
        Dim D1 As DateTime

        ' Parses recdate as yyyyMMddHHmm and treats it as local time. ToUniversalTime removes the
        ' zone offset and adding GetUtcOffset puts it back, so the result counts the wall-clock
        ' reading itself in seconds from 1970. recdate needs at least 12 digits.
        Dim localDate As New DateTime(CInt(recdate.Substring(0, 4)), CInt(recdate.Substring(4, 2)), CInt(recdate.Substring(6, 2)), CInt(recdate.Substring(8, 2)), CInt(recdate.Substring(10, 2)), 0)
        Dim D0 As DateTime
        D0 = localDate.ToUniversalTime
        Dim Z As TimeZone = TimeZone.CurrentTimeZone
        Dim Offset As TimeSpan
        Offset = Z.GetUtcOffset(D0)
        D1 = New Date(1970, 1, 1)
        Dim timestamp As Double = (D0 - D1).TotalSeconds + Offset.TotalSeconds
        DatUTC2TS = CLng(timestamp)
    End Function

    ''' <summary>
    ''' Adds TS seconds to 1970-01-01 00:00 and formats the result as yyyyMMddHHmm with no zone
    ''' conversion, dropping seconds, so TS 3600 and 3659 give the same string.
    ''' </summary>
    Private Shared Function TS2Dat(ByVal TS As ULong) As String
        Dim D1 As DateTime
        D1 = New Date(1970, 1, 1)
        TS2Dat = D1.AddSeconds(TS).ToString("yyyyMMddHHmm")

    End Function

    ''' <summary>
    ''' The file is opened for reading only and shared, so the station software can go on writing it;
    ''' the open fails only while another program holds it alone. Hence one attempt plus five
    ''' retries a second apart.
    ''' </summary>
    Private Shared Function Ouvre_histo(ByVal fichier As String) As Boolean

        ' Cleared first, so a failed open leaves F_S as Nothing.
        F_S = Nothing
        Dim ok As Boolean = False
        Try
            F_S = System.IO.File.Open(fichier, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            ok = True
        Catch e As Exception
            Dim idx1 As Int16
            For idx1 = 1 To 5
                Sleep(1000)
                Try
                    F_S = System.IO.File.Open(fichier, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    ok = True
                    ' Leaves both the loop and the Catch at once, returning True.
                    GoTo OK
                Catch e1 As Exception
                    e = e1
                End Try
            Next idx1

            ' The loop ends with idx1 at 6 only after all five retries fail; the user is then
            ' shown the message and False is returned.
            If idx1 > 5 Then
                Dim rep As MsgBoxResult
                rep = MsgBox("Problème : " & vbCr & "Le fichier est indisponible après 5 essais" & vbCr & "Vous pouvez choisir un autre fichier" & vbCr & " voulez-vous continuer ?", MsgBoxStyle.YesNo, "Problème sur " & fichier & "  :")
            End If
        End Try
OK:
        Return ok
    End Function
    ''' <summary>
    ''' Returns False only when Date_fichier fails and the user answers Yes to « Terminer ? », and
    ''' then also clears running.
    ''' </summary>
    Public Shared Function History_exists(ByVal NomFich As String) As Boolean
        Dim F As Boolean = False
        ' Reset so that a failed check leaves no earlier write time behind.
        D_F = New DateTime

        If Date_fichier(NomFich) = False Then
            Dim rep As MsgBoxResult
            rep = MsgBox("Fichier " & NomFich & "inaccessible !" & vbCr & "Terminer ?", MsgBoxStyle.YesNo, "Terminer ?")
            If rep = MsgBoxResult.Yes Then
                running = False
                Exit Function
            End If
        End If
        ' A No answer also falls through here, so the pass goes on despite the failure.
        F = True
        Return F


    End Function
    ''' <summary>
    ''' Up to five tries one second apart; a missing file fails the try. On success, D_F holds the
    ''' file's last write time.
    ''' </summary>
    Public Shared Function Date_fichier(ByVal NomFich As String) As Boolean
        Dim F As Boolean = False
        For x As Int16 = 1 To 5
            Try
                Dim infoFichier As New FileInfo(NomFich)
                If Not infoFichier.Exists Then Throw New FileNotFoundException(NomFich)
                D_F = infoFichier.LastWriteTime
                F = True
            Catch e As Exception
                ' A failure skips Exit For and waits a second before the next try.
                GoTo OK
            End Try
            ' Reached only after a successful try.
            Exit For
OK:         Sleep(1000)
        Next x
        Return F
    End Function

End Class
