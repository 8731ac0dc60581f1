' Wraps ArcGIS Engine calls that open file geodatabases and load map content into a map control.
' WorkspaceHelper keeps the opened workspace in a Shared field, so every instance sees the last
' workspace opened. OpenFeatureClass therefore works only after an OpenWorkspace call has
' succeeded. MapControlHelper also holds its map control in a Shared field, which must be set
' before OpenLyr or OpenWorkspace is called. Its OpenWorkspace picks a path by file extension: add
' a layer file, load a map document, or open a geodatabase through WorkspaceHelper and add one
' feature layer per feature class.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Carto
Imports stdole
Imports ESRI.ArcGIS.DataSourcesGDB

Namespace Brimeto.TPS.Tools
    Public Class ESRIHelper


        Public Class WorkspaceHelper

            ''' <summary>
            ''' Shared by all instances. It stays Nothing until an OpenWorkspace call succeeds, and
            ''' each later successful call replaces it.
            ''' </summary>
            Private Shared WkSpace As IWorkspace

            Public ReadOnly Property WorkSpace() As IWorkspace
                Get
                    Return WkSpace
                End Get
            End Property

            Public Sub OpenWorkspace(ByVal FileName As String, ByVal handle As Long)
                Dim WkspaceFact As IWorkspaceFactory
                WkspaceFact = New FileGDBWorkspaceFactoryClass()

                ' A path that is not a file geodatabase raises no error and leaves the earlier
                ' workspace, or Nothing, in place.
                If WkspaceFact.IsWorkspace(FileName) Then
                    ' CInt narrows the handle, so a value outside Integer range throws an
                    ' OverflowException.
                    WkSpace = WkspaceFact.OpenFromFile(FileName, CInt(handle))
                End If


            End Sub

            Public Function OpenFeatureClass(ByVal lay As String) As IFeatureClass
                Dim dset As IDatasetName
                Dim Dsets As IEnumDatasetName
                Dim FeatWK As IFeatureWorkspace
                Dim ftrCLass As IFeatureClass

                ftrCLass = Nothing
                Dsets = WkSpace.DatasetNames(esriDatasetType.esriDTFeatureClass)
                FeatWK = TryCast(WkSpace, IFeatureWorkspace)
                dset = Dsets.Next
                While Not (dset Is Nothing)

                    ' The match ignores case, so "Roads" matches "ROADS". The first match ends the
                    ' scan, and if no name matches, Nothing is returned.
                    If dset.Name.ToUpper = lay.ToUpper Then
                        ftrCLass = FeatWK.OpenFeatureClass(dset.Name)
                        Exit While
                    End If
                    dset = Dsets.Next
                End While


                Return ftrCLass
            End Function

            Public Sub AddField(ByVal ftrClass As IFeatureClass, ByVal FieldName As String)
                Dim fld As Field
                Dim fldEdt As IFieldEdit
                fld = New FieldClass
                fldEdt = CType(fld, IFieldEdit)

                fldEdt.Name = FieldName
                ' The new field is a string field; only its name and type are set here.
                fldEdt.Type = esriFieldType.esriFieldTypeString
                ftrClass.AddField(fld)
            End Sub
        End Class

        Public Class MapControlHelper

            ''' <summary>
            ''' Shared, so setting MapControl through one instance changes it for every instance.
            ''' </summary>
            Private Shared ESRIMap As AxMapControl


            Public Property MapControl() As AxMapControl
                Get
                    Return ESRIMap
                End Get
                Set(ByVal value As AxMapControl)
                    ESRIMap = value
                End Set
            End Property

            Public Sub OpenLyr(ByVal FileName As String)
                If File.Exists(FileName) Then
                    Try
                        ' Any exception while adding the layer is caught and discarded, so the
                        ' caller gets no signal. A missing file is skipped the same way.
                        ESRIMap.AddLayerFromFile(FileName)

                    Catch e As Exception

                    End Try
                End If
            End Sub

            Public Sub OpenWorkspace(ByVal FileName As String)
                Dim Lyfile As LayerFile
                Lyfile = New LayerFileClass
                Dim Extension As String


                ' Lower-cased, so ".LYR" and ".lyr" both match.
                Extension = Path.GetExtension(FileName).ToLower

                Select Case Extension
                    Case ".lyr"
                        ' A .lyr path that fails this check adds nothing.
                        If Lyfile.IsLayerFile(FileName) Then
                            ESRIMap.AddLayerFromFile(FileName)

                            Lyfile = Nothing

                        End If

                    Case ".mxd"
                        ESRIMap.LoadMxFile(FileName)

                    ' Any other path is treated as a file geodatabase. One that is not is refused, so
                    ' no earlier workspace's layers are added again.
                    Case Else
                        If Not New FileGDBWorkspaceFactoryClass().IsWorkspace(FileName) Then Throw New ArgumentException("Not a file geodatabase: " & FileName)
                        Dim work As ESRIHelper.WorkspaceHelper
                        work = New ESRIHelper.WorkspaceHelper
                        ' The map control's window handle is passed along to the workspace
                        ' factory.
                        work.OpenWorkspace(FileName, CLng(ESRIMap.Handle))

                        Dim ESrienum As IEnumDataset
                        ' WorkSpace reads the Shared field that the previous call just set.
                        ESrienum = work.WorkSpace.Datasets(esriDatasetType.esriDTFeatureClass)
                        Dim EsriDat As IDataset
                        EsriDat = ESrienum.Next

                        While Not (EsriDat Is Nothing)
                            Dim ftrClass As IFeatureClass
                            ' TryCast skips any dataset that does not expose IFeatureClass. Each
                            ' added layer takes its dataset's name.
                            ftrClass = TryCast(EsriDat, IFeatureClass)
                            If Not (ftrClass Is Nothing) Then
                                Dim ftrLayer As IFeatureLayer
                                ftrLayer = New FeatureLayerClass
                                ftrLayer.FeatureClass = ftrClass
                                ftrLayer.Name = EsriDat.Name
                                ESRIMap.AddLayer(ftrLayer)
                            End If
                            EsriDat = ESrienum.Next

                        End While
                End Select
            End Sub
        End Class

    End Class


End Namespace
