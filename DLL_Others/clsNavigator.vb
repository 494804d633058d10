''' <summary>
''' The count sheet's pager. The grid's view numbers its rows 1..n in column ID; each page is
''' shown by adding "(ID >= a AND ID <= b)" to the view's RowFilter after its other conditions.
''' </summary>
Public Class clsNavigator

    Public Const PageSize As Integer = 20

    ''' <summary>
    ''' Puts one button per page of piRowCount rows into the panel and shows the first page.
    ''' </summary>
    Public Sub navigator(ByVal piRowCount As Integer, ByVal pgrd As DataGridView, ByVal ptlp As TableLayoutPanel)
        Dim dv As DataView = CType(pgrd.DataSource, DataView)
        ptlp.Controls.Clear()
        For iPage As Integer = 1 To CInt(Math.Ceiling(piRowCount / PageSize))
            Dim iFirst As Integer = (iPage - 1) * PageSize + 1
            Dim btn As New Button With {.Text = CStr(iPage), .AutoSize = True}
            AddHandler btn.Click, Sub() showPage(dv, iFirst)
            ptlp.Controls.Add(btn)
        Next
        showPage(dv, 1)
    End Sub

    Private Sub showPage(ByVal pdv As DataView, ByVal piFirst As Integer)
        ' A value last set through a bound view can still be pending (Mono keeps that row in
        ' edit); end it so that the filter sees the row's ID.
        For Each drv As DataRowView In pdv.Cast(Of DataRowView).Where(Function(r) r.IsEdit).ToList()
            drv.EndEdit()
        Next
        Dim sFilter As String = Regex.Replace(pdv.RowFilter, "( AND )?\(ID >= \d+ AND ID <= \d+\)$", "")
        pdv.RowFilter = If(sFilter = "", "", sFilter & " AND ") & "(ID >= " & piFirst & " AND ID <= " & (piFirst + PageSize - 1) & ")"
    End Sub

End Class
