Imports System.Reflection
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

''' <summary>The map jobs, from the page through form1, read off the GMap.NET stand-in's overlays.</summary>
Public Class CarteTests
    ' A hairpin between points 2 and 3 (100 m apart on the road, 11 m in a straight line); point 5 has no GPS.
    Private Const RECOS As String = "{""action"":""recos-updated"",""payload"":[" &
        "{""point"":1,""dist"":""0"",""lat"":""45.0"",""lng"":""5.0"",""type"":""DEPART""}," &
        "{""point"":2,""dist"":""0.1"",""lat"":""45.0001"",""lng"":""5.0"",""type"":""PK""}," &
        "{""point"":3,""dist"":""1.2"",""lat"":""45.01"",""lng"":""5.0"",""type"":""CP""}," &
        "{""point"":4,""dist"":""1.4"",""lat"":""45.011"",""lng"":""5.001"",""type"":""CH""}," &
        "{""point"":5,""dist"":""1.5"",""lat"":"""",""lng"":"""",""type"":""AUTO""}," &
        "{""point"":6,""dist"":""1.6"",""lat"":""45.012"",""lng"":""5.002"",""type"":""AUTO""}," &
        "{""point"":7,""dist"":""1.8"",""lat"":""45.014"",""lng"":""5.003"",""type"":""PK""}]}"

    ''' <summary>
    ''' Reads a non-public instance member of form1 by name, trying a property first, as a
    ''' WithEvents control is reached through one, and a field otherwise; if neither exists,
    ''' GetField returns Nothing and the call throws.
    ''' </summary>
    Private Shared Function Membre(appli As Appli, nom As String) As Object
        Dim t = appli.Fenetre.GetType()
        Dim p = t.GetProperty(nom, BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(p IsNot Nothing, p.GetValue(appli.Fenetre), t.GetField(nom, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(appli.Fenetre))
    End Function

    Private Shared Function Carte(appli As Appli) As GMapControl
        Return CType(Membre(appli, "carte2"), GMapControl)
    End Function

    ''' <summary>
    ''' Invoke blocks until f has run on the UI thread, so r is set before the return; map overlays
    ''' and controls are read there, on the thread that owns them.
    ''' </summary>
    Private Shared Function SurUI(Of T)(appli As Appli, f As Func(Of T)) As T
        Dim r As T
        appli.SurFilUI(Sub() r = f())
        Return r
    End Function

    ''' <summary>
    ''' The map counts as shown when its overlay panel is visible.
    ''' </summary>
    Private Shared Function CarteVisible(appli As Appli) As Boolean
        Return SurUI(appli, Function() CType(Membre(appli, "panelCarteOverlay"), Panel).Visible)
    End Function

    Private Shared Function Ouvrir(appli As Appli) As GMapControl
        appli.Poster(RECOS)
        Return Montrer(appli)
    End Function

    ''' <summary>
    ''' Waits up to 20 s for the panel without asserting; callers that need the map shown check
    ''' CarteVisible themselves.
    ''' </summary>
    Private Shared Function Montrer(appli As Appli) As GMapControl
        appli.Poster("show-map")
        Appli.Patienter(Function() CarteVisible(appli), 20)
        Return Carte(appli)
    End Function

    <Fact>
    Public Sub AfficherLaCarteDeLaZr()
        Using appli As New Appli()
            Dim c = Ouvrir(appli)
            Assert.True(CarteVisible(appli))
            Dim ids = SurUI(appli, Function() c.Overlays.Select(Function(o) o.Id).ToArray())
            ' The four overlays in order: routes, pins, markers, selection; the tests index
            ' Overlays(0) to Overlays(3) by this order.
            Assert.Equal({"routes", "epingles", "markers", "selection"}, ids)
            Dim routes = SurUI(appli, Function() c.Overlays(0).Routes.ToList())
            ' Six of the seven points have coordinates (1, 2, 3, 4, 6, 7), and joining consecutive
            ' located points gives five routes; point 5 is skipped, not drawn as a break.
            Assert.Equal(5, routes.Count)
            Assert.All(routes, Sub(r) Assert.Equal(Drawing.Color.Red, r.Stroke.Color))
            Dim marqueurs = SurUI(appli, Function() c.Overlays(2).Markers.Cast(Of GMarkerGoogle).ToList())
            Assert.Equal(New GMarkerGoogleType() {GMarkerGoogleType.green_big_go, GMarkerGoogleType.green_pushpin, GMarkerGoogleType.red_pushpin,
                          GMarkerGoogleType.yellow_pushpin, GMarkerGoogleType.blue_pushpin, GMarkerGoogleType.red_big_stop}, marqueurs.Select(Function(m) m.Type).ToArray())
            ' Tags are zero-based positions in the list: index 4, point 5 with no GPS, has no
            ' marker; the types run start, PK, CP, CH, AUTO, then the stop marker for the last
            ' point.
            Assert.Equal({0, 1, 2, 3, 5, 6}, marqueurs.Select(Function(m) CInt(m.Tag)))
            Assert.All(marqueurs, Sub(m) Assert.Equal(MarkerTooltipMode.Always, m.ToolTipMode))
            ' Dist GPS is the point's distance in metres (1.2 km gives 1200); Dist seg matches the
            ' straight line from the previous located point: point 2 to point 3 is 0.0099° of
            ' latitude, about 1100.8 m, printed with a comma.
            Assert.Equal("Pt 3" & vbCrLf & "Type : CP" & vbCrLf & "Dist GPS : 1200" & vbCrLf & "Dist seg : 1100,8 m", marqueurs(2).ToolTipText)
            ' Point 7 from point 6: 0.002° of latitude (about 222.4 m) and 0.001° of longitude at
            ' 45° (about 78.6 m) give about 235.9 m.
            Assert.Equal("Pt 7" & vbCrLf & "Type : PK (arrivée)" & vbCrLf & "Dist GPS : 1800" & vbCrLf & "Dist seg : 235,9 m", marqueurs(5).ToolTipText)
            Assert.EndsWith("Épingle : le GPS peut s'y tromper", marqueurs(1).ToolTipText)
            Dim halos = SurUI(appli, Function() c.Overlays(1).Markers.ToList())
            ' Point 2 at 45.0001 is about 11 m in a straight line from point 1 yet 100 m along the
            ' road; it gets the warning and the only halo, which takes no hit tests.
            Assert.Equal(New PointLatLng(45.0001, 5.0), Assert.Single(halos).Position)
            Assert.False(halos(0).IsHitTestVisible)
        End Using
    End Sub

    <Fact>
    Public Sub SansPointsOuSansGpsLeProgrammeLeDit()
        Using appli As New Appli()
            appli.Poster("{""action"":""recos-updated"",""payload"":[]}")
            ' Two refusals with their own boxes: an empty list, then a list whose only point has
            ' no coordinates; the map stays hidden.
            appli.Poster("show-map")
            appli.AttendreBoite("Aucun point GPS à afficher pour cette ZR.")
            appli.Poster("{""action"":""recos-updated"",""payload"":[{""point"":1,""dist"":""1"",""lat"":"""",""lng"":"""",""type"":""CP""}]}")
            appli.Poster("show-map")
            appli.AttendreBoite("Aucun point de cette ZR n'a de coordonnées GPS.")
            Assert.False(CarteVisible(appli))
        End Using
    End Sub

    <Fact>
    Public Sub ModesDeCarteEtBoutonsDuPanneau()
        Using appli As New Appli()
            Dim c = Ouvrir(appli)
            ' Posting zr-changed:1 and waiting for its setMoyennesFromVB script marks the mode
            ' message as handled, relying on messages being handled in the order posted.
            Dim fournisseur = Function(message As String) As GMapProvider
                                  appli.Poster(message)
                                  appli.Poster("zr-changed:1")
                                  appli.Attendre("setMoyennesFromVB(")
                                  Return SurUI(appli, Function() c.MapProvider)
                              End Function
            Assert.Same(GMapProviders.GoogleSatelliteMap, fournisseur("map-satellite"))
            Assert.Same(GMapProviders.GoogleHybridMap, fournisseur("map-hybrid"))
            Assert.Same(GMapProviders.OpenStreetMap, fournisseur("map-osm"))
            Assert.Same(GMapProviders.GoogleMap, fournisseur("map-plan"))
            ' The click and the provider read run in one Invoke, so the change is already in place
            ' when the provider is read.
            Dim bouton = Function(nom As String) As GMapProvider
                             Return SurUI(appli, Function()
                                                     CType(Membre(appli, nom), Button).PerformClick()
                                                     Return c.MapProvider
                                                 End Function)
                         End Function
            Assert.Same(GMapProviders.GoogleSatelliteMap, bouton("btnCarteSatellite"))
            Assert.Same(GMapProviders.GoogleHybridMap, bouton("btnCarteHybride"))
            Assert.Same(GMapProviders.GoogleMap, bouton("btnCartePlan"))
            bouton("btnCarteFermer")
            Assert.False(CarteVisible(appli))
            ' show-map followed by hide-map must leave the map hidden once the zr-changed script
            ' shows both were handled.
            appli.Poster("show-map")
            appli.Poster("hide-map")
            appli.Poster("zr-changed:1")
            appli.Attendre("setMoyennesFromVB(")
            Assert.False(CarteVisible(appli))
        End Using
    End Sub

    <Fact>
    Public Sub UnClicSurUnMarqueurLeSelectionneDansLaPageEtInversement()
        Using appli As New Appli()
            Dim c = Ouvrir(appli)
            ' Refresh updates the marker's LocalPosition; the click hits the third marker (point
            ' 3) at its horizontal centre, 5 px below its top, through the protected OnMouseClick.
            appli.SurFilUI(Sub()
                               c.Refresh()
                               Dim m = c.Overlays(2).Markers(2)
                               Dim clic As New MouseEventArgs(MouseButtons.Left, 1, m.LocalPosition.X + m.Size.Width \ 2, m.LocalPosition.Y + 5, 0)
                               GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {clic})
                           End Sub)
            ' The page is told index 2, the marker's tag; the selection ring and the map centre
            ' move to that point.
            appli.Attendre("selectRecoFromMap(2);")
            Dim anneau = SurUI(appli, Function() Assert.Single(c.Overlays(3).Markers))
            Assert.Equal(New PointLatLng(45.01, 5.0), anneau.Position)
            Assert.Equal(New PointLatLng(45.01, 5.0), SurUI(appli, Function() c.Position))
            ' The other way: the page selects index 5, point 6 at 45.012, 5.002.
            appli.Poster("reco-selected:5")
            appli.Poster("zr-changed:1")
            appli.Attendre("setMoyennesFromVB(")
            Assert.Equal(New PointLatLng(45.012, 5.002), SurUI(appli, Function() Assert.Single(c.Overlays(3).Markers).Position))
            Assert.Equal(New PointLatLng(45.012, 5.002), SurUI(appli, Function() c.Position))
        End Using
    End Sub

    <Fact>
    Public Sub SupprimerOuModifierDesPointsRedessineLaCarte()
        Using appli As New Appli()
            Dim c = Ouvrir(appli)
            appli.Poster("reco-deleted:1:-1")
            appli.Poster("zr-changed:1")
            appli.Attendre("setMoyennesFromVB(")
            ' Deleting index 1 (point 2) shifts the later points down one: old points 1, 3, 4, 5,
            ' 6, 7 become indexes 0 to 5, and index 3, the old point 5 with no GPS, has no marker.
            Assert.Equal({0, 1, 2, 4, 5}, SurUI(appli, Function() c.Overlays(2).Markers.Select(Function(m) CInt(m.Tag)).ToArray()))
            ' The halo went with the deleted point 2.
            Assert.Empty(SurUI(appli, Function() c.Overlays(1).Markers.ToList()))
            appli.Poster("{""action"":""recos-updated"",""payload"":[{""point"":1,""dist"":""0"",""lat"":""46.0"",""lng"":""6.0"",""type"":""CP""},{""point"":2,""dist"":""1"",""lat"":""46.01"",""lng"":""6.0"",""type"":""CH""}]}")
            appli.Poster("zr-changed:1")
            appli.Attendre("setMoyennesFromVB(")
            ' Replacing the list with two located points redraws two markers joined by a single
            ' route.
            Assert.Equal(2, SurUI(appli, Function() c.Overlays(2).Markers.Count))
            Assert.Single(SurUI(appli, Function() c.Overlays(0).Routes.ToList()))
        End Using
    End Sub

    <Fact>
    Public Sub RevenirAUneZrAffichePourLaCarteTousSesPoints()
        Using appli As New Appli()
            appli.Poster("zr-changed:2")
            ' ZR 2 gets three points and ZR 9 two; returning to ZR 2 must show ZR 2's own three
            ' points, the last one with the stop marker.
            appli.Poster(DonneesTests.Recos("0|43.60|1.45|DEPART", "0.85|43.61|1.46|CP", "1.7|43.615|1.47|CH"))
            appli.Poster("zr-changed:9")
            appli.Poster(DonneesTests.Recos("0|44.0|2.0|DEPART", "1|44.01|2.0|CP"))
            appli.Poster("zr-changed:2")
            Dim c = Montrer(appli)
            Dim marqueurs = SurUI(appli, Function() c.Overlays(2).Markers.Cast(Of GMarkerGoogle).ToList())
            Assert.Equal({0, 1, 2}, marqueurs.Select(Function(m) CInt(m.Tag)))
            Assert.Equal(GMarkerGoogleType.red_big_stop, marqueurs(2).Type)
        End Using
    End Sub
End Class
