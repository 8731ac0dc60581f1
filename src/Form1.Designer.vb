<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.AxLicenseControl1 = New ESRI.ArcGIS.Controls.AxLicenseControl
        Me.ESRI_TOC = New ESRI.ArcGIS.Controls.AxTOCControl
        Me.VD = New AxVDProLib5.AxVDPro
        Me.ESRIMAP = New ESRI.ArcGIS.Controls.AxMapControl
        Me.Progress = New System.Windows.Forms.ProgressBar
        Me.lblCurrentLayer = New System.Windows.Forms.Label
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.AxLicenseControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ESRI_TOC, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VD, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ESRIMAP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 34)
        Me.SplitContainer2.Margin = New System.Windows.Forms.Padding(4)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.AxLicenseControl1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ESRI_TOC)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.VD)
        Me.SplitContainer2.Panel2.Controls.Add(Me.ESRIMAP)
        Me.SplitContainer2.Size = New System.Drawing.Size(389, 302)
        Me.SplitContainer2.SplitterDistance = 129
        Me.SplitContainer2.SplitterWidth = 5
        Me.SplitContainer2.TabIndex = 2
        '
        'AxLicenseControl1
        '
        Me.AxLicenseControl1.Enabled = True
        Me.AxLicenseControl1.Location = New System.Drawing.Point(36, 60)
        Me.AxLicenseControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.AxLicenseControl1.Name = "AxLicenseControl1"
        Me.AxLicenseControl1.OcxState = CType(resources.GetObject("AxLicenseControl1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxLicenseControl1.Size = New System.Drawing.Size(32, 32)
        Me.AxLicenseControl1.TabIndex = 2
        '
        'ESRI_TOC
        '
        Me.ESRI_TOC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ESRI_TOC.Location = New System.Drawing.Point(0, 0)
        Me.ESRI_TOC.Margin = New System.Windows.Forms.Padding(4)
        Me.ESRI_TOC.Name = "ESRI_TOC"
        Me.ESRI_TOC.OcxState = CType(resources.GetObject("ESRI_TOC.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ESRI_TOC.Size = New System.Drawing.Size(129, 302)
        Me.ESRI_TOC.TabIndex = 0
        '
        'VD
        '
        Me.VD.Enabled = True
        Me.VD.Location = New System.Drawing.Point(57, 131)
        Me.VD.Margin = New System.Windows.Forms.Padding(4)
        Me.VD.Name = "VD"
        Me.VD.OcxState = CType(resources.GetObject("VD.OcxState"), System.Windows.Forms.AxHost.State)
        Me.VD.Size = New System.Drawing.Size(153, 147)
        Me.VD.TabIndex = 3
        Me.VD.Visible = False
        '
        'ESRIMAP
        '
        Me.ESRIMAP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ESRIMAP.Location = New System.Drawing.Point(0, 0)
        Me.ESRIMAP.Margin = New System.Windows.Forms.Padding(4)
        Me.ESRIMAP.Name = "ESRIMAP"
        Me.ESRIMAP.OcxState = CType(resources.GetObject("ESRIMAP.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ESRIMAP.Size = New System.Drawing.Size(255, 302)
        Me.ESRIMAP.TabIndex = 4
        '
        'Progress
        '
        Me.Progress.Location = New System.Drawing.Point(136, 6)
        Me.Progress.Margin = New System.Windows.Forms.Padding(4)
        Me.Progress.Name = "Progress"
        Me.Progress.Size = New System.Drawing.Size(252, 28)
        Me.Progress.TabIndex = 3
        '
        'lblCurrentLayer
        '
        Me.lblCurrentLayer.AutoSize = True
        Me.lblCurrentLayer.Location = New System.Drawing.Point(0, 6)
        Me.lblCurrentLayer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCurrentLayer.Name = "lblCurrentLayer"
        Me.lblCurrentLayer.Size = New System.Drawing.Size(0, 17)
        Me.lblCurrentLayer.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(389, 336)
        Me.Controls.Add(Me.lblCurrentLayer)
        Me.Controls.Add(Me.Progress)
        Me.Controls.Add(Me.SplitContainer2)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Form1"
        Me.Text = "FastMap Import to ESRI"
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.AxLicenseControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ESRI_TOC, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VD, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ESRIMAP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents ESRI_TOC As ESRI.ArcGIS.Controls.AxTOCControl
    Friend WithEvents AxLicenseControl1 As ESRI.ArcGIS.Controls.AxLicenseControl
    Friend WithEvents ESRIMAP As ESRI.ArcGIS.Controls.AxMapControl
    Friend WithEvents VD As AxVDProLib5.AxVDPro
    Friend WithEvents Progress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblCurrentLayer As System.Windows.Forms.Label

End Class
