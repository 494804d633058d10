''' <summary>
''' The stock take, through clsStkTake as the clinic program calls it, and its rules.
''' </summary>
Public Class clsStkTakeTests
    Inherits LoggedTest


    ''' <summary>
    ''' Each test starts from emptied tables holding three herbs; the last AddHerb argument is the
    ''' stock that later assertions read back as the current stock (50.00 for H001, 80 for H002, 0
    ''' for H003).
    ''' </summary>
    Public Sub New()
        Reset("herb", "current_stock", "herb_function", "stock_take", "stock_take_detail")
        Exec("INSERT INTO herb_function VALUES (1, '補益藥', '补益药', 'Tonic'), (2, '解表藥', '解表药', 'Exterior')")
        AddHerb("H001", "當歸", "農本方", 50)
        AddHerb("H002", "黃芪", "其他", 80)
        AddHerb("H003", "甘草", "農本方", 0)
        ' H001 and H003 get function 1 and H002 function 2, only H003 is given status 0, and each
        ' herb's English/pinyin name is set to its own id.
        Exec("UPDATE herb SET func_id = CASE herb_id WHEN 'H001' THEN 1 WHEN 'H002' THEN 2 ELSE 1 END, herb_status = IF(herb_id = 'H003', 0, 1), herb_name_en_py = herb_id")
    End Sub

    ''' <summary>
    ''' A grid on a form, as the clinic program has it (the form gives it its binding context).
    ''' </summary>
    Private Function Grid() As DataGridView
        ' With no blank entry row, every grid row matches a data row of the bound view.
        Dim grd As New DataGridView With {.AllowUserToAddRows = False}
        ' The grid gets its BindingContext from the form it sits on; the row colour check in the
        ' confirm test reads grd.Rows, which are built from the bound view.
        Dim frm As New Form
        frm.Controls.Add(grd)
        Return grd
    End Function

    ''' <summary>
    ''' A stock take with its list loaded and in grd a new count sheet (psID "") or the saved sheet psID.
    ''' </summary>
    Private Function Sheet(ByVal grd As DataGridView, Optional ByVal psID As String = "", Optional ByVal pbConfirm As Boolean = False, Optional ByVal psLang As String = "tc") As clsStkTake
        ' The list is loaded into a throwaway grid first, then StkTakeID and ConfirmMode are set
        ' before fetchStkTakeDtl fills grd, so the fetch sees the mode the confirm tests check.
        Dim tk As New clsStkTake(psLang, 0, "py")
        tk.refreshStkTake(Grid())
        tk.StkTakeID = psID
        tk.ConfirmMode = pbConfirm
        tk.fetchStkTakeDtl(psID, grd, "py")
        Return tk
    End Function

    ''' <summary>
    ''' Searches the grid's bound DataView, so a herb hidden by a filter or page is not found and
    ''' First throws.
    ''' </summary>
    Private Function Row(ByVal grd As DataGridView, ByVal psHerbID As String) As DataRowView
        Return CType(grd.DataSource, DataView).Cast(Of DataRowView).First(Function(r) CStr(r("herb_id")) = psHerbID)
    End Function

    ''' <summary>
    ''' Values come back as ToString text in the order asked, so a decimal read from the tables
    ''' shows as "47.50" while an imported count shows as "47.5".
    ''' </summary>
    Private Function Cells(ByVal grd As DataGridView, ByVal psHerbID As String, ByVal ParamArray psCols() As String) As String()
        Return psCols.Select(Function(c) Row(grd, psHerbID)(c).ToString).ToArray()
    End Function

    ''' <summary>
    ''' A spreadsheet as the import reads it: herb id in column 0, the count in column 5.
    ''' </summary>
    Private Function Excel(ByVal ParamArray pRows()() As String) As DataTable
        ' Six text columns c0 to c5; a pair such as {"H001", "47.5"} becomes H001, four blanks,
        ' 47.5.
        Dim dt As New DataTable
        For i As Integer = 0 To 5
            dt.Columns.Add("c" & i)
        Next
        For Each r As String() In pRows
            dt.Rows.Add(r(0), "", "", "", "", r(1))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' A new sheet with H001 counted at 47.5, saved as ST1 by Ann (status 2).
    ''' </summary>
    Private Function Saved() As clsStkTake
        ' The TextBox is editable, so its text ST1 becomes the id; SaveANewSheet_ThenUpdateIt
        ' shows a read-only box getting a generated 16-digit id instead.
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd)
        tk.fetchStkTakeDtl("", grd, "py", Excel({"H001", "47.5"}))
        Assert.True(tk.bInsertStkTake(New TextBox With {.Text = "ST1"}, "Ann's count", "2", "S1", "Ann", "安", "安", "Ann"))
        Return tk
    End Function

    ''' <summary>
    ''' Reads the view in its current order, so the result reflects filter, sort and paging.
    ''' </summary>
    Private Function Ids(ByVal dv As DataView, Optional ByVal psCol As String = "herb_id") As String()
        Return dv.Cast(Of DataRowView).Select(Function(r) CStr(r(psCol))).ToArray()
    End Function

    <Fact>
    Public Sub ListSelectFilterAndInfo()
        ' OTHER is at location 2 yet still listed; the list is expected newest date first.
        Exec("INSERT INTO stock_take (stkTake_id, stkTake_dt, invStatus_id, location_id, stkTake_remark) VALUES" &
             " ('ST1', '2026-05-01', 2, 1, 'first'), ('ST2', '2026-05-02', 8, 1, ''), ('OTHER', '2026-05-03', 2, 2, '')")
        Dim tk As New clsStkTake("en", 0, "py")
        Dim grd As DataGridView = Grid()
        tk.refreshStkTake(grd)
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal({"OTHER", "ST2", "ST1"}, Ids(dv, "stkTake_id"))
        ' dv(1) is ST2, whose status 8 is shown by its English name.
        Assert.Equal("Completed", dv(1)("invStatus_name_en"))
        Assert.Equal("first", tk.drSelectStkTake("ST1", dv)("stkTake_remark"))
        ' An unknown id gives back a row whose fields are DBNull, not Nothing.
        Assert.Equal(DBNull.Value, tk.drSelectStkTake("NONE", dv)("stkTake_id"))

        ' ST3 is added after the list was loaded; reloadStkTake refills the same view, so the dv
        ' captured earlier now counts 4.
        Exec("INSERT INTO stock_take (stkTake_id, stkTake_dt, location_id) VALUES ('ST3', '2026-05-04', 1)")
        tk.reloadStkTake()
        Assert.Equal(4, dv.Count)
        ' The surrounding spaces do not stop the match, and ST2 and ST3, also at location 1, drop
        ' out, so location is not what matches.
        tk.filterStkTake(" 1 ", dv)
        Assert.Equal({"ST1"}, Ids(dv, "stkTake_id"))
        Dim txtID As New TextBox, txtRemark As New TextBox
        tk.fetchStkTakeInfo("ST1", txtID, txtRemark)
        Assert.Equal({"ST1", "first"}, {txtID.Text, txtRemark.Text})
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub DetailViewShowsTheSavedLines()
        ' Saved writes ST1; a fresh instance then reads its lines back for display.
        Saved()
        Dim tk As New clsStkTake("tc", 0, "py")
        Dim grd As DataGridView = Grid()
        tk.refreshStkTakeDtl(grd, "ST1")
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal({"H001", "H002", "H003"}, Ids(dv))
        ' Difference = counted 47.50 minus recorded stock 50.00 = -2.50.
        Assert.Equal({"當歸", "50.00", "47.50", "-2.50", "瓶"}, Cells(grd, "H001", "stkTakeDtl_herb_name", "stkTakeDtl_current_stk", "stkTakeDtl_herb_qty", "stkTakeDtl_diff_qty", "stkTakeDtl_diff_unit"))
        ' An empty id leaves the grid unbound.
        tk.refreshStkTakeDtl(grd, "")
        Assert.Null(grd.DataSource)
    End Sub

    <Fact>
    Public Sub NewSheetImportSavedSheetAndConfirmMode()
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd)
        ' A new count sheet builds 40 columns, the last bound to bEqual.
        Assert.Equal(40, grd.Columns.Count)
        Assert.Equal("bEqual", grd.Columns(39).DataPropertyName)
        Assert.Equal({"H001", "H002", "H003"}, Ids(CType(grd.DataSource, DataView)))
        ' Before any count, the counted quantity defaults to the current stock and the confirm
        ' quantity is empty.
        Assert.Equal({"0", "1", "補益藥", "使用中", "50.00", "50.00", ""}, Cells(grd, "H001", "MODI", "bEqual", "func_name_tc", "herb_status_name", "REAL_stkTakeDtl_current_stk", "stkTakeDtl_herb_cal_qty", "stkTakeDtl_confirm_qty"))
        Assert.False(grd.Columns("stkTakeDtl_confirm_qty").Visible)

        ' Import sets H001's count to 47.5, diff 47.5 - 50 = -2.5, and copies the count into the
        ' confirm quantity.
        tk.fetchStkTakeDtl("", grd, "py", Excel({"H001", "47.5"}))
        Assert.Equal({"47.5", "-2.5", "47.5"}, Cells(grd, "H001", "stkTakeDtl_herb_cal_qty", "stkTakeDtl_diff_qty", "stkTakeDtl_confirm_qty"))
        Assert.True(tk.bInsertStkTake(New TextBox With {.Text = "ST1"}, "", "2", "S1", "Ann", "安", "安", "Ann"))

        ' Stock moved since the sheet was made: the confirm sheet shows that line yellow.
        Exec("UPDATE current_stock SET currentStk_herb_stk = 78 WHERE herb_id = 'H002' AND location_id = 1")
        ' A fresh grid is used so the confirm view's rows and styles come from its own fetch.
        grd = Grid()
        Sheet(grd, "ST1", pbConfirm:=True)
        ' H001, whose count differed from stock, loads with MODI 1 and its saved count as the
        ' confirm quantity.
        Assert.Equal({"1", "47.50", "-2.50"}, Cells(grd, "H001", "MODI", "stkTakeDtl_confirm_qty", "stkTakeDtl_diff_qty"))
        ' H002's stock is now 78 but the sheet recorded 80, so bEqual is 0; its diff stays 80 - 80
        ' = 0.00.
        Assert.Equal({"0", "78.00", "80.00", "0.00"}, Cells(grd, "H002", "bEqual", "REAL_stkTakeDtl_current_stk", "stkTakeDtl_confirm_qty", "stkTakeDtl_diff_qty"))
        ' Confirm mode shows the confirm column and locks the counted column.
        Assert.True(grd.Columns("stkTakeDtl_confirm_qty").Visible)
        Assert.True(grd.Columns("stkTakeDtl_herb_cal_qty").ReadOnly)
        ' Only the row with bEqual 0, H002, is painted light yellow.
        Dim yellow = grd.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow AndAlso r.DefaultCellStyle.BackColor = Drawing.Color.LightYellow)
        Assert.Equal({"H002"}, yellow.Select(Function(r) CStr(r.Cells("herb_id").Value)).ToArray())
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub Import_UnknownIdsReportedInOneMessage_KnownOnesStillCounted_AnEmptyCountSkipped()
        Dim grd As DataGridView = Grid()
        ' English language, so the import message is in English.
        Dim tk As clsStkTake = Sheet(grd, psLang:="en")
        Using boxes As New MsgBoxes
            ' X1 and X2 are unknown; H001's empty count is skipped, so it keeps its default 50;
            ' H002's 81 gives diff 81 - 80 = 1.
            tk.fetchStkTakeDtl("", grd, "py", Excel({"X1", "1"}, {"H001", ""}, {"H002", "81"}, {"X2", "2"}))
            ' All unknown ids come in one box, the first after the prefix and each followed by a
            ' newline.
            Assert.Equal({"No such Herb: X1" & vbNewLine & "X2" & vbNewLine}, boxes.Texts)
        End Using
        Assert.Equal(1D, CDec(Row(grd, "H002")("stkTakeDtl_diff_qty")))
        Assert.Equal(50D, CDec(Row(grd, "H001")("stkTakeDtl_herb_cal_qty")))
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub ChoiceListsFiltersSortPagerAndChecks()
        ' Adds 22 herbs P010 to P031 with the same brand as H001 and H003, each stocked at its
        ' number.
        For i As Integer = 10 To 31
            AddHerb("P0" & i, "藥" & i, "農本方", i)
        Next
        Exec("UPDATE herb SET herb_brand_en = IF(herb_brand_tc = '農本方', 'Nong''s', 'Other')")
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd, psLang:="en")
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Dim cmbBrand As New ComboBox, cmbFunc As New ComboBox, cmbSort As New ComboBox
        tk.refreshBrand(cmbBrand)
        ' The brand list puts All first, then the distinct English brand names.
        Assert.Equal({"All", "Nong's", "Other"}, cmbBrand.Items.Cast(Of String).ToArray())
        tk.refreshFunction(cmbFunc)
        Assert.Equal({"All", "補益藥", "解表藥"}, Ids(CType(cmbFunc.DataSource, DataView), "func_name"))
        tk.refreshSortOrder(cmbSort, grd)
        Assert.Contains("stkTakeDtl_herb_cal_qty", Ids(CType(cmbSort.DataSource, DataView), "sort_id"))

        ' Brand Nong's gives 24 herbs: P031 to P010, H003 and H001.
        tk.selectSetting(CStr(cmbBrand.Items(1)), "0", 0, 0, True)   ' 24 herbs: P031-P010, H003, H001
        ' False sorts descending, as the page order below shows.
        tk.sortSetting("herb_id", False)
        Dim tlp As New TableLayoutPanel
        ' 24 rows at 20 per page need two page buttons.
        tk.refreshNavigator(grd, tlp, tk.iStkTakeHerbRowCount(dv.RowFilter))
        Assert.Equal(2, tlp.Controls.Count)
        Assert.Equal(20, dv.Count)
        Assert.False(grd.Columns(0).Visible)
        ' The second page holds rows 21 to 24, and the ID column numbers rows by place in the
        ' whole filtered order, not within the page.
        CType(tlp.Controls(1), Button).PerformClick()
        Assert.Equal({"P011", "P010", "H003", "H001"}, Ids(dv))
        Assert.Equal({21, 22, 23, 24}, dv.Cast(Of DataRowView).Select(Function(r) CInt(r("ID"))).ToArray())
        ' The row count applies the filter but not the paging.
        Assert.Equal(24, tk.iStkTakeHerbRowCount(dv.RowFilter))

        ' The id is trimmed before lookup; bInvalidNumber gives True for 2.5 and False for -1.
        Assert.True(tk.bHerbExist(" H002 "))
        Assert.False(tk.bHerbExist("H009"))
        Assert.True(tk.bInvalidNumber("2.5"))
        Assert.False(tk.bInvalidNumber("-1"))
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub SelectSetting_FiltersByFunctionModifiedStatusAndStock_SortKeepsTheFilter()
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd)
        Dim dv As DataView = CType(grd.DataSource, DataView)
        ' Both the Chinese all entry and "All" leave brands unfiltered; the last argument True
        ' keeps H003, whose status is 0.
        tk.selectSetting("全部", "0", 0, 0, True)
        Assert.Equal(3, dv.Count)
        tk.selectSetting("All", "0", 0, 0, False)
        Assert.Equal({"H001", "H002"}, Ids(dv))
        ' Function id 1 keeps H001 and H003.
        tk.selectSetting("全部", "1", 0, 0, True)
        Assert.Equal({"H001", "H003"}, Ids(dv))
        ' The fourth argument 1 drops H003, which has no stock.
        tk.selectSetting("全部", "0", 0, 1, True)
        Assert.Equal({"H001", "H002"}, Ids(dv))

        Saved()
        tk = Sheet(grd, "ST1")
        dv = CType(grd.DataSource, DataView)
        ' On the saved sheet, 2 keeps the changed line H001 and 1 keeps the unchanged ones.
        tk.selectSetting("全部", "0", 2, 0, True)
        Assert.Equal({"H001"}, Ids(dv))
        tk.selectSetting("全部", "0", 1, 0, True)
        Assert.Equal({"H002", "H003"}, Ids(dv))
        ' Sorting keeps the filter that selectSetting set.
        tk.sortSetting("herb_id", False)
        Assert.Equal("MODI = 0", dv.RowFilter)
        Assert.Equal({"H003", "H002"}, Ids(dv))
    End Sub

    <Fact>
    Public Sub SaveANewSheet_ThenUpdateIt()
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd)
        tk.fetchStkTakeDtl("", grd, "py", Excel({"H001", "47.5"}))
        Dim txtID As New TextBox With {.ReadOnly = True}
        ' A read-only id box makes the save generate a 16-digit id.
        Assert.True(tk.bInsertStkTake(txtID, "Ann's count", "2", "S1", "Ann", "安", "安", "Ann"))
        Dim sID As String = CStr(Scalar("SELECT stkTake_id FROM stock_take"))
        Assert.Matches("^\d{16}$", sID)
        Assert.Equal("2 1 S1 安 Ann's count", Scalar("SELECT CONCAT_WS(' ', invStatus_id, location_id, stkTake_staff_id, stkTake_staff_name_tc, stkTake_remark) FROM stock_take"))
        ' Only the imported line, H001, stores a confirm quantity; the others save it as NULL.
        Assert.Equal("H001 50.00 47.50 47.50,H002 80.00 80.00 -,H003 0.00 0.00 -", Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', herb_id, stkTakeDtl_current_stk, stkTakeDtl_herb_qty, IFNULL(stkTakeDtl_confirm_qty, '-')) ORDER BY herb_id) FROM stock_take_detail"))

        tk = Sheet(grd, sID)
        ' Editing the bound row is what bUpdateStkTake writes back, so H002's count becomes 79.
        Row(grd, "H002")("stkTakeDtl_herb_cal_qty") = 79
        Assert.True(tk.bUpdateStkTake(sID, "recounted", "2", "S2", "文", "文", "Man"))
        Assert.Equal("2 S2 文 recounted", Scalar("SELECT CONCAT_WS(' ', invStatus_id, stkTake_staff_id, stkTake_staff_name_tc, stkTake_remark) FROM stock_take"))
        Assert.Equal(79D, CDec(Scalar("SELECT stkTakeDtl_herb_qty FROM stock_take_detail WHERE herb_id = 'H002'")))
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub Save_CompletedRefused_EmptySheetRefusedUnlessTempSave()
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd)
        ' A brand no herb has leaves the view empty, so a normal save is refused.
        tk.selectSetting("無此牌", "0", 0, 0, True)
        Using boxes As New MsgBoxes
            Assert.False(tk.bInsertStkTake(New TextBox With {.Text = "ST'1"}, "", "2", "S1", "Ann", "安", "安", "Ann"))
            Assert.Equal({"沒有藥物"}, boxes.Texts)
        End Using
        ' TempSaveMode saves anyway, and all three lines are stored, so the lines saved are not
        ' limited to the filtered view.
        tk.TempSaveMode = True
        Assert.True(tk.bInsertStkTake(New TextBox With {.Text = "ST'1"}, "", "2", "S1", "Ann", "安", "安", "Ann"))
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM stock_take_detail"))

        Exec("UPDATE stock_take SET invStatus_id = 8")
        ' An id with an apostrophe is saved and reloaded intact.
        tk = Sheet(grd, "ST'1", pbConfirm:=True)
        Using boxes As New MsgBoxes
            ' Status 8 in the table makes the update refused, and the remark stays as saved.
            Assert.False(tk.bUpdateStkTake("ST'1", "again", "8", "S3", "陳", "陈", "Chan"))
            Assert.Equal({"此盤點已經覆核完成, 不可修改"}, boxes.Texts)
        End Using
        Assert.Equal("", Scalar("SELECT stkTake_remark FROM stock_take"))
    End Sub

    <Fact>
    Public Sub VoidAStockTake()
        Dim tk As clsStkTake = Saved()
        Dim grd As DataGridView = Grid()
        tk.refreshStkTake(grd)
        Using boxes As New MsgBoxes
            ' Cancelling sets status 9 and refreshes the list, so the grid bound earlier shows the
            ' cancelled status name.
            tk.bCancelStkTake("ST1", "Ann")
            Assert.Equal({"取消完成"}, boxes.Texts)
        End Using
        Assert.Equal(9, CInt(Scalar("SELECT invStatus_id FROM stock_take")))
        Assert.Equal("已取消", CType(grd.DataSource, DataView)(0)("invStatus_name_tc"))
    End Sub

    <Fact>
    Public Sub ConfirmedVariancesPostedToThisLocationsStock()
        Saved()
        ' H002's stock falls to 78 after the count.
        Exec("UPDATE current_stock SET currentStk_herb_stk = 78 WHERE herb_id = 'H002' AND location_id = 1") ' 2 dispensed after the count
        Dim grd As DataGridView = Grid()
        Dim tk As clsStkTake = Sheet(grd, "ST1", pbConfirm:=True)
        Row(grd, "H002")("stkTakeDtl_confirm_qty") = 81
        Row(grd, "H002")("stkTakeDtl_diff_qty") = "1.0"
        ' Confirming with status 8 records the confirm staff and time but keeps the original staff
        ' S1 and name.
        Assert.True(tk.bUpdateStkTake("ST1", "", "8", "S3", "陳", "陈", "Chan"))
        Assert.Equal("8 S1 安 陳 Chan 1", Scalar("SELECT CONCAT_WS(' ', invStatus_id, stkTake_staff_id, stkTake_staff_name_tc, stkTake_confirm_staff_tc, stkTake_confirm_staff_en, stkTake_confirm_dt IS NOT NULL) FROM stock_take"))
        ' H002 ends at 78 + 1 = 79, not at the confirmed 81, so the diff is added to the present
        ' stock; location 2's H001 stays 0.
        Assert.True(tk.updateStock())
        Assert.Equal({47.5D, 79D, 0D, 0D}, {Stock("H001"), Stock("H002"), Stock("H003"), Stock("H001", 2)})
        Assert.Equal("", NewLog())
    End Sub

End Class
