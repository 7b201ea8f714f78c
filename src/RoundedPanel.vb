' Gives WinForms panels rounded corners and a border in two ways. RoundedPanelStyler attaches
' Resize and Paint handlers to an existing Panel: it clips the panel with a Region and strokes the
' border on each paint. RoundedPanel is a Panel subclass that rebuilds its clip region, fills its
' background and draws its border in OnPaint. Both trace a four-arc outline, cap the radius at
' half the shorter side, and inset the stroke by half its width so the pen stays inside the
' clipped shape.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public NotInheritable Class RoundedPanelStyler
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each call adds another Resize and Paint handler, and the lambdas capture the arguments given
    ''' here, so the radius, colour and thickness stay fixed for those handlers.
    ''' </summary>
    Public Shared Sub Apply(panel As Panel, cornerRadius As Integer, borderColor As Color, borderThickness As Integer)
        If panel Is Nothing Then Return

        ' Turns off the rectangular built-in border; the rounded one comes from DrawBorder.
        panel.BorderStyle = BorderStyle.None
        AddHandler panel.Resize, Sub()
                                     UpdateRegion(panel, cornerRadius)
                                     panel.Invalidate()
                                 End Sub
        AddHandler panel.Paint, Sub(sender, e)
                                    DrawBorder(panel, e.Graphics, cornerRadius, borderColor, borderThickness)
                                End Sub

        ' Applies the clip immediately, because a Resize may not happen before the panel is first
        ' shown.
        UpdateRegion(panel, cornerRadius)
        panel.Invalidate()
    End Sub

    Private Shared Sub UpdateRegion(panel As Panel, cornerRadius As Integer)
        ' A panel with no area, for example before layout, keeps its current region.
        If panel.Width <= 0 OrElse panel.Height <= 0 Then Return

        Using path As GraphicsPath = CreateRoundedPath(New Rectangle(0, 0, panel.Width, panel.Height), cornerRadius)
            ' The old Region is disposed only after the new one is assigned, so the panel is never
            ' left holding a disposed region.
            Dim previousRegion As Region = panel.Region
            panel.Region = New Region(path)
            If previousRegion IsNot Nothing Then previousRegion.Dispose()
        End Using
    End Sub

    Private Shared Sub DrawBorder(panel As Panel, graphics As Graphics, cornerRadius As Integer, borderColor As Color, borderThickness As Integer)
        If borderThickness <= 0 OrElse panel.Width <= 1 OrElse panel.Height <= 1 Then Return

        Dim inset As Single = borderThickness / 2.0F
        ' E.g. thickness 2 on a 100x50 panel gives inset 1 and a rectangle at (1,1) sized 97x47;
        ' the corner radius is then reduced by the same rounded-up inset.
        Dim borderBounds As New Rectangle(CInt(Math.Ceiling(inset)), CInt(Math.Ceiling(inset)), Math.Max(1, panel.Width - borderThickness - 1), Math.Max(1, panel.Height - borderThickness - 1))
        ' The Graphics object belongs to the paint event, so its smoothing mode is saved here and
        ' restored in Finally for any later paint code.
        Dim state As GraphicsState = graphics.Save()

        Try
            graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using path As GraphicsPath = CreateRoundedPath(borderBounds, Math.Max(1, cornerRadius - CInt(Math.Ceiling(inset))))
                Using pen As New Pen(borderColor, borderThickness)
                    pen.LineJoin = LineJoin.Round
                    graphics.DrawPath(pen, path)
                End Using
            End Using
        Finally
            graphics.Restore(state)
        End Try
    End Sub

    Private Shared Function CreateRoundedPath(bounds As Rectangle, cornerRadius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return path

        ' The radius is capped at half the shorter side, floored at 1, then doubled; e.g. radius
        ' 20 in a 30x100 rectangle gives Min(20, 15) = 15 and diameter 30, so the left and right
        ' arcs meet.
        Dim diameter As Integer = Math.Max(1, Math.Min(cornerRadius, Math.Min(bounds.Width, bounds.Height) \ 2)) * 2
        path.AddArc(bounds.Left, bounds.Top, diameter, diameter, 180, 90)
        path.AddArc(bounds.Right - diameter, bounds.Top, diameter, diameter, 270, 90)
        path.AddArc(bounds.Right - diameter, bounds.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(bounds.Left, bounds.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class

Public Class RoundedPanel
    Inherits Panel

    ''' <summary>
    ''' These are plain auto-properties, so changing one does not repaint the control by itself.
    ''' </summary>
    Public Property CornerRadius As Integer = 20
    Public Property BorderColor As Color = Color.FromArgb(217, 224, 234)
    Public Property BorderThickness As Integer = 2
    Public Property IsDarkMode As Boolean = False


    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = PixelOffsetMode.Default
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality

        Dim borderWidth As Single = BorderThickness
        Dim halfBorderWidth As Single = borderWidth / 2.0F

        ' Full control area for regions/background.
        Dim outerRect As RectangleF = New RectangleF(0, 0, Width - 1, Height - 1)
        ' Keep the stroke fully inside the control so edges stay crisp.
        Dim borderRect As RectangleF = New RectangleF(halfBorderWidth, halfBorderWidth, Width - borderWidth - 1, Height - borderWidth - 1)

        ' Caps the radius by half the shorter side of the outer rectangle; e.g. a 30x200 panel
        ' with CornerRadius 20 has outerRect 29 wide, so maxRadius is 14.5.
        Dim maxRadius As Single = Math.Min(CornerRadius, Math.Min(outerRect.Width, outerRect.Height) / 2.0F)
        ' The border uses a radius smaller by half the stroke so that it runs parallel to the
        ' outer curve, with a floor of 1.
        Dim borderRadius As Single = Math.Max(1.0F, maxRadius - halfBorderWidth)

        Using path As New GraphicsPath()
            Dim diameter As Single = maxRadius * 2

            path.AddArc(outerRect.X, outerRect.Y, diameter, diameter, 180, 90) ' Top left
            path.AddArc(outerRect.Right - diameter, outerRect.Y, diameter, diameter, 270, 90) ' Top right
            path.AddArc(outerRect.Right - diameter, outerRect.Bottom - diameter, diameter, diameter, 0, 90) ' Bottom right
            path.AddArc(outerRect.X, outerRect.Bottom - diameter, diameter, diameter, 90, 90) ' Bottom left
            path.CloseFigure()

            ' Reassigning Region on every paint keeps the clip matched to the current size without
            ' needing a Resize handler.
            Me.Region = New Region(path)

            ' Fill the background
            Using backgroundBrush As New SolidBrush(Me.BackColor)
                ' Only the inside of the rounded path is filled; everything outside it is already
                ' clipped by the Region.
                e.Graphics.FillPath(backgroundBrush, path)
            End Using

            ' Draw the border
            If BorderThickness > 0 Then
                Using borderPath As New GraphicsPath()
                    Dim borderDiameter As Single = borderRadius * 2

                    borderPath.AddArc(borderRect.X, borderRect.Y, borderDiameter, borderDiameter, 180, 90) ' Top left
                    borderPath.AddArc(borderRect.Right - borderDiameter, borderRect.Y, borderDiameter, borderDiameter, 270, 90) ' Top right
                    borderPath.AddArc(borderRect.Right - borderDiameter, borderRect.Bottom - borderDiameter, borderDiameter, borderDiameter, 0, 90) ' Bottom right
                    borderPath.AddArc(borderRect.X, borderRect.Bottom - borderDiameter, borderDiameter, borderDiameter, 90, 90) ' Bottom left
                    borderPath.CloseFigure()

                    Using borderPen As New Pen(BorderColor, borderWidth)
                        borderPen.Alignment = PenAlignment.Center
                        borderPen.LineJoin = LineJoin.Round
                        e.Graphics.DrawPath(borderPen, borderPath)
                    End Using
                End Using
            End If
        End Using
    End Sub

End Class
