' Part of form1 holding its disposal, two custom map markers, data holder classes for web items,
' and a set of number converters. The markers are drawn with GDI+ and centred on their coordinates
' by a negative offset of half their size. The converters work on text: decimal and hexadecimal
' values pass through a string of '0' and '1' characters. The float routines build on that chain
' to move the sign and exponent bits of a single-precision value between the standard layout and
' one with a whole exponent byte, and back. Option Strict Off lets Double and Integer results
' narrow implicitly in these routines.
Option Strict Off

Imports System.Globalization
Imports GMap.NET
Imports GMap.NET.WindowsForms

Partial Public Class form1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.webDratetia = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.carte2 = New GMap.NET.WindowsForms.GMapControl()
        CType(Me.webDratetia, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'webDratetia
        '
        Me.webDratetia.AllowExternalDrop = True
        Me.webDratetia.CreationProperties = Nothing
        Me.webDratetia.DefaultBackgroundColor = System.Drawing.Color.White
        Me.webDratetia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webDratetia.Location = New System.Drawing.Point(0, 0)
        Me.webDratetia.Name = "webDratetia"
        Me.webDratetia.Size = New System.Drawing.Size(1906, 1037)
        Me.webDratetia.TabIndex = 0
        Me.webDratetia.ZoomFactor = 1.0R
        '
        'carte2
        '
        Me.carte2.Bearing = 0!
        Me.carte2.CanDragMap = True
        Me.carte2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.carte2.EmptyTileColor = System.Drawing.Color.Navy
        Me.carte2.GrayScaleMode = False
        Me.carte2.HelperLineOption = GMap.NET.WindowsForms.HelperLineOptions.DontShow
        Me.carte2.LevelsKeepInMemory = 5
        Me.carte2.Location = New System.Drawing.Point(0, 0)
        Me.carte2.MarkersEnabled = True
        Me.carte2.MaxZoom = 2
        Me.carte2.MinZoom = 2
        Me.carte2.MouseWheelZoomEnabled = True
        Me.carte2.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionAndCenter
        Me.carte2.Name = "carte2"
        Me.carte2.NegativeMode = False
        Me.carte2.PolygonsEnabled = True
        Me.carte2.RetryLoadTile = 0
        Me.carte2.RoutesEnabled = True
        Me.carte2.ScaleMode = GMap.NET.WindowsForms.ScaleModes.Integer
        Me.carte2.SelectedAreaFillColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(105, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.carte2.ShowTileGridLines = False
        Me.carte2.Size = New System.Drawing.Size(1906, 1037)
        Me.carte2.TabIndex = 1
        Me.carte2.Visible = False
        Me.carte2.Zoom = 0R
        '
        'form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(13.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(1906, 1037)
        Me.Controls.Add(Me.webDratetia)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "form1"
        Me.Text = " "
        CType(Me.webDratetia, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private Sub PositionCloseButton()
        ' Keeps the close button 16 pixels in from the right edge of the top panel; it reads the
        ' current widths, so the position is only right for the sizes at the time of the call.
        btnCarteFermer.Left = panelCarteTop.Width - btnCarteFermer.Width - 16
    End Sub

    ''' <summary>
    ''' Map marker showing a numbered ring; the number is turned into its label with the invariant
    ''' culture, so the digits never depend on the user's locale.
    ''' </summary>
    Private Class RecoSelectionMarker
        Inherits GMapMarker

        Private ReadOnly libelle As String

        Public Sub New(ByVal position As PointLatLng, ByVal numeroPoint As Integer)
            MyBase.New(position)
            libelle = numeroPoint.ToString(CultureInfo.InvariantCulture)
            Me.Size = New Size(46, 46)
            ' An offset of minus half the 46-pixel size puts the marker's centre on the coordinate
            ' rather than its top-left corner.
            Me.Offset = New Point(-23, -23)
        End Sub

        Public Overrides Sub OnRender(ByVal g As Graphics)
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            Using crayon As New Pen(Color.White, 4.0F)
                ' The 34-pixel ring inset by 6 on each side fits exactly inside the 46-pixel box
                ' (6 + 34 + 6 = 46).
                g.DrawEllipse(crayon, LocalPosition.X + 6, LocalPosition.Y + 6, 34, 34)
            End Using
            Using fond As New SolidBrush(Color.White)
                Using texte As New SolidBrush(Color.FromArgb(15, 23, 42))
                    Using police As New Font("Segoe UI", 8.0F, FontStyle.Bold)
                        ' A label box 22 wide at x+12 is centred horizontally (12 + 22 + 12 = 46)
                        ' and starts 2 pixels above the box, so it sits over the top of the ring;
                        ' filling it white first keeps the ring line from showing through the
                        ' digits.
                        Dim zone As New Rectangle(LocalPosition.X + 12, LocalPosition.Y - 2, 22, 16)
                        g.FillRectangle(fond, zone)
                        g.DrawString(libelle, police, texte, zone)
                    End Using
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Translucent halo drawn around a pin: orange when officiel is true, lime-green otherwise.
    ''' </summary>
    Private Class HaloEpingleMarker
        Inherits GMapMarker

        Private ReadOnly couleur As Color

        Public Sub New(ByVal position As PointLatLng, ByVal officiel As Boolean)
            MyBase.New(position)
            couleur = If(officiel, Color.FromArgb(251, 146, 60), Color.FromArgb(204, 255, 0))
            Me.Size = New Size(44, 44)
            Me.Offset = New Point(-22, -22)
            ' Not hit-testable, so mouse clicks fall through the halo to any marker beneath it.
            IsHitTestVisible = False
        End Sub

        Public Overrides Sub OnRender(ByVal g As Graphics)
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            ' Alpha 110 of 255 leaves the map visible through the filled disc; the 3-pixel outline
            ' inset by 2 then stays within the 44-pixel box.
            Using halo As New SolidBrush(Color.FromArgb(110, couleur))
                g.FillEllipse(halo, LocalPosition.X, LocalPosition.Y, 44, 44)
            End Using
            Using contour As New Pen(couleur, 3.0F)
                g.DrawEllipse(contour, LocalPosition.X + 2, LocalPosition.Y + 2, 40, 40)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Property holders with no logic; distances, averages and coordinates are kept as text, so
    ''' callers must parse them themselves.
    ''' </summary>
    Private Class WebMessageMoyennes
        Public Property action As String
        Public Property payload As List(Of MoyenneWebItem)
    End Class

    Private Class MoyenneWebItem
        Public Property changement As Integer
        Public Property dist As String
        Public Property moyenne As String
    End Class

    Private Class RecoWebItem
        Public Property point As Integer
        Public Property dist As String
        Public Property lat As String
        Public Property lng As String
        Public Property type As String
    End Class

    Public Class decimal_binaire
        ''' <summary>
        ''' Builds the binary digits by repeated halving, finding each quotient by subtracting 2
        ''' until 0 or 1 remains. Example 6: quotient 3, remainder 0; then 3: quotient 1, remainder
        ''' 1; then 1: quotient 0, remainder 1; giving "110". Zero gives "0" because the outer loop
        ''' runs once. Expects non-negative input.
        ''' </summary>
        Public Shared Function convDecBin(ByVal dec As Integer) As String
            Dim Val_Binair As String = ""
            Do
                Dim entier As Integer = 0
                Dim test As Integer = dec
                Do While test <> 1 And test <> 0
                    test -= 2
                    entier += 1
                Loop
                ' The remainder is prepended, so the first (lowest) bit computed ends up
                ' rightmost.
                Val_Binair = Convert.ToString(dec - 2 * entier) + Val_Binair
                dec = entier
            Loop While dec <> 0
            Return Val_Binair
        End Function

        ''' <summary>
        ''' Reads the string as unsigned binary, most significant digit first: the character at
        ''' index i weighs 2^(length-1-i). Example "1010" gives 8 + 2 = 10. Any character other than
        ''' '1' counts as a zero bit, and an empty string gives 0.
        ''' </summary>
        Public Shared Function convBinDec(ByVal binar As String) As Integer
            Dim puis As Integer
            Dim longueur As Integer = binar.Length
            Dim val As Integer = longueur - 1
            Dim decim As Integer
            If binar = "1" Then
                decim = 1
            ElseIf binar = "0" Then
                decim = 0
            Else
                For i As Integer = 0 To longueur - 1
                    If val >= 0 AndAlso binar.Chars(i) = "1"c Then
                        ' Math.Pow returns a Double; Option Strict Off lets it narrow to Integer
                        ' here.
                        puis = Math.Pow(2, val)
                        val -= 1
                        decim += puis
                    Else
                        val -= 1
                    End If
                Next
            End If
            Return decim
        End Function
    End Class

    Public Class decimal_hexadecimal

        ''' <summary>
        ''' Goes through binary, so the hex digits come out upper-case, e.g. 42 gives "101010" and
        ''' then "2A".
        ''' </summary>
        Public Shared Function convDecHex(ByVal dec As Integer) As String
            Return binaire_hexadecimal.convBinHex(decimal_binaire.convDecBin(dec))
        End Function

        ''' <summary>
        ''' Reverse chain: each hex digit becomes four bits, and the bit string is then summed.
        ''' </summary>
        Public Shared Function convHexDec(ByVal hex As String) As Integer
            Return decimal_binaire.convBinDec(binaire_hexadecimal.convHexBin(hex).Replace(" ", ""))
        End Function
    End Class

    Public Class binaire_hexadecimal
        ''' <summary>
        ''' Left-pads the bits with zeros to a multiple of four, then maps each group of four to one
        ''' upper-case hex digit. Example "110" becomes "0110", giving "6"; "101010" becomes
        ''' "00101010", giving "2A".
        ''' </summary>
        Public Shared Function convBinHex(ByVal binar As String) As String
            Dim Val_hexa As String = ""
            Dim longueur As Integer
            Dim nb As Integer

            Dim a As Integer = 0
            Dim b As Integer = binar.Length Mod 4

            If b > 0 Then
                For i As Integer = 1 To 4 - b
                    binar = "0" + binar
                Next
            End If

            ' A padded string of exactly four bits takes the Else branch for one group; longer
            ' strings give length/4 groups.
            If binar.Length > 4 Then
                longueur = binar.Length \ 4

            Else
                longueur = 1
            End If

            For i As Integer = 1 To longueur
                Dim t As String = binar.Substring(a, 4)
                a += 4

                nb = decimal_binaire.convBinDec(t)

                Select Case nb

                    Case 10
                        Val_hexa = Val_hexa + "A"

                    Case 11
                        Val_hexa = Val_hexa + "B"

                    Case 12
                        Val_hexa = Val_hexa + "C"

                    Case 13
                        Val_hexa = Val_hexa + "D"

                    Case 14
                        Val_hexa = Val_hexa + "E"

                    Case 15
                        Val_hexa = Val_hexa + "F"

                    Case Else
                        ' Values 0 to 9 are appended as their decimal digit.
                        Val_hexa &= nb

                End Select
            Next

            Return Val_hexa

        End Function

        ''' <summary>
        ''' Expands each hex character to exactly four bits, so the output is four times the input
        ''' length and keeps leading zeros. Only upper-case A to F are matched; anything else goes
        ''' to Convert.ToInt32, which throws on a non-digit such as "a".
        ''' </summary>
        Public Shared Function convHexBin(ByVal Hex As String) As String
            Dim bin As String = ""
            Dim Val_Hex As String
            Dim tmp As String
            For i As Integer = 0 To Hex.Length - 1
                Val_Hex = Convert.ToString(Hex(i))
                tmp = ""

                Select Case Val_Hex

                    Case "A"
                        tmp += decimal_binaire.convDecBin(10)

                    Case "B"
                        tmp += decimal_binaire.convDecBin(11)

                    Case "C"
                        tmp += decimal_binaire.convDecBin(12)

                    Case "D"
                        tmp += decimal_binaire.convDecBin(13)

                    Case "E"
                        tmp += decimal_binaire.convDecBin(14)

                    Case "F"
                        tmp += decimal_binaire.convDecBin(15)

                    Case Else
                        tmp += decimal_binaire.convDecBin(Convert.ToInt32(Val_Hex))

                End Select

                ' convDecBin gives no leading zeros, so the loop adds 4 minus its length of them,
                ' e.g. "5" gives "101", padded to "0101".
                If tmp.Length < 4 Then
                    For j As Integer = tmp.Length To 3
                        tmp = "0" + tmp
                    Next
                End If


                bin += tmp

            Next
            Return bin

        End Function

    End Class

    Partial Public Class IEEE_Microchip
        ''' <summary>
        ''' Turns a Single into four bytes with its bit layout regrouped: the mantissa's two low
        ''' bytes stay, the sign moves to the top bit of the third byte above the mantissa's high
        ''' seven bits, and the whole exponent becomes the fourth byte. Example 1.0: exponent 127,
        ''' mantissa 0, giving bytes 0, 0, 0, 127.
        ''' </summary>
        Public Shared Function IeeeToMicrochipByte(ByVal IEEE As Single) As Byte()
            Dim IEEEBIN As String
            Dim IEEETEMP As String
            Dim BinSeparated As String = ""
            Dim microchip(4) As Byte

            ' BitConverter gives the bytes in machine order (least significant first on
            ' little-endian machines) as "XX-XX-XX-XX"; the next line keeps the eight hex
            ' characters without dashes, and convHexBin turns them into 32 bit characters in that
            ' byte order.
            IEEEBIN = BitConverter.ToString(BitConverter.GetBytes(IEEE))
            IEEEBIN = IEEEBIN(0) & IEEEBIN(1) & IEEEBIN(3) & IEEEBIN(4) & IEEEBIN(6) & IEEEBIN(7) & IEEEBIN(9) & IEEEBIN(10)
            IEEETEMP = binaire_hexadecimal.convHexBin(IEEEBIN)

            For i As Integer = 0 To 15
                BinSeparated += IEEETEMP(i)
            Next i
            ' Index 24 is the top bit of the fourth byte (the sign) and index 16 the top bit of
            ' the third (the lowest exponent bit); putting 24 before bits 17-23 and 16 after bits
            ' 25-31 yields sign plus mantissa high bits, then a whole exponent. For 1.0 the input
            ' bytes are 00 00 80 3F and the exponent byte becomes 01111111 = 127.
            Dim seizeBit As String = IEEETEMP(24)
            BinSeparated += seizeBit

            For i As Integer = 17 To 23
                BinSeparated += IEEETEMP(i)
            Next i


            For i As Integer = 25 To 31
                BinSeparated += IEEETEMP(i)
            Next i

            BinSeparated += IEEETEMP(16)

            Dim mantisseLSB As String = ""
            Dim mantisseMSB As String = ""
            Dim signeMantisseHaute As String = ""
            Dim exposant As String = ""

            ' Cuts the regrouped 32 bits into four 8-bit fields in output order.
            For i As Integer = 0 To 7
                mantisseLSB += BinSeparated(i)
                mantisseMSB += BinSeparated(8 + i)
                signeMantisseHaute += BinSeparated(16 + i)
                exposant += BinSeparated(24 + i)
            Next i

            Dim mantisseLSBdec As Integer
            Dim mantisseMSBdec As Integer
            Dim signeMantisseHautedec As Integer
            Dim exposantdec As Integer

            mantisseLSBdec = decimal_binaire.convBinDec(mantisseLSB)
            mantisseMSBdec = decimal_binaire.convBinDec(mantisseMSB)
            signeMantisseHautedec = decimal_binaire.convBinDec(signeMantisseHaute)
            exposantdec = decimal_binaire.convBinDec(exposant)


            ' Pads each value to three decimal digits; Convert.ToByte parses the padded text back
            ' to the same number, so the padding only shapes the text.
            If (mantisseLSBdec < 100) Then
                mantisseLSB = "0" + mantisseLSBdec.ToString
                If (mantisseLSBdec < 10) Then mantisseLSB = "00" + mantisseLSBdec.ToString

            Else
                mantisseLSB = mantisseLSBdec.ToString
            End If

            If (mantisseMSBdec < 100) Then
                mantisseMSB = "0" + mantisseMSBdec.ToString
                If (mantisseMSBdec < 10) Then mantisseMSB = "00" + mantisseMSBdec.ToString
            Else
                mantisseMSB = mantisseMSBdec.ToString
            End If

            If (signeMantisseHautedec < 100) Then
                signeMantisseHaute = "0" + signeMantisseHautedec.ToString
                If (signeMantisseHautedec < 10) Then signeMantisseHaute = "00" + signeMantisseHautedec.ToString
            Else
                signeMantisseHaute = signeMantisseHautedec.ToString
            End If

            If (exposantdec < 100) Then
                exposant = "0" + exposantdec.ToString
                If (exposantdec < 10) Then exposant = "00" + exposantdec.ToString

            Else
                exposant = exposantdec.ToString
            End If

            microchip(0) = Convert.ToByte(mantisseLSB)
            microchip(1) = Convert.ToByte(mantisseMSB)
            microchip(2) = Convert.ToByte(signeMantisseHaute)
            microchip(3) = Convert.ToByte(exposant)

            Return microchip
        End Function
        ''' <summary>
        ''' Same regrouping as IeeeToMicrochipByte, but each byte is written as a three-digit
        ''' decimal, giving a 12-character string; 1.0 yields "000000000127".
        ''' </summary>
        Public Shared Function IeeeToMicrochip(ByVal IEEE As Single) As String
            Dim IEEEBIN As String
            Dim IEEETEMP As String
            Dim BinSeparated As String = ""

            IEEEBIN = BitConverter.ToString(BitConverter.GetBytes(IEEE))
            IEEEBIN = IEEEBIN(0) & IEEEBIN(1) & IEEEBIN(3) & IEEEBIN(4) & IEEEBIN(6) & IEEEBIN(7) & IEEEBIN(9) & IEEEBIN(10)
            IEEETEMP = binaire_hexadecimal.convHexBin(IEEEBIN)

            For i As Integer = 0 To 15
                BinSeparated += IEEETEMP(i)
            Next i
            Dim seizeBit As String = IEEETEMP(24)
            BinSeparated += seizeBit

            For i As Integer = 17 To 23
                BinSeparated += IEEETEMP(i)
            Next i


            For i As Integer = 25 To 31
                BinSeparated += IEEETEMP(i)
            Next i

            BinSeparated += IEEETEMP(16)

            Dim mantisseLSB As String = ""
            Dim mantisseMSB As String = ""
            Dim signeMantisseHaute As String = ""
            Dim exposant As String = ""

            For i As Integer = 0 To 7
                mantisseLSB += BinSeparated(i)
                mantisseMSB += BinSeparated(8 + i)
                signeMantisseHaute += BinSeparated(16 + i)
                exposant += BinSeparated(24 + i)
            Next i

            Dim mantisseLSBdec As Integer
            Dim mantisseMSBdec As Integer
            Dim signeMantisseHautedec As Integer
            Dim exposantdec As Integer

            mantisseLSBdec = decimal_binaire.convBinDec(mantisseLSB)
            mantisseMSBdec = decimal_binaire.convBinDec(mantisseMSB)
            signeMantisseHautedec = decimal_binaire.convBinDec(signeMantisseHaute)
            exposantdec = decimal_binaire.convBinDec(exposant)


            If (mantisseLSBdec < 100) Then
                mantisseLSB = "0" + mantisseLSBdec.ToString
                If (mantisseLSBdec < 10) Then mantisseLSB = "00" + mantisseLSBdec.ToString

            Else
                mantisseLSB = mantisseLSBdec.ToString
            End If

            If (mantisseMSBdec < 100) Then
                mantisseMSB = "0" + mantisseMSBdec.ToString
                If (mantisseMSBdec < 10) Then mantisseMSB = "00" + mantisseMSBdec.ToString
            Else
                mantisseMSB = mantisseMSBdec.ToString
            End If

            If (signeMantisseHautedec < 100) Then
                signeMantisseHaute = "0" + signeMantisseHautedec.ToString
                If (signeMantisseHautedec < 10) Then signeMantisseHaute = "00" + signeMantisseHautedec.ToString
            Else
                signeMantisseHaute = signeMantisseHautedec.ToString
            End If

            If (exposantdec < 100) Then
                exposant = "0" + exposantdec.ToString
                If (exposantdec < 10) Then exposant = "00" + exposantdec.ToString

            Else
                exposant = exposantdec.ToString
            End If

            ' Fixed-width fields let a reader split the result every three characters.
            Return mantisseLSB & mantisseMSB & signeMantisseHaute & exposant
        End Function

        ''' <summary>
        ''' Inverse of the regrouping: reads the first four bytes of Rx_buff, copies the two low
        ''' mantissa bytes, and rebuilds the standard third and fourth bytes in little-endian order.
        ''' </summary>
        Public Shared Function MicrochipToIeeeByte(ByVal Rx_buff() As Byte) As Byte()
            Dim ByteIEEE(4) As Byte
            Dim ieee(3) As Byte
            ByteIEEE(0) = Rx_buff(&H0)
            ByteIEEE(1) = Rx_buff(&H1)
            ' Third byte: the seven mantissa high bits, plus the lowest exponent bit taken from
            ' bit 0 of the exponent byte.
            ByteIEEE(2) = (Rx_buff(&H2) And &H7F) Or ((Rx_buff(&H3) And 1) << 7)
            ' Fourth byte: the upper seven exponent bits shifted down, with the sign taken from
            ' the top bit of Rx_buff(2). Example 0, 0, 0, 127 gives 00, 00, 80, 3F, the bytes of
            ' 1.0.
            ByteIEEE(3) = (Rx_buff(&H3) >> 1) Or (Rx_buff(&H2) And &H80)

            Return ByteIEEE
        End Function

    End Class

End Class
