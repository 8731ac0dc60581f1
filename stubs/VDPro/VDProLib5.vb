' Stand-in for the VectorDraw Professional control's object library (VDProLib5), not the real one:
' a drawing of layers, blocks, figures with extended properties and a view, held in memory and
' read from and written to one plain text file in the format the README gives. Nothing is drawn.
Namespace VDProLib5
    Public Enum VdConstXPropType
        vdText
    End Enum

    Public Enum VdConstFileVer
        vdVer2004
    End Enum

    Public Enum VdConstPlineFlag
        vdPlineClosed = 1
    End Enum

    Public Class vdXProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class vdXProperties
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of vdXProperty)

        Public Function AddXProperty(ByVal Name As String, ByVal Type As VdConstXPropType, ByVal Value As Object) As vdXProperty
            Dim xp As New vdXProperty With {.Name = Name, .Value = Value}
            Items.Add(xp)
            Return xp
        End Function

        ''' <summary>The first property of that name, or Nothing.</summary>
        Public Function FindName(ByVal Name As String) As vdXProperty
            Return Items.Find(Function(xp) xp.Name = Name)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class vdLayer
        Public Property LayerName As String
    End Class

    Public Class vdLayers
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of vdLayer)

        Public Function Add(ByVal Name As String) As vdLayer
            Dim layer As New vdLayer With {.LayerName = Name}
            Items.Add(layer)
            Return layer
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class vdBlock
        Public Property Name As String
        Public ReadOnly Property XProperties As New vdXProperties
        ''' <summary>Each circle as its centre's x, y, z and its radius.</summary>
        Friend ReadOnly Circles As New List(Of Double())

        ''' <summary>
        ''' The Origin argument is ignored in this stub and no block keeps a base point, whereas the
        ''' real block stores the origin it is given.
        ''' </summary>
        Public Sub AddCircle(ByVal Center As Object, ByVal Radius As Double)
            Circles.Add(vdDocument.ToPoint(Center).Concat({Radius}).ToArray())
        End Sub
    End Class

    Public Class vdBlocks
        Friend ReadOnly Items As New List(Of vdBlock)

        Public Function FindName(ByVal Name As String) As vdBlock
            Return Items.Find(Function(b) b.Name = Name)
        End Function

        Public Function Add(ByVal Name As String, ByVal Origin As Object) As vdBlock
            Dim blk As New vdBlock With {.Name = Name}
            Items.Add(blk)
            Return blk
        End Function
    End Class

    ''' <summary>A figure of the drawing, on a layer, with its extended properties.</summary>
    Public MustInherit Class vdFigure
        Friend Layer As String
        Public MustOverride ReadOnly Property Type As String
        Public ReadOnly Property XProperties As New vdXProperties
    End Class

    Public Class vdPolyline
        Inherits vdFigure
        Friend ReadOnly Points As New List(Of Double())
        Public Property Flag As VdConstPlineFlag

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDPOLYLINE"
            End Get
        End Property

        Public Function GetNumVerticies() As Integer
            Return Points.Count
        End Function

        ''' <summary>The vertex as an array of x, y and z.</summary>
        Public Function GetVertexAt(ByVal Index As Integer) As Object
            Return Points(Index)
        End Function
    End Class

    Public Class vdInsert
        Inherits vdFigure
        Friend BlockName As String
        ''' <summary>An array of x, y and z.</summary>
        Public Property InsertionPoint As Object

        Public Overrides ReadOnly Property Type As String
            Get
                Return "VDINSERT"
            End Get
        End Property
    End Class

    ''' <summary>Adds figures on the document's active layer.</summary>
    Public Class vdEntities
        Private ReadOnly Doc As vdDocument
        Friend ReadOnly Items As New List(Of vdFigure)

        Friend Sub New(ByVal doc As vdDocument)
            Me.Doc = doc
        End Sub

        Public Function AddPolyLine(ByVal Points As Object) As vdPolyline
            Dim pl As New vdPolyline With {.Layer = Doc.ActiveLayer}
            For Each pt As Object In Points
                pl.Points.Add(vdDocument.ToPoint(pt))
            Next
            Items.Add(pl)
            Return pl
        End Function

        ''' <summary>
        ''' XScale, YScale and Rotation are ignored in this stub and no insert keeps them, whereas
        ''' the real block reference records its scale and rotation.
        ''' </summary>
        Public Function InsertBlock(ByVal InsertionPoint As Object, ByVal BlockName As String, ByVal XScale As Double, ByVal YScale As Double, ByVal Rotation As Double) As vdInsert
            Dim ins As New vdInsert With {.Layer = Doc.ActiveLayer, .BlockName = BlockName, .InsertionPoint = vdDocument.ToPoint(InsertionPoint)}
            Items.Add(ins)
            Return ins
        End Function
    End Class

    Public Class vdFilterObject
        ''' <summary>An array of figure types, or anything else for every type.</summary>
        Public Property Types As Object
        Friend Layers As Object()
    End Class

    Public Class vdSelection
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of vdFigure)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class vdSelections
        Private ReadOnly Doc As vdDocument

        Friend Sub New(ByVal doc As vdDocument)
            Me.Doc = doc
        End Sub

        Public Function CreateFilter(ByVal Types As Object, ByVal Layers As Object) As vdFilterObject
            Return New vdFilterObject With {.Types = Types, .Layers = Layers}
        End Function

        ''' <summary>The figures on the filter's layers whose type is among its types.</summary>
        Public Function FilterSelect(ByVal Name As String, ByVal Filter As vdFilterObject) As vdSelection
            Dim types As Object() = TryCast(Filter.Types, Object())
            Dim sel As New vdSelection
            sel.Items.AddRange(Doc.Entities.Items.Where(Function(f) Filter.Layers.Contains(f.Layer) AndAlso (types Is Nothing OrElse types.Contains(f.Type))))
            Return sel
        End Function
    End Class

    Public Class vdDocument
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Private Active As String
        Public ReadOnly Property Layers As New vdLayers
        Public ReadOnly Property Blocks As New vdBlocks
        Public ReadOnly Property Entities As vdEntities
        Public ReadOnly Property Selections As vdSelections
        ''' <summary>The view: its centre, its width and its height.</summary>
        Public Property OriginX As Double
        Public Property OriginY As Double
        Public Property ViewWidth As Double
        Public Property ViewSize As Double

        ''' <summary>Raised each time the document is drawn, which is when a drawing is opened.</summary>
        Friend Event Drawn()

        Public Sub New()
            Entities = New vdEntities(Me)
            Selections = New vdSelections(Me)
            Layers.Add("0")
            Active = "0"
        End Sub

        ''' <summary>The active layer's name; a name that no layer has leaves it as it was.</summary>
        Public Property ActiveLayer As String
            Get
                Return Active
            End Get
            Set(ByVal value As String)
                If Layers.Items.Exists(Function(l) l.LayerName = value) Then Active = value
            End Set
        End Property

        ''' <summary>A point given as two or three numbers, as x, y and z (0 when not given).</summary>
        Friend Shared Function ToPoint(ByVal pt As Object) As Double()
            Dim v As IList = pt
            Return {CDbl(v(0)), CDbl(v(1)), If(v.Count > 2, CDbl(v(2)), 0)}
        End Function

        Private Shared Function ReadPoint(ByVal text As String) As Double()
            Return ToPoint(text.Split(","c).Select(Function(s) Double.Parse(s, Inv)).ToArray())
        End Function

        Private Shared Function Written(ByVal pt As Double()) As String
            Return String.Join(",", pt.Select(Function(d) d.ToString("R", Inv)))
        End Function

        ''' <summary>Reads the drawing in place of the current one.</summary>
        Public Sub Open(ByVal FileName As String, ByVal Mode As Integer, ByVal Flags As Integer)
            Dim lines() As String = IO.File.ReadAllLines(FileName)
            Layers.Items.Clear()
            Blocks.Items.Clear()
            Entities.Items.Clear()
            Dim props As vdXProperties = Nothing
            Dim blk As vdBlock = Nothing
            For Each line As String In lines
                Dim cell() As String = line.Split(ControlChars.Tab)
                Select Case cell(0)
                    Case "VIEW"
                        OriginX = Double.Parse(cell(1), Inv)
                        OriginY = Double.Parse(cell(2), Inv)
                        ViewWidth = Double.Parse(cell(3), Inv)
                        ViewSize = Double.Parse(cell(4), Inv)
                    Case "LAYER"
                        Layers.Add(cell(1))
                    Case "BLOCK"
                        blk = Blocks.Add(cell(1), Nothing)
                        props = blk.XProperties
                    Case "CIRCLE"
                        blk.AddCircle(ReadPoint(cell(1)), Double.Parse(cell(2), Inv))
                    Case "POLYLINE"
                        Dim pl As New vdPolyline With {.Layer = cell(1), .Flag = Integer.Parse(cell(2))}
                        pl.Points.AddRange(cell.Skip(3).Select(AddressOf ReadPoint))
                        Entities.Items.Add(pl)
                        props = pl.XProperties
                    Case "INSERT"
                        Dim ins As New vdInsert With {.Layer = cell(1), .BlockName = cell(2), .InsertionPoint = ReadPoint(cell(3))}
                        Entities.Items.Add(ins)
                        props = ins.XProperties
                    Case "XPROP"
                        props.AddXProperty(cell(1), VdConstXPropType.vdText, If(cell.Length > 2, cell(2), ""))
                End Select
            Next
            If Layers.Items.Count = 0 Then Layers.Add("0")
            Active = Layers.Items(0).LayerName
            RaiseEvent Drawn()
        End Sub

        ''' <summary>Writes the drawing, the version recorded on its first line.</summary>
        Public Sub SaveAs(ByVal FileName As String, ByVal Version As VdConstFileVer)
            Dim tab As String = ControlChars.Tab
            Dim lines As New List(Of String) From {"VDRAWING" & tab & Version.ToString(),
                String.Join(tab, "VIEW", OriginX.ToString("R", Inv), OriginY.ToString("R", Inv), ViewWidth.ToString("R", Inv), ViewSize.ToString("R", Inv))}
            Dim addProps = Sub(props As vdXProperties) lines.AddRange(props.Items.Select(Function(xp) "XPROP" & tab & xp.Name & tab & Convert.ToString(xp.Value, Inv)))
            lines.AddRange(Layers.Items.Select(Function(l) "LAYER" & tab & l.LayerName))
            For Each blk As vdBlock In Blocks.Items
                lines.Add("BLOCK" & tab & blk.Name)
                lines.AddRange(blk.Circles.Select(Function(c) "CIRCLE" & tab & Written(c.Take(3).ToArray()) & tab & c(3).ToString("R", Inv)))
                addProps(blk.XProperties)
            Next
            For Each fig As vdFigure In Entities.Items
                If TypeOf fig Is vdPolyline Then
                    Dim pl As vdPolyline = fig
                    lines.Add(String.Join(tab, {"POLYLINE", pl.Layer, CInt(pl.Flag).ToString()}.Concat(pl.Points.Select(AddressOf Written))))
                Else
                    Dim ins As vdInsert = fig
                    lines.Add(String.Join(tab, "INSERT", ins.Layer, ins.BlockName, Written(ins.InsertionPoint)))
                End If
                addProps(fig.XProperties)
            Next
            IO.File.WriteAllLines(FileName, lines)
        End Sub
    End Class
End Namespace
