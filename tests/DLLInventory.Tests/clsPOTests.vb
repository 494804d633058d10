''' <summary>
''' The purchase-order jobs, through clsPO as the clinic program calls it.
''' </summary>
Public Class clsPOTests
    Inherits LoggedTest

    ''' <summary>
    ''' This is the herb list Add draws from. It is refreshed in the constructor after the costs are
    ''' written, so the rows from drAddHerb carry those costs.
    ''' </summary>
    Private ReadOnly mInv As New clsInv("tc", 0)

    Public Sub New()
        Reset("purchase_order", "purchase_order_detail", "stock_in", "stock_in_detail", "herb", "current_stock")
        ' H001 is short and gets a stock-level suggestion of 7. H002 is above its minimum and gets
        ' 1. H003 has the other brand. H004 has type 0, weight 10 and no stock, for the usage
        ' modes.
        AddHerb("H001", "當歸", "農本方", 3, pdWeight:=4, pdMinStk:=10)   ' below its minimum: (30 - 3) / 4 = 6.75, ordered 7
        AddHerb("H002", "黃芪", "農本方", 80, pdMinStk:=10)
        AddHerb("H003", "甘草", "其他", 5)
        AddHerb("H004", "白朮", "農本方", 0, pdWeight:=10, piType:=0)
        ' H001 costs 12.5 and the rest 2.5, so 7 of H001 and 1 of H002 come to 87.5 + 2.5 = 90.
        Exec("UPDATE herb SET herb_cost = IF(herb_id = 'H001', 12.5, 2.5)")
        mInv.refreshHerb(New DataGridView, "py")
    End Sub

    ''' <summary>
    ''' An order of location 1 made by 陳大文: H001 7 ordered and confirmed, H002 2 ordered, 0 confirmed.
    ''' </summary>
    Private Sub SavedPO(ByVal psID As String, Optional ByVal piStatus As Integer = 2)
        ' The stored total of 92.5 is 7 × 12.5 + 2 × 2.5 for the two lines below. The date is
        ' fixed so that a later update can be checked for keeping it.
        Exec("INSERT INTO purchase_order (po_id, po_dt, invStatus_id, location_id, po_staff_id, po_staff_name_tc, po_staff_name_en, po_remark, po_total_cost)" &
             " VALUES (@p0, '2026-05-04 10:00', @p1, 1, 'S1', '陳大文', 'Chan', '月結', 92.5)", psID, piStatus)
        Exec("INSERT INTO purchase_order_detail (po_id, herb_id, poDtl_herb_name_tc, poDtl_herb_brand_tc, poDtl_herb_qty, poDtl_confirm_qty, poDtl_herb_unit_tc, poDtl_cost, poDtl_sub_cost)" &
             " VALUES (@p0, 'H001', '當歸', '農本方', 7, 7, '瓶', 12.5, 87.5), (@p0, 'H002', '黃芪', '農本方', 2, 0, '瓶', 2.5, 5)", psID)
    End Sub

    ''' <summary>
    ''' The order form: the list loaded, the lines of psID (or none) in the edit grid, whose view is pdv.
    ''' </summary>
    Private Function Opened(ByRef pdv As DataView, Optional ByVal psID As String = "", Optional ByVal pbConfirm As Boolean = False,
                            Optional ByVal pgrd As DataGridView = Nothing) As clsPO
        ' ConfirmMode and POID are set before the list and lines are fetched, and an empty ID
        ' gives an empty edit grid for a new order. A caller can pass its own grid to check the
        ' column layout.
        Dim po As New clsPO("tc", 0) With {.ConfirmMode = pbConfirm, .POID = psID}
        If pgrd Is Nothing Then pgrd = New DataGridView
        po.refreshPO(New DataGridView)
        po.fetchPODtl(psID, pgrd, "py")
        pdv = CType(pgrd.DataSource, DataView)
        Return po
    End Function

    ''' <summary>
    ''' Adds the herb as the form does: the herb list's row, by stock level (mode 0) unless a usage table is given.
    ''' </summary>
    Private Sub Add(ByVal po As clsPO, ByVal pdv As DataView, ByVal psHerbID As String, Optional ByVal piMode As Integer = 0,
                    Optional ByVal pdtUsage As DataTable = Nothing)
        ' The inv_suggest_qty_ settings are read again on each call, so a settings change within a
        ' test takes effect on the next Add.
        po.addHerb(mInv.drAddHerb(psHerbID), pdv, piMode, pdtUsage, (New DLL_Connection.clsDB("SELECT * FROM general_setting WHERE genSet_name LIKE 'inv_suggest_qty_%'")).DataTable)
    End Sub

    ''' <summary>
    ''' Each line of the order as herb:ordered/confirmed:sub-cost.
    ''' </summary>
    Private Function Lines(ByVal psID As String) As String
        ' Multiplying by 1e0 turns the decimals into doubles, so 7.00 prints as 7 and 87.50 as
        ' 87.5. Lines are ordered by herb_id.
        Return CStr(Scalar("SELECT GROUP_CONCAT(CONCAT(herb_id, ':', poDtl_herb_qty * 1e0, '/', poDtl_confirm_qty * 1e0, ':', poDtl_sub_cost * 1e0) ORDER BY herb_id SEPARATOR ' ')" &
                           " FROM purchase_order_detail WHERE po_id = @p0", psID))
    End Function

    Private Function Shown(ByVal pdv As DataView) As String()
        Return pdv.Cast(Of DataRowView).Select(Function(r) CStr(r("herb_id")) & ":" & CDec(r("poDtl_herb_qty")).ToString("0.#") & "/" & CDec(r("poDtl_confirm_qty")).ToString("0.#")).ToArray()
    End Function

    ''' <summary>
    ''' Built with "en", refreshPO lists the orders with English headers and leaves out a location
    ''' column. drSelectPO finds a row in the view by ID and gives a row of DBNull for an unknown
    ''' one.
    ''' </summary>
    <Fact>
    Public Sub ListFilterSelectAndInfo_AndTheAdminToolLayout()
        SavedPO("P'1")
        SavedPO("P2", 3)
        Dim po As New clsPO("en", 0)
        Dim grd As New DataGridView
        po.refreshPO(grd)
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal(2, dv.Count)
        Assert.Equal("Created By", grd.Columns("po_staff_name_en").HeaderText)
        Assert.False(grd.Columns.Contains("location_name"))
        Assert.Equal("Pending", po.drSelectPO("P'1", dv)("invStatus_name_en"))
        Assert.Equal("Confirmed", po.drSelectPO("P2", dv)("invStatus_name_en"))
        Assert.Equal(92.5D, CDec(po.drSelectPO("P2", dv)("po_total_cost")))
        Assert.Equal(DBNull.Value, po.drSelectPO("NONE", dv)("po_id"))

        SavedPO("P3")
        ' reloadPO refills the view already bound to the grid, so dv sees the third order without
        ' a rebind.
        po.reloadPO()
        Assert.Equal(3, dv.Count)
        ' A single quote in the filter text is matched literally, which leaves only P'1. An empty
        ' filter brings all rows back.
        po.filterPO("'", dv)
        Assert.Equal(1, dv.Count)
        po.filterPO("", dv)
        Assert.Equal(3, dv.Count)

        Dim txtID As New TextBox, txtRemark As New TextBox
        po.fetchPOInfo("P'1", txtID, txtRemark)
        Assert.Equal({"P'1", "月結"}, {txtID.Text, txtRemark.Text})

        ' The admin layout adds a location column but binds no data. The location name is already
        ' present in the rows of the ordinary list.
        Dim admin As New DataGridView
        po.refreshPO(admin, True)
        Assert.Equal("Location", admin.Columns("location_name").HeaderText)
        Assert.Null(admin.DataSource)
        Assert.Equal("總店", po.drSelectPO("P2", dv)("location_name"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' Given an ID, refreshPODtl binds that order's lines. The sub-cost format shows one decimal
    ''' and then a literal 0, so 87.5 reads 87.50.
    ''' </summary>
    <Fact>
    Public Sub DetailViewShowsTheLinesOrNoneWithoutAnID()
        SavedPO("P'1")
        Dim po As New clsPO("tc", 0)
        Dim grd As New DataGridView
        po.refreshPODtl(grd, "P'1", "py")
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal({"H001:7/7", "H002:2/0"}, Shown(dv))
        Assert.Equal("訂購", grd.Columns("poDtl_herb_qty").HeaderText)
        Assert.Equal("0.0\0", grd.Columns("poDtl_sub_cost").DefaultCellStyle.Format)

        grd.Columns("herb_id").Width = 150
        ' An empty ID unbinds the grid but keeps its 22 columns and their widths.
        po.refreshPODtl(grd, "", "py")
        Assert.Null(grd.DataSource)
        Assert.Equal(22, grd.Columns.Count)
        Assert.Equal(150, grd.Columns("herb_id").Width)
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' A new order outside confirm mode hides the confirmed column. Each added line starts with its
    ''' confirmed quantity equal to the suggestion, and takes its current stock, unit and cost from
    ''' the herb row.
    ''' </summary>
    <Fact>
    Public Sub EditLines_SuggestsFromStockLevels_RefusesASecondBrandADuplicateAndNoHerb()
        Dim dv As DataView = Nothing
        Dim grd As New DataGridView
        Dim po As clsPO = Opened(dv, "", False, grd)
        Assert.False(grd.Columns("poDtl_confirm_qty").Visible)
        Add(po, dv, "H001")
        Add(po, dv, "H002")
        Assert.Equal({"H001:7/7", "H002:1/1"}, Shown(dv))
        With dv(0)
            Assert.Equal({"當歸", "瓶", "3.00", "7.0", "12.50", "87.50"},
                         {.Item("poDtl_herb_name_tc"), .Item("poDtl_herb_unit_tc"), CDec(.Item("poDtl_current_stk")).ToString("0.00"), CDec(.Item("poDtl_suggest_stk")).ToString("0.0"),
                          CDec(.Item("poDtl_cost")).ToString("0.00"), CDec(.Item("poDtl_sub_cost")).ToString("0.00")})
        End With
        ' dblCalculateTotal sums poDtl_sub_cost: 87.5 + 2.5 = 90.
        Assert.Equal(90.0, po.dblCalculateTotal(dv.Table))

        Using boxes As New MsgBoxes
            ' An order keeps to the brand of its lines, so H003 is refused. A herb already on the
            ' order is refused, and so is an unknown ID, for which drAddHerb gives Nothing. The
            ' duplicate check also holds in usage mode.
            Add(po, dv, "H003")
            Add(po, dv, "H001")
            Add(po, dv, "NONE")
            Add(po, dv, "H001", 1, New DataTable)
            Assert.Equal({"不可加入其他品牌藥物", "不可重複加入藥物", "找不到藥物", "不可重複加入藥物"}, boxes.Texts)
        End Using
        Assert.Equal(2, dv.Count)

        ' removeHerb takes the index of the row in the view.
        po.removeHerb(0)
        Assert.Equal({"H002:1/1"}, Shown(dv))

        ' Reopened in confirm mode on the same grid, the confirmed column shows and the ordered
        ' column is locked.
        Opened(dv, "", True, grd)
        Assert.True(grd.Columns("poDtl_confirm_qty").Visible)
        Assert.True(grd.Columns("poDtl_herb_qty").ReadOnly)
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' A usage table as the form hands it on: a herb's usage with its type, weight and stock.
    ''' </summary>
    Private Function Usage(ByVal ParamArray pRows()() As Object) As DataTable
        ' The column names are those addHerb reads for modes 1 and 2. In mode 2, herb_type picks
        ' the granule (1) or herbal (0) settings.
        Dim dt As New DataTable
        dt.Columns.Add("herb_id")
        For Each s As String In {"herb_type", "herb_weight", "presDtl_qty", "currentStk_herb_stk"}
            dt.Columns.Add(s, GetType(Double))
        Next
        For Each r As Object() In pRows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub SuggestionsFromUsage_Mode1UsageLessStock_Mode2MonthlyUsageInWeightsPlusAdditionLessStock()
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv)
        ' Mode 1: 17.2 - 3 in stock = 14.2, up to 15; 50 - 80 is below zero; no usage row gives 0.
        Dim dt As DataTable = Usage({"H001", 1, 4, 17.2, 3}, {"H002", 1, 1, 50, 80})
        ' Each herb is added in mode 1 against the same table, in which H004 has no row.
        For Each s As String In {"H001", "H002", "H004"}
            Add(po, dv, s, 1, dt)
        Next
        Assert.Equal({"H001:15/15", "H002:0/0", "H004:0/0"}, Shown(dv))
        Assert.Equal("187.50", CDec(dv(0)("poDtl_sub_cost")).ToString("0.00"))
        ' A loaded order whose lines are all removed takes a herb again.
        SavedPO("P1")
        po = Opened(dv, "P1")
        ' Each removal shifts the next row to index 0, so removing index 0 twice clears both
        ' loaded lines.
        po.removeHerb(0) : po.removeHerb(0)
        Add(po, dv, "H001", 1, dt)
        Assert.Equal({"H001:15/15"}, Shown(dv))

        ' Mode 2, from the usage row's stock and weight and the settings of the herb's type:
        ' granule H001: 320 / 3 / 10 = 10.67 -> 10.5, + 2, - 45 / 10 = 4.5 -> 8;
        ' herbal H004: 100 / 2 / 4 = 12.5, + 1, - 10 / 4 = 2.5 -> 11; H002: 3 - 80 below zero gives 0.
        Exec("UPDATE general_setting SET genSet_val = CASE genSet_name WHEN 'inv_suggest_qty_granule_avg_month' THEN '3'" &
             " WHEN 'inv_suggest_qty_herbal_avg_month' THEN '2' WHEN 'inv_suggest_qty_granule_avg_addition' THEN '2'" &
             " WHEN 'inv_suggest_qty_herbal_avg_addition' THEN '1' ELSE genSet_val END")
        ' A fresh form drops the mode 1 lines, and the changed settings are read by the next Add.
        po = Opened(dv)
        dt = Usage({"H001", 1, 10, 320, 45}, {"H004", 0, 4, 100, 10}, {"H002", 1, 1, 3, 80})
        For Each s As String In {"H001", "H004", "H002"}
            Add(po, dv, s, 2, dt)
        Next
        Assert.Equal({"H001:8/8", "H004:11/11", "H002:0/0"}, Shown(dv))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' A read-only ID box makes bInsertPO generate a 16-digit ID. A typed ID is trimmed, so " PO'1
    ''' " is saved as PO'1. The quoted remark, the staff names in three scripts and the total as
    ''' 90.00 are stored as given.
    ''' </summary>
    <Fact>
    Public Sub SaveNew_WithAGeneratedOrATypedID()
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv)
        Add(po, dv, "H001")
        Add(po, dv, "H002")
        Using boxes As New MsgBoxes
            Assert.True(po.bInsertPO(New TextBox With {.ReadOnly = True}, "急'單", po.dblCalculateTotal(dv.Table).ToString, "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Empty(boxes.Texts)
        End Using
        Dim id As String = CStr(Scalar("SELECT po_id FROM purchase_order"))
        Assert.Matches("^\d{16}$", id)
        Assert.Equal("2|1|S01|陳|陈|Chan|急'單|90.00", Scalar("SELECT CONCAT_WS('|', invStatus_id, location_id, po_staff_id, po_staff_name_tc, po_staff_name_sc, po_staff_name_en, po_remark, po_total_cost) FROM purchase_order"))
        Assert.Equal("H001:7/7:87.5 H002:1/1:2.5", Lines(id))

        po = Opened(dv)
        Add(po, dv, "H003")
        Using New MsgBoxes
            Assert.True(po.bInsertPO(New TextBox With {.Text = " PO'1 "}, "", "2.5", "2", "S01", "staff", "陳", "陈", "Chan"))
        End Using
        Assert.Equal("H003:1/1:2.5", Lines("PO'1"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' With status 2, an update rewrites the lines: H001 is changed, H002 removed and H004 added at
    ''' 1 × 2.5. The total becomes 9 × 12.5 + 2.5 = 115, but the order keeps its creator and date
    ''' and the confirm staff stays empty.
    ''' </summary>
    <Fact>
    Public Sub AnUpdateWritesAddedChangedAndRemovedLines_KeepingThePendingOrdersCreator()
        SavedPO("P'1")
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv, "P'1")
        dv(0)("poDtl_herb_qty") = 9 : dv(0)("poDtl_sub_cost") = 112.5
        po.removeHerb(1)
        Add(po, dv, "H004")
        Using boxes As New MsgBoxes
            Assert.True(po.bUpdatePO("P'1", "改", po.dblCalculateTotal(dv.ToTable).ToString, "2", "S02", "staff2", "李", "李", "Lee"))
            Assert.Empty(boxes.Texts)
        End Using
        Assert.Equal("H001:9/7:112.5 H004:1/1:2.5", Lines("P'1"))
        Assert.Equal("S1|陳大文|2026-05-04 10:00:00|改|115.00|", Scalar("SELECT CONCAT_WS('|', po_staff_id, po_staff_name_tc, po_dt, po_remark, po_total_cost, po_confirm_staff_tc) FROM purchase_order"))

        ' Confirming (status 3) records the confirming staff.
        po = Opened(dv, "P'1", True)
        ' In confirm mode the lines are H001 and then H004, and only H004's confirmed quantity
        ' changes. With status 3, the staff passed replace the creator fields and are also stored
        ' as the confirming staff, and a confirm date is set.
        dv(1)("poDtl_confirm_qty") = 3
        Using New MsgBoxes
            Assert.True(po.bUpdatePO("P'1", "改", "115", "3", "S03", "staff3", "張", "张", "Cheung"))
        End Using
        Assert.Equal("H001:9/7:112.5 H004:1/3:2.5", Lines("P'1"))
        Assert.Equal("3|S03|張|Cheung", Scalar("SELECT CONCAT_WS('|', invStatus_id, po_staff_id, po_staff_name_tc, po_confirm_staff_en) FROM purchase_order WHERE po_confirm_dt IS NOT NULL"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' bCancelPO sets status 9, shows one message and reloads the bound list, which then reads
    ''' Voided.
    ''' </summary>
    <Fact>
    Public Sub VoidSetsStatus9AndReloadsTheList()
        SavedPO("P'1")
        Dim po As New clsPO("en", 0)
        Dim grd As New DataGridView
        po.refreshPO(grd)
        Using boxes As New MsgBoxes
            po.bCancelPO("P'1", "staff")
            Assert.Equal({"Seleted Item has voided"}, boxes.Texts)
        End Using
        Assert.Equal(9, CInt(Scalar("SELECT invStatus_id FROM purchase_order")))
        Assert.Equal("Voided", CType(grd.DataSource, DataView)(0)("invStatus_name_en"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' bInsertStkIn copies the loaded order into a new stock-in with status 2 for the given staff.
    ''' H001 is written with 7 as its order quantity, 0 as its stock-in quantity, and the order's
    ''' unit and cost.
    ''' </summary>
    <Fact>
    Public Sub TheConfirmedLinesBecomeAStockInOfTheOrder()
        SavedPO("P'1", 3)
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv, "P'1", True)
        Using boxes As New MsgBoxes
            po.bInsertStkIn("S01", "staff", "陳", "陈", "Chan")
            Assert.Empty(boxes.Texts)
        End Using
        Dim id As String = CStr(Scalar("SELECT stkIn_id FROM stock_in WHERE po_id = 'P''1' AND invStatus_id = 2 AND stkIn_staff_name_en = 'Chan'"))
        ' H002 has nothing confirmed.
        Assert.Equal("H001 當歸 7.00 0.00 瓶 12.50", Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', herb_id, stkInDtl_herb_name_tc, stkInDtl_po_qty, stkInDtl_herb_qty," &
                                                         " stkInDtl_po_unit_tc, stkInDtl_cost)) FROM stock_in_detail WHERE stkIn_id = @p0", id))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' A herb added in confirm mode gets 0 ordered and 1 confirmed. removeHerb refuses a line
    ''' loaded with the order, showing a message, and drops the added one.
    ''' </summary>
    <Fact>
    Public Sub InConfirmModeOnlyLinesAddedSinceLoadingAreRemoved_AndTheyCarryNoOrderedQuantity()
        SavedPO("P'1")
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv, "P'1", True)
        Add(po, dv, "H004")
        Assert.Equal({"H001:7/7", "H002:2/0", "H004:0/1"}, Shown(dv))
        Using boxes As New MsgBoxes
            po.removeHerb(0)
            po.removeHerb(2)
            Assert.Equal({"不可刪除藥物"}, boxes.Texts)
        End Using
        Assert.Equal({"H001:7/7", "H002:2/0"}, Shown(dv))
    End Sub

    ''' <summary>
    ''' bInsertPO checks the lines before writing: a zero ordered quantity and a negative unit cost
    ''' are each refused with a message, and no order is saved.
    ''' </summary>
    <Fact>
    Public Sub AZeroQuantityOrANegativeCostIsRefused_ExceptAZeroQuantityWhenConfirming()
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv)
        Add(po, dv, "H001")
        dv(0)("poDtl_herb_qty") = 0
        Using boxes As New MsgBoxes
            Assert.False(po.bInsertPO(New TextBox With {.ReadOnly = True}, "", "0", "2", "S01", "staff", "陳", "陈", "Chan"))
            dv(0)("poDtl_herb_qty") = 1 : dv(0)("poDtl_cost") = -1
            Assert.False(po.bInsertPO(New TextBox With {.ReadOnly = True}, "", "0", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"訂購量不可等於零", "單價不可小於零"}, boxes.Texts)
        End Using
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM purchase_order")))

        SavedPO("P1")
        ' In confirm mode a zero ordered quantity is accepted. The update stores it without
        ' recomputing the sub-cost, which stays at 5.
        po = Opened(dv, "P1", True)
        dv(1)("poDtl_herb_qty") = 0
        Using New MsgBoxes
            Assert.True(po.bUpdatePO("P1", "", "92.5", "3", "S01", "staff", "陳", "陈", "Chan"))
        End Using
        Assert.Equal("H001:7/7:87.5 H002:0/0:5", Lines("P1"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' The typed ID is trimmed, so a blank one is refused as missing, and an ID already in use is
    ''' refused too. The existing order is left as it was.
    ''' </summary>
    <Fact>
    Public Sub ATypedIDMustBeGivenAndUnused()
        SavedPO("P'1")
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv)
        Add(po, dv, "H001")
        Using boxes As New MsgBoxes
            Assert.False(po.bInsertPO(New TextBox With {.Text = " "}, "", "0", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.False(po.bInsertPO(New TextBox With {.Text = "P'1"}, "", "0", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"請輸入訂單編號", "訂單編號重複"}, boxes.Texts)
        End Using
        Assert.Equal("H001:7/7:87.5 H002:2/0:5", Lines("P'1"))
    End Sub

    ''' <summary>
    ''' Status 8 on the saved order makes bUpdatePO refuse the change with a message, and the lines
    ''' stay as saved.
    ''' </summary>
    <Fact>
    Public Sub ACompletedOrderIsRefused()
        SavedPO("P'1", 8)
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv, "P'1")
        dv(0)("poDtl_herb_qty") = 1
        Using boxes As New MsgBoxes
            Assert.False(po.bUpdatePO("P'1", "", "0", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"此訂單已經覆核完成, 不可修改"}, boxes.Texts)
        End Using
        Assert.Equal("H001:7/7:87.5 H002:2/0:5", Lines("P'1"))
    End Sub

    ''' <summary>
    ''' A blank sub-cost adds 0, so the total is H001's 87.5 alone. dblNumberFormat rounds down to a
    ''' step of 0.5: 10.9 gives 10.5 and 10 stays 10.
    ''' </summary>
    <Fact>
    Public Sub TotalAndNumberFormat()
        SavedPO("P'1")
        Dim dv As DataView = Nothing
        Dim po As clsPO = Opened(dv, "P'1")
        dv(1)("poDtl_sub_cost") = DBNull.Value   ' a blank sub-cost counts as 0
        Assert.Equal(87.5, po.dblCalculateTotal(dv.ToTable))
        Assert.Equal({10.5, 10}, {10.9, 10}.Select(Function(d) po.dblNumberFormat(d)).ToArray())
    End Sub

End Class
