' Handles editing of the point lists, switching between zones, connecting to the device, sending
' data to it and saving CSV files, for a form that keeps up to 60 numbered zones (ZR) of GPS
' points. The points are stored in two-dimensional arrays indexed by zone number and point index.
' The parallel list boxes show the zone chosen in numeroZR and are rebuilt whenever that value
' changes, with row i in every list being point i. num_chang1_tab stores each zone's last point
' index, so -1 means the zone is empty and the point count is that value plus one. The serial port
' is opened and closed inside each operation rather than held open, and the transfer expects the
' device to echo back every value it receives.
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers


Partial Public Class form1
    Inherits Form
    '-----------moyennes --------------

    Private Sub longitudelist3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles longitudelist3.SelectedIndexChanged
        ' modif1 is set on every selection change, including the ones raised while Button3 removes
        ' rows.
        modif1 = 1
        ' The scroll positions are aligned first, so the selected row sits at the same height in
        ' every list; this part runs even while rows are being deleted.
        latitudelist1.TopIndex = longitudelist1.TopIndex
        latitudelist2.TopIndex = longitudelist2.TopIndex
        latitudelist3.TopIndex = longitudelist3.TopIndex
        num_point.TopIndex = distancelist.TopIndex
        distancelist.TopIndex = latitudelist1.TopIndex

        ' Button3 sets suppression1 to 1 while it removes rows, because RemoveAt and
        ' ClearSelected raise this event and would otherwise re-select every list at an index that
        ' no longer matches.
        If suppression1 = 0 Then
            ' The lists are parallel, so this list's index is the same row in all of them.
            num_chang1 = longitudelist3.SelectedIndex
            ' Label13 shows the row as a 1-based point number, so index 0 displays 1.
            Label13.Text = num_chang1 + 1
            distancelist.SelectedIndex = num_chang1
            latitudelist1.SelectedIndex = num_chang1
            longitudelist1.SelectedIndex = num_chang1
            latitudelist2.SelectedIndex = num_chang1
            latitudelist3.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            num_point.SelectedIndex = num_chang1
            longitudelist3.Focus()
            ' Focus ends on longitudedeg once a row has been picked.
            longitudedeg.Select()
        End If
    End Sub

    '-----------------effacer les moyennes--------------------
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The flag stays at 1 through every RemoveAt and ClearSelected below, so the selection
        ' handler only realigns scroll positions; it goes back to 0 once the lists agree again.
        suppression1 = 1

        ' The row to delete is the one selected in latitudelist1. With nothing selected,
        ' SelectedIndex is -1 and no row is removed, but the map is still redrawn below.
        num_chang1 = latitudelist1.SelectedIndex
        If num_chang1 >= 0 Then
            distancelist.Items.RemoveAt(num_chang1)
            latitudelist1.Items.RemoveAt(num_chang1)
            longitudelist1.Items.RemoveAt(num_chang1)
            latitudelist2.Items.RemoveAt(num_chang1)
            longitudelist2.Items.RemoveAt(num_chang1)
            latitudelist3.Items.RemoveAt(num_chang1)
            longitudelist3.Items.RemoveAt(num_chang1)
            ' Point numbers always run 1..n in order, so dropping the last number rather than the
            ' selected one keeps this column the same length as the others: deleting row 2 of 4
            ' leaves 1, 2, 3.
            num_point.Items.RemoveAt(num_point.Items.Count - 1)
            latitudelist1.ClearSelected()
            longitudelist1.ClearSelected()
            latitudelist2.ClearSelected()
            longitudelist2.ClearSelected()
            latitudelist3.ClearSelected()
            longitudelist3.ClearSelected()
            distancelist.ClearSelected()
            'mettre en mémoire ds matrice modif et effacer
            For _currentIndex = num_chang1 To 99
                ' Every later point moves down one slot in each of the five arrays of the current
                ' zone, and the last pass reads slot 100. Example: deleting index 1 of points 0..3
                ' copies point 2 into slot 1 and point 3 into slot 2.
                latitude_tab(numeroZR.Value, _currentIndex) = latitude_tab(numeroZR.Value, _currentIndex + 1)
                longitude_tab(numeroZR.Value, _currentIndex) = longitude_tab(numeroZR.Value, _currentIndex + 1)
                distance_gps_tab(numeroZR.Value, _currentIndex) = distance_gps_tab(numeroZR.Value, _currentIndex + 1)
                distance_gps_brut_tab(numeroZR.Value, _currentIndex) = distance_gps_brut_tab(numeroZR.Value, _currentIndex + 1)
                type_pt_tab(numeroZR.Value, _currentIndex) = type_pt_tab(numeroZR.Value, _currentIndex + 1)
            Next

            ' The stored last index drops by one, so in that example it goes from 3 to 2 and the
            ' zone now holds 3 points.
            num_chang1_tab(numeroZR.Value) = num_chang1_tab(numeroZR.Value) - 1

            ' Label13 then shows the number of the row that took the deleted row's place.
            Label13.Text = num_chang1 + 1
            PointTotalLabel.Text = distancelist.Items.Count
            ' point_tot sets the number of passes of the redraw loop below and equals the
            ' shortened list count.
            point_tot = distancelist.Items.Count
        End If
        suppression1 = 0

        ' effacer recommandation
        num_chang1 = distancelist.Items.Count - 1

        ' The map is rebuilt entirely from the arrays rather than edited, so markers are
        ' renumbered after the deletion.
        markersOverlay.Markers.Clear()
        routes.Routes.Clear()

        ' dessin de la zr
        For i = 0 To point_tot - 1

            ' From the second point on, a two-point red route joins each point to the previous
            ' one, and its length becomes the distance shown on this point's marker.
            If i > 0 Then
                ' trace le trait
                Dim points As List(Of PointLatLng) = New List(Of PointLatLng)

                Dim p1 As PointLatLng = New PointLatLng(latitude_tab(numeroZR.Value, i), longitude_tab(numeroZR.Value, i))
                Dim p2 As PointLatLng = New PointLatLng(latitude_tab(numeroZR.Value, i - 1), longitude_tab(numeroZR.Value, i - 1))

                points.Add(p1)
                points.Add(p2)
                ' GMapRoute.Distance is in kilometres, so the factor 1000 gives metres: a 0.25 km
                ' segment labels the marker 250m.
                Dim rout As GMapRoute = New GMapRoute(points, "A")
                ' en metre
                distance = rout.Distance * 1000
                'add pen settings
                rout.Stroke = New Pen(Color.Red, 2)

                routes.Routes.Add(rout)
            End If

            Dim GMarker As GMapMarker

            GMarker = New Markers.GMarkerGoogle(New PointLatLng(latitude_tab(numeroZR.Value, i), longitude_tab(numeroZR.Value, i)), GMarkerGoogleType.red_pushpin)
            ' The tooltip text is the 1-based point number, a line break, then the distance in
            ' metres.
            GMarker.ToolTipText = Convert.ToString(i + 1) + Chr(13) + Chr(10) + Convert.ToString(distance) + "m"
            'not using the integrated ToolTip, but a custom one
            GMarker.ToolTip.Fill = Brushes.Black
            GMarker.ToolTip.Foreground = Brushes.White
            GMarker.ToolTip.Stroke = Pens.Black
            'display allways
            GMarker.ToolTipMode = MarkerTooltipMode.Always
            markersOverlay.Markers.Add(GMarker)

        Next
    End Sub

    '------------------------------------- changement de zr --------------------------------------------------------------------------
    '
    Private Sub numeroZR_ValueChanged(sender As Object, e As EventArgs) Handles numeroZR.ValueChanged
        ' vider listes
        Dim zr As Integer = numeroZR.Value
        ' The zone number is clamped to 1..60, the zone range used by every loop in this file.
        If zr < 1 Then zr = 1
        If zr > 60 Then zr = 60

        ' Every list and entry field is emptied before the rebuild, so no row of the previous zone
        ' remains.
        liste_moy.Items.Clear()
        liste_dist.Items.Clear()

        latitudelist1.Items.Clear()
        longitudelist1.Items.Clear()
        latitudelist2.Items.Clear()
        longitudelist2.Items.Clear()
        latitudelist3.Items.Clear()
        longitudelist3.Items.Clear()
        distancelist.Items.Clear()
        num_point.Items.Clear()
        Try
            type_pt.Items.Clear()
        Catch
        End Try

        latitudedec.Text = ""
        longitudedec.Text = ""
        latitudedeg.Text = ""
        longitudedeg.Text = ""
        latitudeminutedec.Text = ""
        longitudeminutedec.Text = ""
        latitudeseconde.Text = ""
        longitudeseconde.Text = ""
        distgps.Text = ""

        ' -1 means no average and no point loaded yet; the loops below raise these values to the
        ' last index they add.
        num_chang = -1
        num_chang1 = -1

        ' The stored average count is clamped to 0..70 before it is used as a loop bound.
        Dim nbMoy As Integer = nb_moy_tab(zr)
        If nbMoy < 0 Then nbMoy = 0
        If nbMoy > 70 Then nbMoy = 70

        For i = 0 To nbMoy - 1
            ' Stored values are scaled for display: distance_tab is divided by 1000 and
            ' moyenne_tab by 100, so 12500 and 4550 show as 12.5 and 45.5, written with the
            ' current culture's decimal separator.
            liste_dist.Items.Add(Convert.ToString(distance_tab(zr, i) / 1000))
            liste_moy.Items.Add(Convert.ToString(moyenne_tab(zr, i) / 100))
            num_chang = i
            Label8.Text = num_chang.ToString()
        Next

        ' With no averages the loop never runs, so Label8 is set to -1 here.
        If nbMoy = 0 Then Label8.Text = "-1"


        Dim nbPts As Integer = num_chang1_tab(zr)
        If nbPts < -1 Then nbPts = -1
        ' The stored value is a last index, so -1 gives no pass through the loop and 0 gives one
        ' point.
        If nbPts > MAX_INDEX_AFFICHAGE_RECOS Then nbPts = MAX_INDEX_AFFICHAGE_RECOS

        For i = 0 To nbPts

            Dim latitude As Double = latitude_tab(zr, i)
            Dim longitude As Double = longitude_tab(zr, i)
            Dim distance As Double = distance_gps_tab(zr, i) / 1000  ' passer en m

            ' distgps is overwritten on each pass; each row copies it into distancelist, and after
            ' the loop it holds the last point's distance.
            distgps.Text = Convert.ToString(distance)

            Try
                ' If the label lookup throws, no type is added for this row, so type_pt can end up
                ' shorter than the other lists; the CSV save limits its rows to the shortest list.
                type_pt.Items.Add(LibelleTypePointDepuisCode(type_pt_tab(zr, i)))
            Catch
            End Try

            Dim latDeg, lonDeg As Integer


            ' A point with an invalid coordinate still gets a placeholder in every coordinate
            ' list, plus a distance and a number, so that row i stays point i in every list.
            If Not CoordValide(latitude) OrElse Not CoordValide(longitude) Then
                latitudelist1.Items.Add("INVALIDE")
                longitudelist1.Items.Add("INVALIDE")
                latitudelist2.Items.Add("INVALIDE")
                longitudelist2.Items.Add("INVALIDE")
                latitudelist3.Items.Add("INVALIDE")
                longitudelist3.Items.Add("INVALIDE")

                distancelist.Items.Add(distgps.Text)
                num_point.Items.Add(i + 1)
                num_chang1 = i
                Label13.Text = (i + 1).ToString
                Continue For
            End If

            latitudedec.Text = Convert.ToString(latitude)
            longitudedec.Text = Convert.ToString(longitude)

            Dim absLatitude, absLongitude As Double
            ' Degrees, minutes and seconds are computed from the absolute value and the sign is
            ' added back as a prefix, because Math.Floor on a negative value moves away from zero:
            ' Floor(-45.5) is -46.
            absLatitude = Math.Abs(latitude)
            absLongitude = Math.Abs(longitude)

            latDeg = Math.Floor(absLatitude)
            lonDeg = Math.Floor(absLongitude)

            ' Example for latitude -45.5125: degrees 45, fracLat = 0.5125 × 60 = 30.75 decimal
            ' minutes, whole minutes 30, seconds 0.75 × 60 = 45.
            Dim fracLat As Double = (absLatitude - latDeg) * 60
            Dim fracLon As Double = (absLongitude - lonDeg) * 60
            Dim latMinInt As Integer = Math.Floor(fracLat)
            Dim lonMinInt As Integer = Math.Floor(fracLon)
            Dim fracLatSec = (fracLat - latMinInt) * 60
            Dim fracLonSec = (fracLon - lonMinInt) * 60


            latitudedeg.Text = latDeg.ToString()
            longitudedeg.Text = lonDeg.ToString()
            latitudeminutedec.Text = fracLat.ToString()
            longitudeminutedec.Text = fracLon.ToString()
            latitudeminute.Text = latMinInt.ToString()
            longitudeminute.Text = lonMinInt.ToString()
            latitudeseconde.Text = fracLatSec.ToString()
            longitudeseconde.Text = fracLonSec.ToString()

            Dim latSign As String = If(latitude < 0, "-", "")
            Dim lonSign As String = If(longitude < 0, "-", "")

            latitudelist1.Items.Add(latitude.ToString())
            longitudelist1.Items.Add(longitude.ToString())
            ' For that example latitudelist2 receives -45' 30' 45' and latitudelist3 receives -45'
            ' 30.75, with the decimal part in the current culture's format.
            latitudelist2.Items.Add(latSign & latDeg.ToString() & "' " & latMinInt.ToString() & "' " & fracLatSec.ToString() & "'")
            longitudelist2.Items.Add(lonSign & lonDeg.ToString() & "' " & lonMinInt.ToString() & "' " & fracLonSec.ToString() & "'")
            latitudelist3.Items.Add(latSign & latDeg.ToString() & "' " & fracLat.ToString())
            longitudelist3.Items.Add(lonSign & lonDeg.ToString() & "' " & fracLon.ToString())

            distancelist.Items.Add(distgps.Text)
            num_point.Items.Add(i + 1)

            num_chang1 = i
            Label13.Text = (i + 1).ToString
        Next

        ' With an empty zone the loop never runs, so Label13 shows 0 and point_tot becomes 0.
        If nbPts < 0 Then Label13.Text = "0"
        point_tot = nbPts + 1

        ' Points and averages go to the web view only once its CoreWebView2 exists; before that,
        ' the lists are filled but nothing is sent.
        If webDratetia IsNot Nothing AndAlso webDratetia.CoreWebView2 IsNot Nothing Then
            EnvoyerRecosVersWebView()
            EnvoyerMoyennesVersWebView()
        End If

    End Sub

    '-------------------------- BOUTON CONNECTER ------------------------
    Private Sub connect_Click(sender As Object, e As EventArgs) Handles connect.Click
        ' GroupBox4 is hidden here and made visible again in the Finally block of
        ' envoi_fichier_combine.
        GroupBox4.Visible = False

        ' Button4 is searched for by name through all nested containers; nothing happens if no
        ' control has that name.
        Dim ctrls() As Control = Me.Controls.Find("Button4", True)
        If ctrls.Length > 0 Then ctrls(0).Visible = True

        ' A serial port accepts only one open handle, and its name cannot change while it is open,
        ' so the bootloader's handle is released before the name is set and the port opened.
        If bootloader IsNot Nothing Then bootloader.LibererPort()

        ' With no port chosen, the message is shown but the open below still uses whatever name
        ' SerialPort1 already has.
        If com.Text = "" Then
            MessageBox.Show(Traduit("Veuillez choisir un port. Si le REGULMASTER II n'est pas raccordé au PC, Veuillez quitter le programme, connecter " +
                                    "le REGULMASTER II au pc via le l'adaptateur usb serie, et redemarrer le programme."))
        Else
            SerialPort1.PortName = com.Text
        End If
        ' The flag is reset first, so it is True only after a full handshake in this call.
        connexionReussie = False

        Try
            SerialPort1.Open()
            ' In the handshake the PC sends aok and the device must answer connexion followed by
            ' ok. ReadTo drops the ok terminator, so the comparison is made against connexion
            ' alone. No answer within 5 seconds raises TimeoutException.
            SerialPort1.Write("aok")
            time = 0
            str_connexion = ""
            SerialPort1.ReadTimeout = 5000

            str_connexion = SerialPort1.ReadTo("ok")


            If str_connexion = "connexion" Then
                connexionReussie = True
                GroupBox1.Visible = True
                GroupBox2.Visible = True
                envoi.Visible = True
                lire.Visible = True
                envoi_dist.Visible = True
                envoi_moy.Visible = True
                GroupBox4.Visible = False

                ' Juste apres "connexion", l'DRATETIA envoie "txtko" si le firmware
                ' contient des textes a recharger : on le consomme tout de suite.

                Dim buffer As String = ""
                ' The port is polled for up to 300 ms in 20 ms steps, stopping early once txtko
                ' has arrived.
                Dim t0 As Integer = Environment.TickCount
                While Environment.TickCount - t0 < 300
                    If SerialPort1.BytesToRead > 0 Then buffer &= SerialPort1.ReadExisting()
                    If buffer.Contains("txtko") Then Exit While
                    Threading.Thread.Sleep(20)
                End While
                ' Text arriving after the 300 ms window is not examined.
                textesAcharger = buffer.Contains("txtko")
            Else
                MessageBox.Show(Traduit("L'DRATETIA ne répond pas." & Chr(13) & Chr(10) _
             & Chr(13) & Chr(10) _
             & "Éteignez l'DRATETIA, rallumez-le avec le câble branché, puis " _
             & "cliquez sur Connecter dans les 20 secondes." & Chr(13) & Chr(10) _
             & "Si ça ne marche toujours pas, vérifiez le port choisi."))
            End If

        Catch ex1 As TimeoutException
            MessageBox.Show(Traduit("L'DRATETIA ne répond pas." & Chr(13) & Chr(10) _
             & Chr(13) & Chr(10) _
             & "Éteignez l'DRATETIA, rallumez-le avec le câble branché, puis " _
             & "cliquez sur Connecter dans les 20 secondes." & Chr(13) & Chr(10) _
             & "Si ça ne marche toujours pas, vérifiez le port choisi."))
            SerialPort1.Close()
        Catch ex As Exception
            ' Any other failure reports the port name together with the system's message.
            MessageBox.Show(Traduit("Impossible d'ouvrir le port {0} : il est peut-être utilisé par un autre logiciel.", com.Text) & Chr(13) & Chr(10) & ex.Message)
        End Try
        ' The port is closed on every path, including after a successful handshake; each later
        ' operation opens it again itself.
        SerialPort1.Close()
    End Sub

    ' ============================================================================
    '   ENVOI FICHIER COMBINE VERS L'DRATETIA
    '   Distances GPS d'abord, ZR par ZR, puis passage unique en mode
    '   coordonnees GPS et envoi des coordonnees, ZR par ZR.
    ' ============================================================================

    ''' <summary>
    ''' Indices (base 0) des points a envoyer pour une ZR dans le fichier combine.
    ''' Tous les points de la ZR, sauf ceux de type 4, dans la limite du nombre
    ''' maximal de points envoyes.
    ''' Si aucun point n'est saisi, on renvoie {-1} pour que l'DRATETIA sache effacer
    ''' la ZR au lieu de garder d'anciennes recommandations.
    ''' </summary>
    Private Function PointsAEnvoyer(zr As Integer) As List(Of Integer)
        Dim liste As New List(Of Integer)
        Dim nbMax As Integer = num_chang1_tab(zr)
        ' The last index is capped for reading. A stored -1 gives an empty loop and therefore the
        ' {-1} marker.
        If nbMax > MAX_INDEX_AFFICHAGE_RECOS Then nbMax = MAX_INDEX_AFFICHAGE_RECOS
        For i = 0 To nbMax
            ' The limit counts only the points added, so skipped type-4 points do not use up the
            ' quota.
            If liste.Count >= MAX_POINTS_ENVOI_RECOS Then Exit For
            If type_pt_tab(zr, i) = 4 Then Continue For
            liste.Add(i)
        Next
        If liste.Count = 0 Then liste.Add(-1)
        Return liste
    End Function

    Private Sub envoi_fichier_combine()

        Dim indexOctet As Byte
        Dim recep As String = ""

        WebProgressStart(Traduit("Envoi fichier combiné vers DRATETIA"))

        Try

            For zr As Integer = 1 To 60
                ' One information message is shown for the first zone over the limit, and the
                ' transfer still goes ahead with PointsAEnvoyer shortening each zone.
                If num_chang1_tab(zr) > MAX_INDEX_ENVOI_RECOS Then
                    MessageBox.Show(Traduit("Une ou plusieurs ZR contiennent plus de {0} points." & Chr(13) & Chr(10) _
                 & "Seuls les {0} premiers points de chaque ZR seront envoyés à l'DRATETIA.", MAX_POINTS_ENVOI_RECOS), Traduit("Envoi fichier combiné"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit For
                End If
            Next

            ' The port is reopened from scratch and both buffers are emptied, so bytes left over
            ' from the connect step or an aborted send cannot be read as echoes.
            If SerialPort1.IsOpen = True Then SerialPort1.Close()
            SerialPort1.Open()
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            OuvrirJournalEnvoi()
            NoterJournal("Envoi fichier combiné, logiciel PC " & Application.ProductVersion & ", port " & SerialPort1.PortName & ", Windows " & Environment.OSVersion.VersionString)

            ' Demande à l'DRATETIA de se préparer à la réception des données
            WebProgressStatus(Traduit("Demande de réception des données à l’DRATETIA..."))
            ' The device must answer envdonn followed by ok. The 50 s timeout set here stays on
            ' the port for later reads, and any other reply stops the transfer through the general
            ' handler.
            SerialPort1.Write("env0")
            time = 0
            recep = ""
            SerialPort1.ReadTimeout = 50000
            recep = SerialPort1.ReadTo("ok")

            NoterJournal("réponse de l'DRATETIA : " & recep)
            If recep <> "envdonn" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", recep))
            End If
            Threading.Thread.Sleep(1000)

            ' --------- ÉTAPE 1 : Envoi des distances GPS ZR par ZR ---------

            WebProgressStatus(Traduit("Envoi des distances GPS..."))
            For zr = 1 To 60
                ' Both steps call PointsAEnvoyer for each zone, so distances and coordinates are
                ' sent in the same count and order. An empty zone sends a single record.
                Dim liste As List(Of Integer) = PointsAEnvoyer(zr)
                Dim nb As Integer = liste.Count
                For k = 0 To nb - 1
                    Dim ptIdx As Integer = liste(k)

                    WebProgressUpdateThrottled(zr, 60, k + 1, nb, Traduit("Envoi distances - ZR {0} - point {1} / {2}", zr, k + 1, nb), False)

                    Dim newDistValue As UInt32 = 0
                    ' For the {-1} marker the distance stays 0; otherwise ValeurBruteDistanceGps
                    ' builds the raw value from the stored distance and the point type.
                    If ptIdx >= 0 Then newDistValue = ValeurBruteDistanceGps(distance_gps_tab(zr, ptIdx), type_pt_tab(zr, ptIdx))
                    ' BitConverter uses the machine's byte order, little-endian on Windows PCs, so
                    ' 1000 is sent as E8-03-00-00.
                    Dim newDistBytes As Byte() = BitConverter.GetBytes(newDistValue)
                    NoterJournal("distance ZR " & zr & " point " & (k + 1) & " : envoi " & BitConverter.ToString(newDistBytes))

                    SerialPort1.Write(newDistBytes, 0, 4)
                    ' The device must echo the same four bytes. Any difference aborts the whole
                    ' transfer and reports the zone and the 1-based point number.
                    Dim ackD As Byte() = LireOctetsExactement(SerialPort1, 4)
                    If ackD(0) <> newDistBytes(0) OrElse ackD(1) <> newDistBytes(1) OrElse
                       ackD(2) <> newDistBytes(2) OrElse ackD(3) <> newDistBytes(3) Then
                        Throw New Exception(Traduit("Échec accusé réception distance." & vbCrLf & "ZR {0}, point {1}", zr, k + 1))
                    End If
                Next
                NoterJournal("distances ZR " & zr & " finies : suiv")
                ' suiv closes the current zone's distances and is sent for all 60 zones, empty
                ' ones included.
                SerialPort1.Write("suiv")
                Threading.Thread.Sleep(50)

                WebProgressUpdateThrottled(zr, 60, nb, nb, Traduit("Distances ZR {0} envoyées", zr), True)

            Next
            ' --------- ÉTAPE 2 : Enclenchement unique du mode GPS ---------------

            WebProgressStatus(Traduit("Passage en mode coordonnées GPS..."))
            NoterJournal("passage aux coordonnées : cord")
            ' cord is sent once, between the last zone's distances and the first zone's
            ' coordinates.
            SerialPort1.Write("cord")
            Threading.Thread.Sleep(500)

            ' --------- ÉTAPE 3 : Envoi des coordonnées GPS ZR par ZR --------------

            For zr = 1 To 60
                Dim liste As List(Of Integer) = PointsAEnvoyer(zr)
                Dim nb As Integer = liste.Count
                For k = 0 To nb - 1
                    Dim ptIdx As Integer = liste(k)

                    WebProgressUpdateThrottled(zr, 60, k + 1, nb, Traduit("Envoi coordonnées - ZR {0} - point {1} / {2}", zr, k + 1, nb), False)

                    Threading.Thread.Sleep(20)
                    ' COORD_INVALID is sent for the empty-zone marker and for a point whose
                    ' latitude and longitude are both exactly 0; a point with only one zero
                    ' coordinate is converted normally.
                    Dim latInt32 As Int32 = COORD_INVALID
                    Dim lonInt32 As Int32 = COORD_INVALID
                    If ptIdx >= 0 Then
                        If latitude_tab(zr, ptIdx) <> 0.0 OrElse longitude_tab(zr, ptIdx) <> 0.0 Then
                            latInt32 = CoordDoubleVersInt32(latitude_tab(zr, ptIdx))
                            lonInt32 = CoordDoubleVersInt32(longitude_tab(zr, ptIdx))
                        End If
                    End If

                    Dim latBytes As Byte() = BitConverter.GetBytes(latInt32)
                    Dim lonBytes As Byte() = BitConverter.GetBytes(lonInt32)
                    NoterJournal("coordonnées ZR " & zr & " point " & (k + 1) & " : envoi " & BitConverter.ToString(latBytes) & " " & BitConverter.ToString(lonBytes))

                    ' Latitude then longitude go out as two 4-byte integers. The 8-byte echo is
                    ' checked with bytes 0-3 against the latitude and bytes 4-7 against the
                    ' longitude.
                    SerialPort1.Write(latBytes, 0, 4)
                    SerialPort1.Write(lonBytes, 0, 4)
                    Dim ackGPS As Byte() = LireOctetsExactement(SerialPort1, 8)
                    NoterJournal("coordonnées ZR " & zr & " point " & (k + 1) & " : écho " & BitConverter.ToString(ackGPS))
                    For indexOctet = 0 To 3
                        If latBytes(indexOctet) <> ackGPS(indexOctet) Then
                            Throw New Exception(Traduit("Échec accusé réception latitude." & vbCrLf & "ZR {0}, point {1}", zr, k + 1))
                        End If
                    Next
                    For indexOctet = 0 To 3
                        If lonBytes(indexOctet) <> ackGPS(indexOctet + 4) Then
                            Throw New Exception(Traduit("Échec accusé réception longitude." & vbCrLf & "ZR {0}, point {1}", zr, k + 1))
                        End If
                    Next
                Next
                Threading.Thread.Sleep(100)
                NoterJournal("coordonnées ZR " & zr & " finies : suiv1234")
                ' suiv1234 ends each zone's coordinates, and fini1234 after zone 60 ends the whole
                ' transfer.
                SerialPort1.Write("suiv1234")
                Threading.Thread.Sleep(50)

                WebProgressUpdateThrottled(zr, 60, nb, nb, Traduit("Coordonnées ZR {0} envoyées", zr), True)

            Next

            WebProgressStatus(Traduit("Finalisation de la transmission..."))
            NoterJournal("fin : fini1234")
            ' No reply is read after fini1234; the port is closed 200 ms later.
            SerialPort1.Write("fini1234")
            Threading.Thread.Sleep(200)
            If SerialPort1.IsOpen = True Then SerialPort1.Close()
            WebProgressDone(Traduit("Transmission fichier combiné terminée"))

        Catch ex_to As TimeoutException
            ' A timeout means a read waited out the 50 s limit; the log records how many bytes
            ' were still unread.
            NoterJournal("ARRÊT : timeout (rien reçu de l'DRATETIA depuis 50 s), " & SerialPort1.BytesToRead & " octet(s) en attente")
            WebProgressError(Traduit("Timeout de communication avec l’DRATETIA"))
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf & "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf &
                            Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."),
                            Traduit("Erreur transmission"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            ' Other errors, including a wrong reply or a mismatched echo, log and display the
            ' exception message.
            NoterJournal("ARRÊT : " & ex.Message)
            WebProgressError(Traduit("Erreur d’envoi : {0}", ex.Message))
            MessageBox.Show(Traduit("Erreur d’envoi : {0}", ex.Message), Traduit("Erreur transmission"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Whatever the outcome, the log and the port are closed and the send buttons hidden,
            ' so Connecter must be used again before another transfer.
            FermerJournalEnvoi()
            Try
                If SerialPort1.IsOpen Then SerialPort1.Close()
            Catch
            End Try
            envoi.Visible = False
            envoi_dist.Visible = False
            envoi_moy.Visible = False
            GroupBox4.Visible = True
        End Try
    End Sub
    '-------------------------- BOUTON ENREGISTRER ------------------------
    Private Sub enregistrer_Click(sender As Object, e As EventArgs) Handles enregistrer.Click
        Dim i As Integer = 0

        ' The dialog adds .csv when the user types a name without it.
        SaveFileDialog1.DefaultExt = "csv"
        SaveFileDialog1.AddExtension = True
        SaveFileDialog1.Filter = "Fichier CSV (*.csv)|*.csv"

        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                Using writer As New System.IO.StreamWriter(SaveFileDialog1.FileName)
                    ' Ecriture des données ici
                    Dim line As String
                    ' The row count is the shortest of the four lists, so a missing type label
                    ' cannot cause an index error. Rows come from the displayed lists, so INVALIDE
                    ' rows are written as they appear.
                    For i = 0 To Math.Min(Math.Min(longitudelist1.Items.Count, latitudelist1.Items.Count), Math.Min(distancelist.Items.Count, type_pt.Items.Count)) - 1
                        ' Decimal commas from the current culture become dots, so the comma is
                        ' used only as the field separator: 5,25 is written 5.25. The columns are
                        ' longitude, latitude, distance and type label.
                        line = Replace(longitudelist1.Items(i).ToString, ",", ".") & "," &
                               Replace(latitudelist1.Items(i).ToString, ",", ".") & "," &
                               Replace(distancelist.Items(i).ToString, ",", ".") & "," &
                               type_pt.Items(i).ToString
                        writer.WriteLine(line)
                    Next
                End Using
                ' Only the zone shown in numeroZR is marked as saved, and the flag is left
                ' unchanged if writing fails.
                zrNonEnregistree(numeroZR.Value) = False  ' La ZR visible vient d'être enregistrée
            Catch ex As Exception
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    ' =========================================================================
    '   ENREGISTRER TOUTES LES ZR : tous les CSV dans un seul dossier.
    '   Choix du dossier (qui nomme le rallye), fichiers nommes NomDossier_ZRxx.csv.
    '   Les ZR vides ne sont pas creees, et on signale s'il y a deja des
    '   fichiers avant de les remplacer.
    ' =========================================================================
    Private Sub enregistrer_toutes_zr()

        ' Zones for which ZrNonVide is false are neither counted nor written. With none to save,
        ' the user is told so and no folder is asked for.
        Dim nbNonVides As Integer = 0
        For zr = 1 To 60
            If ZrNonVide(zr) Then nbNonVides += 1
        Next

        If nbNonVides = 0 Then
            MessageBox.Show(Traduit("Aucune ZR ne contient de points."), Traduit("Enregistrer toutes les ZR"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using dialog As New FolderBrowserDialog()
            dialog.Description = Traduit("Choisissez le dossier de la course, ou créez-en un nouveau. Les fichiers prennent son nom : Rallye truc_ZR01.csv, Rallye truc_ZR02.csv...")
            dialog.ShowNewFolderButton = True
            ' The last folder used in a successful save is offered again.
            If dernierDossierCourse <> "" Then dialog.SelectedPath = dernierDossierCourse

            If dialog.ShowDialog() <> DialogResult.OK Then Exit Sub

            Dim dossier As String = dialog.SelectedPath
            ' The folder name becomes the file prefix. Trailing backslashes are removed first, so
            ' D:\Rallye truc\ still gives Rallye truc, while a drive root such as D:\ gives an
            ' empty name and is refused.
            Dim nomRallye As String = IO.Path.GetFileName(dossier.TrimEnd("\"c))
            If nomRallye = "" Then
                MessageBox.Show(Traduit("Choisissez ou créez un dossier pour la course (pas la racine du disque)."), Traduit("Enregistrer toutes les ZR"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Si le dossier contient deja des fichiers de cette course, prevenir avant remplacement
            Dim nbExistants As Integer = 0
            For zr = 1 To 60
                ' Only files that would be overwritten are counted, named with the zone number
                ' padded to two digits, as in Rallye truc_ZR07.csv. Files belonging to empty zones
                ' are left in place.
                If ZrNonVide(zr) AndAlso IO.File.Exists(IO.Path.Combine(dossier, nomRallye & "_ZR" & zr.ToString("00") & ".csv")) Then nbExistants += 1
            Next
            If nbExistants > 0 Then
                If MessageBox.Show(Traduit("Le dossier contient déjà {0} fichier(s) de cette course." & Chr(13) & Chr(10) & "Les remplacer ?", nbExistants), Traduit("Enregistrer toutes les ZR"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    Exit Sub
                End If
            End If

            Try
                For zr = 1 To 60
                    If ZrNonVide(zr) Then
                        Using writer As New IO.StreamWriter(IO.Path.Combine(dossier, nomRallye & "_ZR" & zr.ToString("00") & ".csv"))
                            ' Rows come from the arrays through LigneCsvPoint, for indices 0 up to
                            ' the stored last index capped at MAX_INDEX_AFFICHAGE_RECOS, so zones
                            ' other than the visible one are saved too.
                            For i = 0 To Math.Min(num_chang1_tab(zr), MAX_INDEX_AFFICHAGE_RECOS)
                                writer.WriteLine(LigneCsvPoint(zr, i))
                            Next
                        End Using
                        ' Each zone is marked as saved right after its file is closed. If a later
                        ' zone fails, the earlier ones stay marked and dernierDossierCourse is not
                        ' updated.
                        zrNonEnregistree(zr) = False
                    End If
                Next
                dernierDossierCourse = dossier
                MessageBox.Show(Traduit("{0} ZR enregistrées dans le dossier :", nbNonVides) & vbCrLf & dossier, Traduit("Enregistrer toutes les ZR"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(ex.Message)
            End Try
        End Using
    End Sub


End Class
