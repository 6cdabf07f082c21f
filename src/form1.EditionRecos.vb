' Brings edited speed averages and route points for the selected zone (`numeroZR`, clamped to
' 1–60) into the form's per-zone tables and list boxes. It also builds the full-screen map panel
' and switches which coordinate-entry controls are shown. `ActionMoyennesUpdated` and
' `ActionRecosUpdated` follow the same order: check the row count, parse every row with
' `ParseDoubleWeb`, clear the zone's slots, then write scaled values and refill the lists.
' Distances arrive in kilometres and are stored multiplied by 1000, and averages are stored
' multiplied by 100. After an update the zone is flagged in `moyenneZrAEnvoyer` or
' `zrNonEnregistree`, and the map is redrawn if the overlay is showing.
Option Explicit On
Imports System.Math
Imports System.IO.Ports
Imports System.Globalization
Imports Microsoft.Web.WebView2.Core
Imports System.Web.Script.Serialization
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing
Partial Public Class form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upper limit on route points per zone, checked against the payload size before anything is
    ''' cleared.
    ''' </summary>
    Private Const MAX_POINTS_AFFICHAGE_RECOS As Integer = 510
    ''' <summary>
    ''' Last table index that a reco update clears; it must stay one less than
    ''' `MAX_POINTS_AFFICHAGE_RECOS`.
    ''' </summary>
    Private Const MAX_INDEX_AFFICHAGE_RECOS As Integer = 509


    ''' <summary>
    ''' Accepts either a comma or a dot as the decimal mark by turning commas into dots and parsing
    ''' with the invariant culture. So "12,5" and " 12.5 " both give 12.5, while "1,234.5" becomes
    ''' "1.234.5" and is rejected. Nothing and unparsable text both throw, and the callers rely on
    ''' that to abort an update.
    ''' </summary>
    Private Function ParseDoubleWeb(ByVal value As String) As Double
        Dim d As Double

        If value Is Nothing Then Throw New Exception("Valeur numérique vide")

        If Double.TryParse(value.Trim().Replace(",", "."),
                           System.Globalization.NumberStyles.Float,
                           System.Globalization.CultureInfo.InvariantCulture,
                           d) Then
            Return d
        Else
            Throw New Exception("Valeur numérique invalide : " & value)
        End If
    End Function

    ''' <summary>
    ''' Packs the point type into the top two bits of a 32-bit value, above the distance in metres.
    ''' For example, 1500 m with type 2 gives 1500 Or &amp;H80000000 = &amp;H800005DC. A type
    ''' outside 1–3 leaves the bits clear.
    ''' </summary>
    Private Function ValeurBruteDistanceGps(ByVal distanceMetres As Long, ByVal codeType As Byte) As UInteger
        ' Negative distances are raised to 0 before the conversion.
        Dim distanceBrute As UInteger = CType(Math.Max(0L, distanceMetres), UInteger)

        Select Case codeType
            Case 1
                Return distanceBrute Or &H40000000UI
            Case 2
                Return distanceBrute Or &H80000000UI
            Case 3
                Return distanceBrute Or &HC0000000UI
            Case Else
                Return distanceBrute
        End Select
    End Function

    ''' <summary>
    ''' Fills the first three points of the current zone with fixed coordinates so the map can be
    ''' drawn without imported data. The distances are in metres, the same unit `ActionRecosUpdated`
    ''' stores. The lists and `distance_gps_brut_tab` are left untouched.
    ''' </summary>
    Private Sub ChargerPointsTestCarte()
        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)

        latitude_tab(zr, 0) = 42.0
        longitude_tab(zr, 0) = 2.0
        distance_gps_tab(zr, 0) = 0
        type_pt_tab(zr, 0) = 1

        latitude_tab(zr, 1) = 42.0004321
        longitude_tab(zr, 1) = 2.000812
        distance_gps_tab(zr, 1) = 50
        type_pt_tab(zr, 1) = 0

        latitude_tab(zr, 2) = 42.000873
        longitude_tab(zr, 2) = 2.00154
        distance_gps_tab(zr, 2) = 100
        type_pt_tab(zr, 2) = 0

        ' `point_tot` holds the count, while `num_chang1_tab` holds the last index (2).
        point_tot = 3
        num_chang1_tab(zr) = 2
    End Sub

    ''' <summary>
    ''' Shared styling for the map toolbar buttons; callers set the position and any colour
    ''' overrides.
    ''' </summary>
    Private Function CreerBoutonCarte(ByVal texte As String, ByVal largeur As Integer) As Button
        Dim bouton As New Button()
        With bouton
            .Text = texte
            .Width = largeur
            .Height = 40
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 1
            .FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            .BackColor = Color.FromArgb(30, 41, 59)
            .ForeColor = Color.White
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
            .Cursor = Cursors.Hand
        End With
        Return bouton
    End Function

    Private Sub InitialiserPanneauCarte()
        ' The guard makes the panel get built once, so handlers are attached once and `carte2` is
        ' moved only once.
        If panelCarteOverlay Is Nothing Then
            SplitContainer1.Visible = False
            SplitContainer1.SendToBack()

            panelCarteOverlay = New Panel() With {
                .Name = "panelCarteOverlay",
                .Dock = DockStyle.Fill,
                .Visible = False,
                .BackColor = Color.FromArgb(15, 23, 42)
            }

            panelCarteTop = New Panel() With {
                .Name = "panelCarteTop",
                .Dock = DockStyle.Top,
                .Height = 64,
                .BackColor = Color.FromArgb(15, 23, 42),
                .Padding = New Padding(16, 10, 16, 10)
            }

            btnCartePlan = CreerBoutonCarte("Carte", 110)
            btnCarteSatellite = CreerBoutonCarte("Satellite", 120)
            btnCarteHybride = CreerBoutonCarte("Hybride", 120)

            ' The buttons are laid out left to right with 10 px gaps: Plan spans 16–126, Satellite
            ' starts at 136 and ends at 256, and Hybride starts at 266.
            btnCartePlan.Left = 16
            btnCartePlan.Top = 12

            btnCarteSatellite.Left = btnCartePlan.Right + 10
            btnCarteSatellite.Top = 12

            btnCarteHybride.Left = btnCarteSatellite.Right + 10
            btnCarteHybride.Top = 12

            btnCarteFermer = CreerBoutonCarte("Fermer carte", 140)
            btnCarteFermer.BackColor = Color.FromArgb(220, 38, 38)
            btnCarteFermer.ForeColor = Color.White
            btnCarteFermer.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            ' Initial position from the bar's width at creation; the Resize handler
            ' `PositionCloseButton` is hooked up to reposition it later.
            btnCarteFermer.Left = panelCarteTop.Width - btnCarteFermer.Width - 16
            btnCarteFermer.Top = 12

            AddHandler panelCarteTop.Resize, AddressOf PositionCloseButton
            AddHandler btnCartePlan.Click, AddressOf BtnCartePlan_Click
            AddHandler btnCarteSatellite.Click, AddressOf BtnCarteSatellite_Click
            AddHandler btnCarteHybride.Click, AddressOf BtnCarteHybride_Click
            AddHandler btnCarteFermer.Click, AddressOf BtnCarteFermer_Click

            panelCarteTop.Controls.Add(btnCartePlan)
            panelCarteTop.Controls.Add(btnCarteSatellite)
            panelCarteTop.Controls.Add(btnCarteHybride)
            panelCarteTop.Controls.Add(btnCarteFermer)

            ' A control can have only one parent, so `carte2` is detached from its designer
            ' container before it goes into the overlay.
            If carte2.Parent IsNot Nothing Then
                carte2.Parent.Controls.Remove(carte2)
            End If

            carte2.Dock = DockStyle.Fill
            carte2.Visible = True
            AddHandler carte2.OnMarkerClick, AddressOf carte2_OnMarkerClick

            panelCarteOverlay.Controls.Add(carte2)
            panelCarteOverlay.Controls.Add(panelCarteTop)
            ' Keeps the button bar drawn above the map, which fills the same panel.
            panelCarteTop.BringToFront()

            Me.Controls.Add(panelCarteOverlay)

            ' The overlay starts hidden and behind the web view; showing it is left to the map
            ' buttons and `AfficherCarteZR`.
            panelCarteOverlay.Visible = False
            panelCarteOverlay.SendToBack()

            webDratetia.Visible = True
            webDratetia.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Replaces every average of the current zone with the payload rows. A row's `dist` is in
    ''' kilometres and its `moyenne` is scaled by 100. For example, "2,5" and "45.3" are stored as
    ''' 2500 and 4530.
    ''' </summary>
    Private Sub ActionMoyennesUpdated(ByVal payload As List(Of MoyenneWebItem))
        If payload IsNot Nothing Then
            Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
            If zr < 1 Then zr = 1
            If zr > 60 Then zr = 60

            ' 70 is the size of the per-zone average tables cleared below. A larger payload is
            ' refused with a warning and leaves the tables unchanged.
            If payload.Count > 70 Then
                MessageBox.Show(Traduit("Maximum 70 changements de moyenne par ZR."), Traduit("Moyennes"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Every row is read before anything is cleared, so a bad row leaves the zone's
            ' averages as they were.
            For i As Integer = 0 To payload.Count - 1
                If ParseDoubleWeb(payload(i).dist) < 0 Then Throw New Exception(Traduit("Distance négative à la ligne {0}", i + 1))
                If ParseDoubleWeb(payload(i).moyenne) <= 0 Then Throw New Exception(Traduit("Moyenne invalide à la ligne {0}", i + 1))
            Next

            ' All 70 slots are zeroed so that rows from a longer earlier list do not survive past
            ' `nb_moy_tab`.
            For i As Integer = 0 To 69
                distance_tab(zr, i) = 0
                moyenne_tab(zr, i) = 0
            Next

            For i As Integer = 0 To payload.Count - 1
                Dim d As Double = ParseDoubleWeb(payload(i).dist)
                Dim m As Double = ParseDoubleWeb(payload(i).moyenne)

                If d < 0 Then Throw New Exception(Traduit("Distance négative à la ligne {0}", i + 1))
                If m <= 0 Then Throw New Exception(Traduit("Moyenne invalide à la ligne {0}", i + 1))

                distance_tab(zr, i) = CSng(d * 1000)
                moyenne_tab(zr, i) = CSng(m * 100)
            Next

            ' Setting this count and the send flag after the loop means an exception inside the
            ' loop leaves them at their old values.
            nb_moy_tab(zr) = payload.Count
            moyenneZrAEnvoyer(zr) = True
            RechargerListesMoyennesDepuisTableaux(zr)
        End If
    End Sub
    ''' <summary>
    ''' Replaces the current zone's route points with the payload. Each row gives a distance in
    ''' kilometres, an optional latitude and longitude (blank means 0), and an optional type label
    ''' (blank means "AUTO").
    ''' </summary>
    Private Sub ActionRecosUpdated(ByVal payload As List(Of RecoWebItem))
        If payload IsNot Nothing Then
            Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
            If zr < 1 Then zr = 1
            If zr > 60 Then zr = 60

            ' The count is checked first, so a refused payload leaves the lists and tables
            ' untouched.
            If payload.Count > MAX_POINTS_AFFICHAGE_RECOS Then
                MessageBox.Show(Traduit("Maximum {0} points affichables par ZR.", MAX_POINTS_AFFICHAGE_RECOS), "Recos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Every row is read before the lists and tables are cleared, so a bad row leaves the
            ' zone's points as they were.
            For i As Integer = 0 To payload.Count - 1
                If ParseDoubleWeb(payload(i).dist) < 0 Then Throw New Exception(Traduit("Distance négative à la ligne {0}", i + 1))
                If Not String.IsNullOrWhiteSpace(payload(i).lat) Then ParseDoubleWeb(payload(i).lat)
                If Not String.IsNullOrWhiteSpace(payload(i).lng) Then ParseDoubleWeb(payload(i).lng)
            Next

            ' The list boxes for all three coordinate formats are emptied, but only
            ' `latitudelist1` and `longitudelist1` are refilled below.
            latitudelist1.Items.Clear()
            longitudelist1.Items.Clear()
            latitudelist2.Items.Clear()
            longitudelist2.Items.Clear()
            latitudelist3.Items.Clear()
            longitudelist3.Items.Clear()
            distancelist.Items.Clear()
            num_point.Items.Clear()

            ' Vidage
            type_pt.Items.Clear()

            ' Slots 0 to 509 are cleared so points beyond the new count read as zero.
            For i As Integer = 0 To MAX_INDEX_AFFICHAGE_RECOS
                latitude_tab(zr, i) = 0
                longitude_tab(zr, i) = 0
                distance_gps_tab(zr, i) = 0
                distance_gps_brut_tab(zr, i) = 0
                type_pt_tab(zr, i) = 0
            Next

            For i As Integer = 0 To payload.Count - 1
                Dim item As RecoWebItem = payload(i)
                Dim d As Double = ParseDoubleWeb(item.dist)
                Dim lat As Double = 0
                Dim lng As Double = 0

                If d < 0 Then Throw New Exception(Traduit("Distance négative à la ligne {0}", i + 1))

                If Not String.IsNullOrWhiteSpace(item.lat) Then
                    lat = ParseDoubleWeb(item.lat)
                End If

                If Not String.IsNullOrWhiteSpace(item.lng) Then
                    lng = ParseDoubleWeb(item.lng)
                End If

                ' The label, not the numeric code, is what appears in the `type_pt` list.
                Dim typeText As String = If(String.IsNullOrWhiteSpace(item.type), "AUTO", item.type.Trim())
                Dim typeCode As Byte = CodeTypeDepuisLibelle(typeText)
                ' Kilometres become whole metres, for example 0.25 becomes 250. The same metre
                ' value feeds both `distance_gps_tab` and the packed raw value.
                Dim dGpsM As Long = CLng(d * 1000)

                latitude_tab(zr, i) = lat
                longitude_tab(zr, i) = lng
                distance_gps_tab(zr, i) = dGpsM
                type_pt_tab(zr, i) = typeCode

                distance_gps_brut_tab(zr, i) = ValeurBruteDistanceGps(dGpsM, typeCode)

                ' These use the current culture, so the list text may show a comma decimal mark.
                ' `ParseDoubleWeb` accepts that mark as well.
                latitudelist1.Items.Add(lat.ToString("0.0000000", CultureInfo.CurrentCulture))
                longitudelist1.Items.Add(lng.ToString("0.0000000", CultureInfo.CurrentCulture))
                distancelist.Items.Add(d.ToString("0.000", CultureInfo.CurrentCulture))

                ' Ajout de la valeur dans le listeBox type_pt (typeText déjà défini plus haut)
                type_pt.Items.Add(typeText)

                num_point.Items.Add(i + 1)

                num_chang1 = i
            Next

            ' For an empty payload this is -1, which matches the last-index convention used by
            ' `num_chang1_tab`.
            num_chang1max = payload.Count - 1
            num_chang1_tab(zr) = num_chang1max
            Label13.Text = payload.Count.ToString()
            PointTotalLabel.Text = payload.Count.ToString()
            point_tot = payload.Count
            ' Keeps the map selection inside the new point range. It becomes -1 when the payload
            ' is empty.
            selectedRecoMapIndex = Math.Min(selectedRecoMapIndex, payload.Count - 1)

            ' The map is redrawn only while the overlay is visible. Otherwise the new points
            ' appear the next time it is shown.
            If panelCarteOverlay IsNot Nothing AndAlso panelCarteOverlay.Visible Then
                AfficherCarteZR(modeCarteActuel)
            End If

            zrNonEnregistree(zr) = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the two average lists from the scaled tables by dividing by 1000 and 100.
    ''' `num_chang` ends on the last index, or -1 when there are no rows, and `Label8` shows it.
    ''' </summary>
    Private Sub RechargerListesMoyennesDepuisTableaux(ByVal zr As Integer)
        liste_moy.Items.Clear()
        liste_dist.Items.Clear()
        num_chang = -1

        Dim nb As Integer = nb_moy_tab(zr)
        If nb < 0 Then nb = 0
        ' Clamped to the 0–70 table size so a bad count cannot index past the arrays.
        If nb > 70 Then nb = 70

        For i As Integer = 0 To nb - 1
            liste_dist.Items.Add((distance_tab(zr, i) / 1000).ToString())
            liste_moy.Items.Add((moyenne_tab(zr, i) / 100).ToString())
            num_chang = i
        Next

        Label8.Text = num_chang.ToString()
    End Sub

    ''' <summary>
    ''' Keeps `liste_moy` on the same row and copies the pair into the edit boxes, then puts the
    ''' caret in the distance box. `liste_moy_selectedindexchanged` does the same with the roles
    ''' swapped.
    ''' </summary>
    Private Sub liste_dist_selectedindexchanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles liste_dist.SelectedIndexChanged
        modif = 1
        ' While suppression is set, selection changes do not load values into the edit boxes.
        If suppression = 0 Then
            num_chang = liste_dist.SelectedIndex
            If num_chang <> -1 Then
                ' Changing the other list's index raises its own handler. That handler sees the
                ' same row and writes the same values.
                liste_moy.SelectedIndex = num_chang
                moyenne_text.Text = liste_moy.Items(num_chang)
                distance_text.Text = liste_dist.Items(num_chang)
                Label8.Text = num_chang
                liste_dist.Focus()
                distance_text.Select()
            End If
        End If
    End Sub

    Private Sub liste_moy_selectedindexchanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles liste_moy.SelectedIndexChanged
        modif = 1
        If suppression = 0 Then
            num_chang = liste_moy.SelectedIndex
            If num_chang <> -1 Then
                liste_dist.SelectedIndex = num_chang
                moyenne_text.Text = liste_moy.Items(num_chang)
                distance_text.Text = liste_dist.Items(num_chang)
                Label8.Text = num_chang
                liste_moy.Focus()
                moyenne_text.Select()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mode 1: only the single decimal latitude/longitude boxes and the first pair of lists are
    ''' visible.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton1.Checked = True Then
            type_coord = 1
            latitudedec.Visible = True
            longitudedec.Visible = True
            latitudedeg.Visible = False
            longitudedeg.Visible = False
            latitudeminute.Visible = False
            longitudeminute.Visible = False
            latitudeseconde.Visible = False
            longitudeseconde.Visible = False
            latitudeminutedec.Visible = False
            longitudeminutedec.Visible = False
            latitudelist1.Visible = True
            longitudelist1.Visible = True
            latitudelist2.Visible = False
            longitudelist2.Visible = False
            latitudelist3.Visible = False
            longitudelist3.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Mode 2: shows the degree, minute and second boxes and the second pair of lists; the
    ''' decimal-minute boxes stay hidden.
    ''' </summary>
    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked = True Then
            type_coord = 2
            latitudedec.Visible = False
            longitudedec.Visible = False
            latitudedeg.Visible = True
            longitudedeg.Visible = True
            latitudeminute.Visible = True
            longitudeminute.Visible = True
            latitudeseconde.Visible = True
            longitudeseconde.Visible = True
            latitudeminutedec.Visible = False
            longitudeminutedec.Visible = False
            latitudelist1.Visible = False
            longitudelist1.Visible = False
            latitudelist2.Visible = True
            longitudelist2.Visible = True
            latitudelist3.Visible = False
            longitudelist3.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Mode 3: shows the degree and decimal-minute boxes and the third pair of lists; the minute
    ''' and second boxes stay hidden.
    ''' </summary>
    Private Sub RadioButton3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged
        If RadioButton3.Checked = True Then
            type_coord = 3
            latitudedec.Visible = False
            longitudedec.Visible = False
            latitudedeg.Visible = True
            longitudedeg.Visible = True
            latitudeminute.Visible = False
            longitudeminute.Visible = False
            latitudeseconde.Visible = False
            longitudeseconde.Visible = False
            latitudeminutedec.Visible = True
            longitudeminutedec.Visible = True
            latitudelist1.Visible = False
            longitudelist1.Visible = False
            latitudelist2.Visible = False
            longitudelist2.Visible = False
            latitudelist3.Visible = True
            longitudelist3.Visible = True
        End If
    End Sub


End Class
