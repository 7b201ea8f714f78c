Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Giao diện xanh #192D55 + Nền #F5F7FA + Xanh lá #28A764
''' </summary>
Public Enum AppTheme
    ''' <summary>
    ''' Light is 0, so it is also the enum's default value.
    ''' </summary>
    Light = 0  ' Sáng (chính) - Nền sáng, chữ tối
    Dark = 1   ' Tối (phụ) - Nền đen, chữ trắng
End Enum

Public Class ThemeManager

    ''' <summary>
    ''' Theme hiện tại - mặc định là Light (giao diện sáng chính)
    ''' </summary>
    Public Shared CurrentTheme As AppTheme = AppTheme.Light

    ''' <summary>
    ''' Sự kiện được kích hoạt khi người dùng thay đổi giao diện
    ''' Các form khác có thể đăng ký sự kiện này để tự động cập nhật theme
    ''' khi mở rộng hoặc nâng cấp sau này.
    ''' </summary>
    Public Shared Event ThemeChanged(ByVal theme As AppTheme)

    ''' <summary>
    ''' Màu chủ đạo - #192D55 (Xanh đậm)
    ''' </summary>
    Public Shared ReadOnly Property PrimaryColor As Color
        Get
            Return Color.FromArgb(25, 45, 85)
        End Get
    End Property

    ''' <summary>
    ''' Màu nhấn - #28A764 (Xanh lá)
    ''' </summary>
    Public Shared ReadOnly Property AccentColor As Color
        Get
            Return Color.FromArgb(40, 167, 100)
        End Get
    End Property

    ''' <summary>
    ''' Màu nền - phụ thuộc theme
    ''' </summary>
    Public Shared ReadOnly Property BackgroundColor As Color
        Get
            ' Any value other than Light takes the dark branch.
            If CurrentTheme = AppTheme.Light Then
                Return Color.FromArgb(245, 247, 250)  ' Nền xám nhạt
            Else
                Return Color.FromArgb(30, 35, 45)     ' Nền đen xám
            End If
        End Get
    End Property

    ''' <summary>
    ''' Màu chữ - phụ thuộc theme
    ''' </summary>
    Public Shared ReadOnly Property TextColor As Color
        Get
            If CurrentTheme = AppTheme.Light Then
                Return Color.FromArgb(35, 40, 50)  ' Chữ đen nhạt
            Else
                Return Color.White
            End If
        End Get
    End Property

    ''' <summary>
    ''' Áp dụng theme cho form
    ''' </summary>
    Public Shared Sub ApplyTheme(frm As Form)
        ' Form colours first, then every nested control; on frmMain the button pass runs last, so
        ' its colours override those set by ApplyControlTheme.
        frm.BackColor = BackgroundColor
        frm.ForeColor = TextColor

        For Each ctrl As Control In frm.Controls
            ApplyControlTheme(ctrl)
        Next

        ' Ordinal, case-sensitive match, so renaming the main form skips the button pass.
        If String.Equals(frm.Name, "frmMain", StringComparison.Ordinal) Then
            ApplyMainButtonTheme(frm)
        End If
    End Sub

    ''' <summary>
    ''' Recolours every Button under parent at any depth, forcing flat style with no border so the
    ''' hover and pressed colours show.
    ''' </summary>
    Private Shared Sub ApplyMainButtonTheme(parent As Control)
        Dim isDark As Boolean = (CurrentTheme = AppTheme.Dark)

        Dim leftBackColor As Color = If(isDark, Color.FromArgb(49, 90, 155), Color.FromArgb(242, 244, 247))
        Dim leftForeColor As Color = If(isDark, Color.White, Color.FromArgb(35, 43, 55))
        Dim leftHoverColor As Color = If(isDark, Color.FromArgb(62, 108, 178), Color.FromArgb(225, 232, 242))
        Dim leftPressedColor As Color = If(isDark, Color.FromArgb(38, 72, 125), Color.FromArgb(210, 220, 235))

        ' PrimaryColor, so these buttons look the same in both themes.
        Dim normalBackColor As Color = PrimaryColor
        Dim normalHoverColor As Color = Color.FromArgb(39, 65, 112)
        Dim normalPressedColor As Color = Color.FromArgb(16, 31, 61)

        For Each ctrl As Control In parent.Controls
            If TypeOf ctrl Is Button Then
                Dim btn As Button = CType(ctrl, Button)
                btn.UseVisualStyleBackColor = False
                btn.FlatStyle = FlatStyle.Flat
                btn.FlatAppearance.BorderSize = 0

                If String.Equals(btn.Name, "btnCloseFullScreen", StringComparison.Ordinal) Then
                    btn.BackColor = Color.Transparent
                    btn.ForeColor = Color.White
                    ' Alpha comes first: semi-transparent red, 180 on hover and 220 when pressed.
                    btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(180, 214, 69, 69)
                    btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(220, 214, 69, 69)
                ElseIf btn.Parent IsNot Nothing AndAlso String.Equals(btn.Parent.Name, "pnlSidebar", StringComparison.Ordinal) AndAlso Not String.Equals(btn.Name, "btnTheme", StringComparison.Ordinal) Then
                    ' Only the direct parent is checked; btnTheme falls through to the normal
                    ' colours.
                    btn.BackColor = leftBackColor
                    btn.ForeColor = leftForeColor
                    btn.FlatAppearance.MouseOverBackColor = leftHoverColor
                    btn.FlatAppearance.MouseDownBackColor = leftPressedColor
                Else
                    btn.BackColor = normalBackColor
                    btn.ForeColor = Color.White
                    btn.FlatAppearance.MouseOverBackColor = normalHoverColor
                    btn.FlatAppearance.MouseDownBackColor = normalPressedColor
                End If
            End If

            ' Recurse so buttons inside nested panels are reached.
            If ctrl.HasChildren Then
                ApplyMainButtonTheme(ctrl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Áp dụng theme cho controls
    ''' </summary>
    Private Shared Sub ApplyControlTheme(ctrl As Control)
        ' Header vẫn dùng màu xanh chủ đạo, không ảnh hưởng theme sáng/tối
        If ctrl.Name = "pnlHeader" Then
            ' This name test runs before the type tests, so pnlHeader never gets the panel
            ' colours.
            ctrl.BackColor = PrimaryColor
            ctrl.ForeColor = Color.White
            ' Invalidate then Update repaints the header at once instead of waiting for the
            ' message queue.
            ctrl.Invalidate()
            ctrl.Update()
        ElseIf TypeOf ctrl Is RoundedPanel Then
            ' Panel bo tròn: đặt chế độ tối và màu nền, sau đó vẽ lại
            Dim rp As RoundedPanel = CType(ctrl, RoundedPanel)
            rp.IsDarkMode = (CurrentTheme = AppTheme.Dark)
            If CurrentTheme = AppTheme.Light Then
                rp.BackColor = Color.White
            Else
                rp.BackColor = Color.FromArgb(35, 43, 60)
            End If
            rp.Invalidate()
        ElseIf TypeOf ctrl Is Panel Then
            ' Panel thông thường
            If ctrl.Name = "pnlIDCard" OrElse ctrl.Name = "pnlConnectCard" OrElse ctrl.Name = "pnlIDCardNew" OrElse ctrl.Name = "pnlConnectCardNew" Then
                ' Card - màu nền card
                If CurrentTheme = AppTheme.Light Then
                    ctrl.BackColor = Color.White
                Else
                    ' Same card colour as the dark RoundedPanel; change both together.
                    ctrl.BackColor = Color.FromArgb(35, 43, 60)
                End If
            Else
                ctrl.BackColor = BackgroundColor
            End If
        ElseIf TypeOf ctrl Is Label Then
            ctrl.BackColor = Color.Transparent
            ' lblConnectionStatus keeps its current ForeColor; only its background is cleared.
            If ctrl.Name <> "lblConnectionStatus" Then
                ' Only direct children of pnlHeader get white text; labels nested deeper get
                ' TextColor.
                If ctrl.Parent IsNot Nothing AndAlso ctrl.Parent.Name = "pnlHeader" Then
                    ctrl.ForeColor = Color.White
                Else
                    ctrl.ForeColor = TextColor
                End If
            End If
        ElseIf TypeOf ctrl Is Button Then
            If ctrl.Name = "btnCloseFullScreen" Then
                ctrl.BackColor = Color.Transparent
                ctrl.ForeColor = Color.White
                Dim b As Button = CType(ctrl, Button)
                b.FlatStyle = FlatStyle.Flat
                b.FlatAppearance.BorderSize = 0
                b.FlatAppearance.MouseOverBackColor = Color.FromArgb(180, 214, 69, 69)
                b.FlatAppearance.MouseDownBackColor = Color.FromArgb(220, 214, 69, 69)
            ElseIf ctrl.Name = "btnTheme" Then
                ctrl.BackColor = PrimaryColor
                ctrl.ForeColor = Color.White
            ElseIf ctrl.Parent IsNot Nothing AndAlso ctrl.Parent.Name = "pnlSidebar" Then
                ' Buttons matching no branch keep their colours here; on frmMain the later button
                ' pass recolours every button anyway.
                If CurrentTheme = AppTheme.Dark Then
                    ctrl.BackColor = Color.FromArgb(49, 90, 155)
                    ctrl.ForeColor = Color.White
                Else
                    ctrl.BackColor = Color.FromArgb(242, 244, 247)
                    ctrl.ForeColor = Color.FromArgb(35, 43, 55)
                End If
            End If
        End If

        ' Runs whatever branch matched, so children of the header and cards are themed too.
        For Each child As Control In ctrl.Controls
            ApplyControlTheme(child)
        Next
    End Sub

    ''' <summary>
    ''' Set theme, áp dụng cho form và phát sự kiện ThemeChanged
    ''' </summary>
    Public Shared Sub SetTheme(frm As Form, theme As AppTheme)
        ' Set first because every colour property reads CurrentTheme; the event fires only after
        ' the form is recoloured.
        CurrentTheme = theme
        ApplyTheme(frm)
        RaiseEvent ThemeChanged(theme)
    End Sub

End Class
