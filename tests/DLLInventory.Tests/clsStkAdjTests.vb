''' <summary>
''' Stock adjustments, through clsStkAdj as the clinic program calls it.
''' </summary>
Public Class clsStkAdjTests
    Inherits LoggedTest

    ''' <summary>
    ''' Gives addHerb its herb rows through drSelectHerb and is filled once in the constructor.
    ''' </summary>
    Private ReadOnly mInv As New clsInv("tc", 0)

    Public Sub New()
        Reset("herb", "current_stock", "stock_adjust", "stock_adjust_detail")
        AddHerb("H001", "當歸", "農本方", 50)
        AddHerb("H002", "黃芪", "其他", 80)
        AddHerb("H003", "甘草", "其他", 20)
        mInv.refreshHerb(New DataGridView, "py")
    End Sub

    ''' <summary>
    ''' A pending adjustment A'1 of location 1 with a line of H001 (-3, reason "破損") and one of H002.
    ''' </summary>
    Private Sub SavedAdj()
        ' Each line's adjusted quantity is its current stock plus the confirmed change: 50 - 3 =
        ' 47 and 80 + 2 = 82.
        Exec("INSERT INTO stock_adjust (stkAdj_id, stkAdj_dt, location_id, stkAdj_staff_id, stkAdj_staff_name_tc, stkAdj_remark)" &
             " VALUES (@p0, '2026-05-04 10:00', 1, 'S1', '陳大文', '月結')", "A'1")
        Exec("INSERT INTO stock_adjust_detail (stkAdj_id, herb_id, stkAdjDtl_herb_name_tc, stkAdjDtl_current_stk, stkAdjDtl_herb_qty," &
             " stkAdjDtl_confirm_qty, stkAdjDtl_adj_qty, stkAdjDtl_herb_unit_tc, stkAdjDtl_reason)" &
             " VALUES (@p0, 'H001', '當歸', 50, -3, -3, 47, '克', '破損'), (@p0, 'H002', '黃芪', 80, 2, 2, 82, '克', '多出')", "A'1")
    End Sub

    ''' <summary>
    ''' The adjustment form: the list loaded, the lines of psID (or none) in the edit grid, whose view is pdv.
    ''' </summary>
    Private Function Opened(ByRef pdv As DataView, Optional ByVal psID As String = "", Optional ByVal pbConfirm As Boolean = False) As clsStkAdj
        ' ConfirmMode is set before the lines are fetched, and an empty ID gives an empty edit
        ' grid.
        Dim adj As New clsStkAdj("tc", 0) With {.ConfirmMode = pbConfirm}
        Dim grd As New DataGridView
        adj.refreshStkAdj(New DataGridView)
        adj.fetchStkAdjDtl(psID, grd, "py")
        pdv = CType(grd.DataSource, DataView)
        Return adj
    End Function

    Private Function Lines(ByVal psID As String) As String()
        ' Quotes in the ID are doubled as it is spliced into the SQL, so A'1 can be read back.
        ' Each line shows the herb, the confirmed quantity to two places, and the reason or an
        ' empty text.
        Return (New DLL_Connection.clsDB("SELECT CONCAT(herb_id, ' ', stkAdjDtl_confirm_qty, ' ', IFNULL(stkAdjDtl_reason, '')) AS l FROM stock_adjust_detail" &
                                         " WHERE stkAdj_id = '" & psID.Replace("'", "''") & "' ORDER BY herb_id")).DataTable.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    Private Function HerbIDs(ByVal pdv As DataView) As String()
        Return pdv.Cast(Of DataRowView).Select(Function(r) CStr(r("herb_id"))).ToArray()
    End Function

    ''' <summary>
    ''' Built with "en", refreshStkAdj binds the adjustments with English staff names and the
    ''' location name. reloadStkAdj refills the same bound view, filterStkAdj matches the quote
    ''' literally, and an unknown ID gives a row of DBNull.
    ''' </summary>
    <Fact>
    Public Sub ListFilterSelectAndInfo()
        SavedAdj()
        Dim adj As New clsStkAdj("en", 0)
        Dim grd As New DataGridView
        adj.refreshStkAdj(grd)
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal(1, dv.Count)
        Assert.Equal("Pending", dv(0)("invStatus_name_en"))
        Assert.Equal("總店", dv(0)("location_name"))
        Assert.Equal("stkAdj_staff_name_en", grd.Columns(2).DataPropertyName)

        Exec("INSERT INTO stock_adjust (stkAdj_id, stkAdj_dt, location_id) VALUES ('B2', NOW(), 2)")
        adj.reloadStkAdj()
        Assert.Equal(2, dv.Count)
        adj.filterStkAdj("'1", dv)
        Assert.Equal("A'1", dv.Cast(Of DataRowView).Single()("stkAdj_id"))
        Assert.Equal("S1", adj.drSelectStkAdj("A'1", dv)("stkAdj_staff_id"))
        Assert.Equal(DBNull.Value, adj.drSelectStkAdj("X", dv)("stkAdj_id"))
        Dim txtID As New TextBox, txtRemark As New TextBox
        adj.fetchStkAdjInfo("A'1", txtID, txtRemark)
        Assert.Equal({"A'1", "月結"}, {txtID.Text, txtRemark.Text})

        ' The admin layout binds location_name in column 17.
        Dim grdAdmin As New DataGridView
        adj.refreshStkAdj(grdAdmin, True)
        Assert.Equal("location_name", grdAdmin.Columns(17).DataPropertyName)
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub DetailViewShowsTheLines()
        ' refreshStkAdjDtl binds the name column to the English name with the given suffix, and
        ' the lines keep their adjusted quantity and reason.
        SavedAdj()
        Dim adj As New clsStkAdj("en", 0)
        Dim grd As New DataGridView
        adj.refreshStkAdjDtl(grd, "A'1", "lt")
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal({"H001", "H002"}, HerbIDs(dv))
        Assert.Equal("stkAdjDtl_herb_name_en_lt", grd.Columns(3).DataPropertyName)
        Assert.Equal(47D, CDec(dv(0)("stkAdjDtl_adj_qty")))
        Assert.Equal("破損", dv(0)("stkAdjDtl_reason"))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub EditLines_AddTakesStockAndUnits_RemoveDrops()
        SavedAdj()
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv, "A'1")
        Assert.Equal(2, dv.Count)
        ' A line added from a herb row takes its stock (20), a change of 1 confirmed as 1, an
        ' adjusted quantity of 20 + 1 = 21, and the herb's unit.
        adj.addHerb(mInv.drSelectHerb("H003"), dv)
        Assert.Equal(3, dv.Count)
        Dim r As DataRowView = dv(2)
        Assert.Equal("H003 甘草 20 1 1 21 克", String.Join(" ", {r("herb_id"), r("stkAdjDtl_herb_name_tc"), r("stkAdjDtl_current_stk"), r("stkAdjDtl_herb_qty"),
                     r("stkAdjDtl_confirm_qty"), r("stkAdjDtl_adj_qty"), r("stkAdjDtl_adj_unit_tc")}.Select(Function(o) If(TypeOf o Is Decimal, CDec(o).ToString("0.##"), CStr(o)))))
        ' removeHerb drops the row at that index of the view.
        adj.removeHerb(0)
        Assert.Equal({"H002", "H003"}, HerbIDs(dv))

        ' dvStkAdjHerb gives an empty line view that addHerb fills in the same way as a loaded
        ' one.
        Dim dvNew As DataView = adj.dvStkAdjHerb()
        Assert.Equal(0, dvNew.Count)
        adj.addHerb(mInv.drSelectHerb("H001"), dvNew)
        Assert.Equal("H001", dvNew(0)("herb_id"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' Saving a new adjustment stores the remark and reason with their quotes, records the given
    ''' user as creator, and leaves stock at 50. The stock moves when bUpdateStock is called with
    ''' the confirmed column.
    ''' </summary>
    <Fact>
    Public Sub InsertThenConfirm_TheConfirmedQtyReachesStock()
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv)
        adj.addHerb(mInv.drSelectHerb("H001"), dv)
        dv(0)("stkAdjDtl_reason") = "it's broken"
        Dim txtID As New TextBox With {.ReadOnly = True}
        Using boxes As New MsgBoxes
            Assert.True(adj.bInsertStkAdj(txtID, "O'Neil's count", "2", "S1", "chan", "陳大文", "陈大文", "Chan"))
            Assert.Empty(boxes.Texts)
        End Using
        Dim sID As String = CStr(Scalar("SELECT stkAdj_id FROM stock_adjust"))
        Assert.Equal("2 1 S1 陳大文 O'Neil's count chan", CStr(Scalar("SELECT CONCAT_WS(' ', invStatus_id, location_id, stkAdj_staff_id, stkAdj_staff_name_tc," &
                                                                      " stkAdj_remark, stkAdj_create_staff) FROM stock_adjust")))
        Assert.Equal({"H001 1.00 it's broken"}, Lines(sID))
        Assert.Equal(50D, Stock("H001"))

        ' Confirmed later by another staff: 4 less than counted, so 50 - 4 = 46
        adj = Opened(dv, sID, True)
        ' The test sets both the confirmed change and the adjusted quantity itself. Status 8 keeps
        ' the creator S1, adds the confirming staff and a confirm date no earlier than the
        ' adjustment date, and bUpdateStock then gives 50 - 4 = 46.
        dv(0)("stkAdjDtl_confirm_qty") = -4
        dv(0)("stkAdjDtl_adj_qty") = 46
        Assert.True(adj.bUpdateStkAdj(sID, "O'Neil's count", "8", "S2", "wong", "黃小明", "黄小明", "Wong"))
        Assert.True(mInv.bUpdateStock(dv, "stkAdjDtl_confirm_qty"))
        Assert.Equal(46D, Stock("H001"))
        Assert.Equal("8 S1 陳大文 黃小明 1", CStr(Scalar("SELECT CONCAT_WS(' ', invStatus_id, stkAdj_staff_id, stkAdj_staff_name_tc, stkAdj_confirm_staff_tc," &
                                                          " stkAdj_confirm_dt >= stkAdj_dt) FROM stock_adjust")))
        Assert.Equal({"H001 -4.00 it's broken"}, Lines(sID))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' bCancelStkAdj sets status 9 and the voiding user, shows one message and reloads the bound
    ''' list.
    ''' </summary>
    <Fact>
    Public Sub VoidAnAdjustment()
        SavedAdj()
        Dim grd As New DataGridView
        Dim adj As New clsStkAdj("tc", 0)
        adj.refreshStkAdj(grd)
        Using boxes As New MsgBoxes
            adj.bCancelStkAdj("A'1", "chan")
            Assert.Equal({"取消完成"}, boxes.Texts)
        End Using
        Assert.Equal("9 chan", CStr(Scalar("SELECT CONCAT_WS(' ', invStatus_id, stkAdj_void_staff) FROM stock_adjust")))
        Assert.Equal("已取消", CType(grd.DataSource, DataView)(0)("invStatus_name_tc"))
        NoNewErrors()
    End Sub

    ''' <summary>
    ''' A herb already on the adjustment is refused with a message, and the view keeps its two
    ''' lines.
    ''' </summary>
    <Fact>
    Public Sub AddHerb_RefusesADuplicateHerb()
        SavedAdj()
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv, "A'1")
        Using boxes As New MsgBoxes
            adj.addHerb(mInv.drSelectHerb("H001"), dv)
            Assert.Equal({"不可重複加入藥物"}, boxes.Texts)
        End Using
        Assert.Equal(2, dv.Count)
    End Sub

    ''' <summary>
    ''' A line without a reason, or with a negative adjusted quantity, is refused with its own
    ''' message, and nothing is saved.
    ''' </summary>
    <Fact>
    Public Sub Save_RefusesAMissingReasonAndANegativeAdjustedQty()
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv)
        adj.addHerb(mInv.drSelectHerb("H003"), dv)
        Dim txtID As New TextBox With {.Text = "A9"}
        Using boxes As New MsgBoxes
            Assert.False(adj.bInsertStkAdj(txtID, "", "2", "S1", "chan", "陳大文", "陈大文", "Chan"))
            dv(0)("stkAdjDtl_reason") = "過期"
            dv(0)("stkAdjDtl_adj_qty") = -1
            Assert.False(adj.bInsertStkAdj(txtID, "", "2", "S1", "chan", "陳大文", "陈大文", "Chan"))
            Assert.Equal({"請輸入調整原因", "調整後數量不可小於零"}, boxes.Texts)
        End Using
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM stock_adjust")))
    End Sub

    ''' <summary>
    ''' In confirm mode an added herb starts with a change of 0. A loaded line is refused with a
    ''' message, while the added one is removed.
    ''' </summary>
    <Fact>
    Public Sub RemoveHerb_InConfirmModeOnlyANewLine()
        SavedAdj()
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv, "A'1", True)
        adj.addHerb(mInv.drSelectHerb("H003"), dv)
        Assert.Equal(0D, CDec(dv(2)("stkAdjDtl_herb_qty")))
        Using boxes As New MsgBoxes
            adj.removeHerb(0)
            Assert.Equal({"不可刪除藥物"}, boxes.Texts)
        End Using
        adj.removeHerb(2)
        Assert.Equal({"H001", "H002"}, HerbIDs(dv))
    End Sub

    ''' <summary>
    ''' An adjustment at status 8 refuses the update with a message, and its lines stay as saved.
    ''' </summary>
    <Fact>
    Public Sub Update_RefusesACompletedAdjustment()
        SavedAdj()
        Exec("UPDATE stock_adjust SET invStatus_id = 8")
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv, "A'1")
        dv(0)("stkAdjDtl_reason") = "改"
        Using boxes As New MsgBoxes
            Assert.False(adj.bUpdateStkAdj("A'1", "", "8", "S2", "wong", "黃小明", "黄小明", "Wong"))
            Assert.Equal({"此調整已經覆核完成, 不可修改"}, boxes.Texts)
        End Using
        Assert.Equal({"H001 -3.00 破損", "H002 2.00 多出"}, Lines("A'1"))
    End Sub

    ''' <summary>
    ''' A pending update rewrites changed, removed and added lines. Unlike the purchase order, it
    ''' records the new staff S2 as the adjustment's staff, and it sets no confirm date.
    ''' </summary>
    <Fact>
    Public Sub Update_WritesAddedChangedAndRemovedLines()
        SavedAdj()
        Dim dv As DataView = Nothing
        Dim adj As clsStkAdj = Opened(dv, "A'1")
        dv(0)("stkAdjDtl_reason") = "蟲蛀"
        adj.removeHerb(1)
        adj.addHerb(mInv.drSelectHerb("H003"), dv)
        dv(1)("stkAdjDtl_reason") = "贈品"
        Assert.True(adj.bUpdateStkAdj("A'1", "月結", "2", "S2", "wong", "黃小明", "黄小明", "Wong"))
        Assert.Equal({"H001 -3.00 蟲蛀", "H003 1.00 贈品"}, Lines("A'1"))
        Assert.Equal("2 S2 黃小明 1", CStr(Scalar("SELECT CONCAT_WS(' ', invStatus_id, stkAdj_staff_id, stkAdj_staff_name_tc, stkAdj_confirm_dt IS NULL) FROM stock_adjust")))
        NoNewErrors()
    End Sub

End Class
