Imports System.IO.Ports
Imports Microsoft.Web.WebView2.Core
Imports System.Web.Script.Serialization
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text.RegularExpressions
Imports System.IO


Partial Public Class form1
    Inherits Form

    ' --- Ligne CSV d'un point (wpt, par sous-segment) pour l'enregistrement de toutes les ZR ---
    Private Function LigneCsvPoint(zr As Integer, ind As Integer) As String
        Dim lat_c = latitude_tab(zr, ind)
        Dim lon_c = longitude_tab(zr, ind)

        Dim latStr As String = "INVALIDE", lonStr As String = "INVALIDE"   ' point invalide : écrit INVALIDE dans le fichier
        If CoordValide(lat_c) AndAlso CoordValide(lon_c) Then
            ' Seven decimals match the 1e7 scale used for the 32-bit coordinates.
            latStr = lat_c.ToString("0.0000000")
            lonStr = lon_c.ToString("0.0000000")
        End If

        ' Stored metres are written in km with three decimals, so 12345 m gives "12.345".
        Dim dist_km As Double = distance_gps_tab(zr, ind) / 1000.0

        ' Fields are written as LON,LAT,DIST,TYPE, the same order the reader takes at fields 0 to
        ' 3, so a written line reads back to the same point. Decimal commas from the culture
        ' become dots so they cannot be confused with the field separator.
        Return Replace(lonStr, ",", ".") & "," & Replace(latStr, ",", ".") & "," & Replace(dist_km.ToString("0.000"), ",", ".") &
               "," & LibelleTypePointDepuisCode(type_pt_tab(zr, ind))
    End Function

    ' --- Vider (effacer les points de) toutes les ZR dans le logiciel ---
    Private Sub vider_toutes_zr()
        ' quelles ZR ont des points non enregistrés dans un fichier ?
        Dim liste As String = ""
        ' Empty ZR are left out of the warning because clearing them loses nothing.
        For i As Integer = 1 To 60
            If zrNonEnregistree(i) AndAlso ZrNonVide(i) Then
                If liste <> "" Then liste &= ", "
                liste &= i.ToString()
            End If
        Next
        Dim message As String = Traduit("Vider les points de toutes les ZR dans le logiciel ?" & vbNewLine & "(rien n'est effacé dans l'DRATETIA, et les moyennes ne sont pas touchées)")
        If liste <> "" Then message &= vbNewLine & vbNewLine & Traduit("Attention, ces ZR ne sont pas enregistrées dans un fichier : ZR {0}.", liste)

        If MessageBox.Show(message, Traduit("Vider toutes les ZR"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then Exit Sub

        ' on vide les tableaux de tous les points de chaque ZR, ainsi que num_chang1_tab (index du dernier point) et zrNonEnregistree
        For j = 1 To 60
            ' -1 is the empty marker that ZrNonVide tests for.
            num_chang1_tab(j) = -1
            For i2 = 0 To MAX_INDEX_AFFICHAGE_RECOS
                distance_gps_tab(j, i2) = 0
                distance_gps_brut_tab(j, i2) = 0
                latitude_tab(j, i2) = 0.0
                longitude_tab(j, i2) = 0.0
                type_pt_tab(j, i2) = 0
            Next
            ' Cleared ZR count as saved, so quitting does not warn about them.
            zrNonEnregistree(j) = False
        Next

        point_tot = 0

        ' raffraîchir l'UI (tableau et carte) avec les données vides de la ZR affichée
        numeroZR_ValueChanged(Nothing, EventArgs.Empty)

        ' An empty string clears the file name shown in the web page.
        WebExecute("setCombinedRecoFileFromVB(""" & """);")
    End Sub

    ' --- Fermeture du logiciel : signaler les ZR modifiées pas encore enregistrées dans un fichier ---
    Private Sub form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim liste As String = ""
        For i As Integer = 1 To 60
            If zrNonEnregistree(i) AndAlso ZrNonVide(i) Then
                If liste <> "" Then liste &= ", "
                liste &= i.ToString()
            End If
        Next
        If liste <> "" Then
            If MessageBox.Show(Traduit("Les points de ces ZR ont été modifiés ou lus dans l'DRATETIA, mais pas enregistrés dans un fichier : ZR {0}." & vbCrLf & vbCrLf & "Quitter quand même ?", liste), Traduit("Quitter"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                ' Cancelling keeps the application open.
                e.Cancel = True
            End If
        End If
    End Sub

    '-----------------------gestion saisie distance_longueur reco

    'lecture du fichier de transfert

    Private Sub choix_fichier_Click(sender As Object, e As EventArgs) Handles choix_fichier.Click

        Dim datasplit() As String
        'lecture objet point
        Dim numero_point As Byte = 0

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                ' create a reader and open the file 
                Using objReader As New System.IO.StreamReader(OpenFileDialog1.FileName)



                    latitudelist1.Items.Clear()
                    longitudelist1.Items.Clear()
                    latitudelist2.Items.Clear()
                    longitudelist2.Items.Clear()
                    latitudelist3.Items.Clear()
                    longitudelist3.Items.Clear()
                    Dim s As String
                    Do
                        ' read a line of text
                        s = objReader.ReadLine()
                        ' if the line of text is not nothing then...
                        If Not s Is Nothing Then
                            ' add a line of text to the listbox
                            datasplit = s.Split(",")
                            ' Field 0 is longitude and field 1 is latitude. Dots become commas for
                            ' parsing with the current culture.
                            datasplit(0) = Replace(datasplit(0), ".", ",")
                            datasplit(1) = Replace(datasplit(1), ".", ",")

                            latitudelist1.Items.Add(datasplit(1)) 'conversion VF
                            longitudelist1.Items.Add(datasplit(0)) 'conversion VF
                            latitudedec.Text = datasplit(1)
                            longitudedec.Text = datasplit(0)

                            ' Degrees, then minutes, then seconds, each from the remainder of the
                            ' previous step. For example, 48.8566 gives 48°, 51.396 min, then 51 min
                            ' and 23.76 s. For a negative value Floor goes down, so -1.5 gives -2° and
                            ' 30 min.
                            latitudedeg.Text = Math.Floor(Convert.ToDecimal(latitudedec.Text))
                            longitudedeg.Text = Math.Floor(Convert.ToDecimal(longitudedec.Text))


                            latitudeminutedec.Text = (latitudedec.Text - latitudedeg.Text) * 60
                            longitudeminutedec.Text = (longitudedec.Text - longitudedeg.Text) * 60


                            latitudeminute.Text = Math.Floor(Convert.ToDecimal(latitudeminutedec.Text))
                            longitudeminute.Text = Math.Floor(Convert.ToDecimal(longitudeminutedec.Text))

                            latitudeseconde.Text = (latitudeminutedec.Text - latitudeminute.Text) * 60
                            longitudeseconde.Text = (longitudeminutedec.Text - longitudeminute.Text) * 60

                            latitudelist2.Items.Add(latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'") 'latitude deg min sec conversion        
                            longitudelist2.Items.Add(longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'") 'longitude deg min sec conversion        
                            latitudelist3.Items.Add(latitudedeg.Text & "' " & latitudeminutedec.Text) 'latitude deg min décimales conversion        
                            longitudelist3.Items.Add(longitudedeg.Text & "' " & longitudeminutedec.Text) 'longitude deg min décimales conversion        

                            latitude_tab(numeroZR.Value, numero_point) = Convert.ToSingle(latitudedec.Text)
                            longitude_tab(numeroZR.Value, numero_point) = Convert.ToSingle(longitudedec.Text)

                            numero_point = numero_point + 1

                        End If
                    Loop Until s Is Nothing
                    If numero_point > 99 Then
                        MessageBox.Show("Attention vous avez plus de 100 points, reduisez leur nombre!")
                    End If

                End Using
            Catch Ex As Exception
                ' error trapping
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(Ex.Message)
            End Try


            num_chang1 = distancelist.Items.Count - 1 'variable de sous-segment 
            num_chang1max = num_chang1

            num_chang1_tab(numeroZR.Value) = num_chang1max

            Label13.Text = num_chang1 + 1 ' nombre de sous-segment : variable affichée voir Label13.Text affichage        

            PointTotalLabel.Text = num_chang1 + 1

        End If

    End Sub

    Private Sub Label11_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub distgps_TextChanged(sender As Object, e As EventArgs) Handles distgps.TextChanged

    End Sub

    Private Sub choix_fichier_distances_Click(sender As Object, e As EventArgs) Handles choix_fichier_distances.Click

        'lecture du fichier de transfert

        'lecture objet point
        Dim numero_point_dist As Byte = 0

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                ' create a reader and open the file 
                Using objReader As New System.IO.StreamReader(OpenFileDialog1.FileName)


                    distancelist.Items.Clear()
                    Dim str As String
                    Do
                        ' read a line of text
                        str = objReader.ReadLine()
                        ' if the line of text is not nothing then...
                        If Not str Is Nothing Then
                            ' add a line of text to the listbox                   
                            str = Replace(str, ".", ",")
                            ' Distances are in km in the file and stored here in metres. A line
                            ' that is not a number throws before its row is added.
                            distance_gps_tab(numeroZR.Value, numero_point_dist) = 1000 * Convert.ToSingle(str) ' * 1000 : conv km => mètre
                            distancelist.Items.Add(str)
                            distgps.Text = str


                            numero_point_dist = numero_point_dist + 1

                        End If
                    Loop Until str Is Nothing
                    If numero_point_dist > 99 Then
                        MessageBox.Show("Attention vous avez plus de 100 points, envoi distances uniquement!")
                    End If

                End Using
            Catch Ex As Exception
                ' error trapping
                MessageBox.Show(Traduit("echec."))
                MessageBox.Show(Ex.Message)
            End Try


            num_chang1 = distancelist.Items.Count - 1 'variable de sous-segment 
            num_chang1max = num_chang1

            num_chang1_tab(numeroZR.Value) = num_chang1max

            Label13.Text = num_chang1 + 1 'variable affichée voir Label13.Text affichage        

            PointTotalLabel.Text = num_chang1 + 1

        End If

    End Sub

    ' --- type de point : conversion texte <=> code ---

    Private Function CodeTypeDepuisLibelle(libelle As String) As Byte
        ' libellé du type de point d'un fichier de ZR => code ; inconnu => 0 (AUTO)
        Select Case libelle.Trim().ToUpper()
            ' The label is trimmed and uppercased first, and any unknown label gives 0.
            Case "AUTO" : Return 0
            Case "CP" : Return 1
            Case "PK" : Return 2
            Case "CH" : Return 3
            Case "DEPART", "DÉPART", "START" : Return 4
            Case "ARRIVEE", "ARRIVÉE", "FINISH" : Return 5
            Case Else : Return 0
        End Select
    End Function

    Private Function LibelleTypeDepuisCode(code As Byte) As String
        Select Case code
            Case 0 : Return "AUTO"
            Case 1 : Return "CP"
            Case 2 : Return "PK"
            Case 3 : Return "CH"
            Case 4 : Return "DEPART"
            Case 5 : Return "ARRIVEE"
            Case Else : Return "AUTO"
        End Select
    End Function

    ' --- Fichier combiné CSV (LON,LAT,DIST,TYPE) pour les ZR ; avec plusieurs fichiers, la ZR est identifiée par son numéro dans le nom ---
    Private Sub ouvrir_fichier_combine()
        ' Cleared so no earlier file is preselected.
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "Fichier CSV (*.csv)|*.csv|Ancien fichier texte (*.txt)|*.txt"
        OpenFileDialog1.Multiselect = True

        Dim result = OpenFileDialog1.ShowDialog()
        ' Reset right after the dialog closes, before any branch, so it also happens on Cancel.
        OpenFileDialog1.Multiselect = False   ' on remet le sélecteur à son état normal, pour que les autres boutons de fichier n'en choisissent pas par mégarde

        If result = DialogResult.OK Then
            ' plusieurs fichiers choisis : chacun va dans la ZR dont le numéro est dans son nom
            If OpenFileDialog1.FileNames.Length > 1 Then
                ouvrir_plusieurs_fichiers(OpenFileDialog1.FileNames)
                Exit Sub
            End If
            ' A single file goes into the ZR currently displayed.
            charger_fichier_combine(OpenFileDialog1.FileName)
        End If
    End Sub

    Private Sub charger_fichier_combine(nomFichier As String)
        Dim datasplit() As String
        Dim numero_point As Integer = 0
        Dim i As Integer
        Dim trouve_tropPourEnvoi As Boolean = False  ' avertissement : trop de points pour l'envoi DRATETIA
        Dim trouve_tropDePoints As Boolean = False   ' avertissement : trop de points pour l'affichage

        ' A CST file holds all the ZR and is read by lire_fichier_cst. The per-ZR reset and
        ' parsing below do not apply to it.
        If EstFichierCst(nomFichier) Then
            lire_fichier_cst(nomFichier)
            ' c'est un fichier d'enregistrement de toutes les ZR : le reste ne s'applique pas (on quitte donc la sub)
            zrNonEnregistree(numeroZR.Value) = False
            Exit Sub
        End If

        Try
            Using objReader As New System.IO.StreamReader(nomFichier)
                ' effacement des points de la ZR affichée dans le tableau
                latitudelist1.Items.Clear()
                longitudelist1.Items.Clear()
                latitudelist2.Items.Clear()
                longitudelist2.Items.Clear()
                latitudelist3.Items.Clear()
                longitudelist3.Items.Clear()
                distancelist.Items.Clear()
                num_point.Items.Clear()
                type_pt.Items.Clear()

                ' tableaux de stockage : raz de la ZR affichée avant lecture
                For i = 0 To MAX_INDEX_AFFICHAGE_RECOS
                    latitude_tab(numeroZR.Value, i) = 0.0
                    longitude_tab(numeroZR.Value, i) = 0.0
                    distance_gps_tab(numeroZR.Value, i) = 0
                    distance_gps_brut_tab(numeroZR.Value, i) = 0
                    type_pt_tab(numeroZR.Value, i) = 0
                Next

                Dim s As String
                Do
                    ' lecture d'une ligne
                    s = objReader.ReadLine()
                    If Not s Is Nothing Then
                        s = s.Trim()
                        ' Blank lines are skipped and lines with fewer than three fields are
                        ' ignored; neither uses a point number.
                        If s <> "" Then
                            datasplit = s.Split(",")
                            If datasplit.Length >= 3 Then
                                ' The display limit is checked before anything is stored, so the
                                ' line that reaches it is dropped and reading stops there. Points
                                ' past the send limit are still loaded, and only the warning flag
                                ' is set.
                                If numero_point >= MAX_POINTS_AFFICHAGE_RECOS Then
                                    trouve_tropDePoints = True
                                    Exit Do
                                End If
                                If numero_point >= MAX_POINTS_ENVOI_RECOS Then
                                    trouve_tropPourEnvoi = True
                                End If

                                Dim lon_s As String = datasplit(0).Trim()   ' les décimales sont en point dans le fichier
                                Dim lat_s As String = datasplit(1).Trim()
                                Dim dist_s As String = datasplit(2).Trim()
                                Dim type_s As String = "AUTO"
                                If datasplit.Length >= 4 Then
                                    type_s = datasplit(3).Trim().ToUpper()
                                    ' An empty fourth field counts as AUTO, the same as a missing
                                    ' one.
                                    If type_s = "" Then type_s = "AUTO"
                                End If

                                ' A point with unreadable coordinates is kept rather than skipped,
                                ' so its number, distance and type still line up with the other
                                ' rows.
                                Dim point_invalide As Boolean = (Not IsNumeric(Replace(lat_s, ".", ",")) OrElse Not IsNumeric(Replace(lon_s, ".", ","))) ' point invalide = coordonnées illisibles

                                ' on garde toujours la distance et le type, même si les coordonnées ne se lisent pas
                                distancelist.Items.Add(Replace(dist_s, ".", ","))
                                type_pt.Items.Add(type_s)
                                num_point.Items.Add(numero_point + 1)

                                If point_invalide Then
                                    latitudelist1.Items.Add("INVALIDE")
                                    longitudelist1.Items.Add("INVALIDE")
                                    latitudelist2.Items.Add("INVALIDE")
                                    longitudelist2.Items.Add("INVALIDE")
                                    latitudelist3.Items.Add("INVALIDE")
                                    longitudelist3.Items.Add("INVALIDE")
                                    distgps.Text = Replace(dist_s, ".", ",")
                                Else
                                    latitudelist1.Items.Add(Replace(lat_s, ".", ","))
                                    longitudelist1.Items.Add(Replace(lon_s, ".", ","))
                                    latitudedec.Text = Replace(lat_s, ".", ",")
                                    longitudedec.Text = Replace(lon_s, ".", ",")
                                    distgps.Text = Replace(dist_s, ".", ",")

                                    latitudedeg.Text = Math.Floor(Convert.ToDecimal(latitudedec.Text)).ToString()
                                    longitudedeg.Text = Math.Floor(Convert.ToDecimal(longitudedec.Text)).ToString()
                                    latitudeminutedec.Text = ((Convert.ToDecimal(latitudedec.Text) - Convert.ToDecimal(latitudedeg.Text)) * 60).ToString()
                                    longitudeminutedec.Text = ((Convert.ToDecimal(longitudedec.Text) - Convert.ToDecimal(longitudedeg.Text)) * 60).ToString()
                                    latitudeminute.Text = Math.Floor(Convert.ToDecimal(latitudeminutedec.Text)).ToString()
                                    longitudeminute.Text = Math.Floor(Convert.ToDecimal(longitudeminutedec.Text)).ToString()
                                    latitudeseconde.Text = ((Convert.ToDecimal(latitudeminutedec.Text) - Convert.ToDecimal(latitudeminute.Text)) * 60).ToString()
                                    longitudeseconde.Text = ((Convert.ToDecimal(longitudeminutedec.Text) - Convert.ToDecimal(longitudeminute.Text)) * 60).ToString()

                                    latitudelist2.Items.Add(latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'")
                                    longitudelist2.Items.Add(longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'")
                                    latitudelist3.Items.Add(latitudedeg.Text & "' " & latitudeminutedec.Text)
                                    longitudelist3.Items.Add(longitudedeg.Text & "' " & longitudeminutedec.Text)
                                End If

                                ' tableaux de stockage du même point (latitude, longitude, distance, type)
                                If point_invalide Then
                                    ' NaN marks an invalid point. CoordValide,
                                    ' CoordDoubleVersInt32 and ZrNonVide all test for it, and
                                    ' LigneCsvPoint writes it back as INVALIDE.
                                    latitude_tab(numeroZR.Value, numero_point) = Double.NaN
                                    longitude_tab(numeroZR.Value, numero_point) = Double.NaN
                                Else
                                    latitude_tab(numeroZR.Value, numero_point) = Convert.ToDouble(Replace(lat_s, ".", ","))
                                    longitude_tab(numeroZR.Value, numero_point) = Convert.ToDouble(Replace(lon_s, ".", ","))
                                End If

                                distance_gps_tab(numeroZR.Value, numero_point) = 1000 * Convert.ToDouble(Replace(dist_s, ".", ","))
                                type_pt_tab(numeroZR.Value, numero_point) = CodeTypeDepuisLibelle(type_s)

                                ' distance brute sur 32 bits : type de point dans les deux bits hauts (01 CP, 10 PK, 11 CH)
                                Select Case type_pt_tab(numeroZR.Value, numero_point)
                                    Case 0, 4, 5 ' AUTO, DEPART, ARRIVEE
                                        ' The raw distance is in metres with the point type in the
                                        ' two high bits. For example, 12.345 km with type CP gives
                                        ' 12345 Or &H40000000 = 1073754169. DecodeDistanceGps
                                        ' returns 12345 from that and DecodeTypePoint returns 1.
                                        ' Distances must stay below 2^30 metres (about 1073741 km)
                                        ' or they reach the type bits.
                                        distance_gps_brut_tab(numeroZR.Value, numero_point) = CUInt(distance_gps_tab(numeroZR.Value, numero_point))
                                    Case 1
                                        distance_gps_brut_tab(numeroZR.Value, numero_point) = CUInt(distance_gps_tab(numeroZR.Value, numero_point)) Or &H40000000UI
                                    Case 2
                                        distance_gps_brut_tab(numeroZR.Value, numero_point) = CUInt(distance_gps_tab(numeroZR.Value, numero_point)) Or &H80000000UI
                                    Case 3
                                        distance_gps_brut_tab(numeroZR.Value, numero_point) = CUInt(distance_gps_tab(numeroZR.Value, numero_point)) Or &HC0000000UI
                                End Select

                                numero_point += 1
                            End If
                        End If
                    End If
                Loop Until s Is Nothing
            End Using

            If trouve_tropPourEnvoi Then
                MessageBox.Show(Traduit("Cette ZR contient plus de {0} points." & vbCrLf & "Les points supplémentaires sont affichés dans le tableau et sur la carte." & vbCrLf & "Seuls les {0} premiers points seront envoyés à l'DRATETIA.", MAX_POINTS_ENVOI_RECOS))
            End If
            If trouve_tropDePoints Then
                MessageBox.Show(Traduit("Cette ZR contient plus de {0} points." & vbCrLf & "Seuls les {0} premiers points sont chargés pour l'affichage.", MAX_POINTS_AFFICHAGE_RECOS))
            End If

        Catch Ex As Exception
            ' error trapping
            MessageBox.Show(Traduit("echec."))
            MessageBox.Show(Ex.Message)
        End Try

        ' This counts from distancelist because every accepted point, valid or not, adds exactly
        ' one distance. An empty file gives -1, and if an exception interrupts reading, the rows
        ' added so far are still counted.
        num_chang1 = distancelist.Items.Count - 1 ' variable de sous-segment (index du dernier point chargé) : -1 si la ZR est vide
        num_chang1max = num_chang1
        num_chang1_tab(numeroZR.Value) = num_chang1max
        Label13.Text = (num_chang1 + 1).ToString()
        PointTotalLabel.Text = (num_chang1 + 1).ToString()
        point_tot = num_chang1 + 1

        ' JsString is needed because the file name goes into a JavaScript string literal.
        WebExecute("setCombinedRecoFileFromVB(""" & JsString(System.IO.Path.GetFileName(nomFichier)) & """);")
        zrNonEnregistree(numeroZR.Value) = False   ' la ZR correspond maintenant au fichier lu

    End Sub

    ' --- Ouvrir plusieurs fichiers : chacun va dans la ZR dont le numéro est dans son nom ---
    Private Sub ouvrir_plusieurs_fichiers(fichiers() As String)
        ' The first file naming a given ZR is used, and later ones for the same ZR are only
        ' listed. A result of 0 means no usable number.
        Dim parZr As New Dictionary(Of Integer, String)
        Dim sansNumero As New List(Of String)
        Dim doublons As New List(Of String)
        For Each f In fichiers
            Dim zr = NumeroZrDansNom(Path.GetFileNameWithoutExtension(f))
            If zr = 0 Then
                sansNumero.Add(Path.GetFileName(f))
            ElseIf parZr.ContainsKey(zr) Then
                doublons.Add(Path.GetFileName(f))
            Else
                parZr.Add(zr, f)
            End If
        Next
        ' With no numbered file, nothing is loaded and the displayed ZR stays unchanged.
        If parZr.Count = 0 Then
            MessageBox.Show(Traduit("Aucun des fichiers choisis n'a de numéro de ZR dans son nom (par exemple Rallye_ZR01.csv ou zr 6.csv)." & vbCrLf &
                                    "Ouvrez-les un par un : chacun va dans la ZR affichée."),
                            Traduit("Ouvrir plusieurs fichiers"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim zrs As New List(Of Integer)(parZr.Keys)
        ' Ascending order, so loading goes from the lowest ZR and zrs(0) is the smallest.
        zrs.Sort()

        Dim msg As String = Traduit("Chaque fichier va dans la ZR dont le numéro est dans son nom :") & vbCrLf & vbCrLf
        For Each zr In zrs
            msg &= Path.GetFileName(parZr(zr)) & "  →  ZR " & zr.ToString()
            ' Warns that loading will overwrite this ZR.
            If ZrNonVide(zr) Then msg &= "  " & Traduit("(remplace ses points actuels)")
            msg &= vbCrLf
        Next
        If sansNumero.Count > 0 Then
            msg &= vbCrLf & Traduit("Laissés de côté, sans numéro de ZR dans le nom (à ouvrir un par un) :") & vbCrLf & String.Join(vbCrLf, sansNumero) & vbCrLf
        End If
        If doublons.Count > 0 Then
            msg &= vbCrLf & Traduit("Laissés de côté, même ZR qu'un autre fichier :") & vbCrLf & String.Join(vbCrLf, doublons) & vbCrLf
        End If
        msg &= vbCrLf & Traduit("Continuer ?")
        If MessageBox.Show(msg, Traduit("Ouvrir plusieurs fichiers"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        For Each zr In zrs
            ' Set before each load because charger_fichier_combine writes into whichever ZR
            ' numeroZR shows.
            numeroZR.Value = zr
            charger_fichier_combine(parZr(zr))
        Next

        ' on affiche la première ZR chargée (la plus petite numérotée)
        numeroZR.Value = zrs(0)
        WebExecute("setZrFromVB(" & zrs(0).ToString() & ");")
        WebExecute("setCombinedRecoFileFromVB(""" & JsString(System.IO.Path.GetFileName(parZr(zrs(0)))) & """);")
    End Sub

    Private Function NumeroZrDansNom(nom As String) As Integer
        ' le premier numéro de ZR ("Rallye_ZR01.csv", "zr 6.csv") dans un nom de fichier ; 0 s'il n'y en a pas ou s'il dépasse 60
        Dim m As Match = Regex.Match(nom, "zr[\s_\-]*(\d{1,2})(?!\d)", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim n As Integer = CInt(m.Groups(1).Value)
            ' ZR00 and numbers 61 to 99 are rejected here, so they count as having no number.
            If n >= 1 AndAlso n <= 60 Then Return n
        End If
        Return 0
    End Function

    Private Function ZrNonVide(zr As Integer) As Boolean
        ' la ZR a-t-elle des points ? (num_chang1_tab = index du dernier point, -1 si vide)
        If num_chang1_tab(zr) > 0 Then Return True
        If num_chang1_tab(zr) < 0 Then Return False
        Return distance_gps_tab(zr, 0) <> 0 OrElse (latitude_tab(zr, 0) <> 0.0 AndAlso Not Double.IsNaN(latitude_tab(zr, 0)))
    End Function

    Private Function LireOctetsExactement(sp As SerialPort, nb As Integer) As Byte()
        ' lit exactement nb octets sur le port série ; exception si la lecture ne renvoie rien
        Dim octets(nb - 1) As Byte
        For i As Integer = 0 To nb - 1
            ' ReadByte returns -1 at end of stream. That case is turned into TimeoutException so
            ' the caller has a single failure to handle.
            Dim valeur As Integer = sp.ReadByte()
            If valeur < 0 Then Throw New TimeoutException()
            octets(i) = CByte(valeur)
        Next
        Return octets
    End Function

    Private Function CoordValide(val As Double) As Boolean
        ' coordonnée valide = lisible (NaN = point invalide)
        Return Not (Double.IsNaN(val))
    End Function

    Private Function CoordDoubleVersInt32(val As Double) As Integer
        ' coordonnée en degrés * 1e7 sur 32 bits ; NaN => COORD_INVALID
        If Double.IsNaN(val) Then
            Return COORD_INVALID
        End If
        ' Degrees times 1e7, rounded by CInt to the nearest integer. For example, 48.8566 gives
        ' 488566000. Values up to ±180 fit in Int32, since 1.8e9 is below 2147483647, and values
        ' past about ±214.7 overflow.
        Return CInt(val * 10000000)
    End Function

    Private Function DecodeDistanceGps(valeur As UInteger) As UInteger
        ' distance sur les 30 bits bas (les deux bits hauts portent le type de point)
        Return valeur And &H3FFFFFFFUI
    End Function

    Private Function DecodeTypePoint(valeur As UInteger) As Integer
        ' type de point dans les deux bits hauts : 0 AUTO, 1 CP, 2 PK, 3 CH
        Return CInt((valeur And &HC0000000UI) >> 30)
    End Function

    Private Function LibelleTypePointDepuisCode(code As Integer) As String
        ' code de type de point => libellé du fichier de ZR ; code inconnu => "?"
        Select Case code
            Case 0 : Return "AUTO"
            Case 1 : Return "CP"
            Case 2 : Return "PK"
            Case 3 : Return "CH"
            Case 4 : Return "DEPART"
            Case 5 : Return "ARRIVEE"
            ' An unknown code is written as "?", which CodeTypeDepuisLibelle reads back as 0
            ' (AUTO).
            Case Else : Return "?"
        End Select
    End Function

End Class
