' Routes messages posted by the WebView2 page to the form's actions and pushes state back to the
' page as JavaScript calls. A message starting with "{" is parsed as a JSON object keyed by
' "action". Any other message is tested first against prefixes whose argument follows the colon,
' and then against exact command texts. Replies go through WebExecute, which moves the call to the
' UI thread and drops the script when the view is missing, disposed or not yet initialised.
' JsString escapes text placed inside double-quoted JavaScript literals. The Action wrappers call
' the existing open, send and reset routines, and the open and read wrappers then refresh the
' page's lists.
Imports System.IO
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Web.Script.Serialization

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    '-------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------------------------------------------------
    Private Sub WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)

        'Messages envoyés depuis JavaScript vers le VB
        Dim message As String

        message = e.TryGetWebMessageAsString()

        If String.IsNullOrWhiteSpace(message) Then
            Exit Sub
        End If

        ' Trimming lets prefix and exact matches ignore surrounding whitespace, so " show-map "
        ' still matches "show-map".
        message = message.Trim()

        ' Every path through the JSON branch ends at the Exit Sub below, so a JSON message never
        ' reaches the prefix or command tests.
        If message.StartsWith("{") Then
            Try
                Dim serializer As New JavaScriptSerializer()
                Dim data As Dictionary(Of String, Object)

                data = serializer.Deserialize(Of Dictionary(Of String, Object))(message)

                ' An object without an "action" key is ignored silently, with nothing reported to
                ' the page.
                If data Is Nothing OrElse Not data.ContainsKey("action") Then
                    Exit Sub
                End If

                Select Case Convert.ToString(data("action"))

                    Case "moyennes-updated"
                        If data.ContainsKey("payload") Then
                            ' Deserializing into a Dictionary leaves the payload as untyped lists
                            ' and dictionaries, so it is serialized back to JSON and deserialized
                            ' again into the typed list, which maps fields onto item properties by
                            ' name.
                            Dim payloadJson As String = serializer.Serialize(data("payload"))
                            Dim items As List(Of MoyenneWebItem) = serializer.Deserialize(Of List(Of MoyenneWebItem))(payloadJson)
                            ActionMoyennesUpdated(items)
                        End If

                    Case "recos-updated"
                        If data.ContainsKey("payload") Then
                            Dim payloadJson As String = serializer.Serialize(data("payload"))
                            Dim items As List(Of RecoWebItem) = serializer.Deserialize(Of List(Of RecoWebItem))(payloadJson)
                            ActionRecosUpdated(items)
                        End If

                    ' Same effect as the plain "firmware-program-pic" command further down.
                    Case "firmware-program-pic"
                        If bootloader IsNot Nothing Then
                            bootloader.ProgramPic()
                        End If

                    Case Else
                        Try
                            ' An unknown action is reported in the programmer status area;
                            ' JsString keeps any quote in the action name from closing the
                            ' script's string literal.
                            WebExecute("appendProgrammerStatusFromVB(""Message JSON non traite : " & JsString(Convert.ToString(data("action"))) & """);")
                        Catch
                        End Try

                End Select

            Catch ex As Exception
                ' Any exception in this branch shows a message box, whether it comes from parsing
                ' or from the handlers called above.
                MessageBox.Show("Erreur message WebView JSON : " & ex.Message, "Erreur WebView", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            Exit Sub
        End If


        ' Prefix tests run in this order and each one exits after handling, so at most one handler
        ' runs per message.
        If message.StartsWith("connect:") Then
            Dim portSelectionne As String = message.Substring("connect:".Length).Trim()
            ActionConnecterDRATETIA(portSelectionne)
            Exit Sub
        End If

        ' This is a prefix match, so any message that merely begins with "disconnect" also
        ' disconnects.
        If message.StartsWith("disconnect") Then
            ActionDeconnecterDRATETIA()
            Exit Sub
        End If

        If message.StartsWith("zr-changed:") Then
            Dim valeurZr As String = message.Substring("zr-changed:".Length).Trim()
            ActionChangerZR(valeurZr)
            Exit Sub
        End If

        If message.StartsWith("reco-selected:") Then
            Dim v As String = message.Substring("reco-selected:".Length).Trim()
            Dim idx As Integer
            ' A non-numeric index is ignored silently.
            If Integer.TryParse(v, idx) Then
                ActionRecoSelectionneeDepuisWeb(idx)
            End If
            Exit Sub
        End If

        If message.StartsWith("reco-deleted:") Then
            ' The expected form is "reco-deleted:<listIndex>:<globalIndex>", so
            ' "reco-deleted:3:17" gives listIndex 3 and globalIndex 17; parts after the second are
            ' ignored, and fewer than two parts or a non-integer part does nothing.
            Dim v As String = message.Substring("reco-deleted:".Length)
            Dim parts() As String = v.Split(":"c)

            Dim listIndex As Integer
            Dim globalIndex As Integer

            If parts.Length >= 2 AndAlso
           Integer.TryParse(parts(0).Trim(), listIndex) AndAlso
           Integer.TryParse(parts(1).Trim(), globalIndex) Then

                ActionRecoSupprimeeDepuisWeb(listIndex, globalIndex)
            End If

            Exit Sub
        End If

        If message.StartsWith("com-changed:") Then
            Dim portModifie As String = message.Substring("com-changed:".Length).Trim()
            ActionChangerPortCom(portModifie)
            Exit Sub
        End If

        If message.StartsWith("lang:") Then
            ' The language code is stored lowercased and not validated, so "lang: FR" stores "fr".
            langueLogiciel = message.Substring("lang:".Length).Trim().ToLower()
            Exit Sub
        End If

        ' These cases compare the whole trimmed message exactly and case-sensitively.
        Select Case message

            Case "show-map"
                AfficherCarteZR("map")

            Case "hide-map"
                MasquerCarteZR()

            Case "map-plan"
                ModeCartePlan()

            Case "map-satellite"
                ModeCarteSatellite()

            Case "map-hybrid"
                ModeCarteHybride()

            Case "map-osm"
                ModeCarteOSM()

            Case "open-combined-recos"
                ActionOuvrirFichierCombine()

            Case "save-combined-recos"
                ' Reuses the save button's click handler with no sender.
                enregistrer_Click(Nothing, EventArgs.Empty)

            Case "save-all-recos"
                enregistrer_toutes_zr()

            Case "clear-all-recos"
                vider_toutes_zr()

            Case "open-recos-dist-only"
                ActionOuvrirDistancesSeules()

            Case "open-average-file"
                ActionOuvrirMoyennes()


            Case "send-combined-recos"
                ActionEnvoyerFichierCombine()

            Case "send-recos-dist-only"
                ActionEnvoyerDistancesSeules()

            Case "send-average-file"
                ActionEnvoyerMoyennes()

            Case "reset-averages"
                ActionRazMoyennes()

            Case "reset-averages-send"
                ActionRazMoyennesEtEnvoi()

            Case "read-combined-recos"
                ActionLireFichierCombine()

            Case "reset-fast"
                ActionRazRapide()

            Case "reset-full"
                ActionRazTotale()

            Case "reset-gps"
                ActionRazPoints()

            Case "send-texts"
                ActionEnvoiTextes()

            Case "firmware-open-cry"
                If bootloader IsNot Nothing Then
                    bootloader.OpenCryFile()
                End If

            Case "firmware-capture-target"
                ' Tells the page the connection is off, passing the current port text, before the
                ' bootloader capture starts.
                EnvoyerEtatConnexionVersWebView(False, com.Text)
                If bootloader IsNot Nothing Then
                    bootloader.CaptureTarget()
                End If

            Case "firmware-reset-target"
                If bootloader IsNot Nothing Then
                    bootloader.ResetTarget()
                End If

            Case "firmware-stop-capture"
                If bootloader IsNot Nothing Then
                    bootloader.StopCapture()
                End If

            Case "firmware-program-pic"
                If bootloader IsNot Nothing Then
                    bootloader.ProgramPic()
                End If

            Case "firmware-erase-all"
                If bootloader IsNot Nothing Then
                    bootloader.EraseAll()
                End If

            Case "firmware-erase-data"
                If bootloader IsNot Nothing Then
                    bootloader.EraseData()
                End If

            Case "firmware-erase-program"
                If bootloader IsNot Nothing Then
                    bootloader.EraseProgram()
                End If

            ' Accepted with no action, so it does not fall through to the "not handled" report.
            Case "firmware-clear-displays"

            Case Else
                Try
                    ' An unrecognised plain message is echoed in the programmer status area; an
                    ' error while sending it is swallowed.
                    WebExecute("appendProgrammerStatusFromVB(""Message WebView non traite : " & JsString(message) & """);")
                Catch
                End Try

        End Select

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Base processing runs first, so normal window handling is unchanged.
        MyBase.WndProc(m)

        ' WM_DEVICECHANGE
        If m.Msg = &H219 AndAlso webDratetia IsNot Nothing Then
            ' The port list is re-sent on every device-change notification, not only those about
            ' serial ports.
            EnvoyerPortsComVersWebView()
        End If

    End Sub

    '--------------------------------------------------------------------------------------------------------------------------------------

    Private Sub EnvoyerMoyennesVersWebView()
        ' Nothing is sent before the WebView2 core has initialised.
        If webDratetia Is Nothing OrElse webDratetia.CoreWebView2 Is Nothing Then
            Exit Sub
        End If

        ' The zone is clamped to 1..60 so the table index stays in range; for example 0 becomes 1
        ' and 75 becomes 60.
        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
        If zr < 1 Then zr = 1
        If zr > 60 Then zr = 60

        Dim nbMoyennes As Integer = nb_moy_tab(zr)
        If nbMoyennes < 0 Then nbMoyennes = 0
        ' The count is clamped to 0..70, so columns 0 to 69 at most are read.
        If nbMoyennes > 70 Then nbMoyennes = 70

        Dim sb As New Text.StringBuilder()
        sb.Append("[")

        For i As Integer = 0 To nbMoyennes - 1
            If i > 0 Then
                sb.Append(",")
            End If

            ' Tables hold integers scaled by 1000 and 100: a distance of 12345 is shown as
            ' "12.345" and an average of 4250 as "42.50".
            Dim dist As Double = distance_tab(zr, i) / 1000.0
            Dim moyenne As Double = moyenne_tab(zr, i) / 100.0

            sb.Append("{")
            ' Builds entries such as {"changement":1,"dist":"10.000","moyenne":"30.00"}; "dist"
            ' and "moyenne" are strings, and the invariant culture keeps a dot as the decimal
            ' separator whatever the system locale.
            sb.Append("""changement"":").Append((i + 1).ToString(Globalization.CultureInfo.InvariantCulture)).Append(",")
            sb.Append("""dist"":""").Append(dist.ToString("0.000", Globalization.CultureInfo.InvariantCulture)).Append(""",")
            sb.Append("""moyenne"":""").Append(moyenne.ToString("0.00", Globalization.CultureInfo.InvariantCulture)).Append("""")
            sb.Append("}")
        Next

        sb.Append("]")

        ' The JSON array is inserted directly as the function argument, so it needs no string
        ' escaping.
        Dim script As String = "setMoyennesFromVB(" & sb.ToString() & ");"
        WebExecute(script)
    End Sub

    Private Function JsString(value As String) As String
        If value Is Nothing Then
            value = ""
        End If

        ' Backslashes are escaped first so the ones added for quotes are not doubled again; CRLF
        ' is replaced before lone CR and LF so a Windows line break becomes one "\n", not two.
        ' Single quotes are left as they are.
        Return value _
            .Replace("\", "\\") _
            .Replace("""", "\""") _
            .Replace(vbCrLf, "\n") _
            .Replace(vbCr, "\n") _
            .Replace(vbLf, "\n")
    End Function

    Private Sub WebExecute(ByVal script As String)
        Try
            If webDratetia Is Nothing Then
                Exit Sub
            End If

            If webDratetia.IsDisposed Then
                Exit Sub
            End If

            ' Off the UI thread the call re-enters itself through BeginInvoke before CoreWebView2,
            ' which may only be read on the UI thread, so the checks run again there. The script
            ' runs fire-and-forget and its result is never awaited.
            If webDratetia.InvokeRequired Then
                webDratetia.BeginInvoke(Sub()
                                         WebExecute(script)
                                     End Sub)
                Exit Sub
            End If

            ' CoreWebView2 stays Nothing until initialisation finishes; a script sent before then
            ' is dropped, not queued.
            If webDratetia.CoreWebView2 Is Nothing Then
                Exit Sub
            End If

            webDratetia.ExecuteScriptAsync(script)
        Catch
            ' WebView2 peut refuser l'exécution pendant navigation / dispose
        End Try
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------------------

    Private Sub ActionOuvrirFichierCombine()
        ouvrir_fichier_combine()
        ' Each open or read action refreshes the page's recommendation list from the data just
        ' loaded.
        EnvoyerRecosVersWebView()
    End Sub

    Private Sub ActionOuvrirDistancesSeules()
        ouvrir_dist_seules()
        EnvoyerRecosVersWebView()
    End Sub


    Private Sub ActionOuvrirMoyennes()
        ouvrir_moyennes()
        ' Averages are pushed to the page after loading, for the zone currently selected in
        ' numeroZR.
        EnvoyerMoyennesVersWebView()
    End Sub

    Private Sub ActionEnvoyerFichierCombine()
        envoi_fichier_combine()
    End Sub

    Private Sub ActionEnvoyerDistancesSeules()
        envoi_dist_seules()
    End Sub

    Private Sub ActionEnvoyerMoyennes()
        ' Both flags are False here, whereas the reset-and-send path passes True for both.
        envoi_moyennes(False, False)
    End Sub

    Private Sub RazMoyennesTables()
        ' Rows are limited to 60 and to the smallest first-dimension bound of the three tables;
        ' columns are limited to 69 and to the smaller second bound. Row 0 is never touched.
        Dim nbTableLignes As Integer = Math.Min(60, Math.Min(distance_tab.GetUpperBound(0), moyenne_tab.GetUpperBound(0)))
        nbTableLignes = Math.Min(nbTableLignes, nb_moy_tab.GetUpperBound(0))
        Dim nbTableColonnes As Integer = Math.Min(69, Math.Min(distance_tab.GetUpperBound(1), moyenne_tab.GetUpperBound(1)))

        For z As Integer = 1 To nbTableLignes
            For i As Integer = 0 To nbTableColonnes
                distance_tab(z, i) = 0
                moyenne_tab(z, i) = 0
            Next

            ' After clearing, each zone keeps one entry, distance 10000 and average 3000, which
            ' the page shows as "10.000" and "30.00".
            distance_tab(z, 0) = 10000
            moyenne_tab(z, 0) = 3000

            nb_moy_tab(z) = 1
            ' Each reset zone is flagged in moyenneZrAEnvoyer.
            moyenneZrAEnvoyer(z) = True
        Next
    End Sub

    Private Sub ActionRazMoyennes()
        RazMoyennesTables()

        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
        If zr < 1 Then zr = 1
        If zr > 60 Then zr = 60

        ' The form's lists for the current zone are rebuilt from the cleared tables before the
        ' page is updated.
        RechargerListesMoyennesDepuisTableaux(zr)
        EnvoyerMoyennesVersWebView()
        MessageBox.Show(Traduit("Moyennes réinitialisées."))
    End Sub

    Private Sub ActionRazMoyennesEtEnvoi()
        ' Empty port text counts as not connected, and the tables are then left untouched.
        If String.IsNullOrWhiteSpace(com.Text) Then
            MessageBox.Show(
                Traduit("Veuillez connecter l'DRATETIA avant de remettre les moyennes à zéro."),
                Traduit("Moyennes DRATETIA"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            Exit Sub
        End If

        RazMoyennesTables()

        Dim zr As Integer = Convert.ToInt32(numeroZR.Value)
        If zr < 1 Then zr = 1
        If zr > 60 Then zr = 60

        RechargerListesMoyennesDepuisTableaux(zr)
        EnvoyerMoyennesVersWebView()
        ' The tables are reset locally and shown on the page first, then sent with both flags
        ' True.
        envoi_moyennes(True, True)
    End Sub


    Private Sub ActionRazRapide()
        Mise_zero_rapide()
    End Sub

    Private Sub ActionRazTotale()
        Mise_zero_totale()
    End Sub

    Private Sub ActionRazPoints()
        Mise_zero_points()
    End Sub

    Private Sub ActionEnvoiTextes()
        envoi_textes()
    End Sub


    Private Sub ActionLireFichierCombine()
        ' The page's recommendation list is refreshed from what was read.
        lire_fichier_combine()
        EnvoyerRecosVersWebView()
    End Sub

End Class
