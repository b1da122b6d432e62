''' <summary>
''' The library as a consultation form calls it: a form with the acupoint detail grid of one
''' consultation. Usage: AcupointGrid.exe tc|sc|en consultation-no
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim acup As New DLL_Acupoint.clsAcupoint(args(0), 1)
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False}
        acup.AddAcupDetailColumns(grid, "1")
        grid.DataSource = acup.RefreshPatAcupDtl(args(1)).DataView
        Dim form As New Form With {.Text = "Acupoints of consultation " & args(1), .Width = 800, .Height = 300}
        form.Controls.Add(grid)
        Application.Run(form)
    End Sub

End Module
