''' <summary>
''' Stock shifts, through clsStkShift as the clinic program calls it: this clinic is location
''' 1, the shifts go to location 2 (分店).
''' </summary>
Public Class clsStkShiftTests
    Inherits LoggedTest

    ''' <summary>
    ''' Loaded once in the constructor; every Add and addHerb call takes its herb row from it.
    ''' </summary>
    Private ReadOnly mInv As New clsInv("tc", 0)

    Public Sub New()
        Reset("herb", "current_stock", "stock_shift", "stock_shift_detail", "stock_in", "stock_in_detail")
        ' Test comments count H001's 1030 with weight 100 as 10.3 units. H002 has 2, and H003's
        ' brand differs from the others, which the brand refusal test uses.
        AddHerb("H001", "當歸", "農本方", 1030, pdWeight:=100)
        AddHerb("H002", "黃芪", "農本方", 2)
        AddHerb("H003", "甘草", "其他", 20)
        mInv.refreshHerb(New DataGridView, "py")
    End Sub

    ''' <summary>
    ''' The shift form: the list loaded, the destination picked, the lines of psID (or none) in the
    ''' edit grid pgrd, whose view is pdv.
    ''' </summary>
    Private Function Opened(ByRef pdv As DataView, Optional ByVal psID As String = "", Optional ByVal pbConfirm As Boolean = False,
                            Optional ByVal pgrd As DataGridView = Nothing) As clsStkShift
        ' Every form ships to destination 分店, location 2, from this clinic, location 1.
        Dim sh As New clsStkShift("tc", 0) With {.ConfirmMode = pbConfirm, .StkShiftID = psID, .Location = "分店", .LocationID = "2"}
        ' pgrd is ByVal, so only pdv, filled from the grid's DataSource after fetching, reaches
        ' the caller.
        pgrd = If(pgrd, New DataGridView)
        sh.refreshStkShift(New DataGridView)
        sh.fetchStkShiftDtl(psID, pgrd, "py")
        pdv = CType(pgrd.DataSource, DataView)
        Return sh
    End Function

    ''' <summary>
    ''' A scan of psHerb, batch psBatch expiring psExpiry, or with no batch a quantity entered by hand.
    ''' </summary>
    Private Sub Add(ByVal sh As clsStkShift, ByVal pdv As DataView, ByVal psHerb As String, ByVal pdQty As Double, Optional ByVal psBatch As String = Nothing,
                    Optional ByVal psExpiry As String = "20271231")
        Dim code As String = psHerb & "," & psBatch & "," & psExpiry & ",500,2,BT7,CN,V3"
        ' With no batch, the fields are Nothing and the code is empty, making a hand entry of
        ' pdQty.
        sh.addHerb(mInv.drSelectHerb(psHerb), pdv, pdQty, Barcodes(), If(psBatch Is Nothing, Nothing, code.Split(","c)), If(psBatch Is Nothing, "", code))
    End Sub

    ''' <summary>
    ''' Each line as herb:batch:transfer/confirm:remaining.
    ''' </summary>
    Private Function Shown(ByVal pdv As DataView) As String()
        ' The last part is stkShiftDtl_shift_qty, which the comments call what is left of the herb
        ' after the shift.
        Return pdv.Cast(Of DataRowView).Select(Function(r) CStr(r("herb_id")) & ":" & r("stkShiftDtl_batch_no").ToString & ":" & CDec(r("stkShiftDtl_herb_qty")).ToString("0.#") & "/" &
                                                   CDec(r("stkShiftDtl_confirm_qty")).ToString("0.#") & ":" & CDec(r("stkShiftDtl_shift_qty")).ToString("0.#")).ToArray()
    End Function

    Private Function Lines(ByVal psID As String) As String
        Return CStr(Scalar("SELECT GROUP_CONCAT(CONCAT_WS(':', herb_id, IFNULL(stkShiftDtl_batch_no, ''), stkShiftDtl_herb_qty, stkShiftDtl_confirm_qty, stkShiftDtl_shift_qty)" &
                           " ORDER BY stkShiftDtl_id SEPARATOR ' ') FROM stock_shift_detail WHERE stkShift_id = @p0", psID))
    End Function

    ''' <summary>
    ''' A pending shift T'1 saved through the form: H001 batch B1 x 3 and H001 by hand x 1.
    ''' </summary>
    Private Function Saved() As String
        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv)
        Add(sh, dv, "H001", 3, "B1")
        ' addHerb with no quantity adds one unit by hand.
        sh.addHerb(mInv.drSelectHerb("H001"), dv)
        Using New MsgBoxes
            Assert.True(sh.bInsertStkShift(New TextBox With {.Text = "T'1"}, "月結", "2", "S1", "staff", "陳大文", "陈大文", "Chan"))
        End Using
        Return "T'1"
    End Function

    <Fact>
    Public Sub ListDestinationsFilterSelectAndInfo()
        Saved()
        Dim sh As New clsStkShift("en", 0)
        Dim grd As New DataGridView
        sh.refreshStkShift(grd)
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal("Destination", grd.Columns("stkShift_location_name").HeaderText)
        ' The shift's own location_id is 1, and its destination is 2.
        Assert.Equal({"T'1", "Chan", "分店", "2", "Pending", "1"},
                     {dv(0)("stkShift_id"), dv(0)("stkShift_staff_name_en"), dv(0)("stkShift_location_name"), dv(0)("stkShift_location_id").ToString,
                      dv(0)("invStatus_name_en"), dv(0)("location_id").ToString})

        ' A shift from location 2 back to 1 is inserted directly; after reloadStkShift, the same
        ' view holds both shifts.
        Exec("INSERT INTO stock_shift (stkShift_id, stkShift_dt, location_id, stkShift_location_id, stkShift_location_name) VALUES ('X2', '2025-01-05', 2, 1, '總店')")
        sh.reloadStkShift()
        Assert.Equal(2, dv.Count)
        ' The filter text X leaves only X2.
        sh.filterStkShift("X", dv)
        Assert.Equal("X2", dv.Cast(Of DataRowView).Single()("stkShift_id"))
        Assert.Equal("Chan", sh.drSelectStkShift("T'1", dv)("stkShift_staff_name_en"))
        ' An unknown ID gives a row whose stkShift_id is DBNull rather than no row.
        Assert.Equal(DBNull.Value, sh.drSelectStkShift("none", dv)("stkShift_id"))
        Dim txtID As New TextBox, txtRemark As New TextBox
        sh.fetchStkShiftInfo("T'1", txtID, txtRemark)
        Assert.Equal({"T'1", "月結"}, {txtID.Text, txtRemark.Text})

        ' For location "1", only location 2 is offered.
        Assert.Equal({"2:分店"}, sh.dvFetchLocation("1").Cast(Of DataRowView).Select(Function(r) r("location_id") & ":" & r("location_name")).ToArray())
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub DetailViewShowsTheSavedLines()
        Dim id As String = Saved()
        ' Current stock is zeroed after saving; the detail still shows 10.5, the value saved with
        ' the line.
        Exec("UPDATE current_stock SET currentStk_herb_stk = 0")
        Dim sh As New clsStkShift("en", 0)
        ' The grid sits on a shown form so it has a binding context and builds the rows read
        ' below.
        Using f As New Form
            Dim grd As New DataGridView
            f.Controls.Add(grd)
            f.Show()
            sh.refreshStkShiftDtl(grd, id, "lt")
            Dim dv As DataView = CType(grd.DataSource, DataView)
            ' As saved: 10.3 units of H001 in stock then, 4 shifted, 6.3 left (shown 6.5).
            Assert.Equal({"H001:B1:3/3:6.5", "H001::1/1:6.5"}, Shown(dv))
            Assert.Equal({"10.5", "2027/12/31", "V3"}, {CDec(dv(0)("stkShiftDtl_current_stk")).ToString("0.0#"), dv(0)("stkShiftDtl_expiry_date"), dv(0)("stkShiftDtl_version")})
            ' DataGridView column names are matched without regard to case, so
            ' stkShiftDtl_Shift_qty and StkShiftDtl_batch_no find their columns.
            Assert.Equal("Transferred Qty.", grd.Columns("stkShiftDtl_Shift_qty").HeaderText)
            Assert.Equal({"當歸", "6.50", "B1"}, {"stkShiftDtl_herb_name_en_lt", "stkShiftDtl_Shift_qty", "StkShiftDtl_batch_no"}.Select(Function(c) grd.Rows(0).Cells(c).Value.ToString).ToArray())

            ' An empty ID leaves the grid unbound.
            sh.refreshStkShiftDtl(grd, "", "lt")
            Assert.Null(grd.DataSource)
        End Using
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub EditLines_ScanHandEntryAndRemove()
        Dim dv As DataView = Nothing
        Dim grd As New DataGridView
        Dim sh As clsStkShift = Opened(dv, pgrd:=grd)
        Add(sh, dv, "H001", 2, "B1")
        ' With no batch, the quantity of 2 goes on a hand-entered line of its own.
        Add(sh, dv, "H001", 2)
        Assert.True(sh.addHerb(mInv.drSelectHerb("H002"), dv))
        ' 10.3 units of H001, 4 of them shifted: 6.3 left, shown as 6.5 on every H001 line.
        Assert.Equal({"H001:B1:2/2:6.5", "H001::2/2:6.5", "H002::1/1:1"}, Shown(dv))
        With dv(0)
            Assert.Equal({"2027/12/31", "500", "2", "BT7", "CN", "H001,B1,20271231,500,2,BT7,CN,V3", "10.5", "瓶"},
                         {.Item("stkShiftDtl_expiry_date"), CDec(.Item("stkShiftDtl_weight")).ToString("0"), CDec(.Item("stkShiftDtl_ratio")).ToString("0"),
                          .Item("stkShiftDtl_bottle_id"), .Item("stkShiftDtl_country"), .Item("stkShiftDtl_barcode"),
                          CDec(.Item("stkShiftDtl_current_stk")).ToString("0.0"), .Item("stkShiftDtl_shift_unit_tc")})
        End With
        ' Outside confirm mode, the herb quantity is editable and the confirmed column is hidden.
        Assert.False(grd.Columns("stkShiftDtl_herb_qty").ReadOnly)
        Assert.False(grd.Columns("stkShiftDtl_confirm_qty").Visible)

        ' removeHerb takes the herb row, the view and the line index; index 2 is the H002 line.
        sh.removeHerb(mInv.drSelectHerb("H002"), dv, 2)
        Assert.Equal({"H001:B1:2/2:6.5", "H001::2/2:6.5"}, Shown(dv))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub SaveNewThenEditThenConfirm()
        Dim id As String = Saved()
        Assert.Equal("H001:B1:3.00:3.00:6.50 H001::1.00:1.00:6.50", Lines(id))
        Assert.Equal("1|2|分店|S1|陈大文|月結|2", Scalar("SELECT CONCAT_WS('|', location_id, stkShift_location_id, stkShift_location_name, stkShift_staff_id," &
                                                         " stkShift_staff_name_sc, stkShift_remark, invStatus_id) FROM stock_shift"))
        Assert.Equal("2027-12-31", CDate(Scalar("SELECT stkShiftDtl_expiry_date FROM stock_shift_detail WHERE stkShiftDtl_batch_no = 'B1'")).ToString("yyyy-MM-dd"))

        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv, id)
        ' The hand line is set to 2, the B1 line (index 0) is removed, and 1 of H002 is added.
        dv(1)("stkShiftDtl_herb_qty") = 2 : dv(1)("stkShiftDtl_confirm_qty") = 2
        sh.removeHerb(mInv.drSelectHerb("H001"), dv, 0)
        Add(sh, dv, "H002", 1)
        sh.Location = "總店二" : sh.LocationID = "3"
        Using boxes As New MsgBoxes
            Assert.True(sh.bUpdateStkShift(id, "改", "2", "S2", "staff2", "李", "李", "Lee"))
            Assert.Empty(boxes.Texts)
        End Using
        Assert.Equal("H001::2.00:2.00:8.50 H002::1.00:1.00:1.00", Lines(id))
        Assert.Equal("3|總店二|S2|Lee|改", Scalar("SELECT CONCAT_WS('|', stkShift_location_id, stkShift_location_name, stkShift_staff_id, stkShift_staff_name_en, stkShift_remark) FROM stock_shift"))
        ' A fixed date lets the confirm below prove that stkShift_dt is left untouched.
        Exec("UPDATE stock_shift SET stkShift_dt = '2026-01-02 03:04:05'")

        Dim grd As New DataGridView
        ' In confirm mode, hand entries raise only the confirmed quantity: H001 goes 2/3 and H002
        ' goes 1/2, leaving H002 with 0.
        sh = Opened(dv, id, True, grd)
        Assert.True(grd.Columns("stkShiftDtl_herb_qty").ReadOnly)
        Assert.True(grd.Columns("stkShiftDtl_confirm_qty").Visible)
        Add(sh, dv, "H001", 1)
        Add(sh, dv, "H002", 1)
        Assert.Equal({"H001::2/3:7.5", "H002::1/2:0"}, Shown(dv))
        Using New MsgBoxes
            Assert.True(sh.bUpdateStkShift(id, "改", "8", "S3", "staff3", "張", "张", "Cheung"))
        End Using
        ' Confirming keeps the creator S2/Lee, records Cheung as confirmer, sets
        ' stkShift_confirm_dt, and keeps the date.
        Assert.Equal("8|S2|Lee|Cheung|2026-01-02 03:04:05", Scalar("SELECT CONCAT_WS('|', invStatus_id, stkShift_staff_id, stkShift_staff_name_en, stkShift_confirm_staff_en," &
                                                                   " stkShift_dt) FROM stock_shift WHERE stkShift_confirm_dt IS NOT NULL"))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub VoidSetsStatus9AndReloadsTheList()
        Dim id As String = Saved()
        Dim sh As New clsStkShift("en", 0)
        Dim grd As New DataGridView
        sh.refreshStkShift(grd)
        Using boxes As New MsgBoxes
            sh.bCancelStkShift(id, "staff")
            ' Voiding reports in English because the instance was built with "en".
            Assert.Equal({"Selected item is voided"}, boxes.Texts)
        End Using
        Assert.Equal(9, CInt(Scalar("SELECT invStatus_id FROM stock_shift")))
        Assert.Equal("Voided", CType(grd.DataSource, DataView)(0)("invStatus_name_en"))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub TheConfirmedShiftMakesTheDestinationsStockIn()
        Dim id As String = Saved()
        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv, id, True)
        ' The hand line is confirmed as 0.
        dv(1)("stkShiftDtl_confirm_qty") = 0
        Using New MsgBoxes
            Assert.True(sh.bUpdateStkShift(id, "", "8", "S3", "staff3", "張", "张", "Cheung"))
            ' After the confirm, bInsertStkIn builds the destination's pending stock-in, pointing
            ' back to T'1.
            sh.bInsertStkIn("S3", "staff3", "分店")
        End Using
        Assert.Equal("2|T'1|2|分店|S3|陳大文|2", Scalar("SELECT CONCAT_WS('|', location_id, stkShift_id, stkShift_location_id, stkShift_location_name, stkIn_staff_id," &
                                                       " stkIn_staff_name_tc, invStatus_id) FROM stock_in WHERE po_id IS NULL"))
        ' The B1 line arrives with its shifted 3 as the ordered quantity, nothing received, and
        ' the scanned expiry, weight and version.
        Assert.Equal("H001|B1|3.00|0.00|瓶|2027-12-31|500.00|V3", Scalar("SELECT CONCAT_WS('|', herb_id, stkInDtl_batch_no, stkInDtl_po_qty, stkInDtl_confirm_qty," &
                                                                          " stkInDtl_po_unit_tc, stkInDtl_expiry_date, stkInDtl_weight, stkInDtl_version) FROM stock_in_detail"))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub ScansMergeByHerbBatchAndExpiry_HandEntryAddsOneUnitToTheLineWithoutBatch()
        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv)
        ' B1 scans merge (2+1), while a different or empty expiry starts new lines. The first
        ' addHerb adds a unit, the second returns False, and 0.5 by hand joins the batchless line.
        Add(sh, dv, "H001", 2, "B1")
        Add(sh, dv, "H001", 1, "B1")
        Add(sh, dv, "H001", 1, "B1", "20280101")
        Add(sh, dv, "H001", 1, "B1", "")
        Assert.True(sh.addHerb(mInv.drSelectHerb("H001"), dv))
        Assert.False(sh.addHerb(mInv.drSelectHerb("H001"), dv))
        Add(sh, dv, "H001", 0.5)
        ' 10.3 - 7.5 = 2.8 left, shown as 2.5. A scan with no expiry takes a line of its own.
        Assert.Equal({"H001:B1:3/3:2.5", "H001:B1:1/1:2.5", "H001:B1:1/1:2.5", "H001::2.5/2.5:2.5"}, Shown(dv))
        Assert.Equal("2028/01/01", dv(1)("stkShiftDtl_expiry_date"))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub RemovingALineGivesItsQuantityBackToTheHerbsOtherLines()
        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv)
        ' Index 1 is the B2 line; removing it returns its 2 to the other H001 lines.
        Add(sh, dv, "H001", 3, "B1")
        Add(sh, dv, "H001", 2, "B2")
        Add(sh, dv, "H001", 4)
        Add(sh, dv, "H002", 1)
        sh.removeHerb(mInv.drSelectHerb("H001"), dv, 1)
        ' 10.3 - 7 = 3.3, shown as 3.5; H002 keeps its 1.
        Assert.Equal({"H001:B1:3/3:3.5", "H001::4/4:3.5", "H002::1/1:1"}, Shown(dv))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub AddingStopsWhenNothingIsLeft_AndASecondBrandIsRefused()
        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv)
        ' All 2 of H002 go to B1, so the next scan and addHerb are each refused with the same
        ' message. H003 is refused for its other brand.
        Add(sh, dv, "H002", 2, "B1")
        Using boxes As New MsgBoxes
            Add(sh, dv, "H002", 1, "B1")
            Assert.False(sh.addHerb(mInv.drSelectHerb("H002"), dv))
            Add(sh, dv, "H003", 1)
            Assert.Equal({"轉移後數量小於零", "轉移後數量小於零", "不可加入其他品牌藥物"}, boxes.Texts)
        End Using
        Assert.Equal({"H002:B1:2/2:0"}, Shown(dv))
        NoNewErrors()
    End Sub

    <Fact>
    Public Sub ACompletedShiftIsRefused()
        Dim id As String = Saved()
        ' Forces the completed status so that the confirm save meets it.
        Exec("UPDATE stock_shift SET invStatus_id = 8")
        Dim dv As DataView = Nothing
        Dim sh As clsStkShift = Opened(dv, id, True)
        dv(0)("stkShiftDtl_confirm_qty") = 1
        Using boxes As New MsgBoxes
            Assert.False(sh.bUpdateStkShift(id, "", "8", "S3", "staff3", "張", "张", "Cheung"))
            Assert.Equal({"此轉移已經覆核完成, 不可修改"}, boxes.Texts)
        End Using
        ' The refused save left the lines as Saved wrote them.
        Assert.Equal("H001:B1:3.00:3.00:6.50 H001::1.00:1.00:6.50", Lines(id))
        NoNewErrors()
    End Sub

End Class
