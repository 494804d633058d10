' Drives the stocktake screens. It builds language-specific grid columns, loads stocktake headers
' and their item lines through clsSQL queries wrapped in clsDB objects, and writes new or changed
' stocktakes back inside transactions. Three clsDB fields hold the state the methods share:
' dbStkTake holds the header list, dbStkTakeDtl the read-only lines of one stocktake, and
' dbStkTakeHerb the editable working lines. fetchStkTakeDtl loads those working lines, and
' filtering, sorting, Excel import, validation, saving and updateStock all act on them afterwards.
' The caller sets the mode properties before fetchStkTakeDtl and the save calls; they decide which
' query loads the lines, which columns are visible or read-only, and whether an empty line list
' may be saved. Headers and messages are picked by msLang, and most branches fall back to
' traditional Chinese for unknown codes.
Option Strict Off
Option Explicit On
Imports DLL_Error_Log
Imports DLL_Connection
Imports DLL_SQL
Imports DLL_Others
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text.RegularExpressions

Public Class clsStkTake
    Private EL As New clsErrorLog
    Private clsOther As New clsOther
    Private clsSQL As New clsSQL
    ''' <summary>
    ''' Current stocktake ID. While it is empty, fetchStkTakeDtl treats the lines as a new stocktake
    ''' (a fresh list or an Excel import) instead of loading saved lines. Only the StkTakeID
    ''' property writes it.
    ''' </summary>
    Private sStkTakeID As String = ""
    Private bEditMode As Boolean = False
    Private bEnableMode As Boolean = False
    ''' <summary>
    ''' Read by fetchStkTakeDtl. It is passed to the saved-lines query, it shows or hides the
    ''' confirm columns, and it makes the counted quantity column read-only.
    ''' </summary>
    Private bConfirmMode As Boolean = False
    ''' <summary>
    ''' When True, bValidation lets a stocktake be saved even if no line is visible.
    ''' </summary>
    Private bTempSaveMode As Boolean = False
    Private bPOInsertMode As Boolean = False
    ''' <summary>
    ''' Header list shared by refreshStkTake, drSelectStkTake, fetchStkTakeInfo, filterStkTake and
    ''' the completed-status check in bUpdateStkTake. reloadStkTake refreshes it from the database.
    ''' </summary>
    Private dbStkTake As New clsDB
    ''' <summary>
    ''' Read-only lines for the detail grid that refreshStkTakeDtl builds. It is replaced on each
    ''' call with a non-empty ID.
    ''' </summary>
    Private dbStkTakeDtl As New clsDB
    ''' <summary>
    ''' Working lines of the stocktake being edited. Their DataView carries the filter and sort from
    ''' selectSetting and sortSetting. The save and stock methods walk the DataTable, so they also
    ''' see rows the filter hides.
    ''' </summary>
    Private dbStkTakeHerb As New clsDB
    ''' <summary>
    ''' Selection text colour that fetchStkTakeDtl gives to the editable quantity columns.
    ''' </summary>
    Private cSelectForeColor As Color = Color.LightSalmon
    ''' <summary>
    ''' Language code, one of "tc", "sc" or "en". It picks headers and messages, and it supplies the
    ''' column suffix that selectSetting and fetchStkTakeDtl build names from, such as
    ''' stkTakeDtl_herb_brand_en.
    ''' </summary>
    Private msLang As String = "tc"
    ''' <summary>
    ''' Passed on only to clsInv in bValidation. Because Option Strict is Off, the Integer from the
    ''' constructor is converted to fit this String field.
    ''' </summary>
    Private miGuard As String = 0
    ''' <summary>
    ''' English-name choice for items. "lt" shows the en_lt name column in the English line layout
    ''' and any other value shows en_py. It is also passed to the line queries and the detail
    ''' inserts.
    ''' </summary>
    Private msItemEngName As String

    ''' <summary>
    ''' Read by fetchStkTakeDtl to choose between a new line list and saved lines. Neither save
    ''' method changes it: bInsertStkTake writes a local variable of the same name, and
    ''' bUpdateStkTake takes its ID as an argument.
    ''' </summary>
    Public Property StkTakeID() As String
        Get
            StkTakeID = sStkTakeID
        End Get

        Set(value As String)
            sStkTakeID = value
        End Set
    End Property

    Public Property EditMode() As Boolean
        Get
            EditMode = bEditMode
        End Get

        Set(value As Boolean)
            bEditMode = value
        End Set
    End Property

    Public Property EnableMode() As Boolean
        Get
            EnableMode = bEnableMode
        End Get

        Set(value As Boolean)
            bEnableMode = value
        End Set
    End Property

    Public Property ConfirmMode() As Boolean
        Get
            ConfirmMode = bConfirmMode
        End Get

        Set(value As Boolean)
            bConfirmMode = value
        End Set
    End Property

    Public Property TempSaveMode() As Boolean
        Get
            TempSaveMode = bTempSaveMode
        End Get

        Set(value As Boolean)
            bTempSaveMode = value
        End Set
    End Property

    Public Property POInsertMode() As Boolean
        Get
            POInsertMode = bPOInsertMode
        End Get

        Set(value As Boolean)
            bPOInsertMode = value
        End Set
    End Property

    ''' <summary>
    ''' None of the three values has any other setter. Switching language or item-name choice
    ''' therefore needs a new instance.
    ''' </summary>
    Sub New(psLang As String, piGuard As Integer, psItemEngName As String)
        msLang = psLang
        miGuard = piGuard
        msItemEngName = psItemEngName
    End Sub

    ''' <summary>
    ''' Adds the header-list columns for the current language. Unless calledByAdminTool is set, it
    ''' also loads all stocktake headers into dbStkTake and binds the grid to its view. In each
    ''' branch, only the columns in the chosen language get a width and are shown. The other
    ''' language variants and the ID fields are zero-width and hidden, so their values stay on the
    ''' bound rows for callers to read.
    ''' </summary>
    Public Sub refreshStkTake(pgrd As DataGridView, Optional calledByAdminTool As Boolean = False)
        Try
            ' The old source is dropped before the columns are added. The new one is bound only at
            ' the end, after every column exists.
            pgrd.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "盤點編號", "stkTake_id", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "盤點職員", "stkTake_staff_name_tc", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "盤點日期", "stkTake_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "覆核職員", "stkTake_confirm_staff_tc", 100, , True)
                    clsOther.addColumn(pgrd, "复核职员", "stkTake_confirm_staff_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkTake_confirm_staff_en", 0, , False)
                    clsOther.addColumn(pgrd, "覆核日期", "stkTake_confirm_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100, , True)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    ' Only the admin-tool variant gets a visible location column. Its data comes
                    ' from whatever source the caller binds.
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地點", "location_name", 100, , True)
                    End If
                Case "sc"
                    clsOther.addColumn(pgrd, "盘点编号", "stkTake_id", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "盘点职员", "stkTake_staff_name_sc", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "盘点日期", "stkTake_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "覆核職員", "stkTake_confirm_staff_tc", 0, , False)
                    clsOther.addColumn(pgrd, "复核职员", "stkTake_confirm_staff_sc", 100, , True)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkTake_confirm_staff_en", 0, , False)
                    clsOther.addColumn(pgrd, "复核日期", "stkTake_confirm_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 100, , True)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地点", "location_name", 100, , True)
                    End If
                Case "en"
                    clsOther.addColumn(pgrd, "Stocktake ID", "stkTake_id", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "Created By", "stkTake_staff_name_en", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Created Date", "stkTake_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "覆核職員", "stkTake_confirm_staff_tc", 0, , False)
                    clsOther.addColumn(pgrd, "复核职员", "stkTake_confirm_staff_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkTake_confirm_staff_en", 100, , True)
                    clsOther.addColumn(pgrd, "Confirmed Date", "stkTake_confirm_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, , False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 0, , False)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "Location", "location_name", 100, , True)
                    End If
                ' Codes other than tc, sc and en get the traditional Chinese headers.
                Case Else
                    clsOther.addColumn(pgrd, "盤點編號", "stkTake_id", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_id", 0, , False)
                    clsOther.addColumn(pgrd, "盤點職員", "stkTake_staff_name_tc", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_staff_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "盤點日期", "stkTake_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "覆核職員", "stkTake_confirm_staff_tc", 100, , True)
                    clsOther.addColumn(pgrd, "复核职员", "stkTake_confirm_staff_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkTake_confirm_staff_en", 0, , False)
                    clsOther.addColumn(pgrd, "覆核日期", "stkTake_confirm_dt", 100, , True, True, , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100, , True)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 0, , False)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 0, , False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name", 100, , True)
                    clsOther.addColumn(pgrd, "", "stkTake_progress_status", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_remark", 0, , False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, , False)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地點", "location_name", 100, , True)
                    End If
            End Select

            ' With calledByAdminTool no query runs here, and dbStkTake keeps what it held before.
            ' drSelectStkTake, fetchStkTakeInfo, filterStkTake and bUpdateStkTake still read that
            ' older copy.
            If Not calledByAdminTool Then
                dbStkTake = New clsDB(clsSQL.fetchStkTake)
                pgrd.DataSource = dbStkTake.DataView
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the saved lines of one stocktake in a read-only layout. It queries by ID, rebuilds the
    ''' grid's columns for the language, then binds the grid to dbStkTakeDtl's view.
    ''' </summary>
    Public Sub refreshStkTakeDtl(pgrd As DataGridView, psStkTakeID As String)
        Try
            ' Single quotes are doubled before an ID is put into query or filter text, so A'1
            ' becomes A''1. The same escaping is used for every text value this class concatenates
            ' into SQL or DataTable expressions.
            If Not psStkTakeID = "" Then
                dbStkTakeDtl = New clsDB(clsSQL.fetchStkTakeDtl(psStkTakeID.Replace("'", "''"), msItemEngName))
            Else
                ' With an empty ID no query runs. The DataView is set to Nothing before the grid
                ' is bound to it, so the previous stocktake's lines are not left on screen.
                dbStkTakeDtl.DataView = Nothing
            End If

            pgrd.DataSource = Nothing
            ' Columns are cleared here, so repeated calls rebuild the layout instead of adding to
            ' it.
            pgrd.Columns.Clear()

            ' There is no separate "tc" branch. tc and any unknown code both take the traditional
            ' Chinese headers in Case Else.
            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "ID", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_id", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_id", 0, , False)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 100, , True)
                    clsOther.addColumn(pgrd, "名称", "stkTakeDtl_herb_name", 140, , True)
                    clsOther.addColumn(pgrd, "品牌", "stkTakeDtl_herb_brand", 100, , True)
                    clsOther.addColumn(pgrd, "库存", "stkTakeDtl_current_stk", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit", 45, , True)
                    clsOther.addColumn(pgrd, "盘点", "stkTakeDtl_herb_qty", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit", 45, , True)
                    clsOther.addColumn(pgrd, "复核", "stkTakeDtl_confirm_qty", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit", 45, , True)
                    clsOther.addColumn(pgrd, "差异", "stkTakeDtl_diff_qty", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit", 45, , True)
                Case "en"
                    clsOther.addColumn(pgrd, "", "ID", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_id", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_id", 0, , False)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 100, , True)
                    clsOther.addColumn(pgrd, "Name", "stkTakeDtl_herb_name", 140, , True)
                    clsOther.addColumn(pgrd, "Brand", "stkTakeDtl_herb_brand", 100, , True)
                    clsOther.addColumn(pgrd, "Stk. Qty.", "stkTakeDtl_current_stk", 90, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit", 48, , True)
                    clsOther.addColumn(pgrd, "Actual Qty.", "stkTakeDtl_herb_qty", 90, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit", 48, , True)
                    clsOther.addColumn(pgrd, "Confirm Qty.", "stkTakeDtl_confirm_qty", 98, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit", 48, , True)
                    clsOther.addColumn(pgrd, "Variance", "stkTakeDtl_diff_qty", 90, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit", 48, , True)
                Case Else
                    clsOther.addColumn(pgrd, "", "ID", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_id", 0, , False)
                    clsOther.addColumn(pgrd, "", "stkTake_id", 0, , False)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100, , True)
                    clsOther.addColumn(pgrd, "名稱", "stkTakeDtl_herb_name", 140, , True)
                    clsOther.addColumn(pgrd, "品牌", "stkTakeDtl_herb_brand", 100, , True)
                    clsOther.addColumn(pgrd, "庫存", "stkTakeDtl_current_stk", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit", 45, , True)
                    clsOther.addColumn(pgrd, "盤點", "stkTakeDtl_herb_qty", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit", 45, , True)
                    clsOther.addColumn(pgrd, "覆核", "stkTakeDtl_confirm_qty", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit", 45, , True)
                    clsOther.addColumn(pgrd, "差異", "stkTakeDtl_diff_qty", 100, , True, , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit", 45, , True)
            End Select

            pgrd.DataSource = dbStkTakeDtl.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Numbers the rows of the grid's data source 1, 2, 3 and so on into the ID field, in the
    ''' view's current order. It then passes the row count, grid and panel to
    ''' clsNavigator.navigator. Option Strict Off lets pgrd.DataSource be used late-bound, so the
    ''' source must expose Count and Item(i).Item("ID"), as the DataViews bound in this class do.
    ''' </summary>
    Public Sub refreshNavigator(pgrd As DataGridView, ptlp As TableLayoutPanel, Optional piRowCount As Integer = 0)
        Dim clsNavigator As New clsNavigator

        Try
            ' A caller-supplied piRowCount is kept. 0 means count the rows in the current view, so
            ' a filtered view showing 25 rows gives 25.
            If piRowCount = 0 Then piRowCount = pgrd.DataSource.Count
            ' Numbering follows the current filter and sort. After selectSetting or sortSetting it
            ' must run again for the IDs to match the new order.
            For i As Integer = 0 To pgrd.DataSource.Count - 1
                pgrd.DataSource.Item(i).Item("ID") = i + 1
            Next
            clsNavigator.navigator(piRowCount, pgrd, ptlp)
            ' Column 0 is the ID column in the line layouts built here. It is hidden again after
            ' the navigator has run.
            pgrd.Columns(0).Visible = False
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes dbStkTake from the database through updateDataSet. filterStkTake and
    ''' bUpdateStkTake call it before reading headers, and bCancelStkTake calls it after a
    ''' successful cancel.
    ''' </summary>
    Public Sub reloadStkTake()
        Try
            dbStkTake.updateDataSet()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Finds a header by exact ID in dbStkTake's table, ignoring any view filter, and returns the
    ''' first match. When none matches, or on an error, it returns a row from NewRow. That row has
    ''' the table's columns but is not added to the table, so callers always get a row to read.
    ''' </summary>
    Public Function drSelectStkTake(psStkTakeID As String, pdv As DataView) As DataRow
        Dim dr As DataRow() = Nothing
        Try
            dr = dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")
            If dr.Length > 0 Then
                Return dr(0)
            Else
                Return dbStkTake.DataTable.NewRow
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbStkTake.DataTable.NewRow
        End Try
    End Function

    ''' <summary>
    ''' Reloads the headers, then filters pdv to IDs containing the given text.
    ''' </summary>
    Public Sub filterStkTake(psStkTakeID As String, pdv As DataView)
        Try
            ' Trimming and quote doubling happen before the empty check, so an ID of only spaces
            ' clears the filter instead of searching for spaces.
            psStkTakeID = psStkTakeID.Trim.Replace("'", "''")
            reloadStkTake()

            If psStkTakeID = "" Then
                pdv.RowFilter = ""
            Else
                ' The text can appear anywhere in the ID: "07" gives StkTake_id LIKE '%07%', which
                ' matches both ST0701 and AB1070.
                pdv.RowFilter = "StkTake_id LIKE '%" & psStkTakeID & "%'"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills dbStkTakeHerb with the working lines and binds them to the grid. There are three
    ''' paths: load a saved stocktake, build a fresh list for a new one, or apply counts from an
    ''' Excel table to the fresh list already loaded. After loading, it adds a 40-column layout,
    ''' sets visibility and read-only state from bConfirmMode, binds the grid, and highlights rows
    ''' with highlightYellow.
    ''' </summary>
    Public Sub fetchStkTakeDtl(psStkTakeID As String, pgrd As DataGridView, psItemEngName As String, Optional pdtExcel As DataTable = Nothing)
        Try
            ' The path depends on the StkTakeID property, not on psStkTakeID. An empty property
            ' means a new stocktake, and psStkTakeID is read only when the property is set.
            If sStkTakeID = "" Then
                ' Excel import. Column 0 of each Excel row is the item ID and column 5 is the
                ' counted quantity. Nothing is reloaded, so an earlier call without pdtExcel must
                ' already have filled dbStkTakeHerb with the fresh list.
                If pdtExcel IsNot Nothing Then
                    Dim sNoSuchHerb As String = ""
                    pgrd.Columns(0).Visible = False
                    For i As Integer = 0 To pdtExcel.Rows.Count - 1
                        Dim sHerbID As String = pdtExcel.Rows(i)(0).ToString
                        Dim sStkQty As String = pdtExcel.Rows(i)(5).ToString

                        ' IDs must match a line exactly. IDs with no line are collected, one per
                        ' line of text, and reported together in one message after the loop.
                        If dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'").Length > 0 Then
                            ' An empty or non-numeric count in column 5 leaves the line as it is.
                            If IsNumeric(sStkQty) Then
                                dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'")(0).Item("stkTakeDtl_herb_cal_qty") = sStkQty
                                ' Variance is the counted quantity minus system stock, stored as
                                ' one-decimal text. A count of 12.5 against stock of 10 gives "2.5",
                                ' and 8 against 10 gives "-2.0".
                                dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'")(0).Item("stkTakeDtl_diff_qty") = Format(CDbl(dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'")(0).Item("stkTakeDtl_herb_cal_qty") - dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'")(0).Item("stkTakeDtl_current_stk")), "0.0")
                                ' The confirmed quantity is preset to the imported count in
                                ' one-decimal text: 12 becomes "12.0" and 12.5 stays "12.5".
                                dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'")(0).Item("stkTakeDtl_confirm_qty") = Format(CDbl(dbStkTakeHerb.DataTable.Select("herb_id = '" & sHerbID.Replace("'", "''") & "'")(0).Item("stkTakeDtl_herb_cal_qty")), "0.0")
                            End If
                        Else
                            sNoSuchHerb &= sHerbID & vbNewLine
                        End If
                    Next

                    If sNoSuchHerb.Length > 0 Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("沒有此藥: " & sNoSuchHerb)
                            Case "sc"
                                MsgBox("没有此药: " & sNoSuchHerb)
                            Case "en"
                                MsgBox("No such Herb: " & sNoSuchHerb)
                            Case Else
                                MsgBox("沒有此藥: " & sNoSuchHerb)
                        End Select
                    End If
                Else
                    ' New stocktake without a file: a fresh line list comes from
                    ' fetchNewStkTakeDtl, and the English-name choice is passed on.
                    dbStkTakeHerb = New clsDB(clsSQL.fetchNewStkTakeDtl(psItemEngName))
                End If
            Else
                ' Saved stocktake: its lines are loaded by ID, and bConfirmMode is passed to the
                ' query builder.
                dbStkTakeHerb = New clsDB(clsSQL.fetchLoadStkTakeDtl(psStkTakeID.Replace("'", "''"), bConfirmMode))
            End If
            pgrd.DataSource = Nothing

            ' Each branch adds the same 40 fields in the same order, apart from small swaps inside
            ' the name groups, and shows only the current language's columns. Counting from an
            ' empty grid, bEqual is last, at index 39, which is the index highlightYellow reads.
            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "ID", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "MODI", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTake_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 80, , True, , 0)
                    clsOther.addColumn(pgrd, "名称", "stkTakeDtl_herb_name_sc", 120, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "stkTakeDtl_herb_brand_sc", 65, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_brand_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_brand_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "func_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "herb_status", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "状态", "herb_status_name", 40, , True, , 0)
                    clsOther.addColumn(pgrd, "功能", "func_name_sc", 100, , True, , 0)
                    clsOther.addColumn(pgrd, "", "func_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "func_name_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_qty", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "库存", "REAL_stkTakeDtl_current_stk", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_sc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "现存", "stkTakeDtl_current_stk", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_sc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "盘点", "stkTakeDtl_herb_cal_qty", 100, , True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_sc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "复核", "stkTakeDtl_confirm_qty", 100, , True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_sc", 4, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "差异", "stkTakeDtl_diff_qty", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_sc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "bEqual", 0, , False, , 0)
                Case "en"
                    clsOther.addColumn(pgrd, "", "ID", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "MODI", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTake_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 50, , True, , 0)
                    ' In the English layout, msItemEngName decides which of the two English name
                    ' columns is shown. The other one stays hidden and zero-width.
                    If msItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkTakeDtl_herb_name_en_lt", 140, , True, , 0)
                        clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_en_py", 0, , False, , 0)
                    Else
                        clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_en_lt", 0, , False, , 0)
                        clsOther.addColumn(pgrd, "Name", "stkTakeDtl_herb_name_en_py", 140, , True, , 0)
                    End If
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Brand", "stkTakeDtl_herb_brand_en", 65, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_brand_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "func_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "herb_status", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Status", "herb_status_name", 60, , True, , 0)
                    clsOther.addColumn(pgrd, "Fn. Name", "func_name_en", 100, , True, , 0)
                    clsOther.addColumn(pgrd, "", "func_name_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "func_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_qty", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Stk. Qty.", "REAL_stkTakeDtl_current_stk", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_en", 55, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Curr. Stock", "stkTakeDtl_current_stk", 90, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_en", 55, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Actual Qty.", "stkTakeDtl_herb_cal_qty", 90, , True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_en", 55, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Confirmed Qty.", "stkTakeDtl_confirm_qty", 90, , True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_en", 55, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "Variance", "stkTakeDtl_diff_qty", 90, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_en", 55, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_tc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "bEqual", 0, , False, , 0)
                Case Else
                    clsOther.addColumn(pgrd, "", "ID", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "MODI", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTake_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, , True, , 0)
                    clsOther.addColumn(pgrd, "名稱", "stkTakeDtl_herb_name_tc", 120, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_en_lt", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_name_en_py", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "品牌", "stkTakeDtl_herb_brand_tc", 65, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_brand_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_brand_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "func_id", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "herb_status", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "狀態", "herb_status_name", 40, , True, , 0)
                    clsOther.addColumn(pgrd, "功能", "func_name_tc", 100, , True, , 0)
                    clsOther.addColumn(pgrd, "", "func_name_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "func_name_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_qty", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "庫存", "REAL_stkTakeDtl_current_stk", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_tc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "現存", "stkTakeDtl_current_stk", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_tc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_current_stk_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "盤點", "stkTakeDtl_herb_cal_qty", 100, , True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_tc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_herb_cal_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "覆核", "stkTakeDtl_confirm_qty", 100, , True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_tc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_confirm_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "差異", "stkTakeDtl_diff_qty", 100, , True, , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_tc", 45, , True, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_sc", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "stkTakeDtl_diff_unit_en", 0, , False, , 0)
                    clsOther.addColumn(pgrd, "", "bEqual", 0, , False, , 0)
            End Select

            ' Runs before binding, so the settings apply to the columns just added. Confirm mode
            ' shows the confirm columns and locks the counted column. Otherwise the confirm
            ' columns are hidden and the counted column stays editable.
            For i As Integer = 0 To pgrd.ColumnCount - 1
                With pgrd
                    If .Columns(i).DataPropertyName = "stkTakeDtl_herb_cal_qty" Or .Columns(i).DataPropertyName = "stkTakeDtl_confirm_qty" Then
                        ' In confirm mode the counted column is made read-only below, so it keeps
                        ' the default selection colour. Both quantity columns get the highlight
                        ' colour in every other case.
                        If bConfirmMode = True AndAlso .Columns(i).DataPropertyName = "stkTakeDtl_herb_cal_qty" Then
                        Else
                            .Columns(i).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                        End If
                    End If

                    ' The unit column name is built from msLang, so for "en" it is
                    ' stkTakeDtl_confirm_unit_en. The matching confirm unit column is shown or
                    ' hidden together with the confirm quantity.
                    If .Columns(i).DataPropertyName = "stkTakeDtl_confirm_qty" Or .Columns(i).DataPropertyName = "stkTakeDtl_confirm_unit_" & msLang Then
                        .Columns(i).Visible = bConfirmMode
                    ElseIf .Columns(i).DataPropertyName = "stkTakeDtl_herb_cal_qty" Then
                        .Columns(i).ReadOnly = bConfirmMode
                    End If
                End With
            Next

            ' highlightYellow runs after binding because it reads cell values from the bound rows.
            pgrd.DataSource = dbStkTakeHerb.DataView

            highlightYellow(pgrd)
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the ID and remark of the matching header in dbStkTake into the two text boxes. With
    ''' no match, both boxes keep their current text.
    ''' </summary>
    Public Sub fetchStkTakeInfo(psStkTakeID As String, ptxtStkTakeID As TextBox, ptxtRemark As TextBox)
        Dim dr As DataRow() = Nothing
        Try
            dr = dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")
            If dr.Length > 0 Then
                ptxtStkTakeID.Text = dr(0).Item("stkTake_id").ToString
                ptxtRemark.Text = dr(0).Item("stkTake_remark").ToString
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    Public Sub refreshBrand(pcmb As ComboBox)
        Dim db As clsDB = Nothing
        Try
            ' Brand names are read in the display language, the brand column selectSetting filters.
            db = New clsDB(clsSQL.fetchBrand(False, msLang))

            ' The first item is the "all brands" text, "全部" or "All", which selectSetting treats
            ' as no brand filter. Items are appended to whatever the box already holds.
            Select Case msLang
                Case "tc"
                    pcmb.Items.Add("全部")
                Case "sc"
                    pcmb.Items.Add("全部")
                Case "en"
                    pcmb.Items.Add("All")
                Case Else
                    pcmb.Items.Add("全部")
            End Select
            ' Index 0 already exists here, so the "all" item is selected before any brand names
            ' are added.
            pcmb.SelectedIndex = 0
            For i As Integer = 0 To db.DataView.Count - 1
                pcmb.Items.Add(db.DataView(i)("herb_brand").ToString)
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds the function list to the combo box with an extra first row whose func_id is "0".
    ''' selectSetting treats func ID "0" as no function filter.
    ''' </summary>
    Public Sub refreshFunction(pcmb As ComboBox)
        Dim db As clsDB = Nothing
        Dim dr As DataRow = Nothing

        Try
            db = New clsDB(clsSQL.fetchFunction)
            With db.DataTable
                dr = .NewRow
                dr("func_id") = "0"
                Select Case msLang
                    Case "tc"
                        dr("func_name") = "全部"
                    Case "sc"
                        dr("func_name") = "全部"
                    Case "en"
                        dr("func_name") = "All"
                    Case Else
                        dr("func_name") = "全部"
                End Select
                ' The "all" row is inserted at position 0 of the in-memory table, so it heads the
                ' list. Nothing here writes it back to the database.
                .Rows.InsertAt(dr, 0)
            End With

            ' DisplayMember and ValueMember are set before DataSource, so the list binds with them
            ' already in place.
            pcmb.DisplayMember = "func_name"
            pcmb.ValueMember = "func_id"
            pcmb.DataSource = db.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the sort-column list from the grid's current columns. Each entry's value is the
    ''' column's bound field name, which sortSetting later uses directly as the sort column.
    ''' </summary>
    Public Sub refreshSortOrder(pcmb As ComboBox, pgrd As DataGridView)
        Dim dt As New DataTable
        Try
            dt.Columns.Add("sort_id")
            dt.Columns.Add("sort_name")

            For i As Integer = 0 To pgrd.ColumnCount - 1
                With pgrd.Columns(i)
                    ' Columns with an empty header are left out. In fetchStkTakeDtl's layout, that
                    ' covers every hidden helper column and the unlabelled unit columns, so only
                    ' labelled columns can be chosen.
                    If .HeaderCell.Value <> "" Then
                        dt.Rows.Add(.DataPropertyName, .HeaderCell.Value)
                    End If
                End With
            Next

            pcmb.DisplayMember = "sort_name"
            pcmb.ValueMember = "sort_id"
            pcmb.DataSource = New DataView(dt)
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Counts the working lines that match a filter after any trailing ID-range part has been
    ''' removed. For example, "func_id = 3 AND (ID &gt;= 1 AND ID &lt;= 20)" is cut at the last
    ''' "(ID" to "func_id = 3 AND ". The dangling " AND " is then removed, leaving "func_id = 3".
    ''' </summary>
    Public Function iStkTakeHerbRowCount(psFilter As String) As Integer
        Try
            If Not psFilter.LastIndexOf("(ID") < 0 Then
                psFilter = psFilter.Substring(0, psFilter.LastIndexOf("(ID"))
            End If

            ' The pattern only matches " AND " at the very end of the text, so a filter with no ID
            ' part is left unchanged.
            If Regex.Match(psFilter, " AND $").Success = True Then
                psFilter = psFilter.Substring(0, psFilter.LastIndexOf(" AND "))
            End If
            ' The count is over the whole table, not the view, so only the filter text decides it.
            ' An empty filter counts every row.
            Return dbStkTakeHerb.DataTable.Select(psFilter).Length
        Catch ex As Exception
            ' After an exception the function falls through and returns the Integer default, 0.
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds the working-line view's RowFilter from the combo-box choices, joining the active
    ''' conditions with AND. For example, brand "ABC" in English, func "3", piModified 2, piStatus 1
    ''' and pbShowNoStk False give: stkTakeDtl_herb_brand_en = 'ABC' AND func_id = 3 AND MODI = 1
    ''' AND herb_status &lt;&gt; 0 AND stkTakeDtl_current_stk &gt; 0.
    ''' </summary>
    Public Sub selectSetting(psBrand As String, psFuncID As String, piModified As Integer, piStatus As Integer, pbShowNoStk As Boolean)
        Dim aryFilter As New ArrayList
        Dim sFilter As String = ""

        Try
            With dbStkTakeHerb.DataView
                ' "全部" and "All" are the first items refreshBrand adds, so picking either one
                ' leaves brands unfiltered.
                If Not psBrand = "全部" And Not psBrand = "All" Then
                    aryFilter.Add("stkTakeDtl_herb_brand_" & msLang & " = '" & psBrand.Replace("'", "''") & "'")
                End If

                If Not psFuncID = "0" Then
                    ' The function ID goes in unquoted, so it must be numeric text, such as the
                    ' func_id values bound by refreshFunction.
                    aryFilter.Add("func_id = " & psFuncID & "")
                End If

                If piModified > 0 Then
                    ' piModified is shifted down by one: 0 means no filter, 1 gives MODI = 0 and 2
                    ' gives MODI = 1. The subtraction happens before the concatenation because "-"
                    ' binds tighter than "&".
                    aryFilter.Add("MODI = " & piModified - 1 & "")
                End If

                ' Only the value 1 adds a status condition. Every other value leaves status
                ' unfiltered.
                If piStatus = 1 Then
                    aryFilter.Add("herb_status <> 0")
                End If

                If pbShowNoStk = False Then
                    aryFilter.Add("stkTakeDtl_current_stk > 0")
                End If

                ' With no conditions, Join returns an empty string. The IIf guard also turns a
                ' Nothing result into "", so the filter is cleared either way.
                sFilter = Join(aryFilter.ToArray, " AND ")
                .RowFilter = IIf(sFilter Is Nothing, "", sFilter)
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Applies a sort to the working-line view and leaves its filter as it was. The filter is
    ''' saved, cleared while Sort is set, and then put back, so the view ends with the new order and
    ''' the same rows. psSortID is a field name such as one supplied by refreshSortOrder.
    ''' </summary>
    Public Sub sortSetting(psSortID As String, pbASC As Boolean)
        Dim sFilter As String = ""
        Try
            sFilter = dbStkTakeHerb.DataView.RowFilter
            dbStkTakeHerb.DataView.RowFilter = ""
            dbStkTakeHerb.DataView.Sort = psSortID & IIf(pbASC = True, " ASC", " DESC")
            dbStkTakeHerb.DataView.RowFilter = sFilter
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Saves a new stocktake. It validates, picks the ID, inserts the header and then every working
    ''' line inside one transaction, and commits. It returns True only after the commit succeeds.
    ''' Any failed step shows a save-failed message and returns False.
    ''' </summary>
    Public Function bInsertStkTake(ptxtID As TextBox, psRemark As String, psStatus As String, psStaff_id As String, psStaff As String, psStaff_tc As String, psStaff_sc As String, psStaff_en As String) As Boolean
        ' This local hides the sStkTakeID field, so a save never changes the StkTakeID property.
        Dim sStkTakeID As String = ""

        Try
            ' Validation counts lines in the filtered view. A filter that hides every line blocks
            ' the save unless TempSaveMode is set.
            If Not bValidation(ptxtID, dbStkTakeHerb.DataView) Then
                Return False
            End If

            ' A read-only ID box means the ID is generated. Otherwise the typed ID is used, and
            ' bValidation has already checked that it is not empty and not a duplicate.
            If ptxtID.ReadOnly Then
                sStkTakeID = generateStkTakeID()
            Else
                sStkTakeID = ptxtID.Text.Trim
            End If

            dbStkTakeHerb.beginTransaction(True, "")
            If dbStkTakeHerb.bExNonQuery(clsSQL.insertStkTake(sStkTakeID.Replace("'", "''"), psStaff_id.Replace("'", "''"), psStaff.Replace("'", "''"), psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), psRemark.Replace("'", "''"), psStatus), True, "", "mitatro") Then
                With dbStkTakeHerb.DataTable
                    ' Every row of the table is inserted, including rows the current filter hides.
                    ' psStaff is recorded with each line.
                    For Each dr As DataRow In .Rows
                        If Not dbStkTakeHerb.bExNonQuery(clsSQL.insertStkTakeDtl(sStkTakeID.Replace("'", "''"), dr, psStaff.Replace("'", "''"), msItemEngName), True, "", "mitatro") Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select

                            Return False
                        End If
                    Next
                End With
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select

                Return False
            End If

            If dbStkTakeHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select

                Return False
            End If
        Catch ex As Exception
            ' An exception, including one rethrown by generateStkTakeID, is logged. The function
            ' then ends with the Boolean default, False.
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Saves changes to an existing stocktake. It validates the lines, refuses a stocktake that is
    ''' already completed (status "8"), then updates the header and each line inside one transaction
    ''' and commits. When psStatus is "8", the original creator is kept and a confirm date is
    ''' written; in every other case the current user is written as both staff sets.
    ''' </summary>
    Public Function bUpdateStkTake(psStkTakeID As String, psRemark As String, psStatus As String, psStaff_id As String, psStaff_tc As String, psStaff_sc As String, psStaff_en As String) As Boolean
        Dim sStaff_id As String = ""
        Dim sStaff_tc As String = ""
        Dim sStaff_sc As String = ""
        Dim sStaff_en As String = ""
        Dim sConfirm_dt As String = ""

        Try
            ' Passing Nothing skips the ID checks in bValidation, leaving only the line-count rule
            ' and TempSaveMode.
            If Not bValidation(Nothing, dbStkTakeHerb.DataView) Then
                Return False
            End If

            ' The headers are reloaded so the completed check below sees the status in the
            ' database, not the copy loaded earlier.
            reloadStkTake()

            If dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'" & " AND invStatus_id = '8'").Length > 0 Then
                Select Case msLang
                    Case "tc"
                        MsgBox("此盤點已經覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("此盘点已经覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("The stocktake has completed and cannot be edited", MsgBoxStyle.Exclamation, "Information")
                End Select

                Return False
            End If

            ' When completing, the creator's ID and names are read back from the header row and
            ' trimmed. The confirm date is the header's stkTake_dt, formatted as yyyy/MM/dd
            ' HH:mm:ss. When not completing, the passed-in staff values are used and the confirm
            ' date stays empty.
            If psStatus = "8" AndAlso dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'").Length > 0 Then
                sStaff_id = dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")(0).Item("stkTake_staff_id").ToString.Trim
                sStaff_tc = dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")(0).Item("stkTake_staff_name_tc").ToString.Trim
                sStaff_sc = dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")(0).Item("stkTake_staff_name_sc").ToString.Trim
                sStaff_en = dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")(0).Item("stkTake_staff_name_en").ToString.Trim
                sConfirm_dt = CDate(dbStkTake.DataTable.Select("stkTake_id = '" & psStkTakeID.Replace("'", "''") & "'")(0).Item("stkTake_dt")).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                sStaff_id = psStaff_id
                sStaff_tc = psStaff_tc
                sStaff_sc = psStaff_sc
                sStaff_en = psStaff_en
                sConfirm_dt = ""
            End If

            dbStkTakeHerb.beginTransaction(True, "")
            ' Two staff sets are passed: sStaff_* for the creator and psStaff_tc, psStaff_sc and
            ' psStaff_en for the current user. When completing, they can therefore differ.
            If dbStkTakeHerb.bExNonQuery(clsSQL.updateStkTake(psStkTakeID.Replace("'", "''"), sStaff_id.Replace("'", "''"), sStaff_tc.Replace("'", "''"), sStaff_sc.Replace("'", "''"), sStaff_en.Replace("'", "''"), psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), sConfirm_dt, psRemark.Replace("'", "''"), psStatus), True, "", "mitatro") Then
                With dbStkTakeHerb.DataTable
                    For Each dr As DataRow In .Rows
                        ' Rows added since loading are inserted under psStkTakeID. Every other row
                        ' state, unchanged rows included, is sent as an update.
                        Select Case dr.RowState
                            Case DataRowState.Added
                                If Not dbStkTakeHerb.bExNonQuery(clsSQL.insertStkTakeDtl(psStkTakeID.Replace("'", "''"), dr, psStaff_tc.Replace("'", "''"), msItemEngName), True, "", "mitatro") Then
                                    Select Case msLang
                                        Case "tc"
                                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                        Case "sc"
                                            MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                        Case "en"
                                            MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                        Case Else
                                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                    End Select

                                    Return False
                                End If
                            Case Else
                                If Not dbStkTakeHerb.bExNonQuery(clsSQL.updateStkTakeDtl(dr, psStaff_tc.Replace("'", "''")), True, "", "mitatro") Then
                                    Select Case msLang
                                        Case "tc"
                                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                        Case "sc"
                                            MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                        Case "en"
                                            MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                        Case Else
                                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                    End Select

                                    Return False
                                End If
                        End Select
                    Next
                End With
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select

                Return False
            End If

            If dbStkTakeHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select

                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Cancels a stocktake with a single statement outside any explicit transaction, recording the
    ''' staff given. On success it confirms the cancel and reloads the header list; on failure it
    ''' shows a cancel-failed message.
    ''' </summary>
    Public Sub bCancelStkTake(psStkTakeID As String, psStaff As String)
        Try
            If dbStkTake.bExNonQuery(clsSQL.cancelStkTake(psStkTakeID.Replace("'", "''"), psStaff.Replace("'", "''")), True, "", "mitatro") Then
                Select Case msLang
                    Case "tc"
                        MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Selected item has voided", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                End Select

                reloadStkTake()
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("取消失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("取消失败", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Void failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("取消失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Applies each working line's variance text, stkTakeDtl_diff_qty, to its item's stock through
    ''' clsSQL.updateStock. A line with variance "-2.0" passes its herb_id and "-2.0". It runs in
    ''' one transaction over every row of the table, whatever the view filter shows. The first
    ''' failing line stops the loop, shows a message and returns False.
    ''' </summary>
    Public Function updateStock() As Boolean
        Try
            dbStkTakeHerb.beginTransaction(True, "")
            With dbStkTakeHerb
                For i As Integer = 0 To .DataTable.Rows.Count - 1
                    Dim dr As DataRow = .DataTable.Rows(i)
                    If Not .bExNonQuery(clsSQL.updateStock(dr.Item("herb_id").ToString.Replace("'", "''"), dr.Item("stkTakeDtl_diff_qty").ToString.Replace("'", "''")), True, "", "mitatro") Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            Case "sc"
                                MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                            Case "en"
                                MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                            Case Else
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        End Select

                        Return False
                    End If
                Next
            End With
            If dbStkTakeHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select

                Return False
            End If
        Catch ex As Exception
            ' After a logged exception the function returns the Boolean default, False.
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure, each showing its own message. If a text
    ''' box is given and is editable, its ID must be non-empty and pass clsInv.bIDExist. Outside
    ''' TempSaveMode, pdv must then show at least one line.
    ''' </summary>
    Private Function bValidation(ptxtID As TextBox, pdv As DataView) As Boolean
        Dim clsInv As New clsInv(msLang, miGuard)

        Try
            If ptxtID IsNot Nothing Then
                'If ID is not empty 
                If ptxtID.ReadOnly = False And ptxtID.Text.Trim = "" Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入盤點編號", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入盘点编号", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please input Stocktake ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入盤點編號", MsgBoxStyle.Exclamation, "提示")
                    End Select

                    Return False
                End If

                'If ID is not exist 
                If ptxtID.ReadOnly = False Then
                    ' A False result from clsInv.bIDExist is reported as a duplicated ID and stops
                    ' the save.
                    If clsInv.bIDExist("stkTake", ptxtID.Text.Trim) = False Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("盤點編號重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("盘点编号重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Stocktake ID", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("盤點編號重複", MsgBoxStyle.Exclamation, "提示")
                        End Select

                        Return False
                    End If
                End If
            End If

            ' The count is of pdv's visible rows, so a filter that hides every line fails this
            ' check even when the table holds lines.
            If bTempSaveMode = False Then
                If pdv.Count = 0 Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("沒有藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("没有药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Item cannot be found", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("沒有藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select

                    Return False
                End If

                Return True
            End If
            ' In TempSaveMode, an empty line list is accepted.
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called from bInsertStkTake before that method opens its transaction. It uses its own clsDB
    ''' instance.
    ''' </summary>
    Private Function generateStkTakeID() As String
        Dim db As New clsDB
        Dim sPK As String = ""
        Dim i As Integer = 0

        Try
            sPK = db.sGetPrimaryKey("stkTake_id", "")
            ' The key is regenerated while it already exists in stock_take, at most 50 more times,
            ' so up to 51 keys are tried. After that the last key is returned even if it is taken.
            ' An exception goes on to bInsertStkTake, which logs it and saves nothing.
            While db.bHasPrimaryKey("stock_take", "stkTake_id", sPK) And i < 50
                sPK = db.sGetPrimaryKey("stkTake_id", "")
                i += 1
            End While

            Return sPK
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a trimmed item ID matches a working line exactly, over the whole table and
    ''' ignoring the view filter. " H01 " matches a line with H01, but "H0" does not. Errors are
    ''' logged and count as not found.
    ''' </summary>
    Public Function bHerbExist(psKeyWord As String) As Boolean
        Try
            psKeyWord = psKeyWord.Trim.Replace("'", "''")
            If dbStkTakeHerb.DataTable.Select("herb_id = '" & psKeyWord & "'").Length > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the text parses as a Double that is zero or more. "3.5" and "0" give True,
    ''' while "-1", "" and "abc" give False.
    ''' </summary>
    Public Function bInvalidNumber(psNumber As String) As Boolean
        Try
            Dim dNumber As Double = 0
            If Double.TryParse(psNumber, dNumber) AndAlso CDbl(psNumber) >= 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives a light yellow background to each row whose bEqual value is 0. bEqual is read from
    ''' column index 39, its position in fetchStkTakeDtl's layout when that layout starts from an
    ''' empty grid. Other rows are not reset, so a colour set earlier stays until the rows are
    ''' rebuilt.
    ''' </summary>
    Public Sub highlightYellow(pgrd As DataGridView)
        ' Without a data source there are no bound cells to read, so nothing is coloured.
        If pgrd.DataSource IsNot Nothing Then
            For i As Integer = 0 To pgrd.RowCount - 1
                With pgrd
                    If pgrd.Rows(i).Cells(39).Value = 0 Then
                        .Rows(i).DefaultCellStyle.BackColor = Color.LightYellow
                    End If
                End With
            Next
        End If
    End Sub
End Class
