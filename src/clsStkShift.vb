' Holds the data behind the stock transfer screens: transfer headers in dbStkShift and the
' editable lines of one transfer in dbStkShiftHerb. refreshStkShift loads the headers that the
' lookup, update and stock-in methods search, and fetchStkShiftDtl must load dbStkShiftHerb before
' addHerb, removeHerb or any save runs. Each add or remove resets the after-transfer quantity of
' every line of that herb to current stock over herb weight, minus those lines' total confirm
' quantity. Callers set the ID, location and mode properties first; ConfirmMode picks the editable
' quantity and TempSaveMode relaxes bValidation. Saves write the header and the lines in one
' transaction.
Imports System.Globalization

Public Class clsStkShift
    Dim EL As New DLL_Error_Log.clsErrorLog
    ''' <summary>
    ''' clsOther.addColumn builds every grid column in this class, and clsSQL supplies every SQL
    ''' text that is run here.
    ''' </summary>
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Created in the constructor with the same language and guard value; refreshStkShiftDtl uses
    ''' it to save and restore column widths around a rebuild. bValidation builds its own separate
    ''' instance instead.
    ''' </summary>
    Dim clsInv As clsInv

    ''' <summary>
    ''' ID of the transfer being edited. addHerb stamps it on each new line and bInsertStkIn passes
    ''' it on as the transfer reference; bInsertStkShift takes its ID from the text box or a
    ''' generated key instead.
    ''' </summary>
    Dim sStkShiftID As String = ""
    ''' <summary>
    ''' Location name and ID are written into the header by bInsertStkShift and bUpdateStkShift, and
    ''' bInsertStkIn also passes sLocationID on to the stock-in. They are passed on as they stand,
    ''' empty or not, so the caller sets them before saving.
    ''' </summary>
    Dim sLocation As String = ""
    Dim sLocationID As String = ""
    Dim bEditMode As Boolean = False
    Dim bEnableMode As Boolean = False
    ''' <summary>
    ''' When True, fetchStkShiftDtl shows the confirm quantity and locks the transfer quantity. Both
    ''' addHerb overloads then raise only the confirm quantity of an existing line, removeHerb
    ''' deletes only lines added since loading, and bValidation skips its zero transfer quantity
    ''' check.
    ''' </summary>
    Dim bConfirmMode As Boolean = False
    ''' <summary>
    ''' When True, bValidation checks only the ID text box and accepts a transfer with no lines or
    ''' with any quantities.
    ''' </summary>
    Dim bTempSaveMode As Boolean = False

    ''' <summary>
    ''' Header list that refreshStkShift loads when it is not called from the admin tool. Every
    ''' lookup by transfer ID in this class searches its DataTable.
    ''' </summary>
    Dim dbStkShift As New DLL_Connection.clsDB
    ''' <summary>
    ''' Read-only line view used by refreshStkShiftDtl; it is replaced on each call that has a
    ''' non-empty transfer ID.
    ''' </summary>
    Dim dbStkShiftDtl As New DLL_Connection.clsDB
    ''' <summary>
    ''' Working lines of the transfer being edited, loaded by fetchStkShiftDtl. The add, remove,
    ''' save and stock-in methods all read or change this table, and both save methods run their
    ''' transaction on it.
    ''' </summary>
    Dim dbStkShiftHerb As New DLL_Connection.clsDB

    ''' <summary>
    ''' Selection text colour that fetchStkShiftDtl gives to the quantity columns the user may edit.
    ''' </summary>
    Dim cSelectForeColor As Color = Color.LightSalmon

    ''' <summary>
    ''' Language code "tc", "sc" or "en". Any other value falls into the Case Else branches, which
    ''' show traditional Chinese text.
    ''' </summary>
    Dim msLang As String = "tc"
    ''' <summary>
    ''' Guard value handed on unchanged to the clsInv and clsStkIn instances created in this class.
    ''' </summary>
    Dim miGuard As String = 0

    ''' <summary>
    ''' Barcode field map stored by the barcode addHerb so getDynBarValue can read it; each row
    ''' pairs a dynBar_name with the dynBar_val used as an index into the scanned values.
    ''' </summary>
    Dim dtBarcode As DataTable = Nothing
#Region "clsStkShift Constructor"
    ''' <summary>
    ''' Language and guard value are stored first, and the same pair is passed to the shared clsInv.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard

        clsInv = New clsInv(psLang, piGuard)
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Transfer being edited; the caller sets it before adding lines or creating a stock-in from
    ''' the transfer.
    ''' </summary>
    Public Property StkShiftID() As String
        Get
            Return sStkShiftID
        End Get
        Set(ByVal value As String)
            sStkShiftID = value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return sLocation
        End Get
        Set(ByVal value As String)
            sLocation = value
        End Set
    End Property

    Public Property LocationID() As String
        Get
            Return sLocationID
        End Get
        Set(ByVal value As String)
            sLocationID = value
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
    ''' fetchStkShiftDtl reads this flag while it sets up the columns, so it is set before that
    ''' call; changing it later does not change an already built grid.
    ''' </summary>
    Public Property ConfirmMode() As Boolean
        Get
            Return bConfirmMode
        End Get
        Set(ByVal value As Boolean)
            bConfirmMode = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by bValidation, at save time.
    ''' </summary>
    Public Property TempSaveMode() As Boolean
        Get
            Return bTempSaveMode
        End Get
        Set(ByVal value As Boolean)
            bTempSaveMode = value
        End Set
    End Property

#End Region

#Region "View Stock Shift"
    ''' <summary>
    ''' Returns the rows for one location from clsSQL.fetchLocation. On any error the exception goes
    ''' to EL.errLog and an empty DataView comes back, so the caller always gets a view, possibly
    ''' with no rows, rather than an exception.
    ''' </summary>
    Public Function dvFetchLocation(ByVal psLocationID As String) As DataView
        Dim db As DLL_Connection.clsDB = Nothing
        Try
            db = New DLL_Connection.clsDB(clsSQL.fetchLocation(psLocationID))
            Return db.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
            Return New DataView
        End Try
    End Function
    ''' <summary>
    ''' Lays out the transfer list grid for the current language and, outside the admin tool, loads
    ''' every header into dbStkShift and binds it. Each language keeps the creator, confirmer and
    ''' status names in all three languages as columns, with only the matching one given a caption
    ''' and width, so each row carries every form. With calledByAdminTool True a location column is
    ''' added and nothing is bound; the caller supplies the data and dbStkShift keeps its earlier
    ''' contents.
    ''' </summary>
    Public Sub refreshStkShift(ByVal pgrd As DataGridView, Optional calledByAdminTool As Boolean = False)
        Try
            pgrd.DataSource = Nothing

            ' "tc" and any unrecognised code get the same traditional Chinese layout.
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "轉移編號", "stkShift_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移職員", "stkShift_staff_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移地點", "stkShift_location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移日期", "stkShift_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核職員", "stkShift_confirm_staff_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核日期", "stkShift_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' The location column exists only for the admin tool and comes after all the
                    ' others.
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地點", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
                Case "sc"
                    clsOther.addColumn(pgrd, "转移编号", "stkShift_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "转移职员", "stkShift_staff_name_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "转移地点", "stkShift_location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "转移日期", "stkShift_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核职员", "stkShift_confirm_staff_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核日期", "stkShift_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "invStatus_name_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地点", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
                Case "en"
                    clsOther.addColumn(pgrd, "Transfer No.", "stkShift_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Created By", "stkShift_staff_name_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Destination", "stkShift_location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Transfer Date", "stkShift_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed By", "stkShift_confirm_staff_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirmed Date", "stkShift_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "invStatus_name_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "Location", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
                Case Else
                    clsOther.addColumn(pgrd, "轉移編號", "stkShift_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移職員", "stkShift_staff_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_staff_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移地點", "stkShift_location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移日期", "stkShift_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核職員", "stkShift_confirm_staff_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_confirm_staff_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核日期", "stkShift_confirm_dt", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "invStatus_name_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "invStatus_name_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_progress_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_remark", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    If calledByAdminTool Then
                        clsOther.addColumn(pgrd, "地點", "location_name", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
            End Select

            ' dbStkShift is replaced by a new clsDB here, so rows taken from the earlier header
            ' list, such as those returned by drSelectStkShift, belong to the old table.
            If Not calledByAdminTool Then
                dbStkShift = New DLL_Connection.clsDB(clsSQL.fetchStkShift)
                pgrd.DataSource = dbStkShift.DataView
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the stored lines of one transfer in the layout for the language. Column widths set by
    ''' the user are read before the columns are cleared and put back once the new ones exist, so a
    ''' refresh keeps them. Current stock values pass through dblNumberFormat before binding, so 7.2
    ''' is shown as 7.5.
    ''' </summary>
    Public Sub refreshStkShiftDtl(ByVal pgrd As DataGridView, ByVal psStkShiftID As String, ByVal psItemEngName As String)
        Dim arrWidth As New ArrayList
        Try
            ' An empty ID keeps the old clsDB and drops its view, which leaves the grid with no
            ' rows; otherwise quotes in the ID are doubled before it goes into SQL.
            If psStkShiftID <> "" Then
                dbStkShiftDtl = New DLL_Connection.clsDB(clsSQL.fetchStkShiftDtl(psStkShiftID.Replace("'", "''")))
            Else
                dbStkShiftDtl.DataView = Nothing
            End If
            ' Widths are read here, before Columns.Clear removes the columns they come from.
            arrWidth = clsInv.arrColWidth(pgrd)

            pgrd.DataSource = Nothing
            ' Clearing the columns makes each call start from a fresh layout for the current
            ' language.
            pgrd.Columns.Clear()

            ' There is no "tc" case: traditional Chinese is the Case Else branch.
            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "stkShiftDtl_herb_name_sc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkShiftDtl_herb_brand_sc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "库存", "stkShiftDtl_current_stk", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_sc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "转移", "stkShiftDtl_herb_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_sc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "复核", "stkShiftDtl_confirm_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_sc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "转移后", "stkShiftDtl_Shift_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_sc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "有效日期", "stkShiftDtl_expiry_date", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "产品批号", "StkShiftDtl_batch_no", 110, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_ratio", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_bottle_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_country", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_version", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                Case "en"
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "ID", "herb_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    ' psItemEngName "lt" shows the _en_lt name; any other value shows the _en_py
                    ' name, and the other one is kept as a hidden column.
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkShiftDtl_herb_name_en_lt", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    Else
                        clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "Name", "stkShiftDtl_herb_name_en_py", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If

                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Brand", "stkShiftDtl_herb_brand_en", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Stk. Qty.", "stkShiftDtl_current_stk", 90, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_en", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Transfer Qty.", "stkShiftDtl_herb_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_en", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Confirm Qty.", "stkShiftDtl_confirm_qty", 100, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_en", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Transferred Qty.", "stkShiftDtl_Shift_qty", 100, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_en", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Expiry Date", "StkShiftDtl_expiry_date", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Batch No", "StkShiftDtl_batch_no", 110, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_ratio", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_bottle_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_country", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_version", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                Case Else
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "stkShiftDtl_herb_name_tc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkShiftDtl_herb_brand_tc", 100, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "庫存", "stkShiftDtl_current_stk", 70, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移", "stkShiftDtl_herb_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "覆核", "stkShiftDtl_confirm_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "轉移後", "stkShiftDtl_Shift_qty", 80, 0, True, True, 1, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_tc", 45, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "有效日期", "StkShiftDtl_expiry_date", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "產品批號", "StkShiftDtl_batch_no", 110, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_ratio", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_bottle_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_country", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_version", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' Skipped when the view was dropped for an empty ID. Each current stock value is
            ' written back into its row, so the row itself then holds the rounded figure.
            If Not dbStkShiftDtl.DataView Is Nothing Then
                For intRow As Integer = 0 To dbStkShiftDtl.DataView.Count - 1
                    dbStkShiftDtl.DataView(intRow).Item("stkShiftDtl_current_stk") = dblNumberFormat(dbStkShiftDtl.DataView(intRow).Item("stkShiftDtl_current_stk"))
                Next

            End If

            ' Widths go back on after the columns exist and before the data is bound.
            clsInv.setColWidth(arrWidth, pgrd)
            pgrd.DataSource = dbStkShiftDtl.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Asks dbStkShift to update its data set; an error goes to EL.errLog and is not raised.
    ''' filterStkShift and bUpdateStkShift call it before they read the header list, and
    ''' bCancelStkShift after a void.
    ''' </summary>
    Public Sub reloadStkShift()
        Try
            dbStkShift.updateDataSet()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Finds the header row for a transfer ID in the loaded list. With no match, or on an error, it
    ''' returns a fresh NewRow of the same table: the row has the table's columns but is not added
    ''' to it, so callers always get a row to read, never Nothing.
    ''' </summary>
    Public Function drSelectStkShift(ByVal psStkShiftID As String, ByVal pdv As DataView) As DataRow
        Dim drStkShiftS() As DataRow = Nothing

        Try
            ' Single quotes are doubled, so an ID like A'1 becomes 'A''1' inside the filter
            ' expression.
            drStkShiftS = dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")

            If drStkShiftS.Length > 0 Then
                Return drStkShiftS(0)
            Else
                Return dbStkShift.DataTable.NewRow
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbStkShift.DataTable.NewRow
        End Try
    End Function

    ''' <summary>
    ''' Reloads the header list, then narrows the given view to transfer IDs containing the text.
    ''' Example: "12" gives StkShift_id LIKE '%12%', which matches 0120 and 312. Blank input clears
    ''' the filter and shows every row.
    ''' </summary>
    Public Sub filterStkShift(ByVal psStkShiftID As String, ByVal pdv As DataView)
        Try
            ' Trimming comes before the blank check, so input of only spaces counts as empty and
            ' clears the filter.
            psStkShiftID = psStkShiftID.Trim.Replace("'", "''")
            ' The reload comes before the filter is set.
            reloadStkShift()
            If psStkShiftID = "" Then
                pdv.RowFilter = ""
            Else
                pdv.RowFilter = "StkShift_id LIKE '%" & psStkShiftID & "%'"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the lines of a transfer into dbStkShiftHerb, the working table that the add, remove
    ''' and save methods change, lays out the editable grid for the language and binds it. An empty
    ''' ID is sent to clsSQL.fetchLoadStkShiftDtl as "-". Once the columns exist they are set up
    ''' from bConfirmMode, so the flag is set before this call.
    ''' </summary>
    Public Sub fetchStkShiftDtl(ByVal psStkShiftID As String, ByVal pgrd As DataGridView, ByVal psItemEngName As String)
        Try
            ' dbStkShiftHerb is replaced, so changes held in the previous working table are not
            ' carried over.
            dbStkShiftHerb = New DLL_Connection.clsDB(clsSQL.fetchLoadStkShiftDtl(IIf(psStkShiftID = "", "-", psStkShiftID.Replace("'", "''"))))

            pgrd.DataSource = Nothing

            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "编号", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "stkShiftDtl_herb_name_sc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkShiftDtl_herb_brand_sc", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "库存", "stkShiftDtl_current_stk", 70, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_sc", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "转移", "stkShiftDtl_herb_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_sc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "复核", "stkShiftDtl_confirm_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_sc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "转移后", "stkShiftDtl_Shift_qty", 70, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_sc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "产品批号", "StkShiftDtl_batch_no", 110, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "有效日期", "StkShiftDtl_expiry_date", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_ratio", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_bottle_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_country", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_version", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                Case "en"
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "ID", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' Same naming rule as refreshStkShiftDtl: "lt" shows the _en_lt name, any
                    ' other value the _en_py name.
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "stkShiftDtl_herb_name_en_lt", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    Else
                        clsOther.addColumn(pgrd, "Name", "stkShiftDtl_herb_name_en_py", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Brand", "stkShiftDtl_herb_brand_en", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Stk. Qty.", "stkShiftDtl_current_stk", 70, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_en", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "Transfer Qty.", "stkShiftDtl_herb_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_en", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "Confirm Qty.", "stkShiftDtl_confirm_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_en", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "Transferred Qty.", "stkShiftDtl_Shift_qty", 70, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_en", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "Batch No", "StkShiftDtl_batch_no", 110, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Expiry Date", "StkShiftDtl_expiry_date", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_ratio", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_bottle_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_country", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_version", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                Case Else
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShift_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "stkShiftDtl_herb_name_tc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "stkShiftDtl_herb_brand_tc", 65, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "庫存", "stkShiftDtl_current_stk", 70, 0, False, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_tc", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_current_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "轉移", "stkShiftDtl_herb_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_herb_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "覆核", "stkShiftDtl_confirm_qty", 70, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_confirm_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "轉移後", "stkShiftDtl_Shift_qty", 70, 0, True, True, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_tc", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "stkShiftDtl_Shift_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)


                    clsOther.addColumn(pgrd, "產品批號", "StkShiftDtl_batch_no", 110, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "有效日期", "StkShiftDtl_expiry_date", 100, 0, True, True, 1, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_ratio", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_bottle_id", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_country", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_version", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "StkShiftDtl_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' Only the after-transfer quantity and current stock are rounded, so 3.2 becomes 3.5;
            ' transfer and confirm quantities keep their stored values. A DBNull in either column
            ' fails the conversion to Double, which ends in the catch with the grid left unbound.
            For intCount As Integer = 0 To dbStkShiftHerb.DataView.Count - 1

                dbStkShiftHerb.DataView(intCount).Item("stkShiftDtl_Shift_qty") = dblNumberFormat(dbStkShiftHerb.DataView(intCount).Item("stkShiftDtl_Shift_qty"))
                dbStkShiftHerb.DataView(intCount).Item("stkShiftDtl_current_stk") = dblNumberFormat(dbStkShiftHerb.DataView(intCount).Item("stkShiftDtl_current_stk"))

            Next

            '///Set "轉移", "覆核", "轉移後" Qty. as Edit Mode
            For intColumnCount As Integer = 0 To pgrd.ColumnCount - 1
                With pgrd
                    ' Highlight goes on the columns the user edits: in confirm mode only the
                    ' confirm quantity, otherwise both the transfer and the confirm quantity.
                    If .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_herb_qty" Or .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_confirm_qty" Then
                        If bConfirmMode Then
                            If .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_herb_qty" Then
                            Else
                                .Columns(intColumnCount).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                            End If

                        Else
                            .Columns(intColumnCount).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                        End If
                    End If
                    ' The confirm quantity and its unit column for the language are visible only
                    ' in confirm mode. The unit column is chosen by msLang: "tc" picks _tc, "sc"
                    ' picks _sc, and any other code picks _en. IIf evaluates all three
                    ' comparisons, but only the chosen one decides the result.
                    If .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_confirm_qty" Or IIf(msLang = "tc", .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_confirm_unit_tc", IIf(msLang = "sc", .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_confirm_unit_sc", .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_confirm_unit_en")) Then
                        .Columns(intColumnCount).Visible = bConfirmMode

                    ' In confirm mode the requested transfer quantity is locked, so only the
                    ' confirm quantity can change.
                    ElseIf .Columns(intColumnCount).DataPropertyName = "stkShiftDtl_herb_qty" Then
                        .Columns(intColumnCount).ReadOnly = bConfirmMode
                    End If
                End With
            Next

            ' Bound last, after the rows are rounded and the columns configured.
            pgrd.DataSource = dbStkShiftHerb.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    '===========================================================================
    '   Function:      getDynBarValue
    '   Purpose:       Get DynBarCode Value based on Barcode data and field name
    '   Input:         sDynBarName - Dynamic Barcode Field Name
    '   Returns:       string - Value in Dynamic Bacrocde
    '===========================================================================
    Private Function getDynBarValue(sDynBarName As String) As String
        ' Returns dynBar_val from the first dtBarcode row whose dynBar_name matches; addHerb uses
        ' that value as the index into psInputValue, so it has to convert to a position in that
        ' array. A name with no row makes Select return an empty array and (0) throws, which ends
        ' addHerb in its catch. dtBarcode must already be set, which addHerb does first.
        Return dtBarcode.Select("dynBar_name = '" & sDynBarName & "'")(0).Item("dynBar_val")
    End Function
    ''' <summary>
    ''' Adds pdblAddQty of a herb to the working lines, either typed (psInputValue Nothing) or
    ''' scanned, where psInputValue holds the scanned fields and pdtBarcode says which position
    ''' holds each one. A scan merges into the line with the same herb, batch and expiry; a typed
    ''' add merges into the herb's line with no batch and no expiry; failing that, a new line is
    ''' made. Every line of the herb then gets the same after-transfer quantity.
    ''' </summary>
    Public Sub addHerb(ByVal pdrHerb As DataRow, ByVal pdv As DataView, ByVal pdblAddQty As Double, ByVal pdtBarcode As DataTable, Optional ByVal psInputValue As String() = Nothing, Optional ByVal psBarCode As String = "")
        Dim intCount As Integer
        Try
            ' Stored before any getDynBarValue call below.
            dtBarcode = pdtBarcode
            ' Expiry dates are parsed with the invariant culture, so only the format string from
            ' the barcode map decides how they are read.
            Dim invC As CultureInfo = CultureInfo.InvariantCulture
            If Not pdrHerb Is Nothing Then
                ' The filter is temporary: it only serves to read this herb's remaining quantity
                ' and is cleared again before any row position is used.
                pdv.RowFilter = "herb_id = '" & pdrHerb("herb_id").ToString & "'"
                Dim dblStk As Double = 0

                ' With no line yet, the remaining quantity is current stock over herb weight,
                ' rounded by dblNumberFormat. Otherwise it is read from the first line, since
                ' every line of the herb shares the same after-transfer quantity.
                If pdv.Count = 0 Then
                    dblStk = dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight"))
                Else
                    dblStk = pdv(0).Item("stkShiftDtl_shift_qty")
                End If
                pdv.RowFilter = ""

                ' Refused when less than one whole unit is left: 0, or 0.5, which dblNumberFormat
                ' returns for any fraction under 1. Example: stock 6 at weight 24 gives 0.25,
                ' rounded to 0.5, so the add is refused.
                If dblStk = 0 Or dblStk = 0.5 Then

                    Select Case msLang
                        Case "sc"
                            MsgBox("转移後数量小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Quantity cannot be less than 0", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("轉移後數量小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select

                ElseIf dbStkShiftHerb.DataView.Count > 0 AndAlso pdrHerb("herb_brand_tc").ToString.Trim <> dbStkShiftHerb.DataView(dbStkShiftHerb.DataView.Count - 1).Item("stkShiftDtl_herb_brand_tc").ToString.Trim AndAlso pdrHerb("herb_brand_sc").ToString.Trim <> dbStkShiftHerb.DataView(dbStkShiftHerb.DataView.Count - 1).Item("stkShiftDtl_herb_brand_sc").ToString.Trim AndAlso pdrHerb("herb_brand_en").ToString.Trim <> dbStkShiftHerb.DataView(dbStkShiftHerb.DataView.Count - 1).Item("stkShiftDtl_herb_brand_en").ToString.Trim Then

                    ' Reached when the herb's brand differs from the brand on the last working
                    ' line in all three languages together. A herb with the same tc brand but a
                    ' different en brand passes this check.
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
                ElseIf dbStkShiftHerb.DataTable.Select("herb_id = '" & pdrHerb("herb_id").ToString & "'").Length >= 1 Then
                    ' The herb already has at least one line. A scan looks for its exact batch and
                    ' expiry; a typed add looks for its line with no batch and no expiry.
                    If psInputValue IsNot Nothing Then
                        ' The expiry date is parsed with the format stored in dtBarcode and the
                        ' invariant culture, then rewritten as yyyy/MM/dd, the form kept on lines,
                        ' so like strings are compared. A scan with no expiry field matches no line
                        ' and starts a line of its own.
                        Dim drExistHerb() As DataRow = dbStkShiftHerb.DataTable.Select("stkShiftDtl_batch_no = '" & psInputValue(getDynBarValue("batch_no")).Trim & "' AND stkShiftDtl_expiry_date = '" & If(Not psInputValue(getDynBarValue("expiry_date")) = "", Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd"), "") & "' AND herb_id = '" & pdrHerb("herb_id").ToString & "'")
                        ' A line with this herb, batch and expiry exists, so the loop finds the
                        ' first such row in the view and adds to it; rows whose expiry is null are
                        ' passed over.
                        If drExistHerb.Length >= 1 Then
                            For intRow As Integer = 0 To pdv.Count - 1
                                With pdv(intRow)

                                    If Not IsDBNull(pdv(intRow).Item("stkShiftDtl_expiry_date")) Then
                                        If .Item("herb_id").ToString = pdrHerb("herb_id").ToString And .Item("stkShiftDtl_batch_no").ToString = psInputValue(getDynBarValue("batch_no")).Trim And .Item("stkShiftDtl_expiry_date") = Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd") Then

                                            ' Outside confirm mode the transfer quantity grows
                                            ' with the confirm quantity; in confirm mode only the
                                            ' confirm quantity changes, so the requested amount
                                            ' stays as it was entered.
                                            If Not bConfirmMode Then
                                                .Item("stkShiftDtl_herb_qty") += pdblAddQty
                                                .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                                .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                                .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                                            End If

                                            ' The confirm quantity is raised before the total
                                            ' below is taken, because that total sums it.
                                            .Item("stkShiftDtl_confirm_qty") += pdblAddQty
                                            .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                            .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                            .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                            ' Total confirm quantity over every view row of this
                                            ' herb, the one just raised included. Example: stock
                                            ' 100 at weight 10 is 10 units; lines confirming 3 and
                                            ' 2.5 total 5.5, so each line gets 10 - 5.5 = 4.5. A
                                            ' total of 5.8 gives 4.2, rounded to 4.5, and a total
                                            ' of 12 gives 0, since results at or below zero are
                                            ' set to 0.
                                            Dim dblShiftFromAddQty As Double = 0
                                            For intCount = 0 To pdv.Count - 1
                                                If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                                    dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                                                End If
                                            Next

                                            ' Every line of the herb gets the same figure, which
                                            ' is why the check at the top can read the remaining
                                            ' quantity from the first line.
                                            For intCount = 0 To pdv.Count - 1
                                                If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                                    pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                                                End If
                                            Next

                                            .Item("stkShiftDtl_Shift_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                            .Item("stkShiftDtl_Shift_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                            .Item("stkShiftDtl_Shift_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                            ' The scanned batch, expiry, weight, ratio, bottle ID,
                                            ' country, version and raw barcode overwrite the
                                            ' line's values. Empty expiry, weight or ratio are
                                            ' stored as DBNull; the other fields are stored even
                                            ' when empty.
                                            If Not psInputValue Is Nothing Then

                                                .Item("stkShiftDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                                .Item("stkShiftDtl_expiry_date") = If(Not psInputValue(getDynBarValue("expiry_date")) = "", Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd"), DBNull.Value)
                                                .Item("stkShiftDtl_weight") = If(Not psInputValue(getDynBarValue("weight")) = "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                                .Item("stkShiftDtl_ratio") = If(Not psInputValue(getDynBarValue("ratio")) = "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                                .Item("stkShiftDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                                .Item("stkShiftDtl_country") = psInputValue(getDynBarValue("country"))
                                                .Item("stkShiftDtl_version") = psInputValue(getDynBarValue("version"))
                                                .Item("stkShiftDtl_barcode") = psBarCode
                                            End If
                                            ' Only the first matching row is changed.
                                            Exit For
                                        End If
                                    End If
                                End With
                            Next
                        Else

                            ' No line has this batch and expiry, so a new row is started in the
                            ' view and filled through the view's last position, where the row
                            ' being added sits.
                            pdv.AddNew().BeginEdit()

                            With pdv.Item(pdv.Count - 1)
                                .Item("stkShift_Id") = sStkShiftID
                                .Item("herb_id") = pdrHerb("herb_id").ToString
                                .Item("stkShiftDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                                .Item("stkShiftDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                                .Item("stkShiftDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                                .Item("stkShiftDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                                .Item("stkShiftDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                                .Item("stkShiftDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                                .Item("stkShiftDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString
                                ' Quantities are written as text with one decimal, so 2 becomes
                                ' "2.0"; both the transfer and the confirm quantity start at the
                                ' added amount.
                                .Item("stkShiftDtl_herb_qty") = Format(pdblAddQty, "0.0")
                                .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                                .Item("stkShiftDtl_confirm_qty") = Format(pdblAddQty, "0.0")
                                .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                ' Current stock is kept in stock units: stock over herb weight,
                                ' rounded by dblNumberFormat. For example 90 over 20 is 4.5, and
                                ' 95 over 20 (4.75) also becomes 4.5.
                                .Item("stkShiftDtl_current_stk") = dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight"))
                                .Item("stkShiftDtl_current_stk_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_current_stk_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_current_stk_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                ' The new row is already in the view and its confirm quantity is
                                ' set above, so it counts in this total.
                                Dim dblShiftFromAddQty As Double = 0
                                For intCount = 0 To pdv.Count - 1
                                    If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                        dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                                    End If
                                Next

                                For intCount = 0 To pdv.Count - 1
                                    If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                        pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                                    End If
                                Next

                                .Item("stkShiftDtl_Shift_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_Shift_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_Shift_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                If Not psInputValue Is Nothing Then

                                    .Item("stkShiftDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                    .Item("stkShiftDtl_expiry_date") = If(Not psInputValue(getDynBarValue("expiry_date")) = "", Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd"), DBNull.Value)
                                    .Item("stkShiftDtl_weight") = If(Not psInputValue(getDynBarValue("weight")) = "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                    .Item("stkShiftDtl_ratio") = If(Not psInputValue(getDynBarValue("ratio")) = "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                    .Item("stkShiftDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                    .Item("stkShiftDtl_country") = psInputValue(getDynBarValue("country"))
                                    .Item("stkShiftDtl_version") = psInputValue(getDynBarValue("version"))
                                    .Item("stkShiftDtl_barcode") = psBarCode

                                End If

                            End With

                            ' Calling AddNew again ends the edit of the filled row so it stays in
                            ' the table, and CancelEdit then discards the second, empty row.
                            pdv.AddNew().CancelEdit()
                        End If
                    Else
                        ' Typed add for a herb that already has lines: count its lines with no
                        ' batch and no expiry, since only such a line takes a typed quantity.
                        Dim intRowCount As Integer = 0
                        For intCount = 0 To pdv.Count - 1
                            If pdv(intCount).Item("stkShiftDtl_batch_no").ToString = "" And pdv(intCount).Item("stkShiftDtl_expiry_date").ToString = "" And pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                intRowCount += 1
                            End If
                        Next

                        ' At least one blank line exists, so the quantity goes to the first one;
                        ' lines of the same herb that carry batch or expiry data stay as they are.
                        If intRowCount >= 1 Then
                            For intRow As Integer = 0 To pdv.Count - 1
                                With pdv(intRow)
                                    If .Item("herb_id").ToString = pdrHerb("herb_id").ToString And pdv(intRow).Item("stkShiftDtl_batch_no").ToString = "" And pdv(intRow).Item("stkShiftDtl_expiry_date").ToString = "" Then

                                        If Not bConfirmMode Then
                                            .Item("stkShiftDtl_herb_qty") += pdblAddQty
                                            .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                            .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                            .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                                        End If

                                        .Item("stkShiftDtl_confirm_qty") += pdblAddQty
                                        .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                        .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                        .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                        Dim dblShiftFromAddQty As Double = 0
                                        For intCount = 0 To pdv.Count - 1
                                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                                dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                                            End If
                                        Next

                                        For intCount = 0 To pdv.Count - 1
                                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                                pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                                            End If
                                        Next

                                        .Item("stkShiftDtl_Shift_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                        .Item("stkShiftDtl_Shift_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                        .Item("stkShiftDtl_Shift_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                        If Not psInputValue Is Nothing Then
                                            .Item("stkShiftDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                            .Item("stkShiftDtl_expiry_date") = If(Not psInputValue(getDynBarValue("expiry_date")) = "", Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd"), DBNull.Value)
                                            .Item("stkShiftDtl_weight") = If(Not psInputValue(getDynBarValue("weight")) = "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                            .Item("stkShiftDtl_ratio") = If(Not psInputValue(getDynBarValue("ratio")) = "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                            .Item("stkShiftDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                            .Item("stkShiftDtl_country") = psInputValue(getDynBarValue("country"))
                                            .Item("stkShiftDtl_version") = psInputValue(getDynBarValue("version"))
                                            .Item("stkShiftDtl_barcode") = psBarCode
                                        End If
                                        Exit For
                                    End If
                                End With
                            Next
                        Else
                            ' Every line of this herb carries a batch or an expiry, so a separate
                            ' blank line is added for the typed quantity.
                            pdv.AddNew().BeginEdit()

                            With pdv.Item(pdv.Count - 1)
                                .Item("stkShift_Id") = sStkShiftID
                                .Item("herb_id") = pdrHerb("herb_id").ToString
                                .Item("stkShiftDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                                .Item("stkShiftDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                                .Item("stkShiftDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                                .Item("stkShiftDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                                .Item("stkShiftDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                                .Item("stkShiftDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                                .Item("stkShiftDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString
                                .Item("stkShiftDtl_herb_qty") = Format(pdblAddQty, "0.0")
                                .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                                .Item("stkShiftDtl_confirm_qty") = Format(pdblAddQty, "0.0")
                                .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                .Item("stkShiftDtl_current_stk") = dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight"))
                                .Item("stkShiftDtl_current_stk_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_current_stk_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_current_stk_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                Dim dblShiftFromAddQty As Double = 0
                                For intCount = 0 To pdv.Count - 1
                                    If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                        dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                                    End If
                                Next

                                For intCount = 0 To pdv.Count - 1
                                    If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                        pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                                    End If
                                Next

                                .Item("stkShiftDtl_Shift_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                .Item("stkShiftDtl_Shift_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                .Item("stkShiftDtl_Shift_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                If Not psInputValue Is Nothing Then

                                    .Item("stkShiftDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                                    .Item("stkShiftDtl_expiry_date") = If(Not psInputValue(getDynBarValue("expiry_date")) = "", Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd"), DBNull.Value)
                                    .Item("stkShiftDtl_weight") = If(Not psInputValue(getDynBarValue("weight")) = "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                                    .Item("stkShiftDtl_ratio") = If(Not psInputValue(getDynBarValue("ratio")) = "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                                    .Item("stkShiftDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                                    .Item("stkShiftDtl_country") = psInputValue(getDynBarValue("country"))
                                    .Item("stkShiftDtl_version") = psInputValue(getDynBarValue("version"))
                                    .Item("stkShiftDtl_barcode") = psBarCode

                                End If

                            End With

                            ' As above, the second AddNew keeps the filled row and its CancelEdit
                            ' drops the spare one.
                            pdv.AddNew().CancelEdit()

                        End If
                    End If
                Else

                    ' First line for this herb: a new row is built the same way, with the scanned
                    ' fields filled only when psInputValue is given.
                    pdv.AddNew().BeginEdit()

                    With pdv.Item(pdv.Count - 1)
                        .Item("stkShift_Id") = sStkShiftID
                        .Item("herb_id") = pdrHerb("herb_id").ToString
                        .Item("stkShiftDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                        .Item("stkShiftDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                        .Item("stkShiftDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                        .Item("stkShiftDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                        .Item("stkShiftDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                        .Item("stkShiftDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                        .Item("stkShiftDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString
                        .Item("stkShiftDtl_herb_qty") = Format(pdblAddQty, "0.0")
                        .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                        .Item("stkShiftDtl_confirm_qty") = Format(pdblAddQty, "0.0")
                        .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                        .Item("stkShiftDtl_current_stk") = dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight"))
                        .Item("stkShiftDtl_current_stk_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_current_stk_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_current_stk_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                        Dim dblShiftFromAddQty As Double = 0
                        For intCount = 0 To pdv.Count - 1
                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                            End If
                        Next

                        For intCount = 0 To pdv.Count - 1
                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                            End If
                        Next

                        .Item("stkShiftDtl_Shift_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_Shift_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_Shift_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                        If Not psInputValue Is Nothing Then

                            .Item("stkShiftDtl_batch_no") = psInputValue(getDynBarValue("batch_no"))
                            .Item("stkShiftDtl_expiry_date") = If(Not psInputValue(getDynBarValue("expiry_date")) = "", Date.ParseExact(psInputValue(getDynBarValue("expiry_date")), getDynBarValue("expiry_date_format"), invC).ToString("yyyy/MM/dd"), DBNull.Value)
                            .Item("stkShiftDtl_weight") = If(Not psInputValue(getDynBarValue("weight")) = "", psInputValue(getDynBarValue("weight")), DBNull.Value)
                            .Item("stkShiftDtl_ratio") = If(Not psInputValue(getDynBarValue("ratio")) = "", psInputValue(getDynBarValue("ratio")), DBNull.Value)
                            .Item("stkShiftDtl_bottle_id") = psInputValue(getDynBarValue("bottle_id"))
                            .Item("stkShiftDtl_country") = psInputValue(getDynBarValue("country"))
                            .Item("stkShiftDtl_version") = psInputValue(getDynBarValue("version"))
                            .Item("stkShiftDtl_barcode") = psBarCode

                        End If

                    End With

                    pdv.AddNew().CancelEdit()

                End If
            Else
                ' pdrHerb is Nothing, meaning the herb was not found. The tc text comes from Case
                ' Else.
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

            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Adds one stock unit of a herb typed without barcode data, with the same remaining-stock
    ''' refusal as the other overload but no brand check. The unit goes to the herb's line with no
    ''' batch and no expiry, or to a new such line. Returns True only when a new line is created; an
    ''' increment of an existing line, a refusal, a missing herb or an error all return False.
    ''' </summary>
    Public Function addHerb(ByVal pdrHerb As DataRow, ByVal pdv As DataView) As Boolean
        Dim intCount As Integer
        Try

            If Not pdrHerb Is Nothing Then
                ' Temporary filter to read the herb's remaining quantity; it is cleared before any
                ' row position is used.
                pdv.RowFilter = "herb_id = '" & pdrHerb("herb_id").ToString & "'"
                Dim dblStk As Double = 0

                If pdv.Count = 0 Then
                    dblStk = dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight"))
                Else
                    dblStk = pdv(0).Item("stkShiftDtl_shift_qty")
                End If
                pdv.RowFilter = ""

                ' Same refusal as the other overload: 0 or 0.5 means less than one whole unit is
                ' left.
                If dblStk = 0 Or dblStk = 0.5 Then
                    Select Case msLang
                        Case "sc"
                            MsgBox("转移後数量小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Quantity cannot be less than 0", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("轉移後數量小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False

                ElseIf dbStkShiftHerb.DataTable.Select("herb_id = '" & pdrHerb("herb_id").ToString & "' AND (stkShiftDtl_batch_no is null OR stkShiftDtl_batch_no = '') AND (stkShiftDtl_expiry_date is null OR stkShiftDtl_expiry_date = '')").Length < 1 Then
                    ' No line of this herb lacks both batch and expiry (null or empty), so a new
                    ' one is created holding 1.0 as both transfer and confirm quantity, in confirm
                    ' mode as well.
                    pdv.AddNew().BeginEdit()

                    With pdv.Item(pdv.Count - 1)
                        .Item("stkShift_id") = sStkShiftID
                        .Item("herb_id") = pdrHerb("herb_id").ToString
                        .Item("stkShiftDtl_herb_name_tc") = pdrHerb("herb_name_tc").ToString
                        .Item("stkShiftDtl_herb_name_sc") = pdrHerb("herb_name_sc").ToString
                        .Item("stkShiftDtl_herb_name_en_lt") = pdrHerb("herb_name_en_lt").ToString
                        .Item("stkShiftDtl_herb_name_en_py") = pdrHerb("herb_name_en_py").ToString
                        .Item("stkShiftDtl_herb_brand_tc") = pdrHerb("herb_brand_tc").ToString
                        .Item("stkShiftDtl_herb_brand_sc") = pdrHerb("herb_brand_sc").ToString
                        .Item("stkShiftDtl_herb_brand_en") = pdrHerb("herb_brand_en").ToString

                        .Item("stkShiftDtl_current_stk") = dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight"))
                        .Item("stkShiftDtl_current_stk_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_current_stk_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_current_stk_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                        .Item("stkShiftDtl_herb_qty") = Format(1, "0.0")
                        .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                        .Item("stkShiftDtl_confirm_qty") = Format(1, "0.0")
                        .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                        ' The total includes the new row's 1.0. Example: stock 50 at weight 10
                        ' with another line confirming 2 gives 5 - 3 = 2 on every line of the
                        ' herb.
                        Dim dblShiftFromAddQty As Double = 0
                        For intCount = 0 To pdv.Count - 1
                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                            End If
                        Next

                        For intCount = 0 To pdv.Count - 1
                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                            End If
                        Next

                        .Item("stkShiftDtl_Shift_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                        .Item("stkShiftDtl_Shift_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                        .Item("stkShiftDtl_Shift_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                    End With

                    pdv.AddNew().CancelEdit()
                    ' The second AddNew keeps the filled row and its CancelEdit discards the empty
                    ' one, as in the other overload.
                    Return True

                Else
                    ' A blank line exists, so the first view row of this herb with null or empty
                    ' batch and expiry gets one more unit.
                    For intRow As Integer = 0 To pdv.Count - 1
                        With pdv(intRow)
                            If .Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                If IsDBNull(.Item("stkShiftDtl_batch_no")) OrElse .Item("stkShiftDtl_batch_no") = "" Then
                                    If IsDBNull(.Item("stkShiftDtl_expiry_date")) OrElse .Item("stkShiftDtl_expiry_date") = "" Then
                                        ' In confirm mode only the confirm quantity grows.
                                        If Not bConfirmMode Then
                                            .Item("stkShiftDtl_herb_qty") += 1
                                            .Item("stkShiftDtl_herb_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                            .Item("stkShiftDtl_herb_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                            .Item("stkShiftDtl_herb_unit_en") = pdrHerb("herb_stk_unit_en").ToString
                                        End If
                                        .Item("stkShiftDtl_confirm_qty") += 1
                                        .Item("stkShiftDtl_confirm_unit_tc") = pdrHerb("herb_stk_unit_tc").ToString
                                        .Item("stkShiftDtl_confirm_unit_sc") = pdrHerb("herb_stk_unit_sc").ToString
                                        .Item("stkShiftDtl_confirm_unit_en") = pdrHerb("herb_stk_unit_en").ToString

                                        Dim dblShiftFromAddQty As Double = 0
                                        For intCount = 0 To pdv.Count - 1
                                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                                dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                                            End If
                                        Next

                                        For intCount = 0 To pdv.Count - 1
                                            If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                                                pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                                            End If
                                        Next
                                        ' Stops after the first blank line, then goes on to the
                                        ' Return False at the end.
                                        Exit For
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If
            Else

                Select Case msLang
                    Case "tc"
                        MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("找不到药物", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Item cannnot be found", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("找不到藥物", MsgBoxStyle.Exclamation, "提示")
                End Select

            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
        ' Reached after an increment, a missing herb or an error, so each of those returns False.
        Return False
    End Function

    ''' <summary>
    ''' Removes the line at piRowIndex and gives every line of the same herb a new after-transfer
    ''' quantity: stock over weight minus the confirm total of the herb's other lines. piRowIndex is
    ''' a position in pdv for the total and in dbStkShiftHerb.DataView for the delete, so both views
    ''' must list the rows in the same order. In confirm mode only rows added since loading
    ''' (RowState Added) may be removed.
    ''' </summary>
    Public Sub removeHerb(ByVal pdrHerb As DataRow, ByVal pdv As DataView, ByVal piRowIndex As Integer)
        Try
            If Not bConfirmMode Then
                Dim dblShiftFromAddQty As Double = 0
                For intCount As Integer = 0 To pdv.Count - 1
                    If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                        ' The row being removed is left out of the total, so its quantity goes
                        ' back to the remaining stock. Example: 10 units, lines confirming 4 and
                        ' 3; removing the 3 line gives 10 - 4 = 6.
                        If intCount <> piRowIndex Then
                            dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                        End If
                    End If
                Next

                For intCount As Integer = 0 To pdv.Count - 1
                    If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                        pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                    End If
                Next
                ' The delete comes after the recalculation, so the loops above read the row
                ' positions as they were before the removal.
                dbStkShiftHerb.DataView.Delete(piRowIndex)
            Else
                ' A line loaded from storage has a RowState other than Added and is kept, with a
                ' message.
                If dbStkShiftHerb.DataView(piRowIndex).Row.RowState <> DataRowState.Added Then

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

                Else

                    ' Same recalculation and delete as outside confirm mode.
                    Dim dblShiftFromAddQty As Double = 0
                    For intCount As Integer = 0 To pdv.Count - 1
                        If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                            If intCount <> piRowIndex Then
                                dblShiftFromAddQty += pdv(intCount).Item("stkShiftDtl_confirm_qty")
                            End If
                        End If
                    Next

                    For intCount As Integer = 0 To pdv.Count - 1
                        If pdv(intCount).Item("herb_id").ToString = pdrHerb("herb_id").ToString Then
                            pdv(intCount).Item("stkShiftDtl_Shift_qty") = IIf(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty <= 0, 0, dblNumberFormat(pdrHerb("currentStk_herb_stk") / pdrHerb("herb_weight") - dblShiftFromAddQty))
                        End If
                    Next
                    dbStkShiftHerb.DataView.Delete(piRowIndex)
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the ID and remark of a loaded transfer into the two text boxes; with no match both
    ''' boxes keep their text.
    ''' </summary>
    Public Sub fetchStkShiftInfo(ByVal psStkShiftID As String, ByVal ptxtStkShiftID As TextBox, ByVal ptxtRemark As TextBox)
        Dim drStkShiftS() As DataRow = Nothing
        Try
            drStkShiftS = dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")

            ' The first matching header row supplies both values.
            If drStkShiftS.Length > 0 Then
                ptxtStkShiftID.Text = drStkShiftS(0).Item("stkShift_id").ToString
                ptxtRemark.Text = drStkShiftS(0).Item("stkShift_remark").ToString

            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new transfer: checks the input, picks its ID, then, in one transaction on
    ''' dbStkShiftHerb, inserts the header and each working line. Returns True only after the commit
    ''' succeeds. Any failed insert shows a message and returns False without reaching the commit,
    ''' and an exception goes to EL.errLog and the function ends with its default False.
    ''' </summary>
    Public Function bInsertStkShift(ByVal ptxtID As TextBox, ByVal psRemark As String, ByVal psStatus As String, ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As Boolean
        Dim drSource As DataRow

        Dim sID As String = ""

        Try
            If bValidation(ptxtID, dbStkShiftHerb.DataView) = False Then Return False

            ' A read-only ID box means the ID is generated; otherwise the typed text, trimmed, is
            ' used, and bValidation has already checked that it is not blank and not already in
            ' use.
            If ptxtID.ReadOnly Then
                sID = generateStkShiftID()
            Else
                sID = ptxtID.Text.Trim
            End If

            ' Begun only after validation and the ID choice, so a refused save opens no
            ' transaction.
            dbStkShiftHerb.beginTransaction(True, "")

            ' The header carries the staff identity passed in plus the sLocation and sLocationID
            ' properties, so those are set first. Each value has its single quotes doubled before
            ' clsSQL builds the statement.
            If dbStkShiftHerb.bExNonQuery(clsSQL.insertStkShift(sID.Replace("'", "''"), psStaff_id.Replace("'", "''"), psStaff.Replace("'", "''"), psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), sLocation.Replace("'", "''"), sLocationID.Replace("'", "''"), psRemark.Replace("'", "''"), psStatus.Replace("'", "''")), True, "", "tcma") Then
                ' Each row of the working table becomes a detail line under sID, not under the
                ' StkShiftID property.
                For Each drSource In dbStkShiftHerb.DataTable.Rows
                    If Not dbStkShiftHerb.bExNonQuery(clsSQL.insertStkShiftDtl(sID.Replace("'", "''"), drSource, psStaff.Replace("'", "''")), True, "", "tcma") Then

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
                        ' Returning here skips bCommitTransaction.
                        Return False
                    End If
                Next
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

            ' Only a successful commit returns True.
            If dbStkShiftHerb.bCommitTransaction(True) Then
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
    ''' Saves changes to an existing transfer. After validation and a fresh read of the header list,
    ''' it refuses a transfer whose status is already 8. Then, in one transaction, it updates the
    ''' header and inserts, updates or deletes each working line by its row state. Returns True only
    ''' after the commit; each failure shows a message and returns False, and an exception ends with
    ''' the default False.
    ''' </summary>
    Public Function bUpdateStkShift(ByVal psStkShiftID As String, ByVal psRemark As String, ByVal psStatus As String, ByVal psStaff_id As String, ByVal psStaff As String, ByVal psStaff_tc As String, ByVal psStaff_sc As String, ByVal psStaff_en As String) As Boolean
        Dim drSource As DataRow

        Dim sStaff_id As String = ""
        Dim sStaff_tc As String = ""
        Dim sStaff_sc As String = ""
        Dim sStaff_en As String = ""
        Dim sStaffDt As String = ""

        Try
            ' Nothing is passed for the ID box, so only the line checks apply.
            If bValidation(Nothing, dbStkShiftHerb.DataView) = False Then Return False

            ' Reloaded so the status check below sees the stored status, not the list's earlier
            ' copy.
            reloadStkShift()
            'To check whether the Stock Shift has confirmed status
            If dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "' AND invStatus_id = '8'").Length > 0 Then

                ' A language code other than tc, sc or en gets no message here but is still
                ' refused.
                Select Case msLang
                    Case "tc"
                        MsgBox("此轉移已經覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("此转移已经覆核完成, 不可修改", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Stock transfer has completed and cannot be edited", MsgBoxStyle.Exclamation, "Information")
                End Select
                Return False
            End If

            'If confirmed, get staff ID
            'If Not confirmed, get user who modified
            If psStatus = "8" AndAlso dbStkShift.DataTable.Select("stkShift_id =  '" & psStkShiftID.Replace("'", "''") & "'").Length > 0 Then
                ' The update confirms the transfer (status 8). The creator's ID and names are
                ' taken from the stored transfer, so confirming keeps the original creator. sStaffDt
                ' here carries the stored transfer date in yyyy/MM/dd HH:mm:ss form.
                sStaff_id = dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")(0).Item("stkShift_staff_id").ToString.Trim
                sStaff_tc = dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")(0).Item("stkShift_staff_name_tc").ToString.Trim
                sStaff_sc = dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")(0).Item("stkShift_staff_name_sc").ToString.Trim
                sStaff_en = dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")(0).Item("stkShift_staff_name_en").ToString.Trim
                sStaffDt = CDate(dbStkShift.DataTable.Select("stkShift_id = '" & psStkShiftID.Replace("'", "''") & "'")(0).Item("stkShift_dt")).ToString("yyyy/MM/dd HH:mm:ss")
            Else
                ' For any status other than 8, or a transfer missing from the list, the caller
                ' becomes the recorded staff and sStaffDt stays empty.
                sStaff_id = psStaff_id
                sStaff_tc = psStaff_tc
                sStaff_sc = psStaff_sc
                sStaff_en = psStaff_en
                sStaffDt = ""
            End If

            ' The transaction starts only after every check has passed.
            dbStkShiftHerb.beginTransaction(True, "")

            ' The header gets both identities: sStaff_* (kept from the creator when confirming)
            ' and psStaff_* (the caller), with sStaffDt empty unless the update confirms.
            If dbStkShiftHerb.bExNonQuery(clsSQL.updateStkShift(psStkShiftID.Replace("'", "''"), sStaff_id.Replace("'", "''"), psStaff.Replace("'", "''"), sStaff_tc.Replace("'", "''"), sStaff_sc.Replace("'", "''"), sStaff_en.Replace("'", "''"), psStaff_tc.Replace("'", "''"), psStaff_sc.Replace("'", "''"), psStaff_en.Replace("'", "''"), sStaffDt.Replace("'", "''"), sLocation.Replace("'", "''"), sLocationID.Replace("'", "''"), psRemark.Replace("'", "''"), psStatus.Replace("'", "''")), True, "", "tcma") Then
                For Each drSource In dbStkShiftHerb.DataTable.Rows
                    ' Each line is handled by its RowState, so the pending change on the row
                    ' decides which statement runs.
                    Select Case drSource.RowState
                        ' Added lines are inserted under psStkShiftID.
                        Case DataRowState.Added
                            If Not dbStkShiftHerb.bExNonQuery(clsSQL.insertStkShiftDtl(psStkShiftID.Replace("'", "''"), drSource, psStaff.Replace("'", "''")), True, "", "tcma") Then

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
                            If Not dbStkShiftHerb.bExNonQuery(clsSQL.updateStkShiftDtl(drSource, psStaff.Replace("'", "''")), True, "", "tcma") Then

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

                        ' A deleted row's current values cannot be read, so RejectChanges brings
                        ' them back for clsSQL.deleteStkShiftDtl, and Delete marks the row deleted
                        ' again whether the statement fails or succeeds.
                        Case DataRowState.Deleted
                            drSource.RejectChanges()
                            If Not dbStkShiftHerb.bExNonQuery(clsSQL.deleteStkShiftDtl(drSource), True, "", "tcma") Then
                                drSource.Delete()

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
                            drSource.Delete()

                        ' Unchanged rows also go through updateStkShiftDtl, so every line is
                        ' rewritten on each update.
                        Case Else
                            If Not dbStkShiftHerb.bExNonQuery(clsSQL.updateStkShiftDtl(drSource, psStaff.Replace("'", "''")), True, "", "tcma") Then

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

            If dbStkShiftHerb.bCommitTransaction(True) Then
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

    '=========================================================
    '    Void StkShift
    '#3.9 Void Stock Shift Module
    '=========================================================
    Public Sub bCancelStkShift(ByVal psStkShiftID As String, ByVal psStaff As String)
        ' Voids a transfer with one statement run on dbStkShift, outside any transaction begun
        ' here, then reloads the header list so the change shows. Success and failure are reported
        ' only by message; the caller gets no result.
        Try
            If dbStkShift.bExNonQuery(clsSQL.cancelStkShift(psStkShiftID.Replace("'", "''"), psStaff.Replace("'", "''")), True, "", "tcma") Then

                Select Case msLang
                    Case "tc"
                        MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Selected item is voided", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("取消完成", MsgBoxStyle.Exclamation, "提示")
                End Select

                ' Reload happens only after a successful void.
                reloadStkShift()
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

#End Region

#Region "Stock In from Stock Shift"
    ''' <summary>
    ''' Builds a stock-in from the loaded transfer: each working line with a confirm quantity above
    ''' zero becomes a stock-in line whose expected quantity is the confirmed amount, and
    ''' clsStkIn.bInsertStkIn saves it with status "2". A failed save shows a message; nothing is
    ''' returned to the caller.
    ''' </summary>
    Public Sub bInsertStkIn(ByVal psStaff_id As String, ByVal psStaff As String, ByVal psLocationName As String)
        ' A fresh clsStkIn with this class's language and guard; its other constructor values are
        ' fixed here.
        Dim clsStkIn As New clsStkIn(msLang, miGuard, "lt", False, "0.0\0")
        Dim dv As DataView = Nothing
        Dim txtID As TextBox = New TextBox
        Try
            Dim sID As String = ""
            ' Set before dvStkInHerb is read; a Nothing view skips the whole copy and save.
            clsStkIn.POInsertMode = True
            dv = clsStkIn.dvStkInHerb()
            If Not dv Is Nothing Then
                For intRow As Integer = 0 To dbStkShiftHerb.DataView.Count - 1
                    With dbStkShiftHerb.DataView(intRow)
                        ' The confirm quantity is compared with 0 after ToString, so VB converts
                        ' the text back to a number; lines confirming 0 are left out.
                        If .Item("stkShiftDtl_confirm_qty").ToString > 0 Then
                            dv.AddNew().BeginEdit()
                            dv.Item(dv.Count - 1).Item("herb_id") = .Item("herb_id").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_name_tc") = .Item("stkShiftDtl_herb_name_tc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_name_sc") = .Item("stkShiftDtl_herb_name_sc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_name_en_lt") = .Item("stkShiftDtl_herb_name_en_lt").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_name_en_py") = .Item("stkShiftDtl_herb_name_en_py").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_brand_tc") = .Item("stkShiftDtl_herb_brand_tc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_brand_sc") = .Item("stkShiftDtl_herb_brand_sc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_brand_en") = .Item("stkShiftDtl_herb_brand_en").ToString
                            ' The confirmed amount becomes the stock-in's expected quantity, while
                            ' its own transfer and confirm quantities below start at "0".
                            dv.Item(dv.Count - 1).Item("stkInDtl_po_qty") = .Item("stkShiftDtl_confirm_qty").ToString
                            ' Every unit set on the stock-in line is taken from the transfer unit
                            ' columns.
                            dv.Item(dv.Count - 1).Item("stkInDtl_po_unit_tc") = .Item("stkShiftDtl_herb_unit_tc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_po_unit_sc") = .Item("stkShiftDtl_herb_unit_sc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_po_unit_en") = .Item("stkShiftDtl_herb_unit_en").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_qty") = "0"
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_unit_tc") = .Item("stkShiftDtl_herb_unit_tc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_unit_sc") = .Item("stkShiftDtl_herb_unit_sc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_herb_unit_en") = .Item("stkShiftDtl_herb_unit_en").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_confirm_qty") = "0"
                            dv.Item(dv.Count - 1).Item("stkInDtl_confirm_unit_tc") = .Item("stkShiftDtl_herb_unit_tc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_confirm_unit_sc") = .Item("stkShiftDtl_herb_unit_sc").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_confirm_unit_en") = .Item("stkShiftDtl_herb_unit_en").ToString

                            dv.Item(dv.Count - 1).Item("stkInDtl_current_stk") = .Item("stkShiftDtl_current_stk").ToString
                            ' Expiry, weight and ratio are copied as values, DBNull included; the
                            ' other scanned fields are copied as text.
                            dv.Item(dv.Count - 1).Item("stkInDtl_expiry_date") = .Item("stkShiftDtl_expiry_date")
                            dv.Item(dv.Count - 1).Item("stkInDtl_batch_no") = .Item("stkShiftDtl_batch_no").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_weight") = .Item("stkShiftDtl_weight")
                            dv.Item(dv.Count - 1).Item("stkInDtl_ratio") = .Item("stkShiftDtl_ratio")
                            dv.Item(dv.Count - 1).Item("stkInDtl_bottle_id") = .Item("stkShiftDtl_bottle_id").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_country") = .Item("stkShiftDtl_country").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_version") = .Item("stkShiftDtl_version").ToString
                            dv.Item(dv.Count - 1).Item("stkInDtl_barCode") = .Item("stkShiftDtl_barCode").ToString
                            ' As in addHerb, the second AddNew ends the filled row and CancelEdit
                            ' removes the spare one.
                            dv.AddNew().CancelEdit()
                        End If
                        ' sID is the transfer ID on the first line seen, whatever its quantity,
                        ' and serves only to look up the creator's names.
                        If String.IsNullOrEmpty(sID) Then
                            sID = .Item("stkShift_id").ToString.Trim
                        End If
                    End With
                Next

                ' A read-only ID box is passed to clsStkIn.bInsertStkIn in place of a typed
                ' stock-in ID.
                txtID.ReadOnly = True

                Dim sStaff_tc As String = ""
                Dim sStaff_sc As String = ""
                Dim sStaff_en As String = ""

                ' The creator's names come from the loaded header list; if the transfer is not in
                ' it they stay empty strings.
                If dbStkShift.DataTable.Select("stkShift_id =  '" & sID.Replace("'", "''") & "'").Length > 0 Then
                    sStaff_tc = dbStkShift.DataTable.Select("stkShift_id = '" & sID.Replace("'", "''") & "'")(0).Item("stkShift_staff_name_tc").ToString.Trim
                    sStaff_sc = dbStkShift.DataTable.Select("stkShift_id = '" & sID.Replace("'", "''") & "'")(0).Item("stkShift_staff_name_sc").ToString.Trim
                    sStaff_en = dbStkShift.DataTable.Select("stkShift_id = '" & sID.Replace("'", "''") & "'")(0).Item("stkShift_staff_name_en").ToString.Trim
                End If

                ' The StkShiftID property, not sID, is passed as the transfer reference, along
                ' with sLocationID.
                If Not clsStkIn.bInsertStkIn(txtID, sStkShiftID, "", "2", psStaff_id, psStaff, sStaff_tc, sStaff_sc, sStaff_en, True, psLocationName, sLocationID) Then

                    Select Case msLang
                        Case "tc"
                            MsgBox("儲存入庫失敗", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("储存入库失败", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Save failed", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("儲存入庫失敗", MsgBoxStyle.Exclamation, "提示")
                    End Select
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region

#Region "Validation and Generate StkShiftID"
    ''' <summary>
    ''' Checks input before a save. With a text box, an editable ID must be non-blank and pass
    ''' clsInv.bIDExist, where a False result counts as a duplicate ID. Outside temp-save mode the
    ''' lines must also pass: at least one line, no negative after-transfer quantity and, outside
    ''' confirm mode, no zero transfer quantity. The first failure shows one message and returns
    ''' False; an exception also returns False.
    ''' </summary>
    Private Function bValidation(ByVal ptxtID As TextBox, ByVal pdv As DataView) As Boolean
        ' This local clsInv hides the field of the same name for the rest of the method.
        Dim clsInv As New clsInv(msLang, miGuard)
        Try
            If Not ptxtID Is Nothing Then
                ' A read-only box means the ID will be generated, so both ID checks are skipped.
                If ptxtID.ReadOnly = False And ptxtID.Text.Trim = "" Then

                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入轉移編號", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入转移编号", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please enter the Stock Transfer ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入轉移編號", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False

                ElseIf ptxtID.ReadOnly = False AndAlso clsInv.bIDExist("stkShift", ptxtID.Text.Trim) = False Then

                    Select Case msLang
                        Case "tc"
                            MsgBox("轉移編號重複", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("转移编号重复", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated Stock Transfer ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("轉移編號重複", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False

                End If
            End If

            ' Temp-save mode skips every line check below.
            If Not bTempSaveMode Then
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

                End If

                ' Checks every line, stopping at the first negative after-transfer quantity.
                For intRow As Integer = 0 To pdv.Count - 1
                    If pdv(intRow).Item("stkShiftDtl_Shift_qty") < 0 Then

                        Select Case msLang
                            Case "tc"
                                MsgBox("轉移後數量不可小於零", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("转移後数量不可小於零", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Quantity cannot be less than zero", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("轉移後數量不可小於零", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    End If
                Next

                ' In confirm mode the transfer quantity is locked, so a zero there is accepted.
                If Not ConfirmMode Then
                    For intRow As Integer = 0 To pdv.Count - 1
                        ' The transfer quantity goes through ToString and CDbl, so "0.0" counts as
                        ' zero, and an empty value makes CDbl throw, which lands in the catch and
                        ' returns False.
                        If CDbl(pdv(intRow).Item("stkShiftDtl_herb_qty").ToString) = 0 Then

                            Select Case msLang
                                Case "tc"
                                    MsgBox("轉移量不可等於零", MsgBoxStyle.Exclamation, "提示")
                                Case "sc"
                                    MsgBox("转移量不可等於零", MsgBoxStyle.Exclamation, "提示")
                                Case "en"
                                    MsgBox("Quantity cannot equal to zero", MsgBoxStyle.Exclamation, "Information")
                                Case Else
                                    MsgBox("轉移量不可等於零", MsgBoxStyle.Exclamation, "提示")
                            End Select
                            Return False
                        End If
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks a new clsDB for a primary key and, while bHasPrimaryKey reports it already present in
    ''' stock_shift, asks again, up to 50 more times. After the 50th retry the last key is returned
    ''' whether or not it is present.
    ''' </summary>
    Private Function generateStkShiftID() As String
        Dim db As New DLL_Connection.clsDB
        Dim sID As String = ""
        Dim intCount As Integer = 0
        Try
            sID = db.sGetPrimaryKey("stkShift_id", "")

            ' Each pass checks the key first and then the counter. Example: if the first three
            ' keys are present and the fourth is not, the loop runs three times and the fourth key
            ' is returned.
            While db.bHasPrimaryKey("stock_shift", "stkShift_id", sID) = True And intCount < 50
                sID = db.sGetPrimaryKey("stkShift_id", "")
                intCount += 1
            End While

            Return sID
        Catch ex As Exception
            ' An exception goes on to bInsertStkShift, which logs it and saves nothing.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rounds a quantity to a whole or half unit: a whole number comes back unchanged, anything
    ''' else becomes its whole part plus 0.5. Examples: 7 gives 7, both 7.2 and 7.9 give 7.5, 0.25
    ''' gives 0.5, and -1.3 gives -0.5 because Fix truncates toward zero. A DBNull argument fails in
    ''' the caller, at the conversion to Double.
    ''' </summary>
    Private Function dblNumberFormat(ByVal pdblNumber As Double) As Double
        Dim intQty As Integer = 0
        Try
            ' Fix drops the fraction toward zero; assigning the result to an Integer throws
            ' OverflowException above Integer.MaxValue, which the catch turns into a result of 0.
            intQty = Fix(pdblNumber)

            If intQty = pdblNumber Then
                Return pdblNumber
            Else
                ' For positive input the result stays within 0.5 of the input, since both 4.01 and
                ' 4.99 become 4.5.
                Return intQty + 0.5
            End If
        Catch ex As Exception
            ' After EL.errLog the function ends with no Return, so its Double result is 0.
            EL.errLog(ex, "")
        End Try
    End Function
#End Region
End Class
