' Stand-in for the DRATETIA device (a host these machines lack): a console program on the device
' end of a pty pair (socat pty,raw,echo=0,link=/tmp/ttyDRATETIA pty,raw,echo=0,link=/tmp/ttyDRATETIA-device).
' It speaks the device protocol of shared/design.md, keeps what it is sent, answers rcp with it,
' and prints a readable line for every finished command.
' Usage: device [port] [--version N] [--sans-gps]   (port: /tmp/ttyDRATETIA-device; N: 1)
Imports System.Globalization
Imports System.IO.Ports
Imports System.Text

Module Device
    Const COORD_INVALIDE As Integer = 2000000000

    Private port As SerialPort
    Private versionAttendue As Integer = 1
    Private sansGps As Boolean = False
    ' 60 ZR of points: raw distance (type in the two top bits), latitude, longitude (degrees x 1e7).
    Private ReadOnly distances(60) As List(Of UInteger)
    Private ReadOnly latitudes(60) As List(Of Integer)
    Private ReadOnly longitudes(60) As List(Of Integer)
    ' 60 ZR of averages: distances and speeds, as received (Microchip floats).
    Private ReadOnly moyDistances(60) As List(Of Byte())
    Private ReadOnly moyVitesses(60) As List(Of Byte())
    Private textes As Byte() = Nothing
    Private capture As Boolean = False
    Private ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture

    Sub Main(args As String())
        Dim nom = "/tmp/ttyDRATETIA-device"
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--version" : i += 1 : versionAttendue = CInt(args(i))
                Case "--sans-gps" : sansGps = True
                Case Else : nom = args(i)
            End Select
        Next
        For zr = 0 To 60
            distances(zr) = New List(Of UInteger) : latitudes(zr) = New List(Of Integer) : longitudes(zr) = New List(Of Integer)
            moyDistances(zr) = New List(Of Byte()) : moyVitesses(zr) = New List(Of Byte())
        Next
        port = New SerialPort(nom, 115200) With {.ReadTimeout = SerialPort.InfiniteTimeout}
        port.Open()
        Console.WriteLine("appareil prêt sur " & nom & " (version de textes attendue " & versionAttendue & ")")
        Dim recu As String = ""
        Do
            recu &= ChrW(port.ReadByte())
            For Each commande In If(capture, {"sblx", "ersa", "ersd", "ersp", "prog", "fin", "rst"}, {"aok", "env0", "dis", "moy", "rcp", "raz", "txt", "sblx"})
                If recu.EndsWith(commande) Then
                    recu = ""
                    Executer(commande)
                    Exit For
                End If
            Next
            If recu.Length > 64 Then recu = recu.Substring(32)
        Loop
    End Sub

    Private Sub Ecrire(texte As String)
        port.Write(texte)
    End Sub

    Private Function Lire(n As Integer) As Byte()
        Dim b(n - 1) As Byte, lu = 0
        While lu < n
            lu += port.Read(b, lu, n - lu)
        End While
        Return b
    End Function

    Private Sub Echo(b As Byte())
        port.Write(b, 0, b.Length)
    End Sub

    Private Function Texte(b As Byte()) As String
        Return Encoding.ASCII.GetString(b)
    End Function

    Private Function TextesAJour() As Boolean
        Return textes IsNot Nothing AndAlso Texte(textes.Take(3).ToArray()) = "AVT" AndAlso textes(3) = versionAttendue
    End Function

    Private Sub Executer(commande As String)
        Select Case commande
            Case "aok"
                Ecrire("connexionok")
                If Not TextesAJour() Then Ecrire("txtko")
                Console.WriteLine("aok : connexionok" & If(TextesAJour(), "", ", txtko (textes à charger)"))
            Case "env0"
                Ecrire("envdonnok")
                Dim nouvelles(60) As List(Of UInteger), lats(60) As List(Of Integer), lons(60) As List(Of Integer)
                Dim zr = 1
                nouvelles(zr) = New List(Of UInteger)
                Do
                    Dim mot = Lire(4)
                    Select Case Texte(mot)
                        Case "suiv" : zr += 1 : If zr <= 60 Then nouvelles(zr) = New List(Of UInteger)
                        Case "cord" : Exit Do
                        Case Else : Echo(mot) : If zr <= 60 Then nouvelles(zr).Add(BitConverter.ToUInt32(mot, 0))
                    End Select
                Loop
                zr = 1
                lats(zr) = New List(Of Integer) : lons(zr) = New List(Of Integer)
                Do
                    Dim mot = Lire(8)
                    Select Case Texte(mot)
                        Case "suiv1234" : zr += 1 : If zr <= 60 Then lats(zr) = New List(Of Integer) : lons(zr) = New List(Of Integer)
                        Case "fini1234" : Exit Do
                        Case Else
                            Echo(mot)
                            If zr <= 60 Then lats(zr).Add(BitConverter.ToInt32(mot, 0)) : lons(zr).Add(BitConverter.ToInt32(mot, 4))
                    End Select
                Loop
                For z = 1 To 60
                    Ranger(z, If(nouvelles(z), New List(Of UInteger)), lats(z), lons(z))
                Next
                Console.WriteLine("env0 : " & Bilan(Function(z) distances(z).Count, " point(s)") & " ; " & DetailPoints())
            Case "dis"
                Ecrire("envdistok")
                Dim zr = 1
                Dim nouvelles As New List(Of UInteger)
                Do
                    Dim mot = Lire(4)
                    Select Case Texte(mot)
                        Case "suiv"
                            If zr <= 60 Then Ranger(zr, nouvelles, latitudes(zr), longitudes(zr))
                            zr += 1 : nouvelles = New List(Of UInteger)
                        Case "fini" : Exit Do
                        Case Else : Echo(mot) : nouvelles.Add(BitConverter.ToUInt32(mot, 0))
                    End Select
                Loop
                Console.WriteLine("dis : " & Bilan(Function(z) distances(z).Count, " distance(s)") & " ; " & DetailPoints())
            Case "moy"
                Ecrire("envmoydok")
                Dim listes = moyDistances
                Dim zr = 1
                Dim vues As New HashSet(Of Integer)
                Do
                    Dim mot = Lire(4)
                    Select Case Texte(mot)
                        Case "suiv" : zr += 1
                        Case "moye" : listes = moyVitesses : zr = 1
                        Case "fini" : Lire(4) : Exit Do
                        Case Else
                            Echo(mot)
                            If vues.Add(zr * 2 + If(listes Is moyVitesses, 1, 0)) Then listes(zr).Clear()
                            listes(zr).Add(mot)
                    End Select
                Loop
                ' A change is a distance and a speed; the unused slots (speed 0) are not printed.
                Dim changements = Function(z As Integer) Enumerable.Range(0, Math.Min(moyDistances(z).Count, moyVitesses(z).Count)).
                    Where(Function(j) Flottant(moyVitesses(z)(j)) <> 0).Select(Function(j) (Flottant(moyDistances(z)(j)) / 1000).ToString("0.000", inv) & " km à " &
                        (Flottant(moyVitesses(z)(j)) / 100).ToString("0.00", inv) & " km/h")
                Console.WriteLine("moy : " & String.Join(" ; ", Enumerable.Range(1, 60).Where(Function(z) changements(z).Any()).Select(
                    Function(z) "ZR " & z & " " & String.Join(" ", changements(z)))))
            Case "rcp"
                Ecrire("rcpcordok")
                For zr = 1 To 60
                    Echo(BitConverter.GetBytes(CUShort(distances(zr).Count)))
                Next
                For zr = 1 To 60
                    For k = 0 To distances(zr).Count - 1
                        Echo(BitConverter.GetBytes(latitudes(zr)(k)))
                        Echo(BitConverter.GetBytes(longitudes(zr)(k)))
                    Next
                Next
                For zr = 1 To 60
                    For Each d In distances(zr)
                        Echo(BitConverter.GetBytes(d))
                    Next
                Next
                Console.WriteLine("rcp : " & Bilan(Function(z) distances(z).Count, " point(s)") & " envoyés")
            Case "raz"
                Ecrire("razok")
                For zr = 1 To 60
                    distances(zr).Clear() : latitudes(zr).Clear() : longitudes(zr).Clear()
                Next
                Threading.Thread.Sleep(300)
                Ecrire(If(sansGps, "sansgpsok", "ok"))
                Console.WriteLine("raz : points effacés" & If(sansGps, ", module GPS absent (sansgps)", ""))
            Case "txt"
                Ecrire("txtok")
                Dim l = Lire(2)
                Dim taille = l(0) + 256 * l(1)
                Dim image As New List(Of Byte)
                For p = 1 To taille \ 16
                    Dim paquet = Lire(16)
                    Echo(paquet)
                    image.AddRange(paquet)
                Next
                textes = image.ToArray()
                Ecrire(If(TextesAJour(), "finiok", "versionok"))
                Console.WriteLine("txt : " & taille & " octets, version " & If(textes.Length > 3, textes(3), -1) & If(TextesAJour(), " : finiok", " : versionok (attendue " & versionAttendue & ")"))
            Case "sblx"
                If Not capture Then
                    capture = True
                    Ecrire("sblxok")
                    Console.WriteLine("sblx : cible capturée par le bootloader")
                End If
            Case "ersa", "ersd", "ersp"
                If commande <> "ersp" Then textes = Nothing
                Ecrire(commande & "ok")
                Console.WriteLine(commande & " : " & If(commande = "ersa", "tout effacé", If(commande = "ersd", "données effacées", "programme effacé")))
            Case "prog"
                Ecrire("progok")
                Dim n = 0
                Dim ligne As New StringBuilder()
                Do
                    Dim c = ChrW(port.ReadByte())
                    If c <> vbCr Then
                        ligne.Append(c)
                        If ligne.ToString() = "fin" Then Exit Do
                        Continue Do
                    End If
                    n += 1
                    ligne.Clear()
                    Ecrire("ok")
                Loop
                textes = Nothing
                Ecrire("finok")
                Console.WriteLine("prog : " & n & " enregistrement(s) programmé(s) ; fin : finok")
            Case "fin"
                Ecrire("finok")
                Console.WriteLine("fin : finok")
            Case "rst"
                Ecrire("rstok")
                capture = False
                Console.WriteLine("rst : redémarrage du programme")
        End Select
    End Sub

    ''' <summary>Keeps a ZR's points; one point of distance 0 with invalid coordinates is an empty ZR.</summary>
    Private Sub Ranger(zr As Integer, dist As List(Of UInteger), lats As List(Of Integer), lons As List(Of Integer))
        lats = If(lats, New List(Of Integer)) : lons = If(lons, New List(Of Integer))
        Dim n = dist.Count
        Dim la = Enumerable.Range(0, n).Select(Function(k) If(k < lats.Count, lats(k), COORD_INVALIDE)).ToList()
        Dim lo = Enumerable.Range(0, n).Select(Function(k) If(k < lons.Count, lons(k), COORD_INVALIDE)).ToList()
        If n = 1 AndAlso dist(0) = 0 AndAlso la(0) = COORD_INVALIDE Then dist = New List(Of UInteger) : la.Clear() : lo.Clear()
        distances(zr) = New List(Of UInteger)(dist) : latitudes(zr) = la : longitudes(zr) = lo
    End Sub

    Private Function Bilan(nombre As Func(Of Integer, Integer), unite As String) As String
        Dim zrs = Enumerable.Range(1, 60).Where(Function(z) nombre(z) > 0).Select(Function(z) "ZR " & z & " : " & nombre(z) & unite)
        Return If(zrs.Any(), String.Join(", ", zrs), "toutes les ZR vides")
    End Function

    Private Function DetailPoints() As String
        Dim types = {"AUTO", "CP", "PK", "CH"}
        Return String.Join(" ; ", Enumerable.Range(1, 60).Where(Function(z) distances(z).Count > 0).Select(
            Function(z) "ZR " & z & " " & String.Join(" ", distances(z).Select(Function(d, k) (d And &H3FFFFFFFUI) & "m/" & types(CInt(d >> 30)) & "/" &
                If(latitudes(z)(k) = COORD_INVALIDE, "INVALIDE", (latitudes(z)(k) / 10000000.0).ToString("0.0000000", inv) & "," & (longitudes(z)(k) / 10000000.0).ToString("0.0000000", inv))))))
    End Function

    Private Function Flottant(microchip As Byte()) As Single
        Return BitConverter.ToSingle(DRATETIA.form1.IEEE_Microchip.MicrochipToIeeeByte(microchip), 0)
    End Function
End Module
