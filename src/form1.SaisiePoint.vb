' Handles entering and editing the points of a track in three coordinate notations: decimal
' degrees, degrees-minutes-seconds and degrees with decimal minutes. Button2_Click reads the
' notation chosen by type_coord and derives the other two from it. It then appends the point, or
' overwrites the selected row, in seven row-aligned list boxes and in the tables indexed by the
' zone number numeroZR. The list handlers share two flags with the button. Selecting a row sets
' modif1, so the next click replaces that row instead of appending one, and suppression1 stops the
' handlers from reloading fields while the button rewrites rows and clears the selections.
Imports GMap.NET.MapProviders
Imports System.Drawing.Drawing2D
Imports System.Web.Script.Serialization
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Validates the fields for the active notation (1 decimal degrees, 2 degrees-minutes-seconds,
    ''' 3 degrees and decimal minutes) and fills in the other notations. It then appends a point, or
    ''' overwrites row num_chang1 when modif1 is nonzero. If any required field is not numeric, the
    ''' click changes no list, table or label.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click 'ajout des modifications


        ' Dots become commas so typed values reach the numeric conversions below in one form,
        ' whichever separator was typed; this applies to every notation.
        distgps.Text = Replace(distgps.Text, ".", ",")

        ' Decimal-degree entry: latitudedec and longitudedec are the source values and every other
        ' coordinate field is computed from them.
        If type_coord = 1 Then

            latitudedec.Text = Replace(latitudedec.Text, ".", ",")
            longitudedec.Text = Replace(longitudedec.Text, ".", ",")

            ' The comparison binds tighter than And, so this is simply all three values numeric.
            If IsNumeric(latitudedec.Text) And IsNumeric(longitudedec.Text) And IsNumeric(distgps.Text) = True Then
                ' modif1 is 0 when no row is under edit (append) and nonzero after a list row was
                ' picked (replace at num_chang1).
                If modif1 = 0 Then

                    ' At most 99 points are appended; once num_chang1max reaches 99 neither the
                    ' lists nor the tables get new entries.
                    If num_chang1max < 99 Then 'nombre max de valeur pour stocker les données
                        latitudelist1.Items.Add(latitudedec.Text)
                        longitudelist1.Items.Add(longitudedec.Text)
                        ' Worked example for 45,7625: degrees = Floor(45,7625) = 45, decimal
                        ' minutes = 0,7625 × 60 = 45,75, minutes = Floor(45,75) = 45, seconds =
                        ' 0,75 × 60 = 45.
                        latitudedeg.Text = Math.Floor((Convert.ToDecimal(latitudedec.Text)))
                        longitudedeg.Text = Math.Floor((Convert.ToDecimal(longitudedec.Text)))
                        ' Subtracting two Text values makes Visual Basic convert both strings to
                        ' numbers first; the result is written back as text and parsed again on
                        ' the next lines.
                        latitudeminutedec.Text = (latitudedec.Text - latitudedeg.Text) * 60 'calcul du pourcentage de degrez en minute deg decimaux
                        longitudeminutedec.Text = (longitudedec.Text - longitudedeg.Text) * 60
                        latitudeminute.Text = Math.Floor((Convert.ToDecimal(latitudeminutedec.Text))) 'calcul des minutes 
                        longitudeminute.Text = Math.Floor((Convert.ToDecimal(longitudeminutedec.Text)))
                        latitudeseconde.Text = (latitudeminutedec.Text - latitudeminute.Text) * 60 'calcul des secondes
                        longitudeseconde.Text = (longitudeminutedec.Text - longitudeminute.Text) * 60
                        ' The DMS and degree/decimal-minute rows are built from the fields just
                        ' computed, so these Add calls must follow the arithmetic above; with the
                        ' example the rows read 45' 45' 45' and 45' 45,75.
                        latitudelist2.Items.Add(latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'")
                        longitudelist2.Items.Add(longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'")
                        latitudelist3.Items.Add(latitudedeg.Text & "' " & latitudeminutedec.Text)
                        longitudelist3.Items.Add(longitudedeg.Text & "' " & longitudeminutedec.Text)
                        ' Each of the seven lists gets exactly one Add in this branch, which keeps
                        ' every row index pointing at the same point in all of them.
                        distancelist.Items.Add(distgps.Text)
                        ' Index of the row just added, taken from distancelist; with two existing
                        ' points the new one is 2.
                        num_chang1 = distancelist.Items.Count - 1


                        ' num_chang1max only grows on append; replacing a row leaves it unchanged.
                        If (num_chang1) > num_chang1max Then 'max de modifications faites depuis la création de la piste
                            num_chang1max = num_chang1
                        End If


                        ' The table row is the zone from numeroZR and the column is the point
                        ' index. The distance is multiplied by 1000, so 1,5 is stored as 1500.
                        latitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(latitudedec.Text))
                        longitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(longitudedec.Text))
                        distance_gps_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (1000 * (Convert.ToSingle(distgps.Text)))
                    End If

                Else

                    ' Rewriting items and clearing selections below can raise
                    ' SelectedIndexChanged. With suppression1 set, the handlers do not reload the
                    ' fields or reassign num_chang1, so num_chang1 keeps pointing at the edited
                    ' row.
                    suppression1 = 1 'neutralise l'evenement changement d'index de la listbox 
                    ' num_chang1 is the row chosen in a list handler and must lie within the
                    ' list's rows for Items.Item to accept it.
                    latitudelist1.Items.Item(num_chang1) = latitudedec.Text ' on remplace l'ancien vertex normal par le nouveau
                    longitudelist1.Items.Item(num_chang1) = longitudedec.Text ' on remplace l'ancien vertex normal par le nouveau

                    ' Same derivation as on append, recomputed from the new decimal values so all
                    ' three notations agree.
                    latitudedeg.Text = Math.Floor((Convert.ToDecimal(latitudedec.Text)))
                    longitudedeg.Text = Math.Floor((Convert.ToDecimal(longitudedec.Text)))
                    latitudeminutedec.Text = (latitudedec.Text - latitudedeg.Text) * 60
                    longitudeminutedec.Text = (longitudedec.Text - longitudedeg.Text) * 60
                    latitudeminute.Text = Math.Floor((Convert.ToDecimal(latitudeminutedec.Text)))
                    longitudeminute.Text = Math.Floor((Convert.ToDecimal(longitudeminutedec.Text)))
                    latitudeseconde.Text = (latitudeminutedec.Text - latitudeminute.Text) * 60
                    longitudeseconde.Text = (longitudeminutedec.Text - longitudeminute.Text) * 60

                    latitudelist2.Items.Item(num_chang1) = latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'"
                    longitudelist2.Items.Item(num_chang1) = longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'"
                    latitudelist3.Items.Item(num_chang1) = latitudedeg.Text & "' " & latitudeminutedec.Text
                    longitudelist3.Items.Item(num_chang1) = longitudedeg.Text & "' " & longitudeminutedec.Text
                    distancelist.Items.Item(num_chang1) = distgps.Text
                    ' Clearing every list ends the edit with no row highlighted.
                    latitudelist1.ClearSelected()
                    longitudelist1.ClearSelected()
                    latitudelist2.ClearSelected()
                    longitudelist2.ClearSelected()
                    latitudelist3.ClearSelected()
                    longitudelist3.ClearSelected()
                    distancelist.ClearSelected()
                    ' These are shown again after the ClearSelected calls. Clearing latitudelist1
                    ' raises its handler, and that handler hides two radio buttons outside the
                    ' suppression1 check.
                    RadioButton1.Visible = True
                    RadioButton2.Visible = True
                    RadioButton3.Visible = True

                    ' The same (zone, index) slot is overwritten, so the tables keep the same
                    ' number of points.
                    latitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(latitudedec.Text))
                    longitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(longitudedec.Text))
                    distance_gps_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (1000 * (Convert.ToSingle(distgps.Text)))
                    ' This reset must come after the ClearSelected calls above. Each list handler
                    ' sets modif1 to 1 before it tests suppression1, so without it the next
                    ' click would still replace a point instead of appending one.
                    modif1 = 0
                End If
                ' Set on both the append and replace paths, so list handlers react to user
                ' selections again once the button is done.
                suppression1 = 0 'lance l'evenement changement d'index de la listbox

                ' Shown 1-based. After an append num_chang1 is the new point's index, so this
                ' shows its number.
                Label13.Text = num_chang1 + 1 'ecriture du n° lors de la saisie et non lors du survol par la sourie.
                ' Shows the row count from distancelist, the same list the index is taken from.
                PointTotalLabel.Text = distancelist.Items.Count

                ' Stores for the zone the highest appended index, not the count: with three
                ' appended points it holds 2.
                num_chang1_tab(Convert.ToInt32(numeroZR.Value)) = num_chang1max
            End If
        End If

        ' Degrees-minutes-seconds entry: only the seconds fields get the dot-to-comma replacement
        ' here.
        If type_coord = 2 Then 'degré minutes secondes
            longitudeseconde.Text = Replace(longitudeseconde.Text, ".", ",")
            latitudeseconde.Text = Replace(latitudeseconde.Text, ".", ",")
            ' All six coordinate fields and the distance must be numeric, or nothing happens.
            If IsNumeric(latitudedeg.Text) And IsNumeric(longitudedeg.Text) And IsNumeric(longitudeminute.Text) And IsNumeric(latitudeminute.Text) And
                    IsNumeric(longitudeseconde.Text) And IsNumeric(latitudeseconde.Text) And
                        IsNumeric(distgps.Text) = True Then
                If modif1 = 0 Then


                    If num_chang1max < 99 Then

                        ' The DMS rows are taken straight from the typed fields, before the
                        ' decimal value exists.
                        latitudelist2.Items.Add(latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'")
                        longitudelist2.Items.Add(longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'")

                        ' Worked example: 45° 45' 45'' gives 45 + 45/60 + 45/3600 = 45 + 0,75 +
                        ' 0,0125 = 45,7625. The divisions make the operands numeric, so + adds
                        ' instead of joining strings.
                        latitudedec.Text = (latitudedeg.Text) + (latitudeminute.Text) / 60 + (latitudeseconde.Text) / 3600
                        longitudedec.Text = (longitudedeg.Text) + (longitudeminute.Text) / 60 + (longitudeseconde.Text) / 3600
                        ' Decimal minutes come back from the decimal value: (45,7625 − 45) × 60 =
                        ' 45,75. The minute and second fields keep their typed values.
                        latitudeminutedec.Text = (latitudedec.Text - latitudedeg.Text) * 60
                        longitudeminutedec.Text = (longitudedec.Text - longitudedeg.Text) * 60

                        latitudelist1.Items.Add(latitudedec.Text)
                        longitudelist1.Items.Add(longitudedec.Text)
                        latitudelist3.Items.Add(latitudedeg.Text & "' " & latitudeminutedec.Text)
                        longitudelist3.Items.Add(longitudedeg.Text & "' " & longitudeminutedec.Text)
                        distancelist.Items.Add(distgps.Text)
                        ' Index of the new row, used for the table slot and num_chang1max as in
                        ' the decimal branch.
                        num_chang1 = distancelist.Items.Count - 1
                        If (num_chang1) > num_chang1max Then
                            num_chang1max = num_chang1
                        End If

                        ' Same (zone, index) storage as decimal entry, with the distance scaled by
                        ' 1000.
                        latitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(latitudedec.Text))
                        longitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(longitudedec.Text))
                        distance_gps_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (1000 * (Convert.ToSingle(distgps.Text)))
                    End If
                Else
                    ' The replace path rewrites the DMS row from the typed fields, then the
                    ' decimal row from it, then the decimal-minute row. Each step needs the field
                    ' computed in the one before.
                    suppression1 = 1
                    latitudelist2.Items.Item(num_chang1) = latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'"
                    longitudelist2.Items.Item(num_chang1) = longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'"
                    latitudedec.Text = (latitudedeg.Text) + (latitudeminute.Text) / 60 + (latitudeseconde.Text) / 3600
                    longitudedec.Text = (longitudedeg.Text) + (longitudeminute.Text) / 60 + (longitudeseconde.Text) / 3600
                    latitudeminutedec.Text = (latitudedec.Text - latitudedeg.Text) * 60
                    longitudeminutedec.Text = (longitudedec.Text - longitudedeg.Text) * 60
                    latitudelist1.Items.Item(num_chang1) = latitudedec.Text
                    longitudelist1.Items.Item(num_chang1) = longitudedec.Text

                    latitudelist3.Items.Item(num_chang1) = latitudedeg.Text & "' " & latitudeminutedec.Text
                    longitudelist3.Items.Item(num_chang1) = longitudedeg.Text & "' " & longitudeminutedec.Text
                    distancelist.Items.Item(num_chang1) = distgps.Text
                    latitudelist1.ClearSelected()
                    longitudelist1.ClearSelected()
                    latitudelist2.ClearSelected()
                    longitudelist2.ClearSelected()
                    latitudelist3.ClearSelected()
                    longitudelist3.ClearSelected()
                    distancelist.ClearSelected()
                    RadioButton1.Visible = True
                    RadioButton2.Visible = True
                    RadioButton3.Visible = True
                    ' The tables receive the recomputed decimal value, not the typed DMS parts.
                    latitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(latitudedec.Text))
                    longitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(longitudedec.Text))
                    distance_gps_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (1000 * (Convert.ToSingle(distgps.Text)))
                    modif1 = 0
                End If
                suppression1 = 0
                ' Shows the 1-based number of the point just added or replaced.
                Label13.Text = num_chang1 + 1
                PointTotalLabel.Text = distancelist.Items.Count
                num_chang1_tab(Convert.ToInt32(numeroZR.Value)) = num_chang1max

            End If
        End If
        ' Degrees and decimal minutes entry: only the decimal-minute fields get the dot-to-comma
        ' replacement.
        If type_coord = 3 Then 'degré minutes décimales

            longitudeminutedec.Text = Replace(longitudeminutedec.Text, ".", ",")
            latitudeminutedec.Text = Replace(latitudeminutedec.Text, ".", ",")
            If IsNumeric(latitudedeg.Text) And IsNumeric(longitudedeg.Text) And IsNumeric(longitudeminutedec.Text) And IsNumeric(latitudeminutedec.Text) And
               IsNumeric(distgps.Text) = True Then
                If modif1 = 0 Then


                    If num_chang1max < 99 Then

                        latitudelist3.Items.Add(latitudedeg.Text & "' " & latitudeminutedec.Text)
                        longitudelist3.Items.Add(longitudedeg.Text & "' " & longitudeminutedec.Text)
                        ' Worked example: 45 and 45,75 give 45 + 45,75/60 = 45,7625, then minutes
                        ' = Floor(45,75) = 45 and seconds = 0,75 × 60 = 45.
                        latitudedec.Text = (latitudedeg.Text) + (latitudeminutedec.Text) / 60
                        longitudedec.Text = (longitudedeg.Text) + (longitudeminutedec.Text) / 60

                        latitudeminute.Text = Math.Floor((Convert.ToDecimal(latitudeminutedec.Text)))
                        longitudeminute.Text = Math.Floor((Convert.ToDecimal(longitudeminutedec.Text)))
                        latitudeseconde.Text = (latitudeminutedec.Text - latitudeminute.Text) * 60
                        longitudeseconde.Text = (longitudeminutedec.Text - longitudeminute.Text) * 60
                        latitudelist1.Items.Add(latitudedec.Text)
                        longitudelist1.Items.Add(longitudedec.Text)
                        latitudelist2.Items.Add(latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'")
                        longitudelist2.Items.Add(longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'")
                        distancelist.Items.Add(distgps.Text)
                        ' Index of the new row, the same as in the other two branches.
                        num_chang1 = distancelist.Items.Count - 1
                        If (num_chang1) > num_chang1max Then
                            num_chang1max = num_chang1
                        End If

                        ' Same table storage as the other notations, with the decimal value as the
                        ' stored coordinate.
                        latitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(latitudedec.Text))
                        longitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(longitudedec.Text))
                        distance_gps_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (1000 * (Convert.ToSingle(distgps.Text)))
                    End If
                Else
                    ' The replace path starts from the decimal-minute row, then derives the
                    ' decimal row and the DMS row from the typed degrees and decimal minutes.
                    suppression1 = 1
                    latitudelist3.Items.Item(num_chang1) = latitudedeg.Text & "' " & latitudeminutedec.Text
                    longitudelist3.Items.Item(num_chang1) = longitudedeg.Text & "' " & longitudeminutedec.Text
                    latitudedec.Text = (latitudedeg.Text) + (latitudeminutedec.Text) / 60
                    longitudedec.Text = (longitudedeg.Text) + (longitudeminutedec.Text) / 60

                    latitudeminute.Text = Math.Floor((Convert.ToDecimal(latitudeminutedec.Text)))
                    longitudeminute.Text = Math.Floor((Convert.ToDecimal(longitudeminutedec.Text)))
                    latitudeseconde.Text = (latitudeminutedec.Text - latitudeminute.Text) * 60
                    longitudeseconde.Text = (longitudeminutedec.Text - longitudeminute.Text) * 60

                    latitudelist1.Items.Item(num_chang1) = latitudedec.Text
                    longitudelist1.Items.Item(num_chang1) = longitudedec.Text

                    latitudelist2.Items.Item(num_chang1) = latitudedeg.Text & "' " & latitudeminute.Text & "' " & latitudeseconde.Text & "'"
                    longitudelist2.Items.Item(num_chang1) = longitudedeg.Text & "' " & longitudeminute.Text & "' " & longitudeseconde.Text & "'"
                    distancelist.Items.Item(num_chang1) = distgps.Text
                    latitudelist1.ClearSelected()
                    longitudelist1.ClearSelected()
                    latitudelist2.ClearSelected()
                    longitudelist2.ClearSelected()
                    latitudelist3.ClearSelected()
                    longitudelist3.ClearSelected()
                    distancelist.ClearSelected()
                    RadioButton1.Visible = True
                    RadioButton2.Visible = True
                    RadioButton3.Visible = True
                    ' Overwrites the edited slot for this zone with the recomputed decimal
                    ' coordinates and the scaled distance.
                    latitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(latitudedec.Text))
                    longitude_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (Convert.ToSingle(longitudedec.Text))
                    distance_gps_tab(Convert.ToInt32(numeroZR.Value), num_chang1) = (1000 * (Convert.ToSingle(distgps.Text)))
                    modif1 = 0


                End If

                suppression1 = 0

                Label13.Text = num_chang1 + 1
                PointTotalLabel.Text = distancelist.Items.Count
                ' Same per-zone record of the highest appended index as in the other branches.
                num_chang1_tab(Convert.ToInt32(numeroZR.Value)) = num_chang1max


            End If

        End If


    End Sub

    ''' <summary>
    ''' Runs when a row is picked in latitudelist1, and also when another list handler sets its
    ''' SelectedIndex. It is the only handler that loads a row into the edit fields, so picking in
    ''' any list ends up here. modif1 is set even while suppression1 blocks the rest.
    ''' </summary>
    Private Sub latitudelist1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles latitudelist1.SelectedIndexChanged
        modif1 = 1
        ' The checked axis button stays visible and the other two are hidden, so the axis cannot
        ' be switched while a row is under edit; Button2 shows them again.
        If RadioButton1.Checked = True Then 'c est le vol normal de la piste
            RadioButton2.Visible = False
            RadioButton3.Visible = False
        End If
        If RadioButton2.Checked = True Then 'c est l'axe déhistoire gauche de la piste
            RadioButton1.Visible = False
            RadioButton3.Visible = False
        End If
        If RadioButton3.Checked = True Then 'c est l'axe déhistoire droit de la piste
            RadioButton1.Visible = False
            RadioButton2.Visible = False
        End If

        ' suppression1 is a Byte; False converts to 0, so any nonzero value skips the block.
        If suppression1 = False Then
            ' SelectedIndex is -1 when the selection was cleared; Label13 then shows 0 and the
            ' fields keep their contents.
            num_chang1 = latitudelist1.SelectedIndex
            Label13.Text = num_chang1 + 1
            If num_chang1 <> -1 Then
                ' Setting these indexes raises the other lists' handlers in turn, and each of them
                ' aligns the lists and num_point on the same row.
                distancelist.SelectedIndex = num_chang1
                longitudelist1.SelectedIndex = num_chang1
                latitudelist2.SelectedIndex = num_chang1
                longitudelist2.SelectedIndex = num_chang1
                latitudelist3.SelectedIndex = num_chang1
                longitudelist3.SelectedIndex = num_chang1
                ' Only the decimal rows are read back. The other notations are rebuilt from them
                ' with the same Floor and × 60 steps as in Button2, so the three shown notations
                ' match the stored decimal row.
                latitudedec.Text = latitudelist1.Items.Item(num_chang1)
                longitudedec.Text = longitudelist1.Items.Item(num_chang1)


                latitudedeg.Text = Math.Floor((Convert.ToDecimal(latitudedec.Text)))
                longitudedeg.Text = Math.Floor((Convert.ToDecimal(longitudedec.Text)))
                latitudeminutedec.Text = (latitudedec.Text - latitudedeg.Text) * 60
                longitudeminutedec.Text = (longitudedec.Text - longitudedeg.Text) * 60
                latitudeminute.Text = Math.Floor((Convert.ToDecimal(latitudeminutedec.Text)))
                longitudeminute.Text = Math.Floor((Convert.ToDecimal(longitudeminutedec.Text)))
                latitudeseconde.Text = (latitudeminutedec.Text - latitudeminute.Text) * 60
                longitudeseconde.Text = (longitudeminutedec.Text - longitudeminute.Text) * 60
                ' The distance is reloaded as stored in the list, in kilometres-style text and not
                ' the ×1000 table value.
                distgps.Text = distancelist.Items.Item(num_chang1)
                ' Focus goes to the list, then to the decimal latitude field ready for typing.
                latitudelist1.Focus()
                latitudedec.Select()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Aligns all lists and num_point on the row picked in longitudelist1. Setting
    ''' latitudelist1.SelectedIndex runs its handler, which loads the fields and moves focus. This
    ''' handler's own Focus and Select run after it, so focus ends on longitudedec.
    ''' </summary>
    Private Sub longitudelist1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles longitudelist1.SelectedIndexChanged

        modif1 = 1
        ' There is no -1 check here: a cleared selection propagates as -1 and clears the selection
        ' in the other lists too.
        If suppression1 = False Then
            num_chang1 = longitudelist1.SelectedIndex
            Label13.Text = num_chang1 + 1
            latitudelist1.SelectedIndex = num_chang1
            distancelist.SelectedIndex = num_chang1
            latitudelist2.SelectedIndex = num_chang1
            longitudelist2.SelectedIndex = num_chang1
            latitudelist3.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            ' num_point follows the same row index, so it must hold as many items as the
            ' coordinate lists.
            num_point.SelectedIndex = num_chang1
            longitudelist1.Focus()
            longitudedec.Select()
        End If
    End Sub

    ''' <summary>
    ''' Picking a distance row synchronises every list through the same chain. The final Select puts
    ''' the caret in distgps, overriding the focus set by latitudelist1's handler.
    ''' </summary>
    Private Sub distancelist_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles distancelist.SelectedIndexChanged

        modif1 = 1
        If suppression1 = False Then
            num_chang1 = distancelist.SelectedIndex
            Label13.Text = num_chang1 + 1
            latitudelist1.SelectedIndex = num_chang1
            longitudelist1.SelectedIndex = num_chang1
            latitudelist2.SelectedIndex = num_chang1
            longitudelist2.SelectedIndex = num_chang1
            latitudelist3.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            num_point.SelectedIndex = num_chang1
            distancelist.Focus()
            distgps.Select()
        End If
    End Sub

    ''' <summary>
    ''' Same synchronisation for a pick in the DMS latitude list, ending with the caret in
    ''' latitudedeg.
    ''' </summary>
    Private Sub latitudelist2_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles latitudelist2.SelectedIndexChanged

        modif1 = 1
        If suppression1 = False Then
            num_chang1 = latitudelist2.SelectedIndex
            Label13.Text = num_chang1 + 1
            distancelist.SelectedIndex = num_chang1
            latitudelist1.SelectedIndex = num_chang1
            longitudelist1.SelectedIndex = num_chang1
            longitudelist2.SelectedIndex = num_chang1
            latitudelist3.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            num_point.SelectedIndex = num_chang1
            latitudelist2.Focus()
            latitudedeg.Select()
        End If
    End Sub

    ''' <summary>
    ''' Same synchronisation for a pick in the DMS longitude list, ending with the caret in
    ''' longitudedeg.
    ''' </summary>
    Private Sub longitudelist2_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles longitudelist2.SelectedIndexChanged

        modif1 = 1
        If suppression1 = False Then
            num_chang1 = longitudelist2.SelectedIndex
            Label13.Text = num_chang1 + 1
            distancelist.SelectedIndex = num_chang1
            latitudelist1.SelectedIndex = num_chang1
            longitudelist1.SelectedIndex = num_chang1
            latitudelist2.SelectedIndex = num_chang1
            latitudelist3.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            num_point.SelectedIndex = num_chang1
            longitudelist2.Focus()
            longitudedeg.Select()
        End If
    End Sub

    ''' <summary>
    ''' Same synchronisation for a pick in the decimal-minute latitude list, ending with the caret
    ''' in latitudedeg, where both DMS and decimal-minute entry start.
    ''' </summary>
    Private Sub latitudelist3_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles latitudelist3.SelectedIndexChanged

        modif1 = 1
        If suppression1 = False Then
            num_chang1 = latitudelist3.SelectedIndex
            Label13.Text = num_chang1 + 1
            distancelist.SelectedIndex = num_chang1
            latitudelist1.SelectedIndex = num_chang1
            longitudelist1.SelectedIndex = num_chang1
            latitudelist2.SelectedIndex = num_chang1
            longitudelist2.SelectedIndex = num_chang1
            longitudelist3.SelectedIndex = num_chang1
            num_point.SelectedIndex = num_chang1
            latitudelist3.Focus()
            latitudedeg.Select()
        End If
    End Sub


End Class
