Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Web.Script.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' DRATETIA's form1, shown on a UI thread of the tests, spoken to as its page speaks to it: the
''' page's messages posted to the WebView2 stand-in, the scripts it queued read back. Message
''' boxes and file dialogs are answered by a timer that ticks inside their modal loop.
''' </summary>
Public Class Appli
    Implements IDisposable

    Private Shared porteur As Form
    Private Shared prochainPort As Integer = 18700 + (Process.GetCurrentProcess().Id Mod 1000) * 10

    Public ReadOnly Adresse As String
    Public ReadOnly Property Fenetre As DRATETIA.form1
    ''' <summary>Title and text of each message box answered, in order.</summary>
    Public ReadOnly Property Boites As New List(Of String)
    ''' <summary>Answers for the next message boxes; OK when empty.</summary>
    Public ReadOnly Property Reponses As New Queue(Of DialogResult)
    ''' <summary>Names typed in the next file dialogs; Cancel when empty.</summary>
    Public ReadOnly Property Fichiers As New Queue(Of String)
    Public ReadOnly Property Scripts As New List(Of String)
    Private lu As Integer = 0
    Private minuteur As Windows.Forms.Timer
    Private ReadOnly repondus As New HashSet(Of Form)
    Private ReadOnly client As New ClientSansConnexionGardee With {.Encoding = Text.Encoding.UTF8}

    Private Shared Sub DemarrerFilUI()
        If porteur IsNot Nothing Then Exit Sub
        Dim pret As New ManualResetEvent(False)
        Dim fil As New Thread(Sub()
                                  porteur = New Form()
                                  Dim h = porteur.Handle
                                  pret.Set()
                                  Application.Run()
                              End Sub) With {.IsBackground = True}
        fil.SetApartmentState(ApartmentState.STA)
        fil.Start()
        pret.WaitOne()
    End Sub

    Public Sub New()
        DemarrerFilUI()
        Dim port = Interlocked.Increment(prochainPort)
        Adresse = "http://127.0.0.1:" & port & "/"
        porteur.Invoke(Sub()
                           Environment.SetEnvironmentVariable("WEBVIEW2_PORT", port.ToString())
                           _Fenetre = New DRATETIA.form1()
                           minuteur = New Windows.Forms.Timer With {.Interval = 100}
                           AddHandler minuteur.Tick, AddressOf Repondre
                           minuteur.Start()
                           _Fenetre.Show()
                       End Sub)
        Dim limite = Date.Now.AddSeconds(30)
        Do
            Try
                Page = client.DownloadString(Adresse)
                Exit Do
            Catch ex As WebException When Date.Now < limite
                Thread.Sleep(200)
            End Try
        Loop
        ' As the page does, the first fetch of /scripts, whose last start-up script is this one.
        Attendre("setMoyennesFromVB(")
    End Sub

    ''' <summary>The page as the stand-in served it.</summary>
    Public ReadOnly Property Page As String

    Public Sub Poster(message As String)
        client.UploadString(Adresse & "message", message)
    End Sub

    ''' <summary>Waits for the next queued script that holds the fragment and returns it.</summary>
    Public Function Attendre(fragment As String, Optional secondes As Integer = 20) As String
        Dim limite = Date.Now.AddSeconds(secondes)
        Do
            For i = lu To Scripts.Count - 1
                If Scripts(i).Contains(fragment) Then
                    lu = i + 1
                    Return Scripts(i)
                End If
            Next
            If Date.Now > limite Then
                Throw New Xunit.Sdk.XunitException("no script with " & fragment & vbLf & "scripts: " &
                    String.Join(vbLf, Scripts.Skip(lu)) & vbLf & "boxes: " & String.Join(vbLf, Boites))
            End If
            Scripts.AddRange(New JavaScriptSerializer().Deserialize(Of List(Of String))(client.DownloadString(Adresse & "scripts")))
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>Waits until a message box holding the fragment has been answered.</summary>
    Public Function AttendreBoite(fragment As String, Optional secondes As Integer = 20) As String
        Dim b As String = Nothing
        If Not Patienter(Function()
                             SyncLock Boites
                                 b = Boites.FirstOrDefault(Function(t) t.Contains(fragment))
                             End SyncLock
                             Return b IsNot Nothing
                         End Function, secondes) Then Throw New Xunit.Sdk.XunitException("no box with " & fragment & vbLf & String.Join(vbLf, Boites))
        Return b
    End Function

    ''' <summary>Polls the condition every 100 ms for at most the given seconds; whether it came true.</summary>
    Public Shared Function Patienter(condition As Func(Of Boolean), secondes As Integer) As Boolean
        Dim limite = Date.Now.AddSeconds(secondes)
        Do
            If condition() Then Return True
            If Date.Now > limite Then Return False
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>Whether the program's serial port (SerialPort1) is open.</summary>
    Public ReadOnly Property PortSerieOuvert As Boolean
        Get
            Return CType(Fenetre.GetType().GetProperty("SerialPort1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Fenetre), IO.Ports.SerialPort).IsOpen
        End Get
    End Property

    ''' <summary>Runs an action on the UI thread.</summary>
    Public Sub SurFilUI(action As Action)
        porteur.Invoke(action)
    End Sub

    Private Sub Repondre(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible OrElse repondus.Contains(f) Then Continue For
            Select Case f.GetType().Name
                Case "MessageBoxForm"
                    Retenir(f)
                    Dim texte = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                    SyncLock Boites
                        Boites.Add(f.Text & " | " & texte)
                    End SyncLock
                    f.DialogResult = If(Reponses.Count > 0, Reponses.Dequeue(), DialogResult.OK)
                Case "DialogForm"
                    Retenir(f)
                    If Fichiers.Count = 0 Then
                        f.DialogResult = DialogResult.Cancel
                        Continue For
                    End If
                    Dim boites = Controles(f).OfType(Of ComboBox)().ToList()
                    If boites.Count >= 2 Then
                        boites(1).Text = Fichiers.Dequeue()
                    Else
                        ' The folder dialog: its tree's selection becomes SelectedPath.
                        Dim champ = f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).First(Function(c) c.FieldType Is GetType(CommonDialog))
                        CType(champ.GetValue(f), FolderBrowserDialog).SelectedPath = Fichiers.Dequeue()
                    End If
                    CType(f.AcceptButton, Button).PerformClick()
            End Select
        Next
    End Sub

    ''' <summary>
    ''' A dialog is answered once each time it is shown. It is forgotten as it hides, not at the next
    ''' tick: a file dialog's form serves again, and may be shown anew before that tick.
    ''' </summary>
    Private Sub Retenir(f As Form)
        repondus.Add(f)
        RemoveHandler f.VisibleChanged, AddressOf Oublier
        AddHandler f.VisibleChanged, AddressOf Oublier
    End Sub

    Private Sub Oublier(sender As Object, e As EventArgs)
        If Not CType(sender, Form).Visible Then repondus.Remove(CType(sender, Form))
    End Sub

    Private Shared Function Controles(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controles(x)))
    End Function

    ''' <summary>
    ''' A new connection for each request: Mono's HttpListener drops a kept connection after 15 s
    ''' idle, and a request sent on it just then ends in "connection reset by peer".
    ''' </summary>
    Private Class ClientSansConnexionGardee
        Inherits WebClient

        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            Dim requete = CType(MyBase.GetWebRequest(address), HttpWebRequest)
            requete.KeepAlive = False
            Return requete
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A capture left running would go on calling the window after it is gone.
        Poster("firmware-stop-capture")
        Thread.Sleep(300)
        porteur.Invoke(Sub()
                           minuteur.Stop()
                           _Fenetre.Dispose()
                       End Sub)
    End Sub
End Class
