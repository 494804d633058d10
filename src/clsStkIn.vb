' Keeps one stock-in record in step between a Windows Forms screen and the database. It builds
' grid columns for the chosen language, loads the header list into dbStkIn and one record's lines
' into dbStkInHerb (read-only display uses dbStkInDtl), merges picked or scanned items into the
' lines in memory, and saves header and lines in one transaction. The mode flags the caller sets,
' plus the shift flag read from the database, decide column captions, editability, merge rules and
' validation. Order matters: refreshStkIn must load dbStkIn before the header lookups, filtering
' and bUpdateStkIn, and fetchStkInDtl must load dbStkInHerb before addHerb, removeHerb or a save.
' StkInID should be set first, because new lines copy it and PO columns are shown only when it is
' non-empty.
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Holds the editing state of one stock-in record at a time; every public method catches its own
''' exceptions and logs them through EL instead of letting them reach the form.
''' </summary>
Public Class clsStkIn
#Region "Declarations"
    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsOther As New DLL_Others.clsOther
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Used to save column widths before a detail grid is rebuilt and to restore them afterwards;
    ''' bValidation builds its own local instance instead.
    ''' </summary>
    Private clsInv As clsInv

    ''' <summary>
    ''' Record id copied into stkIn_id on every line addHerb appends; fetchStkInDtl also reads it,
    ''' and an empty value keeps the PO columns hidden.
    ''' </summary>
    Private sStkInID As String = ""
    Private bEditMode As Boolean = False
    Private bEnableMode As Boolean = False
    ''' <summary>
    ''' In confirm mode new lines start with received qty 0 and carry the amount only in confirm
    ''' qty; received qty is read-only, confirm columns are shown, removeHerb deletes only lines
    ''' added in this session, and bValidation skips the PO and zero-quantity prompts.
    ''' </summary>
    Private bConfirmMode As Boolean = False
    ''' <summary>
    ''' When true, bValidation skips every check on the lines, so a record can be saved with no
    ''' lines at all.
    ''' </summary>
    Private bTempSaveMode As Boolean = False
    ''' <summary>
    ''' When true, bValidation skips the received-versus-PO comparison and the zero-quantity prompt,
    ''' but still refuses an empty line list unless temp-save mode is also set.
    ''' </summary>
    Private bPOInsertMode As Boolean = False
    ''' <summary>
    ''' Overwritten by setStkShiftMode whenever a detail grid is loaded; when true, the PO qty
    ''' column is captioned as a transfer and fetchStkInInfo shows the shift id and location instead
    ''' of the PO id.
    ''' </summary>
    Private bStkShiftMode As Boolean = False

    ''' <summary>
    ''' Header list loaded by refreshStkIn and re-queried by reloadStkIn; drSelectStkIn,
    ''' fetchStkInInfo, filterStkIn and bUpdateStkIn all search its table.
    ''' </summary>
    Private dbStkIn As New DLL_Connection.clsDB
    ''' <summary>
    ''' Lines for the read-only grid built by refreshStkInDtl; setStkShiftMode also runs its reader
    ''' query through this object.
    ''' </summary>
    Private dbStkInDtl As New DLL_Connection.clsDB
    ''' <summary>
    ''' Editable lines that addHerb and removeHerb change and that the save methods walk; saves also
    ''' open and commit their transaction on this object.
    ''' </summary>
    Private dbStkInHerb As New DLL_Connection.clsDB
    ''' <summary>
    ''' Applied as the selection text colour of the columns the user may edit in fetchStkInDtl, so
    ''' they stand out from read-only columns.
    ''' </summary>
    Dim cSelectForeColor As Color = Color.LightSalmon
    Private msLang As String = "tc"
    ''' <summary>
    ''' Passed on to the local clsInv that bValidation creates, matching the guard value the
    ''' constructor gives the clsInv field.
    ''' </summary>
    Private miGuard As String = 0
    ''' <summary>
    ''' Suffix used when the language is "en" to pick the English name column for validation
    ''' messages, building stkInDtl_herb_name_en_ plus this value.
    ''' </summary>
    Private msItemEngName As String

    ''' <summary>
    ''' Replaced on every addHerb call; getDynBarValue looks up rows of this table by dynBar_name
    ''' and returns dynBar_val.
    ''' </summary>
    Private dtBarcode As DataTable = Nothing

    '2014-07-19
    Private isChinaVer As Boolean = False
    ''' <summary>
    ''' The backslash makes the last 0 a literal, so values round to one decimal and then get a
    ''' fixed zero appended: 12.34 becomes "12.30" and 2.666 becomes "2.70".
    ''' </summary>
    Private sCostDoubleFormat As String = "0.0\0"

#End Region

#Region "Initialization"
    ''' <summary>
    ''' The language code picks captions and message texts throughout; "tc", "sc" and "en" are
    ''' matched explicitly, and other codes mostly get the same texts as "tc".
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer, ByVal psItemEngName As String, Optional pIsChinaVer As Boolean = False, Optional psCostDoubleFormat As String = "0.0\0")
        msLang = psLang
        miGuard = piGuard
        msItemEngName = psItemEngName
        ' The clsInv field gets the same language and guard values as this object.
        clsInv = New clsInv(msLang, piGuard)

        '2014-07-19
        isChinaVer = pIsChinaVer
        ' The cost format argument only takes effect when pIsChinaVer is true; otherwise it is
        ' ignored and the default stays.
        If isChinaVer Then sCostDoubleFormat = psCostDoubleFormat

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Set before fetchStkInDtl and addHerb: the first uses it to decide whether PO columns may be
    ''' shown, and the second stamps it on new lines.
    ''' </summary>
    Public Property StkInID() As String
        Get
            Return sStkInID
        End Get
        Set(ByVal value As String)
            sStkInID = value
        End Set
    End Property

    Public Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
    End Property

    Public Property EnableMode() As Boolean
        Get
            Return bEnableMode
        End Get
        Set(ByVal value As Boolean)
            bEnableMode = value
        End Set
    End Property

    ''' <summary>
    ''' Takes effect in fetchStkInDtl only when the columns are built, so change it before reloading
    ''' the grid, not after.
    ''' </summary>
    Public Property ConfirmMode() As Boolean
        Get
            Return bConfirmMode
        End Get
        Set(ByVal value As Boolean)
            bConfirmMode = value
        End Set
    End Property

    Public Property TempSaveMode() As Boolean
        Get
            Return bTempSaveMode
        End Get
        Set(ByVal value As Boolean)
            bTempSaveMode = value
        End Set
    End Property

    Public Property POInsertMode() As Boolean
        Get
            Return bPOInsertMode
        End Get
        Set(ByVal value As Boolean)
            bPOInsertMode = value
        End Set
    End Property

    ''' <summary>
    ''' A value set here lasts only until the next refreshStkInDtl or fetchStkInDtl, which both
    ''' reload the flag from the database.
    ''' </summary>
    Public Property StkShiftMode() As Boolean
        Get
            Return bStkShiftMode
        End Get
        Set(ByVal value As Boolean)
            bStkShiftMode = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the editable line view; assigning a new view here also changes what addHerb,
    ''' removeHerb and the save methods work on.
    ''' </summary>
    Public Property StkInHerb() As DataView
        Get
            Return dbStkInHerb.DataView
        End Get
        Set(ByVal value As DataView)
            dbStkInHerb.DataView = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces dbStkInHerb with the lines stored under the id "-", the same id the fetch methods
    ''' use when none is given, and returns that view; returns Nothing after logging if the query
    ''' fails.
    ''' </summary>
    Public Function dvStkInHerb() As DataView
        Try
            dbStkInHerb = New DLL_Connection.clsDB(clsSQL.fetchStkInDtl("-"))
            Return dbStkInHerb.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function
#End Region

#Region "Methods: Fetch Data"
    ''' <summary>
    ''' Builds header-list columns for the current language, showing only that language's staff and
    ''' status names and adding the other languages as hidden columns so every field in the query
    ''' result has a bound column. Unknown language codes get the same layout as "tc".
    ''' </summary>
    Public Sub refreshStkIn(ByVal pgrd As DataGridView, Optional calledByAdminTool As Boolean = False)
        Try
            ' Unbinds the grid first so the columns are defined on an empty grid before new data
            ' is bound.
            pgrd.DataSource = Nothing
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "入庫編號", "stkIn_id", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "入庫職員", "stkIn_staff_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "入庫日期", "stkIn_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "po_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_name", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "覆核職員", "stkIn_confirm_staff_tc", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "覆核日期", "stkIn_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_progress_status", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_remark", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False)
                    ' The location column exists only for the admin tool, and in that case this
                    ' method loads no data; the caller binds its own source.
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "地點", "location_name", 100)
                Case "sc"
                    clsOther.addColumn(pgrd, "入库编号", "stkIn_id", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "入库职员", "stkIn_staff_name_sc", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "入库日期", "stkIn_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "po_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_name", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "复核职员", "stkIn_confirm_staff_sc", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "复核日期", "stkIn_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_progress_status", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_remark", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False)
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "地点", "location_name", 100)
                Case "en"
                    clsOther.addColumn(pgrd, "Stock-in ID", "stkIn_id", 80)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "Created By", "stkIn_staff_name_en", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "Created Date", "stkIn_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "po_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_name", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkIn_confirm_staff_en", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "Confirmed Date", "stkIn_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_progress_status", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_remark", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False)
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "Location", "location_name", 100)
                Case Else
                    clsOther.addColumn(pgrd, "入庫編號", "stkIn_id", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "入庫職員", "stkIn_staff_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_staff_name_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "入庫日期", "stkIn_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "po_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_name", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "覆核職員", "stkIn_confirm_staff_tc", 100)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_confirm_staff_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "覆核日期", "stkIn_confirm_dt", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_progress_status", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_remark", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False)
                    If calledByAdminTool Then clsOther.addColumn(pgrd, "地點", "location_name", 100)
            End Select
            ' Replaces dbStkIn with a fresh query each time, so row references taken from the old
            ' table no longer belong to the one the grid shows.
            If Not calledByAdminTool Then
                dbStkIn = New DLL_Connection.clsDB(clsSQL.fetchStkIn)
                pgrd.DataSource = dbStkIn.DataView
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Read-only line display: it refreshes the shift flag, loads the record's lines into
    ''' dbStkInDtl, rebuilds all columns while keeping any user-set widths, and binds. piType 0
    ''' hides the cost and sub-total columns.
    ''' </summary>
    Public Sub refreshStkInDtl(ByVal pgrd As DataGridView, ByVal psStkInID As String, ByVal psItemEngName As String, _
                               Optional ByVal piType As Integer = 0)
        Dim arr As New ArrayList
        Try
            ' The shift flag has to be read before the columns are built, because the PO qty
            ' caption depends on it; an empty id is looked up as "-".
            setStkShiftMode(IIf(psStkInID = "", "-", psStkInID.Replace("'", "''")))
            ' With no id the old view is dropped, so the grid ends up bound to Nothing and shows
            ' no rows.
            If psStkInID <> "" Then
                dbStkInDtl = New DLL_Connection.clsDB(clsSQL.fetchStkInDtl(psStkInID.Replace("'", "''")))
            Else
                dbStkInDtl.DataView = Nothing
            End If

            ' Column widths are taken before Columns.Clear and put back once the new columns
            ' exist, so a rebuild does not lose widths the user changed.
            arr = clsInv.arrColWidth(pgrd)

            pgrd.DataSource = Nothing
            pgrd.Columns.Clear()
            ' There is no "tc" branch here; "tc" and any unknown code use the Case Else layout
            ' with traditional Chinese captions.
            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "stkInDtl_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 100)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "名称", "stkInDtl_herb_name_sc", 180)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_lt", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_py", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "品牌", "stkInDtl_herb_brand_sc", 100)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_en", 0, 0, False)
                    ' The quantity column keeps the same data field in both modes and only its
                    ' caption changes between ordered and transferred.
                    clsOther.addColumn(pgrd, IIf(Not bStkShiftMode, "订购", "转移"), "stkInDtl_po_qty", 75, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_sc", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_en", 0, 0, False)

                    clsOther.addColumn(pgrd, "入库", "stkInDtl_herb_qty", 75, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_sc", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_en", 0, 0, False)

                    clsOther.addColumn(pgrd, "复核", "stkInDtl_confirm_qty", 75, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_sc", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_current_stk", 0, 0, False)
                    ' piType 0 becomes False in the same argument position where hidden columns
                    ' pass False, so cost and sub-total show only when piType is non-zero.
                    clsOther.addColumn(pgrd, "单价", "stkInDtl_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "小计", "stkInDtl_sub_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "产品批号", "stkInDtl_batch_no", 110)
                    clsOther.addColumn(pgrd, "有效日期", "stkInDtl_expiry_date", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "stkInDtl_weight", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_ratio", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_bottle_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_country", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_version", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_barcode", 0, 0, False)
                Case "en"
                    clsOther.addColumn(pgrd, "", "stkInDtl_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 100)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_sc", 0, 0, False)
                    ' "lt" shows the _en_lt name column; any other value shows the _en_py column,
                    ' and the column not chosen is still added, hidden.
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkInDtl_herb_name_en_lt", 180)
                        clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_py", 0, 0, False)
                    Else
                        clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_lt", 0, 0, False)
                        clsOther.addColumn(pgrd, "Name", "stkInDtl_herb_name_en_py", 180)
                    End If
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "Brand", "stkInDtl_herb_brand_en", 100)
                    clsOther.addColumn(pgrd, IIf(Not bStkShiftMode, "Purchased Qty.", "Shift"), "stkInDtl_po_qty", 120, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_en", 45)

                    clsOther.addColumn(pgrd, "Received Qty.", "stkInDtl_herb_qty", 120, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_en", 45)

                    clsOther.addColumn(pgrd, "Confirmed Qty.", "stkInDtl_confirm_qty", 120, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_en", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_current_stk", 0, 0, False)
                    clsOther.addColumn(pgrd, "Cost", "stkInDtl_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Sub-total", "stkInDtl_sub_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Batch No", "stkInDtl_batch_no", 110)
                    clsOther.addColumn(pgrd, "Expiry Date", "stkInDtl_expiry_date", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "stkInDtl_weight", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_ratio", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_bottle_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_country", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_version", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_barcode", 0, 0, False)
                Case Else
                    clsOther.addColumn(pgrd, "", "stkInDtl_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkIn_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100)
                    clsOther.addColumn(pgrd, "名稱", "stkInDtl_herb_name_tc", 180)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_lt", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_py", 0, 0, False)
                    clsOther.addColumn(pgrd, "品牌", "stkInDtl_herb_brand_tc", 100)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_en", 0, 0, False)
                    clsOther.addColumn(pgrd, IIf(Not bStkShiftMode, "訂購", "轉移"), "stkInDtl_po_qty", 75, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_tc", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_en", 0, 0, False)

                    clsOther.addColumn(pgrd, "入庫", "stkInDtl_herb_qty", 75, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_tc", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_en", 0, 0, False)

                    clsOther.addColumn(pgrd, "覆核", "stkInDtl_confirm_qty", 75, , , , , "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_tc", 45)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_current_stk", 0, 0, False)
                    clsOther.addColumn(pgrd, "單價", "stkInDtl_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "小計", "stkInDtl_sub_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "產品批號", "stkInDtl_batch_no", 110)
                    clsOther.addColumn(pgrd, "有效日期", "stkInDtl_expiry_date", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "stkInDtl_weight", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_ratio", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_bottle_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_country", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_version", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_barcode", 0, 0, False)
            End Select
            ' Restores the widths saved before the rebuild, then binds so the new columns pick up
            ' their DataPropertyName fields.
            clsInv.setColWidth(arr, pgrd)
            pgrd.DataSource = dbStkInDtl.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Re-queries the header list in place so status checks and filters see what other users have
    ''' saved.
    ''' </summary>
    Public Sub reloadStkIn()
        Try
            dbStkIn.updateDataSet()

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first header row with the given id; if none matches, it returns a new detached
    ''' row from the same table, which has every column but no values, so callers never get Nothing.
    ''' Quotes are doubled so the id is a valid filter literal.
    ''' </summary>
    Public Function drSelectStkIn(ByVal psStkInID As String, ByVal pdv As DataView) As DataRow
        Dim dr() As DataRow = Nothing
        Try
            dr = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")
            If dr.Length > 0 Then
                Return dr(0)
            Else
                Return dbStkIn.DataTable.NewRow
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbStkIn.DataTable.NewRow
        End Try
    End Function

    ''' <summary>
    ''' True only when there is at least one line and every line has a PO qty; for example three
    ''' lines where one has no PO qty give False, and an empty view also gives False.
    ''' </summary>
    Public Function bShowPOQty(ByVal pdv As DataView) As Boolean
        Try
            If pdv.Count = 0 Then Return False
            For i As Integer = 0 To pdv.Count - 1
                ' A null PO qty turns into "" through ToString, so DBNull and an empty value are
                ' treated alike.
                If pdv.Item(i).Item("stkInDtl_po_qty").ToString = "" Then Return False
            Next
            Return True

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Reloads the header table first and then filters the caller's view by a substring match on
    ''' the id, so typing "12" keeps every id that contains "12"; an input that is blank after
    ''' trimming clears the filter.
    ''' </summary>
    Public Sub filterStkIn(ByVal psStkInID As String, ByVal pdv As DataView)
        Try
            psStkInID = psStkInID.Trim.Replace("'", "''")
            reloadStkIn()

            If psStkInID = "" Then
                pdv.RowFilter = ""
            Else
                pdv.RowFilter = "StkIn_id LIKE '%" & psStkInID & "%'"
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region

#Region "Methods: Data Manipulation"
    ''' <summary>
    ''' Editable line grid: it refreshes the shift flag, loads the record's lines into dbStkInHerb
    ''' (the table addHerb, removeHerb and the saves use), builds the columns, then changes
    ''' selection colour, visibility and read-only state according to the current modes before
    ''' binding.
    ''' </summary>
    Public Sub fetchStkInDtl(ByVal psStkInID As String, ByVal pgrd As DataGridView, ByVal psItemEngName As String, Optional ByVal piType As Integer = 0)
        Try
            setStkShiftMode(IIf(psStkInID = "", "-", psStkInID.Replace("'", "''")))
            ' An empty id is queried as "-", so a new record starts with whatever lines are stored
            ' under that id, the same set dvStkInHerb returns.
            dbStkInHerb = New DLL_Connection.clsDB(clsSQL.fetchStkInDtl(IIf(psStkInID = "", "-", psStkInID.Replace("'", "''"))))
            pgrd.DataSource = Nothing
            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "stkInDtl_id", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "", "stkIn_id", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 80, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "名称", "stkInDtl_herb_name_sc", 120, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_lt", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_py", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "品牌", "stkInDtl_herb_brand_sc", 65, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_en", 0, 0, False)
                    clsOther.addColumn(pgrd, IIf(Not bStkShiftMode, "订购", "转移"), "stkInDtl_po_qty", 65, 0, , , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_sc", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "入库", "stkInDtl_herb_qty", 65, 0, , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_sc", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "复核", "stkInDtl_confirm_qty", 65, 0, , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_sc", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_current_stk", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "单价", "stkInDtl_cost", 80, , IIf(piType = 0, False, True), False, , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "小计", "stkInDtl_sub_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "产品批号", "stkInDtl_batch_no", 110)
                    clsOther.addColumn(pgrd, "有效日期", "stkInDtl_expiry_date", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "stkInDtl_weight", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_ratio", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_bottle_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_country", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_version", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_barcode", 0, 0, False)
                Case "en"
                    clsOther.addColumn(pgrd, "", "stkInDtl_id", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "", "stkIn_id", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 80, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_sc", 0, 0, False)
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkInDtl_herb_name_en_lt", 120, 0, , , 0)
                        clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_py", 0, 0, False)
                    Else
                        clsOther.addColumn(pgrd, "Name", "stkInDtl_herb_name_en_py", 120, 0, , , 0)
                        clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_lt", 0, 0, False)
                    End If
                    clsOther.addColumn(pgrd, "Brand", "stkInDtl_herb_brand_en", 65, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, IIf(Not bStkShiftMode, "PO. Qty.", "Transferred Qty."), "stkInDtl_po_qty", 65, 0, , , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_en", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "Received Qty.", "stkInDtl_herb_qty", 65, 0, , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_en", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "Confirmed Qty.", "stkInDtl_confirm_qty", 65, 0, , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_en", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_tc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_current_stk", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "Cost", "stkInDtl_cost", 80, , IIf(piType = 0, False, True), False, , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Sub-total", "stkInDtl_sub_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Batch No", "stkInDtl_batch_no", 110, , , , 1)
                    clsOther.addColumn(pgrd, "Expiry date", "stkInDtl_expiry_date", 100, , , , 1, "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "stkInDtl_weight", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_ratio", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_bottle_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_country", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_version", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_barcode", 0, 0, False)
                Case Else
                    clsOther.addColumn(pgrd, "", "stkInDtl_id", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "", "stkIn_id", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, 0, , , 0)
                    clsOther.addColumn(pgrd, "名稱", "stkInDtl_herb_name_tc", 120, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_lt", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_name_en_py", 0, 0, False)
                    clsOther.addColumn(pgrd, "品牌", "stkInDtl_herb_brand_tc", 65, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_brand_en", 0, 0, False)
                    clsOther.addColumn(pgrd, IIf(Not bStkShiftMode, "訂購", "轉移"), "stkInDtl_po_qty", 65, 0, , , 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_tc", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_po_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "入庫", "stkInDtl_herb_qty", 65, 0, , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_tc", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_herb_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "覆核", "stkInDtl_confirm_qty", 65, 0, , False, 0, "0.0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_tc", 45, 0, , , 0)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_sc", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_confirm_unit_en", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_current_stk", 0, 0, False, , 0)
                    clsOther.addColumn(pgrd, "單價", "stkInDtl_cost", 80, , IIf(piType = 0, False, True), False, , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "小計", "stkInDtl_sub_cost", 80, , IIf(piType = 0, False, True), , , sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "產品批號", "stkInDtl_batch_no", 110)
                    clsOther.addColumn(pgrd, "有效日期", "stkInDtl_expiry_date", 100, , , , , "yyyy/MM/dd")
                    clsOther.addColumn(pgrd, "", "stkInDtl_weight", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_ratio", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_bottle_id", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_country", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_version", 0, 0, False)
                    clsOther.addColumn(pgrd, "", "stkInDtl_barcode", 0, 0, False)
            End Select

            ' The adjustments run after all columns exist, because they find columns by
            ' DataPropertyName and not by position.
            For i As Integer = 0 To pgrd.ColumnCount - 1
                With pgrd
                    If .Columns(i).DataPropertyName = "stkInDtl_herb_qty" Or .Columns(i).DataPropertyName = "stkInDtl_confirm_qty" Or .Columns(i).DataPropertyName = "stkInDtl_cost" Then
                        ' In confirm mode received qty is read-only, so it does not get the
                        ' editable selection colour; confirm qty and cost always do.
                        If bConfirmMode And .Columns(i).DataPropertyName = "stkInDtl_herb_qty" Then
                            'do nothing
                        Else
                            .Columns(i).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                        End If
                    End If
                    ' Only the unit column for the current language is found, because the suffix
                    ' comes from msLang; the unit columns of the other languages stay hidden as
                    ' they were added.
                    If .Columns(i).DataPropertyName = "stkInDtl_confirm_qty" Or .Columns(i).DataPropertyName = "stkInDtl_confirm_unit_" & msLang Then
                        .Columns(i).Visible = bConfirmMode
                    ElseIf .Columns(i).DataPropertyName = "stkInDtl_po_qty" Or .Columns(i).DataPropertyName = "stkInDtl_po_unit_" & msLang Then
                        ' Reads the sStkInID field, not the psStkInID argument, so StkInID must be
                        ' set before this call; the PO columns also need every loaded line to have
                        ' a PO qty.
                        .Columns(i).Visible = IIf(sStkInID = "", False, bShowPOQty(dbStkInHerb.DataView))
                    ElseIf .Columns(i).DataPropertyName = "stkInDtl_herb_qty" Then
                        .Columns(i).ReadOnly = bConfirmMode
                    End If
                End With
            Next
            ' Binding happens last, so the visibility and read-only settings are already in place
            ' when rows first appear.
            pgrd.DataSource = dbStkInHerb.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the header fields of one record from dbStkIn into the caller's controls; if the id is
    ''' not found, the controls keep what they had. In shift mode the location label is required: if
    ''' it is Nothing, that assignment throws and the catch only logs it.
    ''' </summary>
    Public Sub fetchStkInInfo(ByVal psStkInID As String, ByVal ptxtStkInID As TextBox, ByVal ptxtPOID As TextBox, ByVal ptxtRemark As TextBox, Optional ByVal plblLocation As Label = Nothing)
        Dim dr() As DataRow = Nothing
        Try
            dr = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")
            If dr.Length > 0 Then
                ptxtStkInID.Text = dr(0).Item("stkIn_id").ToString
                ptxtRemark.Text = dr(0).Item("stkIn_remark").ToString
                ' The same text box shows the PO id normally and the stock-shift id in shift mode,
                ' according to the flag setStkShiftMode last loaded.
                If Not bStkShiftMode Then
                    ptxtPOID.Text = dr(0).Item("po_id").ToString
                Else
                    ptxtPOID.Text = dr(0).Item("stkShift_id").ToString
                    plblLocation.Text = dr(0).Item("stkShift_location_name").ToString
                End If
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns dynBar_val of the first row of the current barcode map whose dynBar_name matches; a
    ''' name with no row throws, and the caller's catch logs it. Callers use the result as an index
    ''' into the scanned-field array.
    ''' </summary>
    Private Function getDynBarValue(sDynBarName As String) As String
        Return dtBarcode.Select("dynBar_name = '" + sDynBarName + "'")(0)("dynBar_val")
    End Function

    ''' <summary>
    ''' Merges one item into the line view. An item not yet on any line gets a new line. With
    ''' scanned fields, a line with the same item, batch and expiry, or a zero-qty PO line of the
    ''' item, is increased; otherwise a line is added. Without scanned fields, a line of the item
    ''' with no batch or expiry, or a PO line of the item, is increased; otherwise a line is added.
    ''' </summary>
    Public Sub addHerb(ByVal pdrHerb As DataRow, ByVal pdv As DataView, ByVal pdblAddQty As Double, ByVal pdtBarcode As DataTable, Optional ByVal psInputValue() As String = Nothing, Optional ByVal bIsPO As Boolean = False, Optional ByVal psBarCode As String = "")
        Dim iCount As Integer
        Try
            ' Stores the caller's field map for getDynBarValue, so the map must be supplied on
            ' every call that passes psInputValue.
            dtBarcode = pdtBarcode
            ' Expiry strings are parsed with the invariant culture, so the result depends only on
            ' the configured expiry_date_format and not on the machine's regional settings.
            Dim thiscultureinfo As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

            If Not pdrHerb Is Nothing Then
                ' The brand check compares only against the last line in the view and refuses the
                ' item only when all three brand names differ; if tc and sc differ but en matches,
                ' the item is still accepted.
                If dbStkInHerb.DataView.Count > 0 AndAlso pdrHerb("herb_brand_tc").ToString.Trim <> dbStkInHerb.DataView.Item(dbStkInHerb.DataView.Count - 1).Item("stkInDtl_herb_brand_tc").ToString.Trim AndAlso _
                    pdrHerb("herb_brand_sc").ToString.Trim <> dbStkInHerb.DataView.Item(dbStkInHerb.DataView.Count - 1).Item("stkInDtl_herb_brand_sc").ToString.Trim AndAlso _
                    pdrHerb("herb_brand_en").ToString.Trim <> dbStkInHerb.DataView.Item(dbStkInHerb.DataView.Count - 1).Item("stkInDtl_herb_brand_en").ToString.Trim Then

                    '20161208
                    Select Case msLang
                        Case "tc"
                            MsgBox("不可加入其他品牌藥物", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("不可加入其他品牌药物", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Different Brands of item cannot be added in one single record", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("不可加入其他品牌藥物", MsgBoxStyle.Exclamation, "提示")
                    End Select

                    Exit Sub
                End If
            End If

            ' Nothing means the caller's lookup found no item: a message is shown and the view is
            ' left unchanged.
            If pdrHerb Is Nothing Then
                Select Case msLang
                    Case "tt"
                        MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("找不到药物", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Item cannot be found", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                End Select
                Exit Sub
            ElseIf dbStkInHerb.DataTable.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'").Length < 1 Then
                ' The empty new row is placed at the end of the view, which is why the next
                ' statement fills the row at index Count minus 1.
                pdv.AddNew.BeginEdit()
                With pdv(pdv.Count - 1)
                    .Item("stkIn_id") = sStkInID

                    .Item("herb_id") = pdrHerb("herb_id").ToString
                    .Item("stkInDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                    .Item("stkInDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                    .Item("stkInDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                    .Item("stkInDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                    .Item("stkInDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                    .Item("stkInDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                    .Item("stkInDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString

                    ' In confirm mode the received qty starts at 0 and the full amount goes into
                    ' confirm qty; otherwise both start with the amount added.
                    .Item("stkInDtl_herb_qty") = Format(IIf(Not bConfirmMode, pdblAddQty, 0), "0.0")
                    .Item("stkInDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                    .Item("stkInDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                    .Item("stkInDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                    .Item("stkInDtl_confirm_qty") = Format(pdblAddQty, "0.0")
                    .Item("stkInDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                    .Item("stkInDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                    .Item("stkInDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                    .Item("stkInDtl_current_stk") = pdrHerb("currentStk_herb_stk").ToString

                    ' Sub-total is unit cost times the amount added, for example cost 2.5 and qty
                    ' 4 give 10, stored as "10.00" with the default format.
                    .Item("stkInDtl_cost") = Format(pdrHerb("herb_cost"), sCostDoubleFormat)
                    .Item("stkInDtl_sub_cost") = Format(pdrHerb("herb_cost") * pdblAddQty, sCostDoubleFormat)

                    '20160107
                    If psInputValue IsNot Nothing Then
                        ' Each scanned field is read from psInputValue at the position the barcode
                        ' map gives for that name, so the map decides the meaning of each array
                        ' slot.
                        .Item("stkInDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                        ' A blank expiry becomes DBNull; otherwise it is parsed with the
                        ' configured format and stored as a yyyy/MM/dd string, the same form the
                        ' match filters below compare against.
                        .Item("stkInDtl_expiry_date") = If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), DBNull.Value)
                        .Item("stkInDtl_weight") = If(psInputValue(getDynBarValue("weight")) <> "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                        .Item("stkInDtl_ratio") = If(psInputValue(getDynBarValue("ratio")) <> "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                        .Item("stkInDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                        .Item("stkInDtl_country") = psInputValue(getDynBarValue("country"))
                        .Item("stkInDtl_version") = psInputValue(getDynBarValue("version"))
                        '20160107
                        .Item("stkInDtl_barcode") = psBarCode
                    End If


                End With
                ' Calling AddNew again ends the pending edit of the filled row and commits it to
                ' the table, and CancelEdit then throws away the second, blank row.
                pdv.AddNew.CancelEdit()
            Else
                If psInputValue IsNot Nothing Then
                    ' A line can take the amount if the item, batch and expiry all match, or, for
                    ' a PO, if exactly one line of the item still has received qty 0; otherwise
                    ' the else branch adds a new line.
                    If dbStkInHerb.DataTable.Select("stkInDtl_batch_no = '" & psInputValue(getDynBarValue("batch_no")).Trim & "' AND stkInDtl_expiry_date = '" & If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), "") & "' AND herb_id = '" & pdrHerb("herb_id").ToString & "'").Length >= 1 Or (bIsPO AndAlso dbStkInHerb.DataTable.Select("stkInDtl_herb_qty = 0 and herb_id = '" & pdrHerb("herb_id").ToString & "'").Length = 1) Then
                        For i As Integer = 0 To pdv.Count - 1
                            With pdv.Item(i)
                                ' And and AndAlso bind more tightly than Or, so the test is: a PO
                                ' line of this item with qty 0, or a line with an expiry whose
                                ' item, batch and expiry all match. A line with no expiry can only
                                ' match through the PO case.
                                If bIsPO AndAlso .Item("stkInDtl_herb_qty") = 0 AndAlso .Item("herb_id") = pdrHerb("herb_id").ToString Or Not IsDBNull(.Item("stkInDtl_expiry_date")) AndAlso (.Item("herb_id").ToString = pdrHerb("herb_id").ToString And .Item("stkInDtl_batch_no").ToString = psInputValue(getDynBarValue("batch_no")).Trim And .Item("stkInDtl_expiry_date") = If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), "")) Then
                                    If Not bConfirmMode Then
                                        ' Outside confirm mode both received and confirm
                                        ' quantities grow by the amount; in confirm mode only
                                        ' confirm qty grows.
                                        .Item("stkInDtl_herb_qty") += pdblAddQty
                                        .Item("stkInDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                        .Item("stkInDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                        .Item("stkInDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                        .Item("stkInDtl_sub_cost") = Format(.Item("stkInDtl_herb_qty") * .Item("stkInDtl_cost"), sCostDoubleFormat)
                                    End If

                                    .Item("stkInDtl_confirm_qty") += pdblAddQty
                                    .Item("stkInDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                    .Item("stkInDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                    .Item("stkInDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                    ' This assignment comes after the one above, so the stored
                                    ' sub-total is always confirm qty times cost: with qty 3,
                                    ' amount 2 and cost 1.5 it becomes 5 times 1.5, "7.50".
                                    .Item("stkInDtl_sub_cost") = Format(.Item("stkInDtl_confirm_qty") * .Item("stkInDtl_cost"), sCostDoubleFormat)

                                    ' The matched line takes the newest scanned batch, expiry and
                                    ' other fields, so a PO placeholder becomes a lot-specific
                                    ' line.
                                    If psInputValue IsNot Nothing Then
                                        .Item("stkInDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                        .Item("stkInDtl_expiry_date") = If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), DBNull.Value)
                                        .Item("stkInDtl_weight") = If(psInputValue(getDynBarValue("weight")) <> "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                        .Item("stkInDtl_ratio") = If(psInputValue(getDynBarValue("ratio")) <> "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                        .Item("stkInDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                        .Item("stkInDtl_country") = psInputValue(getDynBarValue("country"))
                                        .Item("stkInDtl_version") = psInputValue(getDynBarValue("version"))
                                        .Item("stkInDtl_barcode") = psBarCode
                                    End If
                                    ' Only the first matching line is updated, even when several
                                    ' would match.
                                    Exit For
                                End If
                            End With
                        Next
                    Else
                        ' No existing lot matched, so the scanned lot gets its own line for the
                        ' same item.
                        pdv.AddNew.BeginEdit()
                        With pdv(pdv.Count - 1)
                            .Item("stkIn_id") = sStkInID

                            .Item("herb_id") = pdrHerb("herb_id").ToString
                            .Item("stkInDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                            .Item("stkInDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                            .Item("stkInDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                            .Item("stkInDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                            .Item("stkInDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                            .Item("stkInDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                            .Item("stkInDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString

                            .Item("stkInDtl_herb_qty") = Format(IIf(Not bConfirmMode, pdblAddQty, 0), "0.0")
                            .Item("stkInDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("stkInDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("stkInDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                            .Item("stkInDtl_confirm_qty") = Format(pdblAddQty, "0.0")
                            .Item("stkInDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("stkInDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("stkInDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                            .Item("stkInDtl_current_stk") = pdrHerb("currentStk_herb_stk").ToString

                            .Item("stkInDtl_cost") = Format(pdrHerb("herb_cost"), sCostDoubleFormat)
                            .Item("stkInDtl_sub_cost") = Format(pdrHerb("herb_cost") * pdblAddQty, sCostDoubleFormat)

                            If psInputValue IsNot Nothing Then
                                .Item("stkInDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                .Item("stkInDtl_expiry_date") = If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), DBNull.Value)
                                .Item("stkInDtl_weight") = If(psInputValue(getDynBarValue("weight")) <> "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                .Item("stkInDtl_ratio") = If(psInputValue(getDynBarValue("ratio")) <> "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                .Item("stkInDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                .Item("stkInDtl_country") = psInputValue(getDynBarValue("country"))
                                .Item("stkInDtl_version") = psInputValue(getDynBarValue("version"))
                                .Item("stkInDtl_barcode") = psBarCode
                            End If
                        End With
                        pdv.AddNew.CancelEdit()
                    End If
                Else
                    ' The count includes lines of the item with no batch and no expiry. For a PO,
                    ' if exactly one line of the item has received qty 0, every row of the view
                    ' adds to the count, so the count is then never zero.
                    For i As Integer = 0 To pdv.Count - 1
                        If pdv.Item(i).Item("stkInDtl_batch_no").ToString = "" And pdv.Item(i).Item("stkInDtl_expiry_date").ToString = "" And pdv.Item(i).Item("herb_id").ToString = pdrHerb("herb_id").ToString Or (bIsPO AndAlso dbStkInHerb.DataTable.Select("stkInDtl_herb_qty = 0 and herb_id = '" & pdrHerb("herb_id").ToString & "'").Length = 1) Then iCount += 1
                    Next

                    ' No line of this item can take a quantity without a lot, so a new line is
                    ' added.
                    If iCount < 1 Then
                        pdv.AddNew.BeginEdit()
                        With pdv(pdv.Count - 1)
                            .Item("stkIn_id") = sStkInID

                            .Item("herb_id") = pdrHerb("herb_id").ToString
                            .Item("stkInDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                            .Item("stkInDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                            .Item("stkInDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                            .Item("stkInDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                            .Item("stkInDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                            .Item("stkInDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                            .Item("stkInDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString

                            .Item("stkInDtl_herb_qty") = Format(IIf(Not bConfirmMode, pdblAddQty, 0), "0.0")
                            .Item("stkInDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("stkInDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("stkInDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                            .Item("stkInDtl_confirm_qty") = Format(pdblAddQty, "0.0")
                            .Item("stkInDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                            .Item("stkInDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                            .Item("stkInDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                            .Item("stkInDtl_current_stk") = pdrHerb("currentStk_herb_stk").ToString

                            .Item("stkInDtl_cost") = Format(pdrHerb("herb_cost"), sCostDoubleFormat)
                            .Item("stkInDtl_sub_cost") = Format(pdrHerb("herb_cost") * pdblAddQty, sCostDoubleFormat)

                            If psInputValue IsNot Nothing Then
                                .Item("stkInDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                .Item("stkInDtl_expiry_date") = If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), DBNull.Value)
                                .Item("stkInDtl_weight") = If(psInputValue(getDynBarValue("weight")) <> "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                .Item("stkInDtl_ratio") = If(psInputValue(getDynBarValue("ratio")) <> "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                .Item("stkInDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                .Item("stkInDtl_country") = psInputValue(getDynBarValue("country"))
                                .Item("stkInDtl_version") = psInputValue(getDynBarValue("version"))
                                .Item("stkInDtl_barcode") = psBarCode
                            End If
                        End With
                        pdv.AddNew.CancelEdit()
                    Else
                        For i As Integer = 0 To pdv.Count - 1
                            With pdv.Item(i)
                                ' Updates the first line of the item that has no batch and no
                                ' expiry, or, for a PO, the first line of the item whatever its
                                ' lot.
                                If (.Item("herb_id").ToString = pdrHerb("herb_id").ToString And pdv.Item(i).Item("stkInDtl_batch_no").ToString = "" And pdv.Item(i).Item("stkInDtl_expiry_date").ToString = "") Or (bIsPO AndAlso .Item("herb_id").ToString = pdrHerb("herb_id")) Then
                                    If Not bConfirmMode Then
                                        .Item("stkInDtl_herb_qty") += pdblAddQty
                                        .Item("stkInDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                        .Item("stkInDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                        .Item("stkInDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                        .Item("stkInDtl_sub_cost") = Format(.Item("stkInDtl_herb_qty") * .Item("stkInDtl_cost"), sCostDoubleFormat)
                                    End If

                                    .Item("stkInDtl_confirm_qty") += pdblAddQty
                                    .Item("stkInDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                    .Item("stkInDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                    .Item("stkInDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                    .Item("stkInDtl_sub_cost") = Format(.Item("stkInDtl_confirm_qty") * .Item("stkInDtl_cost"), sCostDoubleFormat)

                                    If psInputValue IsNot Nothing Then
                                        .Item("stkInDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                        .Item("stkInDtl_expiry_date") = If(psInputValue(getDynBarValue("expiry_date")) <> "", DateTime.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), thiscultureinfo).ToString("yyyy/MM/dd"), DBNull.Value)
                                        .Item("stkInDtl_weight") = If(psInputValue(getDynBarValue("weight")) <> "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                        .Item("stkInDtl_ratio") = If(psInputValue(getDynBarValue("ratio")) <> "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                        .Item("stkInDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                        .Item("stkInDtl_country") = psInputValue(getDynBarValue("country"))
                                        .Item("stkInDtl_version") = psInputValue(getDynBarValue("version"))
                                        .Item("stkInDtl_barcode") = psBarCode
                                    End If

                                    ' For a PO the updated line loses its lot fields, so it goes
                                    ' back to being a plain line of the item that later scans can
                                    ' match again.
                                    If bIsPO Then
                                        .Item("stkInDtl_batch_no") = ""
                                        .Item("stkInDtl_expiry_date") = DBNull.Value
                                        .Item("stkInDtl_weight") = DBNull.Value
                                        .Item("stkInDtl_ratio") = DBNull.Value
                                        .Item("stkInDtl_bottle_id") = ""
                                        .Item("stkInDtl_country") = ""
                                        .Item("stkInDtl_version") = ""
                                        .Item("stkInDtl_barcode") = ""
                                    End If
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors such as an expiry text that does not fit expiry_date_format, or a map with no
            ' entry for a field name, end up here and are only logged.
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The row index refers to dbStkInHerb's view. Outside confirm mode any line can be removed; in
    ''' confirm mode only lines added since loading (RowState Added) can be removed, and stored
    ''' lines are refused with a message.
    ''' </summary>
    Public Sub removeHerb(ByVal piRowIndex As Integer)
        Try
            If Not bConfirmMode Then
                ' Deleting a stored line only marks it Deleted; bUpdateStkIn later turns that mark
                ' into a delete statement, while an added line disappears at once.
                dbStkInHerb.DataView.Delete(piRowIndex)
            Else
                If dbStkInHerb.DataView(piRowIndex).Row.RowState = DataRowState.Added Then
                    dbStkInHerb.DataView.Delete(piRowIndex)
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
    ''' Creates a new record: it validates, picks an id, then inserts the header and every line in
    ''' one transaction on dbStkInHerb and returns the commit result. Any failed statement shows a
    ''' message and returns False without committing, and an exception is logged and gives the
    ''' default False.
    ''' </summary>
    Public Function bInsertStkIn(ByVal ptxtID As TextBox, ByVal psPOID As String, ByVal psRemark As String, ByVal psStatus As String, _
                               ByVal psStaff_id As String, _
                               ByVal psStaff As String, _
                               ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String, _
                               Optional ByVal pbStkShift As Boolean = False, _
                               Optional ByVal psLocation As String = "", Optional ByVal psLocationID As String = "") As Boolean
        Dim sID As String = ""

        Try
            ' The id text box is passed so an editable box is checked for a blank or duplicate id.
            If Not bValidation(ptxtID, dbStkInHerb.DataView) Then Return False

            ' A read-only id box means the id is generated; an editable box means the typed id,
            ' already checked by bValidation, is used.
            If ptxtID.ReadOnly Then
                sID = generateStkInID()
            Else
                sID = ptxtID.Text.Trim
            End If

            ' The transaction starts only after validation and id generation, so the id lookups
            ' run outside it.
            dbStkInHerb.beginTransaction()

            If dbStkInHerb.bExNonQuery(clsSQL.insertStkIn(sID.Replace("'", "''"), psPOID.Replace("'", "''"), _
                                                          psStaff_id.Replace("'", "''"), _
                                                          psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), _
                                                          psRemark.Replace("'", "''"), psStatus, pbStkShift, _
                                                          psLocation.Replace("'", "''"), psLocationID.Replace("'", "''"))) Then
                With dbStkInHerb.DataTable
                    ' Every line in the table becomes an insert under the new id, together with
                    ' the staff name passed in psStaff.
                    For Each dr As DataRow In .Rows
                        If Not dbStkInHerb.bExNonQuery(clsSQL.insertStkInDtl(sID.Replace("'", "''"), dr, psStaff.Replace("'", "''"))) Then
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

            ' Success requires the commit itself to succeed, not only each statement.
            If dbStkInHerb.bCommitTransaction Then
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
    ''' Saves changes to an existing record: it validates the lines, refuses a record whose stored
    ''' status is "8", picks the staff values, writes the header, applies each line's pending
    ''' change, updates item costs when completing, and commits. Returns False after showing a
    ''' message at the first failure, and the default False after logging an exception.
    ''' </summary>
    Public Function bUpdateStkIn(ByVal psStkInID As String, ByVal psPOID As String, ByVal psRemark As String, ByVal psStatus As String, _
                               ByVal psStaff_id As String, _
                               ByVal psStaff As String, _
                               ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As Boolean
        Dim dr() As DataRow = Nothing
        Dim staff_id As String = ""
        Dim staff_tc As String = ""
        Dim staff_sc As String = ""
        Dim staff_en As String = ""
        Dim staff_dt As String = ""

        Try
            ' No id box is passed, so only the line checks run; the id of an existing record is
            ' not checked again.
            If Not bValidation(Nothing, dbStkInHerb.DataView) Then Return False
            ' The header list is re-queried first so the status checks below see the latest saved
            ' state.
            reloadStkIn()

            ' A record already at status "8" is shown as completed and cannot be edited; this
            ' refusal has no Case Else, so codes other than tc, sc and en get no message.
            If dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "' AND invStatus_id = '8'").Length > 0 Then
                Select Case msLang
                    Case "tc"
                        MsgBox("此入庫已經覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("此入库已经覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("The record has completed and cannot be edited", MsgBoxStyle.Exclamation, "Information")
                End Select
                Return False
            End If

            ' When completing (status "8"), the original creator id, names and creation time are
            ' kept from the header row, and the current user goes only into the separate
            ' psStaff_tc, sc and en arguments.
            If psStatus = "8" AndAlso dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'").Length > 0 Then
                staff_id = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")(0).Item("stkIn_staff_id").ToString.Trim
                staff_tc = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")(0).Item("stkIn_staff_name_tc").ToString.Trim
                staff_sc = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")(0).Item("stkIn_staff_name_sc").ToString.Trim
                staff_en = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")(0).Item("stkIn_staff_name_en").ToString.Trim
                staff_dt = CDate(dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")(0).Item("stkIn_dt")).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                staff_id = psStaff_id
                staff_tc = psStaff_tc
                staff_sc = psStaff_sc
                staff_en = psStaff_en
                ' An empty time string is passed when not completing, so the creation time is only
                ' set from the stored row on completion.
                staff_dt = ""
            End If

            dr = dbStkIn.DataTable.Select("stkIn_id = '" & psStkInID.Replace("'", "''") & "'")
            If dr.Length > 0 Then
                ' A requested status "3" is lowered to "2" when the stored status is already "2";
                ' for example stored "2" plus requested "3" is saved as "2".
                If psStatus = "3" And dr(0).Item("invStatus_id").ToString = "2" Then
                    psStatus = "2"
                End If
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

            dbStkInHerb.beginTransaction()

            If dbStkInHerb.bExNonQuery(clsSQL.updateStkIn(psStkInID.Replace("'", "''"), psPOID.Replace("'", "''"), _
                                                          staff_id.Replace("'", "''"), _
                                                          staff_tc.Replace("'", "''"), staff_sc.Replace("'", "''"), staff_en.Replace("'", "''"), _
                                                          psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), _
                                                          staff_dt, psRemark.Replace("'", "''"), psStatus)) Then
                With dbStkInHerb.DataTable
                    ' Only added, modified and deleted lines produce statements; unchanged lines
                    ' are skipped.
                    For Each drRow As DataRow In .Rows
                        Select Case drRow.RowState
                            Case DataRowState.Added
                                If Not dbStkInHerb.bExNonQuery(clsSQL.insertStkInDtl(psStkInID.Replace("'", "''"), drRow, psStaff.Replace("'", "''"))) Then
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
                                If Not dbStkInHerb.bExNonQuery(clsSQL.updateStkInDtl(drRow, psStaff.Replace("'", "''"))) Then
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
                                ' A Deleted row's current values cannot be read, so RejectChanges
                                ' brings them back for deleteStkInDtl to build its statement, and
                                ' Delete then marks the row Deleted again, also on the failure
                                ' path.
                                drRow.RejectChanges()
                                If Not dbStkInHerb.bExNonQuery(clsSQL.deleteStkInDtl(drRow)) Then
                                    drRow.Delete()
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
                                drRow.Delete()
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

            Dim htCost As Hashtable = Nothing
            ' Item costs are written only when the record is completed, inside the same
            ' transaction as the lines.
            If psStatus = "8" Then
                htCost = htHerbCost(dbStkInHerb.DataTable)
                For Each sKey As String In htCost.Keys
                    ' Each average cost is formatted with sCostDoubleFormat before it is written,
                    ' so the stored cost has the same precision as the grid.
                    If Not dbStkInHerb.bExNonQuery(clsSQL.updateHerbCost(Format(CDbl(htCost(sKey)), sCostDoubleFormat), sKey.Replace("'", "''"), psStaff.Replace("'", "''"))) Then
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
            End If

            If dbStkInHerb.bCommitTransaction Then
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
    ''' Despite its b prefix this returns nothing: it runs the cancel statement through dbStkIn,
    ''' outside any line transaction, tells the user the result, and reloads the header list only
    ''' when it succeeds.
    ''' </summary>
    Public Sub bCancelStkIn(ByVal psStkInID As String, ByVal psStaff As String)
        Try
            If dbStkIn.bExNonQuery(clsSQL.cancelStkIn(psStkInID.Replace("'", "''"), psStaff.Replace("'", "''"))) Then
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
                reloadStkIn()
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("取消失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("取消失败", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Void Failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("取消失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the PO status statement through dbStkInHerb, the same object the saves use for their
    ''' transactions. It returns the statement's result, or the default False after logging an
    ''' exception.
    ''' </summary>
    Public Function bUpdatePOStatus(ByVal psPOID As String, ByVal psStaff As String) As Boolean
        Try
            Return dbStkInHerb.bExNonQuery(clsSQL.updatePOStatus(psPOID.Replace("'", "''"), psStaff.Replace("'", "''")))

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Reads the stkShiftMode value for an id that the caller has already escaped; an empty result
    ''' means False, and any other text is converted to Boolean. A failure is only logged and leaves
    ''' the previous flag.
    ''' </summary>
    Private Sub setStkShiftMode(ByVal psStkInID As String)
        Dim sStkShiftMode As String = ""
        Try
            sStkShiftMode = dbStkInDtl.sExReader(clsSQL.fetchStkShiftMode(psStkInID), "stkShiftMode").ToString.Trim
            bStkShiftMode = IIf(sStkShiftMode = "", False, sStkShiftMode)

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs checks in order and returns False at the first refusal: id box, then (unless temp-save)
    ''' presence of lines, then (unless PO-insert or confirm mode) received totals against PO
    ''' quantities and zero-quantity lines. The last two only ask the user, and the user can
    ''' continue past them.
    ''' </summary>
    Private Function bValidation(ByVal ptxtID As TextBox, ByVal pdv As DataView) As Boolean
        ' This local clsInv hides the field of the same name, so its state lives only for this
        ' call.
        Dim clsInv As New clsInv(msLang, miGuard)
        Dim arr_sNameZero As New ArrayList
        Dim arr_sNameUnder As New ArrayList
        Dim arr_sNameOver As New ArrayList
        Dim sMessage As String = ""
        With clsInv
            Try
                If Not ptxtID Is Nothing Then
                    If Not ptxtID.ReadOnly And ptxtID.Text.Trim = "" Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("請輸入入庫編號", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("请输入入库编号", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Please input Stock-In ID", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("請輸入入庫編號", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    ElseIf Not ptxtID.ReadOnly AndAlso Not .bIDExist("stkIn", ptxtID.Text.Trim) Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("入庫編號重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("入库编号重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Stock-in ID", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("入庫編號重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    End If
                End If

                If Not bTempSaveMode Then
                    If pdv.Count = 0 Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("請選擇藥物", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("请选择药物", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Please select Item", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("請選擇藥物", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    ElseIf Not bPOInsertMode And Not bConfirmMode Then
                        Dim distinctIDs As New List(Of String) 'For store the ids that are checked
                        Dim drHerbLines() As DataRow = Nothing
                        Dim dblHerbQty As Double = 0

                        ' Each item is checked once: later lines of an item already in distinctIDs
                        ' are skipped, because the first line seen covers all of that item's
                        ' lines.
                        For j As Integer = 0 To pdv.Count - 1
                            If distinctIDs.IndexOf(pdv.Item(j)("herb_id").ToString.Trim) > -1 Then
                                Continue For
                            Else
                                distinctIDs.Add(pdv.Item(j)("herb_id").ToString.Trim)
                            End If

                            ' ToTable copies the rows visible in the view, so the sum covers every
                            ' lot line of the item. Example: PO qty 10 with lines of 4 and 5 gives
                            ' 9, which puts the item on the under list.
                            drHerbLines = pdv.ToTable.Select("herb_id = '" & pdv.Item(j)("herb_id").ToString.Trim & "'")
                            dblHerbQty = 0
                            For Each dr As DataRow In drHerbLines
                                dblHerbQty += Convert.ToDouble(dr.Item("stkInDtl_herb_qty"))
                            Next

                            ' Compared against the PO qty of the first line seen for the item;
                            ' lines with no PO qty are not compared at all.
                            If pdv.Item(j)("StkInDtl_po_qty").ToString <> "" AndAlso dblHerbQty > pdv.Item(j)("StkInDtl_po_qty") Then
                                ' The name column follows the language, for example
                                ' stkInDtl_herb_name_tc, or stkInDtl_herb_name_en_lt when the
                                ' language is "en" and the suffix is "lt".
                                arr_sNameOver.Add(pdv.Item(j).Item("stkInDtl_herb_name_" & msLang & IIf(msLang.Equals("en"), "_" & msItemEngName, "").ToString))
                            ElseIf pdv.Item(j)("StkInDtl_po_qty").ToString <> "" AndAlso dblHerbQty < pdv.Item(j)("StkInDtl_po_qty") Then
                                arr_sNameUnder.Add(pdv.Item(j).Item("stkInDtl_herb_name_" & msLang & IIf(msLang.Equals("en"), "_" & msItemEngName, "")).ToString)
                            End If
                        Next

                        If arr_sNameOver.Count > 0 Or arr_sNameUnder.Count > 0 Then
                            If arr_sNameOver.Count > 0 Then

                                Select Case msLang
                                    Case "tc"
                                        sMessage = "以下藥物的入庫量大於訂購量," & vbCrLf & "<" & Join(arr_sNameOver.ToArray, ", ") & ">"
                                    Case "sc"
                                        sMessage = "以下药物的入库量大于订购量," & vbCrLf & "<" & Join(arr_sNameOver.ToArray, ", ") & ">"
                                    Case "en"
                                        sMessage = "The Received Qty. of following medine is larger than PO. Qty.: " & vbCrLf & "<" & Join(arr_sNameOver.ToArray, ", ") & ">"""
                                    Case Else
                                        sMessage = "以下藥物的入庫量大於訂購量," & vbCrLf & "<" & Join(arr_sNameOver.ToArray, ", ") & ">"
                                End Select

                            End If


                            If arr_sNameUnder.Count > 0 Then
                                Select Case msLang
                                    Case "tc"
                                        ' The under list is joined to the over list with a line
                                        ' break only when the over list produced text.
                                        sMessage += IIf(sMessage.Length = 0, "", vbCrLf) & "以下藥物的入庫量小於訂購量," & vbCrLf & "<" & Join(arr_sNameUnder.ToArray, ", ") & ">"
                                    Case "sc"
                                        sMessage += IIf(sMessage.Length = 0, "", vbCrLf) & "以下药物的入库量小于订购量," & vbCrLf & "<" & Join(arr_sNameUnder.ToArray, ", ") & ">"
                                    Case "en"
                                        sMessage += IIf(sMessage.Length = 0, "", vbCrLf) & "The Received Qty. of following medine is less than PO. Qty.: " & vbCrLf & "<" & Join(arr_sNameUnder.ToArray, ", ") & ">"
                                    Case Else
                                        sMessage += IIf(sMessage.Length = 0, "", vbCrLf) & "以下藥物的入庫量小於訂購量," & vbCrLf & "<" & Join(arr_sNameUnder.ToArray, ", ") & ">"
                                End Select
                            End If

                            Dim sQuestion As String = ""
                            Dim sTitle As String = ""
                            Select Case msLang
                                Case "tc"
                                    sQuestion = "是否繼續?"
                                    sTitle = "提示"
                                Case "sc"
                                    sQuestion = "是否继续?"
                                    sTitle = "提示"
                                Case "en"
                                    sQuestion = "Continue?"
                                    sTitle = "Information"
                                Case Else
                                    sQuestion = "是否继续?"
                                    sTitle = "提示"
                            End Select

                            ' Answering No stops the save; Yes goes on to the zero-quantity check
                            ' below.
                            If MsgBox(sMessage & vbCrLf & sQuestion, MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, sTitle) = MsgBoxResult.No Then Return False
                        End If
                    End If

                    If Not bPOInsertMode And Not bConfirmMode Then
                        For i As Integer = 0 To pdv.Count - 1
                            ' Only lines with no PO qty are checked for zero received qty, so a PO
                            ' line left at 0 is not reported here.
                            If pdv.Item(i)("StkInDtl_po_qty").ToString = "" And pdv.Item(i)("StkInDtl_herb_qty").ToString = 0 Then
                                arr_sNameZero.Add(pdv.Item(i).Item("stkInDtl_herb_name_" & msLang & IIf(msLang.Equals("en"), "_" & msItemEngName, "")).ToString)
                            End If
                        Next

                        Dim sQuestion As String = ""
                        Dim sTitle As String = ""
                        Select Case msLang
                            Case "tc"
                                sQuestion = "是否繼續?"
                                sMessage = "以下藥物的入庫量是零,"
                                sTitle = "提示"
                            Case "sc"
                                sQuestion = "是否继续?"
                                sMessage = "以下药物的入库量是零,"
                                sTitle = "提示"
                            Case "en"
                                sQuestion = "Closed?"
                                sMessage = "The following item amount is zero,"
                                sTitle = "Information"
                            Case Else
                                sQuestion = "Continue?"
                                sMessage = "以下藥物的入庫量是零,"
                                sTitle = "提示"
                        End Select
                        ' The prompt appears only when at least one zero line was found; No stops
                        ' the save.
                        If arr_sNameZero.Count > 0 AndAlso MsgBox(sMessage & vbCrLf & "<" + Join(arr_sNameZero.ToArray, ", ") + ">" & vbCrLf & sQuestion, MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, sTitle) = MsgBoxResult.No Then Return False
                    End If
                End If
                ' Reaching here means every check passed or the user chose to continue at each
                ' prompt.
                Return True

            Catch ex As Exception
                EL.errLog(ex, "")
                Return False
            End Try
        End With
    End Function

    ''' <summary>
    ''' Draws candidate keys until one is not already in stock_in. It gives up after 50 redraws and
    ''' returns the last candidate whether or not it is free. An error goes on to bInsertStkIn,
    ''' which logs it and saves nothing.
    ''' </summary>
    Private Function generateStkInID() As String
        ' A separate clsDB is used, so these lookups never run inside the dbStkInHerb transaction,
        ' which bInsertStkIn begins only after the id is chosen.
        Dim db As New DLL_Connection.clsDB
        Dim sID As String = ""
        Dim i As Integer = 0
        Try
            sID = db.sGetPrimaryKey("stkIn_id")
            Do While db.bHasPrimaryKey("stock_in", "stkIn_id", sID) And i < 50
                sID = db.sGetPrimaryKey("stkIn_id")
                i += 1
            Loop
            Return sID

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a map from item id to average unit cost: the sum of the item's sub-totals divided by
    ''' the sum of its confirm quantities. Lines of 10.00 for qty 4 and 6.00 for qty 2 give 16
    ''' divided by 6, about 2.667, which the caller formats as "2.70".
    ''' </summary>
    Private Function htHerbCost(pdt As DataTable) As Hashtable
        Dim ht As New Hashtable
        Dim dblCost As Double = 0, dblQty As Double = 0
        Try
            For Each dr As DataRow In pdt.Rows
                ' The first row of each item triggers a Select over all of that item's current
                ' lines, and the ContainsKey check keeps the item from being summed again for its
                ' later rows.
                If Not ht.ContainsKey(dr("herb_id").ToString.Trim) Then
                    dblCost = 0 : dblQty = 0
                    For Each drLine In pdt.Select("herb_id = '" & dr("herb_id").ToString.Trim & "'")
                        dblCost += drLine("stkInDtl_sub_cost")
                        dblQty += drLine("stkInDtl_confirm_qty")
                    Next
                    ' An item whose confirm quantities add up to 0 is left out, so its stored cost
                    ' is not changed and there is no division by zero.
                    If dblQty <> 0 Then
                        ht.Add(dr("herb_id").ToString.Trim, dblCost / dblQty)
                    Else
                        Continue For
                    End If
                End If
            Next

            Return ht

        Catch ex As Exception
            ' On error the user sees the exception text, it is logged, and an empty map is
            ' returned, so the caller writes no cost updates.
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return New Hashtable
        End Try
    End Function


#End Region
End Class
