Namespace Global.JK_Bibliotekax_4

    '-----------------------------------------------------------------------
    ' Formatka bazowa: pasek górny, pasek dolny ze statusem, panel opcji
    '-----------------------------------------------------------------------
    Public Class Form_Pusta
        Inherits Form

        ''' <summary>
        ''' Both strips dock to the form edges, and the bottom one holds TSL_Status, which springs
        ''' to fill the strip's free width.
        ''' </summary>
        Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Name = "SS_Gorny"}
        Public SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom, .Name = "SS_Dolny"}
        Public TSL_Status As New ToolStripStatusLabel With {.Spring = True, .Name = "TSL_Status"}
        Public _Form_Opcje As New Panel With {.Visible = False, .Size = New Size(10, 10), .Name = "_Form_Opcje"}

        Public Sub New()
            SS_Dolny.Items.Add(TSL_Status)
            ' The label is added to the bottom strip here, and the options panel joins the form's
            ' controls but stays hidden until made visible.
            Controls.AddRange({SS_Gorny, SS_Dolny, _Form_Opcje})
        End Sub

    End Class

End Namespace
