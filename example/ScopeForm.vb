' A host form: one oszilloscope in its default minmaxdrawing mode, fed changing signal levels.
Public Class ScopeForm
    Inherits Form
    Private scope As New ClassLibrary1.oszilloscope()
    Private feed As New Timer()
    Private measure As New Random()

    Sub New()
        Me.Text = "oszilloscope example"
        Me.ClientSize = New Size(255, 255)
        Me.Controls.Add(scope)
        feed.Interval = 500
        AddHandler feed.Tick, AddressOf Measured
        Measured(Nothing, EventArgs.Empty)
        feed.Start()
        scope.RefreshingTime = 100
        scope.Running = True
    End Sub

    ' A measuring host would read its device here; this one takes random levels.
    Private Sub Measured(sender As Object, e As EventArgs)
        scope.Signal_min_Value = measure.Next(20, 120)
        scope.Signal_max_Value = measure.Next(135, 235)
    End Sub

    Shared Sub Main()
        Application.Run(New ScopeForm())
    End Sub
End Class
