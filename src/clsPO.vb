' Runs a purchase-order screen in Windows Forms. It builds grid columns in the chosen language,
' loads order headers and order lines through clsSQL queries wrapped in clsDB objects, and writes
' edits back inside a transaction. dbPO holds the order list, dbPODtl holds a line list that is
' only displayed, and dbPOHerb holds the lines being edited. fetchPODtl fills dbPOHerb; addHerb,
' removeHerb, bInsertPO, bUpdatePO and bInsertStkIn then all work on that same table. The
' ConfirmMode and TempSaveMode flags decide which columns can be edited, what quantity a new line
' gets, and which checks bValidation runs before a save.
Imports System.Data
Imports System.Data.SqlClient
Imports DLL_Connection.clsDB
Imports DLL_Error_Log.clsErrorLog
Imports DLL_SQL.clsSQL
Imports DLL_Inventory.clsInv
Imports DLL_Others.clsOther
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
''' <summary>
''' Every user-facing text exists in three forms, chosen by msLang: "tc", "sc" and "en". In most
''' Select blocks, any other value falls back to the "tc" text.
''' </summary>
Public Class clsPO

    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsOther As New DLL_Others.clsOther
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Created in the constructor rather than at declaration, because it needs the language and
    ''' guard values passed to New. refreshPODtl uses it to save and restore column widths.
    ''' </summary>
    Private clsInv As clsInv
    ''' <summary>
    ''' The current order ID. addHerb copies it into po_id of each line it adds, and bInsertStkIn
    ''' passes it on as the stock-in's order reference. Callers must set POID before either of these
    ''' runs.
    ''' </summary>
    Private sPOID As String = ""
    Private bEditMode As Boolean = False
    Private bEnableMode As Boolean = False
    ''' <summary>
    ''' When True, the user is confirming an existing order rather than creating one. The ordered
    ''' quantity becomes read-only and the confirm columns appear, new lines start with an ordered
    ''' quantity of "0.0", only lines added in this session can be removed, and the non-zero
    ''' quantity check is skipped.
    ''' </summary>
    Private bConfirmMode As Boolean = False
    ''' <summary>
    ''' When True, bValidation skips every line check, so an order can be saved with no lines or
    ''' with zero quantities. The order ID checks still run.
    ''' </summary>
    Private bTempSaveMode As Boolean = False
    ''' <summary>
    ''' Holds the order header list. refreshPO and filterPO use it as the grid source; drSelectPO,
    ''' fetchPOInfo and bUpdatePO query it. reloadPO re-reads it from the database.
    ''' </summary>
    Private dbPO As New DLL_Connection.clsDB
    ''' <summary>
    ''' Holds the line list shown by refreshPODtl. It is never written back to the database from
    ''' here.
    ''' </summary>
    Private dbPODtl As New DLL_Connection.clsDB
    ''' <summary>
    ''' Holds the editable lines of the order on screen. fetchPODtl fills it, and addHerb,
    ''' removeHerb, bInsertPO, bUpdatePO and bInsertStkIn all read or change it.
    ''' </summary>
    Private dbPOHerb As New DLL_Connection.clsDB
    Private bAutoOrder As Boolean = False
    ''' <summary>
    ''' Applied by fetchPODtl as the selected-cell text color on the columns the user may type into,
    ''' so those cells stand out when selected.
    ''' </summary>
    Private cSelectForeColor As Color = Color.LightSalmon
    Private msLang As String = "tc"
    Private miGuard As String = 0
    Private isChinaVer As Boolean = False
    ''' <summary>
    ''' Format for cost values. "\0" adds a literal zero after one rounded decimal, so 12.34 is
    ''' shown as "12.30" and 5 as "5.00". The constructor replaces it only for the China version.
    ''' </summary>
    Private sCostDoubleFormat As String = "0.0\0"
    '/// <summary>
    '/// Temp
    '/// </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer, Optional ByVal pIsChinaVer As Boolean = False,
                   Optional ByVal psCostDoubleFormat As String = "0.0\0")
        ' The language is stored before clsInv is created, because clsInv receives it.
        msLang = psLang
        miGuard = piGuard
        clsInv = New DLL_Inventory.clsInv(msLang, piGuard)

        isChinaVer = pIsChinaVer
        ' The caller's cost format is used only when pIsChinaVer is True. In every other case the
        ' default "0.0\0" stays, whatever psCostDoubleFormat holds.
        If isChinaVer Then sCostDoubleFormat = psCostDoubleFormat
    End Sub

    '/// <summary>
    '/// Temp
    '/// </summary>
    Public Property POID() As String
        Get
            Return sPOID
        End Get
        Set(ByVal psPOID As String)
            ' Set this before addHerb or bInsertStkIn. Both copy the value as it stands at call
            ' time, and neither updates lines that were already added.
            sPOID = psPOID
        End Set
    End Property

    '/// <summary>
    '/// Check the Edit Mode status
    '/// </summary>
    Public Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal bEdit As Boolean)
            bEditMode = bEdit
        End Set
    End Property

    '/// <summary>
    '/// Check the enable mode status
    '/// </summary>
    Public Property EnableMode() As Boolean
        Get
            Return bEnableMode
        End Get
        Set(ByVal bActive As Boolean)
            bEnableMode = bActive
        End Set
    End Property

    '/// <summary>
    '/// Check the confirm mode status
    '/// </summary>
    Public Property ConfirmMode() As Boolean
        Get
            Return bConfirmMode
        End Get
        Set(ByVal bConfirm As Boolean)
            ' fetchPODtl fixes column visibility and read-only state when it builds the grid, so
            ' set ConfirmMode before calling fetchPODtl. Changing it later does not restyle a grid
            ' that is already built.
            bConfirmMode = bConfirm
        End Set
    End Property

    '/// <summary>
    '/// Check the temp save mode status
    '/// </summary>
    Public Property TempSaveMode() As Boolean
        Get
            Return bTempSaveMode
        End Get
        Set(ByVal bTemp As Boolean)
            bTempSaveMode = bTemp
        End Set
    End Property

    '/// <summary>
    '/// Change the mode of generate order
    '/// </summary>
    Public Property AutoOrder() As Boolean
        Get
            Return bAutoOrder
        End Get
        Set(ByVal bValue As Boolean)
            bAutoOrder = bValue
        End Set
    End Property

    '/// <summary>
    '/// Refresh purchase order list
    '/// </summary>
    '/// <param name="pgrd">Data grid view to be refreshed</param>
    Public Sub refreshPO(ByVal pgrd As DataGridView, Optional ByVal calledByAdminTool As Boolean = False)
        Try

            ' Unbinds first, so adding columns does not fire binding work on the old data. The
            ' grid's existing columns are not cleared here, so calling this twice on one grid adds
            ' the column set twice.
            pgrd.DataSource = Nothing
            Select Case msLang
                Case "tc"
                    ' Every language variant of a name or status field is added. Only the current
                    ' language's variant has a header and a width; the others get zero width. As a
                    ' result, all fields stay reachable through the grid's columns whichever
                    ' language is shown.
                    clsOther.addColumn(pgrd, "訂單編號", "po_id", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "訂貨職員", "po_staff_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_staff_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "訂貨日期", "po_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "覆核職員", "po_confirm_staff_tc", 100)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_en", 0, , False)
                    clsOther.addColumn(pgrd, "覆核日期", "po_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_disc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_total_cost", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    ' The location column is added only for the admin tool. That view lists orders
                    ' from more than one location, while the normal view does not show location.
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "地點", "location_name", 100)
                Case "sc"
                    clsOther.addColumn(pgrd, "订单编号", "po_id", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "订货职员", "po_staff_name_sc", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_staff_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "订货日期", "po_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "复核职员", "po_confirm_staff_sc", 100)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_en", 0, , False)
                    clsOther.addColumn(pgrd, "复核日期", "po_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_disc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_total_cost", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "地点", "location_name", 100)
                Case "en"
                    clsOther.addColumn(pgrd, "PO. ID", "po_id", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "Created By", "po_staff_name_en", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_staff_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Ordered Date", "po_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "Confirmed By", "po_confirm_staff_en", 120)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Confirmed Date", "po_confirm_dt", 120, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_disc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_total_cost", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "Location", "location_name", 100)
                Case Else
                    clsOther.addColumn(pgrd, "訂單編號", "po_id", 100)
                    clsOther.addColumn(pgrd, "訂貨職員", "po_staff_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "po_staff_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_staff_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "訂貨日期", "po_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "覆核職員", "po_confirm_staff_tc", 100)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_confirm_staff_en", 0, , False)
                    clsOther.addColumn(pgrd, "覆核日期", "po_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_disc", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "po_total_cost", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "地點", "location_name", 100)
            End Select

            ' In the admin tool the layout is built but nothing is loaded, so the grid stays
            ' unbound and the caller must supply the data. Otherwise a fresh dbPO replaces the old
            ' one, and every later dbPO lookup uses this new list.
            If calledByAdminTool = False Then
                dbPO = New DLL_Connection.clsDB(clsSQL.fetchPO())
                pgrd.DataSource = dbPO.DataView
            End If

        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Refresh purchase order detail list
    '/// </summary>
    '/// <param name="pgrd">Data grid view to be refreshed</param>
    '/// <param name="psPOID">Purchase Order ID</param>
    Public Sub refreshPODtl(pgrd As DataGridView, psPOID As String, ByVal psItemEngName As String, Optional piType As Integer = 0)
        ' Holds the widths read from the grid before its columns are removed. Those widths are
        ' reapplied after the new columns are added.
        Dim arrWidth As New ArrayList

        Try
            '/// Get the purchase order detail list ///
            If psPOID <> "" Then
                ' Doubling single quotes keeps an ID that contains an apostrophe from ending the
                ' SQL string literal. For example, "A'1" is sent as "A''1".
                dbPODtl = New DLL_Connection.clsDB(clsSQL.fetchPODtl(psPOID.Replace("'", "''")))
            Else
                ' With no order ID, the existing dbPODtl is kept but its DataView is cleared. The
                ' grid is then bound to Nothing below and shows the new empty column layout.
                dbPODtl.DataView = Nothing
            End If

            '/// Set the column width to another arraylist ///
            '/// This script is used to avoid the value of column width changed since the stock-in detail grid was changed ///
            arrWidth = clsInv.arrColWidth(pgrd)

            '/// Clear the what have been displaying in data grid view ///
            pgrd.DataSource = Nothing
            ' Widths must be captured before this line. Once Columns.Clear runs there is nothing
            ' left to read, and the restore step would have no values to apply.
            pgrd.Columns.Clear()

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100, , , , 0)
                    clsOther.addColumn(pgrd, "名稱", "poDtl_herb_name_tc", 180, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "poDtl_herb_brand_tc", 100, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "訂購", "poDtl_herb_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "覆核", "poDtl_confirm_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "單價", "poDtl_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "成本價", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 100, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_tc", 0, , False, , 0)
                    ' This Name column gets no trailing zero argument, unlike the matching column
                    ' in the other languages.
                    clsOther.addColumn(pgrd, "名称", "poDtl_herb_name_sc", 180)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "poDtl_herb_brand_sc", 100, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "订购", "poDtl_herb_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "复核", "poDtl_confirm_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "单价", "poDtl_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "成本价", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
                Case "en"
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 80, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_sc", 0, , False, , 0)
                    ' English has two name fields. psItemEngName "lt" shows poDtl_herb_name_en_lt;
                    ' any other value, including an empty string, shows poDtl_herb_name_en_py.
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "poDtl_herb_name_en_lt", 180, , , , 0)
                        clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    Else
                        clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                        clsOther.addColumn(pgrd, "Name", "poDtl_herb_name_en_py", 180, , , , 0)
                    End If
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Brand", "poDtl_herb_brand_en", 100, , , , 0)
                    clsOther.addColumn(pgrd, "Ordered Qty.", "poDtl_herb_qty", 120, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 60, , , , 0)
                    clsOther.addColumn(pgrd, "Confirmed Qty.", "poDtl_confirm_qty", 120, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 60, , , , 0)
                    clsOther.addColumn(pgrd, "Cost", "poDtl_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Sub-total", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
                Case Else
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100, , , , 0)
                    clsOther.addColumn(pgrd, "名稱", "poDtl_herb_name_tc", 180, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "poDtl_herb_brand_tc", 100, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "訂購", "poDtl_herb_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "覆核", "poDtl_confirm_qty", 80, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "單價", "poDtl_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "成本價", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
            End Select

            '/// Reset the column width and visibled as the setting of HWDATA.token ///
            '/// Make sure the column width of account will not be changed if the value of purchase order detail will not be none ///
            clsInv.setColWidth(arrWidth, pgrd)

            '/// Refresh the data into grid view ///
            pgrd.DataSource = dbPODtl.DataView
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// To reload the data in the purchase order data set
    '/// </summary>
    Public Sub reloadPO()
        Try
            ' Re-queries the order list into the existing dbPO object. Views bound to it,
            ' including the one set by refreshPO, then show current database state.
            dbPO.updateDataSet()
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Select a row of the purchase order data view
    '/// </summary>
    '/// <param name="psPOID">Purchase Order ID</param>
    Public Function drSelectPO(psPOID As String, pdv As DataView) As DataRow
        ' pdv is not read. The lookup always goes against dbPO's whole table, whatever filter a
        ' view has.
        Dim dtr() As DataRow = Nothing

        Try
            ' Uses an exact match on po_id; filterPO is the method that does partial matches.
            dtr = dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")

            If dtr.Length > 0 Then
                ' IDs are expected to be unique, so only the first matching row is used.
                drSelectPO = dtr(0)
            Else
                ' With no match, the result is a new row created from dbPO's table but not added
                ' to it. Its fields are all DBNull, so callers get an empty record instead of
                ' Nothing. The catch branch returns the same kind of row.
                drSelectPO = dbPO.DataTable.NewRow
            End If
        Catch ex As Exception
            EL.errLog(ex)
            drSelectPO = dbPO.DataTable.NewRow
        End Try
    End Function

    '/// <summary>
    '/// Filter the Purchase Order data based on Purchase Order ID
    '/// </summary>
    '/// <param name="psPOID">Purchase Order ID</param>
    Public Sub filterPO(psPOID As String, pdv As DataView)
        Try
            ' Surrounding spaces are trimmed and single quotes doubled before the value is put
            ' into the filter expression.
            psPOID = psPOID.Trim.Replace("'", "''")
            ' The list is reloaded before filtering, so the filter applies to current data and not
            ' a stale copy.
            dbPO.updateDataSet()

            If psPOID = "" Then
                pdv.RowFilter = ""
            Else
                ' Partial match. For example, "12" becomes "po_id LIKE '%12%'" and matches both
                ' PO120 and A0012. An empty input clears the filter and shows all rows.
                pdv.RowFilter = "po_id LIKE '%" & psPOID & "%'"
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Fetch purchase order detail list
    '/// </summary>
    '/// <param name="pgrd">Data grid view to be refreshed</param>
    '/// <param name="psPOID">Purchase Order ID</param>
    Public Sub fetchPODtl(psPOID As String, pgrd As DataGridView, ByVal psItemEngName As String, Optional piType As Integer = 0)
        Try
            ' For an empty order ID, "-" is sent instead, so a query is still built. dbPOHerb is
            ' replaced on every call, which discards any unsaved edits in the previous line table.
            dbPOHerb = New DLL_Connection.clsDB(clsSQL.fetchPODtl(IIf(psPOID = "", "-", psPOID.Replace("'", "''"))))

            pgrd.DataSource = Nothing
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, , , , 0)
                    clsOther.addColumn(pgrd, "名稱", "poDtl_herb_name_tc", 140, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "poDtl_herb_brand_tc", 65, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_en", 0, , False, , 0)
                    ' These columns pass False in the seventh argument, unlike the unit and name
                    ' columns beside them. The same pattern marks the confirm quantity and unit
                    ' cost below.
                    clsOther.addColumn(pgrd, "訂購", "poDtl_herb_qty", 65, , , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "覆核", "poDtl_confirm_qty", 65, , , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "單價", "poDtl_cost", 80, , , False, , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "成本價", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 80, , , , 0)
                    clsOther.addColumn(pgrd, "名称", "poDtl_herb_name_sc", 140, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "poDtl_herb_brand_sc", 65, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "订购", "poDtl_herb_qty", 65, , , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "复核", "poDtl_confirm_qty", 65, , , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "单价", "poDtl_cost", 80, , , False, , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "成本价", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
                Case "en"
                    clsOther.addColumn(pgrd, "", "poDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "po_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 80, , , , 0)
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "poDtl_herb_name_en_lt", 140, , , , 0)
                        clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_py", 0, , False, , 0)
                    Else
                        clsOther.addColumn(pgrd, "Name", "poDtl_herb_name_en_py", 140, , , , 0)
                        clsOther.addColumn(pgrd, "", "poDtl_herb_name_en_lt", 0, , False, , 0)
                    End If

                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Brand", "poDtl_herb_brand_en", 65, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Ordered Qty.", "poDtl_herb_qty", 120, , , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_en", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Confirmed Qty.", "poDtl_confirm_qty", 120, , , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_en", 45, , , , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Cost", "poDtl_cost", 80, , , False, , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Sub-total", "poDtl_sub_cost", 80, , , , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "poDtl_current_stk", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "poDtl_suggest_stk", 0, , False, , 0)
            End Select

            ' Runs after the columns exist but before binding, so the styles and visibility set
            ' here apply to the columns the grid will show.
            For i As Integer = 0 To pgrd.ColumnCount - 1
                With pgrd
                    If .Columns(i).DataPropertyName = "poDtl_herb_qty" _
                        Or .Columns(i).DataPropertyName = "poDtl_confirm_qty" _
                        Or .Columns(i).DataPropertyName = "poDtl_cost" Then
                        ' In confirm mode the ordered quantity is made read-only below. It is
                        ' therefore left without the highlight color, while the confirm quantity
                        ' and cost keep it.
                        If Not (bConfirmMode AndAlso .Columns(i).DataPropertyName = "poDtl_herb_qty") Then
                            .Columns(i).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                        End If
                    End If

                    ' The language picks which confirm-unit column to test. Any language other
                    ' than "tc" or "sc" tests the English column. Only that one confirm-unit
                    ' column, plus the confirm quantity, has its visibility tied to ConfirmMode.
                    If .Columns(i).DataPropertyName = "poDtl_confirm_qty" _
                        Or IIf(msLang = "tc", .Columns(i).DataPropertyName = "poDtl_confirm_unit_tc",
                                IIf(msLang = "sc", .Columns(i).DataPropertyName = "poDtl_confirm_unit_sc",
                                .Columns(i).DataPropertyName = "poDtl_confirm_unit_en")) Then
                        ' Confirm columns appear only while confirming. When creating an order
                        ' they are hidden, although addHerb still fills them.
                        .Columns(i).Visible = bConfirmMode
                    ElseIf .Columns(i).DataPropertyName = "poDtl_herb_qty" Then
                        ' While confirming, the quantity originally ordered cannot be edited; only
                        ' the confirmed quantity can.
                        .Columns(i).ReadOnly = bConfirmMode
                    End If
                End With
            Next

            ' The grid is bound to the freshly loaded table, which addHerb and removeHerb then
            ' edit through dbPOHerb.DataView.
            pgrd.DataSource = dbPOHerb.DataView
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Add herb to purchase order detail list
    '/// </summary>
    '/// <param name="pdrHerb">Data row which contain the herb will be added</param>
    '/// <param name="pdv">Data view of purchase order detail</param>
    Public Sub addHerb(pdrHerb As DataRow, pdv As DataView, piInvAutoCal As Integer, pdtUsage As DataTable, pdtInvAutoCalSet As DataTable, Optional piAddLimit As Integer = 1)
        ' Despite its name this holds a Double, so Ceiling results and the fractional results of
        ' mode 2 are kept as they are.
        Dim iSuggestQty As Double = 0

        Try
            If Not pdrHerb Is Nothing Then
                ' piInvAutoCal chooses how the suggested quantity is worked out. 0 uses this
                ' herb's minimum and maximum stock; 1 and 2 use usage figures from pdtUsage. Any
                ' other non-zero value takes the usage branch but leaves the suggestion at 0.
                If piInvAutoCal = 0 Then
                    ' An order holds one brand only. A new item is compared with the brand of the
                    ' last line in the view, so an empty order accepts any brand and sets it. Here
                    ' all three brand names of the new item must differ before the item is
                    ' refused.
                    If dbPOHerb.DataView.Count > 0 AndAlso
                        pdrHerb.Item("herb_brand_tc").ToString.Trim <> dbPOHerb.DataView(dbPOHerb.DataView.Count - 1).Item("poDtl_herb_brand_tc").ToString.Trim AndAlso
                        pdrHerb.Item("herb_brand_sc").ToString.Trim <> dbPOHerb.DataView(dbPOHerb.DataView.Count - 1).Item("poDtl_herb_brand_tc").ToString.Trim AndAlso
                        pdrHerb.Item("herb_brand_en").ToString.Trim <> dbPOHerb.DataView(dbPOHerb.DataView.Count - 1).Item("poDtl_herb_brand_tc").ToString.Trim Then
                        Select Case msLang
                            Case "tc" : MsgBox("不可加入其他品牌藥物", MsgBoxStyle.Exclamation, "提示")
                            Case "sc" : MsgBox("不可加入其他品牌药物", MsgBoxStyle.Exclamation, "提示")
                            Case "en" : MsgBox("Different brands of item cannot be added in one single order", MsgBoxStyle.Exclamation, "Information")
                            Case Else : MsgBox("不可加入其他品牌藥物", MsgBoxStyle.Exclamation, "提示")
                        End Select
                    ElseIf dbPOHerb.DataTable.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'").Length < piAddLimit Then
                        ' Opens a new row at the end of pdv, which the With block below fills
                        ' through pdv(pdv.Count - 1).
                        pdv.AddNew.BeginEdit()

                        With pdv(pdv.Count - 1)
                            ' Below minimum stock, the order refills to maximum stock, counted in
                            ' whole packs. For example, with maximum 100, current 10, minimum 20
                            ' and herb_weight 25, the result is Ceiling(90 / 25) = Ceiling(3.6) =
                            ' 4. At or above minimum, one pack is suggested.
                            If pdrHerb("currentStk_herb_stk") < pdrHerb("herb_min_stk") Then
                                iSuggestQty = Ceiling((pdrHerb("herb_max_stk") - pdrHerb("currentStk_herb_stk")) / pdrHerb("herb_weight"))
                            Else
                                iSuggestQty = 1
                            End If

                            .Item("po_id") = sPOID
                            .Item("herb_id") = pdrHerb("herb_id").ToString
                            .Item("poDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                            .Item("poDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                            .Item("poDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                            .Item("poDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                            .Item("poDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                            .Item("poDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                            .Item("poDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString
                            ' In confirm mode the new line shows an ordered quantity of "0.0",
                            ' because nothing was ordered originally. The suggested quantity goes
                            ' into the confirmed quantity instead, which is the only quantity
                            ' column that mode can edit.
                            .Item("poDtl_herb_qty") = IIf(bConfirmMode = False, Format(iSuggestQty, "0.0"), "0.0")
                            .Item("poDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("poDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("poDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                            .Item("poDtl_confirm_qty") = Format(iSuggestQty, "0.0")
                            .Item("poDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("poDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("poDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                            .Item("poDtl_current_stk") = pdrHerb("currentStk_herb_stk").ToString
                            .Item("poDtl_suggest_stk") = Format(iSuggestQty, "0.0")
                            .Item("poDtl_cost") = Format(pdrHerb("herb_cost"), sCostDoubleFormat)
                            ' The subtotal is the unit cost times the suggested quantity. For
                            ' example, a cost of 2.5 with 4 units gives 10.0, shown as "10.00"
                            ' with the default format.
                            .Item("poDtl_sub_cost") = Format(pdrHerb("herb_cost") * iSuggestQty, sCostDoubleFormat)
                        End With

                        ' A second AddNew ends the edit of the pending row, so the filled row is
                        ' kept. The new empty row is then cancelled and never reaches the table.
                        pdv.AddNew().CancelEdit()
                    Else
                        Select Case msLang
                            Case "tc" : MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                            Case "sc" : MsgBox("不可重复加入药物", MsgBoxStyle.Exclamation, "提示")
                            Case "en" : MsgBox("Duplicated item cannot be added in one single order", MsgBoxStyle.Exclamation, "Information")
                            Case Else : MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                        End Select
                    End If
                Else
                    ' In the usage-based modes only the Traditional Chinese brand name is compared
                    ' with the last line's brand.
                    If dbPOHerb.DataView.Count > 0 AndAlso
                        pdrHerb.Item("herb_brand_tc").ToString.Trim <> dbPOHerb.DataView(dbPOHerb.DataView.Count - 1).Item("poDtl_herb_brand_tc").ToString.Trim Then
                        Select Case msLang
                            Case "tc" : MsgBox("不可加入其他品牌藥物", MsgBoxStyle.Exclamation, "提示")
                            Case "sc" : MsgBox("不可加入其他品牌药物", MsgBoxStyle.Exclamation, "提示")
                            Case "en" : MsgBox("Different brands of item cannot be added in one single order", MsgBoxStyle.Exclamation, "Information")
                            Case Else : MsgBox("不可加入其他品牌藥物", MsgBoxStyle.Exclamation, "提示")
                        End Select
                    ElseIf dbPOHerb.DataTable.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'").Length < piAddLimit Then
                        pdv.AddNew.BeginEdit()

                        ' If pdtUsage has no row for this herb, nothing below runs and the
                        ' suggested quantity stays 0. The line is still added, with a zero
                        ' quantity and subtotal.
                        Dim iTotalAvgQty As Double = 0
                        If pdtUsage.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'").Length > 0 Then
                            With pdtUsage.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'")(0)
                                iTotalAvgQty = .Item("presDtl_qty")
                            End With

                            If piInvAutoCal = 1 Then
                                ' Mode 1 orders the gap between recorded usage and current stock,
                                ' rounded up and never below zero. For example, usage 30.2 with
                                ' stock 12 gives Ceiling(18.2) = 19. Stock 40 gives Ceiling(-9.8)
                                ' = -9, which becomes 0.
                                iSuggestQty = IIf(Ceiling(iTotalAvgQty - pdrHerb("currentStk_herb_stk").ToString) < 0, 0, Ceiling(iTotalAvgQty - pdrHerb("currentStk_herb_stk").ToString))

                            ElseIf piInvAutoCal = 2 Then
                                ' Four settings are read by name from pdtInvAutoCalSet. If any
                                ' name is missing, Select returns an empty array, indexing it
                                ' throws, and the exception is logged with the line left
                                ' half-built.
                                Dim iGranuleAvgQtyMth As Integer = pdtInvAutoCalSet.Select("genSet_name = 'inv_suggest_qty_granule_avg_month'")(0).Item("genSet_val")
                                Dim iHerbalAvgQtyMth As Integer = pdtInvAutoCalSet.Select("genSet_name = 'inv_suggest_qty_herbal_avg_month'")(0).Item("genSet_val")
                                Dim iGranuleAvgAddition As Integer = pdtInvAutoCalSet.Select("genSet_name = 'inv_suggest_qty_granule_avg_addition'")(0).Item("genSet_val")
                                Dim iHerbalAvgAddition As Integer = pdtInvAutoCalSet.Select("genSet_name = 'inv_suggest_qty_herbal_avg_addition'")(0).Item("genSet_val")
                                Dim drUsage As DataRow = pdtUsage.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'")(0)
                                ' Mode 2 takes usage over a number of months, converts it to
                                ' packs, adds a fixed extra amount and subtracts packs already
                                ' held. herb_type 0 uses the herbal settings; any other type uses
                                ' the granule settings. For example, with usage 90, 3 months,
                                ' weight 10, addition 2 and stock 14: 90 / 3 / 10 = 3, giving 3 +
                                ' 2 - dblNumberFormat(1.4) = 5 - 1.5 = 3.5.
                                iSuggestQty = dblNumberFormat((drUsage.Item("presDtl_qty") / IIf(drUsage.Item("herb_type") = 0, iHerbalAvgQtyMth, iGranuleAvgQtyMth)) / drUsage.Item("herb_weight")) + IIf(drUsage.Item("herb_type") = 0, iHerbalAvgAddition, iGranuleAvgAddition) - dblNumberFormat(drUsage.Item("currentStk_herb_stk") / drUsage.Item("herb_weight"))
                                ' Stock already above need would give a negative order, so the
                                ' result is clamped to zero.
                                If iSuggestQty < 0 Then iSuggestQty = 0
                            End If
                        End If

                        ' Weight and current stock came from the usage row in mode 2, but the
                        ' stored fields below, including current stock and cost, are taken from
                        ' pdrHerb.
                        With pdv(pdv.Count - 1)
                            .Item("po_id") = sPOID
                            .Item("herb_id") = pdrHerb("herb_id").ToString
                            .Item("poDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                            .Item("poDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                            .Item("poDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                            .Item("poDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                            .Item("poDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                            .Item("poDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                            .Item("poDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString
                            .Item("poDtl_herb_qty") = IIf(bConfirmMode = False, Format(iSuggestQty, "0.0"), "0.0")
                            .Item("poDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("poDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("poDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                            .Item("poDtl_confirm_qty") = Format(iSuggestQty, "0.0")
                            .Item("poDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("poDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("poDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                            .Item("poDtl_current_stk") = pdrHerb("currentStk_herb_stk").ToString
                            .Item("poDtl_suggest_stk") = Format(iSuggestQty, "0.0")
                            .Item("poDtl_cost") = Format(pdrHerb("herb_cost"), sCostDoubleFormat)
                            .Item("poDtl_sub_cost") = Format(pdrHerb("herb_cost") * iSuggestQty, sCostDoubleFormat)
                        End With

                        pdv.AddNew().CancelEdit()
                    Else
                        Select Case msLang
                            Case "tc" : MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                            Case "sc" : MsgBox("不可重复加入药物", MsgBoxStyle.Exclamation, "提示")
                            Case "en" : MsgBox("Duplicated item cannot be added in one single order", MsgBoxStyle.Exclamation, "Information")
                            Case Else : MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                        End Select
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc" : MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                    Case "sc" : MsgBox("找不到药物", MsgBoxStyle.Exclamation, "提示")
                    Case "en" : MsgBox("Item cannot be found", MsgBoxStyle.Exclamation, "Information")
                    Case Else : MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                End Select
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Remove herb from purchase order detail list
    '/// </summary>
    '/// <param name="piRowIndex">Row index of herb will be deleted</param>
    Public Sub removeHerb(piRowIndex As Integer)
        ' Only dbPOHerb.DataView is changed here. The database row is deleted later, when
        ' bUpdatePO finds the row marked Deleted.
        Try
            If bConfirmMode = False Then
                ' When not confirming, any line can be removed. An index outside the view throws,
                ' and the exception is logged.
                dbPOHerb.DataView.Delete(piRowIndex)
            Else
                ' While confirming, lines loaded from the database are kept and only lines added
                ' in this session can go. Deleting an Added row removes it from the table
                ' entirely, so bUpdatePO never sees it.
                If dbPOHerb.DataView(piRowIndex).Row.RowState <> DataRowState.Added Then
                    Select Case msLang
                        Case "tc" : MsgBox("不可刪除藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc" : MsgBox("不可删除药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en" : MsgBox("Item cannot be deleted", MsgBoxStyle.Exclamation, "Information")
                        Case Else : MsgBox("不可刪除藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select
                Else
                    dbPOHerb.DataView.Delete(piRowIndex)
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Calculate the total cost in purchase order detail list
    '/// </summary>
    '/// <param name="pdt">Data table to be calculated</param>
    Public Function dblCalculateTotal(pdt As DataTable) As Double
        ' Blank subtotals count as zero. For example, rows of 10.00, an empty value and 5.50 total
        ' 15.5.
        Dim dblSubCost As Double = 0
        Dim dblTotalCost As Double = 0

        Try
            For Each dr As DataRow In pdt.Rows
                If dr.Item("poDtl_sub_cost").ToString.Trim = "" Then
                    dblSubCost = 0
                Else
                    dblSubCost = dr.Item("poDtl_sub_cost")
                End If

                dblTotalCost += dblSubCost
            Next
            dblCalculateTotal = dblTotalCost
        Catch ex As Exception
            EL.errLog(ex)
            ' On any conversion or access error the total reported is 0 instead of a partial sum.
            dblCalculateTotal = 0
        End Try
    End Function

    '/// <summary>
    '/// Fetch the purchase order info for report
    '/// </summary>
    Public Sub fetchPOInfo(psPOID As String, ptxtPOID As TextBox, ptxtRemark As TextBox)
        Dim dtr() As DataRow = Nothing

        Try
            dtr = dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")

            ' If the order is not in dbPO, both text boxes keep whatever they held before.
            If dtr.Length > 0 Then
                ptxtPOID.Text = dtr(0).Item("po_id").ToString
                ptxtRemark.Text = dtr(0).Item("po_remark").ToString
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Insert new record to purchase order 
    '/// </summary>
    '/// <param name="ptxtID">Textbox which show the purchase order ID</param>
    '/// <param name="psRemark">Purchase order remark</param>
    '/// <param name="psStatus">Status of purchase order</param>
    '/// <param name="psStaff_id">Staff user ID of purchase order</param>
    Public Function bInsertPO(ptxtID As TextBox,
                              psRemark As String,
                              psTotalCost As String,
                              psStatus As String,
                              psStaff_id As String,
                              psStaff As String,
                              psStaff_tc As String,
                              psStaff_sc As String,
                              psStaff_en As String) As Boolean
        Dim sNewID As String = ""

        Try
            ' Validation runs before an ID is generated or a transaction starts, so a rejected
            ' order leaves no trace in the database.
            If bValidation(ptxtID, dbPOHerb.DataTable) = False Then
                bInsertPO = False
            Else
                ' A read-only ID box means the user did not type an ID, so a new one is generated.
                ' An editable box supplies the ID, which bValidation has already checked for being
                ' blank or taken.
                If ptxtID.ReadOnly Then
                    sNewID = generatePOID()
                Else
                    sNewID = ptxtID.Text.Trim
                End If

                ' The header and all lines run on dbPOHerb's connection between this call and
                ' bCommitTransaction, so they are committed together.
                dbPOHerb.beginTransaction()

                ' The header is written first, because each line below carries the same new ID.
                ' Text values have their quotes doubled; the total cost and status are passed as
                ' given.
                If dbPOHerb.bExNonQuery(clsSQL.insertPO(sNewID.Replace("'", "''"),
                                                        psStaff_id.Replace("'", "''"),
                                                        psStaff.Replace("'", "''"),
                                                        psStaff_tc.Replace("'", "''"),
                                                        psStaff_sc.Replace("'", "''"),
                                                        psStaff_en.Replace("'", "''"),
                                                        psRemark.Replace("'", "''"),
                                                        psTotalCost,
                                                        psStatus), True) Then
                    With dbPOHerb.DataTable
                        ' Each row of the line table is written in order. The first failure shows
                        ' a message and leaves the function, so the commit below is not reached.
                        For Each dr As DataRow In .Rows
                            If dbPOHerb.bExNonQuery(clsSQL.insertPODtl(sNewID.Replace("'", "''"), dr, psStaff.Replace("'", "''")), True) = False Then
                                Select Case msLang
                                    Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                    Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                    Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                                    Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                End Select

                                bInsertPO = False
                                Exit Function
                            End If
                        Next
                    End With
                Else
                    Select Case msLang
                        Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                        Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                        Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    End Select

                    bInsertPO = False
                    Exit Function
                End If

                ' True is returned only when the commit succeeds. Every earlier failure shows the
                ' same "save failed" message and returns False.
                If dbPOHerb.bCommitTransaction(True) Then
                    bInsertPO = True
                Else
                    Select Case msLang
                        Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                        Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                        Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    End Select

                    bInsertPO = False
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex)
            bInsertPO = False
        End Try
    End Function


    '/// <summary>
    '/// Update a record in purchase order 
    '/// </summary>
    '/// <param name="psPOID">Purchase Order ID</param>
    '/// <param name="psRemark">Purchase order remark</param>
    '/// <param name="psStatus">Status of purchase order</param>
    '/// <param name="psStaff_id">Staff user ID of purchase order</param>
    Public Function bUpdatePO(psPOID As String,
                              psRemark As String,
                              psTotalCost As String,
                              psStatus As String,
                              psStaff_id As String,
                              psStaff As String,
                              psStaff_tc As String,
                              psStaff_sc As String,
                              psStaff_en As String) As Boolean
        Dim sStaff_id As String = ""
        Dim sStaff_tc As String = ""
        Dim sStaff_sc As String = ""
        Dim sStaff_en As String = ""
        Dim sStaffDt As String = ""

        Try
            ' No text box is passed, so the ID checks are skipped and only the line checks apply.
            If bValidation(Nothing, dbPOHerb.DataTable) = False Then
                bUpdatePO = False
            Else
                ' The list is reloaded first, so the completed-status check below sees the
                ' database's current state and not what was loaded when the screen opened.
                dbPO.updateDataSet()

                ' An order whose invStatus_id is 8 is refused, with a message that it is already
                ' completed. This block has no Case Else, so for a language other than the three,
                ' it returns False without any message.
                If dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "' AND invStatus_id = '8'").Length > 0 Then
                    Select Case msLang
                        Case "tc" : MsgBox("此訂單已經覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                        Case "sc" : MsgBox("此订单已经覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                        Case "en" : MsgBox("This order has completed and cannot be edited", MsgBoxStyle.Exclamation, "Information")
                    End Select

                    bUpdatePO = False
                    Exit Function
                Else
                    ' For status "2", the order's original staff ID, names and order date are read
                    ' back from dbPO and sent again, so the creator is kept. The caller's names
                    ' are still sent in the second set of name arguments. For other statuses, the
                    ' caller becomes the staff on the order and the date string is empty.
                    If psStatus = "2" AndAlso dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'").Length > 0 Then
                        sStaff_id = dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")(0).Item("po_staff_id").ToString.Trim
                        sStaff_tc = dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")(0).Item("po_staff_name_tc").ToString.Trim
                        sStaff_sc = dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")(0).Item("po_staff_name_sc").ToString.Trim
                        sStaff_en = dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")(0).Item("po_staff_name_en").ToString.Trim
                        ' The date is written as "yyyy/MM/dd HH:mm:ss", for example 2/5/2024 14:03
                        ' becomes "2024/02/05 14:03:00". This keeps the text the same whatever the
                        ' machine's regional settings.
                        sStaffDt = CDate(dbPO.DataTable.Select("po_id = '" & psPOID.Replace("'", "''") & "'")(0).Item("po_dt")).ToString("yyyy/MM/dd HH:mm:ss")
                    Else
                        sStaff_id = psStaff_id
                        sStaff_tc = psStaff_tc
                        sStaff_sc = psStaff_sc
                        sStaff_en = psStaff_en
                        sStaffDt = ""
                    End If

                    dbPOHerb.beginTransaction()

                    If dbPOHerb.bExNonQuery(clsSQL.updatePO(psPOID.Replace("'", "''"),
                                                            sStaff_id.Replace("'", "''"),
                                                            sStaff_tc.Replace("'", "''"),
                                                            sStaff_sc.Replace("'", "''"),
                                                            sStaff_en.Replace("'", "''"),
                                                            psStaff_tc.Replace("'", "''"),
                                                            psStaff_sc.Replace("'", "''"),
                                                            psStaff_en.Replace("'", "''"),
                                                            sStaffDt,
                                                            psRemark.Replace("'", "''"),
                                                            psTotalCost,
                                                            psStatus), True) Then
                        ' Only changed rows produce SQL. Added rows are inserted under this order
                        ' ID, Modified rows are updated, Deleted rows are deleted, and Unchanged
                        ' rows are skipped.
                        With dbPOHerb.DataTable
                            For Each dr As DataRow In .Rows
                                Select Case dr.RowState
                                    Case DataRowState.Added
                                        If dbPOHerb.bExNonQuery(clsSQL.insertPODtl(psPOID.Replace("'", "''"), dr, psStaff.Replace("'", "''")), True) = False Then
                                            Select Case msLang
                                                Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                                Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                                Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                                                Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                            End Select

                                            bUpdatePO = False
                                            Exit Function
                                        End If
                                    Case DataRowState.Modified
                                        If dbPOHerb.bExNonQuery(clsSQL.updatePODtl(dr, psStaff.Replace("'", "''")), True) = False Then
                                            Select Case msLang
                                                Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                                Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                                Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                                                Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                            End Select

                                            bUpdatePO = False
                                            Exit Function
                                        End If
                                    Case DataRowState.Deleted
                                        ' A deleted row's current values cannot be read, so the
                                        ' deletion is undone long enough for deletePODtl to read
                                        ' the line. After the delete statement, whether it succeeds
                                        ' or not, the row is marked deleted again, so the table
                                        ' still reflects the removal.
                                        dr.RejectChanges()

                                        ' The statement is built while the row is restored, so
                                        ' deletePODtl can read its values.
                                        If dbPOHerb.bExNonQuery(clsSQL.deletePODtl(dr), True) = False Then
                                            dr.Delete()
                                            Select Case msLang
                                                Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                                Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                                Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                                                Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                            End Select

                                            bUpdatePO = False
                                            Exit Function
                                        Else
                                            dr.Delete()
                                        End If
                                End Select
                            Next
                        End With
                    Else
                        Select Case msLang
                            Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                            Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                            Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        End Select

                        bUpdatePO = False
                        Exit Function
                    End If

                    ' Success leaves the function at once with True. A commit failure falls
                    ' through to the message and returns False.
                    If dbPOHerb.bCommitTransaction(True) Then
                        bUpdatePO = True
                        Exit Function
                    Else
                        Select Case msLang
                            Case "tc" : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            Case "sc" : MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                            Case "en" : MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                            Case Else : MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        End Select

                        bUpdatePO = False
                    End If
                End If
            End If
        Catch ex As Exception
            ' The function's value is not set in this branch, so an exception ends it returning
            ' False, the default for Boolean.
            EL.errLog(ex)
        End Try
    End Function

    '/// <summary>
    '/// Cancel a record in purchase order 
    '/// </summary>
    '/// <param name="psPOID">Purchase Order ID</param>
    '/// <param name="psStaff">Repacker that cancel the purchase order</param>
    Public Sub bCancelPO(psPOID As String, psStaff As String)
        Try
            ' Runs on dbPO's connection, outside any transaction opened on dbPOHerb. The list is
            ' reloaded only after success, so it shows the cancelled state.
            If dbPO.bExNonQuery(clsSQL.cancelPO(psPOID, psStaff), True) Then
                Select Case msLang
                    Case "tc" : MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                    Case "sc" : MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                    Case "en" : MsgBox("Seleted Item has voided", MsgBoxStyle.Exclamation, "Information")
                    Case Else : MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                End Select

                reloadPO()
            Else
                Select Case msLang
                    Case "tc" : MsgBox("取消失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc" : MsgBox("取消失败", MsgBoxStyle.Critical, "错误")
                    Case "en" : MsgBox("Void failed", MsgBoxStyle.Critical, "Error")
                    Case Else : MsgBox("取消失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    '/// <summary>
    '/// Insert new record to stock-in when a record is inserted in purchase order
    '/// </summary>
    '/// <param name="psStaff_id">Staff user ID that created the stock-in by auto order</param>
    '/// <param name="psStaff_tc">Staff Traditional Chinese name of purchase order</param>
    '/// <param name="psStaff_sc">Staff Simplified Chnese name of purchase order</param>
    '/// <param name="psStaff_en">Staff English name of purchase order</param>
    Public Sub bInsertStkIn(psStaff_id As String, psStaff As String, psStaff_tc As String, psStaff_sc As String, psStaff_en As String)
        ' A new clsStkIn is created for each call. It is built with "lt" English names and the
        ' default "0.0\0" cost format, whatever this object's own settings are.
        Dim clsStkIn As New clsStkIn(msLang, miGuard, "lt", False, "0.0\0")
        Dim dv As DataView = Nothing
        Dim txtID As New TextBox

        Try
            ' POInsertMode is set before dvStkInHerb is called, so the stock-in lines are obtained
            ' in the PO-insert mode.
            clsStkIn.POInsertMode = True
            dv = clsStkIn.dvStkInHerb()

            If Not dv Is Nothing Then
                For i As Integer = 0 To dbPOHerb.DataView.Count - 1
                    With dbPOHerb.DataView(i)
                        ' A confirmed quantity above zero for a herb not yet in the stock-in view
                        ' adds a new line. "And" evaluates both sides, so the table search runs
                        ' for every order line. A herb with zero confirmed quantity that is not
                        ' yet present is skipped.
                        If (.Item("poDtl_confirm_qty").ToString > 0) And (dv.ToTable.Select("herb_id = '" & .Item("herb_id").ToString & "'").Length = 0) Then
                            dv.AddNew.BeginEdit()

                            dv(dv.Count - 1).Item("herb_id") = .Item("herb_id").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_name_tc") = .Item("poDtl_herb_name_tc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_name_sc") = .Item("poDtl_herb_name_sc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_name_en_lt") = .Item("poDtl_herb_name_en_lt").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_name_en_py") = .Item("poDtl_herb_name_en_py").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_brand_tc") = .Item("poDtl_herb_brand_tc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_brand_sc") = .Item("poDtl_herb_brand_sc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_brand_en") = .Item("poDtl_herb_brand_en").ToString
                            ' The confirmed order quantity becomes the expected quantity on the
                            ' stock-in. Received and confirmed stock-in quantities start at "0"
                            ' until goods arrive.
                            dv(dv.Count - 1).Item("stkInDtl_po_qty") = .Item("poDtl_confirm_qty").ToString
                            dv(dv.Count - 1).Item("stkInDtl_po_unit_tc") = .Item("poDtl_herb_unit_tc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_po_unit_sc") = .Item("poDtl_herb_unit_sc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_po_unit_en") = .Item("poDtl_herb_unit_en").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_qty") = "0"
                            dv(dv.Count - 1).Item("stkInDtl_herb_unit_tc") = .Item("poDtl_herb_unit_tc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_unit_sc") = .Item("poDtl_herb_unit_sc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_herb_unit_en") = .Item("poDtl_herb_unit_en").ToString
                            dv(dv.Count - 1).Item("stkInDtl_confirm_qty") = "0"
                            dv(dv.Count - 1).Item("stkInDtl_confirm_unit_tc") = .Item("poDtl_herb_unit_tc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_confirm_unit_sc") = .Item("poDtl_herb_unit_sc").ToString
                            dv(dv.Count - 1).Item("stkInDtl_confirm_unit_en") = .Item("poDtl_herb_unit_en").ToString
                            dv(dv.Count - 1).Item("stkInDtl_current_stk") = .Item("poDtl_current_stk").ToString
                            dv(dv.Count - 1).Item("stkInDtl_cost") = .Item("poDtl_cost").ToString

                            dv.AddNew().CancelEdit()
                        Else
                            ' A second order line for a herb already in the view is merged into
                            ' that herb's first stock-in line, by adding its confirmed quantity to
                            ' stkInDtl_po_qty. No new line is created.
                            If dv.ToTable.Select("herb_id = '" & .Item("herb_id").ToString & "'").Length > 0 Then
                                For i2 As Integer = 0 To dv.Count - 1
                                    If Not dv(i2).Item("herb_id").ToString = .Item("herb_id").ToString Then Continue For
                                    dv(i2).Item("stkInDtl_po_qty") += .Item("poDtl_confirm_qty").ToString
                                    Exit For
                                Next
                            End If
                        End If
                    End With
                Next

                ' The text box is made read-only before it goes to clsStkIn.bInsertStkIn. Here
                ' that is the same signal bInsertPO uses for "generate an ID" rather than "read
                ' the typed ID".
                txtID.ReadOnly = True

                ' The stock-in is saved with POID as its order reference, an empty remark and
                ' status "2". The last argument is False.
                If Not clsStkIn.bInsertStkIn(txtID, POID, "", "2", psStaff_id, psStaff, psStaff_tc, psStaff_sc, psStaff_en, False) Then
                    Select Case msLang
                        Case "tc" : MsgBox("儲存入庫失敗", MsgBoxStyle.Exclamation, "提示")
                        Case "sc" : MsgBox("储存入库失败", MsgBoxStyle.Exclamation, "提示")
                        Case "en" : MsgBox("Save Failed", MsgBoxStyle.Exclamation, "Information")
                        Case Else : MsgBox("儲存入庫失敗", MsgBoxStyle.Exclamation, "提示")
                    End Select
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub


    '/// <summary>
    '/// Validate the data is valid or not before insert/update to purchase order/purchase order detail
    '/// </summary>
    '/// <param name="ptxtID">Textbox which show the purchase order ID</param>
    '/// <param name="pdt">Data table to be validated</param>
    Private Function bValidation(ptxtID As TextBox, pdt As DataTable) As Boolean
        ' A local clsInv instance is made here and hides the field of the same name; only bIDExist
        ' is called on it.
        Dim clsInv As New clsInv(msLang, miGuard)
        Dim dv As DataView = pdt.DefaultView

        Try
            ' A Nothing text box, as bUpdatePO passes, skips all ID checks. The line checks below
            ' still run.
            If Not ptxtID Is Nothing Then
                '--- Check the purchase order ID ---
                If ptxtID.ReadOnly = False And ptxtID.Text.Trim = "" Then
                    Select Case msLang
                        Case "tc" : MsgBox("請輸入訂單編號", MsgBoxStyle.Exclamation, "提示")
                        Case "sc" : MsgBox("请输入订单编号", MsgBoxStyle.Exclamation, "提示")
                        Case "en" : MsgBox("Please input Purchase Order ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else : MsgBox("請輸入訂單編號", MsgBoxStyle.Exclamation, "提示")
                    End Select

                    bValidation = False
                    Exit Function
                Else
                    If ptxtID.ReadOnly = False Then
                        ' A False result from bIDExist is treated as the ID already being taken,
                        ' so the typed ID is refused as a duplicate.
                        If clsInv.bIDExist("po", ptxtID.Text.Trim) = False Then
                            Select Case msLang
                                Case "tc" : MsgBox("訂單編號重複", MsgBoxStyle.Exclamation, "提示")
                                Case "sc" : MsgBox("订单编号重复", MsgBoxStyle.Exclamation, "提示")
                                Case "en" : MsgBox("Duplicated Purchase Order ID", MsgBoxStyle.Exclamation, "Information")
                                Case Else : MsgBox("訂單編號重複", MsgBoxStyle.Exclamation, "提示")
                            End Select

                            bValidation = False
                            Exit Function
                        End If
                    End If
                End If
            End If

            '--- Check the purchase order detail ---
            If bTempSaveMode = False Then
                If dv.Count = 0 Then
                    Select Case msLang
                        Case "tc" : MsgBox("請選擇藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc" : MsgBox("请选择药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en" : MsgBox("Please select item", MsgBoxStyle.Exclamation, "Information")
                        Case Else : MsgBox("請選擇藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select

                    bValidation = False
                    Exit Function
                Else
                    ' While confirming, zero ordered quantities are allowed, because lines added
                    ' in that mode start at "0.0".
                    If ConfirmMode = False Then
                        '--- Check the quantity, must be more than zero ---
                        For i As Integer = 0 To dv.Count - 1
                            ' The text is converted to a number before comparing, so "0", "0.0"
                            ' and "0.00" all count as zero. A blank value cannot convert and
                            ' throws; the catch then logs it and returns False without a message.
                            If dv(i).Item("poDtl_herb_qty").ToString = 0 Then
                                Select Case msLang
                                    Case "tc" : MsgBox("訂購量不可等於零", MsgBoxStyle.Exclamation, "提示")
                                    Case "sc" : MsgBox("订购量不可等于零", MsgBoxStyle.Exclamation, "提示")
                                    Case "en" : MsgBox("Quantity cannot be zero", MsgBoxStyle.Exclamation, "Information")
                                    Case Else : MsgBox("訂購量不可等於零", MsgBoxStyle.Exclamation, "提示")
                                End Select

                                bValidation = False
                                Exit Function
                            End If
                        Next
                    End If

                    '--- Check the cost, must not be less than zero ---
                    For i As Integer = 0 To dv.Count - 1
                        ' Negative unit costs are refused, while a zero cost is accepted. The
                        ' conversion works the same way as the quantity check above.
                        If dv(i).Item("poDtl_cost").ToString < 0 Then
                            Select Case msLang
                                Case "tc" : MsgBox("單價不可小於零", MsgBoxStyle.Exclamation, "提示")
                                Case "sc" : MsgBox("单价不可小于零", MsgBoxStyle.Exclamation, "提示")
                                Case "en" : MsgBox("Cost cannot be zero", MsgBoxStyle.Exclamation, "Information")
                                Case Else : MsgBox("單價不可小於零", MsgBoxStyle.Exclamation, "提示")
                            End Select

                            bValidation = False
                            Exit Function
                        End If
                    Next
                End If
            End If

            '--- Return the valid status ---
            bValidation = True
        Catch ex As Exception
            EL.errLog(ex)
            bValidation = False
        End Try
    End Function

    '/// <summary>
    '/// Generate a new purchase order ID
    '/// </summary>
    Private Function generatePOID() As String
        Dim dbPO As New DLL_Connection.clsDB
        Dim sID As String = ""
        Dim iLoop As Integer = 0

        Try
            ' Asks clsDB for a candidate key, then checks it against purchase_order.po_id below.
            sID = dbPO.sGetPrimaryKey("po_id")

            '--- Check the primary key of purchase order exist or not ---
            Do While (dbPO.bHasPrimaryKey("purchase_order", "po_id", sID)) And (iLoop < 50)
                sID = dbPO.sGetPrimaryKey("po_id")
                iLoop += 1
            Loop

            generatePOID = sID
        Catch ex As Exception
            ' An error goes on to bInsertPO, which logs it and saves nothing.
            Throw
        End Try
    End Function

    '/// <summary>
    '/// Get the hashtable which contains the list of cost of purchase order
    '/// </summary>
    '/// <param name="pdt">Datatable for caculating the cost</param>
    Private Function htHerbCost(pdt As DataTable) As System.Collections.Hashtable
        htHerbCost = New System.Collections.Hashtable
        Dim dblSubCost As Double = 0
        Dim iConfirmQty As Integer = 0

        Try
            For Each dr As DataRow In pdt.Rows
                ' Each herb_id is processed once, on its first row. Later rows for the same herb
                ' are already covered by the Select over all of its rows.
                If htHerbCost.ContainsKey(dr.Item("herb_id").ToString.Trim) = False Then
                    dblSubCost = 0
                    iConfirmQty = 0

                    For Each dr2 As DataRow In pdt.Select("herb_id = '" & dr.Item("herb_id").ToString.Trim & "'")
                        ' Subtotals and confirmed quantities are summed over every line of the
                        ' herb. The quantity total is held as an Integer, so fractional quantities
                        ' are rounded when stored.
                        dblSubCost += dr2.Item("poDtl_sub_cost")
                        iConfirmQty += dr2.Item("poDtl_confirm_qty")
                    Next

                    ' Stores the average unit cost per herb. For example, lines with subtotals 20
                    ' and 30 and quantities 2 and 3 give 50 / 5 = 10.
                    htHerbCost.Add(dr.Item("herb_id").ToString.Trim, dblSubCost / iConfirmQty)
                End If
            Next

            Return htHerbCost
        Catch ex As Exception
            MsgBox(ex.ToString)

            EL.errLog(ex)

            Return New System.Collections.Hashtable
        End Try
    End Function

    Public Function dblNumberFormat(ByVal pdblNumber As Double) As Double
        Dim iNumber As Integer = 0

        Try
            ' Fix drops the fraction toward zero, so 2.7 gives 2 and -1.3 gives -1.
            iNumber = Fix(pdblNumber)

            ' Whole numbers pass through unchanged. Any fraction is replaced by the truncated
            ' value plus one half, so 2.1 and 2.9 both become 2.5, and -1.3 becomes -0.5.
            If iNumber = pdblNumber Then
                Return pdblNumber
            Else
                Return iNumber + 0.5
            End If
        Catch ex As Exception
            EL.errLog(ex)
            ' If the conversion to Integer overflows, the error is logged and the function returns
            ' 0, the default for Double.
            Exit Function
        End Try
    End Function

End Class
