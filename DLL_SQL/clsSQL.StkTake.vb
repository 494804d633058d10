''' <summary>
''' The stock take's statements: its list, its detail view, its count sheet and its saves.
''' </summary>
Partial Public Class clsSQL

    ''' <summary>
    ''' Every location's stock takes with their status and location names.
    ''' </summary>
    Public Function fetchStkTake() As MySqlCommand
        Return cmd("SELECT stock_take.*, inv_status.invStatus_name_tc AS invStatus_name, inv_status.invStatus_name_tc, inv_status.invStatus_name_sc, inv_status.invStatus_name_en," &
                   " location.location_name FROM stock_take" &
                   " JOIN inv_status ON inv_status.invStatus_type = 'stkTake' AND inv_status.invStatus_id = stock_take.invStatus_id" &
                   " LEFT JOIN location ON location.location_id = stock_take.location_id" &
                   " ORDER BY stock_take.stkTake_dt DESC, stock_take.stkTake_id")
    End Function

    ''' <summary>
    ''' A saved stock take's lines for the read-only detail view; the variance is the confirmed
    ''' count (else the count) less the stock when the sheet was made.
    ''' </summary>
    Public Function fetchStkTakeDtl(ByVal psStkTakeID As String, ByVal psItemEngName As String) As MySqlCommand
        Return cmd("SELECT 0 AS ID, d.stkTakeDtl_id, d.stkTake_id, d.herb_id, herb.herb_name_tc AS stkTakeDtl_herb_name, herb.herb_brand_tc AS stkTakeDtl_herb_brand," &
                   " d.stkTakeDtl_current_stk, d.stkTakeDtl_herb_qty, d.stkTakeDtl_confirm_qty," &
                   " IFNULL(d.stkTakeDtl_confirm_qty, d.stkTakeDtl_herb_qty) - d.stkTakeDtl_current_stk AS stkTakeDtl_diff_qty," &
                   " herb.herb_stk_unit_tc AS stkTakeDtl_current_stk_unit, herb.herb_stk_unit_tc AS stkTakeDtl_herb_unit," &
                   " herb.herb_stk_unit_tc AS stkTakeDtl_confirm_unit, herb.herb_stk_unit_tc AS stkTakeDtl_diff_unit" &
                   " FROM stock_take_detail d JOIN herb ON herb.herb_id = d.herb_id WHERE d.stkTake_id = @id ORDER BY d.stkTakeDtl_id", "@id", psStkTakeID)
    End Function

    ''' <summary>
    ''' A new count sheet: every herb, its count and confirmed count starting at this location's
    ''' stock (0 where it has none), so an uncounted line has no variance.
    ''' </summary>
    Public Function fetchNewStkTakeDtl(ByVal psItemEngName As String) As MySqlCommand
        Return cmd("SELECT 0 AS ID, 0 AS MODI, CAST(NULL AS SIGNED) AS stkTakeDtl_id, '' AS stkTake_id, herb.herb_id, " & sStkTakeSheetColumns() & "," &
                   " IFNULL(current_stock.currentStk_herb_stk, 0) AS stkTakeDtl_current_stk, IFNULL(current_stock.currentStk_herb_stk, 0) AS stkTakeDtl_herb_qty," &
                   " IFNULL(current_stock.currentStk_herb_stk, 0) AS stkTakeDtl_herb_cal_qty, CAST(NULL AS DECIMAL(12,2)) AS stkTakeDtl_confirm_qty," &
                   " CAST(0 AS DECIMAL(12,2)) AS stkTakeDtl_diff_qty, 1 AS bEqual FROM herb" & sStkTakeSheetJoins() &
                   " ORDER BY IF(@eng = 'lt', herb.herb_name_en_lt, herb.herb_name_en_py), herb.herb_id", "@loc", sLocationID, "@eng", psItemEngName)
    End Function

    ''' <summary>
    ''' A saved count sheet. MODI marks a line whose count differs from the stock it was made
    ''' with, bEqual a line whose stock has not moved since. In confirm mode the confirmed count
    ''' starts at the count and the variance follows it; otherwise the variance follows the count.
    ''' </summary>
    Public Function fetchLoadStkTakeDtl(ByVal psStkTakeID As String, ByVal pbConfirmMode As Boolean) As MySqlCommand
        Return cmd("SELECT 0 AS ID, IF(d.stkTakeDtl_herb_qty <> d.stkTakeDtl_current_stk, 1, 0) AS MODI, d.stkTakeDtl_id, d.stkTake_id, herb.herb_id, " & sStkTakeSheetColumns() & "," &
                   " d.stkTakeDtl_current_stk, d.stkTakeDtl_herb_qty, d.stkTakeDtl_herb_qty AS stkTakeDtl_herb_cal_qty," &
                   " IF(@confirm, IFNULL(d.stkTakeDtl_confirm_qty, d.stkTakeDtl_herb_qty), d.stkTakeDtl_confirm_qty) AS stkTakeDtl_confirm_qty," &
                   " IF(@confirm, IFNULL(d.stkTakeDtl_confirm_qty, d.stkTakeDtl_herb_qty), d.stkTakeDtl_herb_qty) - d.stkTakeDtl_current_stk AS stkTakeDtl_diff_qty," &
                   " IF(IFNULL(current_stock.currentStk_herb_stk, 0) = d.stkTakeDtl_current_stk, 1, 0) AS bEqual" &
                   " FROM stock_take_detail d JOIN herb ON herb.herb_id = d.herb_id" & sStkTakeSheetJoins() &
                   " WHERE d.stkTake_id = @id ORDER BY d.stkTakeDtl_id", "@loc", sLocationID, "@id", psStkTakeID, "@confirm", pbConfirmMode)
    End Function

    ''' <summary>
    ''' The herb's names, brands, status, function, stock now and stock units, as the sheet names them.
    ''' </summary>
    Private Function sStkTakeSheetColumns() As String
        Dim s As String = "herb.herb_name_tc AS stkTakeDtl_herb_name_tc, herb.herb_name_sc AS stkTakeDtl_herb_name_sc," &
                          " herb.herb_name_en_lt AS stkTakeDtl_herb_name_en_lt, herb.herb_name_en_py AS stkTakeDtl_herb_name_en_py," &
                          " herb.func_id, herb.herb_status, IF(herb.herb_status = 0, '停用', '使用中') AS herb_status_name," &
                          " herb_function.func_name_tc, herb_function.func_name_sc, herb_function.func_name_en," &
                          " IFNULL(current_stock.currentStk_herb_stk, 0) AS REAL_stkTakeDtl_current_stk"
        For Each sLang As String In {"tc", "sc", "en"}
            s &= ", herb.herb_brand_" & sLang & " AS stkTakeDtl_herb_brand_" & sLang
            For Each sQty As String In {"herb", "current_stk", "herb_cal", "confirm", "diff"}
                s &= ", herb.herb_stk_unit_" & sLang & " AS stkTakeDtl_" & sQty & "_unit_" & sLang
            Next
        Next
        Return s
    End Function

    Private Function sStkTakeSheetJoins() As String
        Return " LEFT JOIN current_stock ON current_stock.herb_id = herb.herb_id AND current_stock.location_id = @loc" &
               " LEFT JOIN herb_function ON herb_function.func_id = herb.func_id"
    End Function

    ''' <summary>
    ''' The herb functions, their names as func_name.
    ''' </summary>
    Public Function fetchFunction() As MySqlCommand
        Return cmd("SELECT func_id, func_name_tc AS func_name FROM herb_function ORDER BY func_id")
    End Function

    ''' <summary>
    ''' A new stock take of this location, dated now.
    ''' </summary>
    Public Function insertStkTake(ByVal psStkTakeID As String, ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String,
                                  ByVal psStaff_en As String, ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("INSERT INTO stock_take (stkTake_id, stkTake_dt, invStatus_id, location_id, stkTake_staff_id, stkTake_staff_name_tc, stkTake_staff_name_sc, stkTake_staff_name_en, stkTake_remark)" &
                   " VALUES (@id, NOW(), @status, @loc, @staff_id, @tc, @sc, @en, @remark)",
                   "@id", psStkTakeID, "@status", psStatus, "@loc", sLocationID, "@staff_id", psStaff_id, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en, "@remark", psRemark)
    End Function

    Public Function insertStkTakeDtl(ByVal psStkTakeID As String, ByVal pdr As DataRow, ByVal psStaff As String, ByVal psItemEngName As String) As MySqlCommand
        Return cmd("INSERT INTO stock_take_detail (stkTake_id, herb_id, stkTakeDtl_current_stk, stkTakeDtl_herb_qty, stkTakeDtl_confirm_qty) VALUES (@id, @herb, @stk, @qty, @confirm)",
                   "@id", psStkTakeID, "@herb", pdr("herb_id"), "@stk", pdr("stkTakeDtl_current_stk"), "@qty", pdr("stkTakeDtl_herb_cal_qty"), "@confirm", pdr("stkTakeDtl_confirm_qty"))
    End Function

    ''' <summary>
    ''' The header's staff, confirming staff, confirm date (NULL when "") , remark and status.
    ''' </summary>
    Public Function updateStkTake(ByVal psStkTakeID As String, ByVal psStaff_id As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                                  ByVal psConfirm_tc As String, ByVal psConfirm_sc As String, ByVal psConfirm_en As String, ByVal psConfirm_dt As String,
                                  ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("UPDATE stock_take SET stkTake_staff_id = @staff_id, stkTake_staff_name_tc = @tc, stkTake_staff_name_sc = @sc, stkTake_staff_name_en = @en," &
                   " stkTake_confirm_staff_tc = @ctc, stkTake_confirm_staff_sc = @csc, stkTake_confirm_staff_en = @cen, stkTake_confirm_dt = NULLIF(@dt, '')," &
                   " stkTake_remark = @remark, invStatus_id = @status WHERE stkTake_id = @id",
                   "@staff_id", psStaff_id, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en, "@ctc", psConfirm_tc, "@csc", psConfirm_sc, "@cen", psConfirm_en,
                   "@dt", psConfirm_dt, "@remark", psRemark, "@status", psStatus, "@id", psStkTakeID)
    End Function

    Public Function updateStkTakeDtl(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE stock_take_detail SET stkTakeDtl_herb_qty = @qty, stkTakeDtl_confirm_qty = @confirm WHERE stkTakeDtl_id = @id",
                   "@qty", pdr("stkTakeDtl_herb_cal_qty"), "@confirm", pdr("stkTakeDtl_confirm_qty"), "@id", pdr("stkTakeDtl_id"))
    End Function

    Public Function cancelStkTake(ByVal psStkTakeID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE stock_take SET invStatus_id = 9 WHERE stkTake_id = @id", "@id", psStkTakeID)
    End Function

End Class
