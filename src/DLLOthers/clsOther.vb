Public Class clsOther

    ''' <summary>
    ''' Adds one column bound to psDataPropertyName. Type 3 is a dropdown column holding
    ''' psItems; any other type is a text column. A width of 0 keeps the default width.
    ''' </summary>
    Public Sub addColumn(ByVal pdg As DataGridView, ByVal psHeader As String, ByVal psDataPropertyName As String, ByVal piWidth As Integer, ByVal piType As Integer, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean, ByVal piAutoSizeMode As DataGridViewAutoSizeColumnMode, ByVal psFormat As String, ByVal piAlignment As DataGridViewContentAlignment, ByVal psItems() As String)
        Dim col As DataGridViewColumn
        If piType = 3 Then
            Dim cbo As New DataGridViewComboBoxColumn
            If psItems IsNot Nothing Then cbo.Items.AddRange(psItems)
            col = cbo
        Else
            col = New DataGridViewTextBoxColumn
        End If
        col.Name = psDataPropertyName
        col.DataPropertyName = psDataPropertyName
        col.HeaderText = psHeader
        If piWidth > 0 Then col.Width = piWidth
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        col.AutoSizeMode = piAutoSizeMode
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = piAlignment
        pdg.Columns.Add(col)
    End Sub

End Class
