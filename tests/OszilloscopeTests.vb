''' <summary>
''' These tests render an oszilloscope into a bitmap and read pixels at column 100 to check which
''' line colour sits on which row, so that each level maps to a row. They also check that levels and
''' RefreshingTime are clamped, that switched-off show flags are marked for designer serialization,
''' and that Running repaints on a timer. The timer test keeps the Windows message loop turning
''' while it counts Paint events.
''' </summary>
Public Class OszilloscopeTests
    ' Rows on the default 255 x 255 surface with Maximum_value 255: row = 255 - level.
    Private Shared ReadOnly Orange As Color = Color.FromArgb(255, 128, 0)
    Private Shared ReadOnly DarkGrey As Color = Color.FromArgb(64, 64, 64)
    Private Shared ReadOnly Green As Color = Color.FromArgb(0, 192, 0)

    ''' <summary>
    ''' Level 200 puts the max line at row 55, level 100 puts the min line at row 155, and their
    ''' middle, 150, lands on row 105.
    ''' </summary>
    Private Shared Function NewScope() As oszilloscope
        Dim scope As New oszilloscope()
        scope.Signal_max_Value = 200
        scope.Signal_min_Value = 100
        Return scope
    End Function

    ''' <summary>
    ''' DrawToBitmap runs the control's painting into a bitmap of the same size without showing it,
    ''' so bitmap rows equal control rows.
    ''' </summary>
    Private Shared Function Draw(scope As oszilloscope) As Bitmap
        Dim bmp As New Bitmap(scope.Width, scope.Height)
        scope.DrawToBitmap(bmp, New Rectangle(0, 0, scope.Width, scope.Height))
        Return bmp
    End Function

    ''' <summary>
    ''' ARGB integers are compared because Color equality also compares names, and a named colour
    ''' such as Color.Red would not equal a pixel read back from the bitmap.
    ''' </summary>
    Private Shared Sub AssertRow(bmp As Bitmap, row As Integer, expected As Color)
        Assert.Equal(expected.ToArgb(), bmp.GetPixel(100, row).ToArgb())
    End Sub

    <Fact>
    Public Sub MinMaxDrawingDrawsEachLineAtItsLevel()
        ' Row 80 (level 175) lies between every line, so it must show the black background.
        Dim bmp = Draw(NewScope())
        AssertRow(bmp, 10, Color.Red)
        AssertRow(bmp, 128, DarkGrey)
        AssertRow(bmp, 245, Color.RoyalBlue)
        AssertRow(bmp, 55, Orange)
        AssertRow(bmp, 155, Color.Aqua)
        AssertRow(bmp, 105, Green)
        AssertRow(bmp, 80, Color.Black)
    End Sub

    <Fact>
    Public Sub ShowFlagsLeaveOutTheirLinesButNotTheSignalLines()
        Dim scope = NewScope()
        scope.Show_Maxima_Line = False
        scope.Show_Center_Line = False
        scope.Show_Minima_Line = False
        scope.Show_middle_Line = False
        Dim bmp = Draw(scope)
        ' Row 105 turning black shows that the middle line is governed by Show_middle_Line, while
        ' the two signal lines at rows 55 and 155 stay.
        For Each row In {10, 128, 245, 105}
            AssertRow(bmp, row, Color.Black)
        Next
        AssertRow(bmp, 55, Orange)
        AssertRow(bmp, 155, Color.Aqua)
        ' The designer writes a flag turned off into the host's form code.
        For Each name In {"Show_Maxima_Line", "Show_Center_Line", "Show_Minima_Line", "Show_middle_Line"}
            ' ShouldSerializeValue returns True only for a non-default value, so each flag set to
            ' False differs from its default.
            Assert.True(ComponentModel.TypeDescriptor.GetProperties(scope)(name).ShouldSerializeValue(scope), name)
        Next
    End Sub

    <Fact>
    Public Sub MaximumValueScalesTheLevels()
        Dim scope = NewScope()
        ' Doubling the range halves every height: 200 moves to row 155, and 100 moves to row 205.
        scope.Maximum_value = 510
        Dim bmp = Draw(scope)
        ' 200 * 255 / 510 = 100 above the bottom.
        AssertRow(bmp, 155, Orange)
        AssertRow(bmp, 55, Color.Black)
    End Sub

    <Fact>
    Public Sub OszilloscopeModeDrawsNoLines()
        Dim scope = NewScope()
        scope.Scope_Workmode = oszilloscope.oszimodus.oszilloscope
        Dim bmp = Draw(scope)
        ' Every row is checked, not just the line rows, so no line of any kind may be drawn in
        ' this mode.
        For row = 0 To scope.Height - 1
            AssertRow(bmp, row, Color.Black)
        Next
    End Sub

    <Fact>
    Public Sub ColourPropertiesChangeTheirLines()
        Dim scope = NewScope()
        scope.Maxima_line_color = Color.White
        scope.Center_line_color = Color.Yellow
        scope.Minima_line_color = Color.Magenta
        scope.Signal_max_line_color = Color.Lime
        scope.Signal_min_line_color = Color.Pink
        scope.Signal_middle_line_color = Color.Gray
        Dim bmp = Draw(scope)
        AssertRow(bmp, 10, Color.White)
        AssertRow(bmp, 128, Color.Yellow)
        AssertRow(bmp, 245, Color.Magenta)
        AssertRow(bmp, 55, Color.Lime)
        AssertRow(bmp, 155, Color.Pink)
        AssertRow(bmp, 105, Color.Gray)
    End Sub

    <Fact>
    Public Sub LevelsAreKeptWithinZeroToMaximumValue()
        Dim scope As New oszilloscope()
        scope.Maxima_line = 300
        scope.Center_line = 300
        scope.Minima_line = 300
        scope.Signal_max_Value = 300
        scope.Signal_min_Value = 300
        ' With the default Maximum_value of 255, 300 is cut down to 255, and -5 is raised to 0.
        Assert.Equal({255, 255, 255, 255, 255}, {scope.Maxima_line, scope.Center_line, scope.Minima_line, scope.Signal_max_Value, scope.Signal_min_Value})
        scope.Maxima_line = -5
        scope.Center_line = -5
        scope.Minima_line = -5
        scope.Signal_max_Value = -5
        scope.Signal_min_Value = -5
        Assert.Equal({0, 0, 0, 0, 0}, {scope.Maxima_line, scope.Center_line, scope.Minima_line, scope.Signal_max_Value, scope.Signal_min_Value})
        ' Raising Maximum_value to 510 widens the allowed range, so 400 is kept as set.
        scope.Maximum_value = 510
        scope.Maxima_line = 400
        scope.Center_line = 400
        scope.Minima_line = 400
        scope.Signal_max_Value = 400
        scope.Signal_min_Value = 400
        Assert.Equal({400, 400, 400, 400, 400}, {scope.Maxima_line, scope.Center_line, scope.Minima_line, scope.Signal_max_Value, scope.Signal_min_Value})
    End Sub

    <Fact>
    Public Sub RefreshingTimeIsKeptWithinTenToTenThousand()
        Dim scope As New oszilloscope()
        scope.RefreshingTime = 5
        Assert.Equal(10, scope.RefreshingTime)
        scope.RefreshingTime = 20000
        Assert.Equal(10000, scope.RefreshingTime)
    End Sub

    ''' <summary>
    ''' Calling DoEvents lets queued messages such as timer ticks and paints run on the test thread.
    ''' A plain sleep would handle none of them.
    ''' </summary>
    Private Shared Sub Pump(ms As Integer)
        Dim watch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    <Fact>
    Public Sub RunningRepaintsEveryRefreshingTimeUntilStopped()
        Dim paints = 0
        Using form As New Form()
            Dim scope = NewScope()
            AddHandler scope.Paint, Sub() paints += 1
            form.Controls.Add(scope)
            form.Show()
            ' This lets the paints caused by Show finish before counting starts.
            Pump(300)
            scope.RefreshingTime = 50
            paints = 0
            scope.Running = True
            Pump(1000)
            ' About 20 repaints are due in a second.
            Assert.InRange(paints, 5, 40)
            scope.Running = False
            ' This drains any tick or paint already queued when Running went False, and the next
            ' check still allows one stray paint.
            Pump(300)
            paints = 0
            Pump(1000)
            Assert.InRange(paints, 0, 1)
        End Using
    End Sub
End Class
