Partial Class oszilloscope
    Inherits PictureBox 'von Picturebox erben, dann haben wir von Anfang an schon die Eigenschaft Backcolor... etc.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BackColor = Color.Black 'Backcolor auf Schwarz => Oszilloskopfläche
        'ab hier die Defaulteigenschaften bei Einbindung des Controls....
        Me.Text = "Oszilloscope V1.0"
        Me.Width = 255
        Me.Height = 255
    End Sub
End Class
