''' <summary>
''' Form whose constructor gives two status controls a light gray glass-bar background and then
''' passes itself to Verarbeitung.Main; a True result closes it, and closing ends the whole
''' application.
''' </summary>
Public Class Fortschritt

    Public Sub New()
        InitializeComponent()

        RenraRia.Dialog.Routinen.Graphics.GenerateBackgroundImageGlassBar(Me.Status, Color.LightGray)
        RenraRia.Dialog.Routinen.Graphics.GenerateBackgroundImageGlassBar(Me.lblStatus, Color.LightGray)

        If Verarbeitung.Main(Me) = True Then
            Me.Close()
        End If
    End Sub

    Private Sub Fortschritt_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        End
    End Sub
End Class
