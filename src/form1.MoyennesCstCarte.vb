' Sends per-ZR average tables (change distances and average speeds) to a device over SerialPort1,
' loads a semicolon-separated point file into the current ZR's tables and list boxes, and draws
' that ZR's points on a GMap.NET overlay. The send runs a fixed exchange: "moy", a reply of
' "envmoyd" before "ok", 70 distance values per ZR each closed by "suiv", then "moye" and the
' speeds the same way, then "fini1234". The file loader fills latitude_tab, longitude_tab,
' distance_gps_tab, type_pt_tab and the point counts for numeroZR.Value. The map routine reads
' those same arrays and counts, so a file must be loaded before the map has points to show.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Media
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.MapProviders
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' envoyerToutesZr treats every ZR from 1 to 60 as selected, and razUneLigneParZr sends only
    ''' entry 0 of each ZR instead of 70 entries. Both phases read and also rewrite the shared
    ''' distance_tab and moyenne_tab arrays.
    ''' </summary>
    Private Sub envoi_moyennes(Optional ByVal envoyerToutesZr As Boolean = False, Optional ByVal razUneLigneParZr As Boolean = False)
        Dim reponse As String = ""
        Dim dernier_index_moy As Integer = 0

        ' The highest flagged ZR sets how many ZRs are sent. If ZRs 1, 2 and 5 are flagged,
        ' dernier_index_moy becomes 5.
        For i = 1 To 60
            If envoyerToutesZr OrElse moyenneZrAEnvoyer(i) Then
                dernier_index_moy = i
            End If
        Next

        If dernier_index_moy = 0 Then
            MessageBox.Show(Traduit("Aucune ZR de moyennes à envoyer."), Traduit("Envoi moyennes"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The ZRs have to be contiguous from 1. With ZRs 1, 2 and 5 flagged, the check stops at ZR
        ' 3 and warns before the port is touched. When envoyerToutesZr is set every index counts
        ' as flagged, so the check is skipped.
        If Not envoyerToutesZr Then
            ' Protocole DRATETIA pour les moyennes : envoi continu depuis la 1ère ZR.
            For i = 1 To dernier_index_moy
                If Not moyenneZrAEnvoyer(i) Then
                    MessageBox.Show(
                        Traduit("Le protocole DRATETIA moyennes impose un envoi continu depuis la ZR 1." & vbCrLf &
                                "La ZR {0} n'est pas chargée, mais une ZR suivante doit être envoyée." & vbCrLf &
                                "Chargez aussi les ZR précédentes ou utilisez la RAZ moyennes DRATETIA.", i),
                        Traduit("Envoi moyennes"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Next
        End If

        WebProgressStart(Traduit("Envoi moyennes vers DRATETIA"))

        Try
            ' Ouverture comm
            If SerialPort1.IsOpen = True Then
                SerialPort1.Close()
            End If
            SerialPort1.Open()
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            WebProgressStatus(Traduit("Demande d’envoi des moyennes à l’DRATETIA..."))

            SerialPort1.Write("moy")
            time = 0
            reponse = ""
            ' ReadTo returns the text before "ok", so a reply of "envmoydok" yields "envmoyd". If
            ' the device stays silent for 50 s, a TimeoutException is raised and goes to the
            ' timeout handler.
            SerialPort1.ReadTimeout = 50000
            reponse = SerialPort1.ReadTo("ok")

            If reponse <> "envmoyd" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", reponse))
            End If

            Thread.Sleep(1000)
            WebProgressStatus(Traduit("Envoi des distances de changement de moyenne..."))

            Dim stepDistanceMoy As Integer = 0
            For i = 1 To dernier_index_moy
                stepDistanceMoy = stepDistanceMoy + 1
                Dim nb_moy_pt As Integer = nb_moy_tab(i)
                ' A negative count is treated as 0, so all 70 slots are zeroed. A count over 70
                ' aborts the transfer, even if earlier ZRs have already been sent.
                If nb_moy_pt < 0 Then nb_moy_pt = 0
                If nb_moy_pt > 70 Then Throw New Exception(Traduit("ZR {0} : trop de changements de moyenne ({1})." & vbCrLf & "Maximum prévu : 70 changements.", i, nb_moy_pt))
                ' Slots past the count are zeroed in the stored tables themselves, so the device
                ' always receives 70 values per ZR with the unused ones set to 0. With a count of
                ' 3, slots 3 to 69 are cleared.
                For j = nb_moy_pt To 69
                    distance_tab(i, j) = 0
                    moyenne_tab(i, j) = 0
                Next

                Dim nbCmdMoy As Integer = 70
                ' In single-line mode only slot 0 is sent per ZR. After the zeroing above, that
                ' slot is 0 whenever the ZR's count is 0.
                If razUneLigneParZr Then nbCmdMoy = 1

                For j = 0 To nbCmdMoy - 1
                    WebProgressUpdateThrottled(stepDistanceMoy, dernier_index_moy, j + 1, nbCmdMoy, Traduit("Envoi distances moyennes - ZR {0} - changement {1} / {2}", i, j + 1, nbCmdMoy), False)
                    ' The value is rounded half up to a whole number and written back. For
                    ' example, 1234.5 becomes 1235 and 2.4 becomes 2.
                    distance_tab(i, j) = Math.Floor(distance_tab(i, j) + 0.5)

                    ' Each value goes out as the 4 bytes produced by IeeeToMicrochipByte.
                    donnee_transmise = IEEE_Microchip.IeeeToMicrochipByte(distance_tab(i, j))
                    SerialPort1.Write(donnee_transmise, 0, 4)

                    ' The device echoes the 4 bytes it received. Any byte that differs aborts the
                    ' whole send through the general exception handler.
                    Dim accuseReadDist As Byte() = LireOctetsExactement(SerialPort1, 4)
                    If accuseReadDist(0) <> donnee_transmise(0) OrElse accuseReadDist(1) <> donnee_transmise(1) OrElse accuseReadDist(2) <> donnee_transmise(2) OrElse accuseReadDist(3) <> donnee_transmise(3) Then
                        Throw New Exception(Traduit("Échec accusé réception distance moyenne." & vbCrLf & "ZR {0}, changement {1}", i, j + 1))
                    End If
                Next

                ' "suiv" closes the current ZR. The pauses around it space it from the value bytes
                ' before and after.
                Thread.Sleep(100)
                SerialPort1.Write("suiv")
                Thread.Sleep(50)
                WebProgressUpdateThrottled(stepDistanceMoy, dernier_index_moy, nbCmdMoy, nbCmdMoy, Traduit("Distances moyennes ZR {0} envoyées", i), True)
            Next

            WebProgressStatus(Traduit("Passage à l’envoi des vitesses moyennes..."))

            ' "moye" switches the device to the speed phase. No reply is read here, only a fixed
            ' 500 ms wait.
            SerialPort1.Write("moye")
            Thread.Sleep(500)

            Dim stepMoyenne As Integer = 0
            For i = 1 To dernier_index_moy
                stepMoyenne = stepMoyenne + 1
                ' The count checks and zeroing are repeated with the same limits. Values are sent
                ' in the same ZR order as the distances, so the two tables line up entry by entry.
                Dim nb_moy_pt As Integer = nb_moy_tab(i)
                If nb_moy_pt < 0 Then nb_moy_pt = 0
                If nb_moy_pt > 70 Then Throw New Exception(Traduit("ZR {0} : trop de moyennes ({1})." & vbCrLf & "Maximum prévu : 70 changements.", i, nb_moy_pt))
                For j = nb_moy_pt To 69
                    distance_tab(i, j) = 0
                    moyenne_tab(i, j) = 0
                Next

                Dim nbCmdMoy As Integer = 70
                If razUneLigneParZr Then nbCmdMoy = 1

                For j = 0 To nbCmdMoy - 1
                    WebProgressUpdateThrottled(stepMoyenne, dernier_index_moy, j + 1, nbCmdMoy, Traduit("Envoi vitesses moyennes - ZR {0} - changement {1} / {2}", i, j + 1, nbCmdMoy), False)

                    ' Unlike the distance loop, each speed value is preceded by a 10 ms pause.
                    Thread.Sleep(10)
                    moyenne_tab(i, j) = Math.Floor(moyenne_tab(i, j) + 0.5)
                    donnee_transmise = IEEE_Microchip.IeeeToMicrochipByte(moyenne_tab(i, j))
                    SerialPort1.Write(donnee_transmise, 0, 4)

                    Dim accuseReadMoy As Byte() = LireOctetsExactement(SerialPort1, 4)
                    If accuseReadMoy(0) <> donnee_transmise(0) OrElse accuseReadMoy(1) <> donnee_transmise(1) OrElse accuseReadMoy(2) <> donnee_transmise(2) OrElse accuseReadMoy(3) <> donnee_transmise(3) Then
                        Throw New Exception(Traduit("Échec accusé réception vitesse moyenne." & vbCrLf & "ZR {0}, changement {1}", i, j + 1))
                    End If
                Next

                Thread.Sleep(100)
                SerialPort1.Write("suiv")
                Thread.Sleep(50)
                WebProgressUpdateThrottled(stepMoyenne, dernier_index_moy, nbCmdMoy, nbCmdMoy, Traduit("Vitesses moyennes ZR {0} envoyées", i), True)
            Next

            WebProgressStatus(Traduit("Finalisation de l’envoi des moyennes..."))
            ' "fini1234" ends the exchange, and no acknowledgement is read for it.
            SerialPort1.Write("fini1234")
            WebProgressDone(Traduit("Envoi moyennes terminé"))
            MessageBox.Show(
                Traduit("Moyennes envoyées." & vbCrLf & vbCrLf &
                        "L'DRATETIA les enregistre maintenant (son écran affiche ENREGISTREMENT..., jusqu'à 5 minutes), puis redémarre tout seul." & vbCrLf &
                        "Ne l'éteignez pas avant qu'il ait redémarré."),
                Traduit("Envoi moyennes"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As TimeoutException
            ' After a timeout the device may still be waiting partway through the exchange, which
            ' is why the message asks the user to power-cycle it and reconnect.
            WebProgressError(Traduit("Timeout de communication avec l’DRATETIA"))
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf &
                                    "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf &
                            Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."),
                            Traduit("Erreur transmission moyennes"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            WebProgressError(Traduit("Erreur d’envoi moyennes : {0}", ex.Message))
            MessageBox.Show(Traduit("Erreur d’envoi moyennes : {0}", ex.Message), Traduit("Erreur transmission moyennes"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The port is closed whether the send succeeded or failed, and errors from closing are
            ' ignored. The send buttons are hidden and GroupBox4 is shown again in every case.
            Try
                If SerialPort1.IsOpen = True Then
                    SerialPort1.Close()
                End If
            Catch
            End Try
            envoi.Visible = False
            envoi_dist.Visible = False
            envoi_moy.Visible = False
            GroupBox4.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' The click only calls ouvrir_fichier_combine.
    ''' </summary>
    Private Sub fichiercst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fichiercst.Click
        ouvrir_fichier_combine()
    End Sub

    ''' <summary>
    ''' Only the first non-empty line is inspected. It returns True when that line has at least four
    ''' ';' fields and the first field is "D" or "d". For example, "D;0;45.1;5.2" gives True, and a
    ''' first line starting "P;" gives False. An unreadable or missing file also gives False.
    ''' </summary>
    Private Function EstFichierCst(nomFichier As String) As Boolean
        Try
            Using reader As New StreamReader(nomFichier)
                While Not reader.EndOfStream
                    Dim ligne = reader.ReadLine().Trim()

                    If ligne = "" Then Continue While

                    Dim champs = ligne.Split(";"c)
                    If champs.Length >= 4 AndAlso (champs(0).Trim() = "D" OrElse champs(0).Trim() = "d") Then
                        Return True
                    End If

                    Exit While
                End While
            End Using

        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' i starts at -1 so that the first kept point lands at index 0. After the loop, i is the index
    ''' of the last kept point.
    ''' </summary>
    Private Sub lire_fichier_cst(nomFichier As String)
        Dim i As Integer = -1
        Dim j As Integer = 0

        Try
            Dim pointsFiltres As New List(Of Tuple(Of Double, Double, Double, Byte))()
            Dim distanceMin As Double = Convert.ToDouble(Replace(dist_minimale.Text, ".", ","))
            Dim pointDepartAjoute As Boolean = False

            latitudelist1.Items.Clear()
            longitudelist1.Items.Clear()
            latitudelist2.Items.Clear()
            longitudelist2.Items.Clear()
            latitudelist3.Items.Clear()
            longitudelist3.Items.Clear()
            distancelist.Items.Clear()
            num_point.Items.Clear()
            type_pt.Items.Clear()

            ' Slots 0 to MAX_INDEX_AFFICHAGE_RECOS of the current ZR are cleared, so points from
            ' an earlier, longer file cannot remain after the new ones.
            For j = 0 To MAX_INDEX_AFFICHAGE_RECOS
                latitude_tab(numeroZR.Value, j) = 0
                longitude_tab(numeroZR.Value, j) = 0
                distance_gps_tab(numeroZR.Value, j) = 0
                distance_gps_brut_tab(numeroZR.Value, j) = 0
                type_pt_tab(numeroZR.Value, j) = 0
            Next

            Using reader As New StreamReader(nomFichier)
                While Not reader.EndOfStream
                    Dim ligne = reader.ReadLine()

                    If ligne Is Nothing Then Continue While

                    ligne = ligne.Trim()

                    If ligne = "" Then Continue While

                    Dim champs = ligne.Split(";"c)
                    ' Lines with fewer than four fields are skipped. A field that cannot be
                    ' converted throws, which ends the whole load in the catch.
                    If champs.Length < 4 Then Continue While

                    ' Here only an exact uppercase "D" marks a reference point. Any other first
                    ' field is read as an ordinary point.
                    Dim estPointD As Boolean = (champs(0).Trim() = "D")
                    Dim distance As Double = Convert.ToDouble(Replace(champs(1).Trim(), ".", ","))
                    Dim latitude As Double = Convert.ToDouble(Replace(champs(2).Trim(), ".", ","))
                    Dim longitude As Double = Convert.ToDouble(Replace(champs(3).Trim(), ".", ","))

                    ' Points at or past the minimum distance get code 2 if they are D and code 0
                    ' otherwise. Below the minimum, only the first D point is kept, as code 4
                    ' (start); the rest are dropped. With a minimum of 100: D at 0 gives code 4, a
                    ' point at 50 is dropped, and D at 300 gives code 2.
                    If distance >= distanceMin Then
                        If estPointD Then
                            pointsFiltres.Add(Tuple.Create(distance, latitude, longitude, CByte(2)))
                        Else
                            pointsFiltres.Add(Tuple.Create(distance, latitude, longitude, CByte(0)))
                        End If
                    ElseIf estPointD AndAlso Not pointDepartAjoute Then
                        pointsFiltres.Add(Tuple.Create(distance, latitude, longitude, CByte(4)))
                        pointDepartAjoute = True
                    End If
                End While
            End Using

            ' An empty result only warns. The garder array is then empty and nothing is listed.
            If pointsFiltres.Count = 0 Then
                MessageBox.Show(Traduit("Aucun point valide trouvé après la distance minimale."))
            End If

            Dim garder(0 To pointsFiltres.Count - 1) As Boolean
            Dim pointsSegmentables As New List(Of Integer)()
            Dim nbPointsDConserves As Integer = 0


            ' Every point that is not code 0 is always kept. Only codes other than 4 use up the
            ' point budget.
            For j = 0 To pointsFiltres.Count - 1
                If pointsFiltres(j).Item4 = 0 Then
                    pointsSegmentables.Add(j)
                Else
                    garder(j) = True

                    If pointsFiltres(j).Item4 <> 4 Then
                        nbPointsDConserves += 1
                    End If
                End If
            Next

            ' This is the budget left for ordinary points once the kept D points are counted.
            Dim nbPointsSegmentableMax As Integer = MAX_POINTS_ENVOI_RECOS - nbPointsDConserves

            If pointsSegmentables.Count <= nbPointsSegmentableMax Then
                For Each index In pointsSegmentables
                    garder(index) = True
                Next
            Else
                If nbPointsSegmentableMax >= 2 Then
                    For j = 0 To nbPointsSegmentableMax - 1
                        ' Kept ordinary points are spread evenly, and both the first and the last
                        ' are included. For 10 ordinary points and a budget of 4, floor(j*9/3)
                        ' gives source positions 0, 3, 6 and 9. A budget of 0 or less keeps no
                        ' ordinary point.
                        Dim indexSource As Integer = CInt(Math.Floor(j * (pointsSegmentables.Count - 1) / (nbPointsSegmentableMax - 1)))
                        garder(pointsSegmentables(indexSource)) = True
                    Next
                ElseIf nbPointsSegmentableMax = 1 Then
                    ' With a budget of exactly 1, only the first ordinary point is kept.
                    garder(pointsSegmentables(0)) = True
                End If

                MessageBox.Show(Traduit("Le fichier CST contenait {0} points utiles. Ils ont été répartis sur {1} points (tous les points repères D sont gardés).", pointsSegmentables.Count + nbPointsDConserves, MAX_POINTS_ENVOI_RECOS))
            End If

            ' Kept points are listed in file order. Listing stops once i reaches
            ' MAX_INDEX_AFFICHAGE_RECOS, even if more are marked to keep.
            For j = 0 To pointsFiltres.Count - 1
                If garder(j) AndAlso i < MAX_INDEX_AFFICHAGE_RECOS Then
                    i += 1

                    Dim distance As Double = pointsFiltres(j).Item1
                    Dim latitude As Double = pointsFiltres(j).Item2
                    Dim longitude As Double = pointsFiltres(j).Item3
                    Dim typePoint As Byte = pointsFiltres(j).Item4

                    num_point.Items.Add(i + 1)
                    type_pt.Items.Add(LibelleTypeDepuisCode(typePoint))
                    latitudelist1.Items.Add(Replace(latitude.ToString(), ".", ","))
                    longitudelist1.Items.Add(Replace(longitude.ToString(), ".", ","))
                    ' The distance list shows the value divided by 1000, while distgps and the
                    ' tables keep the raw value.
                    distancelist.Items.Add(Replace((distance / 1000.0).ToString(), ".", ","))

                    latitudedec.Text = Replace(latitude.ToString(), ".", ",")
                    longitudedec.Text = Replace(longitude.ToString(), ".", ",")
                    distgps.Text = Replace(distance.ToString(), ".", ",")
                    ' The text boxes serve as scratch storage for the degree/minute/second split,
                    ' each one parsed back as Decimal. For 45.5125: degrees 45, decimal minutes
                    ' 30.75, minutes 30, seconds 45. For negatives, Floor goes downward, so -1.5
                    ' gives degrees -2 and decimal minutes 30.
                    latitudedeg.Text = Math.Floor(Convert.ToDecimal(latitudedec.Text)).ToString()
                    longitudedeg.Text = Math.Floor(Convert.ToDecimal(longitudedec.Text)).ToString()
                    latitudeminutedec.Text = ((Convert.ToDecimal(latitudedec.Text) - Convert.ToDecimal(latitudedeg.Text)) * 60).ToString()
                    longitudeminutedec.Text = ((Convert.ToDecimal(longitudedec.Text) - Convert.ToDecimal(longitudedeg.Text)) * 60).ToString()
                    latitudeminute.Text = Math.Floor(Convert.ToDecimal(latitudeminutedec.Text)).ToString()
                    longitudeminute.Text = Math.Floor(Convert.ToDecimal(longitudeminutedec.Text)).ToString()
                    latitudeseconde.Text = ((Convert.ToDecimal(latitudeminutedec.Text) - Convert.ToDecimal(latitudeminute.Text)) * 60).ToString()
                    longitudeseconde.Text = ((Convert.ToDecimal(longitudeminutedec.Text) - Convert.ToDecimal(longitudeminute.Text)) * 60).ToString()

                    ' The second lists hold degrees, minutes and seconds. The third lists hold
                    ' degrees with decimal minutes.
                    latitudelist2.Items.Add(latitudedeg.Text + "' " + latitudeminute.Text + "' " + latitudeseconde.Text + "'")
                    longitudelist2.Items.Add(longitudedeg.Text + "' " + longitudeminute.Text + "' " + longitudeseconde.Text + "'")
                    latitudelist3.Items.Add(latitudedeg.Text + "' " + latitudeminutedec.Text)
                    longitudelist3.Items.Add(longitudedeg.Text + "' " + longitudeminutedec.Text)

                    latitude_tab(numeroZR.Value, i) = latitude
                    longitude_tab(numeroZR.Value, i) = longitude
                    ' CLng rounds the distance to a whole number. The raw table value is derived
                    ' by ValeurBruteDistanceGps from that rounded distance and the type code.
                    distance_gps_tab(numeroZR.Value, i) = CLng(distance)
                    type_pt_tab(numeroZR.Value, i) = typePoint
                    distance_gps_brut_tab(numeroZR.Value, i) = ValeurBruteDistanceGps(CLng(distance), typePoint)
                End If
            Next

        Catch ex As Exception
            MessageBox.Show(Traduit("echec."))
            MessageBox.Show(ex.Message)
        End Try

        ' This runs after the Try even when the load failed, so the counts follow whatever reached
        ' distancelist. An empty list gives num_chang1 = -1 and point_tot = 0.
        num_chang1 = distancelist.Items.Count - 1
        num_chang1max = num_chang1
        num_chang1_tab(numeroZR.Value) = num_chang1max
        Label13.Text = (num_chang1 + 1).ToString()
        PointTotalLabel.Text = (num_chang1 + 1).ToString()
        point_tot = num_chang1 + 1
        ' The file name is passed through JsString before being inserted into the script's string
        ' literal.
        WebExecute("setCombinedRecoFileFromVB(""" & JsString(Path.GetFileName(nomFichier)) & """);")
    End Sub

    ''' <summary>
    ''' The click only calls MasquerCarteZR.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        MasquerCarteZR()
    End Sub


    Private Sub latitudedec_TextChanged(sender As Object, e As EventArgs) Handles latitudedec.TextChanged
    End Sub

    ''' <summary>
    ''' Maps a point type code to a marker icon, with the blue pushpin for any code not listed. The
    ''' file loader writes codes 0, 2 and 4.
    ''' </summary>
    Private Function MarkerTypeDepuisCodeType(ByVal code As Byte) As GMarkerGoogleType
        Select Case code
            Case 1
                Return GMarkerGoogleType.red_pushpin
            Case 2
                Return GMarkerGoogleType.green_pushpin
            Case 3
                Return GMarkerGoogleType.yellow_pushpin
            Case 4
                Return GMarkerGoogleType.green_big_go
            Case 5
                Return GMarkerGoogleType.red_big_stop
            Case Else
                Return GMarkerGoogleType.blue_pushpin
        End Select
    End Function

    ''' <summary>
    ''' The map panel is built the first time it is needed. The requested mode is stored in
    ''' modeCarteActuel before the map is drawn.
    ''' </summary>
    Private Sub AfficherCarteZR(Optional ByVal modeCarte As String = "map")
        If panelCarteOverlay Is Nothing Then
            InitialiserPanneauCarte()
        End If

        modeCarteActuel = modeCarte

        Dim ZR As Integer = Convert.ToInt32(numeroZR.Value)
        ' point_tot is used first. If it is not positive, the count falls back to the ZR's stored
        ' last index plus 1.
        Dim nbPoints As Integer = point_tot

        If nbPoints <= 0 Then nbPoints = num_chang1_tab(ZR) + 1
        If nbPoints <= 0 Then
            MessageBox.Show(Traduit("Aucun point GPS à afficher pour cette ZR."))
            Exit Sub
        End If

        ' The first point that has GPS coordinates is used as the map centre.
        Dim premierIndexGps As Integer = -1
        For i = 0 To nbPoints - 1
            If Not PointSansGps(ZR, i) Then
                premierIndexGps = i
                Exit For
            End If
        Next
        If premierIndexGps < 0 Then
            MessageBox.Show(Traduit("Aucun point de cette ZR n'a de coordonnées GPS. Charge d'abord un fichier avec coordonnées."))
            Exit Sub
        End If

        Dim latCentre As Double = latitude_tab(ZR, premierIndexGps)
        Dim lonCentre As Double = longitude_tab(ZR, premierIndexGps)

        ' The last point with GPS, found by scanning backwards, becomes the arrival. If only one
        ' point has GPS, arrival and start are the same index.
        Dim indexArrivee As Integer = premierIndexGps
        For i = nbPoints - 1 To premierIndexGps Step -1
            If Not PointSansGps(ZR, i) Then
                indexArrivee = i
                Exit For
            End If
        Next

        panelCarteOverlay.Visible = True
        panelCarteOverlay.BringToFront()
        carte2.Visible = True
        carte2.BringToFront()
        panelCarteTop.BringToFront()

        carte2.ShowCenter = False

        Select Case modeCarte
            Case "satellite"
                carte2.MapProvider = GMapProviders.GoogleSatelliteMap
            Case "hybrid"
                carte2.MapProvider = GMapProviders.GoogleHybridMap
            Case "osm"
                carte2.MapProvider = GMapProviders.OpenStreetMap
            Case Else
                carte2.MapProvider = GMapProviders.GoogleMap
        End Select

        carte2.DragButton = MouseButtons.Left
        carte2.MouseWheelZoomEnabled = True
        carte2.MinZoom = 5
        carte2.MaxZoom = 100
        carte2.Zoom = 14
        carte2.Position = New PointLatLng(latCentre, lonCentre)

        ' All markers, routes and overlays are cleared first, so calling this again rebuilds the
        ' map instead of stacking duplicate layers.
        markersOverlay.Markers.Clear()
        routes.Routes.Clear()
        overlaySelection.Markers.Clear()
        overlayEpingles.Markers.Clear()
        carte2.Overlays.Clear()

        Dim pointsOfficiels As New HashSet(Of Integer)()
        ' PointsCritiquesZR fills pointsOfficiels, which is passed in, and returns the set of new
        ' critical points. Both sets hold point indexes.
        Dim pointsCritiquesNouveaux As HashSet(Of Integer) = PointsCritiquesZR(ZR, nbPoints, pointsOfficiels)

        Dim dernierPointAvecGps As Integer = -1

        ' Points without GPS are skipped, and each segment joins a point to the previous point
        ' that had GPS. This bridges gaps: with no GPS at point 3, the segment runs from 2 to 4.
        For i = 0 To nbPoints - 1
            If PointSansGps(ZR, i) Then Continue For

            Dim distancePrecedente As Double = 0.0

            If dernierPointAvecGps >= 0 Then
                Dim pointsSegment As New List(Of PointLatLng)
                pointsSegment.Add(New PointLatLng(latitude_tab(ZR, dernierPointAvecGps), longitude_tab(ZR, dernierPointAvecGps)))
                pointsSegment.Add(New PointLatLng(latitude_tab(ZR, i), longitude_tab(ZR, i)))

                Dim routeSegment As New GMapRoute(pointsSegment, "segment_" & i.ToString())
                ' The route's Distance is multiplied by 1000 for the "Dist seg" value shown in
                ' metres. The first GPS point has no segment and shows 0.
                distancePrecedente = routeSegment.Distance * 1000

                routeSegment.Stroke = New System.Drawing.Pen(Color.Red, 2)
                routes.Routes.Add(routeSegment)
            End If

            Dim typePoint As Byte = type_pt_tab(ZR, i)
            Dim libelleType As String = LibelleTypeDepuisCode(typePoint)
            Dim typeMarker As GMarkerGoogleType = MarkerTypeDepuisCodeType(typePoint)

            ' The last GPS point gets the stop marker and the "(arrivée)" label, unless it is also
            ' the first GPS point or a start point of type 4.
            If i = indexArrivee AndAlso i > premierIndexGps AndAlso typePoint <> 4 Then
                typeMarker = GMarkerGoogleType.red_big_stop
                libelleType &= " (arrivée)"
            End If

            Dim markerPoint As GMapMarker = New GMarkerGoogle(
                New PointLatLng(latitude_tab(ZR, i), longitude_tab(ZR, i)),
                typeMarker
            )

            ' Tag holds the point index, so a marker can be matched back to its row in the tables.
            markerPoint.Tag = i

            markerPoint.ToolTipText =
                "Pt " & Convert.ToString(i + 1) & vbCrLf &
                "Type : " & libelleType & vbCrLf &
                "Dist GPS : " & Convert.ToString(distance_gps_tab(ZR, i)) & vbCrLf &
                "Dist seg : " & Math.Round(distancePrecedente, 1).ToString() & " m"

            markerPoint.ToolTip.Fill = System.Drawing.Brushes.Black
            markerPoint.ToolTip.Foreground = System.Drawing.Brushes.White
            markerPoint.ToolTip.Stroke = System.Drawing.Pens.Black
            markerPoint.ToolTipMode = MarkerTooltipMode.Always

            ' A point that is in either set gets a halo pin underneath, marked as official or not,
            ' plus an extra tooltip line.
            If pointsCritiquesNouveaux.Contains(i) OrElse pointsOfficiels.Contains(i) Then
                Dim officiel As Boolean = pointsOfficiels.Contains(i)
                overlayEpingles.Markers.Add(New HaloEpingleMarker(New PointLatLng(latitude_tab(ZR, i), longitude_tab(ZR, i)), officiel))
                markerPoint.ToolTipText &= vbCrLf & Traduit("Épingle : le GPS peut s'y tromper")
            End If

            markersOverlay.Markers.Add(markerPoint)

            dernierPointAvecGps = i
        Next

        ' Overlays are added in this order, which puts routes lowest and the selection overlay on
        ' top of the markers.
        carte2.Overlays.Add(routes)
        carte2.Overlays.Add(overlayEpingles)
        carte2.Overlays.Add(markersOverlay)
        carte2.Overlays.Add(overlaySelection)

        ' The selection overlay was cleared above, so the current selectedRecoMapIndex is applied
        ' again after the rebuild.
        MettreAJourSelectionCarte(selectedRecoMapIndex, False)

        carte2.Refresh()
    End Sub

End Class
