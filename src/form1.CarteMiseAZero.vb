' Handles the route-point map and the device reset for per-point data held in two-dimensional
' arrays indexed by ZR and point index. PointsCritiquesZR runs a dynamic program that picks the
' fewest GPS points to drop so that no two consecutive kept points form a hairpin, using
' ConflitEpingle, PointRetirable, PointSansGps and DistanceVolOiseauM. Web-view callbacks and
' marker clicks keep selectedRecoMapIndex, the selection overlay and the page in step, and a
' deletion shifts every per-point array left before redrawing. Mise_zero_rapide and
' Mise_zero_totale drive a fixed serial exchange with the device, echo-checking each zero written,
' then clear the local arrays and push them to the web view.
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Text
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms

Partial Public Class form1
    Inherits Form

    ' ── Points critiques d'une ZR (algorithme de rétrécissement adaptatif) ──

    Private Function PointsCritiquesZR(zr As Integer, nbPoints As Integer,
                                       officiels As HashSet(Of Integer)) As HashSet(Of Integer)
        ' Points avec PointSansGps exclus (jamais retirés)
        Dim valides As New List(Of Integer)
        ' Points with no usable position never enter the DP, so they are neither kept nor returned
        ' as removals; positions in valides are indices into this filtered list, and valides(i)
        ' maps back to the real point index.
        For k = 0 To nbPoints - 1
            If Not PointSansGps(zr, k) Then valides.Add(k)
        Next
        Dim n = valides.Count

        ' DP avec rétrécissement adaptatif : breaks rencontrés ajoutés à officiels
        Dim dpCoutOpt(n) As Integer
        ' dpCoutOpt(i) is the fewest valid points dropped before valides(i) in a chain that keeps
        ' it, and dpJ(i) is the previous kept position, with -1 meaning nothing before it is kept;
        ' 999999 marks that no chain was found.
        Dim dpJ(n) As Integer
        For i = 0 To n - 1
            dpCoutOpt(i) = 999999 : dpJ(i) = -1
            ' Walks back over candidate predecessors; j = -1 stands for dropping every point
            ' before i, which costs i.
            For j = i - 1 To -1 Step -1
                ' Costs are never negative, so once the gap alone reaches the best cost, no
                ' earlier predecessor can do better.
                If i - j - 1 >= dpCoutOpt(i) Then Exit For
                If j < 0 Then dpCoutOpt(i) = i : dpJ(i) = -1 : Exit For
                ' A hairpin between the candidate and i forbids that candidate, and the walk stops
                ' there rather than looking further back.
                If ConflitEpingle(zr, valides(j), valides(i)) Then Exit For
                Dim cout = dpCoutOpt(j) + (i - j - 1)
                If cout < dpCoutOpt(i) Then dpCoutOpt(i) = cout : dpJ(i) = j
                ' A point that may not be removed cannot be skipped over, so it bounds how far
                ' back a predecessor can lie.
                If Not PointRetirable(zr, valides(j), nbPoints) Then Exit For
            Next
            ' Si aucun épinglage trouvé, tester chemins passant par un officiel
            If dpCoutOpt(i) = 999999 AndAlso Not PointRetirable(zr, valides(i), nbPoints) Then
                ' Reached only when no predecessor avoided a conflict: a point that may not be
                ' removed is added to the caller's officiels set and given a chain without the
                ' conflict test, while a removable point left at 999999 ends up among the
                ' removals.
                officiels.Add(valides(i))
                For j = i - 1 To -1 Step -1
                    Dim cout As Integer
                    If j < 0 Then cout = i Else cout = dpCoutOpt(j) + (i - j - 1)
                    If cout < dpCoutOpt(i) Then dpCoutOpt(i) = cout : dpJ(i) = j
                    If j >= 0 AndAlso Not PointRetirable(zr, valides(j), nbPoints) Then Exit For
                Next
            End If
        Next

        ' Meilleure fin + backtracking
        Dim meilleurFin = -1 : Dim meilleurCout = 999999
        ' Chooses the last kept point: its cost is its own dp plus every valid point after it, and
        ' m = -1 means all n are dropped; the scan stops at the first non-removable point from the
        ' end.
        For m = n - 1 To -1 Step -1
            If n - 1 - m >= meilleurCout Then Exit For
            Dim cout As Integer
            If m < 0 Then cout = n Else cout = dpCoutOpt(m) + (n - 1 - m)
            If cout < meilleurCout Then meilleurCout = cout : meilleurFin = m
            If m >= 0 AndAlso Not PointRetirable(zr, valides(m), nbPoints) Then Exit For
        Next
        Dim gardes As New HashSet(Of Integer)
        Dim cur = meilleurFin
        ' Example: four removable points a, b, c, d where d is the last index and only b–c is a
        ' hairpin; dp gives a=0, b=0 after a, c=999999, and d=1 via b by skipping c; the scan ends
        ' at d, so backtracking keeps d, b, a and returns c as removed.
        While cur >= 0 : gardes.Add(valides(cur)) : cur = dpJ(cur) : End While

        ' Retourner les points retirés
        Dim retraits As New HashSet(Of Integer)
        For Each p In valides
            If Not gardes.Contains(p) Then retraits.Add(p)
        Next
        Return retraits
    End Function

    Private Function ConflitEpingle(zr As Integer, a As Integer, b As Integer) As Boolean
        ' Route distance between the two points is the difference of their distance_gps_tab
        ' values; pairs farther apart along the route than FENETRE_EPINGLE_M are never treated as
        ' a hairpin.
        Dim dGps = CDbl(distance_gps_tab(zr, b)) - CDbl(distance_gps_tab(zr, a))
        If dGps > FENETRE_EPINGLE_M Then Return False
        Dim dOiseau = DistanceVolOiseauM(latitude_tab(zr, a), longitude_tab(zr, a),
                                         latitude_tab(zr, b), longitude_tab(zr, b))
        ' A hairpin is two points close in a straight line whose route distance exceeds that line
        ' by at least DETOUR_EPINGLE_M; for example, 300 m of route between points 40 m apart
        ' gives an excess of 260 m to compare.
        Return dOiseau < SEUIL_EPINGLE_M AndAlso (dGps - dOiseau) >= DETOUR_EPINGLE_M
    End Function

    Private Function PointRetirable(zr As Integer, k As Integer, nbPoints As Integer) As Boolean
        ' Only points of type 0 can be removed, and the last point index (nbPoints - 1) never can.
        Return type_pt_tab(zr, k) = 0 AndAlso k <> nbPoints - 1
    End Function

    Private Function DistanceVolOiseauM(lat1 As Double, lng1 As Double,
                                        lat2 As Double, lng2 As Double) As Double
        ' Flat-earth approximation: 111320 m per degree of latitude, with longitude degrees shrunk
        ' by the cosine of the mean latitude; at 45°, a 0.001° longitude step is about 111320 ×
        ' 0.707 × 0.001 ≈ 78.7 m.
        Dim factCos = 111320.0 * Math.Cos((lat1 + lat2) / 2 * Math.PI / 180)
        Dim dLat = (lat2 - lat1) * 111320.0
        Dim dLng = (lng2 - lng1) * factCos
        Return Math.Sqrt(dLng * dLng + dLat * dLat)
    End Function

    Private Function PointSansGps(zr As Integer, b As Integer) As Boolean
        Dim lat = latitude_tab(zr, b)
        Dim lng = longitude_tab(zr, b)
        ' An exact 0,0 counts as missing, just like NaN, which matches how deletion and both reset
        ' routines clear slots to zero.
        Return Double.IsNaN(lat) OrElse Double.IsNaN(lng) OrElse (lat = 0 AndAlso lng = 0)
    End Function


    ' ── FIN points critiques ────────────────────────────────────────────────────

    Private Function NombrePointsCarteCourante() As Integer
        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
        Dim nb As Integer = point_tot

        ' point_tot wins when positive; otherwise the count is the ZR's last index plus one, so
        ' last index 4 gives 5 points and -1 gives 0. The result is then clamped to
        ' 0..MAX_POINTS_AFFICHAGE_RECOS.
        If nb <= 0 Then
            nb = num_chang1_tab(zr) + 1
        End If

        If nb < 0 Then nb = 0
        If nb > MAX_POINTS_AFFICHAGE_RECOS Then nb = MAX_POINTS_AFFICHAGE_RECOS

        Return nb
    End Function

    Private Sub ActionRecoSelectionneeDepuisWeb(index As Integer)

        ' The selection made in the page is stored even while the map panel is hidden, and the
        ' marker is moved and centred only when the panel is visible.
        selectedRecoMapIndex = index

        If panelCarteOverlay IsNot Nothing AndAlso panelCarteOverlay.Visible Then
            MettreAJourSelectionCarte(index, True)
        End If

    End Sub

    Private Sub ActionRecoSupprimeeDepuisWeb(deletedIndex As Integer, selectedIndex As Integer)

        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
        Dim lastIndex As Integer = num_chang1_tab(zr)

        ' num_chang1_tab holds the last used index, so -1 means the ZR is empty; out-of-range
        ' deletions are ignored.
        If lastIndex < 0 OrElse deletedIndex < 0 OrElse deletedIndex > lastIndex Then Exit Sub

        ' Shifts all five per-point arrays one slot left from the deleted index, so they stay
        ' parallel; any further per-point array would have to be shifted here as well.
        For k = deletedIndex To lastIndex - 1

            latitude_tab(zr, k) = latitude_tab(zr, k + 1)
            longitude_tab(zr, k) = longitude_tab(zr, k + 1)
            distance_gps_tab(zr, k) = distance_gps_tab(zr, k + 1)
            distance_gps_brut_tab(zr, k) = distance_gps_brut_tab(zr, k + 1)
            type_pt_tab(zr, k) = type_pt_tab(zr, k + 1)

        Next

        ' The vacated last slot is zeroed, which PointSansGps treats as having no position.
        latitude_tab(zr, lastIndex) = 0
        longitude_tab(zr, lastIndex) = 0
        distance_gps_tab(zr, lastIndex) = 0
        distance_gps_brut_tab(zr, lastIndex) = 0
        type_pt_tab(zr, lastIndex) = 0

        num_chang1_tab(zr) = lastIndex - 1
        ' The old last index equals the new count: deleting from 5 points (last index 4) leaves
        ' last index 3 and point_tot 4, and deleting the only point leaves -1 and 0.
        point_tot = Math.Max(0, lastIndex)

        ' The page supplies the selection to keep, since every index after the deleted one has
        ' moved down by one.
        selectedRecoMapIndex = selectedIndex

        If panelCarteOverlay IsNot Nothing AndAlso panelCarteOverlay.Visible Then

            ' With no points left, the overlays are emptied directly; otherwise the whole map is
            ' redrawn in the mode last recorded.
            If point_tot <= 0 Then
                markersOverlay.Markers.Clear()
                routes.Routes.Clear()
                overlaySelection.Markers.Clear()
                carte2.Refresh()
            Else
                AfficherCarteZR(modeCarteActuel)
            End If

        End If

    End Sub

    Private Sub MettreAJourSelectionCarte(index As Integer, centrerCarte As Boolean)

        If carte2 Is Nothing Then Exit Sub

        ' Keeps at most one selection marker: the overlay is cleared first, and an index outside
        ' the current point count or without a position leaves it empty.
        overlaySelection.Markers.Clear()

        Dim nbPoints As Integer = NombrePointsCarteCourante()

        If index < 0 OrElse index >= nbPoints Then
            carte2.Refresh()
            Exit Sub
        End If

        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)

        Dim lat As Double = latitude_tab(zr, index)
        Dim lng As Double = longitude_tab(zr, index)

        If Double.IsNaN(lat) OrElse Double.IsNaN(lng) Then Exit Sub
        If lat = 0 AndAlso lng = 0 Then Exit Sub

        Dim point_gps As New PointLatLng(lat, lng)

        ' The marker label is 1-based, so index 0 shows as 1.
        overlaySelection.Markers.Add(New RecoSelectionMarker(point_gps, index + 1))

        Dim overlayPresent As Boolean = False

        ' The overlay is compared by reference and added only once, so repeated selections never
        ' stack copies of it on the map.
        For Each ov In carte2.Overlays
            If Object.ReferenceEquals(ov, overlaySelection) Then
                overlayPresent = True
                Exit For
            End If
        Next

        If Not overlayPresent Then carte2.Overlays.Add(overlaySelection)

        If centrerCarte Then carte2.Position = point_gps

        carte2.Refresh()

    End Sub

    Private Sub ModeCartePlan()
        If carte2 Is Nothing Then Exit Sub
        ' modeCarteActuel keeps the chosen mode so a redraw after a deletion reuses it.
        modeCarteActuel = "map"
        carte2.MapProvider = GMapProviders.GoogleMap
        carte2.Refresh()
    End Sub
    Private Sub ModeCarteSatellite()
        If carte2 Is Nothing Then Exit Sub
        modeCarteActuel = "satellite"
        carte2.MapProvider = GMapProviders.GoogleSatelliteMap
        carte2.Refresh()
    End Sub
    Private Sub ModeCarteHybride()
        If carte2 Is Nothing Then Exit Sub
        modeCarteActuel = "hybrid"
        carte2.MapProvider = GMapProviders.GoogleHybridMap
        carte2.Refresh()
    End Sub
    Private Sub ModeCarteOSM()
        If carte2 Is Nothing Then Exit Sub
        modeCarteActuel = "osm"
        carte2.MapProvider = GMapProviders.OpenStreetMap
        carte2.Refresh()
    End Sub
    Private Sub MasquerCarteZR()
        ' Hides the map panel and gives the whole area and keyboard focus back to the web view.
        If panelCarteOverlay IsNot Nothing Then
            panelCarteOverlay.Visible = False
            panelCarteOverlay.SendToBack()
        End If

        webDratetia.Visible = True
        webDratetia.Dock = DockStyle.Fill
        webDratetia.BringToFront()
        webDratetia.Focus()
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        AfficherCarteZR("map")
    End Sub
    Private Sub carte2_OnMarkerClick(item As GMapMarker, e As MouseEventArgs)

        Dim index As Integer
        ' Each marker's Tag carries its point index as text; a marker with no Tag or a non-numeric
        ' Tag is ignored.
        If item IsNot Nothing AndAlso item.Tag IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(item.Tag), index) Then
            selectedRecoMapIndex = index
            MettreAJourSelectionCarte(index, True)
            ' The page is told of the selection so both views agree; InvariantCulture keeps the
            ' number in plain digits inside the script.
            WebExecute("selectRecoFromMap(" & index.ToString(System.Globalization.CultureInfo.InvariantCulture) & ");")
        End If

    End Sub


    Private Sub Label29_Click(sender As Object, e As EventArgs) Handles Label29.Click

    End Sub

    Private Sub BtnCartePlan_Click(sender As Object, e As EventArgs)
        ModeCartePlan()
    End Sub
    Private Sub BtnCarteSatellite_Click(sender As Object, e As EventArgs)
        ModeCarteSatellite()
    End Sub
    Private Sub BtnCarteHybride_Click(sender As Object, e As EventArgs)
        ModeCarteHybride()
    End Sub
    Private Sub BtnCarteFermer_Click(sender As Object, e As EventArgs)
        MasquerCarteZR()
    End Sub

    Private Sub num_point_SelectedIndexChanged(sender As Object, e As EventArgs) Handles num_point.SelectedIndexChanged

        ' modif1 is set on every change, but the linked lists follow the selection only while
        ' suppression1 is 0.
        modif1 = 1
        If (suppression1 = 0) Then
            num_chang1 = num_point.SelectedIndex
            ' Label13 shows the 1-based point number.
            Label13.Text = (num_chang1 + 1)
            distancelist.SelectedIndex = num_chang1
            latitudelist1.SelectedIndex = num_chang1
            longitudelist1.SelectedIndex = num_chang1
            longitudelist2.SelectedIndex = num_chang1
            latitudelist3.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            num_point.SelectedIndex = num_chang1

            num_point.Focus()
            num_point.[Select]()


        End If

    End Sub

    Private Sub satellite_Click(sender As Object, e As EventArgs) Handles satellite.Click
        ' Sets the provider directly, without recording modeCarteActuel or refreshing as
        ' ModeCarteSatellite does.
        carte2.MapProvider = GMapProviders.GoogleSatelliteMap
    End Sub

    Private Sub carte_Click(sender As Object, e As EventArgs) Handles carte.Click
        carte2.MapProvider = GMapProviders.GoogleMap
    End Sub
    Private Function UnicodeStringToBytes(str As String) As Byte()
        ' Encoding.Unicode is UTF-16 little-endian, so each character becomes two bytes.
        Return Encoding.Unicode.GetBytes(str)
    End Function
    ' Fonction de conversion hex
    Private Sub open_firmware_Click(sender As Object, e As EventArgs) Handles open_firmware.Click

        ' Only the first line of the chosen file is read, as a string of hex digit pairs converted
        ' into envoi_octets.
        If (OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            Dim fs As StreamReader = Nothing
            Try
                fs = New StreamReader(OpenFileDialog1.FileName)
                Dim HexText As String = fs.ReadLine()


                If (HexText IsNot Nothing) Then

                    ' This is the last byte index, not the count: a 6-digit line gives 3 bytes and
                    ' longueur_envoi_octet 2.
                    longueur_envoi_octet = (HexText.Length / 2) - 1

                    Dim phex(HexText.Length) As String
                    envoi_octets = New Byte(longueur_envoi_octet) {}

                    Label13.Text = longueur_envoi_octet
                    _currentIndex = 0
                    ' The line must hold an even number of hex digits, or HexText(_currentIndex +
                    ' 1) runs past the end and the Catch reports it; _currentIndex is always even
                    ' here, so _currentIndex / 2 is a whole slot number.
                    While _currentIndex <= HexText.Length - 1
                        phex(_currentIndex / 2) = HexText(_currentIndex) + HexText(_currentIndex + 1)
                        _currentIndex = _currentIndex + 2
                    End While

                    _currentIndex = 0
                    While _currentIndex <= longueur_envoi_octet
                        envoi_octets(_currentIndex) = Convert.ToByte(phex(_currentIndex), 16)
                        _currentIndex = _currentIndex + 1
                    End While

                    ' Lists entries 0 to 2000, which needs at least 2001 bytes; a shorter file
                    ' throws and is reported by the Catch.
                    For _currentIndex = 0 To 2000

                        longitudelist1.Items.Add(phex(_currentIndex))
                        num_point.Items.Add(envoi_octets(_currentIndex))

                    Next

                    ' Appends the last five bytes, such as indices 5 to 9 for a 10-byte file.
                    longitudelist1.Items.Add(envoi_octets(longueur_envoi_octet - 4))
                    longitudelist1.Items.Add(envoi_octets(longueur_envoi_octet - 3))
                    longitudelist1.Items.Add(envoi_octets(longueur_envoi_octet - 2))
                    longitudelist1.Items.Add(envoi_octets(longueur_envoi_octet - 1))
                    longitudelist1.Items.Add(envoi_octets(longueur_envoi_octet))


                End If

                fs.Close()

            Catch ex As Exception
                ' The reader is also closed on failure, before the error is shown.
                If fs IsNot Nothing Then fs.Close()
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(ex.Message)
            End Try

        End If


    End Sub


    Private Sub carte2_Load(sender As Object, e As EventArgs) Handles carte2.Load

    End Sub


    Private Sub Label31_Click(sender As Object, e As EventArgs) Handles Label31.Click


    End Sub

    Private Sub SplitContainer1_Paint(sender As Object, e As PaintEventArgs) Handles SplitContainer1.Paint

    End Sub

    Private Sub dist_minimale_TextChanged(sender As Object, e As EventArgs) Handles dist_minimale.TextChanged
    End Sub
    Private Sub Label33_Click(sender As Object, e As EventArgs) Handles Label33.Click

    End Sub

    ''' <summary>
    ''' Zeroes point 0 of every ZR, 1 to 60, on the device and then locally. The writes follow a
    ''' fixed order: an env0 handshake, 60 distance values each followed by suiv, then cord, then 60
    ''' coordinate pairs each followed by suiv1234, then fini1234, and each value waits for the
    ''' device's echo.
    ''' </summary>
    Private Sub Mise_zero_rapide()

        Dim c As Byte
        Dim reponse As String = ""
        WebProgressStart("Mise à zéro rapide DRATETIA")
        Try


            ' The port is reopened fresh and both buffers are discarded, so leftover bytes cannot
            ' be read as the handshake or the echoes.
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If

            SerialPort1.Open()

            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            WebProgressStatus("Demande de mise à zéro rapide à l’DRATETIA...")
            SerialPort1.Write("env0")

            time = 0

            reponse = ""

            SerialPort1.ReadTimeout = 50000

            ' ReadTo waits up to 50 s for "ok", and the text received before it must be exactly
            ' envdonn, otherwise the reset is aborted.
            reponse = SerialPort1.ReadTo("ok")

            If reponse <> "envdonn" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", reponse))
            End If
            Thread.Sleep(1000)

            WebProgressStatus("Mise à zéro des distances...")

            For ZR As Integer = 1 To 60
                WebProgressUpdateThrottled(ZR, 60, 1, 1, "Mise à zéro distance - ZR " & ZR.ToString, False)
                distance_gps_tab(ZR, 0) = 0
                ' Distance is sent as a 4-byte unsigned zero; the device echoes the 4 bytes back,
                ' and any mismatch aborts the whole reset.
                Dim valeur_zero As Byte() = BitConverter.GetBytes(CUInt(0))
                SerialPort1.Write(valeur_zero, 0, 4)

                ' Vérifier que l'DRATETIA a lu correctement
                Dim confirmation As Byte() = LireOctetsExactement(SerialPort1, 4)
                If confirmation(0) <> valeur_zero(0) OrElse confirmation(1) <> valeur_zero(1) OrElse
                   confirmation(2) <> valeur_zero(2) OrElse confirmation(3) <> valeur_zero(3) Then
                    Throw New Exception("Échec mise à zéro distance ZR " & ZR.ToString)
                End If

                SerialPort1.Write("suiv")
                Thread.Sleep(50)
                WebProgressUpdateThrottled(ZR, 60, 1, 1, "Distance ZR " & ZR.ToString & " remise à zéro", True)
            Next

            WebProgressStatus(Traduit("Passage en mode coordonnées GPS..."))
            SerialPort1.Write("cord")
            Thread.Sleep(500)
            WebProgressStatus("Mise à zéro des coordonnées GPS...")

            For ZR = 1 To 60
                WebProgressUpdateThrottled(ZR, 60, 1, 1, "Mise à zéro coordonnées - ZR " & ZR.ToString, False)
                latitude_tab(ZR, 0) = 0
                longitude_tab(ZR, 0) = 0

                ' BitConverter.GetBytes(0) on an Integer gives 4 bytes, so latitude and longitude
                ' together make the 8 echoed bytes, latitude first.
                Dim latitudeZero() As Byte = BitConverter.GetBytes(0)
                Dim longitudeZero() As Byte = BitConverter.GetBytes(0)

                SerialPort1.Write(latitudeZero, 0, 4)
                SerialPort1.Write(longitudeZero, 0, 4)

                ' Vérifier que l'DRATETIA a lu correctement (8 octets total)
                Dim confirmation As Byte() = LireOctetsExactement(SerialPort1, 8)
                For c = 0 To 3
                    If confirmation(c) <> latitudeZero(c) Then
                        Throw New Exception("Échec mise à zéro latitude ZR " & ZR.ToString)
                    End If
                Next
                For c = 0 To 3
                    If confirmation(c + 4) <> longitudeZero(c) Then
                        Throw New Exception("Échec mise à zéro longitude ZR " & ZR.ToString)
                    End If
                Next

                Thread.Sleep(100)
                SerialPort1.Write("suiv1234")
                Thread.Sleep(50)
                WebProgressUpdateThrottled(ZR, 60, 1, 1, "Coordonnées ZR " & ZR.ToString & " remises à zéro", True)
            Next

            ' Réinitialiser le mode DRATETIA avant de le quitter
            WebProgressStatus("Finalisation de la mise à zéro rapide...")
            ' fini1234 is sent best-effort: a failure here is ignored so the local reset below
            ' still runs.
            Try
                SerialPort1.Write("fini1234")
                Thread.Sleep(100)
            Catch
            End Try

            ' Local arrays change only after every zero has been confirmed; num_chang1_tab of 0
            ' leaves one slot at 0,0, which PointSansGps and MettreAJourSelectionCarte treat as
            ' having no position.
            For ZR = 1 To 60
                num_chang1_tab(ZR) = 0
                distance_gps_tab(ZR, 0) = 0
                latitude_tab(ZR, 0) = 0
                longitude_tab(ZR, 0) = 0
                type_pt_tab(ZR, 0) = 0
            Next

            ' The web view is refreshed only on success; after a failure, local data stays as it
            ' was apart from the slots already zeroed inside the loops.
            EnvoyerRecosVersWebView()

            WebProgressDone("Mise à zéro rapide terminée")

        Catch ex As TimeoutException
            ' Reached for a TimeoutException, such as ReadTo hitting the 50 s limit.
            WebProgressError("Timeout pendant la mise à zéro rapide")
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf & "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf &
                            Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."),
                            Traduit("Erreur mise à zéro"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            WebProgressError("Erreur mise à zéro rapide : " & ex.Message)
            MessageBox.Show(Traduit("Erreur : {0}", ex.Message),
                            Traduit("Erreur mise à zéro"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try
                ' The port is closed whatever the outcome, and a close failure is swallowed so the
                ' panel visibility below is still restored.
                If SerialPort1.IsOpen Then SerialPort1.Close()
            Catch
            End Try

            envoi.Visible = False
            envoi_moy.Visible = False
            envoi_dist.Visible = False

            GroupBox4.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same exchange as Mise_zero_rapide, but zeroes and echo-checks every point
    ''' 0..MAX_INDEX_ENVOI_RECOS of each ZR before that ZR's suiv or suiv1234, and the local clear
    ''' also covers distance_gps_brut_tab.
    ''' </summary>
    Private Sub Mise_zero_totale()

        Dim reponse As String = ""

        Dim c As Byte
        WebProgressStart("Mise à zéro totale EEPROM")

        Try


            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If

            SerialPort1.Open()

            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            SerialPort1.ReadTimeout = 50000

            WebProgressStatus("Demande de mise à zéro totale à l’DRATETIA...")
            SerialPort1.Write("env0")

            time = 0

            reponse = ""

            reponse = SerialPort1.ReadTo("ok")

            If reponse <> "envdonn" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", reponse))
            End If
            Thread.Sleep(1000)


            WebProgressStatus("RAZ totale des distances...")

            For ZR As Integer = 1 To 60
                For indexPoint As Integer = 0 To MAX_INDEX_ENVOI_RECOS
                    ' Progress reports point indexPoint + 1 out of MAX_POINTS_ENVOI_RECOS within
                    ' each ZR, and error messages use the same 1-based number.
                    WebProgressUpdateThrottled(ZR, 60, indexPoint + 1, MAX_POINTS_ENVOI_RECOS,
                                               "RAZ distances - ZR " & ZR.ToString & " - point " & (indexPoint + 1).ToString & " / " & MAX_POINTS_ENVOI_RECOS.ToString,
                                               False)
                    distance_gps_tab(ZR, indexPoint) = 0
                    Dim valeur_zero As Byte() = BitConverter.GetBytes(CUInt(0))
                    SerialPort1.Write(valeur_zero, 0, 4)

                    ' Vérifier que l'DRATETIA a lu correctement
                    Dim confirmation As Byte() = LireOctetsExactement(SerialPort1, 4)
                    If confirmation(0) <> valeur_zero(0) OrElse confirmation(1) <> valeur_zero(1) OrElse
                       confirmation(2) <> valeur_zero(2) OrElse confirmation(3) <> valeur_zero(3) Then
                        Throw New Exception("Échec RAZ totale distance." & vbCrLf & "ZR " & ZR.ToString & ", point " & (indexPoint + 1).ToString)
                    End If
                Next

                SerialPort1.Write("suiv")
                Thread.Sleep(50)
                WebProgressUpdateThrottled(ZR, 60, MAX_POINTS_ENVOI_RECOS, MAX_POINTS_ENVOI_RECOS, "Distances ZR " & ZR.ToString & " totalement remises à zéro", True)

            Next

            ' passage en mode coordonnées
            WebProgressStatus(Traduit("Passage en mode coordonnées GPS..."))
            SerialPort1.Write("cord")
            Thread.Sleep(500)
            WebProgressStatus("RAZ totale des coordonnées GPS...")

            For ZR = 1 To 60
                For indexPoint As Integer = 0 To MAX_INDEX_ENVOI_RECOS
                    WebProgressUpdateThrottled(ZR, 60, indexPoint + 1, MAX_POINTS_ENVOI_RECOS,
                                               "RAZ coordonnées - ZR " & ZR.ToString & " - point " & (indexPoint + 1).ToString & " / " & MAX_POINTS_ENVOI_RECOS.ToString,
                                               False)
                    Thread.Sleep(10)
                    latitude_tab(ZR, indexPoint) = 0
                    longitude_tab(ZR, indexPoint) = 0

                    Dim latitudeZero() As Byte = BitConverter.GetBytes(0)
                    Dim longitudeZero() As Byte = BitConverter.GetBytes(0)

                    SerialPort1.Write(latitudeZero, 0, 4)
                    SerialPort1.Write(longitudeZero, 0, 4)

                    ' Vérifier que l'DRATETIA a lu correctement (8 octets total)
                    Dim confirmation As Byte() = LireOctetsExactement(SerialPort1, 8)
                    For c = 0 To 3
                        If confirmation(c) <> latitudeZero(c) Then
                            Throw New Exception("Échec RAZ totale latitude." & vbCrLf & "ZR " & ZR.ToString & ", point " & (indexPoint + 1).ToString)
                        End If
                    Next
                    For c = 0 To 3
                        If confirmation(c + 4) <> longitudeZero(c) Then
                            Throw New Exception("Échec RAZ totale longitude." & vbCrLf & "ZR " & ZR.ToString & ", point " & (indexPoint + 1).ToString)
                        End If
                    Next
                Next

                Thread.Sleep(100)
                SerialPort1.Write("suiv1234")
                Thread.Sleep(50)
                WebProgressUpdateThrottled(ZR, 60, MAX_POINTS_ENVOI_RECOS, MAX_POINTS_ENVOI_RECOS, "Coordonnées ZR " & ZR.ToString & " totalement remises à zéro", True)
            Next

            ' Réinitialiser le mode DRATETIA avant de le quitter
            WebProgressStatus("Finalisation de la RAZ totale...")
            Try
                SerialPort1.Write("fini1234")
                Thread.Sleep(100)
            Catch
            End Try

            For ZR = 1 To 60
                num_chang1_tab(ZR) = 0
                ' The local clear uses the display bound MAX_INDEX_AFFICHAGE_RECOS, which is
                ' independent of the bound used for sending.
                For indexPoint As Integer = 0 To MAX_INDEX_AFFICHAGE_RECOS
                    distance_gps_tab(ZR, indexPoint) = 0
                    distance_gps_brut_tab(ZR, indexPoint) = 0
                    latitude_tab(ZR, indexPoint) = 0
                    longitude_tab(ZR, indexPoint) = 0
                    type_pt_tab(ZR, indexPoint) = 0
                Next

            Next

            ' As in the quick reset, the page is refreshed only on success, and a failure leaves
            ' only the slots already zeroed by the loops changed locally.
            EnvoyerRecosVersWebView()

            WebProgressDone("RAZ totale terminée")

        Catch ex As TimeoutException
            WebProgressError("Timeout pendant la RAZ totale")
            MessageBox.Show("Échec RAZ totale : timeout de communication." & vbCrLf &
                            "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.",
                            "Erreur RAZ totale", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            WebProgressError("Erreur RAZ totale : " & ex.Message)
            MessageBox.Show("Erreur RAZ totale : " & ex.Message, "Erreur RAZ totale", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try
                If SerialPort1.IsOpen Then SerialPort1.Close()
            Catch
            End Try

            ' reafficher toutes les cases vides
            envoi.Visible = False
            envoi_moy.Visible = False
            envoi_dist.Visible = False

            GroupBox4.Visible = True
        End Try

    End Sub


End Class
