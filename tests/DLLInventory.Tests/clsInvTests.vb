''' <summary>
''' The inventory helpers, through clsInv as the clinic program calls it.
''' </summary>
Public Class clsInvTests
    Inherits LoggedTest

    ''' <summary>
    ''' Every test here starts from the listed tables emptied and from settings rewritten by name.
    ''' The minimum-stock settings become 100, the inv_autocal settings become 1, and all others
    ''' become 3. The 100 is the usage threshold and the 3 the month count behind the low-stock
    ''' figures below.
    ''' </summary>
    Public Sub New()
        Reset("herb", "current_stock", "herb_cost", "purchase_order", "dispense", "dispense_detail", "registration")
        Exec("UPDATE general_setting SET genSet_val = CASE WHEN genSet_name LIKE '%minstk' THEN '100' WHEN genSet_name LIKE 'inv_autocal%' THEN '1' ELSE '3' END")
        ' H001 is the herb under its minimum (50 against 60). Its weight of 500 scales stock-ins
        ' and shifts, its barcode is what drAddHerb finds, and 70 is the figure read back
        ' unchanged from location 2 after a stock-in.
        AddHerb("H001", "當歸", "農本方", 50, pdWeight:=500, pdMinStk:=60, pdOtherStock:=70, psBarcode:="4891234")
        ' H002 sits above its minimum of 10, so it only turns up short through dispensing. Its
        ' weight of 100 makes a stock-in of 1 add 100.
        AddHerb("H002", "黃芪", "其他", 80, pdWeight:=100, pdMinStk:=10)
    End Sub

    ''' <summary>
    ''' Builds a clsInv in the given language with its herb list filled. In these tests HerbTable,
    ''' drAddHerb and filterHerb are only used after a refreshHerb call, and the grid passed here is
    ''' thrown away.
    ''' </summary>
    Private Function Loaded(Optional ByVal psLang As String = "tc") As clsInv
        Dim inv As New clsInv(psLang, 0)
        inv.refreshHerb(New DataGridView, "py")
        Return inv
    End Function

    ''' <summary>
    ''' refreshHerb binds a DataView of the herbs and titles column 1 in the class's language. It
    ''' binds that column to the name field carrying the given suffix. The stock column holds H001's
    ''' 50, not the 70 kept for location 2.
    ''' </summary>
    <Fact>
    Public Sub RefreshHerbShowsHerbsWithThisLocationsStock_AndReloadTakesLastMonthsCost()
        Dim grd As New DataGridView
        Dim inv As New clsInv("en", 0)
        inv.refreshHerb(grd, "lt")
        Dim dv As DataView = CType(grd.DataSource, DataView)
        Assert.Equal(2, dv.Count)
        Assert.Equal("Name", grd.Columns(1).HeaderText)
        Assert.Equal("herb_name_en_lt", grd.Columns(1).DataPropertyName)
        Assert.Equal(50D, CDec(inv.HerbTable.Select("herb_id = 'H001'")(0)("currentStk_herb_stk")))

        ' Last month is computed from the clock, so in January the row lands in the previous year.
        ' reloadHerb refreshes HerbTable in place, and a herb with no cost row for that month
        ' reads 0.
        Dim lastMonth As Date = Now.AddMonths(-1)
        Exec("INSERT INTO herb_cost VALUES ('H001', @p0, @p1, 12.5)", lastMonth.Year, lastMonth.Month)
        inv.reloadHerb()
        Assert.Equal(12.5D, CDec(inv.HerbTable.Select("herb_id = 'H001'")(0)("herb_cost")))
        Assert.Equal(0D, CDec(inv.HerbTable.Select("herb_id = 'H002'")(0)("herb_cost")))
    End Sub

    <Fact>
    Public Sub FindAHerbByKeywordBrandAndBarcode()
        Dim inv As clsInv = Loaded()
        Dim dv As New DataView(inv.HerbTable)
        ' The keyword fits only H002, which the brand rules out. A keyword without the barcode
        ' delimiter returns 0.
        Assert.Equal(0, inv.filterHerb("黃", "農本方", dv, Barcodes()))

        ' With True and a brand, selectSuggest narrows the view to that brand's herbs under their
        ' minimum.
        inv.selectSuggest(True, "農本方", dv, 0)
        Assert.Equal(1, dv.Count) ' H001: 50 below its minimum of 60

        Assert.Equal("當歸", inv.drSelectHerb("H001")("herb_name_tc"))
        ' An unknown ID still yields a row, with DBNull in herb_id, while drAddHerb gives Nothing
        ' for an unknown barcode. The two results must therefore be checked differently.
        Assert.Equal(DBNull.Value, inv.drSelectHerb("NONE")("herb_id"))
        Assert.Equal("H001", inv.drAddHerb("4891234")("herb_id"))
        Assert.Null(inv.drAddHerb("NONE"))
        ' bHerbExist takes the ID from the first comma-separated field and returns it when that
        ' herb exists; otherwise it returns an empty string.
        Assert.Equal("H001", inv.bHerbExist("H001,b,c,d,e,f,g,h"))
        Assert.Equal("", inv.bHerbExist("H009"))
    End Sub

    ''' <summary>
    ''' Barcode layout as filterHerb reads it by dynBar_name: fields are split on a comma, three
    ''' fields are expected, and field 1 (counted from zero) holds the herb ID.
    ''' </summary>
    Private Function Barcodes() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("dynBar_name")
        dt.Columns.Add("dynBar_val")
        dt.Rows.Add("delimiter", ",")
        dt.Rows.Add("length", "3")
        dt.Rows.Add("item_id", "1")
        Return dt
    End Function

    <Fact>
    Public Sub FilterHerb_SplitsABarcodeAndTrimsTheASuffix()
        Dim inv As clsInv = Loaded()
        Dim dv As New DataView(inv.HerbTable)
        ' "x, H002 ,y" splits into three fields. Field 1 is trimmed to H002, the view is narrowed
        ' to that herb, and the call returns -1.
        Assert.Equal(-1, inv.filterHerb("x, H002 ,y", "All", dv, Barcodes()))
        Assert.Equal("H002", dv(0)("herb_id"))
        ' With no delimiter the code is cut at its A, which leaves H001, and the call returns 1.
        Assert.Equal(1, inv.filterHerb("H001A9", "All", dv, Barcodes()))
        Assert.Equal("H001", dv(0)("herb_id"))
        Using boxes As New MsgBoxes
            ' Two fields where three are expected is refused with one message box, and the call
            ' returns 0.
            Assert.Equal(0, inv.filterHerb("a,b", "All", dv, Barcodes()))
            Assert.Equal({"條碼格式錯誤"}, boxes.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub ChoiceListsComeWithAll()
        Dim inv As New clsInv("en", 0)
        Dim cmb As New ComboBox
        inv.refreshLocation(cmb)
        Dim dv As DataView = CType(cmb.DataSource, DataView)
        Assert.Equal({"All", "總店", "分店"}, dv.Cast(Of DataRowView).Select(Function(r) CStr(r("location_name"))).ToArray())

        inv.refreshStatus(cmb, "po")
        dv = CType(cmb.DataSource, DataView)
        Assert.Equal({0, 2, 3, 8, 9}, dv.Cast(Of DataRowView).Select(Function(r) CInt(r("invStatus_id"))).ToArray())

        Dim cmbBrand As New ComboBox
        inv.refreshBrand(cmbBrand)
        ' refreshBrand fills Items rather than binding a DataSource, so the test reads Items.
        Assert.Equal({"Nong's", "其他"}, cmbBrand.Items.Cast(Of Object).Select(Function(o) CStr(o)).ToArray())

        ' refreshSearchDate offers each year from the earliest po_dt up to the current one, in
        ' ascending order, even with no order this year. An order two years old therefore gives
        ' three years.
        Exec("INSERT INTO purchase_order (po_id, po_dt, location_id) VALUES ('P1', @p0, 1)", Now.AddYears(-2))
        Dim cmbYear As New ComboBox
        inv.refreshSearchDate("purchase_order", cmbYear)
        Assert.Equal({Now.Year - 2, Now.Year - 1, Now.Year}, cmbYear.Items.Cast(Of Integer).ToArray())
    End Sub

    ''' <summary>
    ''' selectDateAndStatus keeps the whole month of the given date, so the 28 February row at 18:00
    ''' is in and 1 March is out. Passing "0" for status and for location applies no filter on them.
    ''' </summary>
    <Fact>
    Public Sub SelectDateAndStatusFiltersByMonthStatusAndLocation()
        Dim dt As New DataTable
        dt.Columns.Add("po_dt", GetType(Date))
        dt.Columns.Add("invStatus_id", GetType(Integer))
        dt.Columns.Add("location_id", GetType(Integer))
        dt.Rows.Add(#2026-02-10#, 2, 1)
        dt.Rows.Add(#2026-02-28 18:00#, 3, 1)
        dt.Rows.Add(#2026-02-20#, 3, 2)
        dt.Rows.Add(#2026-03-01#, 3, 1)
        Dim dv As New DataView(dt)
        Dim inv As New clsInv("tc", 0)
        inv.selectDateAndStatus(#2026-02-01#, "0", dv, "po", "0")
        Assert.Equal(3, dv.Count)
        ' Status 3 at location 1 leaves only the late-February row.
        inv.selectDateAndStatus(#2026-02-01#, "3", dv, "po", "1")
        Assert.Equal(1, dv.Count)
        Assert.Equal(#2026-02-28 18:00#, dv(0)("po_dt"))
    End Sub

    ''' <summary>
    ''' Order IDs containing a quote work through the lock calls. bUpdateProgressStatus with True
    ''' sets the in-progress mark that makes bNotProgress False, and with False clears it.
    ''' </summary>
    <Fact>
    Public Sub ProgressLockAndFreeID()
        Exec("INSERT INTO purchase_order (po_id, po_dt, location_id) VALUES ('P''1', NOW(), 1)")
        Dim inv As New clsInv("tc", 0)
        Assert.True(inv.bNotProgress("po", "P'1"))
        Assert.True(inv.bUpdateProgressStatus("po", "P'1", True))
        Assert.False(inv.bNotProgress("po", "P'1"))
        Assert.True(inv.bUpdateProgressStatus("po", "P'1", False))
        Assert.True(inv.bNotProgress("po", "P'1"))

        ' bIDExist returns False for an ID already used and True for a free one.
        Assert.False(inv.bIDExist("po", "P'1"))
        Assert.True(inv.bIDExist("po", "P2"))
    End Sub

    ''' <summary>
    ''' bInvalidNumber returns True for an accepted entry and refuses negatives and text.
    ''' bInvalidNumberSTZero accepts negatives but still refuses text. Each refusal shows one
    ''' message in the class's language.
    ''' </summary>
    <Fact>
    Public Sub NumberEntryChecks_RefusalShowsItsMessage()
        Dim inv As New clsInv("en", 0)
        Using boxes As New MsgBoxes
            Assert.True(inv.bInvalidNumber("2.5"))
            Assert.True(inv.bInvalidNumberSTZero("-2.5"))
            Assert.Empty(boxes.Texts)
            Assert.False(inv.bInvalidNumber("-1"))
            Assert.False(inv.bInvalidNumber("abc"))
            Assert.False(inv.bInvalidNumberSTZero("abc"))
            Assert.Equal({"Invalid Input", "Invalid Input", "Input is not numeric"}, boxes.Texts)
        End Using
    End Sub

    ''' <summary>
    ''' The single Double quantity column is named after bUpdateStock's second argument, and that
    ''' name decides how the quantity is applied.
    ''' </summary>
    Private Function Lines(ByVal psCol As String, ByVal ParamArray pRows()() As Object) As DataView
        Dim dt As New DataTable
        dt.Columns.Add("herb_id")
        dt.Columns.Add(psCol, GetType(Double))
        For Each r As Object() In pRows
            dt.Rows.Add(r)
        Next
        Return New DataView(dt)
    End Function

    ''' <summary>
    ''' A stock-in adds quantity times weight: 50 + 3 × 500 = 1550 and 80 + 1 × 100 = 180, with
    ''' location 2 untouched. An adjustment adds the raw quantity: 1550 - 5.5 = 1544.5. A shift
    ''' takes quantity times weight: 1544.5 - 2 × 500 = 544.5.
    ''' </summary>
    <Fact>
    Public Sub UpdateStock_StockInAddsQtyTimesWeight_AdjustmentAddsQty_ShiftTakesQtyTimesWeight()
        Dim inv As clsInv = Loaded()
        Assert.True(inv.bUpdateStock(Lines("stkInDtl_confirm_qty", {"H001", 3}, {"H002", 1}), "stkInDtl_confirm_qty"))
        Assert.Equal(1550D, Stock("H001"))
        Assert.Equal(180D, Stock("H002"))
        Assert.Equal(70D, Stock("H001", 2))
        Assert.True(inv.bUpdateStock(Lines("stkAdjDtl_confirm_qty", {"H001", -5.5}), "stkAdjDtl_confirm_qty"))
        Assert.Equal(1544.5D, Stock("H001"))
        Assert.True(inv.bUpdateStock(Lines("stkShiftDtl_confirm_qty", {"H001", 2}), "stkShiftDtl_confirm_qty"))
        Assert.Equal(544.5D, Stock("H001"))
    End Sub

    <Fact>
    Public Sub UpdateStock_AFailedRowLeavesCurrentStockUnchanged()
        Dim inv As clsInv = Loaded()
        Using boxes As New MsgBoxes
            ' 1.0E+15 is too large for the stock column, so the batch fails. The H001 row before
            ' it is not kept either, one message is shown, and the database error reaches the log.
            Assert.False(inv.bUpdateStock(Lines("stkAdjDtl_confirm_qty", {"H001", 5}, {"H002", 1.0E+15}), "stkAdjDtl_confirm_qty"))
            Assert.Equal({"儲存失敗"}, boxes.Texts)
        End Using
        Assert.Equal(50D, Stock("H001"))
        Assert.Equal(80D, Stock("H002"))
        Assert.Contains("Out of range", NewLog())
    End Sub

    ''' <summary>
    ''' A dispensing of this clinic today.
    ''' </summary>
    Private Sub Dispensed(ByVal psHerbID As String, ByVal pdPresQty As Decimal, ByVal pdQty As Decimal, ByVal psUnit As String, Optional ByVal piDaysAgo As Integer = 0)
        ' The row count gives each call a fresh ID (D0, D1, and so on). The registration date, set
        ' this many days back from today, is what the usage windows below are measured against.
        Dim sID As String = "D" & CStr(Scalar("SELECT COUNT(*) FROM dispense_detail"))
        Exec("INSERT INTO registration VALUES (@p0, @p1)", sID, Now.Date.AddDays(-piDaysAgo))
        Exec("INSERT INTO dispense VALUES (@p0, 1, @p0, 1)", sID)
        Exec("INSERT INTO dispense_detail VALUES (@p0, 1, @p1, @p2, @p3, @p4, @p4, @p4, '已調配')", sID, psHerbID, pdPresQty, pdQty, psUnit)
    End Sub

    <Fact>
    Public Sub LowStockFromMinimumAndFromDispensing()
        Dim inv As New clsInv("tc", 0)
        ' dvLackStkList lists herbs under their own minimum, so H001 (50 below 60) appears and
        ' H002 does not.
        Assert.Equal({"H001"}, inv.dvLackStkList().Cast(Of DataRowView).Select(Function(r) CStr(r("herb_id"))).ToArray())

        Dispensed("H002", 0, 150, "克")
        Assert.False(inv.bCheckInsufficientStock(1, "1")) ' usage 150 - stock 80 = 70, not over 100
        Dispensed("H002", 40.6, 0, "克")                    ' an undispensed line counts its prescribed qty, rounded
        Assert.True(inv.bCheckInsufficientStock(1, "1"))  ' 191 - 80 = 111
        Assert.False(inv.bCheckInsufficientStock(2, "1")) ' 80 not below a monthly 191 / 3 = 63.7
        Assert.False(inv.bCheckInsufficientStock(1, "2")) ' nothing dispensed at location 2

        ' getMinStkLvlList reports min_stk as text. Method 1 gives the 100 setting, and method 2
        ' gives the monthly average 191 / 3 = 63.67, shown to one decimal.
        Dim dtSettings As DataTable = (New DLL_Connection.clsDB("SELECT * FROM general_setting")).DataTable
        Dim dt As DataTable = inv.getMinStkLvlList(dtSettings, 1, "1")
        Assert.Equal("100", dt.Select("herb_id = 'H002'")(0)("min_stk"))
        dt = inv.getMinStkLvlList(dtSettings, 2, "1")
        Assert.Equal("63.7", dt.Select("herb_id = 'H002'")(0)("min_stk"))
    End Sub

    ''' <summary>
    ''' Both methods count back from today by registration date: method 1 over one month, method 2
    ''' over the 3 months set in the constructor. Once inside the window, 300 - 80 = 220 is over
    ''' 100.
    ''' </summary>
    <Fact>
    Public Sub UsageWindows_BothMethodsCountMonths()
        Dispensed("H002", 0, 300, "克", piDaysAgo:=40)
        Dim inv As New clsInv("tc", 0)
        Assert.False(inv.bCheckInsufficientStock(1, "1")) ' 40 days back is outside 1 month
        Assert.True(inv.bCheckInsufficientStock(2, "1"))  ' but inside 3 months: 80 below 100
        Exec("UPDATE registration SET reg_start_time = @p0", Now.Date.AddDays(-20))
        Assert.True(inv.bCheckInsufficientStock(1, "1"))  ' 20 days back is inside 1 month
    End Sub

    ''' <summary>
    ''' Usage is summed in the herb's prescription unit: 6 + 3 + 1.2 = 10.2. Method 2 spreads that
    ''' over 3 months, giving 3.4, and method 3 gives no rows.
    ''' </summary>
    <Fact>
    Public Sub UnitConversion_SumsAHerbsUsageInItsPrescriptionUnit()
        Exec("UPDATE herb SET herb_pres_unit_tc = '克(濃)', herb_ratio = 5 WHERE herb_id = 'H002'")
        Dispensed("H002", 0, 30, "克")     ' 6.0 concentrated grams
        Dispensed("H002", 0, 3, "克(濃)")  ' 3
        Dispensed("H002", 0, 2, "錢")      ' 6 g, 1.2 concentrated grams
        Dim inv As New clsInv("tc", 0)
        Dim dtSettings As DataTable = (New DLL_Connection.clsDB("SELECT * FROM general_setting")).DataTable
        Assert.Equal("3.4", inv.getMinStkLvlList(dtSettings, 2, "1").Select("herb_id = 'H002'")(0)("min_stk"))
        Assert.Equal(0, inv.getMinStkLvlList(dtSettings, 3, "1").Rows.Count)
    End Sub

    ''' <summary>
    ''' fetchHerbCost keeps only the year and month asked for, so June's H001 cost is left out.
    ''' </summary>
    <Fact>
    Public Sub AMonthsHerbCost()
        Exec("INSERT INTO herb_cost VALUES ('H001', 2026, 5, 8.8), ('H002', 2026, 5, 3.3), ('H001', 2026, 6, 9.9)")
        Dim db As DLL_Connection.clsDB = New clsInv("tc", 0).fetchHerbCost("2026", "5")
        Assert.Equal(2, db.DataTable.Rows.Count)
        Assert.Equal(8.8D, CDec(db.DataTable.Select("herb_id = 'H001'")(0)("herb_cost")))
    End Sub

    ''' <summary>
    ''' checkItemWeight compares the entry with the herb's weight (500 for H001). checkItemRatio
    ''' does the same against H002's ratio, which matches 1 as AddHerb leaves it.
    ''' </summary>
    <Fact>
    Public Sub ItemRatioAndWeightCheck()
        Dim inv As New clsInv("tc", 0)
        Assert.True(inv.checkItemWeight("500", "H001"))
        Assert.False(inv.checkItemWeight("100", "H001"))
        Assert.True(inv.checkItemRatio("1", "H002"))
        Assert.False(inv.checkItemRatio("5", "H002"))
    End Sub

    ''' <summary>
    ''' refreshHerb lays out its 26 columns with default widths, so a width the user set is lost.
    ''' arrColWidth, saved before the refresh, and setColWidth, applied after it, bring the 200
    ''' back.
    ''' </summary>
    <Fact>
    Public Sub ColumnWidthsKeptAcrossARefresh()
        Dim inv As New clsInv("tc", 0)
        Dim grd As New DataGridView
        inv.refreshHerb(grd, "py")
        grd.Columns(1).Width = 200
        Dim arr As ArrayList = inv.arrColWidth(grd)
        inv.refreshHerb(grd, "py")
        Assert.Equal(120, grd.Columns(1).Width)
        Assert.Equal(26, grd.Columns.Count)
        inv.setColWidth(arr, grd)
        Assert.Equal(200, grd.Columns(1).Width)
    End Sub

End Class
