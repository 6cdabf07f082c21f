Imports System.IO.Ports

''' <summary>The device jobs, from the page through form1, against the device stand-in.</summary>
Public Class AppareilTests
    ''' <summary>
    ''' Three points as the page posts them: the start, a CP, and a PK with empty coordinates; the
    ''' tests below show the distances sent in metres (2.25 becomes 2250m) and the empty coordinates
    ''' sent as INVALIDE.
    ''' </summary>
    Private Const RECOS As String = "{""action"":""recos-updated"",""payload"":[" &
        "{""point"":1,""dist"":""0"",""lat"":""48.1"",""lng"":""2.1"",""type"":""DEPART""}," &
        "{""point"":2,""dist"":""1.5"",""lat"":""48.11"",""lng"":""2.11"",""type"":""CP""}," &
        "{""point"":3,""dist"":""2.25"",""lat"":"""",""lng"":"""",""type"":""PK""}]}"

    <Fact>
    Public Sub ConnecterSansTextesProposeDeLesChargerEtLesCharge()
        Using appareil As New Appareil(), appli As New Appli()
            ' Queued before connect, so the box proposing to load the texts is answered Yes rather
            ' than the default OK.
            appli.Reponses.Enqueue(DialogResult.Yes)
            appli.Poster("connect:" & appareil.Port)
            appli.Attendre("setDeviceConnectedFromVB(true, """ & appareil.Port & """)")
            appareil.AttendreLigne("aok : connexionok, txtko")
            appli.AttendreBoite("Les charger maintenant ?")
            Assert.Contains("version 1 : finiok", appareil.AttendreLigne("txt : "))
            appli.Attendre("finishTransferProgress(""Textes chargés")
            appli.Poster("connect:" & appareil.Port)
            Assert.Equal("aok : connexionok", appareil.AttendreLigne("aok : "))
        End Using
    End Sub

    <Fact>
    Public Sub UnPortMuetFinitParLeMessageDuProgrammeEtDeconnecterLeDit()
        Using muet As New Appareil(demarrerAppareil:=False), appli As New Appli()
            appli.Poster("connect:" & muet.Port)
            appli.AttendreBoite("ne répond pas")
            appli.Attendre("setDeviceConnectedFromVB(false, """ & muet.Port & """)")
            appli.Poster("disconnect")
            appli.Attendre("setDeviceConnectedFromVB(false, """")")
        End Using
    End Sub

    <Fact>
    Public Sub EnvoyerPuisRelireLesRecosCombinees()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Poster(RECOS)
            ' These jobs are started after only selecting the port, with no connect message before
            ' them.
            appli.Poster("com-changed:" & appareil.Port)
            appli.Poster("send-combined-recos")
            ' The start point (type DEPART) is not sent; the empty ZR 2..60 are kept empty.
            Assert.Equal("env0 : ZR 1 : 2 point(s) ; ZR 1 1500m/CP/48.1100000,2.1100000 2250m/PK/INVALIDE", appareil.AttendreLigne("env0 : "))
            appli.Attendre("finishTransferProgress(")
            ' The page's list is emptied first, so the setRecosFromVB answer can only come from
            ' what the device sent back.
            appli.Poster("{""action"":""recos-updated"",""payload"":[]}")
            appli.Poster("read-combined-recos")
            appareil.AttendreLigne("rcp : ZR 1 : 2 point(s)")
            ' On reading back, 1500 m becomes "1.500" km, coordinates get seven decimals, and the
            ' INVALIDE point comes back with empty lat and lng.
            Assert.Equal("setRecosFromVB([{""dist"":""1.500"",""lat"":""48.1100000"",""lng"":""2.1100000"",""type"":""CP""}," &
                         "{""dist"":""2.250"",""lat"":"""",""lng"":"""",""type"":""PK""}]);", appli.Attendre("setRecosFromVB([{"))
            appli.AttendreBoite("Lecture effectuée")
        End Using
    End Sub

    <Fact>
    Public Sub EnvoyerLesDistancesSeules()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Poster(RECOS)
            appli.Poster("com-changed:" & appareil.Port)
            appli.Poster("send-recos-dist-only")
            ' With distances only, all three points, DEPART included, go out as AUTO with INVALIDE
            ' coordinates; StartsWith leaves the rest of the line unchecked.
            Assert.StartsWith("dis : ZR 1 : 3 distance(s) ; ZR 1 0m/AUTO/INVALIDE 1500m/AUTO/INVALIDE 2250m/AUTO/INVALIDE", appareil.AttendreLigne("dis : "))
            appli.AttendreBoite("Transmission effectuée")
        End Using
    End Sub

    <Fact>
    Public Sub EnvoyerLesMoyennesDepuisLaZr1Seulement()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Poster("com-changed:" & appareil.Port)
            ' Averages are first set on ZR 2; sending from ZR 2 is refused, and after switching to
            ' ZR 1 the line carries both ZR 1 and ZR 2, so the ZR 2 values survived the switch.
            appli.Poster("zr-changed:2")
            appli.Attendre("setMoyennesFromVB(")
            appli.Poster("{""action"":""moyennes-updated"",""payload"":[{""changement"":1,""dist"":""5"",""moyenne"":""45.5""}]}")
            appli.Poster("send-average-file")
            appli.AttendreBoite("La ZR 1 n'est pas chargée")
            appli.Poster("zr-changed:1")
            appli.Attendre("setMoyennesFromVB(")
            appli.Poster("{""action"":""moyennes-updated"",""payload"":[{""changement"":1,""dist"":""0"",""moyenne"":""50""},{""changement"":2,""dist"":""2.5"",""moyenne"":""42.25""}]}")
            appli.Poster("send-average-file")
            ' Worked values: "5" becomes 5.000 km and "45.5" becomes 45.50 km/h, so distances take
            ' three decimals and averages two.
            Assert.Equal("moy : ZR 1 0.000 km à 50.00 km/h 2.500 km à 42.25 km/h ; ZR 2 5.000 km à 45.50 km/h", appareil.AttendreLigne("moy : "))
            appli.AttendreBoite("Moyennes envoyées.")
        End Using
    End Sub

    <Fact>
    Public Sub RazEtEnvoiDesMoyennes()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Poster("connect:" & appareil.Port)
            appli.Poster("reset-averages-send")
            Dim ligne = appareil.AttendreLigne("moy : ")
            ' The reset sends 10.000 km at 30.00 km/h for every ZR from 1 to 60, and the page
            ' receives that single change for the current ZR.
            Assert.StartsWith("moy : ZR 1 10.000 km à 30.00 km/h ; ZR 2 10.000 km à 30.00 km/h ;", ligne)
            Assert.EndsWith("ZR 60 10.000 km à 30.00 km/h", ligne)
            appli.Attendre("setMoyennesFromVB([{""changement"":1,""dist"":""10.000"",""moyenne"":""30.00""}]);")
        End Using
    End Sub

    <Fact>
    Public Sub RazRapideEtRazDesPointsSansModuleGps()
        Using appareil As New Appareil("--sans-gps"), appli As New Appli()
            appli.Poster(RECOS)
            appli.Poster("com-changed:" & appareil.Port)
            appli.Poster("reset-fast")
            Dim ligne = appareil.AttendreLigne("env0 : ")
            Assert.StartsWith("env0 : ZR 1 : 1 point(s), ZR 2 : 1 point(s)", ligne)
            Assert.Contains("ZR 60 0m/AUTO/0.0000000,0.0000000", ligne)
            appli.Attendre("finishTransferProgress(")
            appli.Poster("reset-gps")
            appareil.AttendreLigne("raz : points effacés, module GPS absent")
            appli.AttendreBoite("le module GPS n’a pas répondu")
        End Using
    End Sub

    <Fact>
    Public Sub RazTotale()
        Using appareil As New Appareil(), appli As New Appli()
            appli.Poster("com-changed:" & appareil.Port)
            appli.Poster("reset-full")
            ' 900 s instead of the 60 s default, since the full reset writes 400 points to each
            ' ZR.
            Dim ligne = appareil.AttendreLigne("env0 : ", 900)
            Assert.StartsWith("env0 : ZR 1 : 400 point(s), ZR 2 : 400 point(s)", ligne)
            appli.Attendre("finishTransferProgress(")
        End Using
    End Sub

    <Fact>
    Public Sub TextesDUneAutreVersionSontSignales()
        Using appareil As New Appareil("--version 2"), appli As New Appli()
            appli.Poster("com-changed:" & appareil.Port)
            appli.Poster("send-texts")
            Assert.Contains("version 1 : versionok (attendue 2)", appareil.AttendreLigne("txt : "))
            appli.Attendre("errorTransferProgress(""Textes chargés, mais leur VERSION")
            appli.AttendreBoite("n’est pas celle" & vbCrLf & "du programme de l’DRATETIA")
        End Using
    End Sub

    <Fact>
    Public Sub UnEchoFauxEtUnAppareilMuetArretentLeTransfertEtFermentLePort()
        ' The test plays the device by hand on Extremite, so it can give a wrong acknowledgement
        ' and then stay silent.
        Using pty As New Appareil(demarrerAppareil:=False), appli As New Appli()
            Using appareil As New SerialPort(pty.Extremite, 115200) With {.ReadTimeout = 20000}
                appareil.Open()
                appli.Poster("com-changed:" & pty.Port)
                appli.Poster("send-recos-dist-only")
                Assert.Equal("dis", LireTexte(appareil, 3))
                ' Acknowledges the "dis" command, then reads the four bytes the program sends
                ' next.
                appareil.Write("envdistok")
                Dim mot(3) As Byte
                For i = 0 To 3
                    mot(i) = CByte(appareil.ReadByte())
                Next
                ' Flipping the low bit of the first byte makes the echo differ from what was sent,
                ' so the program must reject the acknowledgement for ZR 1, point 1.
                mot(0) = CByte(mot(0) Xor 1)
                appareil.Write(mot, 0, 4)
                appli.Attendre("errorTransferProgress(""Erreur d’envoi distances seules : Échec accusé réception distance.")
                appli.AttendreBoite("ZR 1, point 1")
                ' After the failed transfer the program is expected to close its port; this is
                ' checked for up to 5 s.
                Assert.True(Appli.Patienter(Function() Not appli.PortSerieOuvert, 5))

                appli.Poster("send-texts")
                Assert.Equal("txt", LireTexte(appareil, 3))
                ' The text command is acknowledged, then the test sends nothing more, so the
                ' program's own timeout ends the load and must close the port again.
                appareil.Write("txtok")
                appli.Attendre("errorTransferProgress(""Timeout pendant le chargement des textes"")")
                appli.AttendreBoite("Échec : timeout de communication.")
                Assert.True(Appli.Patienter(Function() Not appli.PortSerieOuvert, 5))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads exactly n bytes, one at a time, each widened by ChrW to a char of the same code, so
    ''' ASCII commands compare directly; a silent port makes ReadByte throw once ReadTimeout (20 s
    ''' here) expires.
    ''' </summary>
    Private Shared Function LireTexte(port As SerialPort, n As Integer) As String
        Dim s = ""
        While s.Length < n
            s &= ChrW(port.ReadByte())
        End While
        Return s
    End Function
End Class
