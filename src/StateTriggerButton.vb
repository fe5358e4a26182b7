' Custom-drawn toggle button that shows ON or OFF from its IsOn flag instead of its Text. OnPaint
' layers a drop shadow, a rounded gradient plate, an outline with a halo, a gloss cap and the
' centred label. Enabled and IsOn choose the colours, and RoundedRect supplies every rounded path.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class StateTriggerButton
    Inherits Button

    ''' <summary>
    ''' Read only while painting. Assigning it does not repaint, so the owner must invalidate the
    ''' button before a change shows.
    ''' </summary>
    Friend IsOn As Boolean

    Public Sub New()
        ' UserPaint together with AllPaintingInWmPaint hands all drawing to OnPaint. Double
        ' buffering stops the layered fills from flickering.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        TabStop = True
        Cursor = Cursors.Hand
        Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        ForeColor = Color.White
        BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim graphics = e.Graphics
        graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' The plate leaves 2 pixels at the top and left, 5 on the right and 7 below for the
        ' shadow. A 120 by 48 button gets a 113 by 39 plate at (2,2), and its shadow ends at y 46.
        Dim plate = New Rectangle(2, 2, Math.Max(1, Width - 7), Math.Max(1, Height - 9))
        Using shadowPath = RoundedRect(New Rectangle(plate.X, plate.Y + 5, plate.Width, plate.Height), 10)
            Using shadowBrush = New SolidBrush(If(Enabled,
                                                  Color.FromArgb(120, 3, 10, 24),
                                                  Color.FromArgb(75, 4, 9, 16)))
                graphics.FillPath(shadowBrush, shadowPath)
            End Using
        End Using

        Using platePath = RoundedRect(plate, 10)
            Dim top = If(Not Enabled, Color.FromArgb(78, 87, 103),
                       If(IsOn, Color.FromArgb(16, 208, 137), DashboardThemes.Surface))
            Dim bottom = If(Not Enabled, Color.FromArgb(49, 58, 75),
                          If(IsOn, Color.FromArgb(0, 81, 65), Color.FromArgb(3, 19, 38)))
            Using fill = New LinearGradientBrush(plate, top, bottom, 90.0F)
                graphics.FillPath(fill, platePath)
            End Using

            ' Outline and layered halo, green while the state is on.
            Using outline = New Pen(If(IsOn, Color.FromArgb(70, 255, 180), DashboardThemes.Secondary), 1.1F)
                graphics.DrawPath(outline, platePath)
            End Using
            ' Strokes of width 6, 4 and 2 at low alpha overlap, so the halo is brightest along the
            ' outline and fades outward.
            For ledWidth = 6 To 2 Step -2
                Using ledHalo = New Pen(Color.FromArgb(24, If(IsOn, Color.SpringGreen, DashboardThemes.Secondary)), ledWidth)
                    graphics.DrawPath(ledHalo, platePath)
                End Using
            Next
            ' The gloss covers the top third of the plate. It is inset 5 pixels at each side and 3
            ' from the top.
            Dim cap = New Rectangle(plate.X + 5, plate.Y + 3, Math.Max(1, plate.Width - 10), Math.Max(1, plate.Height \ 3))
            Using gloss = RoundedRect(cap, 6)
                Using glossBrush = New LinearGradientBrush(cap,
                                       Color.FromArgb(45, Color.White),
                                       Color.FromArgb(0, Color.White), 90.0F)
                    graphics.FillPath(glossBrush, gloss)
                End Using
            End Using
        End Using
        Dim state = If(IsOn, "ON", "OFF")
        ' Trimming the right and bottom edges pulls the label's centre towards the plate and away
        ' from the shadow margin.
        Dim textRectangle = New Rectangle(0, 0, Width - 3, Height - 5)
        TextRenderer.DrawText(
            graphics, state, Font, textRectangle,
            If(Enabled, Color.White, Color.FromArgb(184, 192, 205)),
            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(graphics, Rectangle.Inflate(plate, -8, -7))
    End Sub

    Private Shared Function RoundedRect(rectangle As Rectangle, radius As Integer) As GraphicsPath
        Dim path = New GraphicsPath()
        ' Clamping the diameter to the shorter side stops opposite arcs from overlapping; radius
        ' 10 on a plate 15 high gives diameter 15. The caller disposes the returned path.
        Dim diameter = Math.Min(radius * 2, Math.Min(rectangle.Width, rectangle.Height))
        path.AddArc(rectangle.X, rectangle.Y, diameter, diameter, 180, 90)
        path.AddArc(rectangle.Right - diameter, rectangle.Y, diameter, diameter, 270, 90)
        path.AddArc(rectangle.Right - diameter, rectangle.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rectangle.X, rectangle.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class
