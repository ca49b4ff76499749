<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Fortschritt
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Fortschritt))
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Status = New System.Windows.Forms.StatusStrip()
        Me.staPosition = New System.Windows.Forms.ToolStripStatusLabel()
        Me.staFehler = New System.Windows.Forms.ToolStripStatusLabel()
        Me.staTime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.tlpDialog = New System.Windows.Forms.TableLayoutPanel()
        Me.Status.SuspendLayout()
        Me.tlpDialog.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProgressBar
        '
        resources.ApplyResources(Me.ProgressBar, "ProgressBar")
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Step = 1
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        resources.ApplyResources(Me.lblStatus, "lblStatus")
        Me.lblStatus.Name = "lblStatus"
        '
        'Status
        '
        Me.Status.BackColor = System.Drawing.Color.Transparent
        Me.Status.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.staPosition, Me.staFehler, Me.staTime})
        resources.ApplyResources(Me.Status, "Status")
        Me.Status.Name = "Status"
        Me.Status.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.Status.SizingGrip = False
        '
        'staPosition
        '
        Me.staPosition.BackColor = System.Drawing.Color.Transparent
        Me.staPosition.Name = "staPosition"
        resources.ApplyResources(Me.staPosition, "staPosition")
        '
        'staFehler
        '
        Me.staFehler.BackColor = System.Drawing.Color.Transparent
        Me.staFehler.Name = "staFehler"
        resources.ApplyResources(Me.staFehler, "staFehler")
        Me.staFehler.Spring = True
        '
        'staTime
        '
        resources.ApplyResources(Me.staTime, "staTime")
        Me.staTime.BackColor = System.Drawing.Color.Transparent
        Me.staTime.Name = "staTime"
        '
        'txtStatus
        '
        resources.ApplyResources(Me.txtStatus, "txtStatus")
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        '
        'tlpDialog
        '
        Me.tlpDialog.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.tlpDialog, "tlpDialog")
        Me.tlpDialog.Controls.Add(Me.lblStatus, 0, 0)
        Me.tlpDialog.Controls.Add(Me.txtStatus, 0, 2)
        Me.tlpDialog.Controls.Add(Me.ProgressBar, 0, 1)
        Me.tlpDialog.Name = "tlpDialog"
        '
        'Fortschritt
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.tlpDialog)
        Me.Controls.Add(Me.Status)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Fortschritt"
        Me.Status.ResumeLayout(False)
        Me.Status.PerformLayout()
        Me.tlpDialog.ResumeLayout(False)
        Me.tlpDialog.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Status As System.Windows.Forms.StatusStrip
    Friend WithEvents staPosition As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents staTime As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents staFehler As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Private WithEvents tlpDialog As System.Windows.Forms.TableLayoutPanel

End Class
