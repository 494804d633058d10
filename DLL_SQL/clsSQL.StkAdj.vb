''' <summary>
''' Stock adjustments (clsStkAdj): the records in stock_adjust, their lines in stock_adjust_detail.
''' </summary>
Partial Public Class clsSQL

    ''' <summary>
    ''' The line columns clsStkAdj fills, binds and saves, after stkAdjDtl_id and stkAdj_id.
    ''' </summary>
    Private ReadOnly sStkAdjDtlCols() As String = {"herb_id",
        "stkAdjDtl_herb_name_tc", "stkAdjDtl_herb_name_sc", "stkAdjDtl_herb_name_en_lt", "stkAdjDtl_herb_name_en_py",
        "stkAdjDtl_herb_brand_tc", "stkAdjDtl_herb_brand_sc", "stkAdjDtl_herb_brand_en",
        "stkAdjDtl_current_stk", "stkAdjDtl_current_stk_unit_tc", "stkAdjDtl_current_stk_unit_sc", "stkAdjDtl_current_stk_unit_en",
        "stkAdjDtl_herb_qty", "stkAdjDtl_herb_unit_tc", "stkAdjDtl_herb_unit_sc", "stkAdjDtl_herb_unit_en",
        "stkAdjDtl_confirm_qty", "stkAdjDtl_confirm_unit_tc", "stkAdjDtl_confirm_unit_sc", "stkAdjDtl_confirm_unit_en",
        "stkAdjDtl_adj_qty", "stkAdjDtl_adj_unit_tc", "stkAdjDtl_adj_unit_sc", "stkAdjDtl_adj_unit_en",
        "stkAdjDtl_reason"}

    ''' <summary>
    ''' Every adjustment of every location, with its status names and location name.
    ''' </summary>
    Public Function fetchStkAdj() As MySqlCommand
        ' The inner join on inv_status keeps only records whose status has a 'stkAdj' row, so a
        ' record with any other status id is not listed. The left join on location keeps records
        ' with no matching location, with location_name null. Records are sorted newest date
        ' first, and for the same date the higher id comes first.
        Return cmd("SELECT stkAdj_id, stkAdj_staff_id, stkAdj_staff_name_tc, stkAdj_staff_name_sc, stkAdj_staff_name_en, stkAdj_dt," &
                   " stkAdj_confirm_staff_tc, stkAdj_confirm_staff_sc, stkAdj_confirm_staff_en, stkAdj_confirm_dt," &
                   " stock_adjust.invStatus_id, invStatus_name_tc, invStatus_name_sc, invStatus_name_en," &
                   " stkAdj_progress_status, stkAdj_remark, stock_adjust.location_id, location_name FROM stock_adjust" &
                   " JOIN inv_status ON invStatus_type = 'stkAdj' AND inv_status.invStatus_id = stock_adjust.invStatus_id" &
                   " LEFT JOIN location ON location.location_id = stock_adjust.location_id ORDER BY stkAdj_dt DESC, stkAdj_id DESC")
    End Function

    ''' <summary>
    ''' The lines of one adjustment ("-" gives none, with their columns).
    ''' </summary>
    Public Function fetchStkAdjDtl(ByVal psStkAdjID As String) As MySqlCommand
        ' The column list is joined from sStkAdjDtlCols, the same array the insert and update
        ' statements use, so a column added to that array is read, inserted and updated alike, in
        ' the same order.
        Return cmd("SELECT stkAdjDtl_id, stkAdj_id, " & String.Join(", ", sStkAdjDtlCols) & " FROM stock_adjust_detail" &
                   " WHERE stkAdj_id = @id ORDER BY stkAdjDtl_id", "@id", psStkAdjID)
    End Function

    ''' <summary>
    ''' The lines of one adjustment to edit: the same as fetchStkAdjDtl.
    ''' </summary>
    Public Function fetchLoadStkAdjDtl(ByVal psStkAdjID As String) As MySqlCommand
        ' Unlike fetchLoadStkShiftDtl, which recomputes stock from current_stock, this returns the
        ' stock columns as they were saved with the lines.
        Return fetchStkAdjDtl(psStkAdjID)
    End Function

    ''' <summary>
    ''' A new adjustment at this location, dated now.
    ''' </summary>
    Public Function insertStkAdj(ByVal psStkAdjID As String, ByVal psStaffID As String, ByVal psStaff As String, ByVal psStaff_tc As String,
                                 ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        ' CInt runs while the command is built, so a status that is not numeric throws here,
        ' before any statement runs. Unlike insertPO and insertStkShift, this stores psStaff, in
        ' stkAdj_create_staff.
        Return cmd("INSERT INTO stock_adjust (stkAdj_id, stkAdj_dt, invStatus_id, location_id, stkAdj_staff_id, stkAdj_staff_name_tc, stkAdj_staff_name_sc," &
                   " stkAdj_staff_name_en, stkAdj_remark, stkAdj_create_staff) VALUES (@id, NOW(), @status, @loc, @staffID, @tc, @sc, @en, @remark, @staff)",
                   "@id", psStkAdjID, "@status", CInt(psStatus), "@loc", sLocationID, "@staffID", psStaffID,
                   "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en, "@remark", psRemark, "@staff", psStaff)
    End Function

    ''' <summary>
    ''' Rewrites an adjustment. An empty psDate dates it now; status 8 (completed) also writes who
    ''' confirmed it and when.
    ''' </summary>
    Public Function updateStkAdj(ByVal psStkAdjID As String, ByVal psStaffID As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                                 ByVal psConfirmStaff_tc As String, ByVal psConfirmStaff_sc As String, ByVal psConfirmStaff_en As String,
                                 ByVal psDate As String, ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        ' psDate goes to the server as text. An empty string gives NOW(); any other text is
        ' written to stkAdj_dt as given, and MariaDB reads it as a date. The confirm columns test
        ' the @status parameter, not the column, so assigning invStatus_id at the end does not
        ' change them. With status 8, the confirming names and stkAdj_confirm_dt = NOW() are
        ' written; any other status keeps the earlier values.
        Return cmd("UPDATE stock_adjust SET stkAdj_staff_id = @staffID, stkAdj_staff_name_tc = @tc, stkAdj_staff_name_sc = @sc, stkAdj_staff_name_en = @en," &
                   " stkAdj_dt = IF(@dt = '', NOW(), @dt), stkAdj_confirm_staff_tc = IF(@status = 8, @ctc, stkAdj_confirm_staff_tc)," &
                   " stkAdj_confirm_staff_sc = IF(@status = 8, @csc, stkAdj_confirm_staff_sc), stkAdj_confirm_staff_en = IF(@status = 8, @cen, stkAdj_confirm_staff_en)," &
                   " stkAdj_confirm_dt = IF(@status = 8, NOW(), stkAdj_confirm_dt), stkAdj_remark = @remark, invStatus_id = @status WHERE stkAdj_id = @id",
                   "@staffID", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en, "@dt", psDate,
                   "@ctc", psConfirmStaff_tc, "@csc", psConfirmStaff_sc, "@cen", psConfirmStaff_en, "@remark", psRemark, "@status", CInt(psStatus), "@id", psStkAdjID)
    End Function

    Public Function insertStkAdjDtl(ByVal psStkAdjID As String, ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        ' Each placeholder is named after its column, so herb_id gives @herb_id. withLine is
        ' handed the row and the same array these names come from. psStaff is kept in
        ' stkAdjDtl_update_staff.
        Return withLine(cmd("INSERT INTO stock_adjust_detail (stkAdj_id, stkAdjDtl_update_staff, " & String.Join(", ", sStkAdjDtlCols) & ")" &
                                 " VALUES (@id, @staff, @" & String.Join(", @", sStkAdjDtlCols) & ")", "@id", psStkAdjID, "@staff", psStaff), pdr, sStkAdjDtlCols)
    End Function

    Public Function updateStkAdjDtl(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        ' Each column becomes "c = @c", for example stkAdjDtl_reason = @stkAdjDtl_reason. @staff
        ' and @dtlID share no name with these placeholders. The line is found by the stkAdjDtl_id
        ' the row holds.
        Return withLine(cmd("UPDATE stock_adjust_detail SET stkAdjDtl_update_staff = @staff, " &
                                 String.Join(", ", sStkAdjDtlCols.Select(Function(c) c & " = @" & c)) & " WHERE stkAdjDtl_id = @dtlID",
                                 "@staff", psStaff, "@dtlID", pdr("stkAdjDtl_id")), pdr, sStkAdjDtlCols)
    End Function

    Public Function deleteStkAdjDtl(ByVal pdr As DataRow) As MySqlCommand
        ' Only the line is removed; the adjustment's header row is not touched.
        Return cmd("DELETE FROM stock_adjust_detail WHERE stkAdjDtl_id = @dtlID", "@dtlID", pdr("stkAdjDtl_id"))
    End Function

    ''' <summary>
    ''' Voids an adjustment (status 9).
    ''' </summary>
    Public Function cancelStkAdj(ByVal psStkAdjID As String, ByVal psStaff As String) As MySqlCommand
        ' The lines are left as they are. Unlike the other cancel statements, this one stores the
        ' voiding staff.
        Return cmd("UPDATE stock_adjust SET invStatus_id = 9, stkAdj_void_staff = @staff WHERE stkAdj_id = @id", "@staff", psStaff, "@id", psStkAdjID)
    End Function

End Class
