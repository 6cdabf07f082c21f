' Stand-in for GMap.NET (no package of it is served here): the members DRATETIA calls only.
' It draws without tiles on a plain background, in a Web-Mercator projection around Position at
' Zoom: routes with their pen, Google-type markers as coloured pins, custom markers through
' OnRender, tooltips shown always. A click in a hit-testable marker raises OnMarkerClick.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.GMap.NET
    Public Structure PointLatLng
        Public Property Lat As Double
        Public Property Lng As Double
        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat
            Me.Lng = lng
        End Sub
    End Structure

    Public Enum MouseWheelZoomType
        MousePositionAndCenter
        MousePositionWithoutCenter
        ViewCenter
    End Enum
End Namespace

Namespace Global.GMap.NET.MapProviders
    Public Class GMapProvider
        Public ReadOnly Property Name As String
        Public ReadOnly Property BackColor As Color
        Friend Sub New(name As String, backColor As Color)
            Me.Name = name
            Me.BackColor = backColor
        End Sub
    End Class

    Public Class GMapProviders
        Public Shared ReadOnly GoogleMap As New GMapProvider("GoogleMap", Color.FromArgb(236, 232, 224))
        Public Shared ReadOnly GoogleSatelliteMap As New GMapProvider("GoogleSatelliteMap", Color.FromArgb(40, 52, 40))
        Public Shared ReadOnly GoogleHybridMap As New GMapProvider("GoogleHybridMap", Color.FromArgb(60, 70, 55))
        Public Shared ReadOnly OpenStreetMap As New GMapProvider("OpenStreetMap", Color.FromArgb(242, 239, 233))
    End Class
End Namespace

Namespace Global.GMap.NET.WindowsForms.ToolTips
    Public Class GMapToolTip
        Public Property Fill As Brush = Brushes.White
        Public Property Foreground As Brush = Brushes.Black
        Public Property Stroke As Pen = Pens.Gray
    End Class
End Namespace

Namespace Global.GMap.NET.WindowsForms
    Public Enum HelperLineOptions
        DontShow
        ShowAlways
        ShowOnModifierKey
    End Enum

    Public Enum ScaleModes
        [Integer]
        ScaleUp
        ScaleDown
        Dynamic
    End Enum

    Public Enum MarkerTooltipMode
        OnMouseOver
        Never
        Always
    End Enum

    Public MustInherit Class GMapMarker
        Public Property Position As PointLatLng
        Public Property LocalPosition As Point
        Public Property Size As Size
        Public Property Offset As Point
        Public Property Tag As Object
        Public Property ToolTipText As String
        Public Property ToolTip As New ToolTips.GMapToolTip()
        Public Property ToolTipMode As MarkerTooltipMode = MarkerTooltipMode.OnMouseOver
        Public Property IsHitTestVisible As Boolean = True

        Protected Sub New(position As PointLatLng)
            Me.Position = position
        End Sub

        Public Overridable Sub OnRender(g As Graphics)
        End Sub
    End Class

    Public Class GMapRoute
        Public ReadOnly Property Name As String
        Public ReadOnly Property Points As New List(Of PointLatLng)
        Public Property Stroke As New Pen(Color.FromArgb(144, Color.MidnightBlue), 5)

        Public Sub New(points As IEnumerable(Of PointLatLng), name As String)
            Me.Points.AddRange(points)
            Me.Name = name
        End Sub

        ''' <summary>Length in km along the points, on a great circle between each pair.</summary>
        Public ReadOnly Property Distance As Double
            Get
                Dim km As Double = 0
                For i = 1 To Points.Count - 1
                    Dim la1 = Points(i - 1).Lat * Math.PI / 180, la2 = Points(i).Lat * Math.PI / 180
                    Dim dla = la2 - la1, dlo = (Points(i).Lng - Points(i - 1).Lng) * Math.PI / 180
                    Dim a = Math.Sin(dla / 2) ^ 2 + Math.Cos(la1) * Math.Cos(la2) * Math.Sin(dlo / 2) ^ 2
                    km += 2 * 6371.0088 * Math.Asin(Math.Min(1, Math.Sqrt(a)))
                Next
                Return km
            End Get
        End Property
    End Class

    Public Class GMapOverlay
        Public ReadOnly Property Id As String
        Public ReadOnly Property Markers As New ObservableCollection(Of GMapMarker)
        Public ReadOnly Property Routes As New ObservableCollection(Of GMapRoute)
        Public Sub New(id As String)
            Me.Id = id
        End Sub
    End Class

    Public Delegate Sub MarkerClick(item As GMapMarker, e As MouseEventArgs)

    Public Class GMapControl
        Inherits UserControl

        ''' <summary>
        ''' Bearing, CanDragMap, DragButton and the mouse-wheel settings are only stored and never
        ''' read in this stub. So it neither rotates the map, drags it nor zooms it with the wheel,
        ''' all of which GMap.NET does with these properties.
        ''' </summary>
        Public Property Bearing As Single
        Public Property CanDragMap As Boolean
        Public Property EmptyTileColor As Color
        Public Property GrayScaleMode As Boolean
        Public Property HelperLineOption As HelperLineOptions
        Public Property LevelsKeepInMemory As Integer
        Public Property MarkersEnabled As Boolean = True
        Public Property MaxZoom As Integer
        Public Property MinZoom As Integer
        Public Property MouseWheelZoomEnabled As Boolean
        Public Property MouseWheelZoomType As MouseWheelZoomType
        Public Property NegativeMode As Boolean
        Public Property PolygonsEnabled As Boolean
        Public Property RetryLoadTile As Integer
        Public Property RoutesEnabled As Boolean = True
        Public Property ScaleMode As ScaleModes
        Public Property SelectedAreaFillColor As Color
        Public Property ShowTileGridLines As Boolean
        Public Property ShowCenter As Boolean
        Public Property DragButton As MouseButtons
        Public Property MapProvider As MapProviders.GMapProvider = MapProviders.GMapProviders.GoogleMap
        Public Property Position As PointLatLng
        ''' <summary>
        ''' Zoom is used exactly as set, with no bounds, unlike GMap.NET, which keeps it between
        ''' MinZoom and MaxZoom.
        ''' </summary>
        Public Property Zoom As Double
        Public ReadOnly Property Overlays As New ObservableCollection(Of GMapOverlay)

        Public Event OnMarkerClick As MarkerClick

        Public Sub New()
            DoubleBuffered = True
        End Sub

        ''' <summary>Web-Mercator pixel of a point, 256 pixels a tile, relative to the centre.</summary>
        Public Function FromLatLngToLocal(p As PointLatLng) As Point
            Dim monde As Double = 256 * Math.Pow(2, Zoom)
            Dim x = Function(q As PointLatLng) (q.Lng + 180) / 360 * monde
            Dim y = Function(q As PointLatLng)
                        Dim s = Math.Sin(Math.Max(-85.05, Math.Min(85.05, q.Lat)) * Math.PI / 180)
                        Return (0.5 - Math.Log((1 + s) / (1 - s)) / (4 * Math.PI)) * monde
                    End Function
            Return New Point(CInt(Width / 2 + x(p) - x(Position)), CInt(Height / 2 + y(p) - y(Position)))
        End Function

        Private Sub PlacerMarqueurs()
            For Each ov In Overlays
                For Each m In ov.Markers
                    Dim p = FromLatLngToLocal(m.Position)
                    m.LocalPosition = New Point(p.X + m.Offset.X, p.Y + m.Offset.Y)
                Next
            Next
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(MapProvider.BackColor)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            PlacerMarqueurs()
            If RoutesEnabled Then
                For Each ov In Overlays
                    For Each r In ov.Routes
                        If r.Points.Count > 1 Then g.DrawLines(r.Stroke, r.Points.Select(AddressOf FromLatLngToLocal).ToArray())
                    Next
                Next
            End If
            If Not MarkersEnabled Then Return
            For Each ov In Overlays
                For Each m In ov.Markers
                    m.OnRender(g)
                Next
            Next
            Using police As New Font("Arial", 8)
                For Each ov In Overlays
                    For Each m In ov.Markers
                        ' Only tooltips in Always mode are drawn. OnMouseOver tooltips, which
                        ' GMap.NET shows while the pointer is over the marker, never appear in
                        ' this stub.
                        If m.ToolTipMode <> MarkerTooltipMode.Always OrElse String.IsNullOrEmpty(m.ToolTipText) Then Continue For
                        Dim taille = g.MeasureString(m.ToolTipText, police)
                        Dim cadre As New RectangleF(m.LocalPosition.X + m.Size.Width, m.LocalPosition.Y, taille.Width + 6, taille.Height + 4)
                        g.FillRectangle(m.ToolTip.Fill, cadre)
                        g.DrawRectangle(m.ToolTip.Stroke, cadre.X, cadre.Y, cadre.Width, cadre.Height)
                        g.DrawString(m.ToolTipText, police, m.ToolTip.Foreground, cadre.X + 3, cadre.Y + 2)
                    Next
                Next
            End Using
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            PlacerMarqueurs()
            For i = Overlays.Count - 1 To 0 Step -1
                For j = Overlays(i).Markers.Count - 1 To 0 Step -1
                    Dim m = Overlays(i).Markers(j)
                    If m.IsHitTestVisible AndAlso New Rectangle(m.LocalPosition, m.Size).Contains(e.Location) Then
                        RaiseEvent OnMarkerClick(m, e)
                        Return
                    End If
                Next
            Next
        End Sub
    End Class
End Namespace

Namespace Global.GMap.NET.WindowsForms.Markers
    Public Enum GMarkerGoogleType
        none
        red_pushpin
        green_pushpin
        yellow_pushpin
        blue_pushpin
        green_big_go
        red_big_stop
    End Enum

    Public Class GMarkerGoogle
        Inherits GMapMarker

        Public ReadOnly Property Type As GMarkerGoogleType

        Public Sub New(position As PointLatLng, type As GMarkerGoogleType)
            MyBase.New(position)
            Me.Type = type
            Dim grand = type = GMarkerGoogleType.green_big_go OrElse type = GMarkerGoogleType.red_big_stop
            Size = If(grand, New Size(24, 36), New Size(16, 26))
            Offset = New Point(-Size.Width \ 2, -Size.Height)
        End Sub

        ''' <summary>
        ''' Paints a pin shape in the colour named by the marker type, whereas GMap.NET draws a
        ''' bitmap image for each marker type.
        ''' </summary>
        Public Overrides Sub OnRender(g As Graphics)
            Dim nom = Type.ToString()
            Dim couleur = Color.FromName(Char.ToUpper(nom(0)) & nom.Substring(1, nom.IndexOf("_"c) - 1))
            Dim x = LocalPosition.X, y = LocalPosition.Y, w = Size.Width
            Using fond As New SolidBrush(couleur)
                g.FillPolygon(fond, {New Point(x + w \ 6, y + w \ 2), New Point(x + w - w \ 6, y + w \ 2), New Point(x + w \ 2, y + Size.Height)})
                g.FillEllipse(fond, x, y, w, w)
            End Using
            g.DrawEllipse(Pens.Black, x, y, w, w)
            g.FillEllipse(Brushes.White, x + w \ 3, y + w \ 3, w \ 3, w \ 3)
        End Sub
    End Class
End Namespace
