' Moves route data between the form and the DRATETIA over SerialPort1, and loads distance and
' average files into the per-zone arrays. lire_fichier_combine reads 60 zones from the device in
' three passes: point counts, then every zone's coordinates, then every zone's distance words. It
' then shows the zone chosen in numeroZR. ouvrir_dist_seules and ouvrir_moyennes fill one zone
' from a text file. envoi_dist_seules sends distance_gps_tab back, using the per-zone last indexes
' that a read or file load stored in num_chang1_tab. Each serial exchange opens the port itself
' and closes it in Finally, so the port is never left open between operations.
Imports System.Net.NetworkInformation
Imports System.Text

Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips
Imports Microsoft.Web.WebView2.Core

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upper limit on points per zone. Reads compare a point count against it, while sends compare
    ''' a last index against MAX_INDEX_ENVOI_RECOS (400 - 1).
    ''' </summary>
    Private Const MAX_POINTS_ENVOI_RECOS As Integer = 400
    Private Const MAX_INDEX_ENVOI_RECOS As Integer = 399

    '' Valeur "invalide" pour une coordonnee lue depuis le SECTOR binaire v3 (int32).
    Private Const COORD_INVALID As Integer = 2000000000

    ''' <summary>
    ''' Asks the device for its stored data with "rcp" and expects "rcpcord" before "ok". The byte
    ''' stream then holds 60 two-byte counts, 8 bytes per point for all zones, and 4 bytes per point
    ''' for all zones, in that order. Any check failure throws, and the handlers below report it.
    ''' </summary>
    Private Sub lire_fichier_combine()
        Dim i As Integer
        Dim j, octet_num_pts_1, octet_num_pts_2 As Byte


        ' Zones are addressed 1 to 60, so index 0 is never filled.
        Dim num_point_tab(61) As Integer    '' on considere 60 ZR

        Dim chaine_rcp As String = ""
        WebProgressStart(Traduit("Lecture fichier combiné depuis DRATETIA"))

        Try

            ''DRATETIA doit etre off !
            If SerialPort1.IsOpen = True Then
                SerialPort1.Close()
            End If

            ' Opening fresh and discarding both buffers keeps bytes left from an earlier exchange
            ' from being parsed as the reply.
            SerialPort1.Open()
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            WebProgressStatus(Traduit("Demande de lecture des données à l’DRATETIA..."))
            SerialPort1.Write("rcp")

            SerialPort1.ReadTimeout = 50000  '' parfois long
            ' ReadTo returns the text received before "ok", without the "ok". A device that sends
            ' anything else before "ok" fails the check below. A reply that never arrives raises
            ' TimeoutException after 50 s.
            chaine_rcp = SerialPort1.ReadTo("ok")

            If chaine_rcp <> "rcpcord" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", chaine_rcp))
            End If

            WebProgressStatus(Traduit("Lecture du nombre de points par ZR..."))
            For j = 1 To 60
                octet_num_pts_1 = SerialPort1.ReadByte()
                octet_num_pts_2 = SerialPort1.ReadByte()

                ' The low byte comes first. For example, 0x2C then 0x01 gives 44 + 256 × 1 = 300
                ' points. num_chang1_tab keeps the last index, so 300 becomes 299 and an empty
                ' zone becomes -1.
                num_point_tab(j) = octet_num_pts_1 + 256 * octet_num_pts_2
                num_chang1_tab(j) = num_point_tab(j) - 1
                zrNonEnregistree(j) = True
                WebProgressUpdateThrottled(j, 60, num_point_tab(j), Math.Max(1, num_point_tab(j)), Traduit("Lecture index ZR {0} - {1} point(s)", j, num_point_tab(j)), True)
            Next

            WebProgressStatus(Traduit("Lecture des coordonnées GPS..."))
            Dim lg_int32 As Integer
            Dim lt_int32 As Integer
            Dim dist_u32 As UInteger

            ' Two bytes can reach 65535, so this loop enforces the 400-point limit. Throwing here
            ' aborts the whole read before the distance pass, leaving the arrays partly
            ' overwritten.
            For zr As Integer = 1 To 60
                Dim nbPoints As Integer = num_point_tab(zr)
                If nbPoints < 0 Then nbPoints = 0
                If nbPoints > MAX_POINTS_ENVOI_RECOS Then Throw New Exception(Traduit("ZR {0} : nombre de points invalide ({1}).", zr, nbPoints))
                If nbPoints = 0 Then WebProgressUpdateThrottled(zr, 60, 0, 1, Traduit("Lecture coordonnées - ZR {0} vide", zr), True)

                ' Pour chaque point de la ZR => 8 octets (lat + lon int32 signes).
                For k = 0 To nbPoints - 1
                    WebProgressUpdateThrottled(zr, 60, k + 1, nbPoints, Traduit("Lecture coordonnées - ZR {0} - point {1} / {2}", zr, k + 1, nbPoints), False)
                    ' BitConverter reads in the machine's byte order, little-endian on usual
                    ' Windows hardware. The first int32 is latitude and the second is longitude.
                    Dim bufCoord() As Byte = LireOctetsExactement(SerialPort1, 8)

                    lt_int32 = BitConverter.ToInt32(bufCoord, 0)
                    lg_int32 = BitConverter.ToInt32(bufCoord, 4)

                    ' If either value carries the invalid marker, both are stored as NaN. Each
                    ' point then stays either fully valid or fully invalid.
                    If lt_int32 = COORD_INVALID OrElse lg_int32 = COORD_INVALID Then
                        ' Coordonnee invalide : on met NaN.
                        latitude_tab(zr, k) = Double.NaN
                        longitude_tab(zr, k) = Double.NaN
                    Else
                        ' Values are degrees × 10^7. For example, 453012345 gives 45.3012345. 10 ^
                        ' 7 is a Double, so the division keeps the fraction.
                        latitude_tab(zr, k) = lt_int32 / (10 ^ 7)
                        longitude_tab(zr, k) = lg_int32 / (10 ^ 7)
                    End If
                Next
                WebProgressUpdateThrottled(zr, 60, Math.Max(1, nbPoints), Math.Max(1, nbPoints), Traduit("Coordonnées ZR {0} lues", zr), True)

            Next

            WebProgressStatus(Traduit("Lecture des distances GPS et types de points..."))
            ' Distances come only after every zone's coordinates, so the same counts from
            ' num_point_tab are walked a second time.
            For zr As Integer = 1 To 60
                Dim nbPoints As Integer = num_point_tab(zr)
                If nbPoints < 0 Then nbPoints = 0
                If nbPoints > MAX_POINTS_ENVOI_RECOS Then Throw New Exception(Traduit("ZR {0} : nombre de distances invalide ({1}).", zr, nbPoints))
                If nbPoints = 0 Then WebProgressUpdateThrottled(zr, 60, 0, 1, Traduit("Lecture distances - ZR {0} vide", zr), True)
                ' Puis les nbPoints valeurs uint32 brutes (v3 SECTOR).
                For k = 0 To nbPoints - 1
                    WebProgressUpdateThrottled(zr, 60, k + 1, nbPoints, Traduit("Lecture distances - ZR {0} - point {1} / {2}", zr, k + 1, nbPoints), False)
                    dist_u32 = BitConverter.ToUInt32(LireOctetsExactement(SerialPort1, 4), 0)
                    ' Type and distance are both decoded from the same 32-bit word. The raw word
                    ' is also kept in distance_gps_brut_tab.
                    distance_gps_brut_tab(zr, k) = dist_u32
                    type_pt_tab(zr, k) = DecodeTypePoint(dist_u32)
                    distance_gps_tab(zr, k) = DecodeDistanceGps(dist_u32)
                Next
                WebProgressUpdateThrottled(zr, 60, Math.Max(1, nbPoints), Math.Max(1, nbPoints), Traduit("Distances ZR {0} lues", zr), True)
            Next

            WebProgressStatus(Traduit("Mise à jour des données affichées..."))


            ' All display lists are cleared before refilling, because Items.Add below only
            ' appends.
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
            type_pt.Items.Clear()

            latitudedec.Text = ""
            longitudedec.Text = ""

            latitudedeg.Text = ""
            longitudedeg.Text = ""

            latitudeminutedec.Text = ""
            longitudeminutedec.Text = ""

            latitudeseconde.Text = ""
            longitudeseconde.Text = ""

            distgps.Text = ""

            ' Both counters start at -1, so a zone with no rows shows a total of 0 in the labels.
            num_chang = -1
            num_chang1 = -1

            ' The last index of the displayed zone is clamped to the range -1 to
            ' MAX_INDEX_AFFICHAGE_RECOS. At -1 the loops below do not run.
            Dim nbPointsZR As Integer = num_chang1_tab(numeroZR.Value)
            If nbPointsZR < -1 Then nbPointsZR = -1 ' valeur par defaut
            If nbPointsZR > MAX_INDEX_AFFICHAGE_RECOS Then nbPointsZR = MAX_INDEX_AFFICHAGE_RECOS

            For i = 0 To nbPointsZR
                ' Averages are not part of the device read: distance_tab and moyenne_tab keep
                ' whatever was loaded earlier. Listing stops at the first zero distance.
                If distance_tab(numeroZR.Value, i) = 0 Then Exit For
                ' Averages are stored × 100 and distances × 1000. For example, 4550 shows as 45.5
                ' and 12500 as 12.5.
                liste_moy.Items.Add(Convert.ToString(moyenne_tab(numeroZR.Value, i) / 100))
                liste_dist.Items.Add(Convert.ToString(distance_tab(numeroZR.Value, i) / 1000))
                num_chang = i
            Next


            For i = 0 To nbPointsZR
                ' distgps holds the current point's distance in km, such as 1234 → 1.234. It is
                ' copied into distancelist, so after the loop it shows the last point.
                distgps.Text = (distance_gps_tab(numeroZR.Value, i) / 1000).ToString

                type_pt.Items.Add(LibelleTypePointDepuisCode(type_pt_tab(numeroZR.Value, i)))


                Dim latL As Double = latitude_tab(numeroZR.Value, i)
                Dim lonL As Double = longitude_tab(numeroZR.Value, i)
                ' Invalid points still get one row in every list. This keeps all the lists aligned
                ' by row with num_point and type_pt.
                If Not CoordValide(latL) OrElse Not CoordValide(lonL) Then
                    latitudelist1.Items.Add("INVALIDE")
                    longitudelist1.Items.Add("INVALIDE")
                    latitudelist2.Items.Add("INVALIDE")
                    longitudelist2.Items.Add("INVALIDE")
                    latitudelist3.Items.Add("INVALIDE")
                    longitudelist3.Items.Add("INVALIDE")

                    distancelist.Items.Add(distgps.Text)
                    num_point.Items.Add(i + 1)

                    num_chang1 = i
                    Continue For

                Else
                    Dim lat As Double = latL
                    Dim lon As Double = lonL

                    latitudedec.Text = lat.ToString
                    longitudedec.Text = lon.ToString

                    ' Working on absolute values makes Floor round toward zero. The sign is added
                    ' separately below, since Floor(-1.5) would give -2.
                    Dim valeuravantcalculL As Double = Math.Abs(latitude_tab(numeroZR.Value, i))
                    Dim valeuravantcalculLon As Double = Math.Abs(longitude_tab(numeroZR.Value, i))

                    Dim latitude_deg As Integer = Math.Floor(valeuravantcalculL)
                    Dim longitude_deg As Integer = Math.Floor(valeuravantcalculLon)

                    Dim latitude_minute As Double = (valeuravantcalculL - latitude_deg) * 60
                    Dim longitude_minute As Double = (valeuravantcalculLon - longitude_deg) * 60

                    Dim latitude_minute_int As Integer = Math.Floor(latitude_minute)
                    Dim longitude_minute_int As Integer = Math.Floor(longitude_minute)

                    ' Example: 45.5125 gives 45 degrees, 0.5125 × 60 = 30.75 minutes (30 whole),
                    ' and 0.75 × 60 = 45 seconds.
                    Dim latitude_seconde As Double = ((valeuravantcalculL - latitude_deg) * 60 - latitude_minute_int) * 60
                    Dim longitude_seconde As Double = ((valeuravantcalculLon - longitude_deg) * 60 - longitude_minute_int) * 60

                    latitudedeg.Text = latitude_deg.ToString()
                    longitudedeg.Text = longitude_deg.ToString()

                    latitudeminutedec.Text = latitude_minute.ToString()
                    longitudeminutedec.Text = longitude_minute.ToString()

                    latitudeseconde.Text = latitude_seconde.ToString()
                    longitudeseconde.Text = longitude_seconde.ToString()


                    ' The sign is added only to the text forms. For example, -1.5 becomes "-1' 30'
                    ' 0'" in latitudelist2.
                    Dim latitude_sign As String = If(lat < 0, "-", "")
                    Dim longitude_sign As String = If(lon < 0, "-", "")


                    latitudelist1.Items.Add(lat.ToString)
                    longitudelist1.Items.Add(lon.ToString)

                    latitudelist2.Items.Add(latitude_sign & latitude_deg & "' " & latitude_minute_int & "' " & latitude_seconde & "'")
                    longitudelist2.Items.Add(longitude_sign & longitude_deg & "' " & longitude_minute_int & "' " & longitude_seconde & "'")

                    latitudelist3.Items.Add(latitude_sign & latitude_deg & "' " & latitude_minute)
                    longitudelist3.Items.Add(longitude_sign & longitude_deg & "' " & longitude_minute)

                    distancelist.Items.Add(distgps.Text)
                    num_point.Items.Add(i + 1)

                    num_chang1 = i
                End If

            Next

            ' num_chang1 ends at the last index written, so the total is that index plus one.
            PointTotalLabel.Text = (num_chang1 + 1).ToString
            Label13.Text = (num_chang1 + 1).ToString

            ' Rafraichir la carte interne du recalage manuel (zones existantes)
            EnvoyerRecosVersWebView()
            WebProgressDone(Traduit("Lecture fichier combiné terminée"))

            MessageBox.Show(Traduit("Lecture effectuée"))


        Catch ex As TimeoutException
            WebProgressError(Traduit("Timeout de communication avec l’DRATETIA"))
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf & _
                "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf & _
                Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."), Traduit("Erreur lecture"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            WebProgressError(Traduit("Erreur de lecture : {0}", ex.Message))
            MessageBox.Show(Traduit("Erreur de lecture : {0}", ex.Message), Traduit("Erreur lecture"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            ' Close runs in its own Try so that a failure while closing cannot escape Finally. The
            ' panel visibility changes below always run, whether the operation succeeded or
            ' failed.
            Try
                If SerialPort1.IsOpen = True Then
                    SerialPort1.Close()
                End If
            Catch
            End Try
            envoi.Visible = False
            envoi_moy.Visible = False
            envoi_dist.Visible = False
            GroupBox4.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads one distance in km per line into the zone chosen in numeroZR. Each point gets zero
    ''' coordinates and type 0, and the row count is stored as that zone's last index.
    ''' </summary>
    Private Sub ouvrir_dist_seules()
        Dim ligne As String
        Dim i As Integer


        i = 0
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then

            Try

                Using MyStream As New System.IO.StreamReader(OpenFileDialog1.FileName)

                    distancelist.Items.Clear()
                    latitudelist1.Items.Clear()
                    longitudelist1.Items.Clear()
                    latitudelist2.Items.Clear()
                    longitudelist2.Items.Clear()
                    latitudelist3.Items.Clear()
                    longitudelist3.Items.Clear()


                    Do
                        ligne = MyStream.ReadLine()
                        If ligne IsNot Nothing Then
                            ' Dots become commas so that Convert.ToSingle parses the line as a
                            ' decimal number with a comma separator.
                            ligne = Replace(ligne, ".", ",")
                            ' Kilometres in the file are stored as metres: "1,234" gives 1234. A line
                            ' that is not a number throws before its row is added.
                            distance_gps_tab(numeroZR.Value, i) = 1000 * Convert.ToSingle(ligne)
                            distancelist.Items.Add(ligne)
                            latitudelist1.Items.Add("0")
                            longitudelist1.Items.Add("0")

                            distgps.Text = ligne
                            latitudedec.Text = "0"
                            longitudedec.Text = "0"

                            latitudedeg.Text = "0"
                            longitudedeg.Text = "0"

                            latitudeminutedec.Text = "0"
                            longitudeminutedec.Text = "0"

                            latitudeminute.Text = "0"
                            longitudeminute.Text = "0"

                            latitudeseconde.Text = "0"
                            longitudeseconde.Text = "0"

                            latitudelist2.Items.Add("0")
                            longitudelist2.Items.Add("0")

                            latitudelist3.Items.Add("0")
                            longitudelist3.Items.Add("0")

                            ' Distance-only rows get zero coordinates in both the lists and the
                            ' arrays, and the AUTO type.
                            latitude_tab(numeroZR.Value, i) = 0
                            longitude_tab(numeroZR.Value, i) = 0
                            type_pt_tab(numeroZR.Value, i) = 0

                            i = i + 1
                        End If

                    Loop Until ligne Is Nothing
                    ' More than 400 rows only triggers a warning, and the rows are kept.
                    ' envoi_dist_seules is what refuses a zone past that limit.
                    If i > MAX_POINTS_ENVOI_RECOS Then
                        MessageBox.Show(Traduit("Attention vous avez plus de {0} points (maximum accepte par l'DRATETIA), reduisez leur nombre!", MAX_POINTS_ENVOI_RECOS))
                    End If
                End Using
            Catch ex As Exception
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(ex.Message)
            End Try

            ' The count comes from the list, so after an error partway the rows read before it
            ' are kept and counted.
            num_chang1 = distancelist.Items.Count - 1
            num_chang1max = num_chang1
            ' Storing the last index here is what makes envoi_dist_seules send this zone's new row
            ' count.
            num_chang1_tab(numeroZR.Value) = num_chang1max
            Label13.Text = num_chang1 + 1
            PointTotalLabel.Text = num_chang1 + 1
        End If
    End Sub

    ''' <summary>
    ''' Sends every zone's distances with "dis" and expects "envdist" before "ok". Each value is a
    ''' 4-byte uint32 that the device must echo back unchanged. "suiv" closes each zone and "fini"
    ''' closes the transfer. Any mismatch or error stops the transfer, and the device is left
    ''' mid-transfer.
    ''' </summary>
    Private Sub envoi_dist_seules()
        Dim ack As String = ""
        Dim i As Integer
        Dim j As Integer

        WebProgressStart(Traduit("Envoi distances seules vers DRATETIA"))
        Try
            If SerialPort1.IsOpen = True Then
                SerialPort1.Close()
            End If

            SerialPort1.Open()
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            WebProgressStatus(Traduit("Demande d’envoi des distances seules à l’DRATETIA..."))

            SerialPort1.Write("dis")
            time = 0


            ack = ""
            SerialPort1.ReadTimeout = 50000
            ack = SerialPort1.ReadTo("ok")
            If ack <> "envdist" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", ack))
            End If


            ' Pause after the handshake before the first value is written.
            System.Threading.Thread.Sleep(1500)

            For j = 1 To 60
                Dim nbPointsEnvoi As Integer = num_chang1_tab(j)
                ' A zone's last index of -1 is raised to 0, so an empty zone still sends the value
                ' stored at index 0.
                If nbPointsEnvoi < 0 Then nbPointsEnvoi = 0
                ' A last index above 399 means more than 400 points. The message reports the
                ' count, which is the index plus one.
                If nbPointsEnvoi > MAX_INDEX_ENVOI_RECOS Then
                    Throw New Exception(Traduit("ZR {0} : trop de points ({1})." & vbCrLf & _
                                                "Maximum autorisé en recalage manuel : {2} points.",
                                                j, nbPointsEnvoi + 1, MAX_POINTS_ENVOI_RECOS))
                End If
                Dim nbTotalDist As Integer = nbPointsEnvoi + 1

                For i = 0 To nbPointsEnvoi
                    WebProgressUpdateThrottled(j, 60, i + 1, nbTotalDist, Traduit("Envoi distances seules - ZR {0} - point {1} / {2}", j, i + 1, nbTotalDist), False)
                    ' Convert.ToUInt32 rounds a fractional value to the nearest integer. It throws
                    ' OverflowException for a negative value, which ends the send through the
                    ' general handler.
                    Dim bufDist() As Byte = BitConverter.GetBytes(Convert.ToUInt32(distance_gps_tab(j, i)))
                    SerialPort1.Write(bufDist, 0, 4)
                    Dim ackEcho() As Byte = LireOctetsExactement(SerialPort1, 4)
                    ' The echo is compared byte by byte, so the device must return exactly the 4
                    ' bytes it received.
                    If ackEcho(0) <> bufDist(0) OrElse ackEcho(1) <> bufDist(1) OrElse ackEcho(2) <> bufDist(2) OrElse ackEcho(3) <> bufDist(3) Then
                        Throw New Exception(Traduit("Échec accusé réception distance." & vbCrLf & _
                                                    "ZR {0}, point {1}", j, i + 1))
                    End If
                Next

                ' "suiv" marks the end of one zone's values. The 50 ms pause gives the device time
                ' to move on to the next zone.
                SerialPort1.Write("suiv")
                System.Threading.Thread.Sleep(50)
                WebProgressUpdateThrottled(j, 60, nbTotalDist, nbTotalDist, Traduit("Distances seules ZR {0} envoyées", j), True)

            Next

            System.Threading.Thread.Sleep(1000)

            WebProgressStatus(Traduit("Finalisation de l’envoi distances seules..."))
            ' "fini" is written only after all 60 zones went through without a throw.
            SerialPort1.Write("fini")
            WebProgressDone(Traduit("Envoi distances seules terminé"))

            MessageBox.Show(Traduit("Transmission effectuée"))
        Catch ex As TimeoutException
            WebProgressError(Traduit("Timeout de communication avec l’DRATETIA"))
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf & _
                "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf & _
                Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."), Traduit("Erreur transmission"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            WebProgressError(Traduit("Erreur d’envoi distances seules : {0}", ex.Message))
            MessageBox.Show(Traduit("Erreur d’envoi : {0}", ex.Message), Traduit("Erreur transmission"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            Try
                If SerialPort1.IsOpen = True Then
                    SerialPort1.Close()
                End If
            Catch
            End Try
            envoi.Visible = False
            envoi_moy.Visible = False
            envoi_dist.Visible = False
            GroupBox4.Visible = True

        End Try
    End Sub

    ''' <summary>
    ''' Loads a .csv or older .txt file into the zone chosen in numeroZR. Each line holds a distance
    ''' in km and an average, separated by ";", "/" or ",". Distances are stored × 1000 and averages
    ''' × 100, up to 70 rows.
    ''' </summary>
    Private Sub ouvrir_moyennes()
        Dim ligne As String
        Dim tableau() As String
        Dim num_mes As Byte

        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "Fichier CSV (*.csv)|*.csv|Ancien fichier texte (*.txt)|*.txt"

        num_mes = 0

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                Using MyStream As New System.IO.StreamReader(OpenFileDialog1.FileName)

                    Dim num As Integer = Convert.ToInt32(numeroZR.Value)
                    liste_moy.Items.Clear()
                    liste_dist.Items.Clear()

                    Dim k As Integer


                    ' All 70 slots of the zone are zeroed first. This lets the zero-distance stop
                    ' in lire_fichier_combine find the end of a shorter file.
                    For k = 0 To 69
                        distance_tab(num, k) = 0
                        moyenne_tab(num, k) = 0

                    Next

                    Do
                        ligne = MyStream.ReadLine()
                        If ligne IsNot Nothing Then
                            ' The check runs when a line arrives with 70 rows already stored. The
                            ' 71st usable line therefore shows the warning and stops, and the
                            ' first 70 rows are kept.
                            If num_mes > 69 Then
                                MessageBox.Show(Traduit("Attention vous avez atteint la limite de 70 moyennes recharger le fichier avec moins de moyennes"))
                                Exit Do
                            End If

                            ' Separator precedence is ";" first, then "/", then ",". A line such
                            ' as "12.5,45.3" only splits on the last rule, which works because its
                            ' decimals use dots.
                            If ligne.Contains(";") Then
                                tableau = ligne.Split(";"c)
                            ElseIf ligne.Contains("/") Then
                                tableau = ligne.Split("/"c)
                            Else
                                tableau = ligne.Split(","c) ' fallback CSV americain
                            End If
                            ' Lines with fewer than two fields, blank lines included, are skipped
                            ' without counting. Fields beyond the second are ignored.
                            If tableau.Length >= 2 Then
                                tableau(0) = Replace(tableau(0).Trim(), ".", ",")
                                tableau(1) = Replace(tableau(1).Trim(), ".", ",")
                                ' A field that is not a number throws before its row is added.
                                distance_tab(num, num_mes) = 1000 * Convert.ToSingle(tableau(0))
                                ' Example: "12.5;45.3" stores 12500 and 4530, and the lists show
                                ' "12,5" and "45,3".
                                moyenne_tab(num, num_mes) = 100 * Convert.ToSingle(tableau(1))
                                liste_moy.Items.Add(tableau(1))
                                liste_dist.Items.Add(tableau(0))

                                moyenne_text.Text = tableau(1)
                                distance_text.Text = tableau(0)


                                num_mes = num_mes + 1
                            End If

                        End If
                    Loop Until ligne Is Nothing

                End Using
            Catch ex As Exception
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(ex.Message)
            End Try

            ' The count comes from the list, so after an error partway the rows read before it are
            ' kept and counted.
            nb_moy_tab(numeroZR.Value) = liste_dist.Items.Count

            ' Marks this zone's averages as needing to be sent.
            moyenneZrAEnvoyer(numeroZR.Value) = True


            ' Last index of the loaded averages. It is -1 when nothing was read.
            num_chang = liste_dist.Items.Count - 1

            Label27.Text = liste_dist.Items.Count.ToString

            ' Rafraichir la carte interne du recalage manuel (moyennes importees)
            EnvoyerMoyennesVersWebView()
        End If
    End Sub

End Class
