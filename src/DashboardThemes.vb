''' <summary>
''' Dashboard colours and panel detail for the theme tier: 0 is the free theme, 1 to 3 the
''' subscription tiers. MainForm sets Tier and repaints.
''' </summary>
Friend Module DashboardThemes
    ' Surface, Accent and Secondary for each tier.
    Private ReadOnly Palettes As Color()() = {
        New Color() {Color.FromArgb(10, 34, 56), Color.FromArgb(0, 150, 200), Color.FromArgb(60, 110, 150)},
        New Color() {Color.FromArgb(12, 40, 48), Color.FromArgb(0, 200, 170), Color.FromArgb(70, 160, 150)},
        New Color() {Color.FromArgb(30, 22, 56), Color.FromArgb(150, 110, 255), Color.FromArgb(110, 90, 190)},
        New Color() {Color.FromArgb(44, 30, 12), Color.FromArgb(255, 190, 60), Color.FromArgb(200, 150, 70)}}

    Public Property Tier As Integer

    Public ReadOnly Property Surface As Color
        Get
            Return Palettes(Tier)(0)
        End Get
    End Property

    Public ReadOnly Property Accent As Color
        Get
            Return Palettes(Tier)(1)
        End Get
    End Property

    Public ReadOnly Property Secondary As Color
        Get
            Return Palettes(Tier)(2)
        End Get
    End Property

    ''' <summary>
    ''' Faint corner strokes at the top right, one more for each tier.
    ''' </summary>
    Public Sub DrawDetail(graphics As Graphics, bounds As Rectangle)
        Using pen As New Pen(Color.FromArgb(60, Accent), 1.0F)
            For i = 0 To Tier
                Dim offset = 18 + i * 8
                graphics.DrawLine(pen, bounds.Right - offset, bounds.Top + 4, bounds.Right - 4, bounds.Top + offset)
            Next
        End Using
    End Sub
End Module
