''' <summary>
''' The statements of clsPO: purchase orders and their lines.
''' </summary>
Partial Public Class clsSQL

    ''' <summary>
    ''' The line columns an order line writes, all but its own id and the order id.
    ''' </summary>
    Private ReadOnly arrPODtlCol() As String = {"herb_id", "poDtl_herb_name_tc", "poDtl_herb_name_sc", "poDtl_herb_name_en_lt", "poDtl_herb_name_en_py",
        "poDtl_herb_brand_tc", "poDtl_herb_brand_sc", "poDtl_herb_brand_en", "poDtl_herb_qty", "poDtl_herb_unit_tc", "poDtl_herb_unit_sc", "poDtl_herb_unit_en",
        "poDtl_confirm_qty", "poDtl_confirm_unit_tc", "poDtl_confirm_unit_sc", "poDtl_confirm_unit_en",
        "poDtl_cost", "poDtl_sub_cost", "poDtl_current_stk", "poDtl_suggest_stk"}

    ''' <summary>
    ''' Every order with its status names and its location's name (the admin tool's column).
    ''' </summary>
    Public Function fetchPO() As MySqlCommand
        Return cmd("SELECT po_id, po_staff_id, po_staff_name_tc, po_staff_name_sc, po_staff_name_en, po_dt, po_confirm_staff_tc, po_confirm_staff_sc, po_confirm_staff_en," &
                   " po_confirm_dt, purchase_order.invStatus_id, invStatus_name_tc, invStatus_name_sc, invStatus_name_en, po_disc, po_progress_status, po_remark, po_total_cost," &
                   " purchase_order.location_id, location_name" &
                   " FROM purchase_order JOIN inv_status ON inv_status.invStatus_type = 'po' AND inv_status.invStatus_id = purchase_order.invStatus_id" &
                   " LEFT JOIN location ON location.location_id = purchase_order.location_id ORDER BY po_dt DESC, po_id DESC")
    End Function

    ''' <summary>
    ''' The lines of one order ("-" gives none, with the columns).
    ''' </summary>
    Public Function fetchPODtl(ByVal psPOID As String) As MySqlCommand
        Return cmd("SELECT poDtl_id, po_id, " & Join(arrPODtlCol, ", ") & " FROM purchase_order_detail WHERE po_id = @id ORDER BY poDtl_id", "@id", psPOID)
    End Function

    ''' <summary>
    ''' A new order of this location, made now. psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function insertPO(ByVal psPOID As String, ByVal psStaffID As String, ByVal psStaff As String,
                             ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                             ByVal psRemark As String, ByVal psTotalCost As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("INSERT INTO purchase_order (po_id, po_dt, invStatus_id, location_id, po_staff_id, po_staff_name_tc, po_staff_name_sc, po_staff_name_en, po_remark, po_total_cost)" &
                   " VALUES (@id, NOW(), @status, @loc, @staff, @tc, @sc, @en, @remark, @total)",
                   "@id", psPOID, "@status", CInt(psStatus), "@loc", sLocationID, "@staff", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en,
                   "@remark", psRemark, "@total", CDec(psTotalCost))
    End Function

    ''' <summary>
    ''' Saves an order's header: creator (psStaff_dt "" means now), remark, total and status; a save
    ''' to status 3 (confirmed) records the confirming staff and time.
    ''' </summary>
    Public Function updatePO(ByVal psPOID As String, ByVal psStaffID As String,
                             ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String,
                             ByVal psConfirm_tc As String, ByVal psConfirm_sc As String, ByVal psConfirm_en As String,
                             ByVal psStaff_dt As String, ByVal psRemark As String, ByVal psTotalCost As String, ByVal psStatus As String) As MySqlCommand
        Return cmd("UPDATE purchase_order SET po_staff_id = @staff, po_staff_name_tc = @tc, po_staff_name_sc = @sc, po_staff_name_en = @en," &
                   " po_dt = IFNULL(@dt, NOW()), po_remark = @remark, po_total_cost = @total, invStatus_id = @status," &
                   " po_confirm_staff_tc = IF(@status = 3, @ctc, po_confirm_staff_tc), po_confirm_staff_sc = IF(@status = 3, @csc, po_confirm_staff_sc)," &
                   " po_confirm_staff_en = IF(@status = 3, @cen, po_confirm_staff_en), po_confirm_dt = IF(@status = 3, NOW(), po_confirm_dt)" &
                   " WHERE po_id = @id",
                   "@staff", psStaffID, "@tc", psStaff_tc, "@sc", psStaff_sc, "@en", psStaff_en,
                   "@dt", If(psStaff_dt = "", Nothing, CObj(CDate(psStaff_dt))), "@remark", psRemark, "@total", CDec(psTotalCost), "@status", CInt(psStatus),
                   "@ctc", psConfirm_tc, "@csc", psConfirm_sc, "@cen", psConfirm_en, "@id", psPOID)
    End Function

    ''' <summary>
    ''' Inserts one line of the grid under psPOID. psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function insertPODtl(ByVal psPOID As String, ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return insertLine("purchase_order_detail", "po_id", psPOID, pdr, arrPODtlCol)
    End Function

    Public Function updatePODtl(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return updateLine("purchase_order_detail", "poDtl_id", pdr, arrPODtlCol)
    End Function

    Public Function deletePODtl(ByVal pdr As DataRow) As MySqlCommand
        Return cmd("DELETE FROM purchase_order_detail WHERE poDtl_id = @id", "@id", pdr("poDtl_id"))
    End Function

    ''' <summary>
    ''' Voids an order (status 9). psStaff is not stored: nothing reads it.
    ''' </summary>
    Public Function cancelPO(ByVal psPOID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE purchase_order SET invStatus_id = 9 WHERE po_id = @id", "@id", psPOID)
    End Function

End Class
