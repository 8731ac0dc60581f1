''' <summary>The program's jobs (shared/JOBS.md), on data each test writes in the README's formats.</summary>
Public Class JobTests
    ''' <summary>
    ''' Each test instance makes its own folder under the temp path, named by a new GUID, so the
    ''' files one test writes and reads never meet another's.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    ''' <summary>Writes the lines, "|" standing for a tab, and gives the file's path.</summary>
    Private Function Write(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim path As String = IO.Path.Combine(Dir, name)
        ' Names such as "x.gdb/Roads.fc" need their folder made first. The lines are joined with
        ' LF and end with one more LF, which is the ending the assertions expect.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path, String.Join(vbLf, lines).Replace("|", vbTab) & vbLf)
        Return path
    End Function

    Private Function Read(ByVal name As String) As String
        ' Tabs are turned back into "|" so that assertions use the same notation that Write takes.
        Return IO.File.ReadAllText(IO.Path.Combine(Dir, name)).Replace(vbTab, "|")
    End Function

    ''' <summary>A geodatabase of a polyline, a point and a polygon feature class, the polygon with a hole.</summary>
    Private Function MakeGdb() As String
        ' The two roads lie far apart, (0,0)-(10,0) and (100,100)-(110,100), so a view or a box
        ' can take one without the other. The well's FOID holds an apostrophe, and the park's
        ' second part is a hole inside its 8 by 8 square.
        Write("x.gdb/Roads.fc", "TYPE|Polyline", "FIELD|NAME|String", "FIELD|LANES|Integer",
              "FEATURE|1|Main St|2", "PART|0,0|10,0", "FEATURE|2|Far Rd|1", "PART|100,100|110,100")
        Write("x.gdb/Wells.fc", "TYPE|Point", "FIELD|FOID|String", "FEATURE|1|W'1", "PART|3,4")
        Write("x.gdb/Parks.fc", "TYPE|Polygon", "FEATURE|1", "PART|0,0|8,0|8,8|0,8|0,0", "PART|2,2|3,2|3,3|2,2")
        Return IO.Path.Combine(Dir, "x.gdb")
    End Function

    ''' <summary>Runs the built program as its user does, and waits for it to end by itself.</summary>
    Private Sub Run(ByVal ParamArray args() As String)
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VDtoESRI.exe")
        ' Each argument is quoted so that paths with spaces stay whole. The working folder is the
        ' test's folder, which is where d.log is looked for.
        Dim info As New Diagnostics.ProcessStartInfo("mono", String.Join(" ", {exe}.Concat(args).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .WorkingDirectory = Dir}
        Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
            Assert.True(p.WaitForExit(60000), "the program did not end")
        End Using
        ' A run passes only if the program's d.log holds exactly "OK".
        Assert.Equal("OK", Read("d.log"))
    End Sub

    <Fact>
    Public Sub ImportTakesWhatLiesInTheDrawingsView()
        ' A view centred on 5,5 that is 30 wide and 30 high spans -10 to 20 on both axes. That
        ' takes Main St (0 to 10), the well at 3,4 and the park (0 to 8), and leaves out Far Rd at
        ' 100.
        Write("d.vdf", "VIEW|5|5|30|30", "LAYER|0")
        Run("/gdb=" & MakeGdb(), "/Vd=" & IO.Path.Combine(Dir, "d.vdf"), "/ACTION=IMPORT")
        Dim saved As String = Read("d.vdf")
        Assert.StartsWith("VDRAWING|vdVer2004" & vbLf & "VIEW|5|5|30|30" & vbLf & "LAYER|0" & vbLf & "LAYER|Parks" & vbLf & "LAYER|Roads" & vbLf & "LAYER|Wells" & vbLf & "BLOCK|_tmp_Parks", saved)
        ' The Wells block is a circle of radius 1 at the origin, with empty FOID and OBJECTID
        ' properties.
        Assert.Contains("BLOCK|_tmp_Wells" & vbLf & "CIRCLE|0,0,0|1" & vbLf & "XPROP|FOID|" & vbLf & "XPROP|OBJECTID|", saved)
        ' Polygon parts come back as closed polylines (flag 1). Where a class has no FOID field,
        ' FOID carries the object id.
        Assert.Contains("POLYLINE|Parks|1|0,0,0|8,0,0|8,8,0|0,8,0|0,0,0" & vbLf & "XPROP|FOID|1" & vbLf & "XPROP|OBJECTID|1" & vbLf & "POLYLINE|Parks|1|2,2,0|3,2,0|3,3,0|2,2,0" & vbLf, saved)
        ' A polyline class gives open polylines (flag 0), and its own fields follow FOID and
        ' OBJECTID in field order.
        Assert.Contains("POLYLINE|Roads|0|0,0,0|10,0,0" & vbLf & "XPROP|FOID|1" & vbLf & "XPROP|OBJECTID|1" & vbLf & "XPROP|NAME|Main St" & vbLf & "XPROP|LANES|2" & vbLf, saved)
        Assert.Contains("INSERT|Wells|_tmp_Wells|3,4,0" & vbLf & "XPROP|FOID|W'1" & vbLf & "XPROP|OBJECTID|1" & vbLf, saved)
        Assert.DoesNotContain("Far Rd", saved)
    End Sub

    <Fact>
    Public Sub ImportTakesWhatMeetsTheBox()
        ' No d.vdf exists here. The box from 99,99 to 120,120 meets only Far Rd, and the well at
        ' 3,4 falls outside it, so no INSERT is written.
        Run("/GDB=" & MakeGdb(), "/VD=" & IO.Path.Combine(Dir, "d.vdf"), "/ACTION=IMPORT", "/BOX=99,99,120,120")
        Dim saved As String = Read("d.vdf")
        Assert.Contains("POLYLINE|Roads|0|100,100,0|110,100,0" & vbLf & "XPROP|FOID|2" & vbLf, saved)
        Assert.DoesNotContain("Main St", saved)
        Assert.DoesNotContain("INSERT", saved)
    End Sub

    <Fact>
    Public Sub ExportOfAnImportUpdatesEveryFeatureAndCreatesNone()
        ' A BOX of other than four numbers is left aside: with no drawing opened, the whole map is taken.
        Run("/GDB=" & MakeGdb(), "/VD=" & IO.Path.Combine(Dir, "d.vdf"), "/ACTION=IMPORT", "/BOX=99,99,120")
        ' Far Rd appears only because the whole map was taken.
        Assert.Contains("Far Rd", Read("d.vdf"))
        Run("/GDB=" & IO.Path.Combine(Dir, "x.gdb"), "/VD=" & IO.Path.Combine(Dir, "d.vdf"), "/ACTION=EXPORT", "/LOGFILE=" & IO.Path.Combine(Dir, "run.txt"))
        ' The first line is the drawing's name without its extension. Parks counts 2 updates for
        ' its one feature, because its ring and its hole came in as two polylines.
        Assert.Equal(String.Join(vbLf, "d", "ESRI Update", "Parks", "2 features were updated", "0 features were created",
                                 "Roads", "2 features were updated", "0 features were created",
                                 "Wells", "1 features were updated", "0 features were created", "Complete", ""), Read("run.txt"))
    End Sub

    <Fact>
    Public Sub ExportMatchesByObjectIdThenFoidElseCreates()
        Dim gdb As String = MakeGdb()
        ' The road matches feature 1 by OBJECTID. The first insert matches by FOID W'1, and the
        ' second, with FOID W-9, has no match. The layer "wells" differs in case from the Wells
        ' class.
        Dim drawing As String = Write("d.vdf", "LAYER|Roads", "LAYER|wells",
            "POLYLINE|Roads|0|1,1|2,2", "XPROP|OBJECTID|1", "XPROP|LANES|four", "XPROP|NAME|Renamed",
            "INSERT|wells|b|7,7", "XPROP|FOID|W'1",
            "INSERT|wells|b|9,9", "XPROP|FOID|W-9")
        ' By place, with no ACTION: the export.
        Run(gdb, drawing, "/LOGFILE=" & IO.Path.Combine(Dir, "run.txt"))
        ' LANES "four" is not an integer, so the stored 2 stays while NAME takes the new text. The
        ' geometry becomes the drawn points with z 0.
        Assert.Contains("FEATURE|1|Renamed|2" & vbLf & "PART|1,1,0|2,2,0" & vbLf & "FEATURE|2|Far Rd|1", Read("x.gdb/Roads.fc"))
        ' The matched well moves to 7,7, and the unmatched insert becomes feature 2 at 9,9.
        Assert.Equal(String.Join(vbLf, "TYPE|Point", "FIELD|FOID|String", "FEATURE|1|W'1", "PART|7,7,0", "FEATURE|2|W-9", "PART|9,9,0", ""), Read("x.gdb/Wells.fc"))
        Assert.Equal(String.Join(vbLf, "d", "ESRI Update", "Roads", "1 features were updated", "0 features were created",
                                 "wells", "1 features were updated", "1 features were created", "Complete", ""), Read("run.txt"))
        ' A successful export removes the drawing file.
        Assert.False(IO.File.Exists(drawing))
    End Sub

    <Fact>
    Public Sub MapControlHelperOpensGdbLayerFileAndMapDocument()
        Dim map As New ESRI.ArcGIS.Controls.AxMapControl
        Dim helper As New MapControlHelper With {.MapControl = map}
        Dim names = Function() Enumerable.Range(0, map.LayerCount).Select(Function(i) map.Layer(i).Name).ToArray()
        helper.OpenWorkspace(MakeGdb())
        ' A workspace that does not exist throws, and the layers already added stay as they were.
        Assert.Throws(Of ArgumentException)(Sub() helper.OpenWorkspace(IO.Path.Combine(Dir, "none.gdb")))
        Assert.Equal({"Parks", "Roads", "Wells"}, names())
        Dim toc As New ESRI.ArcGIS.Controls.AxTOCControl
        toc.SetBuddyControl(map)
        ' The buddied table of contents lists the map's layers in the map's order.
        Assert.Equal(names(), toc.Items.Cast(Of String)())
        helper.OpenWorkspace(Write("roads.LYR", "LAYER|x.gdb|Roads"))
        helper.OpenWorkspace(Write("bad.lyr", "not a layer file"))
        helper.OpenLyr(Write("wells.lyr", "LAYER|x.gdb|Wells"))
        helper.OpenLyr(IO.Path.Combine(Dir, "missing.lyr"))
        helper.OpenLyr(Write("broken.lyr", "LAYER|none.gdb|Roads"))
        ' A ".LYR" extension in either case adds its layer. A file that is not a layer file, a
        ' missing file, or a layer in a missing geodatabase adds nothing and throws nothing.
        Assert.Equal({"Parks", "Roads", "Wells", "Roads", "Wells"}, names())
        ' A map document replaces every layer. Relative and absolute geodatabase paths both
        ' resolve.
        helper.OpenWorkspace(Write("m.mxd", "LAYER|x.gdb|Wells", "LAYER|" & IO.Path.Combine(Dir, "x.gdb") & "|Parks"))
        Assert.Equal({"Wells", "Parks"}, names())
    End Sub

    <Fact>
    Public Sub WorkspaceHelperOpensFeatureClassesAndAddsFields()
        Dim helper As New WorkspaceHelper
        helper.OpenWorkspace(MakeGdb(), 0)
        Dim ws = helper.WorkSpace
        ' Opening something that is not a geodatabase leaves the current workspace in place.
        helper.OpenWorkspace(IO.Path.Combine(Dir, "d.vdf"), 0)
        Assert.Same(ws, helper.WorkSpace)
        ' Names match in full and ignore case, so "Road" finds nothing while "rOADS" finds Roads.
        Assert.Null(helper.OpenFeatureClass("Road"))
        helper.AddField(helper.OpenFeatureClass("rOADS"), "NOTE")
        helper.OpenWorkspace(IO.Path.Combine(Dir, "x.gdb"), 0)
        ' The field is found again only after reopening, which shows AddField wrote it to the
        ' file.
        Assert.Equal(4, helper.OpenFeatureClass("Roads").FindField("note"))
    End Sub

    <Fact>
    Public Sub MiddleButtonPansTheMap()
        Using form As New VDtoESRI.Form1
            Dim map As ESRI.ArcGIS.Controls.AxMapControl = form.Controls.Find("ESRIMAP", True)(0)
            Dim extent As New ESRI.ArcGIS.Geometry.Envelope
            ' With the extent equal to the control's size in pixels, one pixel is one map unit.
            extent.PutCoords(0, 0, map.Width, map.Height)
            map.Extent = extent
            Dim mouse = Sub(name As String, button As MouseButtons, x As Integer)
                            ' The control's protected mouse handlers are called through
                            ' reflection, at y 10.
                            GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(map, {New MouseEventArgs(button, 1, x, 10, 0)})
                        End Sub
            For Each button As MouseButtons In {MouseButtons.Left, MouseButtons.Middle}
                ' Each button drags from x 50 to 40, then moves with no button held.
                mouse("OnMouseDown", button, 50)
                mouse("OnMouseMove", button, 40)
                mouse("OnMouseUp", button, 40)
                mouse("OnMouseMove", MouseButtons.None, 0)
            Next
            ' Only the middle button's drag of 10 to the left moved the map, by 10 to the right.
            Dim shown As ESRI.ArcGIS.Geometry.IEnvelope = map.Extent
            ' XMin is read from the envelope's private field.
            Assert.Equal(extent.GetType().GetField("XMin", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(shown), 10.0)
        End Using
    End Sub
End Class
