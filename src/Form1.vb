' Converts data between an ArcGIS geodatabase shown in a map control and a VD drawing, driven by
' command-line arguments. On load the form opens the workspace and the VD file, reads the action
' and an optional log file, then starts a timer; the tick runs one conversion and ends the
' process. IMPORT copies features that intersect an extent into VD polylines and block inserts,
' carries field values across as XProperties, and saves the drawing. Any other action writes VD
' figures back to the feature classes, matched by OBJECTID or FOID, and then deletes the VD file.
' Both paths end by writing "OK" to a .log file beside the VD file.
Option Strict Off
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports Trimble.TPS.Tools
Imports VDtoESRI.Brimeto.TPS.Tools.ESRIHelper

Public Class Form1
    ''' <summary>
    ''' Created on load and shut down in Form1_FormClosing.
    ''' </summary>
    Private m_pAoInitialize As IAoInitialize
    ''' <summary>
    ''' Kept as a field because MatchVDtoESRI reads the BOX argument long after load.
    ''' </summary>
    Private cmd As CommandLineParser
    ''' <summary>
    ''' Only the exact value "IMPORT" selects VD creation; every other value, including an empty
    ''' one, selects the write-back to ESRI.
    ''' </summary>
    Private sAction As String
    ''' <summary>
    ''' Import saves the drawing to this path and export deletes it; ChangeExtension on it names the
    ''' "OK" file.
    ''' </summary>
    Private gsVDFile As String
    Private MapHelp As New MapControlHelper
    Private WkHelp As New WorkspaceHelper()
    ''' <summary>
    ''' Defers the conversion out of the Load handler, so it runs after the form and its controls
    ''' have finished loading.
    ''' </summary>
    Private WithEvents StartTimer As New Timer()

    ''' <summary>
    ''' Set only when a LOGFILE argument is given; otherwise addLog writes nothing.
    ''' </summary>
    Private gbLog As Boolean = False
    Private gsLogFile As String = ""

    ''' <summary>
    ''' FindESRI increments these, and MatchVDLayertoESRIFClass resets them for each layer, so the
    ''' logged totals are per layer.
    ''' </summary>
    Private giUpdatedFeatures As Integer = 0
    Private giNewFeatures As Integer = 0

    ''' <summary>
    ''' Named arguments win over positional ones: with no GDB argument, argument 0 is the workspace,
    ''' and with no VD argument, argument 1 is the VD file. An exception before the timer is enabled
    ''' shows a message, and no conversion runs.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            m_pAoInitialize = New AoInitialize

            cmd = New CommandLineParser

            Dim sWorkspace As String = cmd.Item("GDB")
            If sWorkspace.Length = 0 Then
                sWorkspace = cmd.Item(0)
            End If

            'Open the ESRI Geodatabase -
            MapHelp.MapControl = ESRIMAP
            ' The map control must be given to the helper before the workspace is opened into it.
            MapHelp.OpenWorkspace(sWorkspace)


            Dim sVDFile As String = cmd.Item("VD")
            If sVDFile.Length = 0 Then
                sVDFile = cmd.Item(1)
            End If
            sAction = cmd.Item("ACTION")

            'Open the VD file if it exist
            If IO.File.Exists(sVDFile) Then
                ' A missing file is not an error: the current document stays in use, and import
                ' saves it under gsVDFile.
                VD.ActiveDocument.Open(sVDFile, 0, 0)
            End If

            gsLogFile = cmd.Item("LOGFILE")
            If gsLogFile.Length > 0 Then
                gbLog = True
            End If
            gsVDFile = sVDFile

            ' Links the table of contents to the map so it lists the map's layers.
            ESRI_TOC.SetBuddyControl(ESRIMAP)
            StartTimer.Interval = 1000
            StartTimer.Enabled = True

        Catch ex As Exception
            MessageBox.Show("Conversion Failed")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the log in append mode on each call, so every line is on disk before the next step
    ''' runs.
    ''' </summary>
    Private Sub addLog(ByVal txt As String)
        If gbLog Then
            Using sw As New IO.StreamWriter(gsLogFile, True)
                sw.WriteLine(txt)
                sw.Close()
            End Using
        End If
    End Sub
    Private Sub StartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StartTimer.Tick

        ' Disabled first so that the conversion runs exactly once.
        StartTimer.Enabled = False

        Select Case sAction
            Case "IMPORT"
                MatchVDtoESRI()
            Case "EXPORT"
                MatchESRItoVD()
            Case Else
                MatchESRItoVD()
        End Select
        ' Close raises FormClosing, which shuts down the licence session; End then stops the
        ' process.
        Me.Close()
        End

    End Sub
    ''' <summary>
    ''' Reads each map layer that casts to Table, takes its rows intersecting the extent, and makes
    ''' sure the VD layer and block definition exist. DumpToVD then turns the rows into figures.
    ''' </summary>
    Private Sub MatchVDtoESRI()

        'get all the visible layers - use the extent of the top layer in the TOC

        Dim AllRows As ICursor
        Dim lCount As Integer = ESRIMAP.LayerCount - 1
        Dim lyr As ILayer
        Dim sp As SpatialFilter
        Dim tbl As Table
        ' Defaults to the current map extent. A BOX value such as "0,0,100,50" replaces it with
        ' the envelope (0,0)-(100,50); a value that does not split into exactly four parts is
        ' ignored.
        Dim extent As IEnvelope = ESRIMAP.Extent

        'cmd["BOX"] = minx,miny,maxx,maxy
        If cmd.Item("BOX").Length > 0 Then
            Dim tok() As String = cmd.Item("BOX").Split(",")
            If tok.Length = 4 Then

                extent.PutCoords(Double.Parse(tok(0)), _
                                 Double.Parse(tok(1)), _
                                 Double.Parse(tok(2)), _
                                 Double.Parse(tok(3)))
            End If
        End If

        sp = New SpatialFilter
        sp.Geometry = extent
        sp.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

        For i As Integer = 0 To lCount

            lyr = ESRIMAP.Layer(i)
            ' Layers that do not cast to Table are skipped.
            tbl = TryCast(lyr, Table)
            If tbl IsNot Nothing Then
                ' The recycling cursor reuses one row object, so DumpToVD finishes with each row
                ' before it calls NextRow again.
                AllRows = tbl.Search(sp, True)
                Dim blk As VDProLib5.vdBlock = VD.ActiveDocument.Blocks.FindName(lyr.Name)

                ' Setting the layer and reading it back shows whether the layer exists. If it does
                ' not, the layer is added and activated so that new entities land on it.
                VD.ActiveDocument.ActiveLayer = lyr.Name

                If VD.ActiveDocument.ActiveLayer <> lyr.Name Then
                    'Create new layer in VD..
                    VD.ActiveDocument.Layers.Add(lyr.Name)
                    VD.ActiveDocument.ActiveLayer = lyr.Name
                End If

                'Some layers may not exist in the current Vd database -we need to create definitions before we can add figures
                If blk Is Nothing Then
                    ' A unit circle at the origin serves as the insert symbol for point features.
                    ' The block's XProperties give the attribute layout: FOID, then each field
                    ' except the shape columns.
                    blk = VD.ActiveDocument.Blocks.Add("_tmp_" & lyr.Name, New Object() {0, 0})
                    blk.AddCircle(New Object() {0, 0}, 1.0#)

                    ' FOID comes first. The field names here are compared in upper case, as in
                    ' AddXProperties.
                    blk.XProperties.AddXProperty("FOID", VDProLib5.VdConstXPropType.vdText, "")

                    For j As Integer = 0 To tbl.Fields.FieldCount - 1
                        Dim sField As String = tbl.Fields.Field(j).Name
                        Select Case sField.ToUpper
                            Case "FOID"
                            Case "SHAPE", "SHAPE_AREA", "SHAPE_LENGTH" 'Ignore these..
                            Case Else
                                blk.XProperties.AddXProperty(sField, VDProLib5.VdConstXPropType.vdText, "")
                        End Select
                    Next

                End If

                DumpToVD(AllRows, blk)

            End If
        Next

        ' Saved in the 2004 file version before the "OK" file is written.
        VD.ActiveDocument.SaveAs(gsVDFile, VDProLib5.VdConstFileVer.vdVer2004)
        createOkFile(IO.Path.ChangeExtension(gsVDFile, "log"))

    End Sub
    ''' <summary>
    ''' Overwrites the file, not appends, so it holds only "OK"; for example, drawing.vdf gives
    ''' drawing.log.
    ''' </summary>
    Private Sub createOkFile(ByVal sFile As String)

        Using sw As New IO.StreamWriter(sFile, False)
            sw.Write("OK")
            sw.Close()
        End Using


    End Sub

    ''' <summary>
    ''' Rows that are not features are skipped and not counted; the returned count is not used by
    ''' MatchVDtoESRI.
    ''' </summary>
    Private Function DumpToVD(ByVal crsr As ICursor, _
                              ByVal blk As VDProLib5.vdBlock) As Integer

        Dim iCount As Integer = 0
        Dim row As IRow = crsr.NextRow
        Dim feat As IFeature

        While Not row Is Nothing

            feat = TryCast(row, IFeature)

            If feat IsNot Nothing Then
                CreateVD(feat.Shape, row, blk)

                iCount = iCount + 1
            End If
            row = crsr.NextRow

        End While

        Return iCount

    End Function
    ''' <summary>
    ''' A polygon is split into its parts, and each ring becomes a closed polyline with the full
    ''' attribute set. A polygon with one hole therefore gives two polylines that both carry the
    ''' row's values.
    ''' </summary>
    Private Sub CreateVD(ByVal geom As ESRI.ArcGIS.Geometry.IGeometry, _
                         ByVal row As IRow, _
                         ByVal blk As VDProLib5.vdBlock)

        Dim oFig As VDProLib5.vdFigure = Nothing

        If geom.GeometryType = esriGeometryType.esriGeometryPolygon Then

            Dim igc As ESRI.ArcGIS.Geometry.IGeometryCollection = TryCast(geom, ESRI.ArcGIS.Geometry.IGeometryCollection)
            If igc IsNot Nothing Then
                For I As Integer = 0 To igc.GeometryCount - 1
                    CreateVD(igc.Geometry(I), row, blk)
                Next
            End If

        Else

            Select Case geom.GeometryType
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryRing

                    Dim pts As IPointCollection = TryCast(geom, IPointCollection)
                    Dim iCount As Integer = 0
                    ' One {x, y} pair per vertex, so Z is dropped; a 5-point ring gives a
                    ' 5-element array.
                    Dim vpts(pts.PointCount - 1) As Object
                    Dim pt As IPoint

                    While iCount < pts.PointCount
                        pt = pts.Point(iCount)
                        vpts(iCount) = New Object() {pt.X, pt.Y}
                        iCount = iCount + 1

                    End While

                    Dim vdPl As VDProLib5.vdPolyline = VD.ActiveDocument.Entities.AddPolyLine(vpts)
                    If geom.GeometryType = esriGeometryType.esriGeometryRing Then
                        ' Only rings are closed; polylines stay open.
                        vdPl.Flag = VDProLib5.VdConstPlineFlag.vdPlineClosed
                    End If
                    oFig = vdPl

                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint

                    Dim pt As ESRI.ArcGIS.Geometry.Point = CType(geom, ESRI.ArcGIS.Geometry.Point)

                    Dim ins As VDProLib5.vdInsert

                    ' Points become inserts of the layer's block at scale 1 and rotation 0.
                    ins = VD.ActiveDocument.Entities.InsertBlock(New Object() {pt.X, pt.Y}, blk.Name, 1.0, 1.0, 0.0)
                    oFig = ins
                Case Else
                    ' Other geometry types make no figure, so no attributes are written for them.
                    MessageBox.Show(geom.GeometryType.ToString() & "Not handled yet")
            End Select

            If oFig IsNot Nothing Then
                AddXProperties(oFig, row)
            End If

        End If
    End Sub
    ''' <summary>
    ''' FOID is written first from the row's OID, or as empty text. Each remaining field is then
    ''' added under its upper-cased name, so the OBJECTID column becomes the "OBJECTID" property
    ''' that FindESRI reads on export. A FOID column replaces the OID value only when it is not
    ''' empty.
    ''' </summary>
    Private Sub AddXProperties(ByVal fig As VDProLib5.vdFigure, _
                               ByVal row As IRow)

        Dim sVal As String
        Dim sField As String
        If row.HasOID Then
            fig.XProperties.AddXProperty("FOID", VDProLib5.VdConstXPropType.vdText, row.OID.ToString)
        Else
            fig.XProperties.AddXProperty("FOID", VDProLib5.VdConstXPropType.vdText, "")
        End If

        For I As Integer = 0 To row.Fields.FieldCount - 1
            sField = row.Fields.Field(I).Name.ToUpper
            sVal = row.Value(I).ToString


            Select Case sField
                Case "SHAPE"
                Case "SHAPE_AREA"
                Case "SHAPE_LENGTH"
                Case "FOID"
                    If sVal.Length > 0 Then
                        fig.XProperties.FindName("FOID").Value = sVal
                    End If
                Case Else
                    fig.XProperties.AddXProperty(sField, VDProLib5.VdConstXPropType.vdText, sVal)
            End Select

        Next


    End Sub
    ''' <summary>
    ''' Each VD layer is matched, ignoring case, to the first map layer with the same name that is a
    ''' feature layer. Layers without a match are skipped.
    ''' </summary>
    Private Sub MatchESRItoVD()

        'Need to loop through every layer in the VDFile and find the corresponding ESRI Feature Class - If exists then write back to UDID If the ESRI feature
        'has changed 

        addLog(IO.Path.GetFileNameWithoutExtension(gsVDFile))
        addLog("ESRI Update")
        Dim VDLayer As VDProLib5.vdLayer
        For Each VDLayer In VD.ActiveDocument.Layers


            Dim ESRIFC As FeatureClass = Nothing
            Dim Flyr As IFeatureLayer
            Dim lyr As ILayer
            For i As Integer = 0 To ESRIMAP.LayerCount - 1

                lyr = ESRIMAP.Layer(i)
                If String.Compare(VDLayer.LayerName, lyr.Name, True) = 0 Then

                    Flyr = TryCast(lyr, IFeatureLayer)
                    If Flyr IsNot Nothing Then
                        ESRIFC = Flyr.FeatureClass
                        Exit For
                    End If
                End If
            Next

            If ESRIFC IsNot Nothing Then
                MatchVDLayertoESRIFClass(VDLayer, ESRIFC)
            End If

        Next
        addLog("Complete")
        ' The VD file is deleted before the "OK" file is written next to it.
        IO.File.Delete(gsVDFile)

        createOkFile(IO.Path.ChangeExtension(gsVDFile, "log"))
    End Sub
    Private Sub MatchVDLayertoESRIFClass(ByVal VDlyr As VDProLib5.vdLayer, _
                                         ByVal ESRIFC As IFeatureClass)

        Dim feat As IFeature = Nothing
        Dim iIndex As Integer
        ' Limits the selection to figures on this VD layer.
        Dim filter As VDProLib5.vdFilterObject = VD.ActiveDocument.Selections.CreateFilter(New Object, New Object() {VDlyr.LayerName})

        ' Point classes take only inserts, line and polygon classes take only polylines, and
        ' esriGeometryAny takes both. Other shape types leave Types unset.
        Select Case ESRIFC.ShapeType
            Case esriGeometryType.esriGeometryAny
                filter.Types = New Object() {"VDPOLYLINE", "VDINSERT"}
            Case esriGeometryType.esriGeometryPoint
                filter.Types = New Object() {"VDINSERT"}
            Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryPolyline
                filter.Types = New Object() {"VDPOLYLINE"}

        End Select

        Dim slct As VDProLib5.vdSelection = VD.ActiveDocument.Selections.FilterSelect("tmp", filter)

        giNewFeatures = 0
        giUpdatedFeatures = 0

        addLog(VDlyr.LayerName)

        lblCurrentLayer.Text = VDlyr.LayerName
        lblCurrentLayer.Refresh()
        Progress.Minimum = 0
        Progress.Maximum = slct.Count
        Progress.Value = 0
        ' FindESRI returns either an existing feature or a new stored one. Its shape is replaced
        ' from the figure, and its attributes are copied from the XProperties.
        For Each fig As VDProLib5.vdFigure In slct
            Progress.Value += 1
            feat = FindESRI(ESRIFC, fig, True)

            Select Case fig.Type
                Case "VDINSERT"
                    Dim ins As VDProLib5.vdInsert = CType(fig, VDProLib5.vdInsert)
                    Dim pIPnt As ESRI.ArcGIS.Geometry.Point = New ESRI.ArcGIS.Geometry.Point
                    pIPnt.X = ins.InsertionPoint(0)
                    pIPnt.Y = ins.InsertionPoint(1)
                    pIPnt.Z = ins.InsertionPoint(2)
                    feat.Shape = pIPnt

                Case "VDPOLYLINE"
                    Dim pl As VDProLib5.vdPolyline = CType(fig, VDProLib5.vdPolyline)
                    Dim pts As IPointCollection = Nothing
                    Dim geom As IGeometry = Nothing

                    ' The polyline's vertices are rebuilt, in order and with Z, as a Polyline or
                    ' Polygon to suit the class. For other shape types the geometry is left
                    ' unchanged, but the attributes are still copied.
                    If ESRIFC.ShapeType = esriGeometryType.esriGeometryPolyline Then
                        Dim iPl As Polyline = New Polyline
                        pts = iPl
                        geom = iPl
                    ElseIf ESRIFC.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        Dim iPg As Polygon = New Polygon
                        pts = iPg
                        geom = iPg
                    End If
                    If Not pts Is Nothing Then
                        Dim i As Integer = 0
                        While i < pl.GetNumVerticies
                            Dim vt As Object = pl.GetVertexAt(i)
                            Dim vtx As ESRI.ArcGIS.Geometry.Point = New ESRI.ArcGIS.Geometry.Point
                            vtx.X = vt(0)
                            vtx.Y = vt(1)
                            vtx.Z = vt(2)

                            pts.AddPoint(vtx)
                            i = i + 1

                            ' Pans the map to each vertex as it is read.
                            ESRIMAP.CenterAt(vtx)
                        End While
                        feat.Shape = geom
                        feat.Store()
                    End If

            End Select

            ' Properties are matched to fields by trimmed name, and only editable fields are
            ' written. An exception from one assignment is swallowed, so the remaining properties
            ' are still copied.
            For Each xp As VDProLib5.vdXProperty In fig.XProperties
                iIndex = ESRIFC.FindField(xp.Name.Trim)
                If iIndex > -1 Then
                    If feat.Fields.Field(iIndex).Editable Then
                        Try
                            feat.Value(iIndex) = xp.Value
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
            feat.Store()
        Next

        addLog(giUpdatedFeatures.ToString & " features were updated")
        addLog(giNewFeatures.ToString & " features were created")

    End Sub

    ''' <summary>
    ''' Looks up the feature in three steps. An OBJECTID property that parses to a value above zero,
    ''' such as "17", is fetched with GetFeature(17). If that fails, or the value is "0" or not a
    ''' number, a non-empty FOID property is searched for. Otherwise a new feature is created.
    ''' </summary>
    Private Function FindESRI(ByVal FC As IFeatureClass, _
                              ByVal figure As VDProLib5.vdFigure, _
                              Optional ByVal CreateNewFeature As Boolean = True) As Feature


        'Designed to take a figure, extract the OBJECTID xproperty and find the corresponding feature in the feature class.

        Dim feat As Feature = Nothing

        Dim xp As VDProLib5.vdXProperty = figure.XProperties.FindName("OBJECTID")
        If Not xp Is Nothing Then

            Dim oid As String = CStr(xp.Value)

            Dim iOid As Integer = 0
            Try
                iOid = CInt(oid)
            Catch ex As Exception

            End Try


            If iOid > 0 Then 'Existing row - not a newly created figure -Should always find a match
                Try
                    feat = FC.GetFeature(iOid)
                    giUpdatedFeatures += 1
                    Return feat
                Catch ex As Exception

                End Try

            End If

        End If

        'if we did not find a match then there are 2 possible causes 1. The figure has been created since the last export. In this case there should be a UPDATE Function that should fill the FOID..
        '2. the Figure has been created since the last update and we need to insert a Feature

        'If the FOID has been filled by an update FUnction then we should be able to find the corresponding record in ESRI. It should be a unique field so only
        'on condition should likey find the record
        xp = figure.XProperties.FindName("FOID")
        If Not xp Is Nothing Then
            Dim sFoid As String = CStr(xp.Value)
            If sFoid.Length > 0 Then
                Try
                    Dim fcur As IFeatureCursor
                    Dim qf As New QueryFilter
                    ' Single quotes are doubled, so a FOID of O'Neil becomes 'O''Neil'. Only the
                    ' first matching feature is used.
                    qf.WhereClause = """FOID"" = '" & sFoid.Replace("'", "''") & "'"
                    fcur = FC.Search(qf, False)
                    feat = fcur.NextFeature
                    ' Releases the COM cursor at once rather than leaving it for the garbage
                    ' collector.
                    If Marshal.IsComObject(fcur) Then Marshal.ReleaseComObject(fcur)
                    If Not feat Is Nothing Then
                        giUpdatedFeatures += 1
                        Return feat
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        'Now we goto create a new Feature -Later to deal with deletions

        feat = FC.CreateFeature
        feat.Store()
        giNewFeatures += 1
        Return feat

    End Function

    Private Sub ESRIMAP_OnMouseDown(ByVal sender As System.Object, ByVal e As ESRI.ArcGIS.Controls.IMapControlEvents2_OnMouseDownEvent) Handles ESRIMAP.OnMouseDown


        ' In the MapControl button mask, 4 is the middle button, so a middle-drag pans.
        If e.button = 4 Then
            ESRIMAP.Pan()
        End If

    End Sub
    ''' <summary>
    ''' Reused by VD_DrawAfter on every redraw.
    ''' </summary>
    Dim extent As Envelope

    ''' <summary>
    ''' Keeps the map extent in step with the VD view, centred on the document origin. With origin
    ''' (100,50), ViewWidth 40 and ViewSize 20, the map gets the envelope (80,40)-(120,60).
    ''' </summary>
    Private Sub VD_DrawAfter(ByVal sender As System.Object, ByVal e As AxVDProLib5._DVdrawEvents_DrawAfterEvent) Handles VD.DrawAfter

        If extent Is Nothing Then
            extent = New Envelope
        End If
        Dim dOrgX, dOrgY As Double
        dOrgX = VD.ActiveDocument.OriginX
        dOrgY = VD.ActiveDocument.OriginY

        Dim dX, dY As Double
        dX = VD.ActiveDocument.ViewWidth / 2
        dY = VD.ActiveDocument.ViewSize / 2

        extent.PutCoords(dOrgX - dX, dOrgY - dY, dOrgX + dX, dOrgY + dY)

        ESRIMAP.Extent = extent
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Ends the licence session begun in Form1_Load.
        m_pAoInitialize.Shutdown()

    End Sub
End Class
