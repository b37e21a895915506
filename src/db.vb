Namespace DB
    ''' <summary>
    ''' The database side of the program: the record being stored, the previous stored record,
    ''' the derived values and the log. The table (see ws3600.sql) has one column for each field
    ''' of _DATARECORD, under the same name.
    ''' </summary>
    Public Class db
        Structure _DATARECORD
            Dim packedTime As ULong
            Dim recdate As String
            Dim recdateTZ As String
            Dim archiveInterval As Byte
            Dim windSpeed As Single
            Dim windDirection As Single
            Dim hiWindSpeed As Single
            Dim barometer As Single
            Dim sealevelpressure As Single
            Dim rain_total As Single
            Dim rain As Single
            Dim insideTemp As Single
            Dim outsideTemp As Single
            Dim insideHum As Single
            Dim outsideHum As Single
            Dim dewpoint As Single
            Dim windchill As Single
        End Structure

        Public Shared DataRecord As _DATARECORD
        Public Shared Old_datarecord As _DATARECORD
        Public Shared DataRecordLive As ULong
        Public Shared LastDBTstamp As ULong
        Public Shared TstampInit As ULong
        ' Set by the window's timer while Lit_Fichier runs; Lit_Fichier clears it at its end.
        Public Shared Lecture_en_cours As Boolean

        Private Shared ReadOnly Champs As FieldInfo() = GetType(_DATARECORD).GetFields()
        Private Shared ReadOnly Noms As String() = Champs.Select(Function(f) f.Name).ToArray()
        Private Shared ReadOnly Insertion As String = "INSERT INTO archive (" & String.Join(", ", Noms) & ") VALUES (@" & String.Join(", @", Noms) & ")"

        Private Shared Function Connexion() As MySqlConnection
            Dim cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("ws3600").ConnectionString)
            cn.Open()
            Return cn
        End Function

        ''' <summary>
        ''' The packedTime of the newest stored record, 0 when the table is empty.
        ''' </summary>
        Public Shared Function TestTS1() As ULong
            Using cn = Connexion(), cmd As New MySqlCommand("SELECT COALESCE(MAX(packedTime), 0) FROM archive", cn)
                Return Convert.ToUInt64(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' Loads the newest stored record into Old_datarecord. False, with Old_datarecord empty,
        ''' when the table is empty.
        ''' </summary>
        Public Shared Function Last_DB_DATA() As Boolean
            Dim rec As ValueType = New _DATARECORD
            Last_DB_DATA = False
            Using cn = Connexion(), cmd As New MySqlCommand("SELECT * FROM archive ORDER BY packedTime DESC LIMIT 1", cn)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        For Each f In Champs
                            f.SetValue(rec, Convert.ChangeType(rd(f.Name), f.FieldType))
                        Next
                        Last_DB_DATA = True
                    End If
                End Using
            End Using
            Old_datarecord = CType(rec, _DATARECORD)
        End Function

        ''' <summary>
        ''' Stores DataRecord as one new row.
        ''' </summary>
        Public Shared Sub scharge_DB()
            Using cn = Connexion(), cmd As New MySqlCommand(Insertion, cn)
                For Each f In Champs
                    cmd.Parameters.AddWithValue("@" & f.Name, f.GetValue(DataRecord))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Dew point (Magnus formula) and wind chill of DataRecord, from its outside temperature
        ''' (°C), outside humidity (%) and wind speed (km/h). Above 10 °C or at 4.8 km/h and below,
        ''' the wind chill is the temperature itself.
        ''' </summary>
        Public Shared Sub Calcul_standards()
            Dim T As Double = DataRecord.outsideTemp
            Dim V As Double = DataRecord.windSpeed
            Dim g As Double = Math.Log(DataRecord.outsideHum / 100) + 17.27 * T / (237.7 + T)
            DataRecord.dewpoint = 237.7 * g / (17.27 - g)
            If T <= 10 And V > 4.8 Then
                DataRecord.windchill = 13.12 + 0.6215 * T - 11.37 * V ^ 0.16 + 0.3965 * T * V ^ 0.16
            Else
                DataRecord.windchill = T
            End If
        End Sub

        ''' <summary>
        ''' The record's own local time as yyyyMMddHHmm: packedTime is its UTC seconds since 1970
        ''' plus 3600 (see WS3600Dll.Calc_decal_horaire).
        ''' </summary>
        Public Shared Function Ts2DatTZ(ByVal ts As ULong) As String
            Dim D1 As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Return D1.AddSeconds(CDbl(ts) - 3600).ToLocalTime.ToString("yyyyMMddHHmm")
        End Function

        ''' <summary>
        ''' Appends a line to WS36002SQL.log beside the program.
        ''' </summary>
        Public Shared Sub log(ByVal texte As String)
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WS36002SQL.log"), texte & Environment.NewLine)
        End Sub
    End Class
End Namespace
