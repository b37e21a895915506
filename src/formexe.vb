Public Class formexe

    ''' <summary>
    ''' Starts reading the history file (a first read at once, then one each minute), or stops it.
    ''' </summary>
    Private Sub Demarrer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Demarrer.Click
        If Timer1.Enabled Then
            WS3600Dll.running = False
            Timer1.Stop()
            Demarrer.Text = "Démarrer"
        Else
            WS3600Dll.NomFich = NomFichier.Text
            WS3600Dll.running = True
            DB.db.Lecture_en_cours = False
            Timer1.Start()
            Demarrer.Text = "Arrêter"
            Timer1_Tick(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' A message box inside Lit_Fichier lets ticks through, hence the guard.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If DB.db.Lecture_en_cours Then Exit Sub
        DB.db.Lecture_en_cours = True
        WS3600Dll.Lit_Fichier()
    End Sub

    ''' <summary>
    ''' The last record read from the file.
    ''' </summary>
    Public Sub MaJ_textB()
        LastFichRecTZ.Text = WS3600Dll.LastFichRecTZ.ToString
        LastFichTstamp.Text = WS3600Dll.LastFichTstamp.ToString
    End Sub

    ''' <summary>
    ''' The values of the current record, with their units.
    ''' </summary>
    Public Sub Affiche_Data()
        Dim d As DB.db._DATARECORD = DB.db.DataRecord
        Donnees.Text = "Date : " & d.recdateTZ & vbCrLf & _
            "Température intérieure : " & d.insideTemp & " °C" & vbCrLf & _
            "Température extérieure : " & d.outsideTemp & " °C" & vbCrLf & _
            "Humidité intérieure : " & d.insideHum & " %" & vbCrLf & _
            "Humidité extérieure : " & d.outsideHum & " %" & vbCrLf & _
            "Point de rosée : " & d.dewpoint & " °C" & vbCrLf & _
            "Refroidissement éolien : " & d.windchill & " °C" & vbCrLf & _
            "Pression : " & d.barometer & " hPa" & vbCrLf & _
            "Pression au niveau de la mer : " & d.sealevelpressure & " hPa" & vbCrLf & _
            "Vent : " & d.windSpeed & " km/h" & vbCrLf & _
            "Rafale : " & d.hiWindSpeed & " km/h" & vbCrLf & _
            "Direction du vent : " & d.windDirection & " °" & vbCrLf & _
            "Pluie : " & d.rain & " mm" & vbCrLf & _
            "Pluie totale : " & d.rain_total & " mm"
    End Sub
End Class
