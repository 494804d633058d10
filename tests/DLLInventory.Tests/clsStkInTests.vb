''' <summary>
''' The stock-in jobs, through clsStkIn as the clinic program calls it.
''' </summary>
Public Class clsStkInTests
    Inherits LoggedTest

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so each test starts from these seven tables
    ''' emptied by Reset and the same two herbs.
    ''' </summary>
    Public Sub New()
        Reset("stock_in", "stock_in_detail", "herb", "current_stock", "herb_cost", "purchase_order", "purchase_order_detail")
        ' Only H001 gets a weight of 500; H002 keeps the default of AddHerb, and both share the
        ' same brand.
        AddHerb("H001", "當歸", "農本方", 50, pdWeight:=500)
        AddHerb("H002", "黃芪", "農本方", 80)
        ' Every herb costs 2.5. Made copies this into stkInDtl_cost, and scanned lines multiply
        ' it: in the edit test, 3 of batch B1 at 2.5 give the sub-cost 7.50.
        Exec("UPDATE herb SET herb_cost = 2.5")
    End Sub

    ''' <summary>
    ''' A new clsInv reloads its herb list on each call, so the row returned reflects the database
    ''' as it is now, including the cost set in the constructor.
    ''' </summary>
    Private Function Herb(ByVal psID As String) As DataRow
        Dim inv As New clsInv("tc", 0)
        inv.refreshHerb(New DataGridView, "py")
        Return inv.drSelectHerb(psID)
    End Function

    ''' <summary>
    ''' A stock-in as clsPO.bInsertStkIn makes it (or, with pbShift, clsStkShift.bInsertStkIn, to
    ''' location 2): a line per herb H001, H002... with its ordered quantity, nothing received.
    ''' </summary>
    Private Function Made(ByVal psOrigin As String, ByVal pbShift As Boolean, ByVal ParamArray pQty() As Decimal) As String
        Dim si As New clsStkIn("tc", 0, "lt")
        si.POInsertMode = True
        Dim dv As DataView = si.dvStkInHerb()
        ' The i-th quantity goes to herb H00{i+1}, so a call passes at most two quantities,
        ' matching the two herbs of this fixture.
        For i As Integer = 0 To pQty.Length - 1
            Dim h As DataRow = Herb("H00" & (i + 1))
            ' AddNew appends a row as the last in the view, which is why the With block reaches it
            ' through dv(dv.Count - 1).
            dv.AddNew.BeginEdit()
            With dv(dv.Count - 1)
                .Item("herb_id") = h("herb_id")
                ' Copies the seven name and brand fields from the herb's herb_ columns into the
                ' line's stkInDtl_herb_ columns.
                For Each s As String In {"name_tc", "name_sc", "name_en_lt", "name_en_py", "brand_tc", "brand_sc", "brand_en"}
                    .Item("stkInDtl_herb_" & s) = h("herb_" & s)
                Next
                .Item("stkInDtl_po_qty") = pQty(i).ToString
                .Item("stkInDtl_po_unit_tc") = "瓶" : .Item("stkInDtl_herb_unit_tc") = "瓶" : .Item("stkInDtl_confirm_unit_tc") = "瓶"
                ' Received and confirmed quantities both start at zero, so the saved line holds
                ' only the ordered quantity.
                .Item("stkInDtl_herb_qty") = "0" : .Item("stkInDtl_confirm_qty") = "0"
                .Item("stkInDtl_cost") = h("herb_cost").ToString
                ' Only shift lines carry an expiry date, which the detail-view test reads back as
                ' 2027/12/31.
                If pbShift Then .Item("stkInDtl_expiry_date") = #2027-12-31#
            End With
            ' A DataView commits a pending new row when AddNew is called again, so the row just
            ' filled is committed; the extra blank row is then cancelled and never saved.
            dv.AddNew().CancelEdit()
        Next
        Using New MsgBoxes
            ' The ID box is read-only and empty, so the ID is looked up afterwards by origin. With
            ' pbShift, the destination 分店/2 is also passed, and fetchStkInInfo later shows it in
            ' its label.
            Assert.True(si.bInsertStkIn(New TextBox With {.ReadOnly = True}, psOrigin, "", "2", "S01", "staff", "陳", "陈", "Chan", pbShift,
                                        If(pbShift, "分店", ""), If(pbShift, "2", "")))
        End Using
        ' IFNULL(po_id, stkShift_id) finds the row whether the origin was stored as an order ID or
        ' a shift ID.
        Return CStr(Scalar("SELECT stkIn_id FROM stock_in WHERE IFNULL(po_id, stkShift_id) = @p0", psOrigin))
    End Function

    ''' <summary>
    ''' StkInID and ConfirmMode are set before fetchStkInDtl. With ConfirmMode on, the confirm test
    ''' finds the herb quantity column read-only in the grid passed here.
    ''' </summary>
    Private Function Opened(ByVal psID As String, Optional ByVal pbConfirm As Boolean = False, Optional ByVal pgrd As DataGridView = Nothing) As clsStkIn
        Dim si As New clsStkIn("tc", 0, "py")
        si.refreshStkIn(New DataGridView)
        si.StkInID = psID
        si.ConfirmMode = pbConfirm
        si.fetchStkInDtl(psID, If(pgrd, New DataGridView), "py")
        Return si
    End Function

    Private Sub Scan(ByVal si As clsStkIn, ByVal psHerb As String, ByVal psBatch As String, ByVal pdQty As Double, Optional ByVal pbPO As Boolean = False,
                     Optional ByVal psExpiry As String = "20271231")
        ' The code has eight comma fields: herb, batch, expiry as yyyyMMdd, then 500, 2, BT7, CN,
        ' V3. The edit test finds these last five stored as weight, ratio, bottle ID, country and
        ' version, and the whole string kept as the barcode.
        Dim code As String = psHerb & "," & psBatch & "," & psExpiry & ",500,2,BT7,CN,V3"
        ' Both the split fields and the raw code go to addHerb; pbPO is passed through for lines
        ' that belong to an order.
        si.addHerb(Herb(psHerb), si.StkInHerb, pdQty, Barcodes(), code.Split(","c), pbPO, code)
    End Sub

    ''' <summary>
    ''' Yields herb:batch:received:confirmed for each line in insertion order, with an empty batch
    ''' for null, for example "H001::2.00:2.00".
    ''' </summary>
    Private Function Lines(ByVal psID As String) As String
        Return CStr(Scalar("SELECT GROUP_CONCAT(CONCAT_WS(':', herb_id, IFNULL(stkInDtl_batch_no, ''), stkInDtl_herb_qty, stkInDtl_confirm_qty)" &
                           " ORDER BY stkInDtl_id SEPARATOR ' ') FROM stock_in_detail WHERE stkIn_id = @p0", psID))
    End Function

    <Fact>
    Public Sub ListFilterAndInfo_ShowOrderAndShiftOrigins()
        ' One stock-in comes from an order and one from a shift, so the list and info checks cover
        ' both origins.
        Dim po As String = Made("PO1", False, 10)
        Dim shift As String = Made("T1", True, 4)

        Dim si As New clsStkIn("en", 0, "py")
        Dim grd As New DataGridView
        si.refreshStkIn(grd)
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal(2, dv.Count)
        ' With "en", the list uses English headers and English name columns.
        Assert.Equal("Created By", grd.Columns("stkIn_staff_name_en").HeaderText)
        Assert.Equal("Pending", si.drSelectStkIn(po, dv)("invStatus_name_en"))
        Assert.Equal("Chan", si.drSelectStkIn(shift, dv)("stkIn_staff_name_en"))

        ' PO2 is saved after the list was loaded, yet clearing the filter shows all three
        ' stock-ins.
        Made("PO2", False, 1)
        si.filterStkIn(po, dv)
        Assert.Equal(1, dv.Count)
        si.filterStkIn("", dv)
        Assert.Equal(3, dv.Count)

        Dim txtID As New TextBox, txtPO As New TextBox, txtRemark As New TextBox, lbl As New Label
        ' The detail is loaded before fetchStkInInfo. Only the shift call passes a label, and it
        ' receives the destination name.
        si.refreshStkInDtl(New DataGridView, po, "py")
        si.fetchStkInInfo(po, txtID, txtPO, txtRemark)
        Assert.Equal({po, "PO1"}, {txtID.Text, txtPO.Text})
        si.refreshStkInDtl(New DataGridView, shift, "py")
        si.fetchStkInInfo(shift, txtID, txtPO, txtRemark, lbl)
        Assert.Equal({shift, "T1", "分店"}, {txtID.Text, txtPO.Text, lbl.Text})
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub DetailViewShowsTheLinesAndNamesTheOrderedColumnByOrigin()
        Dim grd As New DataGridView
        Dim si As New clsStkIn("tc", 0, "py")
        ' The order has two lines, 10 of H001 and 6 of H002, listed in herb order.
        si.refreshStkInDtl(grd, Made("PO1", False, 10, 6), "py")
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal({"H001", "H002"}, dv.Cast(Of DataRowView).Select(Function(r) CStr(r("herb_id"))).ToArray())
        Assert.Equal(6D, CDec(dv(1)("stkInDtl_po_qty")))
        Assert.Equal("訂購", grd.Columns("stkInDtl_po_qty").HeaderText)

        si.refreshStkInDtl(grd, Made("T1", True, 4), "py")
        Assert.Equal("轉移", grd.Columns("stkInDtl_po_qty").HeaderText)
        Assert.Equal("2027/12/31", CType(grd.DataSource, DataView)(0)("stkInDtl_expiry_date"))
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub EditLines_ScansMergeBySameBatchAndExpiry_HandEntryIntoTheLineWithoutBatch()
        Dim si As New clsStkIn("tc", 0, "py")
        Dim grd As New DataGridView
        ' An empty ID opens a blank new stock-in whose lines are edited through StkInHerb.
        si.fetchStkInDtl("", grd, "py")
        Dim dv As DataView = si.StkInHerb
        ' Hand entries without a batch pile onto one batchless line (2+3+1=6). Scans merge by
        ' batch and expiry (B1: 1+2=3). B3 with no expiry gets its own line, and H002 starts a
        ' fifth.
        si.addHerb(Herb("H001"), dv, 2, Barcodes())
        si.addHerb(Herb("H001"), dv, 3, Barcodes())
        Scan(si, "H001", "B1", 1)
        Scan(si, "H001", "B1", 2)
        Scan(si, "H001", "B2", 1)
        si.addHerb(Herb("H001"), dv, 1, Barcodes())
        Scan(si, "H001", "B3", 2, psExpiry:="")
        si.addHerb(Herb("H002"), dv, 4, Barcodes())
        Assert.Equal({"H001::6", "H001:B1:3", "H001:B2:1", "H001:B3:2", "H002::4"},
                     dv.Cast(Of DataRowView).Select(Function(r) r("herb_id") & ":" & r("stkInDtl_batch_no").ToString & ":" & CDec(r("stkInDtl_herb_qty")).ToString("0.#")).ToArray())
        ' dv(1) is the B1 line; its sub-cost is 3 × 2.5 = 7.50.
        With dv(1)
            Assert.Equal({"2027/12/31", "500", "2", "BT7", "CN", "V3", "H001,B1,20271231,500,2,BT7,CN,V3", "7.50"},
                         {.Item("stkInDtl_expiry_date"), CDec(.Item("stkInDtl_weight")).ToString("0"), CDec(.Item("stkInDtl_ratio")).ToString("0"), .Item("stkInDtl_bottle_id"),
                          .Item("stkInDtl_country"), .Item("stkInDtl_version"), .Item("stkInDtl_barcode"), CDec(.Item("stkInDtl_sub_cost")).ToString("0.00")})
        End With
        ' An empty expiry field is stored as DBNull, not as a date.
        Assert.Equal(DBNull.Value, dv(3)("stkInDtl_expiry_date"))
        ' No line has an ordered quantity, so the ordered column stays hidden.
        Assert.False(si.bShowPOQty(dv))
        Assert.False(grd.Columns("stkInDtl_po_qty").Visible)

        ' Index 4 is the H002 line, so four H001 lines remain.
        si.removeHerb(4)
        Assert.Equal(4, dv.Count)
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub SaveNewThenEditThenConfirm_WritesLinesAndTheAverageCost()
        Dim si As New clsStkIn("tc", 0, "py")
        si.refreshStkIn(New DataGridView)
        si.fetchStkInDtl("", New DataGridView, "py")
        si.addHerb(Herb("H001"), si.StkInHerb, 2, Barcodes())
        Scan(si, "H001", "B1", 3)
        si.addHerb(Herb("H002"), si.StkInHerb, 1, Barcodes())
        Using boxes As New MsgBoxes
            ' A typed ID of SI-1 is used as is. The empty origin leaves po_id null, and status "2"
            ' is the pending state the list shows.
            Assert.True(si.bInsertStkIn(New TextBox With {.Text = "SI-1"}, "", "備註", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Empty(boxes.Texts)
        End Using
        ' A new save writes the confirmed quantity equal to the received quantity on every line.
        Assert.Equal("H001::2.00:2.00 H001:B1:3.00:3.00 H002::1.00:1.00", Lines("SI-1"))
        Assert.Equal("2027-12-31", CDate(Scalar("SELECT stkInDtl_expiry_date FROM stock_in_detail WHERE stkInDtl_batch_no = 'B1'")).ToString("yyyy-MM-dd"))
        Assert.Equal(DBNull.Value, Scalar("SELECT po_id FROM stock_in"))

        ' The edit raises the first line to 4, drops H002 (index 2), and adds H002 again with 5.
        si = Opened("SI-1")
        si.StkInHerb(0)("stkInDtl_herb_qty") = 4
        si.removeHerb(2)
        si.addHerb(Herb("H002"), si.StkInHerb, 5, Barcodes())
        Using New MsgBoxes
            Assert.True(si.bUpdateStkIn("SI-1", "", "改", "2", "S02", "staff2", "李", "李", "Lee"))
        End Using
        ' After the update, the first line's confirmed quantity stays 2 while its received
        ' quantity becomes 4. The re-added H002 line gets 5/5, and the staff fields take the new
        ' values.
        Assert.Equal("H001::4.00:2.00 H001:B1:3.00:3.00 H002::5.00:5.00", Lines("SI-1"))
        Assert.Equal("李", Scalar("SELECT stkIn_staff_name_tc FROM stock_in"))

        ' An order's stock-in, confirmed with H001 received by hand and H002 never delivered.
        Exec("INSERT INTO purchase_order (po_id, po_dt, invStatus_id, location_id) VALUES ('P1', NOW(), 3, 1)")
        ' The order confirms 5 of H001 at cost 2 and 3 of H002 at cost 2.5.
        Exec("INSERT INTO purchase_order_detail (po_id, herb_id, poDtl_herb_brand_tc, poDtl_confirm_qty, poDtl_cost) VALUES ('P1', 'H001', '農本方', 5, 2), ('P1', 'H002', '農本方', 3, 2.5)")
        Dim po As New clsPO("tc", 0) With {.POID = "P1"}
        po.fetchPODtl("P1", New DataGridView, "py")
        Using New MsgBoxes : po.bInsertStkIn("S01", "staff", "陳", "陈", "Chan") : End Using
        Dim id As String = CStr(Scalar("SELECT stkIn_id FROM stock_in WHERE po_id = 'P1'"))
        Dim created As Date = CDate(Scalar("SELECT stkIn_dt FROM stock_in WHERE po_id = 'P1'"))
        ' Waits a second so that a rewritten stkIn_dt would differ from created, even at
        ' one-second precision.
        Threading.Thread.Sleep(1000)

        si = Opened(id, True)
        ' In confirm mode, 4 of H001 are entered by hand as an order line.
        si.addHerb(Herb("H001"), si.StkInHerb, 4, Barcodes(), , True)
        Using boxes As New MsgBoxes
            ' Saving with status "8" confirms the stock-in.
            Assert.True(si.bUpdateStkIn(id, "P1", "", "8", "S03", "staff3", "張", "张", "Cheung"))
            Assert.Empty(boxes.Texts)
        End Using
        ' Confirming keeps the creator (S01, 陳), records the confirming staff separately, and sets
        ' status 8.
        Assert.Equal("8|S01|陳|Cheung", Scalar("SELECT CONCAT_WS('|', invStatus_id, stkIn_staff_id, stkIn_staff_name_tc, stkIn_confirm_staff_en) FROM stock_in WHERE po_id = 'P1'"))
        Assert.Equal(created, CDate(Scalar("SELECT stkIn_dt FROM stock_in WHERE po_id = 'P1'")))
        ' H001: 4 received at the order's cost 2; H002, never received, gets no cost.
        Assert.Equal("H001:2.00", Scalar("SELECT GROUP_CONCAT(herb_id, ':', herb_cost) FROM herb_cost WHERE herbCost_year = YEAR(NOW()) AND herbCost_month = MONTH(NOW())"))
        Assert.Equal("", NewLog())
    End Sub

    <Fact>
    Public Sub VoidSetsStatus9AndReloadsTheList()
        Dim id As String = Made("PO1", False, 10)
        Dim si As New clsStkIn("en", 0, "py")
        Dim grd As New DataGridView
        si.refreshStkIn(grd)
        Using boxes As New MsgBoxes
            ' Voiding reports in English because the instance was built with "en".
            si.bCancelStkIn(id, "staff")
            Assert.Equal({"Selected item has voided"}, boxes.Texts)
        End Using
        Assert.Equal(9, CInt(Scalar("SELECT invStatus_id FROM stock_in")))
        ' The list grid is reloaded, so the view bound before voiding now shows Voided.
        Assert.Equal("Voided", CType(grd.DataSource, DataView)(0)("invStatus_name_en"))
    End Sub

    <Fact>
    Public Sub MarkTheOrderReceived()
        ' 'P''1' stores P'1, checking that an ID containing a quote matches exactly its own order.
        Exec("INSERT INTO purchase_order (po_id, po_dt, invStatus_id, location_id) VALUES ('P''1', NOW(), 3, 1), ('P2', NOW(), 3, 1)")
        Dim si As New clsStkIn("tc", 0, "py")
        Assert.True(si.bUpdatePOStatus("P'1", "staff"))
        ' Only P'1 moves to status 8; P2 keeps status 3.
        Assert.Equal("P'1:8 P2:3", Scalar("SELECT GROUP_CONCAT(po_id, ':', invStatus_id ORDER BY po_id SEPARATOR ' ') FROM purchase_order"))
    End Sub

    <Fact>
    Public Sub ConfirmMode_KeepsTheReceivedQuantity_AndRemovesOnlyLinesAddedSinceLoading()
        Dim si As New clsStkIn("tc", 0, "py")
        si.fetchStkInDtl("", New DataGridView, "py")
        Scan(si, "H001", "B1", 3)
        Using New MsgBoxes
            Assert.True(si.bInsertStkIn(New TextBox With {.Text = "SI-1"}, "", "", "2", "S01", "staff", "陳", "陈", "Chan"))
        End Using

        Dim grd As New DataGridView
        ' The loaded B1 line is scanned again (+2) and a new B2 is scanned. In confirm mode, scans
        ' raise only the confirmed quantity: B1 becomes 3/5, and B2 is a new 0/1 line.
        si = Opened("SI-1", True, grd)
        Assert.True(grd.Columns("stkInDtl_herb_qty").ReadOnly)
        Scan(si, "H001", "B1", 2)
        Scan(si, "H001", "B2", 1)
        Dim dv As DataView = si.StkInHerb
        Assert.Equal({"3/5", "0/1"}, dv.Cast(Of DataRowView).Select(Function(r) CDec(r("stkInDtl_herb_qty")).ToString("0.#") & "/" & CDec(r("stkInDtl_confirm_qty")).ToString("0.#")).ToArray())
        Using boxes As New MsgBoxes
            ' The loaded line is refused with a single message. The B2 line, added since loading,
            ' goes without a message, leaving one line.
            si.removeHerb(0)
            si.removeHerb(1)
            Assert.Equal({"不可刪除藥物"}, boxes.Texts)
        End Using
        Assert.Equal(1, dv.Count)
    End Sub

    <Fact>
    Public Sub ACompletedStkInIsRefused()
        Dim id As String = Made("PO1", False, 10)
        ' Sets the completed status directly so that the confirm save meets it.
        Exec("UPDATE stock_in SET invStatus_id = 8")
        Dim si As clsStkIn = Opened(id, True)
        si.StkInHerb(0)("stkInDtl_confirm_qty") = 10
        Using boxes As New MsgBoxes
            Assert.False(si.bUpdateStkIn(id, "PO1", "", "8", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"此入庫已經覆核完成, 不可修改"}, boxes.Texts)
        End Using
        ' The refused save left the database as Made wrote it.
        Assert.Equal("H001::0.00:0.00", Lines(id))
    End Sub

    <Fact>
    Public Sub AFailingLineOrCostLeavesNothingOfTheSave()
        Dim si As New clsStkIn("tc", 0, "py")
        si.fetchStkInDtl("", New DataGridView, "py")
        ' A 60-character batch is too long for stkInDtl_batch_no; the failed line leaves no
        ' stock_in row behind.
        Scan(si, "H001", New String("x"c, 60), 1)
        Using boxes As New MsgBoxes
            Assert.False(si.bInsertStkIn(New TextBox With {.Text = "SI-1"}, "", "", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"儲存失敗"}, boxes.Texts)
        End Using
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM stock_in")))

        ' The average cost 9000000000 / 0.5 does not fit herb_cost: the confirmation is undone.
        Dim id As String = Made("PO1", False, 10, 5)
        si = Opened(id, True)
        ' 10 of H001 for 25 passes, while 0.5 of H002 for 9000000000 gives an average of 1.8e10,
        ' too large for herb_cost.
        si.StkInHerb(0)("stkInDtl_confirm_qty") = 10 : si.StkInHerb(0)("stkInDtl_sub_cost") = 25
        si.StkInHerb(1)("stkInDtl_confirm_qty") = 0.5 : si.StkInHerb(1)("stkInDtl_sub_cost") = 9000000000D
        Using boxes As New MsgBoxes
            Assert.False(si.bUpdateStkIn(id, "PO1", "", "8", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"儲存失敗"}, boxes.Texts)
        End Using
        ' The status, the lines and herb_cost all stay as they were before the confirmation.
        Assert.Equal(2, CInt(Scalar("SELECT invStatus_id FROM stock_in WHERE stkIn_id = @p0", id)))
        Assert.Equal("H001::0.00:0.00 H002::0.00:0.00", Lines(id))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM herb_cost")))
        Assert.Contains("Data too long for column 'stkInDtl_batch_no'", NewLog())
        Assert.Contains("Out of range value for column 'herb_cost'", NewLog())
    End Sub

    <Fact>
    Public Sub ATypedIDAlreadyUsedIsRefused()
        Dim id As String = Made("PO1", False, 10)
        Dim si As New clsStkIn("en", 0, "py")
        si.fetchStkInDtl("", New DataGridView, "py")
        si.addHerb(Herb("H001"), si.StkInHerb, 1, Barcodes())
        Using boxes As New MsgBoxes
            ' The typed ID is already Made's stock-in, so the save is refused and only Made's
            ' single detail line exists.
            Assert.False(si.bInsertStkIn(New TextBox With {.Text = id}, "", "", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"Duplicated Stock-in ID"}, boxes.Texts)
        End Using
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM stock_in_detail")))
    End Sub

    <Fact>
    Public Sub WarningsFollowTheOrderedQuantity_NoStopsTheSave()
        ' Ordered 10 of H001 and 5 of H002, so the ordered column is shown.
        Dim id As String = Made("PO1", False, 10, 5)
        Dim grd As New DataGridView
        Dim si As clsStkIn = Opened(id, False, grd)
        Assert.True(si.bShowPOQty(si.StkInHerb))
        Assert.True(grd.Columns("stkInDtl_po_qty").Visible)
        ' 8 of H001 is less than the 10 ordered, and the 6 of H002 scanned is more than the 5
        ' ordered; the warning lists the over line first, then the under line.
        si.addHerb(Herb("H001"), si.StkInHerb, 8, Barcodes(), Nothing, True)
        Scan(si, "H002", "B1", 6, True)
        Assert.Equal("", NewLog())
        ' MsgBoxes(False) answers No, so the update returns False and nothing is written.
        Using boxes As New MsgBoxes(False)
            Assert.False(si.bUpdateStkIn(id, "PO1", "", "3", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"以下藥物的入庫量大於訂購量," & vbCrLf & "<黃芪>" & vbCrLf & "以下藥物的入庫量小於訂購量," & vbCrLf & "<當歸>" & vbCrLf & "是否繼續?"}, boxes.Texts)
        End Using
        Assert.Equal("H001::0.00:0.00 H002::0.00:0.00", Lines(id))
        ' Answering yes saves 8 and 6, received and confirmed alike.
        Using New MsgBoxes(True)
            Assert.True(si.bUpdateStkIn(id, "PO1", "", "3", "S01", "staff", "陳", "陈", "Chan"))
        End Using
        Assert.Equal("H001::8.00:8.00 H002:B1:6.00:6.00", Lines(id))

        ' A line received by hand has no ordered quantity: a zero there asks instead.
        si = New clsStkIn("tc", 0, "py")
        si.fetchStkInDtl("", New DataGridView, "py")
        ' A zero quantity on a line with no order raises the zero warning instead; answering No
        ' keeps the count at Made's one row.
        si.addHerb(Herb("H001"), si.StkInHerb, 0, Barcodes())
        Using boxes As New MsgBoxes(False)
            Assert.False(si.bInsertStkIn(New TextBox With {.ReadOnly = True}, "", "", "2", "S01", "staff", "陳", "陈", "Chan"))
            Assert.Equal({"以下藥物的入庫量是零," & vbCrLf & "<當歸>" & vbCrLf & "是否繼續?"}, boxes.Texts)
        End Using
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM stock_in")))
    End Sub

End Class
