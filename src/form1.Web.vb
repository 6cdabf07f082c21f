' Sets up the WebView2 browser control once, with its own data folder, shows it over the whole
' form and loads a local HTML page. Each successful navigation then pushes the COM ports, the ZR
' number, the recommendations and the averages into that page. The flags webViewReady and
' webViewInitializing make sure initialization never runs twice at once and does not run again
' after it succeeds.
Imports System.IO
Imports Microsoft.Web.WebView2.Core

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    Private Async Function InitialiserWebViewDratetiaAsync() As Task
        ' Leaving while initialization is in progress stops a second call, made during an Await,
        ' from creating a second environment.
        If webDratetia Is Nothing OrElse webViewReady OrElse webViewInitializing Then Exit Function

        webViewInitializing = True
        Try
            Dim environmentDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRATETIA", "WebView2")
            Directory.CreateDirectory(environmentDir)

            Dim coreEnvironment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, environmentDir)
            Await webDratetia.EnsureCoreWebView2Async(coreEnvironment)

            ' Removing each handler before adding it keeps a single subscription if an earlier
            ' attempt failed and this runs again.
            RemoveHandler webDratetia.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived
            AddHandler webDratetia.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived
            RemoveHandler webDratetia.NavigationCompleted, AddressOf WebDratetia_NavigationCompleted
            AddHandler webDratetia.NavigationCompleted, AddressOf WebDratetia_NavigationCompleted

            ' A failure in the map panel is only reported, so the WebView is still shown.
            Try
                InitialiserPanneauCarte()
                If panelCarteOverlay IsNot Nothing Then
                    panelCarteOverlay.Visible = False
                    panelCarteOverlay.SendToBack()
                End If
            Catch ex As Exception
                MessageBox.Show("Erreur initialisation carte : " & ex.Message, "Carte DRATETIA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try

            webDratetia.Visible = True
            webDratetia.Dock = DockStyle.Fill
            webDratetia.BringToFront()
            webDratetia.Focus()

            Dim indexPath As String = Path.Combine(Application.StartupPath, "ui\index.html")
            If File.Exists(indexPath) Then
                webDratetia.Source = New Uri(indexPath)
                ' Ready is set only when the page exists, so a missing file lets a later call
                ' retry.
                webViewReady = True
            Else
                MessageBox.Show("Fichier interface introuvable : " & indexPath, "Erreur interface DRATETIA", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            webViewReady = False
            MessageBox.Show("Erreur initialisation WebView2 : " & ex.Message & vbCrLf & ex.ToString(), "WebView2 DRATETIA", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on every path, including exceptions, so the busy flag is always cleared.
            webViewInitializing = False
        End Try
    End Function

    Private Async Sub WebDratetia_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' Failed or cancelled navigations push nothing to the page.
        If e Is Nothing OrElse Not e.IsSuccess Then Exit Sub

        Try
            EnvoyerPortsComVersWebView()
            ' The ZR value is turned into an integer and pasted into the script, for example 3
            ' gives "setZrFromVB(3);".
            Await webDratetia.ExecuteScriptAsync("setZrFromVB(" & Convert.ToInt32(numeroZR.Value).ToString() & ");")
            EnvoyerRecosVersWebView()
            EnvoyerMoyennesVersWebView()
        Catch ex As Exception
            MessageBox.Show("Erreur synchronisation interface WebView2 : " & ex.Message, "WebView2 DRATETIA", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
