Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Progress (marquee) pokazywany na środku formatki
    '-----------------------------------------------------------------------
    Public Class JK_Progress
        Inherits ProgressBar

        ''' <summary>
        ''' With the marquee style the bar animates continuously, so no Value has to be updated
        ''' while work runs.
        ''' </summary>
        Public Sub New()
            Style = ProgressBarStyle.Marquee
            Size = New Size(300, 23)
        End Sub

    End Class

    Public Module Module_JK_Progres

        Public Sub JK_Progres_Pokaz_Center_Form(form As Form, progress As JK_Progress)
            form.Controls.Add(progress)
            ' The bar is centered in the client area with integer division, e.g. an 800x600 client
            ' gives (250, 288) for the 300x23 bar.
            progress.Location = New Point((form.ClientSize.Width - progress.Width) \ 2, (form.ClientSize.Height - progress.Height) \ 2)
            progress.Visible = True
            progress.BringToFront()
        End Sub

        Public Sub JK_Progres_Ukryj(progress As JK_Progress)
            ' Only Visible changes, and the bar stays among the form's controls.
            progress.Visible = False
        End Sub

    End Module

End Namespace
