' Transparent panel that paints a dark vertical gradient wash, theme detail, a one-pixel accent
' border and a short top accent line. ResizeRedraw makes every resize repaint the whole surface,
' so the gradient and border fit the new size.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class GlassPanel
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.Transparent
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' With zero width or height the gradient brush constructor would throw, so painting stops
        ' here.
        If Width < 1 OrElse Height < 1 Then Return
        MyBase.OnPaintBackground(e)
        Using wash = New LinearGradientBrush(ClientRectangle,
                                             Color.FromArgb(170, DashboardThemes.Surface),
                                             Color.FromArgb(202, 7, 9, 15), 90.0F)
            e.Graphics.FillRectangle(wash, ClientRectangle)
        End Using
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Width < 3 OrElse Height < 3 Then Return
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        DashboardThemes.DrawDetail(e.Graphics, ClientRectangle)
        Using pen = New Pen(DashboardThemes.Accent, 1.0F)
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
        Using topAccent = New Pen(DashboardThemes.Secondary, 1.5F)
            ' Math.Max keeps the line from reversing. At width 20 it runs from x 12 to x 12
            ' instead of back to 8.
            e.Graphics.DrawLine(topAccent, 12, 1, Math.Max(12, Width - 12), 1)
        End Using
    End Sub
End Class
