''' <summary>
''' One test a job of shared/JOBS.md, each through WS3600Dll.Lit_Fichier as the window's timer calls
''' it, against the database of App.config and a history file of its own.
''' </summary>
Public Class JobsTests
    Private Shared ReadOnly Debut As New Date(2026, 3, 1, 9, 0, 0)
    ''' <summary>
    ''' Each test drives the same shared default instance of the window, so its text boxes and check
    ''' box carry over between tests unless reset.
    ''' </summary>
    Private Shared ReadOnly Fenetre As formexe = Global.WS36002SQL.My.MyProject.Forms.formexe
    Private ReadOnly Fichier As String = Path.GetTempFileName()

    ''' <summary>
    ''' Runs before each test, so every test starts with an empty table, TstampInit at 0 and the
    ''' per-record rain mode of ws3650 off.
    ''' </summary>
    Public Sub New()
        Vide()
        Fenetre.ws3650.Checked = False
    End Sub

    ''' <summary>
    ''' An empty table, as the program sees it at its start.
    ''' </summary>
    Private Shared Sub Vide()
        Using cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("ws3600").ConnectionString)
            cn.Open()
            Call New MySqlCommand("DELETE FROM archive", cn).ExecuteNonQuery()
        End Using
        DB.db.TstampInit = 0
    End Sub

    ''' <summary>
    ''' A 56-byte record of the station, minute minutes after Debut, wind direction index 4.
    ''' </summary>
    Private Shared Function Rec(ByVal minute As Integer, Optional ByVal vent As Single = 2, Optional ByVal gust As Single = 3,
                                Optional ByVal pluja As Single = 0, Optional ByVal plujaR As Single = 0,
                                Optional ByVal tempO As Single = 20, Optional ByVal humO As Single = 50) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        ' Layout: an 8-byte OADate, three Singles, an Int32, seven Singles and a final Int32, 8 +
        ' 12 + 4 + 28 + 4 = 56 bytes.
        bw.Write(Debut.AddMinutes(minute).ToOADate)
        For Each v In {1000.5F, 1013.2F, vent}
            bw.Write(v)
        Next
        ' The Integer overload writes the wind direction index as four bytes; the tests expect
        ' index 4 to be stored as 90°.
        bw.Write(4)
        For Each v In {gust, pluja, plujaR, 21.5F, tempO, 40.0F, humO}
            bw.Write(v)
        Next
        bw.Write(0)
        Return ms.ToArray
    End Function

    Private Sub Ecrit(ByVal ParamArray recs As Byte()())
        File.WriteAllBytes(Fichier, recs.SelectMany(Function(r) r).ToArray)
    End Sub

    Private Sub Lire()
        WS3600Dll.NomFich = Fichier
        WS3600Dll.running = True
        ' Set as Timer1_Tick sets it before calling Lit_Fichier, which is expected to clear it at
        ' its end.
        DB.db.Lecture_en_cours = True
        WS3600Dll.Lit_Fichier()
    End Sub

    Private Shared Function Colonne(ByVal nom As String) As Double()
        Dim t As New DataTable
        Call New MySqlDataAdapter("SELECT * FROM archive ORDER BY packedTime", ConfigurationManager.ConnectionStrings("ws3600").ConnectionString).Fill(t)
        ' Rows come in packedTime order and are rounded to two decimals, so the expected arrays
        ' can use short literals.
        Return t.Rows.Cast(Of DataRow).Select(Function(r) Math.Round(CDbl(r(nom)), 2)).ToArray
    End Function

    ''' <summary>
    ''' The record's UTC seconds since 1970 plus 3600.
    ''' </summary>
    Private Shared Function Ts(ByVal minute As Integer) As ULong
        ' Debut has no Kind, so ToUniversalTime treats it as local time; the 3600 matches
        ' Ts2DatTZ, which takes it off again.
        Return CULng((Debut.AddMinutes(minute).ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds) + 3600UL
    End Function

    <Fact>
    Public Sub Import_StoresEachRecordConverted()
        Ecrit(Rec(0, vent:=10), Rec(10), Rec(30))
        Lire()
        Assert.Equal({Ts(0), Ts(10), Ts(30)}, Colonne("packedTime").Select(Function(x) CULng(x)))
        ' The first record, with no earlier one, gets 255; later ones get the minutes since the
        ' previous record: 10 − 0 and 30 − 10.
        Assert.Equal({255.0, 10, 20}, Colonne("archiveInterval"))
        ' A file wind speed of 10 becomes 36 and one of 2 becomes 7.2, a factor of 3.6.
        Assert.Equal({36, 7.2, 7.2}, Colonne("windSpeed"))
        Assert.Equal({90.0, 90, 90}, Colonne("windDirection"))
        Dim d = Debut.AddMinutes(30)
        Assert.Equal({d.ToUniversalTime.AddHours(1).ToString("yyyyMMddHHmm"), d.ToString("yyyyMMddHHmm")},
                     {DB.db.DataRecord.recdate, DB.db.DataRecord.recdateTZ})
        Assert.Equal(d.ToString("yyyyMMddHHmm"), Fenetre.LastDBRecTZ.Text)
        Assert.Equal(Ts(30).ToString, Fenetre.LastDBTstamp.Text)
    End Sub

    <Fact>
    Public Sub Follow_StoresOnlyRecordsNewerThanTheStoredOnes()
        Ecrit(Rec(0), Rec(10))
        Lire()
        Lire()
        Assert.Equal(2, Colonne("packedTime").Length)
        ' As after a restart of the program: the baseline comes from the table alone.
        DB.db.TstampInit = 0
        ' Only the record at minute 25 is newer than the stored ones, so one row is added, with
        ' interval 25 − 10 = 15.
        Ecrit(Rec(0), Rec(10), Rec(25))
        Lire()
        Assert.Equal({255.0, 10, 15}, Colonne("archiveInterval"))
    End Sub

    <Fact>
    Public Sub DerivedValues_DewPointAndWindChillAreStored()
        Ecrit(Rec(0, vent:=5, tempO:=5, humO:=80), Rec(10, vent:=5, tempO:=15, humO:=80))
        Lire()
        ' At 5 °C and 80 %: g = ln 0.8 + 17.27 × 5 / 242.7 ≈ 0.1327, dew point = 237.7 × 0.1327 /
        ' 17.1373 ≈ 1.84.
        Assert.Equal({1.84, 11.58}, Colonne("dewpoint"))
        ' Wind 5 is stored as 18 km/h, and 18^0.16 ≈ 1.588 gives 13.12 + 3.11 − 18.06 + 3.15 ≈
        ' 1.32; at 15 °C the temperature itself is kept.
        Assert.Equal({1.32, 15}, Colonne("windchill"))
    End Sub

    <Fact>
    Public Sub Rain_IsTheDifferenceOfTotalsOrThePerRecordSum()
        Ecrit(Rec(0, pluja:=12.3F), Rec(10, pluja:=12.8F), Rec(20, pluja:=2))
        Lire()
        ' Totals of 12.3 and then 12.8 give 0.5; the drop from 12.8 to 2 gives 0, not a negative
        ' amount.
        Assert.Equal({0, 0.5, 0}, Colonne("rain"))
        Vide()
        Fenetre.ws3650.Checked = True
        Ecrit(Rec(0, plujaR:=1), Rec(10, plujaR:=2))
        Lire()
        Assert.Equal({1.0, 2}, Colonne("rain"))
        Assert.Equal({1.0, 3}, Colonne("rain_total"))
    End Sub

    <Fact>
    Public Sub Wind_ARiseOfMoreThan60KmhKeepsTheStoredSpeed()
        ' Speeds of 7.2 and then 90 km/h differ by 82.8; the test expects the stored 7.2 for both
        ' the speed and the gust of the second record.
        Ecrit(Rec(0, vent:=2, gust:=3), Rec(10, vent:=25, gust:=30))
        Lire()
        Assert.Equal({7.2, 7.2}, Colonne("windSpeed"))
        Assert.Equal({10.8, 7.2}, Colonne("hiWindSpeed"))
    End Sub

    <Fact>
    Public Sub Stop_NothingIsStored()
        Ecrit(Rec(0))
        WS3600Dll.NomFich = Fichier
        WS3600Dll.running = False
        ' Called directly with running off, not through Lire, so Lecture_en_cours is not set
        ' first.
        WS3600Dll.Lit_Fichier()
        Assert.Empty(Colonne("packedTime"))
        ' The file is released: the station software may open it for itself alone.
        File.Open(Fichier, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub TruncatedFile_IsLoggedAndReadAgainOnceWhole()
        Dim journal = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WS36002SQL.log")
        Dim avant = If(File.Exists(journal), File.ReadAllLines(journal).Length, 0)
        ' The third record is cut to its first 20 of 56 bytes, and the test expects none of the
        ' three records to be stored.
        Ecrit(Rec(0), Rec(10), Rec(20).Take(20).ToArray)
        Lire()
        Assert.Empty(Colonne("packedTime"))
        Assert.False(DB.db.Lecture_en_cours)
        Assert.Contains("lecture history", String.Join(" ", File.ReadAllLines(journal).Skip(avant)))
        Ecrit(Rec(0), Rec(10), Rec(20))
        Lire()
        Assert.Equal(3, Colonne("packedTime").Length)
    End Sub

    <Fact>
    Public Sub Display_ShowsTheCurrentAndTheLastFileRecord()
        Ecrit(Rec(0, tempO:=7.25F), Rec(10, tempO:=-3.5F))
        Lire()
        Assert.Contains("Température extérieure : " & CStr(-3.5F) & " °C", Fenetre.Donnees.Text)
        Assert.Equal(Debut.AddMinutes(10).ToString("yyyyMMddHHmm"), Fenetre.LastFichRecTZ.Text)
        Assert.Equal(Ts(10).ToString, Fenetre.LastFichTstamp.Text)
    End Sub
End Class
