''' <summary>
''' Stock shifts (clsStkShift): the records in stock_shift, their lines in stock_shift_detail. A
''' shift leaves this location for the location it names.
''' </summary>
Partial Public Class clsSQL

    ''' <summary>
    ''' The line columns clsStkShift fills, binds and saves, after stkShiftDtl_id and stkShift_id.
    ''' </summary>
    Private ReadOnly sStkShiftDtlCols() As String = {"herb_id",
        "stkShiftDtl_herb_name_tc", "stkShiftDtl_herb_name_sc", "stkShiftDtl_herb_name_en_lt", "stkShiftDtl_herb_name_en_py",
        "stkShiftDtl_herb_brand_tc", "stkShiftDtl_herb_brand_sc", "stkShiftDtl_herb_brand_en",
        "stkShiftDtl_current_stk", "stkShiftDtl_current_stk_unit_tc", "stkShiftDtl_current_stk_unit_sc", "stkShiftDtl_current_stk_unit_en",
        "stkShiftDtl_herb_qty", "stkShiftDtl_herb_unit_tc", "stkShiftDtl_herb_unit_sc", "stkShiftDtl_herb_unit_en",
        "stkShiftDtl_confirm_qty", "stkShiftDtl_confirm_unit_tc", "stkShiftDtl_confirm_unit_sc", "stkShiftDtl_confirm_unit_en",
        "stkShiftDtl_shift_qty", "stkShiftDtl_shift_unit_tc", "stkShiftDtl_shift_unit_sc", "stkShiftDtl_shift_unit_en",
        "stkShiftDtl_batch_no", "stkShiftDtl_expiry_date", "stkShiftDtl_weight", "stkShiftDtl_ratio",
        "stkShiftDtl_bottle_id", "stkShiftDtl_country", "stkShiftDtl_version", "stkShiftDtl_barcode"}

    ''' <summary>
    ''' Every shift of every location, with its status names and the origin's location name.
    ''' </summary>
    Public Function fetchStkShift() As MySqlCommand
        Return cmd("SELECT stkShift_id, stkShift_staff_id, stkShift_staff_name_tc, stkShift_staff_name_sc, stkShift_staff_name_en," &
                   " stkShift_location_name, stkShift_location_id, stkShift_dt, stkShift_confirm_staff_tc, stkShift_confirm_staff_sc, stkShift_confirm_staff_en," &
                   " stkShift_confirm_dt, stock_shift.invStatus_id, invStatus_name_tc, invStatus_name_sc, invStatus_name_en," &
                   " stkShift_progress_status, stkShift_remark, stock_shift.location_id, location_name FROM stock_shift" &
                   " JOIN inv_status ON invStatus_type = 'stkShift' AND inv_status.invStatus_id = stock_shift.invStatus_id" &
                   " LEFT JOIN location ON location.location_id = stock_shift.location_id ORDER BY stkShift_dt DESC, stkShift_id DESC")
    End Function

    ''' <summary>
    ''' The lines of one shift as saved, for the detail view. The expiry date comes as yyyy/MM/dd
    ''' text, the form clsStkShift writes and compares.
    ''' </summary>
    Public Function fetchStkShiftDtl(ByVal psStkShiftID As String) As MySqlCommand
        Return cmd("SELECT d.stkShiftDtl_id, d.stkShift_id, " & stkShiftDtlSelect(False) & " FROM stock_shift_detail d" &
                   " WHERE d.stkShift_id = @id ORDER BY d.stkShiftDtl_id", "@id", psStkShiftID)
    End Function

    ''' <summary>
    ''' The lines of one shift to edit ("-" gives none, with the columns): the current stock is this
    ''' location's stock now, in the herb's units, and stkShiftDtl_shift_qty what is left of it after
    ''' the confirmed quantities of all the shift's lines of the herb (not below 0), as addHerb and
    ''' removeHerb keep it.
    ''' </summary>
    Public Function fetchLoadStkShiftDtl(ByVal psStkShiftID As String) As MySqlCommand
        Return cmd("SELECT d.stkShiftDtl_id, d.stkShift_id, " & stkShiftDtlSelect(True) & " FROM stock_shift_detail d" &
                   " JOIN herb ON herb.herb_id = d.herb_id" &
                   " LEFT JOIN current_stock cs ON cs.herb_id = d.herb_id AND cs.location_id = @loc" &
                   " WHERE d.stkShift_id = @id ORDER BY d.stkShiftDtl_id", "@loc", sLocationID, "@id", psStkShiftID)
    End Function

    ''' <summary>
    ''' The line columns to select from d; pbLive gives the stock columns as fetchLoadStkShiftDtl does.
    ''' </summary>
    Private Function stkShiftDtlSelect(ByVal pbLive As Boolean) As String
        Dim sStk As String = "IFNULL(cs.currentStk_herb_stk, 0) / herb.herb_weight"
        Dim arr As New List(Of String)
        For Each c As String In sStkShiftDtlCols
            Dim s As String = "d." & c
            Select Case c
                Case "stkShiftDtl_expiry_date"
                    s = "DATE_FORMAT(d." & c & ", '%Y/%m/%d') AS " & c
                Case "stkShiftDtl_current_stk"
                    If pbLive Then s = sStk & " AS " & c
                Case "stkShiftDtl_shift_qty"
                    If pbLive Then s = "GREATEST(" & sStk & " - (SELECT SUM(o.stkShiftDtl_confirm_qty) FROM stock_shift_detail o" &
                                       " WHERE o.stkShift_id = d.stkShift_id AND o.herb_id = d.herb_id), 0) AS " & c
            End Select
            arr.Add(s)
        Next
        Return String.Join(", ", arr)
    End Function

    ''' <summary>
    ''' A new shift from this location to psLocationID (psLocation its name), dated now. psStaff is
    ''' not stored: nothing reads it.
    ''' </summary>
    Public Function insertStkShift(ByVal psStkShiftID As String, ByVal psStaffID As String, ByVal psStaff As String, ByVal psStaff_tc As String,
                                   ByVal psStaff_sc As String, ByVal psStaff_en As String, ByVal psLocation As String, ByVal psLocationID As String,
                                   ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("INSERT INTO stock_shift (stkShift_id, stkShift_dt, invStatus_id, location_id, stkShift_staff_id, stkShift_staff_name_tc, stkShift_staff_name_sc," &
                   " stkShift_staff_name_en, stkShift_location_name, stkShift_location_id, stkShift_remark)" &
                   " VALUES (@id, NOW(), @status, @loc, @staffID, @tc, @sc, @en, @to, @toID, @remark)",
                   "@id", psStkShiftID, "@status", CInt(psStatus), "@loc", sLocationID, "@staffID", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc,
                   "@en", psStaff_en, "@to", psLocation, "@toID", If(psLocationID = "", Nothing, psLocationID), "@remark", psRemark)
    End Function

    ''' <summary>
    ''' Rewrites a shift: creator, destination, remark and status. psDate "" dates it now, otherwise
    ''' it keeps that date; status 8 (completed) also writes who confirmed it (psConfirm_) and when.
    ''' psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function updateStkShift(ByVal psStkShiftID As String, ByVal psStaffID As String, ByVal psStaff As String,
                                   ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                                   ByVal psConfirm_tc As String, ByVal psConfirm_sc As String, ByVal psConfirm_en As String,
                                   ByVal psDate As String, ByVal psLocation As String, ByVal psLocationID As String,
                                   ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("UPDATE stock_shift SET stkShift_staff_id = @staffID, stkShift_staff_name_tc = @tc, stkShift_staff_name_sc = @sc, stkShift_staff_name_en = @en," &
                   " stkShift_dt = IFNULL(@dt, NOW()), stkShift_location_name = @to, stkShift_location_id = @toID, stkShift_remark = @remark, invStatus_id = @status," &
                   " stkShift_confirm_staff_tc = IF(@status = 8, @ctc, stkShift_confirm_staff_tc), stkShift_confirm_staff_sc = IF(@status = 8, @csc, stkShift_confirm_staff_sc)," &
                   " stkShift_confirm_staff_en = IF(@status = 8, @cen, stkShift_confirm_staff_en), stkShift_confirm_dt = IF(@status = 8, NOW(), stkShift_confirm_dt)" &
                   " WHERE stkShift_id = @id",
                   "@staffID", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en, "@dt", If(psDate = "", Nothing, CObj(CDate(psDate))),
                   "@to", psLocation, "@toID", If(psLocationID = "", Nothing, psLocationID), "@remark", psRemark, "@status", CInt(psStatus),
                   "@ctc", psConfirm_tc, "@csc", psConfirm_sc, "@cen", psConfirm_en, "@id", psStkShiftID)
    End Function

    ''' <summary>
    ''' Inserts one line of the grid under psStkShiftID. psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function insertStkShiftDtl(ByVal psStkShiftID As String, ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return insertLine("stock_shift_detail", "stkShift_id", psStkShiftID, pdr, sStkShiftDtlCols)
    End Function

    Public Function updateStkShiftDtl(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return updateLine("stock_shift_detail", "stkShiftDtl_id", pdr, sStkShiftDtlCols)
    End Function

    Public Function deleteStkShiftDtl(ByVal pdr As DataRow) As MySqlCommand
        Return cmd("DELETE FROM stock_shift_detail WHERE stkShiftDtl_id = @dtlID", "@dtlID", pdr("stkShiftDtl_id"))
    End Function

    ''' <summary>
    ''' Voids a shift (status 9). psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function cancelStkShift(ByVal psStkShiftID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE stock_shift SET invStatus_id = 9 WHERE stkShift_id = @id", "@id", psStkShiftID)
    End Function

End Class
