''' <summary>
''' A herb list form as the clinic program builds it: clsInv fills the grid with the herbs and this
''' location's stock, and the combo box with the locations. It prints what the form shows.
''' </summary>
Module Program

    Sub Main()
        Dim frm As New Form With {.Text = "Herbs", .Width = 600, .Height = 400}
        Dim cmb As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Dim grd As New DataGridView With {.Dock = DockStyle.Fill}
        frm.Controls.Add(grd)
        frm.Controls.Add(cmb)

        Dim inv As New DLL_Inventory.clsInv("en", 0)
        inv.refreshLocation(cmb)
        inv.refreshHerb(grd, "py")
        frm.Show()
        Application.DoEvents()

        For Each o As Object In cmb.Items
            Console.WriteLine("Location: " & CType(o, DataRowView)("location_name").ToString)
        Next
        For Each r As DataGridViewRow In grd.Rows.Cast(Of DataGridViewRow).Where(Function(x) Not x.IsNewRow)
            Console.WriteLine(r.Cells("herb_id").Value & vbTab & r.Cells("herb_name_en_py").Value & vbTab & r.Cells("herb_brand_en").Value & vbTab & "stock " & r.Cells("currentStk_herb_stk").Value)
        Next
        frm.Close()
    End Sub

End Module
