' Stand-in for ArcObjects' ESRI.ArcGIS.Carto and ESRI.ArcGIS.Controls, not the real library: the
' layers, the map control that holds them and the table of contents. The map is not drawn on
' screen. A layer file (.lyr) or a map document (.mxd) is a plain text file of LAYER lines, each
' naming a .gdb folder and one of its feature classes (see the README).
Imports System.ComponentModel
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto
    Public Interface ILayer
        Property Name As String
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    ''' <summary>A layer showing a feature class; a search through the layer searches the class.</summary>
    Public Class FeatureLayerClass
        Implements IFeatureLayer, Table
        Public Property Name As String Implements ILayer.Name
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return CType(FeatureClass, ITable).Fields
            End Get
        End Property

        Public Function Search(ByVal QueryFilter As QueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return CType(FeatureClass, ITable).Search(QueryFilter, Recycling)
        End Function
    End Class

    Public Interface ILayerFile
        Function IsLayerFile(ByVal Path As String) As Boolean
    End Interface

    Public Interface LayerFile
        Inherits ILayerFile
    End Interface

    Public Class LayerFileClass
        Implements LayerFile

        ''' <summary>True for an existing file whose first line is a LAYER line.</summary>
        Public Function IsLayerFile(ByVal Path As String) As Boolean Implements ILayerFile.IsLayerFile
            Return IO.File.Exists(Path) AndAlso IO.File.ReadLines(Path).DefaultIfEmpty("").First().StartsWith("LAYER" & ControlChars.Tab)
        End Function

        ''' <summary>
        ''' The layers that a layer file or map document names, each LAYER line giving a .gdb folder
        ''' (relative to the file's own folder) and a feature class in it.
        ''' </summary>
        Friend Shared Function ReadLayers(ByVal Path As String) As List(Of ILayer)
            If Not New LayerFileClass().IsLayerFile(Path) Then Throw New IO.InvalidDataException("Not a layer file: " & Path)
            Dim layers As New List(Of ILayer)
            For Each line As String In IO.File.ReadAllLines(Path).Where(Function(l) l.StartsWith("LAYER" & ControlChars.Tab))
                Dim cell() As String = line.Split(ControlChars.Tab)
                Dim gdb As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Path)), cell(1))
                Dim workspace As IFeatureWorkspace = New DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0)
                layers.Add(New FeatureLayerClass With {.Name = cell(2), .FeatureClass = workspace.OpenFeatureClass(cell(2))})
            Next
            Return layers
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Controls
    Public Class IMapControlEvents2_OnMouseDownEvent
        ''' <summary>1 the left button, 2 the right, 4 the middle.</summary>
        Public button As Integer

        Public Sub New(ByVal button As Integer)
            Me.button = button
        End Sub
    End Class

    ''' <summary>The map: its layers and the extent it shows.</summary>
    Public Class AxMapControl
        Inherits Control
        Implements ISupportInitialize
        Private ReadOnly Layers As New List(Of Carto.ILayer)
        Private Shown As Envelope
        Private Panning As Boolean
        Private Mouse As Drawing.Point

        Public Shadows Event OnMouseDown(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseDownEvent)

        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit : End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit : End Sub

        Public ReadOnly Property LayerCount As Integer
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal Index As Integer) As Carto.ILayer
            Get
                Return Layers(Index)
            End Get
        End Property

        Public Sub AddLayer(ByVal Layer As Carto.ILayer)
            Layers.Add(Layer)
        End Sub

        Public Sub AddLayerFromFile(ByVal Path As String)
            Layers.AddRange(Carto.LayerFileClass.ReadLayers(Path))
        End Sub

        ''' <summary>The map document's layers take the place of the map's.</summary>
        Public Sub LoadMxFile(ByVal Path As String)
            Dim loaded As List(Of Carto.ILayer) = Carto.LayerFileClass.ReadLayers(Path)
            Layers.Clear()
            Layers.AddRange(loaded)
        End Sub

        ''' <summary>A copy of the extent shown: the union of the layers' extents until one is set.</summary>
        Public Property Extent As IEnvelope
            Get
                Dim box As Envelope = Envelope.Empty()
                If Shown IsNot Nothing Then
                    box.Include(Shown)
                Else
                    For Each lyr As Carto.IFeatureLayer In Layers.OfType(Of Carto.IFeatureLayer)()
                        CType(lyr.FeatureClass, FeatureClass).AddExtentTo(box)
                    Next
                End If
                Return box
            End Get
            Set(ByVal value As IEnvelope)
                Shown = Envelope.Empty()
                Shown.Include(value)
            End Set
        End Property

        Private Sub Shift(ByVal dx As Double, ByVal dy As Double)
            Dim box As Envelope = Extent
            box.PutCoords(box.XMin + dx, box.YMin + dy, box.XMax + dx, box.YMax + dy)
            Shown = box
        End Sub

        Public Sub CenterAt(ByVal pt As IPoint)
            Dim box As Envelope = Extent
            Shift(pt.X - (box.XMin + box.XMax) / 2, pt.Y - (box.YMin + box.YMax) / 2)
        End Sub

        ''' <summary>The map follows the mouse from where its button went down until it is released.</summary>
        Public Sub Pan()
            Panning = True
        End Sub

        Private Sub RaiseOnMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown
            Mouse = e.Location
            ' MouseButtons.Left, Right and Middle shifted down give 1, 2 and 4.
            RaiseEvent OnMouseDown(Me, New IMapControlEvents2_OnMouseDownEvent(CInt(e.Button) >> 20))
        End Sub

        Private Sub DragMap(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseMove
            If Panning AndAlso Width > 0 Then
                Dim box As Envelope = Extent
                Dim scale As Double = (box.XMax - box.XMin) / Width
                Shift((Mouse.X - e.X) * scale, (e.Y - Mouse.Y) * scale)
            End If
            Mouse = e.Location
        End Sub

        Private Sub EndPan(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
            Panning = False
        End Sub
    End Class

    ''' <summary>The table of contents: a list of the buddy map's layer names.</summary>
    Public Class AxTOCControl
        Inherits ListBox
        Implements ISupportInitialize

        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit : End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit : End Sub

        Public Sub SetBuddyControl(ByVal buddy As Object)
            Dim map As AxMapControl = buddy
            Items.Clear()
            For i As Integer = 0 To map.LayerCount - 1
                Items.Add(map.Layer(i).Name)
            Next
        End Sub
    End Class

    ''' <summary>Stands in for the licence control on the form; it checks nothing out.</summary>
    Public Class AxLicenseControl
        Inherits Control
        Implements ISupportInitialize

        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit : End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit : End Sub
    End Class
End Namespace
