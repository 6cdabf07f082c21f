' Stand-in for the WebView2 control (the real package needs Windows and Edge): the members
' DRATETIA calls only. It serves the folder of Source on http://127.0.0.1:PORT/ (PORT from the
' environment variable WEBVIEW2_PORT, 8765 otherwise) so that the page runs in a browser. The HTML
' it serves gets a script that defines window.chrome.webview.postMessage (POST /message) and runs
' the scripts queued by ExecuteScriptAsync (GET /scripts). A POST raises WebMessageReceived on the
' UI thread; the first fetch of /scripts after each page load raises NavigationCompleted.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Namespace Global.Microsoft.Web.WebView2.Core
    Public Class CoreWebView2Environment
        ''' <summary>
        ''' Ignores all three arguments and completes at once, whereas WebView2 uses the folders and
        ''' options to set up the browser runtime.
        ''' </summary>
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        Friend Sub RaiseWebMessageReceived(message As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(message))
        End Sub
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Private ReadOnly message As String
        Friend Sub New(message As String)
            Me.message = message
        End Sub
        ''' <summary>
        ''' Returns the posted body as it is; the bridge script turns each message into text with
        ''' String(m). In WebView2, a message posted as a non-string arrives as JSON and this method
        ''' throws for it.
        ''' </summary>
        Public Function TryGetWebMessageAsString() As String
            Return message
        End Function
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Friend Sub New(isSuccess As Boolean)
            Me.IsSuccess = isSuccess
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.Web.WebView2.WinForms
    Public Class WebView2
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private Const PONT As String = "<script>(function(){" &
            "window.chrome=window.chrome||{};" &
            "window.chrome.webview={postMessage:function(m){fetch('/message',{method:'POST',body:String(m)});}};" &
            "function suivants(){fetch('/scripts').then(function(r){return r.json();}).then(function(l){" &
            "l.forEach(function(s){try{(0,eval)(s);}catch(e){console.error(e);}});" &
            "}).catch(function(){}).then(function(){setTimeout(suivants,100);});}" &
            "window.addEventListener('load',suivants);})();</script>"

        Private ReadOnly scripts As New ConcurrentQueue(Of String)
        Private serveur As HttpListener
        Private dossier As String
        Private pageChargee As Boolean
        Private _source As Uri

        ''' <summary>
        ''' AllowExternalDrop, CreationProperties and ZoomFactor are only stored; in WebView2,
        ''' ZoomFactor scales the displayed page.
        ''' </summary>
        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As Object
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2
        Public ReadOnly Property Address As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEBVIEW2_PORT"), "8765") & "/"

        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2()
            Return Task.CompletedTask
        End Function

        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                Dim chemin = value.LocalPath.Replace("\"c, "/"c)
                dossier = Path.GetDirectoryName(chemin)
                pageChargee = False
                If serveur Is Nothing Then
                    serveur = New HttpListener()
                    serveur.Prefixes.Add(Address)
                    serveur.Start()
                    Dim t As New Thread(AddressOf Servir) With {.IsBackground = True}
                    t.Start()
                End If
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Returns "null" at once, where WebView2 returns the script's result as JSON. The script
        ''' runs only when the page next polls /scripts, and its result or error never reaches the
        ''' caller.
        ''' </summary>
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            scripts.Enqueue(script)
            Return Task.FromResult("null")
        End Function

        ''' <summary>Runs a handler on the UI thread; as in WinForms, what it throws goes to Application.ThreadException.</summary>
        Private Sub SurLeFilUI(action As Action)
            If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(Sub()
                                                                           Try
                                                                               action()
                                                                           Catch ex As Exception
                                                                               Application.OnThreadException(ex)
                                                                           End Try
                                                                       End Sub)
        End Sub

        Private Sub Servir()
            While serveur IsNot Nothing AndAlso serveur.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = serveur.GetContext()
                Catch
                    Exit While
                End Try
                Try
                    Repondre(ctx)
                Catch
                End Try
                Try
                    ctx.Response.Close()
                Catch
                End Try
            End While
        End Sub

        Private Sub Repondre(ctx As HttpListenerContext)
            Dim chemin = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath)
            Dim corps As Byte()
            Dim typeContenu = "text/plain; charset=utf-8"
            If chemin = "/message" AndAlso ctx.Request.HttpMethod = "POST" Then
                Dim message As String
                Using lecteur As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    message = lecteur.ReadToEnd()
                End Using
                SurLeFilUI(Sub() If _CoreWebView2 IsNot Nothing Then _CoreWebView2.RaiseWebMessageReceived(message))
                corps = {}
            ElseIf chemin = "/scripts" Then
                If Not pageChargee Then
                    pageChargee = True
                    SurLeFilUI(Sub() RaiseEvent NavigationCompleted(Me, New Core.CoreWebView2NavigationCompletedEventArgs(True)))
                End If
                Dim liste As New List(Of String)
                Dim s As String = Nothing
                While scripts.TryDequeue(s)
                    liste.Add(s)
                End While
                corps = Encoding.UTF8.GetBytes(New System.Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.Serialize(liste))
                typeContenu = "application/json; charset=utf-8"
            Else
                If chemin = "/" Then chemin = "/" & Path.GetFileName(_source.LocalPath.Replace("\"c, "/"c))
                Dim fichier = Path.GetFullPath(Path.Combine(dossier, chemin.TrimStart("/"c)))
                If Not fichier.StartsWith(dossier) OrElse Not File.Exists(fichier) Then
                    ctx.Response.StatusCode = 404
                    Return
                End If
                corps = File.ReadAllBytes(fichier)
                If fichier.EndsWith(".html", StringComparison.OrdinalIgnoreCase) Then
                    pageChargee = False
                    Dim html = Encoding.UTF8.GetString(corps)
                    Dim i = html.IndexOf("<head>", StringComparison.OrdinalIgnoreCase)
                    html = If(i < 0, PONT & html, html.Insert(i + 6, PONT))
                    corps = Encoding.UTF8.GetBytes(html)
                    typeContenu = "text/html; charset=utf-8"
                ElseIf fichier.EndsWith(".js") Then
                    typeContenu = "text/javascript; charset=utf-8"
                ElseIf fichier.EndsWith(".css") Then
                    typeContenu = "text/css; charset=utf-8"
                End If
            End If
            ctx.Response.ContentType = typeContenu
            ctx.Response.Headers.Add("Cache-Control", "no-store")
            ctx.Response.OutputStream.Write(corps, 0, corps.Length)
        End Sub

        ''' <summary>
        ''' Paints the serving address as text, where WebView2 displays the page itself.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(If(DefaultBackgroundColor.IsEmpty, Color.White, DefaultBackgroundColor))
            If _source IsNot Nothing Then
                Using police As New Font("Arial", 14)
                    e.Graphics.DrawString("Interface : " & Address, police, Brushes.Black, 20, 20)
                End Using
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso serveur IsNot Nothing Then
                Dim s = serveur
                serveur = Nothing
                Try
                    s.Close()
                Catch
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
