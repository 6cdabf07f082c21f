' Holds the state of the main window: per-zone tables for averaged points, distances and measured
' GPS points, the serial link, the map overlays, the embedded web view, and language settings.
' Zone numbers 1 to 60 from the numeroZR spinner are used directly as the first index of the
' per-zone arrays. The three bootloader handlers can be called from any thread. Each one first
' moves itself onto the UI thread with BeginInvoke. It then passes the text to WebExecute as a
' call to a named JavaScript function, with the text passed through JsString and placed inside
' double quotes.
Imports System.Environment
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing
Imports System.Security.Permissions
Imports Microsoft.Web.WebView2.WinForms
Imports System.Web.Script.Serialization

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts at -1, which is below every valid array index, so the field holds no selection until
    ''' one is made.
    ''' </summary>
    Dim num_chang As Integer = -1 ' index du point récent sélectionné
    Dim num_chang1 As Integer = -1 ' index du point sélectionné tous points confondus sauf la ZR en cours
    Dim num_chang1max As Integer ' nombre de points tous points confondus - 1
    Dim suppression As Byte = 0 ' 1 si suppression d'un point récent
    Dim suppression1 As Byte = 0 ' 1 si suppression d'un point moyen ou enregistré
    Dim modif As Byte = 0 ' 1 si modification du point récent
    Dim modif1 As Byte = 0 ' 1 si modification du point moyen ou enregistré
    Dim type_coord As Byte = 1 ' 1 en degrés décimaux, 2 en degrés minutes secondes, 3 en degrés minutes décimaux
    ''' <summary>
    ''' A bound of 60 gives 61 entries (0 to 60), so zone numbers 1 to 60 can index it directly.
    ''' </summary>
    Dim num_chang1_tab(60) As Integer

    ' Position des points moyens et distances
    Dim moyenne_tab(61, 70) As Single
    ''' <summary>
    ''' The bounds (61, 70) give a 62 by 71 table with the same shape as moyenne_tab, so the same
    ''' indexes address matching average and distance cells.
    ''' </summary>
    Dim distance_tab(61, 70) As Single
    ''' <summary>
    ''' Counts per zone, indexed by zone number like the tables above.
    ''' </summary>
    Dim nb_moy_tab(60) As Integer ' tableau du nombre de points moyennés pour chaque zr
    ''' <summary>
    ''' One flag per zone; all are False when the form is created.
    ''' </summary>
    Dim moyenneZrAEnvoyer(60) As Boolean ' zrs à envoyer en multicast ou pas

    ' Position des points mesurés
    ''' <summary>
    ''' The first bound of 60 gives indexes 0 to 60, so zone numbers 1 to 60 from numeroZR index
    ''' these arrays directly.
    ''' </summary>
    Dim latitude_tab(60, MAX_INDEX_AFFICHAGE_RECOS) As Double
    ''' <summary>
    ''' Has the same shape as latitude_tab, so one pair of indexes addresses a single point's
    ''' latitude, longitude, distances and type.
    ''' </summary>
    Dim longitude_tab(60, MAX_INDEX_AFFICHAGE_RECOS) As Double
    ''' <summary>
    ''' Stored as a signed 64-bit integer, while the raw value in the next array is an unsigned
    ''' 32-bit integer; the two tables differ in both range and sign.
    ''' </summary>
    Dim distance_gps_tab(60, MAX_INDEX_AFFICHAGE_RECOS) As Int64
    Dim distance_gps_brut_tab(60, MAX_INDEX_AFFICHAGE_RECOS) As UInt32
    Dim type_pt_tab(60, MAX_INDEX_AFFICHAGE_RECOS) As Byte

    ' Variable de transmission
    Dim donnee_transmise(4) As Byte ' octet(s) transmis
    ''' <summary>
    ''' A bound of 4 gives 5 bytes, the same size as donnee_transmise.
    ''' </summary>
    Dim donnee_transmise2(4) As Byte ' octet(s) transmis
    Dim donnee_recue(4) As Byte ' octets reçus
    ''' <summary>
    ''' A bound of 8 gives 9 bytes, larger than the 5-byte donnee_recue.
    ''' </summary>
    Dim donnee_recue2(8) As Byte ' octets reçus
    Dim valeur_tampon As Double
    ''' <summary>
    ''' Declared as a field of this Form, so it shadows any inherited or imported member with the
    ''' same name inside this class.
    ''' </summary>
    Dim time As Integer

    ' Ports de communication série
    Dim ports() As String = System.IO.Ports.SerialPort.GetPortNames

    ' Plusieurs variables autres
    Dim str_connexion As String
    ''' <summary>
    ''' Both start at 0, the default for Integer.
    ''' </summary>
    Dim _currentIndex As Integer
    Dim _currentSubIndex As Integer
    ''' <summary>
    ''' Starts at 0.
    ''' </summary>
    Dim point_tot As Integer

    ''' <summary>
    ''' Both flags start False.
    ''' </summary>
    Dim textesAcharger As Boolean = False
    Dim connexionReussie As Boolean = False

    ''' <summary>
    ''' One flag per zone number 1 to 60; index 0 is also present and starts False like the rest.
    ''' </summary>
    Private zrNonEnregistree(60) As Boolean

    ''' <summary>
    ''' Each overlay is created with its own id string, and all four exist as soon as the form
    ''' object is built.
    ''' </summary>
    Dim markersOverlay As New GMapOverlay("markers")
    Dim routes As New GMapOverlay("routes")
    Dim overlaySelection As New GMapOverlay("selection")
    Dim overlayEpingles As New GMapOverlay("epingles")

    ''' <summary>
    ''' Starts at 0.
    ''' </summary>
    Dim distance As Single = 0
    ''' <summary>
    ''' A bound of 300000 gives a fixed buffer of 300001 bytes; longueur_envoi_octet starts at 0.
    ''' </summary>
    Dim envoi_octets(300000) As Byte
    Dim longueur_envoi_octet As Integer = 0

    ''' <summary>
    ''' Declared without New, so each of these stays Nothing until code assigns a control to it.
    ''' </summary>
    Dim panelCarteOverlay As Panel
    Dim panelCarteTop As Panel
    Dim btnCartePlan As Button
    Dim btnCarteSatellite As Button
    Dim btnCarteHybride As Button
    Dim btnCarteFermer As Button
    ''' <summary>
    ''' Nothing until assigned; the Bootloader_* handlers below receive its messages.
    ''' </summary>
    Private bootloader As BootloaderSblx
    ''' <summary>
    ''' Starts at -1, which is not a valid list index.
    ''' </summary>
    Private selectedRecoMapIndex As Integer = -1
    ''' <summary>
    ''' Starts as "map".
    ''' </summary>
    Private modeCarteActuel As String = "map"
    ''' <summary>
    ''' Both start False.
    ''' </summary>
    Private webViewInitializing As Boolean = False
    Private webViewReady As Boolean = False
    ''' <summary>
    ''' Starts as an empty string.
    ''' </summary>
    Private dernierDossierCourse As String = ""
    ''' <summary>
    ''' These three values are fixed at compile time; every use in the class reads the same numbers.
    ''' </summary>
    Private Const SEUIL_EPINGLE_M As Double = 35.0
    Private Const DETOUR_EPINGLE_M As Double = 20.0
    Private Const FENETRE_EPINGLE_M As Double = 1500.0
    ''' <summary>
    ''' Starts at 0.
    ''' </summary>
    Private dernierRefreshProgress As Integer = 0

    ''' <summary>
    ''' Nothing until a writer is opened.
    ''' </summary>
    Private journalEnvoi As IO.StreamWriter = Nothing

    ''' <summary>
    ''' Only the baud rate is set here; every other port setting keeps the SerialPort default.
    ''' </summary>
    Friend WithEvents SerialPort1 As New System.IO.Ports.SerialPort With {.BaudRate = 115200}
    Friend WithEvents Label1 As New System.Windows.Forms.Label
    ''' <summary>
    ''' The 1 to 60 range matches the first bound of the per-zone arrays, so the spinner value can
    ''' be used as an index without a bounds check.
    ''' </summary>
    Friend WithEvents numeroZR As New System.Windows.Forms.NumericUpDown With {.Minimum = 1, .Maximum = 60, .Value = 1}
    Friend WithEvents liste_moy As New System.Windows.Forms.ListBox
    Friend WithEvents liste_dist As New System.Windows.Forms.ListBox
    ''' <summary>
    ''' Starts with the text "0", as do Label8, Label18 and PointTotalLabel below.
    ''' </summary>
    Friend WithEvents TextBox1 As New System.Windows.Forms.TextBox With {.Text = "0"}
    Friend WithEvents label2 As New System.Windows.Forms.Label
    Friend WithEvents moyenne_text As New System.Windows.Forms.TextBox
    Friend WithEvents distance_text As New System.Windows.Forms.TextBox
    Friend WithEvents Label3 As New System.Windows.Forms.Label
    Friend WithEvents Label4 As New System.Windows.Forms.Label
    Friend WithEvents Label5 As New System.Windows.Forms.Label
    Friend WithEvents Label6 As New System.Windows.Forms.Label
    Friend WithEvents Label7 As New System.Windows.Forms.Label
    Friend WithEvents Label8 As New System.Windows.Forms.Label With {.Text = "0"}
    Friend WithEvents GroupBox1 As New System.Windows.Forms.GroupBox
    Friend WithEvents latitudedec As New System.Windows.Forms.TextBox
    Friend WithEvents longitudedec As New System.Windows.Forms.TextBox
    Friend WithEvents distgps As New System.Windows.Forms.TextBox
    Friend WithEvents Label12 As New System.Windows.Forms.Label
    Friend WithEvents Label13 As New System.Windows.Forms.Label
    Friend WithEvents Button2 As New System.Windows.Forms.Button
    Friend WithEvents RadioButton1 As New System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As New System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton3 As New System.Windows.Forms.RadioButton
    Friend WithEvents Label14 As New System.Windows.Forms.Label
    Friend WithEvents latitudedeg As New System.Windows.Forms.TextBox
    Friend WithEvents longitudedeg As New System.Windows.Forms.TextBox
    Friend WithEvents latitudeminute As New System.Windows.Forms.TextBox
    Friend WithEvents longitudeminute As New System.Windows.Forms.TextBox
    Friend WithEvents latitudeseconde As New System.Windows.Forms.TextBox
    Friend WithEvents longitudeseconde As New System.Windows.Forms.TextBox
    Friend WithEvents latitudeminutedec As New System.Windows.Forms.TextBox
    Friend WithEvents longitudeminutedec As New System.Windows.Forms.TextBox
    Friend WithEvents latitudelist1 As New System.Windows.Forms.ListBox
    Friend WithEvents longitudelist1 As New System.Windows.Forms.ListBox
    Friend WithEvents distancelist As New System.Windows.Forms.ListBox
    Friend WithEvents Label15 As New System.Windows.Forms.Label
    Friend WithEvents Label16 As New System.Windows.Forms.Label
    Friend WithEvents Label17 As New System.Windows.Forms.Label
    Friend WithEvents latitudelist2 As New System.Windows.Forms.ListBox
    Friend WithEvents longitudelist2 As New System.Windows.Forms.ListBox
    Friend WithEvents latitudelist3 As New System.Windows.Forms.ListBox
    Friend WithEvents longitudelist3 As New System.Windows.Forms.ListBox
    Friend WithEvents Button3 As New System.Windows.Forms.Button
    Friend WithEvents com As New System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As New System.Windows.Forms.Label
    Friend WithEvents connect As New System.Windows.Forms.Button
    Friend WithEvents envoi As New System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As New System.Windows.Forms.GroupBox
    Friend WithEvents Label10 As New System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As New System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox3 As New System.Windows.Forms.GroupBox
    Friend WithEvents Label19 As New System.Windows.Forms.Label
    Friend WithEvents Label20 As New System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As New System.Windows.Forms.GroupBox
    Friend WithEvents OpenFileDialog1 As New System.Windows.Forms.OpenFileDialog With {.FileName = "OpenFileDialog1"}
    Friend WithEvents choix_fichier As New System.Windows.Forms.Button
    Friend WithEvents choix_fichier_distances As New System.Windows.Forms.Button
    Friend WithEvents lire As New System.Windows.Forms.Button
    Friend WithEvents enregistrer As New System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As New System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents SaveFileDialog1 As New System.Windows.Forms.SaveFileDialog
    Friend WithEvents ouvrir_combine As New System.Windows.Forms.Button
    Friend WithEvents Label22 As New System.Windows.Forms.Label
    Friend WithEvents Label23 As New System.Windows.Forms.Label
    Friend WithEvents Label24 As New System.Windows.Forms.Label
    Friend WithEvents Label25 As New System.Windows.Forms.Label
    Friend WithEvents fichier_dist_seul As New System.Windows.Forms.Button
    Friend WithEvents Label26 As New System.Windows.Forms.Label
    Friend WithEvents ProgressBar2 As New System.Windows.Forms.ProgressBar
    Friend WithEvents envoi_dist As New System.Windows.Forms.Button
    Friend WithEvents Label11 As New System.Windows.Forms.Label
    Friend WithEvents Button5 As New System.Windows.Forms.Button
    Friend WithEvents Label21 As New System.Windows.Forms.Label
    Friend WithEvents Label27 As New System.Windows.Forms.Label
    Friend WithEvents Label28 As New System.Windows.Forms.Label
    Friend WithEvents envoi_moy As New System.Windows.Forms.Button
    Friend WithEvents fichiercst As New System.Windows.Forms.Button
    Friend WithEvents Label18 As New System.Windows.Forms.Label With {.Text = "0"}
    Friend WithEvents PointTotalLabel As New System.Windows.Forms.Label With {.Text = "0"}
    Friend WithEvents Button6 As New System.Windows.Forms.Button
    Friend WithEvents Button7 As New System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As New System.Windows.Forms.SplitContainer
    Friend WithEvents num_point As New System.Windows.Forms.ListBox
    Friend WithEvents Label29 As New System.Windows.Forms.Label
    Friend WithEvents satellite As New System.Windows.Forms.Button
    Friend WithEvents carte As New System.Windows.Forms.Button
    Friend WithEvents envoi_firmware As New System.Windows.Forms.Button
    Friend WithEvents open_firmware As New System.Windows.Forms.Button
    Friend WithEvents ProgressBar3 As New System.Windows.Forms.ProgressBar
    Friend WithEvents Label31 As New System.Windows.Forms.Label
    Friend WithEvents Label30 As New System.Windows.Forms.Label
    ''' <summary>
    ''' Starts with the text "300".
    ''' </summary>
    Friend WithEvents dist_minimale As New System.Windows.Forms.TextBox With {.Text = "300"}
    Friend WithEvents Label32 As New System.Windows.Forms.Label
    Friend WithEvents type_pt As New System.Windows.Forms.ListBox
    Friend WithEvents Label33 As New System.Windows.Forms.Label

    ''' <summary>
    ''' Defaults to "fr".
    ''' </summary>
    Private langueLogiciel As String = "fr"
    ''' <summary>
    ''' Five language codes; "fr" is not in this list.
    ''' </summary>
    Private ReadOnly languesMessages As String() = {"en", "es", "it", "nl", "ca"}
    ''' <summary>
    ''' Nothing until a table is loaded.
    ''' </summary>
    Private tableMessages As Dictionary(Of String, String()) = Nothing

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Both controls are declared without New, so they stay Nothing until they are assigned.
    ''' </summary>
    Friend WithEvents webDratetia As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents carte2 As GMap.NET.WindowsForms.GMapControl

    ''' <summary>
    ''' Binds the user32 DisableProcessWindowsGhosting function, which stops Windows from replacing
    ''' this process's unresponsive windows with a ghost window.
    ''' </summary>
    Private Declare Sub DisableProcessWindowsGhosting Lib "user32" ()

    ''' <summary>
    ''' Field initializers run before this body, so every control created with New above already
    ''' exists when InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' May be called from any thread. Off the UI thread, the method queues a call to itself and
    ''' returns without waiting. The queued call then passes the InvokeRequired check and updates
    ''' the web view. BeginInvoke runs queued calls in the order they were posted, so messages reach
    ''' the page in the order they were raised.
    ''' </summary>
    Private Sub Bootloader_StatusMessage(message As String)

        ' True when the caller is not the thread that created the form.
        If Me.InvokeRequired Then

            ' The lambda captures message, so the queued call gets the same text.
            Me.BeginInvoke(Sub()
                               Bootloader_StatusMessage(message)
                           End Sub)

            ' Without this exit, the script would also run on the calling thread, and the message
            ' would appear twice.
            Exit Sub

        End If

        ' JsString is applied to the text before it is placed between the double quotes of the
        ' JavaScript argument.
        WebExecute("appendProgrammerStatusFromVB(""" & JsString(message) & """);")

    End Sub

    ''' <summary>
    ''' Uses the same thread handoff as Bootloader_StatusMessage, but sends the text to the page
    ''' function that handles target responses.
    ''' </summary>
    Private Sub Bootloader_TargetMessage(message As String)

        If Me.InvokeRequired Then

            ' The lambda captures message, so the queued call gets the same text.
            Me.BeginInvoke(Sub()
                               Bootloader_TargetMessage(message)
                           End Sub)

            ' Stops the caller's thread from running the script as well.
            Exit Sub

        End If

        ' The text passes through JsString and then through WebExecute, in the same way as the
        ' status handler.
        WebExecute("appendTargetResponseFromVB(""" & JsString(message) & """);")

    End Sub

    ''' <summary>
    ''' Uses the same thread handoff, and passes the firmware file path to the page as a string.
    ''' </summary>
    Private Sub Bootloader_FirmwareFileChanged(path As String)

        If Me.InvokeRequired Then

            ' The lambda captures path, so the queued call gets the same value.
            Me.BeginInvoke(Sub()
                               Bootloader_FirmwareFileChanged(path)
                           End Sub)

            ' Stops the caller's thread from running the script as well.
            Exit Sub

        End If

        ' The path goes through JsString before it is placed between double quotes in the
        ' JavaScript call.
        WebExecute("setFirmwareFileFromVB(""" & JsString(path) & """);")

    End Sub

End Class
