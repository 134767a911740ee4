' A Windows Forms control that draws horizontal level lines for a signal measured on a scale from
' 0 to Maximum_value, with 0 at the bottom edge and Maximum_value at the top. Properties hold the
' target levels (maxima, center, minima), the current signal minimum and maximum, the pen colors
' and which lines are visible. Setting Running to True starts a background thread that calls
' Invalidate every RefreshingTime milliseconds until Running is set to False. OnPaint maps each
' level to a pixel row from the current height and draws it; only the minmaxdrawing mode has a
' branch. Level setters clamp against the Maximum_value in force when they run, so set
' Maximum_value first.
Imports System.Threading 'Thread für Hintergrundberechnungen
Imports System.ComponentModel 'Einstellungen des Controls
Public Class oszilloscope
    ''' <summary>
    ''' Each assignment of True to Running creates and starts a new thread and stores it here,
    ''' replacing the previous reference.
    ''' </summary>
    Private workthread As Thread 'Thread Rechendings
    ''' <summary>
    ''' Set by Running = False and read by Calculationthread before each pass, so a stop is noticed
    ''' only after the current sleep ends, up to RefreshingTime milliseconds later.
    ''' </summary>
    Private stopflag As Boolean = False
    'Konstruktor: Hier als Erweiterung des bestehenden nicht überschreiben sondern nur damit zu tun daß Enhanced Proprties nicht überschrieben werden
    Sub New()
        InitializeComponent()
        ' ResizeRedraw repaints on every resize, so the lines are rescaled to the new height; the
        ' other styles make the control paint itself in one off-screen pass to limit flicker from
        ' the repeated invalidations.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
    End Sub
    '*************************************** ENUMS ************************************************************** 
    Public Enum oszimodus
        ''' <summary>
        ''' OnPaint has no branch for this mode, so choosing it leaves only what the base OnPaint
        ''' draws.
        ''' </summary>
        oszilloscope = 0
        minmaxdrawing = 1
    End Enum
    '-------------------------------------------Properties---------------------------------------------------/
    Private workmode As oszimodus = oszimodus.minmaxdrawing
    <Category("Behavior")> _
     <Description("Auswählen des Arbeitsmodus")> _
     <DefaultValue(oszimodus.minmaxdrawing)> _
     Public Property Scope_Workmode() As oszimodus
        Get
            Return workmode
        End Get
        Set(ByVal Value As oszimodus)
            ' No Invalidate here, so the new mode appears on the next repaint, from the running
            ' thread or from the system.
            workmode = Value
        End Set
    End Property
    Private refreshtime As Integer = 250
    <Category("Behavior")> _
      <Description("Wiederholrate in ms des Scopes (Min:10 / Max:10000")> _
      <DefaultValue(250)> _
    Public Property RefreshingTime() As Integer
        Get
            Return refreshtime
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values are pulled to the nearest bound, e.g. 5 becomes 10 and 20000
            ' becomes 10000. The worker reads the field before each sleep, so a change applies
            ' from the next pause.
            If value < 10 Then
                refreshtime = 10
            ElseIf value > 10000 Then
                refreshtime = 10000
            Else
                refreshtime = value
            End If
        End Set
    End Property
    Private oszirunning As Boolean = False
    ''' <summary>
    ''' Top of the value scale: OnPaint divides the control height by it, and every level and signal
    ''' setter clamps against it.
    ''' </summary>
    Private value_max As Integer = 255
    ''' <summary>
    ''' The defaults 245, 10 and 127 all lie inside the default scale of 0..255.
    ''' </summary>
    Private mm_maxima_height As Integer = 245
    Private mm_minima_height As Integer = 10
    Private mm_centerline_height As Integer = 127
    ''' <summary>
    ''' Both signal values start at 0, so both signal lines sit at the bottom until they are set.
    ''' </summary>
    Private mm_signal_min As Integer = 0
    Private mm_signal_max As Integer = 0
    Private mm_show_minima_line As Boolean = True
    <Description("Gibt an ob die Maxima Linie gezeigt werden soll")> _
     <Category("Behavior")> _
    <DefaultValue(True)> _
    Public Property Show_Maxima_Line() As Boolean
        Get
            Return mm_show_maxima_line
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the color setters, the visibility setters do not invalidate, so the change
            ' shows on the next repaint.
            mm_show_maxima_line = value
        End Set
    End Property
    <Category("Behavior")> _
     <Description("Linie welche das Soll Maxima anzeigt")> _
    <DefaultValue(245)> _
    Public Property Maxima_line() As Integer
        Get
            Return mm_maxima_height
        End Get
        Set(ByVal Value As Integer)
            ' The value is clamped to 0..Maximum_value as it is when set. A later change of
            ' Maximum_value does not re-clamp it.
            If Value > value_max Then
                mm_maxima_height = value_max
            ElseIf Value < 0 Then
                mm_maxima_height = 0
            Else
                mm_maxima_height = Value
            End If

        End Set
    End Property
    Private mm_show_maxima_line As Boolean = True
    <DefaultValue(True)> _
    <Description("Gibt an ob die Center Linie gezeigt werden soll")> _
     <Category("Behavior")> _
    Public Property Show_Center_Line() As Boolean
        Get
            Return mm_show_center_line
        End Get
        Set(ByVal value As Boolean)
            mm_show_center_line = value
        End Set
    End Property
    <DefaultValue(127)> _
    <Description("Mittellinien Höhenwert")> _
    <Category("Behavior")> _
    Public Property Center_line() As Integer
        Get
            Return mm_centerline_height
        End Get
        Set(ByVal Value As Integer)
            ' Same clamping as Maxima_line: the value is limited to 0..Maximum_value at the moment
            ' it is set.
            If Value > value_max Then
                mm_centerline_height = value_max
            ElseIf Value < 0 Then
                mm_centerline_height = 0
            Else
                mm_centerline_height = Value
            End If

        End Set
    End Property
    Private mm_show_center_line As Boolean = True
    <DefaultValue(True)> _
     <DescriptionAttribute("Gibt an ob die Minima Linie gezeigt werden soll")> _
     <Category("Behavior")> _
    Public Property Show_Minima_Line() As Boolean
        Get
            Return mm_show_minima_line
        End Get
        Set(ByVal value As Boolean)
            mm_show_minima_line = value
        End Set
    End Property
    <Category("Behavior")> _
    <DefaultValue(10)> _
    <Description("Linie welche das Soll Minima anzeigt")> _
    Public Property Minima_line() As Integer
        Get
            Return mm_minima_height
        End Get
        Set(ByVal Value As Integer)
            If Value > value_max Then
                mm_minima_height = value_max
            ElseIf Value < 0 Then
                mm_minima_height = 0
            Else
                mm_minima_height = Value
            End If

        End Set
    End Property
    Private mm_show_middle_line As Boolean = True
    <DefaultValue(True)> _
    <Description("Gibt an ob der Mittelwert von Min/Max als Linie gezeigt werden soll")> _
     <Category("Behavior")> _
    Public Property Show_middle_Line() As Boolean
        Get
            Return mm_show_middle_line
        End Get
        Set(ByVal value As Boolean)
            mm_show_middle_line = value
        End Set
    End Property

    ''' <summary>
    ''' The pens belong to the control; the color setters change them in place instead of replacing
    ''' them.
    ''' </summary>
    Private mm_max_height_pen As New Pen(Color.Red)
    Private mm_min_height_pen As New Pen(Color.RoyalBlue)
    Private mm_centerline_pen As New Pen(Color.FromArgb(64, 64, 64))
    Private mm_signal_max_pen As New Pen(Color.FromArgb(255, 128, 0))
    Private mm_signal_min_pen As New Pen(Color.Aqua)
    Private mm_signal_middle_pen As New Pen(Color.FromArgb(0, 192, 0))
    <DescriptionAttribute("Legt die Farbe der Maxima Linie fest")> _
    <Category("Appearance")> _
     Public Property Maxima_line_color() As Color
        Get
            Return mm_max_height_pen.Color
        End Get
        Set(ByVal value As Color)
            mm_max_height_pen.Color = value
            ' Invalidate makes the new color show at once, even when the scope is not running.
            Me.Invalidate()
        End Set
    End Property
    <DescriptionAttribute("Legt die Farbe der Center Linie fest")> _
    <Category("Appearance")> _
     Public Property Center_line_color() As Color
        Get
            Return mm_centerline_pen.Color
        End Get
        Set(ByVal value As Color)
            mm_centerline_pen.Color = value
            Me.Invalidate()
        End Set
    End Property
    <DescriptionAttribute("Legt die Farbe der Minima Linie fest")> _
  <Category("Appearance")> _
    Public Property Minima_line_color() As Color
        Get
            Return mm_min_height_pen.Color
        End Get
        Set(ByVal value As Color)
            mm_min_height_pen.Color = value
            Me.Invalidate()
        End Set
    End Property
    <DescriptionAttribute("Legt die Farbe der Signal Maximum Linie fest")> _
 <Category("Appearance")> _
    Public Property Signal_max_line_color() As Color
        Get
            Return mm_signal_max_pen.Color
        End Get
        Set(ByVal value As Color)
            mm_signal_max_pen.Color = value
            Me.Invalidate()
        End Set
    End Property
    <DescriptionAttribute("Legt die Farbe der Signal Minimum Linie fest")> _
<Category("Appearance")> _
   Public Property Signal_min_line_color() As Color
        Get
            Return mm_signal_min_pen.Color
        End Get
        Set(ByVal value As Color)
            mm_signal_min_pen.Color = value
            Me.Invalidate()
        End Set
    End Property
    <DescriptionAttribute("Legt die Farbe der Signal Mittelwert Linie fest")> _
<Category("Appearance")> _
   Public Property Signal_middle_line_color() As Color
        Get
            Return mm_signal_middle_pen.Color
        End Get
        Set(ByVal value As Color)
            mm_signal_middle_pen.Color = value
            Me.Invalidate()
        End Set
    End Property
    <DescriptionAttribute("Aktueller wert des Maximalen Signalpegels")> _
     <Category("Behavior")> _
     Public Property Maximum_value() As Integer
        Get
            Return value_max
        End Get
        Set(ByVal value As Integer)
            ' Stored without clamping. Levels already stored keep their values, so a level above a
            ' lowered maximum maps to a row above the top edge on the next paint.
            value_max = value
        End Set
    End Property
    <DescriptionAttribute("Aktueller wert des Maximalen Signalpegels")> _
         <Category("Behavior")> _
    Public Property Signal_max_Value() As Integer
        Get
            Return mm_signal_max
        End Get
        Set(ByVal value As Integer)
            ' The value is clamped to 0..Maximum_value, the top of the scale.
            If value > value_max Then
                mm_signal_max = value_max
            ElseIf value < 0 Then
                mm_signal_max = 0
            Else
                mm_signal_max = value
            End If
        End Set
    End Property
    <DescriptionAttribute("Aktueller wert des Minimalen Signalpegels")> _
     <Category("Behavior")> _
       Public Property Signal_min_Value() As Integer
        Get
            Return mm_signal_min
        End Get
        Set(ByVal value As Integer)
            ' No check against Signal_max_Value, so the minimum may exceed the maximum; OnPaint
            ' still draws both lines and the midpoint formula gives the same result either way.
            If value > value_max Then
                mm_signal_min = value_max
            ElseIf value < 0 Then
                mm_signal_min = 0
            Else
                mm_signal_min = value
            End If
        End Set
    End Property
    <Category("Behavior")> _
   <Description("Start / Stop the Scope.")> _
   <DefaultValue(False)> _
    Public Property Running() As Boolean
        Get
            Return oszirunning
        End Get
        Set(ByVal Value As Boolean)
            ' True starts a fresh background thread, which does not keep the process alive on
            ' exit. False only raises stopflag and does not wait for the thread to end.
            oszirunning = Value
            If oszirunning Then 'wenn Running
                stopflag = False
                workthread = New Thread(AddressOf Calculationthread)
                workthread.IsBackground = True
                workthread.Start()
            Else 'wenn Oszilloscope gestoppt
                stopflag = True
            End If
        End Set
    End Property

    '----------------------------------Reine internen Methoden------------------------------------/
    Sub Calculationthread() 'Thread der eine Invalidation auslöst
        ' stopflag is tested before each Invalidate, so no repaint is requested after the flag is
        ' seen.
        Do Until stopflag
            Me.Invalidate() 'Ausgabeevent
            Thread.Sleep(refreshtime) 'Pause zwischen zwei Ausgaben in Millisekunden
        Loop
    End Sub
    ''' <summary>
    ''' Scratch values recomputed on every paint; they carry nothing from one paint to the next.
    ''' </summary>
    Private valuepixelstep As Double
    Private maxima_pixel_pos As Integer
    Private minima_pixel_pos As Integer
    Private center_pixel_pos As Integer
    Private sigmin_pixel_pos As Integer
    Private sigmax_pixel_pos As Integer
    Private sigmid_pixel_pos As Integer
    Private mm_signal_middle As Integer
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        'Berechnung der Anzuzeigenden größen
        valuepixelstep = Me.Height / value_max
        ' valuepixelstep is pixels per value unit, e.g. Height 510 and Maximum_value 255 give 2.0.
        Select Case workmode
            Case oszimodus.minmaxdrawing
                If mm_show_maxima_line Then
                    ' Pixel rows count down from the top, so the scaled level is subtracted from
                    ' the height; e.g. Height 510, level 245 gives 510 - 490 = row 20, and a level
                    ' equal to Maximum_value gives row 0.
                    maxima_pixel_pos = Me.Height - CInt(mm_maxima_height * valuepixelstep)
                    e.Graphics.DrawLine(mm_max_height_pen, 0, maxima_pixel_pos, Me.Width, maxima_pixel_pos)
                End If
                If mm_show_center_line Then
                    center_pixel_pos = Me.Height - CInt(mm_centerline_height * valuepixelstep)
                    e.Graphics.DrawLine(mm_centerline_pen, 0, center_pixel_pos, Me.Width, center_pixel_pos)
                End If
                If mm_show_minima_line Then
                    minima_pixel_pos = Me.Height - CInt(mm_minima_height * valuepixelstep)
                    e.Graphics.DrawLine(mm_min_height_pen, 0, minima_pixel_pos, Me.Width, minima_pixel_pos)
                End If
                ' The signal minimum and maximum lines have no visibility switch and are drawn
                ' whenever this mode is active.
                sigmin_pixel_pos = Me.Height - CInt(mm_signal_min * valuepixelstep)
                e.Graphics.DrawLine(mm_signal_min_pen, 0, sigmin_pixel_pos, Me.Width, sigmin_pixel_pos)
                sigmax_pixel_pos = Me.Height - CInt(mm_signal_max * valuepixelstep)
                e.Graphics.DrawLine(mm_signal_max_pen, 0, sigmax_pixel_pos, Me.Width, sigmax_pixel_pos)
                If mm_show_middle_line Then
                    ' Midpoint as max minus half the span, e.g. max 200, min 50 gives 200 - 75 =
                    ' 125; with min 200, max 50 the half span is -75 and the result is still 125.
                    ' CInt rounds halves to even, so max 105, min 100 gives 105 - 2 = 103.
                    mm_signal_middle = (mm_signal_max - CInt((mm_signal_max - mm_signal_min) / 2))
                    If mm_signal_middle < 0 Then
                        mm_signal_middle = mm_signal_middle * -1
                    End If
                    ' The midpoint is mapped to a row the same way as the other levels and drawn
                    ' last, over the lines before it.
                    sigmid_pixel_pos = Me.Height - CInt(mm_signal_middle * valuepixelstep)
                    e.Graphics.DrawLine(mm_signal_middle_pen, 0, sigmid_pixel_pos, Me.Width, sigmid_pixel_pos)
                End If
        End Select
    End Sub
End Class
