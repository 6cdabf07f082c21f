' Holds the form's serial-link routines for the DRATETIA, its send log, and the helpers that drive
' progress panels in the web view through JavaScript calls passed to WebExecute. Mise_zero_points
' and envoi_textes follow the same sequence: close and reopen SerialPort1 with both buffers
' discarded, send a three-letter command, require that exact command echoed before "ok", run the
' transfer, then close the port and restore button visibility in Finally. Progress for both goes
' WebProgressStart, then throttled updates, then WebProgressDone or WebProgressError.
' WebProgressStart and WebProgressUpdateThrottled share dernierRefreshProgress. The Bootloader_*
' handlers may run on another thread and re-post themselves onto the UI thread before calling
' WebExecute.
Imports System.Globalization
Imports System.IO.Ports
Imports System.Threading
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    ' Compteur de points utile pour le chargement des points GPS

    ' Journal d'envoi des points/recos

    Private Sub Mise_zero_points()
        ' bufferD receives the command echo, while bufferA accumulates everything read during
        ' erasing so the "sansgps" check after the loop can still see it.
        Dim bufferD As String = ""
        Dim bufferA As String = ""

        WebProgressStart(Traduit("Mise à zéro des points GPS"))
        Try
            ' Etablissement de la communication série

            If SerialPort1.IsOpen Then SerialPort1.Close()
            ' Closing and reopening starts a fresh session, and discarding both buffers drops
            ' stale bytes that ReadTo would otherwise take as part of the echo.
            SerialPort1.Open()

            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()
            Dim timeoutBegintime As Integer

            ' Demande de mise à zéro
            WebProgressStatus(Traduit("Demande de mise à zéro à l’DRATETIA..."))
            ' The device must answer "razok"; ReadTo strips the "ok" delimiter, so bufferD must
            ' equal exactly "raz". No answer within 5 s raises TimeoutException, which the first
            ' Catch handles.
            SerialPort1.Write("raz")
            SerialPort1.ReadTimeout = 5000
            bufferD = SerialPort1.ReadTo("ok")
            If bufferD <> "raz" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", bufferD))
            End If

            ' Mise à zéro des points DRATETIA + GPS
            timeoutBegintime = Environment.TickCount
            ' Polling replaces a blocking ReadTo because erasing lasts tens of seconds and the
            ' progress bar must keep moving. The loop stops on "ok" anywhere in the accumulated
            ' text, so a "sansgps" received before "ok" stays in bufferA.
            Do
                If SerialPort1.BytesToRead > 0 Then
                    ' On lit tout ce qui est dans le buffer, et on repart attendre.
                    bufferA &= SerialPort1.ReadExisting()
                End If

                ' 'ok' reçu : effacement terminé
                If bufferA.Contains("ok") Then Exit Do

                ' 2 min de timeout
                Dim elapsedSec As Integer = (Environment.TickCount - timeoutBegintime) \ 1000
                ' elapsedSec is truncated to whole seconds, so the timeout fires on the first pass
                ' reaching 121 s.
                If elapsedSec > 120 Then Throw New TimeoutException

                ' Scales time so that 40 s fills the bar: at 20 s, 20 * 60 \ 40 = 30. From 40 s on
                ' it stays at 60 while the loop may run on to 120 s.
                Dim pct As Integer = Math.Min(60, elapsedSec * 60 \ 40)
                WebProgressUpdateThrottled(pct, 60, pct, 60,
                    Traduit("Effacement des distances (DRATETIA) et des coordonnées (module GPS) : {0} s (environ 40 s)", elapsedSec))

                ' At 200 ms per pass the 80 ms throttle lets almost every update through.
                Thread.Sleep(200)
            Loop

            ' Réinitialisation de l'ensemble des tableaux
            For i = 1 To 60
                ' Tables are cleared only after the device has confirmed; rows 1 to 60 are reset,
                ' with num_chang1_tab set to -1 and the other tables to zero, while row 0 of each
                ' table is left as it was.
                num_chang1_tab(i) = -1
                For j = 0 To MAX_INDEX_AFFICHAGE_RECOS
                    distance_gps_tab(i, j) = 0
                    distance_gps_brut_tab(i, j) = 0
                    latitude_tab(i, j) = 0.0
                    longitude_tab(i, j) = 0.0
                    type_pt_tab(i, j) = 0
                Next
            Next

            ' point_tot is cleared before EnvoyerRecosVersWebView so the refreshed display is
            ' built from the emptied tables.
            point_tot = 0
            ' Les recommandations (et points GPS) sont effacés : on rafraîchit
            ' l’affichage, sinon la dernière carte/tableau n’est plus à jour.
            EnvoyerRecosVersWebView()

            ' Le GPS manquant (timeout) mais au moins l'DRATETIA est effacée
            If bufferA.Contains("sansgps") Then
                ' Distances are erased but GPS coordinates are not, so this case gets a warning
                ' box rather than an error box, while the panel still shows an error state.
                WebProgressError(Traduit("Distances effacées, mais le module GPS n’a pas répondu : coordonnées non effacées"))
                MessageBox.Show(Traduit("Les distances de l’DRATETIA sont effacées, mais le module GPS n’a pas répondu." & vbCrLf &
                    "Ses coordonnées ne sont pas effacées : vérifiez qu’il est branché et recommencez."),
                    Traduit("Mise à zéro des points GPS"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                WebProgressDone(Traduit("Mise à zéro des points GPS terminée"))
            End If

        Catch ex As TimeoutException
            ' Raised either by a 5 s ReadTo or by the 120 s erase limit; the device may still be
            ' waiting mid-command, hence the power-cycle advice.
            WebProgressError(Traduit("Timeout pendant la mise à zéro des points GPS"))
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf &
                "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf &
                Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."),
                Traduit("Erreur mise à zéro"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            ' Covers the unexpected echo, a failure to open the port and any other error.
            WebProgressError(Traduit("Erreur mise à zéro des points GPS : {0}", ex.Message))
            MessageBox.Show(Traduit("Erreur : {0}", ex.Message), Traduit("Erreur mise à zéro"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            ' Fermeture de la communication série
            Try
                ' Closing has its own Try so a failure here cannot replace the exception already
                ' reported or skip the button reset below.
                If SerialPort1.IsOpen Then SerialPort1.Close()
            Catch
            End Try

            ' Réactivation des boutons
            envoi.Visible = False
            ' Both serial operations end by hiding the three send buttons and showing GroupBox4.
            envoi_moy.Visible = False
            envoi_dist.Visible = False
            GroupBox4.Visible = True

        End Try

    End Sub

    ' Texte destiné au grand écran de l'DRATETIA : ’ devient ', œ devient oe,
    ' les accents sont ôtés et tout caractère hors ASCII imprimable devient '?'.
    Private Function TexteEcranDratetia(ByVal texte As String) As String

        ' ’ and œ are replaced first because Unicode decomposition does not turn them into a base
        ' letter plus accent.
        Dim base As String = texte.Replace("’", "'").Replace("œ", "oe")
        ' Décomposition canonique : chaque caractère accentué devient
        ' « lettre de base + accent combinant ». On ôte alors tous les signes
        ' combinants, de sorte que toute lettre accentuée ressort sans son accent.
        Dim d As String = base.Normalize(System.Text.NormalizationForm.FormD)
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In d
            ' Example: "é" decomposes into "e" plus a combining acute; the mark is skipped and "e"
            ' is kept.
            If CharUnicodeInfo.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
            ' Only space (0x20) through tilde (0x7E) pass, so each remaining character maps to
            ' exactly one ASCII byte later, e.g. "«" becomes "?".
            If c < " "c OrElse c > "~"c Then sb.Append("?"c) Else sb.Append(c)
        Next
        Return sb.ToString()

    End Function

    ' Construit l'image binaire telle qu'elle sera stockée dans la flash,
    ' à partir de textes_dratetia.txt embarqué dans l'exécutable :
    ' VERSION;n puis une ligne par texte, "numero;langue 1;langue 2;...".
    Private Function ConstruireImageTextes(ByRef info As String) As Byte()

        ' The whole embedded resource is read into memory before any parsing.
        Dim lignes As New List(Of String)
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim nomRessource As String = Nothing
        For Each nom As String In asm.GetManifestResourceNames()
            ' If several resource names end with textes_dratetia.txt, the last one listed is used.
            If nom.EndsWith("textes_dratetia.txt", StringComparison.OrdinalIgnoreCase) Then nomRessource = nom
        Next
        If nomRessource Is Nothing Then Throw New Exception("Les textes de l’DRATETIA ne sont pas dans ce programme (textes_dratetia.txt).")
        Using flux As System.IO.Stream = asm.GetManifestResourceStream(nomRessource)
            Using lecteur As New System.IO.StreamReader(flux, System.Text.Encoding.UTF8)
                While Not lecteur.EndOfStream
                    lignes.Add(lecteur.ReadLine())
                End While
            End Using
        End Using

        ' version -1 marks a missing VERSION line; nbLangues 0 means the first text line has not
        ' yet fixed the language count.
        Dim version As Integer = -1
        Dim nbLangues As Integer = 0
        Dim lignesTextes As New List(Of String())
        ' separes splits "number;rest", autreMot picks out each double-quoted field (which cannot
        ' contain a quote), and versionMot reads "VERSION;n" in any case.
        Dim separes As New System.Text.RegularExpressions.Regex("^\s*(\d+)\s*;(.*)$")
        Dim autreMot As New System.Text.RegularExpressions.Regex("""([^""]*)""")
        Dim versionMot As New System.Text.RegularExpressions.Regex("^\s*VERSION\s*;\s*(\d+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        For Each ligne As String In lignes
            ' Blank lines and lines starting with # are ignored.
            If ligne.Trim() = "" OrElse ligne.Trim().StartsWith("#") Then Continue For

            ' A VERSION line may appear anywhere; if there are several, the last one wins.
            Dim mv As System.Text.RegularExpressions.Match = versionMot.Match(ligne)
            If mv.Success Then
                version = CInt(mv.Groups(1).Value)
                Continue For
            End If

            Dim m As System.Text.RegularExpressions.Match = separes.Match(ligne)
            If Not m.Success Then Throw New Exception("Ligne non comprise dans textes_dratetia.txt :" & vbCrLf & ligne)
            Dim numero As Integer = CInt(m.Groups(1).Value)
            ' Text numbers must run 0, 1, 2… in file order because each text's position in
            ' lignesTextes becomes its index in the offset table.
            If numero <> lignesTextes.Count Then Throw New Exception("Texte n° " & numero.ToString() & " : les numéros doivent se suivre à partir de 0.")

            Dim mots As System.Text.RegularExpressions.MatchCollection = autreMot.Matches(m.Groups(2).Value)
            ' Only quoted fields count as languages, so 3;"Oui";"Yes" gives two. The first text
            ' fixes the count at 1 to 4, and every later text must match it.
            If nbLangues = 0 Then
                nbLangues = mots.Count
                If nbLangues < 1 OrElse nbLangues > 4 Then Throw New Exception("Texte n° 0 : " & nbLangues.ToString() & " langue(s), l’DRATETIA en accepte de 1 à 4.")
            ElseIf mots.Count <> nbLangues Then
                Throw New Exception("Texte n° " & numero.ToString() & " : " & mots.Count.ToString() & " langue(s) au lieu de " & nbLangues.ToString() & ".")
            End If

            ' Language 0 comes first in the file and is the reference width for the others.
            Dim textes(nbLangues - 1) As String
            For l As Integer = 0 To nbLangues - 1
                textes(l) = TexteEcranDratetia(mots(l).Groups(1).Value)
            Next
            lignesTextes.Add(textes)
        Next

        ' The version must fit in one byte because it is stored in header byte 3.
        If version < 0 OrElse version > 255 Then Throw New Exception("Ligne VERSION absente ou fausse dans textes_dratetia.txt.")
        Dim nbTextes As Integer = lignesTextes.Count
        If nbTextes = 0 Then Throw New Exception("Aucun texte dans textes_dratetia.txt.")

        ' Largeur max. de chaque texte = longueur du français ; les autres
        ' langues y sont ajustées (pas de découpage automatique)
        Dim decalages(nbTextes) As Integer
        ' decalages has nbTextes + 1 entries: the start offset of each text inside a language
        ' block, then the block length.
        Dim debut As Integer = 0
        For t As Integer = 0 To nbTextes - 1
            ' Each text takes the width of its language-0 form, measured after screen conversion;
            ' translations may not be longer and are padded with spaces to that width, which may
            ' not exceed 21.
            Dim w As Integer = lignesTextes(t)(0).Length
            For l As Integer = 1 To nbLangues - 1
                ' Lengths are measured after TexteEcranDratetia, so "œ" counts as two characters
                ' here.
                If lignesTextes(t)(l).Length > w Then Throw New Exception("Texte n° " & t.ToString() & " : la traduction est plus longue que le français." & vbCrLf & "Raccourcissez-la, ou, s’il y a de la place à droite à l’écran, ajoutez des espaces à la fin du français.")
            Next
            If w > 21 Then Throw New Exception("Texte n° " & t.ToString() & " trop long (" & w.ToString() & " caractères, 21 maxi).")
            For l As Integer = 0 To nbLangues - 1
                lignesTextes(t)(l) = lignesTextes(t)(l).PadRight(w)
            Next
            ' Each text uses w + 1 bytes: w characters, then a zero byte left by the array's
            ' initial value. Example: widths 5 and 3 give offsets 0 and 6 and a block length of
            ' 10.
            decalages(t) = debut
            debut += w + 1
        Next
        decalages(nbTextes) = debut

        ' The layout is a 16-byte header, then a table of nbTextes + 1 little-endian 16-bit
        ' offsets, then one block of debut bytes per language. Example: 2 texts, 2 languages,
        ' debut 10 gives 16 + 6 + 20 = 42, padded to 48.
        Dim taille As Integer = 16 + 2 * (nbTextes + 1) + nbLangues * debut
        ' The size is rounded up to a multiple of 16 because envoi_textes sends whole 16-byte
        ' packets; the 8192 limit is checked on this padded size.
        Dim taillePad As Integer = ((taille + 15) \ 16) * 16
        If taillePad > 8192 Then Throw New Exception("Textes trop longs pour la zone de l’DRATETIA (" & taille.ToString() & " octets, 8192 maxi).")

        Dim image(taillePad - 1) As Byte
        ' Header bytes 0 to 8 are "AVT", the version, the text count (low then high byte), the
        ' block length (low then high byte) and the language count; bytes 9 to 15 stay zero.
        image(0) = AscW("A"c) : image(1) = AscW("V"c) : image(2) = AscW("T"c) : image(3) = CByte(version)
        image(4) = CByte(nbTextes And 255) : image(5) = CByte((nbTextes >> 8) And 255)
        image(6) = CByte(debut And 255) : image(7) = CByte((debut >> 8) And 255)
        image(8) = CByte(nbLangues)
        For t As Integer = 0 To nbTextes
            image(16 + 2 * t) = CByte(decalages(t) And 255)
            image(17 + 2 * t) = CByte((decalages(t) >> 8) And 255)
        Next
        ' Text t in language l starts at pos + l * debut + decalages(t).
        Dim pos As Integer = 16 + 2 * (nbTextes + 1)
        For l As Integer = 0 To nbLangues - 1
            For t As Integer = 0 To nbTextes - 1
                ' Every character was already reduced to 0x20–0x7E, so ASCII encoding yields
                ' exactly one byte per character and the padded width holds.
                Dim octets As Byte() = System.Text.Encoding.ASCII.GetBytes(lignesTextes(t)(l))
                Array.Copy(octets, 0, image, pos + l * debut + decalages(t), octets.Length)
            Next
        Next

        ' info reports the unpadded size taille, not the padded length actually sent.
        info = Traduit("{0} textes, {1} langues, version {2}, {3} octets", nbTextes, nbLangues, version, taille)
        Return image

    End Function

    ' Charge les textes de l'DRATETIA depuis textes_dratetia.txt (fichier embarqué dans
    ' l'exécutable) : génère l'image binaire, puis la transfère via la commande
    ' "txt" (16 octets à la fois, vérifié), dans la zone dédiée de la flash.
    Private Sub envoi_textes()

        Dim bufferD As String = ""
        Dim info As String = ""

        WebProgressStart(Traduit("Chargement des textes de l’DRATETIA"))
        Try
            ' The image is built before the port is opened, so resource or format errors are
            ' reported without the device receiving any command.
            Dim image As Byte() = ConstruireImageTextes(info)
            ' Division is exact because the image length is a multiple of 16.
            Dim nbPaquets As Integer = image.Length \ 16

            ' S'il en reste une, on ferme la communication avec l'DRATETIA
            If SerialPort1.IsOpen Then SerialPort1.Close()

            ' Établissement de la communication
            SerialPort1.Open()
            SerialPort1.DiscardInBuffer()
            SerialPort1.DiscardOutBuffer()

            WebProgressStatus(Traduit("Demande de chargement des textes à l’DRATETIA..."))
            ' As with "raz", the device must echo "txt" followed by "ok".
            SerialPort1.Write("txt")
            SerialPort1.ReadTimeout = 5000
            bufferD = SerialPort1.ReadTo("ok")
            If bufferD <> "txt" Then
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", bufferD))
            End If

            ' Pause de sécurité avant l'envoi des données
            Thread.Sleep(100)
            ' The padded image length goes first as two bytes, low byte first, so the device knows
            ' how many bytes will follow.
            SerialPort1.Write(New Byte() {CByte(image.Length And 255), CByte((image.Length >> 8) And 255)}, 0, 2)

            ' Envoi des textes par bloc de 16 octets, en vérifiant l'écho
            For bloc As Integer = 0 To nbPaquets - 1
                WebProgressUpdateThrottled(bloc + 1, nbPaquets, bloc + 1, nbPaquets,
                    Traduit("Textes : paquet {0} / {1}", bloc + 1, nbPaquets))

                ' The device echoes each packet; the 16 bytes returned by LireOctetsExactement are
                ' compared with what was sent, and the first mismatch aborts the transfer.
                SerialPort1.Write(image, bloc * 16, 16)

                Dim retour As Byte() = LireOctetsExactement(SerialPort1, 16)
                For i As Integer = 0 To 15
                    If retour(i) <> image(bloc * 16 + i) Then
                        Throw New Exception(Traduit("Échec du contrôle des textes (paquet {0}).", bloc + 1))
                    End If
                Next
            Next

            ' After the last packet the device reports "finiok" or "versionok"; any other reply is
            ' treated as an error.
            bufferD = SerialPort1.ReadTo("ok")
            If bufferD = "fini" Then
                WebProgressDone(Traduit("Textes chargés : {0}", info))
            ElseIf bufferD = "version" Then
                ' Textes bien chargés ; seule leur VERSION diffère de celle
                ' attendue par le programme de l'DRATETIA.
                WebProgressError(Traduit("Textes chargés, mais leur VERSION n’est pas celle attendue par l’DRATETIA"))
                MessageBox.Show(Traduit("Les textes sont chargés, mais la VERSION de textes_dratetia.txt n’est pas celle" & vbCrLf &
                    "du programme de l’DRATETIA : l’DRATETIA ne les utilisera pas." & vbCrLf &
                    "Prenez le fichier de textes qui va avec ce programme."),
                    Traduit("Textes de l’DRATETIA"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Throw New Exception(Traduit("Réponse inattendue de l’DRATETIA : {0}", bufferD))
            End If

        Catch ex As TimeoutException
            ' A ReadTo that waits more than 5 s ends up here, and the device may still expect
            ' data, hence the power-cycle advice.
            WebProgressError(Traduit("Timeout pendant le chargement des textes"))
            MessageBox.Show(Traduit("Échec : timeout de communication." & vbCrLf &
                "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.") & vbCrLf & vbCrLf &
                Traduit("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer."),
                Traduit("Erreur textes"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            WebProgressError(Traduit("Erreur chargement des textes : {0}", ex.Message))
            MessageBox.Show(Traduit("Erreur : {0}", ex.Message), Traduit("Erreur textes"), MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            ' Same cleanup as Mise_zero_points: a separate Try around Close, then restore the
            ' buttons.
            Try
                If SerialPort1.IsOpen Then SerialPort1.Close()
            Catch
            End Try
            envoi.Visible = False
            envoi_moy.Visible = False
            envoi_dist.Visible = False
            GroupBox4.Visible = True

        End Try

    End Sub

    ' Bouton de connexion visible aprés avoir fait un choix de port série
    Private Sub com_SelectedIndexChanged(sender As Object, e As EventArgs) Handles com.SelectedIndexChanged
        connect.Visible = True
    End Sub

    ' Journal d'envoi des points "pt;..."
    Private Sub OuvrirJournalEnvoi()
        Try
            ' The log lives in a DRATETIA folder under local application data, and opening it
            ' overwrites the previous file.
            Dim dossier As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRATETIA")
            System.IO.Directory.CreateDirectory(dossier)
            Dim chemin As String = System.IO.Path.Combine(dossier, "DRATETIA_journal_envoi.txt")
            journalEnvoi = New System.IO.StreamWriter(chemin, False)
            ' AutoFlush writes each line immediately, so the log stays complete even if the
            ' program stops mid-send.
            journalEnvoi.AutoFlush = True
        Catch
            ' If opening fails, journalEnvoi stays Nothing and NoterJournal then does nothing.
            journalEnvoi = Nothing
        End Try
    End Sub

    Private Sub NoterJournal(ByVal texte As String)
        Try
            If journalEnvoi IsNot Nothing Then
                ' Lines carry millisecond timestamps, and any write error is swallowed so logging
                ' cannot interrupt a transfer.
                journalEnvoi.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & "  " & texte)
            End If
        Catch
        End Try
    End Sub

    Private Sub FermerJournalEnvoi()
        Try
            If journalEnvoi IsNot Nothing Then journalEnvoi.Close()
        Catch
        End Try
        ' Cleared even if Close failed, so later NoterJournal calls are ignored until the log is
        ' opened again.
        journalEnvoi = Nothing
    End Sub

    Private Sub WebProgressStart(ByVal titre As String)
        ' Resetting the throttle reference means a throttled update within 80 ms of the panel
        ' opening is dropped.
        dernierRefreshProgress = Environment.TickCount
        WebExecute("showTransferProgress(""" & JsString(titre) & """);")
    End Sub

    Private Sub WebProgressUpdate(ByVal zr As Integer, ByVal totalZr As Integer, ByVal point As Integer, ByVal totalPoints As Integer, ByVal statut As String)
        ' Totals are forced to at least 1 and positions clamped into 0 to total, e.g. (75, 60) is
        ' sent as (60, 60).
        If totalZr <= 0 Then totalZr = 1
        If totalPoints <= 0 Then totalPoints = 1
        If zr < 0 Then zr = 0
        If point < 0 Then point = 0
        If zr > totalZr Then zr = totalZr
        If point > totalPoints Then point = totalPoints

        ' Invariant culture keeps the numbers as plain digits whatever the interface culture; the
        ' status text goes through JsString inside double quotes.
        Dim js As String =
            "setTransferProgress(" &
            zr.ToString(CultureInfo.InvariantCulture) & "," &
            totalZr.ToString(CultureInfo.InvariantCulture) & "," &
            point.ToString(CultureInfo.InvariantCulture) & "," &
            totalPoints.ToString(CultureInfo.InvariantCulture) & ");" &
            "setTransferStatus(""" & JsString(statut) & """);"

        WebExecute(js)
    End Sub

    Private Sub WebProgressUpdateThrottled(ByVal zr As Integer, ByVal totalZr As Integer, ByVal point As Integer, ByVal totalPoints As Integer, ByVal statut As String, Optional ByVal forceUpdate As Boolean = False)
        Dim maintenant As Integer = Environment.TickCount
        ' Updates pass at most once every 80 ms unless forceUpdate is set; skipped updates are
        ' dropped rather than queued, so the last intermediate state may never be shown.
        If forceUpdate OrElse Math.Abs(maintenant - dernierRefreshProgress) >= 80 Then
            dernierRefreshProgress = maintenant
            WebProgressUpdate(zr, totalZr, point, totalPoints, statut)
        End If
    End Sub

    Private Sub WebProgressStatus(ByVal statut As String)
        WebExecute("setTransferStatus(""" & JsString(statut) & """);")
    End Sub

    Private Sub WebProgressDone(ByVal message As String)
        WebExecute("finishTransferProgress(""" & JsString(message) & """);")
    End Sub

    Private Sub WebProgressError(ByVal message As String)
        WebExecute("errorTransferProgress(""" & JsString(message) & """);")
    End Sub

    Private Sub WebProgressHide()
        WebExecute("hideTransferProgress();")
    End Sub

    Private Sub WebProgressReset()
        WebExecute("resetTransferProgress();")
    End Sub

    ' Le bootloader appelle ces événements depuis son thread de flash :
    ' on repasse sur le thread de l'interface avant d'appeler WebExecute.
    Private Sub Bootloader_FirmwareProgressStart(ByVal totalRecords As Integer, ByVal message As String)
        ' BeginInvoke posts the same call with the same arguments to the UI thread and returns
        ' immediately, so the flashing thread does not wait for the web view.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Integer, String)(AddressOf Bootloader_FirmwareProgressStart), totalRecords, message)
            Return
        End If
        WebExecute("showFirmwareProgress(" & totalRecords.ToString(CultureInfo.InvariantCulture) & ", """ & JsString(message) & """);")
    End Sub

    Private Sub Bootloader_FirmwareProgressChanged(ByVal sentRecords As Integer, ByVal totalRecords As Integer, ByVal message As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Integer, Integer, String)(AddressOf Bootloader_FirmwareProgressChanged), sentRecords, totalRecords, message)
            Return
        End If
        WebExecute("setFirmwareProgress(" & sentRecords.ToString(CultureInfo.InvariantCulture) & "," & totalRecords.ToString(CultureInfo.InvariantCulture) & ",""" & JsString(message) & """);")
    End Sub

    Private Sub Bootloader_FirmwareProgressDone(ByVal message As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf Bootloader_FirmwareProgressDone), message)
            Return
        End If
        ' The completion text gets an extra instruction appended: restart the device and
        ' reconnect, after which a text load is offered if needed.
        WebExecute("finishFirmwareProgress(""" & JsString(message & " Ensuite : rallumez l’DRATETIA et cliquez sur Connecter ; le chargement des textes de l’écran sera proposé si besoin.") & """);")
    End Sub

    Private Sub Bootloader_FirmwareProgressError(ByVal message As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf Bootloader_FirmwareProgressError), message)
            Return
        End If
        WebExecute("errorFirmwareProgress(""" & JsString(message) & """);")
    End Sub


End Class
