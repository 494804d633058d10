Imports DLL_Connection
Imports DLL_Error_Log
Imports DLL_Others
Imports DLL_SQL
Imports System.Drawing.Color
Imports System.Windows.Forms

Public Class clsStkAdj

    ''' <summary>
    ''' Helpers used by every method: EL logs each caught exception with an empty second argument,
    ''' clsOther builds the grid columns, and clsSQL supplies the SQL text for every query and
    ''' statement sent through the clsDB objects.
    ''' </summary>
    Private EL As New clsErrorLog
    Private clsOther As New clsOther
    Private clsSQL As New clsSQL

    ''' <summary>
    ''' ID written into the stkAdj_id column of every row addHerb creates; set it through StkAdjID
    ''' before adding rows to an existing adjustment. The save methods take their IDs as arguments
    ''' and do not read this field.
    ''' </summary>
    Private sStkAdjID As String = ""
    ''' <summary>
    ''' Of the four mode flags, only bConfirmMode and bTempSaveMode are read inside this class;
    ''' bEditMode and bEnableMode are only stored and handed back through their properties.
    ''' </summary>
    Private bEditMode As Boolean = False
    Private bEnableMode As Boolean = False
    ''' <summary>
    ''' When True, addHerb starts a new row's adjustment quantity at 0.0, removeHerb deletes only
    ''' rows added since the grid was loaded, and fetchStkAdjDtl shows the confirm columns and makes
    ''' stkAdjDtl_herb_qty read-only.
    ''' </summary>
    Private bConfirmMode As Boolean = False
    ''' <summary>
    ''' When True, bValidation skips the item count, reason and negative quantity checks, so a
    ''' record can be saved with no rows or with rows that are not filled in.
    ''' </summary>
    Private bTempSaveMode As Boolean = False

    ''' <summary>
    ''' Header rows of every adjustment, loaded by refreshStkAdj and refreshed by reloadStkAdj.
    ''' drSelectStkAdj, fetchStkAdjInfo and bUpdateStkAdj search its DataTable, so they only see
    ''' what the last load or reload brought in.
    ''' </summary>
    Private dbStkAdj As New clsDB
    ''' <summary>
    ''' Detail rows for the grid built by refreshStkAdjDtl, kept apart from dbStkAdjHerb so showing
    ''' a record's details does not replace the rows being edited.
    ''' </summary>
    Private dbStkAdjDtl As New clsDB
    ''' <summary>
    ''' Editable detail rows: replaced by dvStkAdjHerb and fetchStkAdjDtl, changed by addHerb and
    ''' removeHerb, and read row by row with their RowState by bInsertStkAdj and bUpdateStkAdj,
    ''' which also open and commit their transaction on this object.
    ''' </summary>
    Private dbStkAdjHerb As New clsDB

    ''' <summary>
    ''' Selection text colour that fetchStkAdjDtl gives to the adjustment quantity, confirm quantity
    ''' and reason columns, so those cells stand out when selected.
    ''' </summary>
    Private cSelectForeColor As System.Drawing.Color = System.Drawing.Color.LightSalmon
    ''' <summary>
    ''' Language code set at construction. "tc", "sc" and "en" pick column sets and messages; any
    ''' other value falls into the Case Else branches, which repeat the Traditional Chinese text and
    ''' layout.
    ''' </summary>
    Private msLang As String = "tc"
    ''' <summary>
    ''' Only handed on to clsInv in bValidation; nothing else in this class uses it.
    ''' </summary>
    Private miGuard As String = 0

    ''' <summary>
    ''' Language and guard value stay fixed for the object's life; no data is loaded and no grid is
    ''' touched until a refresh or fetch method runs.
    ''' </summary>
    Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
    End Sub

    ''' <summary>
    ''' PROPERTY: stkAdj_id
    ''' </summary>
    Public Property StkAdjID() As String
        Get
            Return sStkAdjID
        End Get
        Set(ByVal value As String)
            ' Only stored here; addHerb reads the field each time it fills a new row.
            sStkAdjID = value
        End Set
    End Property

    ''' <summary>
    ''' PROPERTY: edit mode
    ''' </summary>
    Public Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
    End Property

    ''' <summary>
    ''' PROPERTY: enable mode
    ''' </summary>
    Public Property EnableMode() As Boolean
        Get
            Return bEnableMode
        End Get
        Set(ByVal value As Boolean)
            bEnableMode = value
        End Set
    End Property

    ''' <summary>
    ''' PROPERTY: Confirm mode
    ''' </summary>
    Public Property ConfirmMode() As Boolean
        Get
            Return bConfirmMode
        End Get
        Set(ByVal value As Boolean)
            ' fetchStkAdjDtl reads this flag once while it sets column visibility and read-only
            ' state, so set it before that call; changing it later does not restyle a grid that is
            ' already built.
            bConfirmMode = value
        End Set
    End Property

    ''' <summary>
    ''' PROPERTY: Temp Save mode
    ''' </summary>
    Public Property TempSaveMode() As Boolean
        Get
            Return bTempSaveMode
        End Get
        Set(ByVal value As Boolean)
            ' bValidation reads this at save time, so it can be switched just before calling
            ' bInsertStkAdj or bUpdateStkAdj.
            bTempSaveMode = value
        End Set
    End Property

    ''' <summary>
    ''' for load stkAdj drugs data
    ''' </summary>
    Function dvStkAdjHerb() As DataView
        Try
            ' Rebuilds dbStkAdjHerb from clsSQL.fetchStkAdjDtl with "-" as the adjustment ID, the
            ' same value fetchStkAdjDtl sends when it gets an empty ID, and returns its view.
            ' Because the field is replaced, later addHerb, removeHerb and save calls work against
            ' this new table. On failure the error is logged and Nothing is returned.
            dbStkAdjHerb = New clsDB(clsSQL.fetchStkAdjDtl("-"))
            Return dbStkAdjHerb.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Initialize and Refresh Data Grid View of Stock Adjustment
    ''' </summary>
    ''' <param name="pgrd">DataGridView: DGV to be initialized</param>
    Sub refreshStkAdj(ByVal pgrd As DataGridView, Optional calledByAdminTool As Boolean = False)
        Try
            ' Detaching the source first means the grid is rebound only after its columns exist.
            ' Unlike refreshStkAdjDtl, existing columns are not cleared here before new ones are
            ' added.
            pgrd.DataSource = Nothing

            ' Add Location
            Select Case msLang
                ' Every branch adds the same data properties in the same order; branches differ in
                ' header text and in which language variant of each name column gets a width and
                ' True as its first flag, while the other variants get width 0 and False. Keep all
                ' four branches in step when adding a field.
                Case "tc"
                    clsOther.addColumn(pgrd, "調整編號", "stkAdj_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整職員", "stkAdj_staff_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' Both date columns, stkAdj_dt and stkAdj_confirm_dt, are given the yyyy/MM/dd
                    ' format in every branch, so only the date part is shown.
                    clsOther.addColumn(pgrd, "調整日期", "stkAdj_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核職員", "stkAdj_confirm_staff_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核职员", "stkAdj_confirm_staff_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkAdj_confirm_staff_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核日期", "stkAdj_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' stkAdj_progress_status, stkAdj_remark and location_id are added with width 0
                    ' and False, so they are part of the column set without taking space on
                    ' screen.
                    clsOther.addColumn(pgrd, "", "stkAdj_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' location_name is added only for the admin tool caller, which also skips the
                    ' data load below, so in that case the grid is left with columns and no data
                    ' source.
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地點", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If

                ' Simplified Chinese layout: the _sc variants of the staff name, confirm staff and
                ' status columns are the ones given a width of 100.
                Case "sc"
                    clsOther.addColumn(pgrd, "调整编号", "stkAdj_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整职员", "stkAdj_staff_name_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整日期", "stkAdj_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核職員", "stkAdj_confirm_staff_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核职员", "stkAdj_confirm_staff_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkAdj_confirm_staff_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核日期", "stkAdj_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地点", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If

                ' English layout: the _en variants are the ones given a width, and the ID column
                ' is narrower at 80.
                Case "en"
                    clsOther.addColumn(pgrd, "Adj. ID", "stkAdj_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Created By", "stkAdj_staff_name_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Created Date", "stkAdj_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核職員", "stkAdj_confirm_staff_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核职员", "stkAdj_confirm_staff_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkAdj_confirm_staff_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed Date", "stkAdj_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "Location", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If

                ' Any other language code gets the same layout as the "tc" branch.
                Case Else
                    clsOther.addColumn(pgrd, "調整編號", "stkAdj_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整職員", "stkAdj_staff_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_staff_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整日期", "stkAdj_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核職員", "stkAdj_confirm_staff_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核职员", "stkAdj_confirm_staff_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkAdj_confirm_staff_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核日期", "stkAdj_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地點", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
            End Select

            If Not calledByAdminTool Then
                ' Only the non-admin path loads headers: a new clsDB built from clsSQL.fetchStkAdj
                ' replaces dbStkAdj, and its view becomes the grid source, so every other method
                ' that searches dbStkAdj sees this load.
                dbStkAdj = New clsDB(clsSQL.fetchStkAdj)
                pgrd.DataSource = dbStkAdj.DataView
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failed load leaves the grid with whatever
            ' columns were added and no data source, since it was set to Nothing at the start.
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Initialize and Refresh Data Grid View of Stock Adjustment Detail
    ''' </summary>
    ''' <param name="pgrd">DataGridView: DGV to be initialized</param>
    Sub refreshStkAdjDtl(ByVal pgrd As DataGridView, ByVal psStkAdjID As String, ByVal psItemEngName As String)
        Try
            ' A non-empty ID loads that adjustment's detail rows, with single quotes doubled for
            ' the SQL text; an empty ID sets the existing object's view to Nothing, so the grid
            ' ends up with columns and no rows instead of still showing the previous record.
            If psStkAdjID <> "" Then
                dbStkAdjDtl = New clsDB(clsSQL.fetchStkAdjDtl(psStkAdjID.Replace("'", "''")))
            Else
                dbStkAdjDtl.DataView = Nothing
            End If

            pgrd.DataSource = Nothing
            ' Columns are cleared here, unlike in refreshStkAdj and fetchStkAdjDtl, so calling
            ' this again for another record rebuilds one set of columns rather than adding to the
            ' old ones.
            pgrd.Columns.Clear()

            Select Case msLang
                ' This grid passes True as the second flag and 1 as the integer argument for every
                ' column, whereas fetchStkAdjDtl passes 0 and marks its editable columns False.
                ' Each quantity column uses the "0.0" format with right alignment and is followed
                ' by its unit columns, e.g. a stock of 3 shows as 3.0.
                Case "tc"
                    ' stkAdjDtl_id and stkAdj_id are carried as zero-width columns; the save
                    ' methods pass whole DataRows to clsSQL rather than reading grid cells.
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "stkAdjDtl_herb_name_tc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkAdjDtl_herb_brand_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "庫存", "stkAdjDtl_current_stk", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整", "stkAdjDtl_herb_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核", "stkAdjDtl_confirm_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整後", "stkAdjDtl_adj_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整原因", "stkAdjDtl_reason", 140, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                ' In this layout the visible confirm unit column is stkAdjDtl_confirm_unit_tc,
                ' while the name, brand and other unit columns show their _sc variant.
                Case "sc"
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "stkAdjDtl_herb_name_sc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkAdjDtl_herb_brand_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "库存", "stkAdjDtl_current_stk", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整", "stkAdjDtl_herb_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核", "stkAdjDtl_confirm_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整后", "stkAdjDtl_adj_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整原因", "stkAdjDtl_reason", 140, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                ' English layout: psItemEngName "lt" shows stkAdjDtl_herb_name_en_lt as the Name
                ' column, and any other value, empty included, shows stkAdjDtl_herb_name_en_py;
                ' the other name variants are still added with width 0.
                Case "en"
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkAdjDtl_herb_name_en_lt", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    Else
                        clsOther.addColumn(pgrd, "Name", "stkAdjDtl_herb_name_en_py", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
                    clsOther.addColumn(pgrd, "Brand", "stkAdjDtl_herb_brand_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Stk. Qty.", "stkAdjDtl_current_stk", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 55, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Adj. Qty.", "stkAdjDtl_herb_qty", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 55, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed Adj. Qty.", "stkAdjDtl_confirm_qty", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 55, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Updated Qty.", "stkAdjDtl_adj_qty", 90, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 55, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Reason", "stkAdjDtl_reason", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                ' Unknown language codes get the same columns as the "tc" branch.
                Case Else
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "stkAdjDtl_herb_name_tc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkAdjDtl_herb_brand_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "庫存", "stkAdjDtl_current_stk", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整", "stkAdjDtl_herb_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核", "stkAdjDtl_confirm_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整後", "stkAdjDtl_adj_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整原因", "stkAdjDtl_reason", 140, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' Binding happens last so the view arrives after every column exists; with an empty ID
            ' this binds Nothing.
            pgrd.DataSource = dbStkAdjDtl.DataView
        Catch ex As Exception
            ' A failure in the query or in any addColumn call is logged, and the grid may be left
            ' partly built and unbound.
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reload data set: stkAdj
    ''' </summary>
    Sub reloadStkAdj()
        Try
            ' Asks dbStkAdj to refresh its data set. filterStkAdj and bUpdateStkAdj call this
            ' first so their filter and status check run on current header rows, and bCancelStkAdj
            ' calls it after a successful void so the list shows the new state.
            dbStkAdj.updateDataSet()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Search and return matched STKADJ data row with psStkAdjID
    ''' </summary>
    ''' <param name="psStkAdjID">String: STKADJ ID to be searched</param>
    ''' <param name="pdv">DataView: DataView to be searched</param>
    ''' <returns>DataRow: matched STKADJ data row</returns>
    Function drSelectStkAdj(ByVal psStkAdjID As String, ByVal pdv As DataView) As DataRow
        Dim drStkAdj() As DataRow = Nothing

        Try
            ' Searches the whole dbStkAdj table, not the pdv argument, so rows hidden by a
            ' RowFilter are still found. Single quotes are doubled for the Select expression, e.g.
            ' O'1 becomes stkAdj_id = 'O''1'.
            drStkAdj = dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")
            If drStkAdj.Length > 0 Then
                Return drStkAdj(0)
            End If
            ' With no match, and also after an error, the caller gets a new row with the table's
            ' schema instead of Nothing. The row is not added to the table, so callers can read
            ' its columns without a null check but must not treat it as an existing record.
            Return dbStkAdj.DataTable.NewRow
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbStkAdj.DataTable.NewRow
        End Try
    End Function

    ''' <summary>
    ''' Filter the stkAdj DataView by stkAdj ID
    ''' </summary>
    ''' <param name="psStkAdjID">String: stkAdj ID to be filtered</param>
    ''' <param name="pdv">DataView: DataView to be filtered</param>
    Sub filterStkAdj(ByVal psStkAdjID As String, ByVal pdv As DataView)
        Try
            ' Trimming and doubling quotes first lets the value sit inside the LIKE literal, e.g.
            ' "  A01 " becomes A01 and the filter StkAdj_id LIKE '%A01%' keeps every ID that
            ' contains A01.
            psStkAdjID = psStkAdjID.Trim.Replace("'", "''")

            ' The header data set is refreshed before the filter is set, so the filter applies to
            ' current rows rather than to the rows from the last load.
            reloadStkAdj()
            ' An empty or all-space ID clears the filter, so every row shows again.
            If psStkAdjID = "" Then
                pdv.RowFilter = ""
            Else
                pdv.RowFilter = "StkAdj_id LIKE '%" & psStkAdjID & "%'"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' To load stock adjustment detail Data Grid View by psStkAdjID
    ''' </summary>
    ''' <param name="psStkAdjID">String: id of stock adjustment</param>
    ''' <param name="pgrd">DGV: the DGV to be filled with stock adjustment data</param>
    Sub fetchStkAdjDtl(ByVal psStkAdjID As String, ByVal pgrd As DataGridView, ByVal psItemEngName As String)
        Try
            ' Replaces dbStkAdjHerb with the given adjustment's rows from
            ' clsSQL.fetchLoadStkAdjDtl, sending "-" when the ID is empty. IIf evaluates both
            ' branches, so psStkAdjID.Replace also runs for an empty ID; a Nothing ID compares
            ' equal to "" yet throws there, and the error is logged.
            dbStkAdjHerb = New clsDB(clsSQL.fetchLoadStkAdjDtl(IIf(psStkAdjID = "", "-", psStkAdjID.Replace("'", "''"))))

            ' Only the data source is detached here; existing columns are not cleared before the
            ' language branch adds its columns.
            pgrd.DataSource = Nothing
            Select Case msLang
                ' In this editable layout the second flag is False only for stkAdjDtl_herb_qty,
                ' stkAdjDtl_confirm_qty and stkAdjDtl_reason, the same three columns the loop
                ' below colours. The current stock columns get False as their first flag even
                ' though they have a width.
                Case "tc"
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "stkAdjDtl_herb_name_tc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkAdjDtl_herb_brand_tc", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "現存", "stkAdjDtl_current_stk", 70, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整", "stkAdjDtl_herb_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核", "stkAdjDtl_confirm_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整後", "stkAdjDtl_adj_qty", 70, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整原因", "stkAdjDtl_reason", 90, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 80, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "stkAdjDtl_herb_name_sc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkAdjDtl_herb_brand_sc", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "现存", "stkAdjDtl_current_stk", 70, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整", "stkAdjDtl_herb_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核", "stkAdjDtl_confirm_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整后", "stkAdjDtl_adj_qty", 70, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "调整原因", "stkAdjDtl_reason", 90, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                ' English editable layout: psItemEngName "lt" makes stkAdjDtl_herb_name_en_lt the
                ' Name column, and anything else makes it stkAdjDtl_herb_name_en_py; the Chinese
                ' name columns are added after this choice in both cases.
                Case "en"
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 50, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkAdjDtl_herb_name_en_lt", 80, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    Else
                        clsOther.addColumn(pgrd, "Name", "stkAdjDtl_herb_name_en_py", 80, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Brand", "stkAdjDtl_herb_brand_en", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Curr. Stock", "stkAdjDtl_current_stk", 55, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 50, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Adj. Qty.", "stkAdjDtl_herb_qty", 55, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 50, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed Adj. Qty.", "stkAdjDtl_confirm_qty", 55, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 50, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Updated Qty.", "stkAdjDtl_adj_qty", 85, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 50, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Reason", "stkAdjDtl_reason", 90, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                ' Unknown language codes get the same columns as the "tc" branch.
                Case Else
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdj_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "stkAdjDtl_herb_name_tc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_lt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_name_en_py", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkAdjDtl_herb_brand_tc", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_brand_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "現存", "stkAdjDtl_current_stk", 70, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_tc", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_current_stk_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整", "stkAdjDtl_herb_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_herb_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核", "stkAdjDtl_confirm_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_confirm_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整後", "stkAdjDtl_adj_qty", 70, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkAdjDtl_adj_unit_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "調整原因", "stkAdjDtl_reason", 90, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' Post-processes columns by DataPropertyName, so it works whichever language branch
            ' built them. The adjustment quantity, confirm quantity and reason columns get
            ' cSelectForeColor as their selection text colour, except stkAdjDtl_herb_qty in
            ' confirm mode, which keeps the default colour.
            For i = 0 To pgrd.ColumnCount - 1
                With pgrd
                    If .Columns(i).DataPropertyName = "stkAdjDtl_herb_qty" _
                        Or .Columns(i).DataPropertyName = "stkAdjDtl_confirm_qty" _
                        Or .Columns(i).DataPropertyName = "stkAdjDtl_reason" Then
                        If bConfirmMode AndAlso .Columns(i).DataPropertyName = "stkAdjDtl_herb_qty" Then
                            ' do nothing
                        Else
                            .Columns(i).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                        End If
                    End If

                    ' The confirm quantity and the confirm unit column of the display language are
                    ' visible only in confirm mode. IIf picks the unit column by language, e.g.
                    ' "sc" toggles stkAdjDtl_confirm_unit_sc, and any language other than "tc" or
                    ' "sc" toggles stkAdjDtl_confirm_unit_en. IIf evaluates every argument and Or
                    ' does not short-circuit, so each comparison runs for every column.
                    If .Columns(i).DataPropertyName = "stkAdjDtl_confirm_qty" _
                        Or IIf(msLang = "tc", .Columns(i).DataPropertyName = "stkAdjDtl_confirm_unit_tc", _
                               IIf(msLang = "sc", .Columns(i).DataPropertyName = "stkAdjDtl_confirm_unit_sc", .Columns(i).DataPropertyName = "stkAdjDtl_confirm_unit_en")) Then
                        .Columns(i).Visible = bConfirmMode
                    ' The requested adjustment quantity becomes read-only in confirm mode, so it
                    ' cannot be changed in the grid while confirming.
                    ElseIf .Columns(i).DataPropertyName = "stkAdjDtl_herb_qty" Then
                        .Columns(i).ReadOnly = bConfirmMode
                    End If
                End With
            Next
            ' Bound after the column settings so the grid shows the new dbStkAdjHerb rows with the
            ' finished layout.
            pgrd.DataSource = dbStkAdjHerb.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Add a drug to the dbStkAdjHerb
    ''' </summary>
    ''' <param name="pdrHerb">DataRow: data row of the drug to be added</param>
    ''' <param name="pdv">DataView: DataView for adding new row</param>
    Sub addHerb(ByVal pdrHerb As DataRow, ByVal pdv As DataView)
        Try
            ' A Nothing row, e.g. when the caller's item lookup found nothing, shows the not-found
            ' message instead of adding anything.
            If Not pdrHerb Is Nothing Then
                ' DataTable.Select skips rows marked Deleted, so an item removed earlier in this
                ' session can be added again, while an item still listed is refused with the
                ' duplicate message. The herb_id value goes into the filter without doubling
                ' quotes.
                If dbStkAdjHerb.DataTable.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'").Length < 1 Then
                    ' AddNew places the new row at the end of the view, which is why pdv(pdv.Count
                    ' - 1) reaches it. pdv has to be dbStkAdjHerb's view, or one whose new rows
                    ' land in dbStkAdjHerb, because the duplicate check above looks there.
                    pdv.AddNew.BeginEdit()
                    With pdv(pdv.Count - 1)
                        ' Names and brands are copied from the item row into the detail row, so
                        ' the row keeps the text the item had when it was added.
                        .Item("stkAdj_id") = sStkAdjID
                        .Item("herb_id") = pdrHerb("herb_id").ToString
                        .Item("stkAdjDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                        .Item("stkAdjDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                        .Item("stkAdjDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                        .Item("stkAdjDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                        .Item("stkAdjDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                        .Item("stkAdjDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                        .Item("stkAdjDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString

                        ' Current stock and every unit column take the item's herb_pres_unit_*
                        ' values, so stock, requested, confirmed and resulting quantities all
                        ' share one unit.
                        .Item("stkAdjDtl_current_stk") = pdrHerb("currentStk_herb_stk").ToString
                        .Item("stkAdjDtl_current_stk_unit_tc") = pdrHerb("herb_pres_unit_tc").ToString
                        .Item("stkAdjDtl_current_stk_unit_sc") = pdrHerb("herb_pres_unit_sc").ToString
                        .Item("stkAdjDtl_current_stk_unit_en") = pdrHerb("herb_pres_unit_en").ToString

                        ' New rows start with an adjustment of 1.0, or 0.0 in confirm mode, and a
                        ' confirm quantity of 1.0 in both modes.
                        .Item("stkAdjDtl_herb_qty") = IIf(ConfirmMode = False, Format(1, "0.0"), Format(0, "0.0"))
                        .Item("stkAdjDtl_herb_unit_tc") = pdrHerb("herb_pres_unit_tc").ToString
                        .Item("stkAdjDtl_herb_unit_sc") = pdrHerb("herb_pres_unit_sc").ToString
                        .Item("stkAdjDtl_herb_unit_en") = pdrHerb("herb_pres_unit_en").ToString

                        .Item("stkAdjDtl_confirm_qty") = Format(1, "0.0")
                        .Item("stkAdjDtl_confirm_unit_tc") = pdrHerb("herb_pres_unit_tc").ToString
                        .Item("stkAdjDtl_confirm_unit_sc") = pdrHerb("herb_pres_unit_sc").ToString
                        .Item("stkAdjDtl_confirm_unit_en") = pdrHerb("herb_pres_unit_en").ToString

                        ' The resulting quantity is current stock plus 1, e.g. a
                        ' currentStk_herb_stk of 12.5 gives "13.5", which matches the 1.0 defaults
                        ' above. Nothing in this class recalculates it when the quantities are
                        ' edited later.
                        .Item("stkAdjDtl_adj_qty") = Format(pdrHerb("currentStk_herb_stk") + 1, "0.0")
                        .Item("stkAdjDtl_adj_unit_tc") = pdrHerb("herb_pres_unit_tc").ToString
                        .Item("stkAdjDtl_adj_unit_sc") = pdrHerb("herb_pres_unit_sc").ToString
                        .Item("stkAdjDtl_adj_unit_en") = pdrHerb("herb_pres_unit_en").ToString
                    End With
                    ' The second AddNew ends the edit on the row just filled, committing it to the
                    ' table as an Added row, and CancelEdit then discards the extra blank row that
                    ' call created. Added is the state removeHerb allows deleting in confirm mode
                    ' and the state bUpdateStkAdj turns into an insert.
                    pdv.AddNew.CancelEdit()
                Else
                    ' Each message Select in this class has branches for "tc", "sc" and "en", and
                    ' its Case Else repeats the Traditional Chinese text.
                    Select Case msLang
                        Case "tc"
                            MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("不可重复加入药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated item cannot be added in a single record", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("找不到药物", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Item cannot be found", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                End Select
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Remove a drug from the dbStkAdjHerb.DataView
    ''' </summary>
    ''' <param name="piRowIndex">Integer: row index to be removed</param>
    Sub removeHerb(ByVal piRowIndex As Integer)
        Try
            ' Outside confirm mode any row can be deleted. DataView.Delete removes an Added row
            ' outright but only marks a loaded row Deleted, which bUpdateStkAdj turns into a
            ' deleteStkAdjDtl statement.
            If bConfirmMode = False Then
                dbStkAdjHerb.DataView.Delete(piRowIndex)
            Else
                ' In confirm mode only rows added since the grid was loaded may be removed; loaded
                ' rows are refused with a message. piRowIndex is an index into dbStkAdjHerb's
                ' view, so it must match the grid row of that view; an out-of-range index throws
                ' and is logged.
                If dbStkAdjHerb.DataView(piRowIndex).Row.RowState = DataRowState.Added Then
                    dbStkAdjHerb.DataView.Delete(piRowIndex)
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("不可刪除藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("不可删除药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Item cannot be deleted", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("不可刪除藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' To fetch some information of a stk adj record
    ''' </summary>
    ''' <param name="psStkAdjID">String: stk adj id</param>
    ''' <param name="ptxtStkAdjID">TextBox: textbox to be filled by stk adj id</param>
    ''' <param name="ptxtRemark">TextBox: textbox to be filled by stk adj remark</param>
    Sub fetchStkAdjInfo(ByVal psStkAdjID As String, ByVal ptxtStkAdjID As TextBox, ByVal ptxtRemark As TextBox)
        Dim drStkAdj() As DataRow = Nothing

        Try
            ' Looks in dbStkAdj's full table with quotes doubled. When no header matches, both
            ' text boxes keep whatever they showed before.
            drStkAdj = dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")
            If drStkAdj.Length > 0 Then
                ptxtStkAdjID.Text = drStkAdj(0).Item("stkAdj_id").ToString
                ptxtRemark.Text = drStkAdj(0).Item("stkAdj_remark").ToString
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' To insert the Inventory Adjustment
    ''' </summary>
    ''' <param name="ptxtID">TextBox: textbox which filled the inventory adjustment ID</param>
    ''' <param name="psRemark">String: remark for adjust item</param>
    ''' <param name="psStatus">String: status for adjust item</param>
    ''' <param name="psStaff_id">String: staff id of creator</param>
    ''' <param name="psStaff">String: staff name of creator</param>
    ''' <param name="psStaff_tc">String: staff name-traditional chinese of creator</param>
    ''' <param name="psStaff_sc">String: staff name-simplified chinese of creator</param>
    ''' <param name="psStaff_en">String: staff name-english of creator</param>
    ''' <returns>Boolean: True if inserted</returns>
    Function bInsertStkAdj(ByVal ptxtID As TextBox, ByVal psRemark As String, ByVal psStatus As String, _
                           ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As Boolean
        ' Holds the final ID, generated or typed, used for the header insert and for every detail
        ' insert.
        Dim sID As String = ""

        Try
            ' Validation runs on dbStkAdjHerb's view with the ID text box, so the ID checks apply
            ' here; any failure has already shown its own message, and False is returned before
            ' anything is written.
            If bValidation(ptxtID, dbStkAdjHerb.DataView) = False Then
                Return False
            End If

            ' A read-only ID box means the ID is generated; otherwise the typed ID, trimmed, is
            ' used, which bValidation has already checked.
            If ptxtID.ReadOnly Then
                sID = generateStkAdjID()
            Else
                sID = ptxtID.Text.Trim
            End If

            ' Header and detail inserts share one transaction opened on dbStkAdjHerb, committed
            ' only after every statement succeeds; each early Return False leaves the commit
            ' unreached.
            dbStkAdjHerb.beginTransaction(True, "")
            If dbStkAdjHerb.bExNonQuery(clsSQL.insertStkAdj(sID.Replace("'", "''"), psStaff_id.Replace("'", "''"), psStaff.Replace("'", "''"), _
                                                            psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), _
                                                            psRemark.Replace("'", "''"), psStatus), True, "", "tcma") Then
                With dbStkAdjHerb.DataTable
                    ' Every row in the DataTable is sent to clsSQL.insertStkAdjDtl under the new
                    ' ID whatever its RowState, with psStaff as the staff argument.
                    For Each dr As DataRow In .Rows
                        ' A failing detail insert shows the save-failed message and returns at
                        ' once, so rows after it are not attempted and the commit is skipped.
                        If dbStkAdjHerb.bExNonQuery(clsSQL.insertStkAdjDtl(sID.Replace("'", "''"), dr, psStaff.Replace("'", "''")), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        End If
                    Next
                End With
            Else
                ' When the header insert fails, no detail row is attempted.
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            ' True is returned only when the commit succeeds; a failed commit shows the
            ' save-failed message and falls through to Return False.
            If dbStkAdjHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save Failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
            End If
            Return False
        Catch ex As Exception
            ' After an exception, including one rethrown by generateStkAdjID, the error is logged
            ' and the function ends without a Return, which yields False for a Boolean function.
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' To update the inventory adjustment 
    ''' </summary>
    ''' <param name="psStkAdjID">String: id of inventory adjustment to be updated</param>
    ''' <param name="psRemark">String: remark for adjust item</param>
    ''' <param name="psStatus">String: status for adjust item</param>
    ''' <param name="psStaff_id">String: staff id of creator</param>
    ''' <param name="psStaff">String: staff name</param>
    ''' <param name="psStaff_tc">String: staff name-traditional chinese of creator</param>
    ''' <param name="psStaff_sc">String: staff name-simplified chinese of creator</param>
    ''' <param name="psStaff_en">String: staff name-english of creator</param>
    ''' <returns>Boolean: True if updated</returns>
    Function bUpdateStkAdj(ByVal psStkAdjID As String, ByVal psRemark As String, ByVal psStatus As String, _
                           ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As Boolean
        ' Staff and date values sent as the first trio and the date argument of updateStkAdj;
        ' which source they come from depends on the status chosen below.
        Dim sStaffID As String = ""
        Dim sStaffName_tc As String = ""
        Dim sStaffName_sc As String = ""
        Dim sStaffName_en As String = ""
        Dim sConfirmedDate As String = ""
        Try
            ' Passing Nothing as the text box skips the ID checks in bValidation, because the ID
            ' of an existing record is not checked again; only the row checks apply, and only
            ' outside temp-save mode.
            If bValidation(Nothing, dbStkAdjHerb.DataView) = False Then
                Return False
            End If

            ' Headers are reloaded so the status check below sees the database's current
            ' invStatus_id, not the value from when the list was loaded.
            Call reloadStkAdj()
            ' A record whose invStatus_id is '8' is refused with the completed message. This
            ' Select has no Case Else, so other language codes see no message but still get False.
            If dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "' AND invStatus_id = '8'" _
                                         ).Length > 0 Then
                Select Case msLang
                    Case "tc"
                        MsgBox("此調整已經覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("此调整已经覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("This record has completed and cannot be edited", MsgBoxStyle.Exclamation, "Information")
                End Select

                Return False
            Else
                ' When saving with status "8" and the header exists, the first staff fields and
                ' the date come from the stored header: its stkAdj_staff_* values and stkAdj_dt
                ' formatted as yyyy/MM/dd HH:mm:ss. The caller's psStaff_tc/sc/en go into the
                ' second trio of updateStkAdj arguments. Any other status, or a header missing
                ' from dbStkAdj, sends the caller's staff values in both trios and an empty date.
                If psStatus = "8" AndAlso dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'").Length > 0 Then
                    ' Each of these lines repeats the same Select and reads the first matching
                    ' row; the branch condition has already shown that the row exists.
                    sStaffID = dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")(0).Item("stkAdj_staff_id").ToString.Trim
                    sStaffName_tc = dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")(0).Item("stkAdj_staff_name_tc").ToString.Trim
                    sStaffName_sc = dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")(0).Item("stkAdj_staff_name_sc").ToString.Trim
                    sStaffName_en = dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")(0).Item("stkAdj_staff_name_en").ToString.Trim
                    sConfirmedDate = CDate(dbStkAdj.DataTable.Select("stkAdj_id = '" & psStkAdjID.Replace("'", "''") & "'")(0).Item("stkAdj_dt")).ToString("yyyy/MM/dd HH:mm:ss")
                Else
                    sStaffID = psStaff_id
                    sStaffName_tc = psStaff_tc
                    sStaffName_sc = psStaff_sc
                    sStaffName_en = psStaff_en
                    sConfirmedDate = ""
                End If

                ' As in bInsertStkAdj, the header update and every detail statement run in one
                ' transaction on dbStkAdjHerb, committed only at the end; any failing statement
                ' returns False before the commit.
                dbStkAdjHerb.beginTransaction(True, "")
                If dbStkAdjHerb.bExNonQuery(clsSQL.updateStkAdj(psStkAdjID.Replace("'", "''"), sStaffID.Replace("'", "''"), sStaffName_tc.Replace("'", "''"), sStaffName_sc.Replace("'", "''"), sStaffName_en.Replace("'", "''"),
                                                                psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"),
                                                                sConfirmedDate, psRemark.Replace("'", "''"), psStatus), True, "", "tcma") Then
                    With dbStkAdjHerb.DataTable
                        For Each dr As DataRow In .Rows
                            ' Each detail row is written according to its RowState: Added rows are
                            ' inserted under psStkAdjID, Modified rows are updated, Deleted rows
                            ' are deleted, and the remaining rows, Unchanged ones included, also
                            ' go through updateStkAdjDtl.
                            Select Case dr.RowState
                                Case DataRowState.Added
                                    If dbStkAdjHerb.bExNonQuery(clsSQL.insertStkAdjDtl(psStkAdjID.Replace("'", "''"), dr, psStaff.Replace("'", "''")), True, "", "tcma") = False Then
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
                                Case DataRowState.Modified
                                    If dbStkAdjHerb.bExNonQuery(clsSQL.updateStkAdjDtl(dr, psStaff.Replace("'", "''")), True, "", "tcma") = False Then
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
                                Case DataRowState.Deleted
                                    ' A Deleted row's current values cannot be read, so
                                    ' RejectChanges restores them for deleteStkAdjDtl to build its
                                    ' statement. Delete then marks the row Deleted again, on
                                    ' failure as well as on success, so the table keeps the user's
                                    ' removal.
                                    dr.RejectChanges()
                                    If dbStkAdjHerb.bExNonQuery(clsSQL.deleteStkAdjDtl(dr), True, "", "tcma") = False Then
                                        dr.Delete()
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
                                    dr.Delete()
                                ' Rows the user did not touch reach this branch, so every listed
                                ' row is sent through updateStkAdjDtl with psStaff, not only
                                ' edited ones.
                                Case Else
                                    If dbStkAdjHerb.bExNonQuery(clsSQL.updateStkAdjDtl(dr, psStaff.Replace("'", "''")), True, "", "tcma") = False Then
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

                ' Success is reported only when the commit succeeds; otherwise the save-failed
                ' message is shown and False is returned.
                If dbStkAdjHerb.bCommitTransaction(True) Then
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
                End If
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged and the function returns the Boolean default, False.
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Void a stkAdj
    ''' </summary>
    ''' <param name="psStkAdjID">String: id of stock adjustment to be voided</param>
    Sub bCancelStkAdj(ByVal psStkAdjID As String, ByVal psStaff As String)
        Try
            ' Despite its b prefix this is a Sub, so callers learn the outcome only from the
            ' message box. The void statement runs on dbStkAdj directly, outside any transaction,
            ' and headers are reloaded only on success so the list shows the new state.
            If dbStkAdj.bExNonQuery(clsSQL.cancelStkAdj(psStkAdjID.Replace("'", "''"), psStaff.Replace("'", "''")), True, "", "tcma") Then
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

                Call reloadStkAdj()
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
    ''' Check if the input is valid else show the relative message
    ''' </summary>    
    ''' <returns>Boolean: True: if valid</returns>
    Private Function bValidation(ByVal ptxtID As TextBox, ByVal pdv As DataView) As Boolean
        ' clsInv is created with this object's language and guard values for the ID lookup below.
        Dim clsInv As New clsInv(msLang, miGuard)

        Try
            ' inv id
            If Not ptxtID Is Nothing Then
                ' Checks run in a fixed order and stop at the first failure, each with its own
                ' message: empty typed ID, ID lookup, no rows, missing reason, negative resulting
                ' quantity. A Nothing text box, or a read-only one holding a generated ID, skips
                ' the two ID checks.
                If Not ptxtID.ReadOnly And ptxtID.Text.Trim = "" Then    ' is null
                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入調整編號", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入调整编号", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please input Adjustment ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入調整編號", MsgBoxStyle.Exclamation, "提示")
                    End Select

                    Return False
                ElseIf Not ptxtID.ReadOnly Then
                    ' A False result from clsInv.bIDExist for "stkAdj" and the trimmed ID is
                    ' reported as a duplicate ID and stops the save.
                    If clsInv.bIDExist("stkAdj", ptxtID.Text.Trim) = False Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("調整編號重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("调整编号重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Adjustment ID", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("調整編號重複", MsgBoxStyle.Exclamation, "提示")
                        End Select

                        Return False
                    End If
                End If
            End If

            'check drug id
            If bTempSaveMode = False Then
                ' pdv.Count counts only rows visible in the view, so rows marked Deleted or hidden
                ' by a filter are neither counted nor checked; e.g. a record whose only row was
                ' removed fails with the select-item message.
                If pdv.Count = 0 Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("請選擇藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请选择药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please select item", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請選擇藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                Else
                    For i = 0 To pdv.Count - 1
                        ' ToString turns DBNull into "", so both a null reason and an empty one
                        ' fail; a reason made only of spaces passes.
                        If pdv.Item(i)("stkAdjDtl_reason").ToString() = "" Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("請輸入調整原因", MsgBoxStyle.Exclamation, "提示")
                                Case "sc"
                                    MsgBox("请输入调整原因", MsgBoxStyle.Exclamation, "提示")
                                Case "en"
                                    MsgBox("Please input reason", MsgBoxStyle.Exclamation, "Information")
                                Case Else
                                    MsgBox("請輸入調整原因", MsgBoxStyle.Exclamation, "提示")
                            End Select
                            Return False
                        End If
                    Next

                    For i = 0 To pdv.Count - 1
                        ' The comparison is late-bound on the cell value, e.g. -2.0 fails and 0.0
                        ' passes; a value that cannot be compared throws, and the Catch below
                        ' treats that as invalid.
                        If pdv.Item(i)("stkAdjDtl_adj_qty") < 0 Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("調整後數量不可小於零", MsgBoxStyle.Exclamation, "提示")
                                Case "sc"
                                    MsgBox("调整后数量不可小于零", MsgBoxStyle.Exclamation, "提示")
                                Case "en"
                                    MsgBox("Updated Quantity cannot be less than zero", MsgBoxStyle.Exclamation, "Information")
                                Case Else
                                    MsgBox("調整後數量不可小於零", MsgBoxStyle.Exclamation, "提示")
                            End Select
                            Return False
                        End If
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            ' Any exception during validation counts as invalid, so the save methods stop without
            ' writing.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Generate a New stkAdj_id
    ''' </summary>
    ''' <returns>String: A New stkAdj_id</returns>
    Private Function generateStkAdjID() As String
        ' A separate clsDB is used, so generating a key does not touch the three data sets held in
        ' fields.
        Dim db As New clsDB
        Dim sID As String = ""
        Dim Count As Integer = 0

        Try
            ' Draws a candidate key from sGetPrimaryKey and draws again while bHasPrimaryKey finds
            ' it in stock_adjust, with at most 50 redraws, so up to 51 candidates are tried. Once
            ' the limit is reached, the last candidate is returned whether or not it is already
            ' taken.
            sID = db.sGetPrimaryKey("stkAdj_id", "")
            While db.bHasPrimaryKey("stock_adjust", "stkAdj_id", sID) And Count < 50
                sID = db.sGetPrimaryKey("stkAdj_id", "")
                Count += 1
            End While

            Return sID
        Catch ex As Exception
            ' Throw rethrows with the original stack trace, so bInsertStkAdj's Catch logs the
            ' failure and that call returns False.
            Throw
        End Try
    End Function
End Class
