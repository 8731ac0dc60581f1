' Stand-in for ArcObjects' ESRI.ArcGIS.Geometry, not the real library: the points, envelopes,
' polylines and polygons that VDtoESRI builds and reads, with only the members it calls.
Namespace ESRI.ArcGIS.Geometry
    ''' <summary>
    ''' Only these six geometry types exist in this stub; ArcObjects also has others, such as
    ''' multipoint, path and bag.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryPoint
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryRing
        esriGeometryEnvelope
        esriGeometryAny
    End Enum

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal Index As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry
    End Interface

    Public Class Point
        Implements IPoint
        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y
        Public Property Z As Double Implements IPoint.Z

        Public ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryPoint Implements IGeometry.GeometryType
    End Class

    Public Class Envelope
        Implements IEnvelope
        Friend XMin, YMin, XMax, YMax As Double

        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = XMin
            Me.YMin = YMin
            Me.XMax = XMax
            Me.YMax = YMax
        End Sub

        Public ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryEnvelope Implements IGeometry.GeometryType

        ''' <summary>An envelope that covers nothing, and grows with Include.</summary>
        Friend Shared Function Empty() As Envelope
            Dim box As New Envelope
            box.PutCoords(Double.PositiveInfinity, Double.PositiveInfinity, Double.NegativeInfinity, Double.NegativeInfinity)
            Return box
        End Function

        Friend Sub Include(ByVal other As Envelope)
            If other.XMin <= other.XMax Then
                PutCoords(Math.Min(XMin, other.XMin), Math.Min(YMin, other.YMin), Math.Max(XMax, other.XMax), Math.Max(YMax, other.YMax))
            End If
        End Sub

        Friend Function Intersects(ByVal other As Envelope) As Boolean
            Return XMin <= other.XMax AndAlso other.XMin <= XMax AndAlso YMin <= other.YMax AndAlso other.YMin <= YMax
        End Function

        ''' <summary>The envelope of a point, a point collection or an envelope.</summary>
        Friend Shared Function Around(ByVal g As IGeometry) As Envelope
            If TypeOf g Is Envelope Then Return g
            Dim box As Envelope = Empty()
            Dim pts As IPointCollection = TryCast(g, IPointCollection)
            For i As Integer = 0 To If(pts Is Nothing, 1, pts.PointCount) - 1
                Dim pt As IPoint = If(pts Is Nothing, g, pts.Point(i))
                box.PutCoords(Math.Min(box.XMin, pt.X), Math.Min(box.YMin, pt.Y), Math.Max(box.XMax, pt.X), Math.Max(box.YMax, pt.Y))
            Next
            Return box
        End Function
    End Class

    ''' <summary>
    ''' Here a polyline is a single list of points and does not implement IGeometryCollection. In
    ''' ArcObjects, a polyline is a collection of paths and can hold several parts.
    ''' </summary>
    Public Class Polyline
        Implements IPointCollection, IGeometry
        Friend ReadOnly Points As New List(Of IPoint)

        Public Overridable ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryPolyline Implements IGeometry.GeometryType

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        Public ReadOnly Property Point(ByVal Index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Points(Index)
            End Get
        End Property

        Public Sub AddPoint(ByVal inPoint As IPoint) Implements IPointCollection.AddPoint
            Points.Add(inPoint)
        End Sub
    End Class

    ''' <summary>One closed ring of a polygon.</summary>
    Friend Class Ring
        Inherits Polyline

        Public Overrides ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryRing
    End Class

    ''' <summary>A polygon of rings, holes included; as a point collection it holds every ring's points.</summary>
    Public Class Polygon
        Implements IPointCollection, IGeometryCollection, IGeometry
        Friend ReadOnly Rings As New List(Of Ring)

        Public ReadOnly Property GeometryType As esriGeometryType = esriGeometryType.esriGeometryPolygon Implements IGeometry.GeometryType

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Rings.Sum(Function(r) r.Points.Count)
            End Get
        End Property

        Public ReadOnly Property Point(ByVal Index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Rings.SelectMany(Function(r) r.Points).ElementAt(Index)
            End Get
        End Property

        ''' <summary>Adds the point to the last ring, starting the first ring when there is none.</summary>
        Public Sub AddPoint(ByVal inPoint As IPoint) Implements IPointCollection.AddPoint
            If Rings.Count = 0 Then Rings.Add(New Ring)
            Rings(Rings.Count - 1).AddPoint(inPoint)
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Rings.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Rings(Index)
            End Get
        End Property
    End Class
End Namespace
