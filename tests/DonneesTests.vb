Imports System.IO

''' <summary>The local data jobs, from the page through form1, with Mono's own file dialogs.</summary>
Public Class DonneesTests
    Implements IDisposable

    ''' <summary>The page's table for a start point, a point without coordinates and a PK.</summary>
    Private Const TROIS_POINTS As String = "setRecosFromVB([{""dist"":""0.000"",""lat"":""48.1000000"",""lng"":""2.1000000"",""type"":""DEPART""}," &
        "{""dist"":""1.250"",""lat"":"""",""lng"":"""",""type"":""CP""}," &
        "{""dist"":""2.500"",""lat"":""48.1200000"",""lng"":""2.1200000"",""type"":""PK""}]);"

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named with a GUID in "N" form (32 hex
    ''' digits, no hyphens), so two tests never write into the same folder.
    ''' </summary>
    Private ReadOnly dossier As String = Path.Combine(Path.GetTempPath(), "dratetia-tests-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test body starts with an empty folder of
    ''' its own.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dossier)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes subfolders a test made, such as the course folder in
        ' EnregistrerToutesLesZrPuisLesRemplacer.
        Directory.Delete(dossier, True)
    End Sub

    ''' <summary>
    ''' Writes the lines into a file of that name in the test folder and returns its full path,
    ''' which tests queue as the answer to the next file dialog.
    ''' </summary>
    Private Function Fichier(nom As String, ParamArray lignes As String()) As String
        Dim chemin = Path.Combine(dossier, nom)
        File.WriteAllLines(chemin, lignes)
        Return chemin
    End Function

    ''' <summary>
    ''' Builds the message the page posts when its point table changes: each argument is
    ''' "dist|lat|lng|type", and points are numbered from 1 by their position. Recos("1.25|||CP")
    ''' gives
    ''' {"action":"recos-updated","payload":[{"point":1,"dist":"1.25","lat":"","lng":"","type":"CP"}]},
    ''' so empty fields between bars become empty coordinates.
    ''' </summary>
    Friend Shared Function Recos(ParamArray points As String()) As String
        Return "{""action"":""recos-updated"",""payload"":[" & String.Join(",", points.Select(Function(p, i)
                                                                                                   ' Each argument needs four fields; with fewer,
                                                                                                   ' reading c(3) throws.
                                                                                                   Dim c = p.Split("|"c)
                                                                                                   Return "{""point"":" & (i + 1) & ",""dist"":""" & c(0) & """,""lat"":""" & c(1) & """,""lng"":""" & c(2) & """,""type"":""" & c(3) & """}"
                                                                                               End Function)) & "]}"
    End Function

    ''' <summary>
    ''' Each point row opens with {"dist", so a script with n rows splits into n + 1 pieces. Average
    ''' rows open with "changement", so they are never counted here.
    ''' </summary>
    Private Shared Function NombreDePoints(script As String) As Integer
        Return script.Split({"{""dist"""}, StringSplitOptions.None).Length - 1
    End Function

    <Fact>
    Public Sub OuvrirUnCsvGardeLesPointsInvalides()
        Using appli As New Appli()
            ' Columns are longitude, latitude, distance, type: 2.1 comes back as lng and 48.1 as
            ' lat. The row with INVALIDE coordinates is kept with empty coordinates, the blank
            ' line gives no row, and "pk" comes back as "PK".
            appli.Fichiers.Enqueue(Fichier("etape.csv", "2.1000000,48.1000000,0.000,DEPART", "INVALIDE,INVALIDE,1.250,CP", "", "2.1200000,48.1200000,2.500,pk"))
            appli.Poster("open-combined-recos")
            ' The page receives only the file name, without its folder.
            appli.Attendre("setCombinedRecoFileFromVB(""etape.csv"")")
            ' Attendre returns the whole matched script, so it is compared with the full expected
            ' call.
            Assert.Equal(TROIS_POINTS, appli.Attendre("setRecosFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub OuvrirPlusieursCsvChacunDansSaZr()
        Using appli As New Appli()
            ' "ZR01" gives ZR 1 and "zr 6" gives ZR 6, so case and a space before the number are
            ' accepted; "notes.csv" has no number.
            Dim noms = {Fichier("Rallye_ZR01.csv", "2.1,48.1,0.5,CP"), Fichier("zr 6.csv", "3.1,45.1,1.5,PK", "3.2,45.2,2.5,CH"), Fichier("notes.csv", "1,1,1,AUTO")}
            ' A multiple selection is queued as one string of quoted paths separated by spaces.
            appli.Fichiers.Enqueue(String.Join(" ", noms.Select(Function(n) """" & n & """")))
            ' Answers Yes to the "Continuer ?" box that lists which file goes into which ZR.
            appli.Reponses.Enqueue(DialogResult.Yes)
            appli.Poster("open-combined-recos")
            appli.Attendre("setZrFromVB(1);")
            appli.Attendre("setCombinedRecoFileFromVB(""Rallye_ZR01.csv"");")
            ' ZR 1 is shown first with its single point: 0.5 is written with three decimals and
            ' the coordinates with seven.
            Assert.Equal("setRecosFromVB([{""dist"":""0.500"",""lat"":""48.1000000"",""lng"":""2.1000000"",""type"":""CP""}]);", appli.Attendre("setRecosFromVB("))
            Dim boite = appli.AttendreBoite("Continuer ?")
            Assert.Contains("Rallye_ZR01.csv  →  ZR 1", boite)
            Assert.Contains("zr 6.csv  →  ZR 6", boite)
            ' Files without a number are listed apart, after a CRLF, to be opened individually.
            Assert.Contains("sans numéro de ZR dans le nom (à ouvrir un par un) :" & vbCrLf & "notes.csv", boite)
            ' Moving to ZR 6 shows the second file's two points, so each file went into its own
            ' zone.
            appli.Poster("zr-changed:6")
            Assert.Equal("setRecosFromVB([{""dist"":""1.500"",""lat"":""45.1000000"",""lng"":""3.1000000"",""type"":""PK""}," &
                         "{""dist"":""2.500"",""lat"":""45.2000000"",""lng"":""3.2000000"",""type"":""CH""}]);", appli.Attendre("setRecosFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub OuvrirUnCstFiltreParLaDistanceMinimaleEtAmincitA400Points()
        Using appli As New Appli()
            ' Rows are type;distance in metres;lat;lng. The start is at 100 m ("0.100" km), and
            ' the P at 200 m falls under the minimum distance: the row after DEPART is at 0.300.
            Dim lignes As New List(Of String) From {"D;100;45.0;5.0", "P;200;45.001;5.001"}
            For k = 0 To 499
                ' k = 0 gives "P;300;45.1000;5.1000" and k = 499 gives "P;5290;45.1499;5.1499", in
                ' 10 m steps.
                lignes.Add("P;" & (300 + 10 * k) & ";45." & (1000 + k) & ";5." & (1000 + k))
            Next
            ' The closing D comes back as type PK, the first D as DEPART, and the P rows as AUTO.
            lignes.Add("D;5400;45.9;5.9")
            appli.Fichiers.Enqueue(Fichier("route.cst", lignes.ToArray()))
            appli.Poster("open-combined-recos")
            ' The box announces 501 useful points spread over 400 points.
            appli.AttendreBoite("Le fichier CST contenait 501 points utiles. Ils ont été répartis sur 400 points")
            Dim script = appli.Attendre("setRecosFromVB(")
            ' The table holds 401 rows.
            Assert.Equal(401, NombreDePoints(script))
            Assert.StartsWith("setRecosFromVB([{""dist"":""0.100"",""lat"":""45.0000000"",""lng"":""5.0000000"",""type"":""DEPART""},{""dist"":""0.300"",", script)
            ' The last AUTO row kept is the last P in the file (5.290 km, 45.1499), followed by
            ' the closing point at 5.400 km.
            Assert.EndsWith("{""dist"":""5.290"",""lat"":""45.1499000"",""lng"":""5.1499000"",""type"":""AUTO""},{""dist"":""5.400"",""lat"":""45.9000000"",""lng"":""5.9000000"",""type"":""PK""}]);", script)
        End Using
    End Sub

    <Fact>
    Public Sub EnregistrerLaZrSeRelitALIdentique()
        Using appli As New Appli()
            ' The second point has no coordinates.
            appli.Poster(Recos("0|48.1|2.1|DEPART", "1.25|||CP", "2.5|48.12|2.12|ARRIVEE"))
            Dim chemin = Path.Combine(dossier, "zr.csv")
            appli.Fichiers.Enqueue(chemin)
            appli.Poster("save-combined-recos")
            ' Waits until the save has written all three lines, so the reopen doesn't read a
            ' partial file.
            Appli.Patienter(Function() File.Exists(chemin) AndAlso File.ReadAllLines(chemin).Length = 3, 20)
            appli.Fichiers.Enqueue(chemin)
            appli.Poster("open-combined-recos")
            appli.Attendre("setCombinedRecoFileFromVB(""zr.csv"")")
            ' Missing coordinates are saved as 0.0000000, the distance 1.25 as 1.250, and
            ' longitude comes before latitude.
            Assert.Equal({"2.1000000,48.1000000,0.000,DEPART", "0.0000000,0.0000000,1.250,CP", "2.1200000,48.1200000,2.500,ARRIVEE"}, File.ReadAllLines(chemin))
            ' After the reopen, the zero coordinates come back empty. "PK" appears once in
            ' TROIS_POINTS, so the Replace changes only the third point's type.
            Assert.Equal(TROIS_POINTS.Replace("PK", "ARRIVEE"), appli.Attendre("setRecosFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub EnregistrerToutesLesZrPuisLesRemplacer()
        Using appli As New Appli()
            ' Fills the starting zone, ZR 1; the next two posts give ZR 12 two points.
            appli.Poster(Recos("0.5|48.1|2.1|CP"))
            appli.Poster("zr-changed:12")
            appli.Poster(Recos("1|||PK", "2|45.5|4.5|CH"))
            Dim course = Path.Combine(dossier, "Rallye test")
            Directory.CreateDirectory(course)
            ' The dialog answer is a folder, and each file is named from it: ZR 1 becomes "Rallye
            ' test_ZR01.csv", with the number on two digits.
            appli.Fichiers.Enqueue(course)
            appli.Poster("save-all-recos")
            appli.AttendreBoite("2 ZR enregistrées dans le dossier :")
            ' Only the two zones holding points are written. GetFiles gives no fixed order, so the
            ' names are sorted before comparing.
            Assert.Equal({"Rallye test_ZR01.csv", "Rallye test_ZR12.csv"}, Directory.GetFiles(course).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            ' Missing coordinates are saved as zeros, and the distances 1 and 2 as 1.000 and
            ' 2.000.
            Assert.Equal({"0.0000000,0.0000000,1.000,PK", "4.5000000,45.5000000,2.000,CH"}, File.ReadAllLines(Path.Combine(course, "Rallye test_ZR12.csv")))
            appli.Fichiers.Enqueue(course)
            appli.Reponses.Enqueue(DialogResult.No)
            appli.Poster("save-all-recos")
            ' Saving again into a folder that already holds this course's files asks first. The
            ' queued No answers that question.
            appli.AttendreBoite("Le dossier contient déjà 2 fichier(s) de cette course.")
        End Using
    End Sub

    <Fact>
    Public Sub ViderToutesLesZrNommeCellesNonEnregistrees()
        Using appli As New Appli()
            appli.Poster("zr-changed:3")
            ' ZR 3 now holds a point that was never saved to a file.
            appli.Poster(Recos("0.5|48.1|2.1|CP"))
            appli.Reponses.Enqueue(DialogResult.Yes)
            appli.Poster("clear-all-recos")
            ' The warning before clearing names each unsaved zone.
            appli.AttendreBoite("Attention, ces ZR ne sont pas enregistrées dans un fichier : ZR 3.")
            ' The page's file name is reset to empty.
            appli.Attendre("setCombinedRecoFileFromVB("""")")
            appli.Poster("zr-changed:3")
            ' Going back to ZR 3 shows it empty after the clear.
            appli.Attendre("setRecosFromVB([]);")
        End Using
    End Sub

    <Fact>
    Public Sub OuvrirDesDistancesSeules()
        Using appli As New Appli()
            ' This point is replaced by the loaded distances.
            appli.Poster(Recos("0.5|48.1|2.1|CP"))
            ' One distance per line; the rows come back with empty coordinates and type AUTO.
            appli.Fichiers.Enqueue(Fichier("dist.txt", "0.5", "1.75"))
            appli.Poster("open-recos-dist-only")
            Assert.Equal("setRecosFromVB([{""dist"":""0.500"",""lat"":"""",""lng"":"""",""type"":""AUTO""},{""dist"":""1.750"",""lat"":"""",""lng"":"""",""type"":""AUTO""}]);",
                         appli.Attendre("setRecosFromVB("))
            ' A line that is not a number fails the load; the rows read before it stay, it does not.
            appli.Fichiers.Enqueue(Fichier("dist-deux.txt", "0.25", "deux", "3"))
            appli.Poster("open-recos-dist-only")
            ' The load ends with a failure box.
            appli.AttendreBoite("echec.")
            Assert.Equal("setRecosFromVB([{""dist"":""0.250"",""lat"":"""",""lng"":"""",""type"":""AUTO""}]);", appli.Attendre("setRecosFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub OuvrirDesMoyennesEnGardeAuPlus70()
        Using appli As New Appli()
            ' ";", "/" and "," are all accepted between distance and average. Changes are numbered
            ' from 1, with distances on three decimals and averages on two.
            appli.Fichiers.Enqueue(Fichier("moy.txt", "0;50", "2.5/42.25", "4.75,38"))
            appli.Poster("open-average-file")
            Assert.Equal("setMoyennesFromVB([{""changement"":1,""dist"":""0.000"",""moyenne"":""50.00""},{""changement"":2,""dist"":""2.500"",""moyenne"":""42.25""},{""changement"":3,""dist"":""4.750"",""moyenne"":""38.00""}]);",
                         appli.Attendre("setMoyennesFromVB("))
            ' Waiting for one more averages script before queuing the next file keeps the next
            ' Attendre from matching this load's output.
            appli.Attendre("setMoyennesFromVB(")
            ' 75 lines, "0;40" to "74;40".
            appli.Fichiers.Enqueue(Fichier("longues.txt", Enumerable.Range(0, 75).Select(Function(k) k & ";40").ToArray()))
            appli.Poster("open-average-file")
            appli.AttendreBoite("Attention vous avez atteint la limite de 70 moyennes")
            Dim script = appli.Attendre("setMoyennesFromVB(")
            Assert.Equal(70, script.Split({"changement"}, StringSplitOptions.None).Length - 1)
            ' Only the first 70 are kept: the 70th is the line k = 69, at 69.000.
            Assert.Contains("{""changement"":70,""dist"":""69.000"",""moyenne"":""40.00""}]);", script)
            appli.Attendre("setMoyennesFromVB(")
            ' "deux" fails the load; only the row read before it stays.
            appli.Fichiers.Enqueue(Fichier("moy-deux.txt", "1;50", "deux;40"))
            appli.Poster("open-average-file")
            appli.AttendreBoite("echec.")
            Assert.Equal("setMoyennesFromVB([{""changement"":1,""dist"":""1.000"",""moyenne"":""50.00""}]);", appli.Attendre("setMoyennesFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub RazDesMoyennesEnAnglais()
        Using appli As New Appli()
            ' Messages from here on are in English.
            appli.Poster("lang:en")
            appli.Poster("reset-averages")
            appli.AttendreBoite("| Averages reset.")
            appli.Poster("zr-changed:60")
            ' After the reset, ZR 60, which no test step touched, holds one change at 10.000 with
            ' an average of 30.00.
            Assert.Equal("setMoyennesFromVB([{""changement"":1,""dist"":""10.000"",""moyenne"":""30.00""}]);", appli.Attendre("setMoyennesFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub LesTableauxDeLaPageRefusentCeQueLeCodeRefuse()
        Dim pointsAvant = "setRecosFromVB([{""dist"":""0.500"",""lat"":""48.1000000"",""lng"":""2.1000000"",""type"":""CP""}]);"
        Dim moyennesAvant = "setMoyennesFromVB([{""changement"":1,""dist"":""0.000"",""moyenne"":""50.00""}]);"
        Using appli As New Appli()
            appli.Poster(Recos("0.5|48.1|2.1|CP"))
            appli.Poster("{""action"":""moyennes-updated"",""payload"":[{""changement"":1,""dist"":""0"",""moyenne"":""50""}]}")
            ' Too many rows: refused before anything changes.
            appli.Poster(Recos(Enumerable.Repeat("1|||AUTO", 511).ToArray()))
            appli.AttendreBoite("Maximum 510 points affichables par ZR.")
            ' 71 changes is one more than the 70 allowed.
            appli.Poster("{""action"":""moyennes-updated"",""payload"":[" & String.Join(",", Enumerable.Repeat("{""changement"":1,""dist"":""1"",""moyenne"":""40""}", 71)) & "]}")
            appli.AttendreBoite("Maximum 70 changements de moyenne par ZR.")
            appli.Poster("zr-changed:1")
            ' Back on ZR 1, the first tables come back unchanged after both refusals.
            Assert.Equal(pointsAvant, appli.Attendre("setRecosFromVB("))
            Assert.Equal(moyennesAvant, appli.Attendre("setMoyennesFromVB("))
            ' A bad value: the program's own message, and the zone as it was.
            appli.Poster(Recos("1|||AUTO", "-2|||AUTO"))
            appli.AttendreBoite("Erreur message WebView JSON : Distance négative à la ligne 2")
            appli.Poster(Recos("1,5|||AUTO", "deux|||AUTO"))
            ' The error names "deux", not "1,5", so the comma decimal passed the check.
            appli.AttendreBoite("Erreur message WebView JSON : Valeur numérique invalide : deux")
            appli.Poster("{""action"":""moyennes-updated"",""payload"":[{""changement"":1,""dist"":""1"",""moyenne"":""0""}]}")
            ' An average of 0 is refused.
            appli.AttendreBoite("Erreur message WebView JSON : Moyenne invalide à la ligne 1")
            appli.Poster("zr-changed:1")
            Assert.Equal(pointsAvant, appli.Attendre("setRecosFromVB("))
            Assert.Equal(moyennesAvant, appli.Attendre("setMoyennesFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub SupprimerUnPointFaitDescendreLesSuivants()
        Using appli As New Appli()
            appli.Poster(Recos("0.5|48.1|2.1|CP", "1|48.2|2.2|PK", "1.5|48.3|2.3|CH"))
            ' Selects the second point, at 1 km.
            appli.Poster("reco-selected:2")
            appli.Poster("reco-deleted:1:1")
            appli.Poster("zr-changed:1")
            ' The 1 km point is gone, and the 1.5 km point is now the second row.
            Assert.Equal("setRecosFromVB([{""dist"":""0.500"",""lat"":""48.1000000"",""lng"":""2.1000000"",""type"":""CP""}," &
                         "{""dist"":""1.500"",""lat"":""48.3000000"",""lng"":""2.3000000"",""type"":""CH""}]);", appli.Attendre("setRecosFromVB("))
        End Using
    End Sub

    <Fact>
    Public Sub ChangerDeZrBorneLeNumero()
        Using appli As New Appli()
            ' 75 is above the range, and the page still gets its averages script.
            appli.Poster("zr-changed:75")
            appli.Attendre("setMoyennesFromVB(")
            ' These points go to the zone chosen for 75.
            appli.Poster(Recos("0.5|48.1|2.1|CP"))
            appli.Poster("zr-changed:0")
            ' ZR 0 does not show those points; its zone has a single AUTO row at 0.000 with no
            ' coordinates.
            Assert.Equal("setRecosFromVB([{""dist"":""0.000"",""lat"":"""",""lng"":"""",""type"":""AUTO""}]);", appli.Attendre("setRecosFromVB("))
            appli.Poster("zr-changed:60")
            ' ZR 60 holds the point posted after asking for 75, so 75 was brought down to 60. Its
            ' averages are empty.
            Assert.Equal("setRecosFromVB([{""dist"":""0.500"",""lat"":""48.1000000"",""lng"":""2.1000000"",""type"":""CP""}]);", appli.Attendre("setRecosFromVB("))
            appli.Attendre("setMoyennesFromVB([]);")
        End Using
    End Sub

    <Fact>
    Public Sub FermerAvecUneZrNonEnregistreeAvertitEtNonGardeLaFenetre()
        Using appli As New Appli()
            appli.Poster("zr-changed:4")
            ' ZR 4 now holds an unsaved point.
            appli.Poster(Recos("0.5|48.1|2.1|CP"))
            appli.Attendre("setMoyennesFromVB(")
            ' No answers the unsaved-work warning that Close raises.
            appli.Reponses.Enqueue(DialogResult.No)
            ' Close, like every window access, runs on the UI thread.
            appli.SurFilUI(Sub() appli.Fenetre.Close())
            appli.AttendreBoite("pas enregistrés dans un fichier : ZR 4.")
            Dim visible As Boolean
            appli.SurFilUI(Sub() visible = appli.Fenetre.Visible AndAlso Not appli.Fenetre.IsDisposed)
            ' The window is still visible and not disposed, so answering No cancels the close.
            Assert.True(visible)
        End Using
    End Sub
End Class
