''' <summary>
''' Gives every window the program's own icon, taken from the executable. Forms call it from Load
''' or their constructor, so a missing icon leaves the default one instead of throwing.
''' </summary>
Module AppBranding

    Private programIcon As Icon

    Public Sub ApplyFormIcon(form As Form)
        Try
            If programIcon Is Nothing Then programIcon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If programIcon IsNot Nothing Then form.Icon = programIcon
        Catch ex As Exception
        End Try
    End Sub

End Module
