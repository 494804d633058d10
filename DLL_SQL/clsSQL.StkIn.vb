''' <summary>
''' The statements of clsStkIn: stock-in records, their lines, and the purchase order and herb
''' cost they update.
''' </summary>
Partial Public Class clsSQL

    ''' <summary>
    ''' The line columns a stock-in line writes, all but its own id and the record id.
    ''' </summary>
    Private ReadOnly arrStkInDtlCol() As String = {"herb_id", "stkInDtl_herb_name_tc", "stkInDtl_herb_name_sc", "stkInDtl_herb_name_en_lt", "stkInDtl_herb_name_en_py",
        "stkInDtl_herb_brand_tc", "stkInDtl_herb_brand_sc", "stkInDtl_herb_brand_en", "stkInDtl_po_qty", "stkInDtl_po_unit_tc", "stkInDtl_po_unit_sc", "stkInDtl_po_unit_en",
        "stkInDtl_herb_qty", "stkInDtl_herb_unit_tc", "stkInDtl_herb_unit_sc", "stkInDtl_herb_unit_en",
        "stkInDtl_confirm_qty", "stkInDtl_confirm_unit_tc", "stkInDtl_confirm_unit_sc", "stkInDtl_confirm_unit_en",
        "stkInDtl_current_stk", "stkInDtl_cost", "stkInDtl_sub_cost", "stkInDtl_batch_no", "stkInDtl_expiry_date",
        "stkInDtl_weight", "stkInDtl_ratio", "stkInDtl_bottle_id", "stkInDtl_country", "stkInDtl_version", "stkInDtl_barcode"}

    ''' <summary>
    ''' Every stock-in with its status names. stkShift_location_id and _name are the shift's
    ''' location as clsStkShift handed it on.
    ''' </summary>
    Public Function fetchStkIn() As MySqlCommand
        Return cmd("SELECT stkIn_id, stkIn_staff_id, stkIn_staff_name_tc, stkIn_staff_name_sc, stkIn_staff_name_en, stkIn_dt, po_id," &
                   " stkShift_id, stkShift_location_name, stkShift_location_id, stkIn_confirm_staff_tc, stkIn_confirm_staff_sc, stkIn_confirm_staff_en," &
                   " stkIn_confirm_dt, stock_in.invStatus_id, invStatus_name_tc, invStatus_name_sc, invStatus_name_en, stkIn_progress_status, stkIn_remark, location_id" &
                   " FROM stock_in JOIN inv_status ON inv_status.invStatus_type = 'stkIn' AND inv_status.invStatus_id = stock_in.invStatus_id" &
                   " ORDER BY stkIn_dt DESC, stkIn_id DESC")
    End Function

    ''' <summary>
    ''' The lines of one stock-in ("-" gives none, with the columns). The expiry date comes as
    ''' yyyy/MM/dd text, the form clsStkIn writes and compares; a line saved with no subtotal (an
    ''' order's line not yet received) comes with 0.
    ''' </summary>
    Public Function fetchStkInDtl(ByVal psStkInID As String) As MySqlCommand
        Return cmd("SELECT stkInDtl_id, stkIn_id, " & Join(arrStkInDtlCol, ", ").Replace("stkInDtl_expiry_date", "DATE_FORMAT(stkInDtl_expiry_date, '%Y/%m/%d') AS stkInDtl_expiry_date") _
                   .Replace("stkInDtl_sub_cost", "IFNULL(stkInDtl_sub_cost, 0) AS stkInDtl_sub_cost") &
                   " FROM stock_in_detail WHERE stkIn_id = @id ORDER BY stkInDtl_id", "@id", psStkInID)
    End Function

    Public Function fetchStkShiftMode(ByVal psStkInID As String) As MySqlCommand
        Return cmd("SELECT stkShift_id IS NOT NULL AS stkShiftMode FROM stock_in WHERE stkIn_id = @id", "@id", psStkInID)
    End Function

    ''' <summary>
    ''' A new stock-in, made now. psPOID is the order's id, or the shift's when pbStkShift; a shift's
    ''' stock-in belongs to the location it is given, any other to this location.
    ''' </summary>
    Public Function insertStkIn(ByVal psStkInID As String, ByVal psPOID As String, ByVal psStaffID As String,
                                ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                                ByVal psRemark As String, ByVal psStatus As String, ByVal pbStkShift As Boolean,
                                ByVal psLocation As String, ByVal psLocationID As String) As MySqlCommand
        Return cmd("INSERT INTO stock_in (stkIn_id, stkIn_dt, invStatus_id, location_id, stkIn_staff_id, stkIn_staff_name_tc, stkIn_staff_name_sc, stkIn_staff_name_en," &
                   " stkIn_remark, po_id, stkShift_id, stkShift_location_id, stkShift_location_name)" &
                   " VALUES (@id, NOW(), @status, @loc, @staff, @tc, @sc, @en, @remark, @po, @shift, @shiftLoc, @shiftLocName)",
                   "@id", psStkInID, "@status", CInt(psStatus), "@loc", If(psLocationID = "", sLocationID, psLocationID),
                   "@staff", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en, "@remark", psRemark,
                   "@po", If(pbStkShift OrElse psPOID = "", Nothing, psPOID), "@shift", If(pbStkShift, psPOID, Nothing),
                   "@shiftLoc", If(pbStkShift AndAlso psLocationID <> "", psLocationID, Nothing), "@shiftLocName", If(pbStkShift, psLocation, Nothing))
    End Function

    ''' <summary>
    ''' Saves a stock-in's header: creator (psStaff_dt "" means now), remark and status; a save to
    ''' status 8 records the confirming staff and time. The PO id box holds the shift's id on a
    ''' shift's stock-in, so po_id is kept there.
    ''' </summary>
    Public Function updateStkIn(ByVal psStkInID As String, ByVal psPOID As String, ByVal psStaffID As String,
                                ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                                ByVal psConfirm_tc As String, ByVal psConfirm_sc As String, ByVal psConfirm_en As String,
                                ByVal psStaff_dt As String, ByVal psRemark As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("UPDATE stock_in SET stkIn_staff_id = @staff, stkIn_staff_name_tc = @tc, stkIn_staff_name_sc = @sc, stkIn_staff_name_en = @en," &
                   " stkIn_dt = IFNULL(@dt, NOW()), stkIn_remark = @remark, invStatus_id = @status, po_id = IF(stkShift_id IS NULL, @po, po_id)," &
                   " stkIn_confirm_staff_tc = IF(@status = 8, @ctc, stkIn_confirm_staff_tc), stkIn_confirm_staff_sc = IF(@status = 8, @csc, stkIn_confirm_staff_sc)," &
                   " stkIn_confirm_staff_en = IF(@status = 8, @cen, stkIn_confirm_staff_en), stkIn_confirm_dt = IF(@status = 8, NOW(), stkIn_confirm_dt)" &
                   " WHERE stkIn_id = @id",
                   "@staff", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en,
                   "@dt", If(psStaff_dt = "", Nothing, CObj(CDate(psStaff_dt))), "@remark", psRemark, "@status", CInt(psStatus),
                   "@po", If(psPOID = "", Nothing, psPOID), "@ctc", psConfirm_tc, "@csc", psConfirm_sc, "@cen", psConfirm_en, "@id", psStkInID)
    End Function

    ''' <summary>
    ''' Inserts one line of the grid under psStkInID. psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function insertStkInDtl(ByVal psStkInID As String, ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return insertLine("stock_in_detail", "stkIn_id", psStkInID, pdr, arrStkInDtlCol)
    End Function

    Public Function updateStkInDtl(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return updateLine("stock_in_detail", "stkInDtl_id", pdr, arrStkInDtlCol)
    End Function

    Public Function deleteStkInDtl(ByVal pdr As DataRow) As MySqlCommand
        Return cmd("DELETE FROM stock_in_detail WHERE stkInDtl_id = @id", "@id", pdr("stkInDtl_id"))
    End Function

    ''' <summary>
    ''' Voids a stock-in (status 9). psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function cancelStkIn(ByVal psStkInID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE stock_in SET invStatus_id = 9 WHERE stkIn_id = @id", "@id", psStkInID)
    End Function

    ''' <summary>
    ''' Marks the purchase order received: completed (status 8).
    ''' </summary>
    Public Function updatePOStatus(ByVal psPOID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE purchase_order SET invStatus_id = 8 WHERE po_id = @id", "@id", psPOID)
    End Function

    ''' <summary>
    ''' Writes a herb's cost for this month. psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function updateHerbCost(ByVal psCost As String, ByVal psHerbID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("INSERT INTO herb_cost (herb_id, herbCost_year, herbCost_month, herb_cost) VALUES (@herb, YEAR(NOW()), MONTH(NOW()), @cost)" &
                   " ON DUPLICATE KEY UPDATE herb_cost = VALUES(herb_cost)", "@herb", psHerbID, "@cost", CDec(psCost))
    End Function

End Class
