''' <summary>
''' Centres a progress bar in the form's client area, brings it to the front and repaints it at
''' once; JK_Progres_Ukryj hides it again.
''' </summary>
Public Module module_jk_progres
    Public Sub JK_Progres_Pokaz_Center_Form(forma As Form, progres As ProgressBar)
        progres.Location = New Point((forma.ClientSize.Width - progres.Width) \ 2, (forma.ClientSize.Height - progres.Height) \ 2)
        progres.BringToFront()
        progres.Show()
        progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(progres As ProgressBar)
        progres.Hide()
    End Sub
End Module
