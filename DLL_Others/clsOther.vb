''' <summary>
''' Grid helpers shared by the inventory classes.
''' </summary>
Public Class clsOther

    ''' <summary>
    ''' Adds a text column bound to psDataProperty, or updates the column the grid already has for
    ''' it in place, so that a refresh keeps the column positions. A width below the grid's minimum
    ''' (hidden columns come with 0) leaves the width as it is.
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psHeader As String, ByVal psDataProperty As String, ByVal piWidth As Integer,
                         Optional ByVal piDividerWidth As Integer = 0, Optional ByVal pbVisible As Boolean = True, Optional ByVal pbReadOnly As Boolean = True,
                         Optional ByVal piSortMode As DataGridViewColumnSortMode = DataGridViewColumnSortMode.Automatic, Optional ByVal psFormat As String = Nothing,
                         Optional ByVal piAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft, Optional ByVal pNullValue As Object = Nothing)

        Dim col As DataGridViewColumn
        If pgrd.Columns.Contains(psDataProperty) Then
            col = pgrd.Columns(psDataProperty)
        Else
            col = New DataGridViewTextBoxColumn
            col.Name = psDataProperty
            col.DataPropertyName = psDataProperty
            pgrd.AutoGenerateColumns = False
            pgrd.Columns.Add(col)
        End If

        col.HeaderText = psHeader
        If piWidth >= col.MinimumWidth Then col.Width = piWidth
        col.DividerWidth = piDividerWidth
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        col.SortMode = piSortMode
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = piAlignment
        col.DefaultCellStyle.NullValue = pNullValue

    End Sub

End Class
