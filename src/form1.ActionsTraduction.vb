Imports System.Array
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO.Ports
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Security
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Web.Script.Serialization ' web.extensions référence ajoutée
Imports System.Net.Sockets.TcpClient
Imports System.Security.Cryptography

Partial Public Class form1
    Inherits Form

#Region "Déclaration des variables"

    ' Langues supportées pour les messages utilisateur (ordre fixe : en, es, it, nl, ca)

    ' Table de traduction : clé = message en français, valeur = tableau
    ' des 5 traductions (en/es/it/nl/ca).

#End Region

#Region "ICI LES SUBS ET FONCTIONS APPELLEES VIA LE GESTIONAIRE DE MESSAGES"

    ' GESTION PORT COM
    ' port : port COM sélectionné 

    ' connexion Click
    Private Sub ActionConnecterDRATETIA(port As String)

        ' A blank port stops here, so no connection is attempted and no state is sent to the
        ' WebView.
        If String.IsNullOrWhiteSpace(port) Then
            MessageBox.Show(Traduit("Aucun port COM sélectionné."))
            Return
        End If

        ' Mettre à jour le combo d'interface pour que connect_Click utilise
        ' le même port que la WebView.
        com.Text = port

        ' Réutilisation stricte de la logique existante.
        connect_Click(Nothing, EventArgs.Empty)

        ' Retour immédiat à la WebView : état ON/OFF + port COM.

        EnvoyerEtatConnexionVersWebView(connexionReussie, port)

        ' Si la connexion a réussi, mais que les textes n'ont pas pu être validés
        ' lors de l'interrogation automatique, proposer explicitement l'envoi.
        If connexionReussie AndAlso textesAcharger Then
            ' The flag is cleared before asking, so the offer is made once per flag, even if the
            ' user answers No.
            textesAcharger = False

            If MessageBox.Show(
            Traduit("Les textes de l'écran de l'DRATETIA sont absents ou ne correspondent pas à son programme" & vbCrLf &
                 "(c'est normal après une mise à jour du firmware)." & vbCrLf & vbCrLf &
                 "Les charger maintenant ? (quelques secondes)"),
            Traduit("Textes de l'DRATETIA"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question) = DialogResult.Yes Then

                envoi_textes()
            End If
        End If
    End Sub

    ' Déconnexion
    Private Sub ActionDeconnecterDRATETIA()

        ' Errors while closing are ignored, so the OFF state with an empty port is always sent.
        Try
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If
        Catch
        End Try

        EnvoyerEtatConnexionVersWebView(False, "")

    End Sub

    ' à chaque changement de zone de récolte dans la WebView
    Private Sub ActionChangerZR(zrText As String)
        Dim zr As Integer

        If Not Integer.TryParse(zrText, zr) Then
            Exit Sub
        End If

        ' Out-of-range zones are clamped to 1..60; "75" becomes 60 and "0" becomes 1.
        If zr < 1 Then zr = 1
        If zr > 60 Then zr = 60

        ' Setting an equal value raises no ValueChanged, so the WebView is refreshed directly in
        ' that case.
        If Convert.ToInt32(numeroZR.Value) <> zr Then
            numeroZR.Value = zr
        Else
            EnvoyerRecosVersWebView()
            EnvoyerMoyennesVersWebView()
        End If
    End Sub

    ' Quand on choisit un port COM dans la WebView
    Private Sub ActionChangerPortCom(port As String)
        If Not String.IsNullOrWhiteSpace(port) Then

            Try
                ' SerialPort does not accept a new PortName while open, so only the combo changes
                ' here.
                If SerialPort1.IsOpen Then
                    ' Si l'UI est connecté, ne pas toucher au lien série-DRATETIA
                    com.Text = port
                Else
                    ' Port fermé : on sélectionne le port choisi pour la prochaine connexion
                    SerialPort1.PortName = port
                    com.Text = port
                End If
            Catch ex As Exception
                MessageBox.Show(
                Traduit("Impossible de sélectionner le port {0}", port) & vbCrLf & ex.Message,
                Traduit("Port COM"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            End Try

        End If

    End Sub

#End Region

#Region "OUTILS DE TRADUCTION DES MESSAGES UTILISATEUR"

    ' Traduit un message français dans la langue sélectionnée.
    Private Function Traduit(texte As String, ParamArray valeurs() As Object) As String
        Dim texteTraduit As String = texte

        If langueLogiciel <> "fr" Then
            ' Le texte français est la clé de la table ; IndexOf retourne la position
            ' de langueLogiciel dans languesMessages (0=en, 1=es, 2=it, 3=nl, 4=ca).
            Dim index As Integer = IndexOf(languesMessages, langueLogiciel)
            If index >= 0 Then
                Dim traductions() As String = Nothing
                If TableMessagesTraduits().TryGetValue(texte, traductions) Then
                    ' An empty or Nothing entry fails this test, so the French text is kept.
                    If traductions(index) <> "" Then
                        texteTraduit = traductions(index)
                    End If
                End If
            End If
        End If

        ' Placeholders are filled after translation with Replace, not String.Format, so other
        ' braces stay untouched. For example, Traduit("Impossible de sélectionner le port {0}",
        ' "COM3") ends in "port COM3".
        For i As Integer = 0 To valeurs.Length - 1
            texteTraduit = texteTraduit.Replace("{" & i.ToString() & "}", Convert.ToString(valeurs(i)))
        Next

        Return texteTraduit
    End Function

    ' Enregistre une traduction dans la table de messages (ajout manuel).
    ' Ordre des textes : Anglais (en), Espagnol (es), Italien (it), Néerlandais (nl) et Català (ca).
    ' Utilisation : Ajoute("message en fr", "en", "es", "it", "nl", "ca").

    Private Sub Ajoute(fr As String,
                       en As String, es As String,
                       it As String, nl As String, ca As String)
        ' The indexer overwrites an existing key instead of throwing. The array order must match
        ' languesMessages.
        tableMessages(fr) = New String() {en, es, it, nl, ca}

    End Sub

#End Region

End Class
