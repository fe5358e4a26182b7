' Shows a fixed-size dialog that counts down an assumed 15-second gate movement from elapsed time
' alone. A stopwatch started with the form drives it: a 100 ms timer reads it on each tick to fill
' the bar and rewrite the status, then stops once 15 seconds have passed. Nothing here observes or
' controls the gate, and closing only disposes the timer.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Estimated gate movement timer.</summary>
Friend NotInheritable Class GateProgressForm
    Inherits Form

    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _timer As New Timer() With {.Interval = 100}
    Private ReadOnly _status As New Label() With {.Dock = DockStyle.Top, .Height = 60, .TextAlign = ContentAlignment.MiddleCenter}
    ''' <summary>
    ''' Maximum 150 is 15 seconds at ten bar units per second, matching the tick handler's scaling.
    ''' </summary>
    Private ReadOnly _bar As New ProgressBar() With {.Dock = DockStyle.Top, .Height = 28, .Maximum = 150}
    Private ReadOnly _direction As String

    Public Sub New(gateName As String, direction As String)
        _direction = direction
        Text = gateName + " · Gate timer"
        ClientSize = New Size(520, 220)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(4, 20, 35)
        ForeColor = Color.Cyan
        Font = New Font("Segoe UI", 11.0F)
        Padding = New Padding(20)
        Dim warning As New Label() With {
            .Text = "Estimated movement only. No gate-position sensor is connected. Closing this timer does not stop the gate.",
            .Dock = DockStyle.Bottom,
            .Height = 65,
            .ForeColor = Color.White}
        Controls.Add(_bar)
        Controls.Add(_status)
        Controls.Add(warning)
        AddHandler _timer.Tick, Sub()
                                    ' At 7.3 s elapsed, left is 7.7, the bar becomes 73 and the
                                    ' label reads 8 seconds remaining after rounding up.
                                    Dim left = Math.Max(0.0, 15.0 - _clock.Elapsed.TotalSeconds)
                                    _bar.Value = Math.Min(_bar.Maximum, CInt(_clock.Elapsed.TotalSeconds * 10.0))
                                    _status.Text = If(left > 0.0, _direction + " · " + Math.Ceiling(left).ToString() + " seconds remaining", "Timer finished · gate position unconfirmed")
                                    If left = 0.0 Then _timer.Stop()
                                End Sub
        AddHandler FormClosed, Sub() _timer.Dispose()
        ' Set now because the first tick arrives only after 100 ms.
        _status.Text = direction + " · 15 seconds remaining"
        _timer.Start()
    End Sub
End Class
