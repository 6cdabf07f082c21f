' Converts four-byte floating-point values written in a Microchip layout into .NET Single values.
' It also pushes serial-port names, connection state and the active zone's GPS records into the
' webDratetia WebView2 page, by calling JavaScript functions with hand-built literals. Form1_Load
' sets the culture and exception reporting, sets which controls are visible, zeroes the per-zone
' tables, wires the bootloader's events and finally starts the WebView initialisation. The WebView
' senders return quietly until CoreWebView2 exists, so they only take effect once that
' initialisation has completed.
Imports System.Text
Imports System.Globalization

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    Partial Public Class IEEE_Microchip

        ''' <summary>
        ''' Expects at least twelve characters, read as four three-digit decimal groups, one per
        ''' byte; for example "000000128127" gives the bytes 0, 0, 128 and 127. The bytes are
        ''' written out as 32 binary characters, two bits are moved to reach the IEEE 754 single
        ''' layout, and the rebuilt bytes go to BitConverter in the same order. Tracing the example
        ''' gives the bytes 0, 0, 128 and 191, which is 0xBF800000, or -1.0, on a little-endian
        ''' machine.
        ''' </summary>
        Public Shared Function MicrochipToIeee(ByVal Microchip As String) As Single
            Dim Decimal1 As Integer
            Dim Decimal2 As Integer
            Dim Decimal3 As Integer
            Dim decimal4 As Integer
            Dim Octet(3) As Byte
            Dim BinOctet1 As String
            Dim BinOctet2 As String
            Dim BinOctet3 As String
            Dim BinOctet4 As String
            Dim BinOctetT As String
            Dim BinIEEE As String = ""
            Dim BinIeee1 As String
            Dim BinIeee2 As String
            Dim BinIeee3 As String
            Dim BinIeee4 As String

            BinOctet1 = Microchip(0) & Microchip(1) & Microchip(2)
            BinOctet2 = Microchip(3) & Microchip(4) & Microchip(5)
            BinOctet3 = Microchip(6) & Microchip(7) & Microchip(8)
            BinOctet4 = Microchip(9) & Microchip(10) & Microchip(11)

            ' Implicit String-to-Integer conversions; a group that is not numeric throws here.
            Decimal1 = BinOctet1
            Decimal2 = BinOctet2
            Decimal3 = BinOctet3
            decimal4 = BinOctet4

            BinOctet1 = decimal_binaire.convDecBin(Decimal1)
            BinOctet2 = decimal_binaire.convDecBin(Decimal2)
            BinOctet3 = decimal_binaire.convDecBin(Decimal3)
            BinOctet4 = decimal_binaire.convDecBin(decimal4)

            '****************** CONVERSION PAR OCTET EN BINAIRE + COMPLETION SI NECESSAIRE  *******************


            If Decimal1 > 127 Then
                BinOctet1 = decimal_binaire.convDecBin(Decimal1)
            End If
            ' The tests are not exclusive: each smaller threshold that holds overwrites the
            ' previous result, so the last true test decides the padding. For 5, every test down
            ' to < 8 holds, giving "00000" followed by the digits of 5, which is eight characters
            ' when convDecBin yields "101".
            If Decimal1 < 128 Then
                BinOctet1 = "0" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 64 Then
                BinOctet1 = "00" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 32 Then
                BinOctet1 = "000" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 16 Then
                BinOctet1 = "0000" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 8 Then
                BinOctet1 = "00000" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 4 Then
                BinOctet1 = "000000" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 2 Then
                BinOctet1 = "0000000" & decimal_binaire.convDecBin(Decimal1)
            End If
            If Decimal1 < 1 Then
                BinOctet1 = "00000000" & decimal_binaire.convDecBin(Decimal1)
            End If

            If Decimal2 > 127 Then
                BinOctet2 = decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 128 Then
                BinOctet2 = "0" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 64 Then
                BinOctet2 = "00" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 32 Then
                BinOctet2 = "000" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 16 Then
                BinOctet2 = "0000" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 8 Then
                BinOctet2 = "00000" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 4 Then
                BinOctet2 = "000000" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 2 Then
                BinOctet2 = "0000000" & decimal_binaire.convDecBin(Decimal2)
            End If
            If Decimal2 < 1 Then
                BinOctet2 = "00000000" & decimal_binaire.convDecBin(Decimal2)
            End If

            If Decimal3 > 127 Then
                BinOctet3 = decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 128 Then
                BinOctet3 = "0" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 64 Then
                BinOctet3 = "00" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 32 Then
                BinOctet3 = "000" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 16 Then
                BinOctet3 = "0000" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 8 Then
                BinOctet3 = "00000" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 4 Then
                BinOctet3 = "000000" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 2 Then
                BinOctet3 = "0000000" & decimal_binaire.convDecBin(Decimal3)
            End If
            If Decimal3 < 1 Then
                BinOctet3 = "00000000" & decimal_binaire.convDecBin(Decimal3)
            End If

            If decimal4 > 127 Then
                BinOctet4 = decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 128 Then
                BinOctet4 = "0" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 64 Then
                BinOctet4 = "00" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 32 Then
                BinOctet4 = "000" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 16 Then
                BinOctet4 = "0000" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 8 Then
                BinOctet4 = "00000" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 4 Then
                BinOctet4 = "000000" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 2 Then
                BinOctet4 = "0000000" & decimal_binaire.convDecBin(decimal4)
            End If
            If decimal4 < 1 Then
                BinOctet4 = "00000000" & decimal_binaire.convDecBin(decimal4)
            End If

            ' The index arithmetic below assumes every group is exactly eight characters, so this
            ' string is 32 characters with group 1 first.
            BinOctetT = BinOctet1 & BinOctet2 & BinOctet3 & BinOctet4

            ' Bits 0 to 15, the first two bytes, are copied unchanged.
            For compte As Integer = 0 To 15

                BinIEEE = BinIEEE & BinOctetT.Chars(compte)

            Next

            ' Position 16 of the result takes bit 31, the lowest bit of the fourth byte.
            BinIEEE = BinIEEE & BinOctetT.Chars(31)

            ' Bits 17 to 23 keep their places, which completes the third byte.
            For compte As Integer = 17 To 23

                BinIEEE = BinIEEE & BinOctetT.Chars(compte)

            Next

            ' Bit 16, the top bit of the third byte, becomes the top bit of the fourth byte,
            ' followed by bits 24 to 30. In the example this turns 127 (01111111) into 191
            ' (10111111) and leaves 128 in the third byte.
            BinIeee1 = BinOctetT.Chars(16)

            BinIEEE = BinIEEE & BinIeee1

            For compte As Integer = 24 To 30

                BinIEEE = BinIEEE & BinOctetT.Chars(compte)

            Next

            BinIeee1 = ""
            BinIeee2 = ""
            BinIeee3 = ""
            BinIeee4 = ""

            ' Splits the rebuilt string back into four eight-character groups by position.
            For compte As Integer = 0 To 7

                BinIeee1 = BinIeee1 & BinIEEE.Chars(compte)
                BinIeee2 = BinIeee2 & BinIEEE.Chars(8 + compte)
                BinIeee3 = BinIeee3 & BinIEEE.Chars(16 + compte)
                BinIeee4 = BinIeee4 & BinIEEE.Chars(24 + compte)


            Next

            ' Each group becomes a number again and is stored in Octet through an implicit
            ' Integer-to-Byte conversion, so values must stay within 0 to 255.
            Decimal1 = decimal_binaire.convBinDec(BinIeee1)
            Decimal2 = decimal_binaire.convBinDec(BinIeee2)
            Decimal3 = decimal_binaire.convBinDec(BinIeee3)
            decimal4 = decimal_binaire.convBinDec(BinIeee4)

            Octet(0) = Decimal1
            Octet(1) = Decimal2
            Octet(2) = Decimal3
            Octet(3) = decimal4

            ' BitConverter reads the bytes in machine order, so on little-endian hardware
            ' Octet(3), built from the fourth group, carries the sign and the high exponent bits.
            Return BitConverter.ToSingle(Octet, 0)


        End Function

    End Class

    ''' <summary>
    ''' Sends the names of the serial ports currently present to setComPortsFromVB as a JavaScript
    ''' array of strings; with no ports the array is "[]".
    ''' </summary>
    Private Async Sub EnvoyerPortsComVersWebView()
        ' Before the WebView2 core exists there is nowhere to run the script, so the call is
        ' dropped.
        If webDratetia.CoreWebView2 Is Nothing Then Exit Sub

        Dim noms = System.IO.Ports.SerialPort.GetPortNames()
        Dim sb As String = "["
        For i As Integer = 0 To noms.Length - 1

            If i > 0 Then sb &= ","
            ' Backslashes are escaped before quotes so that the backslash added in front of a
            ' quote is not doubled in turn; a name such as COM3 passes unchanged.
            sb &= """" & noms(i).Replace("\", "\\").Replace("""", "\""") & """"
        Next
        sb &= "]"

        Await webDratetia.ExecuteScriptAsync("setComPortsFromVB(" & sb & ");")
    End Sub
    ''' <summary>
    ''' Tells setDeviceConnectedFromVB whether a device is connected and on which port, as a
    ''' JavaScript boolean literal and a quoted string. port must not be Nothing, because Replace is
    ''' called on it.
    ''' </summary>
    Private Async Sub EnvoyerEtatConnexionVersWebView(ByVal connecte As Boolean,
                                                  ByVal port As String)
        If webDratetia.CoreWebView2 Is Nothing Then Exit Sub

        Dim connecteJs As String
        If connecte Then
            connecteJs = "true"
        Else
            connecteJs = "false"
        End If

        Dim portJs As String = port.Replace("\", "\\").Replace("""", "\""")

        Dim script As String =
        "setDeviceConnectedFromVB(" & connecteJs & ", " &
        """" & portJs & """" &
        ");"

        Await webDratetia.ExecuteScriptAsync(script)
    End Sub

    ' ============================================================
    '  ENVOI DES DONNÉES DE LA FICHE RECO ACTIVE VERS LA WEBVIEW
    '  (facultatif mais pratique pour préremplir le tableau)
    ' ============================================================

    Private Async Sub EnvoyerRecosVersWebView()
        ' Unlike the two senders above, this one also returns when webDratetia itself is Nothing.
        If webDratetia Is Nothing OrElse webDratetia.CoreWebView2 Is Nothing Then Exit Sub


        ' The zone selected in numeroZR picks the row of every per-zone table read below.
        Dim numZr As Integer = System.Convert.ToInt32(numeroZR.Value)


        ' num_chang1_tab is used as the last index to send, inclusive, so entries 0 to dernier are
        ' sent.
        Dim dernier As Integer = num_chang1_tab(numZr)


        ' A negative value becomes -1, so the loop does not run and the array is empty. A value
        ' above MAX_INDEX_AFFICHAGE_RECOS is capped, which limits the output to
        ' MAX_INDEX_AFFICHAGE_RECOS + 1 entries.
        If dernier < 0 Then dernier = -1
        If dernier > MAX_INDEX_AFFICHAGE_RECOS Then dernier = MAX_INDEX_AFFICHAGE_RECOS

        Dim sb As New System.Text.StringBuilder()
        sb.Append("["c)

        For i As Integer = 0 To dernier
            If i > 0 Then sb.Append(","c)

            ' Stored distances are divided by 1000 and written with three decimals, so 1234
            ' becomes "1.234".
            Dim distKm As Double = distance_gps_tab(numZr, i) / 1000.0

            Dim lat As Double = latitude_tab(numZr, i)
            Dim lng As Double = longitude_tab(numZr, i)

            Dim latStr As String = ""
            Dim lngStr As String = ""


            ' Form1_Load makes fr-FR the thread culture, which would write decimal commas; the
            ' invariant culture keeps a dot in numbers sent to JavaScript.
            Dim invar As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

            ' NaN coordinates are sent as empty strings.
            If Not Double.IsNaN(lat) Then latStr = lat.ToString("0.0000000", invar)
            If Not Double.IsNaN(lng) Then lngStr = lng.ToString("0.0000000", invar)


            Dim typeLibelle As String = LibelleTypeDepuisCode(type_pt_tab(numZr, i))


            ' A point at exactly 0, 0 is also sent without coordinates, which covers entries that
            ' Form1_Load only zeroed.
            If lat = 0 AndAlso lng = 0 Then
                latStr = ""
                lngStr = ""
            End If


            ' Each entry becomes an object whose four fields are all strings, dist included; the
            ' latitude, longitude and type text pass through JsString before being quoted.
            sb.Append("{")
            sb.Append("""dist"":""").Append(distKm.ToString("0.000", invar)).Append(""",")
            sb.Append("""lat"":""").Append(JsString(latStr)).Append(""",")
            sb.Append("""lng"":""").Append(JsString(lngStr)).Append(""",")
            sb.Append("""type"":""").Append(JsString(typeLibelle)).Append("""")
            sb.Append("}")
        Next


        sb.Append("]"c)

        Dim js As String = "setRecosFromVB(" & sb.ToString() & ");"

        Await webDratetia.ExecuteScriptAsync(js)
    End Sub


    ''' <summary>
    ''' As an Async Sub, Load hands control back at the Await on the WebView initialisation, so all
    ''' the set-up above is finished before that initialisation completes.
    ''' </summary>
    Private Async Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' fr-FR becomes the culture of the UI thread and of threads created later, so default
        ' number formatting uses decimal commas.
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = New System.Globalization.CultureInfo("fr-FR")
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("fr-FR")
        ' Stops Windows from replacing a window that stops responding with a ghost copy.
        DisableProcessWindowsGhosting()


        ' Exceptions left uncaught, on the UI thread or elsewhere in the domain, are shown in a
        ' message box with their full text.
        AddHandler System.Windows.Forms.Application.ThreadException,
            Sub(sender2 As Object, ex2 As System.Threading.ThreadExceptionEventArgs)
                MessageBox.Show("Erreur UI non interceptée : " & ex2.Exception.ToString())
            End Sub


        AddHandler System.AppDomain.CurrentDomain.UnhandledException,
            Sub(sender2 As Object, ex2 As System.UnhandledExceptionEventArgs)
                MessageBox.Show("Erreur fatale : " & ex2.ExceptionObject.ToString())
            End Sub


        '*********masquage de certaines lignes *********

        SplitContainer1.Visible = False

        '********ajout de la liste des ports au studio *************

        Dim port As String

        ' Each entry of ports is added to the com list, reusing the port variable declared above.
        For Each port In ports

            com.Items.Add(port)

        Next

        '********* initialisations **********


        time = 0


        GroupBox1.Visible = True
        GroupBox2.Visible = True
        GroupBox3.Visible = False
        envoi.Visible = False
        lire.Visible = False
        connect.Visible = False
        GroupBox4.Visible = True
        envoi_dist.Visible = False
        envoi_moy.Visible = False

        '***********************************  VARIABLES GENERALES **************


        For _currentIndex = 0 To 59

            ' Clears coordinates and distances for 60 zones of 100 entries; the bounds 59 and 99
            ' must stay within the arrays' dimensions, or an IndexOutOfRangeException is thrown.
            For _currentSubIndex = 0 To 99

                latitude_tab(_currentIndex, _currentSubIndex) = 0
                longitude_tab(_currentIndex, _currentSubIndex) = 0
                distance_gps_tab(_currentIndex, _currentSubIndex) = 0

            Next

        Next

        For _currentIndex = 0 To 59

            ' Each zone starts at 0, so EnvoyerRecosVersWebView sends one entry, index 0, with
            ' dist "0.000" and blank coordinates, rather than an empty array.
            num_chang1_tab(_currentIndex) = 0

        Next

        ' The bootloader works over SerialPort1; its status, firmware and progress events are
        ' wired here, before the WebView initialisation is awaited.
        bootloader = New BootloaderSblx(SerialPort1)

        AddHandler bootloader.StatusMessage, AddressOf Bootloader_StatusMessage
        AddHandler bootloader.TargetMessage, AddressOf Bootloader_TargetMessage
        AddHandler bootloader.FirmwareFileChanged, AddressOf Bootloader_FirmwareFileChanged
        AddHandler bootloader.FirmwareProgressStart, AddressOf Bootloader_FirmwareProgressStart
        AddHandler bootloader.FirmwareProgressChanged, AddressOf Bootloader_FirmwareProgressChanged
        AddHandler bootloader.FirmwareProgressDone, AddressOf Bootloader_FirmwareProgressDone
        AddHandler bootloader.FirmwareProgressError, AddressOf Bootloader_FirmwareProgressError
        ' Comes last because the WebView senders in this file do nothing until this has created
        ' CoreWebView2.
        Await InitialiserWebViewDratetiaAsync()

    End Sub


End Class
