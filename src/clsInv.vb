' Backs the inventory screens for herb items. dbHerb holds the herb table: refreshHerb loads it
' and binds it to a grid, reloadHerb refreshes it and patches its cost column, and the lookup
' methods (drSelectHerb, bHerbExist, drAddHerb, bUpdateStock) search it, so refreshHerb must run
' before them. Combo boxes are filled with an extra "all" row that the filter builders treat as no
' restriction. filterHerb, selectSuggest and selectDateAndStatus narrow a caller's DataView by
' writing its RowFilter text. The usage-history methods sum dispensed quantities per item and
' compare them with current stock, using thresholds read from general_setting.
Imports System.Windows.Forms
Public Class clsInv

    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsOther As New DLL_Others.clsOther
    ''' <summary>
    ''' Source of the SQL text handed to the clsDB constructors and to dbHerb's reader and executor
    ''' calls throughout this class.
    ''' </summary>
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Shared herb table for the lookup and filter methods. refreshHerb replaces it and reloadHerb
    ''' refreshes it in place. The progress, id-count and stock-update statements below also run
    ''' through this same object, so they share its transaction state.
    ''' </summary>
    Private dbHerb As New DLL_Connection.clsDB
    ''' <summary>
    ''' Set by the constructor. Every Select Case on it treats any value other than "tc", "sc" and
    ''' "en" like "tc". fetchUsageHistory splices it into column names, so it must match a column
    ''' suffix in the database.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = 0
    ''' <summary>
    ''' Barcode layout rows with dynBar_name and dynBar_val columns. filterHerb assigns it before
    ''' getDynBarValue reads it, and it stays Nothing until filterHerb has run once.
    ''' </summary>
    Private dtBarcode As DataTable = Nothing

    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang  '全域變數
        miGuard = piGuard
    End Sub

    ''' <summary>
    ''' Exposes dbHerb's table directly. Assigning it replaces the rows that the lookup methods and
    ''' bUpdateStock search.
    ''' </summary>
    Public Property HerbTable() As DataTable
        Get
            Return dbHerb.DataTable
        End Get
        Set(value As DataTable)
            dbHerb.DataTable = value
        End Set
    End Property

    ''' <summary>
    ''' Returns each column's width in column-index order, which is the order setColWidth reads them
    ''' back in. A grid with no columns gives an empty list.
    ''' </summary>
    Public Function arrColWidth(ByVal pgrd As DataGridView) As ArrayList

        Dim arr As New ArrayList

        Try

            Dim i As Integer
            For i = 0 To pgrd.ColumnCount - 1
                arr.Add(pgrd.Columns(i).Width)
            Next
            Return arr

        Catch ex As Exception
            ' The error is shown to the user and also passed to EL.errLog. The empty list returned
            ' here makes a later setColWidth call change nothing.
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return New ArrayList
        End Try

    End Function

    Public Sub setColWidth(ByVal parr As ArrayList, ByVal pgrd As DataGridView)

        Try

            ' An empty list leaves all widths untouched. A list shorter than the grid's column
            ' count throws once the index passes its end; widths already set stay changed, and the
            ' Catch shows the error.
            If parr.Count > 0 Then
                Dim i As Integer
                For i = 0 To pgrd.ColumnCount - 1
                    ' The list holds boxed widths, so CInt turns each one back into an Integer for
                    ' the Width property.
                    pgrd.Columns(i).Width = CInt(parr(i))
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Binds the combo to the locations from fetchLocation("0") and adds a first row with
    ''' location_id 0 and the language's "all" label. selectDateAndStatus treats a location id of 0
    ''' as no location restriction.
    ''' </summary>
    Public Sub refreshLocation(ByVal pcmb As ComboBox)

        Dim db As New DLL_Connection.clsDB

        Try

            db = New DLL_Connection.clsDB(clsSQL.fetchLocation("0"))
            Dim dr As DataRow = db.DataTable.NewRow
            Select Case msLang
                Case "tc"
                    dr("location_name") = "全部"
                Case "sc"
                    dr("location_name") = "全部"
                Case "en"
                    dr("location_name") = "All"
                Case Else
                    dr("location_name") = "全部"
            End Select
            dr("location_id") = 0
            ' InsertAt position 0 makes the "all" row the combo's first entry, ahead of the
            ' query's rows.
            db.DataTable.Rows.InsertAt(dr, 0)

            pcmb.DisplayMember = "location_name"
            pcmb.ValueMember = "location_id"
            ' DisplayMember and ValueMember are set before DataSource, so the combo binds straight
            ' to the intended columns.
            pcmb.DataSource = db.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds one item per year, from the earliest record year of psTableName through the current
    ''' year. An earliest year three before the current one adds four items. Items are not cleared
    ''' first, so each call appends the whole range again.
    ''' </summary>
    Public Sub refreshSearchDate(ByVal psTableName As String, ByVal pcmb As ComboBox)

        Try

            ' iEarliestRecordYear falls back to the current year when it finds nothing or fails,
            ' so the loop normally adds at least the current year.
            Dim iEarliestYear As Integer = iEarliestRecordYear(psTableName)
            Dim iLatestYear As Integer = Now.Year
            Dim i As Integer
            For i = iEarliestYear To iLatestYear
                pcmb.Items.Add(i)
            Next

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Works like refreshLocation for status rows from fetchStatus(psStatusType). Its first row has
    ''' invStatus_id "0" and the "all" label, which selectDateAndStatus reads as no status
    ''' restriction.
    ''' </summary>
    Public Sub refreshStatus(ByVal pcmb As ComboBox, ByVal psStatusType As String)

        Dim db As New DLL_Connection.clsDB

        Try

            Try

                db = New DLL_Connection.clsDB(clsSQL.fetchStatus(psStatusType))
                Dim dr As DataRow = db.DataTable.NewRow
                Select Case msLang
                    Case "tc"
                        dr("invStatus_name") = "全部"
                    Case "sc"
                        dr("invStatus_name") = "全部"
                    Case "en"
                        dr("invStatus_name") = "All"
                    Case Else
                        dr("invStatus_name") = "全部"
                End Select
                dr("invStatus_id") = "0"
                db.DataTable.Rows.InsertAt(dr, 0)

                pcmb.DisplayMember = "invStatus_name"
                pcmb.ValueMember = "invStatus_id"
                pcmb.DataSource = db.DataView

            Catch ex As Exception
                EL.errLog(ex, "")
            End Try

        Finally
            ' Finally disposes db whether binding succeeded or failed. By then the combo's
            ' DataSource already refers to db.DataView.
            db.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Replaces pdv.RowFilter with a date range on the column named psStatusType &amp; "_dt", plus
    ''' optional status and location clauses. The range starts at pdt's own day, not the first of
    ''' the month, and ends on the month's last day. If pdt is the 15th of a 30-day month, rows from
    ''' the 15th 00:00:00 to the 30th 23:59:59 pass.
    ''' </summary>
    Public Sub selectDateAndStatus(ByVal pdt As Date, ByVal psValue As String, ByVal pdv As DataView, ByVal psStatusType As String, Optional ByVal psLocationID As String = "")

        Dim arr As New ArrayList

        Try

            ' The # marks make the DataView compare these values as dates. The end time of
            ' 23:59:59 keeps every row stamped on the last day inside the range.
            arr.Add(psStatusType & "_dt >= #" & pdt.ToString("yyyy/MM/dd") & " 00:00:00#" & " AND " & psStatusType & "_dt <= #" & dtLastDayOfMonth(pdt.Year, pdt.Month).ToString("yyyy/MM/dd") & " 23:59:59#")
            ' A psValue of "0" (the "all" row from refreshStatus) adds no status clause. A
            ' non-numeric value throws in CDbl before the filter is assigned, so the view keeps
            ' its previous filter.
            If CDbl(psValue) <> 0 Then arr.Add("invStatus_id = " & psValue & "")
            ' An empty string and an id of 0 both leave out the location clause. The inner check
            ' runs only for a non-empty value, so CDbl never sees "".
            If psLocationID <> "" Then
                If CDbl(psLocationID) <> 0 Then arr.Add("location_id = " & psLocationID & "")
            End If

            ' The parts are joined with " AND ": date range, status and location 3 give "… AND
            ' invStatus_id = 2 AND location_id = 3".
            pdv.RowFilter = Join(arr.ToArray, " AND ")

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Reloads dbHerb through fetchInventoryHerb(psItemEngName) and rebuilds the grid's columns for
    ''' msLang before binding dbHerb.DataView. In each language only id, name and brand get a header
    ''' and a nonzero width: 80/120/35, or 58/120/60 for "en". Every other field is added with an
    ''' empty header and width 0, and the names, brands and units of the other languages are all
    ''' still present.
    ''' </summary>
    Public Sub refreshHerb(ByVal pgrd As DataGridView, ByVal psItemEngName As String, Optional ByVal sType As String = "1")

        Try

            ' dbHerb is replaced here, so HerbTable and every later lookup see the new table. Any
            ' unsaved edits in the old one are no longer reachable from this object.
            dbHerb = New DLL_Connection.clsDB(clsSQL.fetchInventoryHerb(psItemEngName, Nothing))

            ' The grid is unbound first, so the column set is rebuilt while no view is attached.
            pgrd.DataSource = Nothing
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "herb_name_tc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pinyin", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_no", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "herb_brand_tc", 35, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_type", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_combo", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_min_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_max_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_last_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "currentStk_herb_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "编号", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "herb_name_sc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pinyin", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_no", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "herb_brand_sc", 35, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_type", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_combo", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_min_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_max_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_last_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "currentStk_herb_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "Item ID", "herb_id", 58, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' For "en", psItemEngName "lt" makes herb_name_en_lt the visible Name column.
                    ' Any other value shows herb_name_en_py instead, and the other of the pair is
                    ' added with width 0.
                    If psItemEngName = "lt" Then
                        clsOther.addColumn(pgrd, "Name", "herb_name_en_lt", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    Else
                        clsOther.addColumn(pgrd, "Name", "herb_name_en_py", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrd, "", "herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    End If

                    clsOther.addColumn(pgrd, "", "herb_name_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_pinyin", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_no", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Brand", "herb_brand_en", 60, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_type", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_combo", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_min_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_max_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_last_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "currentStk_herb_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case Else
                    clsOther.addColumn(pgrd, "編號", "herb_id", 80, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "herb_name_tc", 120, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_en_lt", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_name_en_py", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pinyin", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_no", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_barcode", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "品牌", "herb_brand_tc", 35, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_brand_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_type", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_combo", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_stk_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_weight", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_min_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_max_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_last_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "herb_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                    clsOther.addColumn(pgrd, "", "herb_status", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "currentStk_herb_stk", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' Binding happens last, once the full column set for the language is in place.
            pgrd.DataSource = dbHerb.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Calls dbHerb.updateDataSet, then, when sType is 1 (the default), overwrites herb_cost with
    ''' the previous calendar month's cost from fetchHerbCost. Only rows passing the view's current
    ''' RowFilter are visited, and rows with no matching herb_id in the cost result keep their
    ''' value. There is no Try block, so errors reach the caller.
    ''' </summary>
    Public Sub reloadHerb(Optional ByVal sType As String = "1")
        dbHerb.updateDataSet()

        ' CDbl accepts "1" and "1.0" alike. Year and month both come from the same shifted date,
        ' so a January run asks for December of the previous year.
        If CDbl(sType) = 1 Then
            Dim dt As DataTable = fetchHerbCost(CStr((Now.AddMonths(-1)).Year), CStr((Now.AddMonths(-1)).Month)).DataTable
            Dim i As Integer
            For i = 0 To dbHerb.DataView.Count - 1
                ' Select runs twice for each row, once to test for a match and once to read
                ' herb_cost from the first matching row.
                If dt.Select("herb_id = '" & dbHerb.DataView.Item(i)("herb_id") & "'").Length > 0 Then dbHerb.DataView.Item(i)("herb_cost") = dt.Select("herb_id = '" & dbHerb.DataView.Item(i)("herb_id") & "'")(0)("herb_cost")
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills the combo with brand names from fetchBrand(False, "tc"). One brand known in three
    ''' spellings is listed first, in the spelling for msLang, when any of the spellings appears;
    ''' the rest follow in query order. The first item is then selected.
    ''' </summary>
    Public Sub refreshBrand(ByVal pcmb As ComboBox)

        Dim db As New DLL_Connection.clsDB

        Try

            db = New DLL_Connection.clsDB(clsSQL.fetchBrand(False, "tc"))
            pcmb.Items.Clear()
            ' The doubled quote in the third literal is the filter syntax for a single apostrophe
            ' inside a string.
            If db.DataTable.Select("herb_brand = '農本方' or herb_brand = '农本方' or herb_brand = 'Nong''s'").Length <> 0 Then
                Select Case msLang
                    Case "tc"
                        pcmb.Items.Add("農本方")
                    Case "sc"
                        pcmb.Items.Add("农本方")
                    Case "en"
                        pcmb.Items.Add("Nong's")
                    Case Else
                        pcmb.Items.Add("農本方")
                End Select
            End If
            ' Excludes all three spellings from the remaining list, so that brand is not listed a
            ' second time.
            db.DataView.RowFilter = "herb_brand <> '農本方' AND herb_brand <> '农本方' AND herb_brand <> 'Nong''s'"
            Dim i As Integer
            For i = 0 To db.DataView.Count - 1
                pcmb.Items.Add(db.DataView(i)("herb_brand").ToString)
            Next
            ' With no brands at all nothing is selected, because setting SelectedIndex to 0 on an
            ' empty list would throw.
            If pcmb.Items.Count > 0 Then pcmb.SelectedIndex = 0

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Filters pdv to rows whose brand matches psBrand in any of the three brand columns. With
    ''' pbSuggest True and piAutoCal 0 it also keeps only herb_status 1 rows whose current stock is
    ''' below herb_min_stk. With piAutoCal nonzero it keeps herb_status 1 and appends psHerbIDs
    ''' verbatim, so that string must be empty or start with its own connector.
    ''' </summary>
    Public Sub selectSuggest(ByVal pbSuggest As Boolean, ByVal psBrand As String, ByVal pdv As DataView, ByVal piAutoCal As Integer, Optional ByVal psHerbIDs As String = "")

        Try

            If pbSuggest = False Then
                ' Each quote in psBrand is doubled, so a brand containing an apostrophe stays one
                ' string literal in the filter.
                pdv.RowFilter = "herb_brand_tc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_sc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_en = '" & psBrand.Replace("'", "''") & "'"
            Else
                If piAutoCal = 0 Then
                    ' filterHerb looks for the currentStk_herb_stk clause written here and copies
                    ' the filter from the AND in front of it onward, keeping this low-stock
                    ' restriction after a keyword search.
                    pdv.RowFilter = "(herb_brand_tc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_sc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_en = '" & psBrand.Replace("'", "''") & "') AND currentStk_herb_stk < herb_min_stk AND herb_status = 1 "
                Else
                    pdv.RowFilter = "(herb_brand_tc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_sc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_en = '" & psBrand.Replace("'", "''") & "') AND herb_status = 1 " & psHerbIDs
                End If
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first dbHerb row whose herb_id equals psHerbID. When nothing matches, or the
    ''' lookup throws, it returns a new detached row from NewRow with no values set, never Nothing.
    ''' Callers must therefore inspect the row's fields rather than test for Nothing, unlike
    ''' drAddHerb.
    ''' </summary>
    Public Function drSelectHerb(ByVal psHerbID As String) As DataRow

        Try

            If dbHerb.DataTable.Select("herb_id = '" & psHerbID & "'").Length > 0 Then
                Return dbHerb.DataTable.Select("herb_id = '" & psHerbID & "'")(0)
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbHerb.DataTable.NewRow()
        End Try

        Return dbHerb.DataTable.NewRow()

    End Function

    ''' <summary>
    ''' Reads dynBar_val from the dtBarcode row with the given dynBar_name. With no such row the (0)
    ''' index throws, and filterHerb's Catch turns that into a return value of 0.
    ''' </summary>
    Private Function getDynBarValue(ByVal sDynBarName As String) As String
        Return dtBarcode.Select("dynBar_name = '" & sDynBarName & "'")(0)("dynBar_val")
    End Function

    ''' <summary>
    ''' Replaces pdv.RowFilter with a keyword-plus-brand filter and returns the number of visible
    ''' rows, or -1 when the keyword was a barcode. A keyword that splits into more than one part on
    ''' the configured delimiter is handled as a barcode. Any exception returns 0, and if it happens
    ''' before the assignment below, pdv keeps its old filter.
    ''' </summary>
    Public Function filterHerb(ByVal psKeyWord As String, ByVal psBrand As String, ByVal pdv As DataView, ByVal pdtBarcode As DataTable) As Integer

        Try

            ' Must be stored before the first getDynBarValue call below, which reads this field.
            dtBarcode = pdtBarcode

            Dim sExpression As String = ""
            Dim sStatus As String = ""
            ' CChar keeps only the first character of the configured delimiter, so a longer
            ' setting is cut to one character.
            Dim sParts() As String = psKeyWord.Split(CChar(getDynBarValue("delimiter")))
            Dim bBarcode As Boolean = False

            If sParts.Length > 1 Then
                ' The part count must equal the configured length exactly. With delimiter ",",
                ' length 8 and item_id 0, an eight-part scan gives its first part, trimmed.
                ' bHerbExist hard-codes the same ","/8/0 shape. An item_id past the last part
                ' throws into the Catch.
                If sParts.Length = CDbl(getDynBarValue("length")) Then
                    psKeyWord = sParts(CInt(getDynBarValue("item_id"))).Trim()
                    bBarcode = True

                Else
                    ' Only a warning: the keyword is not replaced, so the whole scanned text is
                    ' searched for below and bBarcode stays False.
                    Select Case msLang
                        Case "tc"
                            MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                        Case "sc"
                            MsgBox("条形码格式错误", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                        Case "en"
                            MsgBox("Incorrect barcode format", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                        Case Else
                            MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    End Select
                End If
            End If

            ' Keywords longer than five characters are cut before an "A" or "a" in the fifth or
            ' sixth position. "1234A56" becomes "1234" and "12345a7" becomes "12345". The fifth
            ' position is tested first, so "1234AA" becomes "1234". This also applies to a part
            ' taken from a barcode.
            If psKeyWord.Length > 5 Then
                If (psKeyWord.Substring(4, 1) = "A") Or (psKeyWord.Substring(4, 1) = "a") Then
                    psKeyWord = psKeyWord.Substring(0, 4)
                ElseIf (psKeyWord.Substring(5, 1) = "A") Or (psKeyWord.Substring(5, 1) = "a") Then
                    psKeyWord = psKeyWord.Substring(0, 5)
                End If
            End If

            ' The low-stock conditions of the current filter are carried over, from the "AND"
            ' before currentStk_herb_stk on. They are appended straight after the brand
            ' clause's closing bracket, so they must start with AND.
            If pdv.RowFilter.IndexOf("currentStk_herb_stk") > -1 Then sStatus = pdv.RowFilter.Substring(pdv.RowFilter.LastIndexOf("AND", pdv.RowFilter.IndexOf("currentStk_herb_stk")))

            ' Quotes are doubled only after the cutting above, so the position checks see the text
            ' as typed.
            psKeyWord = psKeyWord.Replace("'", "''")
            ' An empty keyword leaves out the item clause, so only the brand clause and any
            ' carried-over stock condition remain.
            If Not psKeyWord = "" Then
                ' herb_id and herb_barcode must match exactly, while the four name columns match
                ' anywhere through LIKE '%…%'. The clause ends in "AND " so the brand clause can
                ' follow directly.
                sExpression = "(herb_id = '" & psKeyWord & "' OR herb_name_tc LIKE '%" & psKeyWord & "%'  OR herb_name_sc LIKE '%" & psKeyWord & "%'  OR herb_name_en_lt LIKE '%" & psKeyWord & "%'  OR herb_name_en_py LIKE '%" & psKeyWord & "%'  "
                sExpression &= " OR herb_barcode = '" & psKeyWord & "') AND "
            End If

            ' The brand clause is always present. Comparing the literal brand text itself with
            ' 'All' or with the Chinese "all" label makes the clause true for every row when a
            ' combo's "all" entry is passed.
            sExpression &= "(herb_brand_tc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_sc = '" & psBrand.Replace("'", "''") & "' OR herb_brand_en = '" & psBrand.Replace("'", "''") & "'  OR '"
            sExpression &= psBrand.Replace("'", "''") & "' = 'All' OR '" & psBrand.Replace("'", "''") & "' = '全部' )"
            ' A view last set by selectSuggest with piAutoCal 0 ends in "AND currentStk_herb_stk <
            ' herb_min_stk AND herb_status = 1 ". That tail lands right after the brand clause's
            ' closing bracket.
            sExpression &= sStatus

            pdv.RowFilter = sExpression

            ' -1 tells the caller the input was a recognised barcode, whatever number of rows
            ' matched.
            If bBarcode = True Then Return -1
            Return pdv.Count

        Catch ex As Exception
            EL.errLog(ex, "")
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns a String rather than a Boolean: the normalised keyword when some dbHerb row has it
    ''' as herb_id or herb_barcode, otherwise an empty string, which is also the result on error.
    ''' </summary>
    Public Function bHerbExist(ByVal psKeyWord As String) As String
        Try

            Dim sParts() As String = psKeyWord.Split(",")

            ' The barcode shape is fixed here rather than read from dtBarcode: comma delimiter,
            ' exactly 8 parts, item in part 0. Comma-containing input with any other part count
            ' shows the warning and is then looked up whole.
            If sParts.Length > 1 Then
                If sParts.Length = 8 Then
                    psKeyWord = sParts(0).Trim()
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                        Case "sc"
                            MsgBox("条形码格式错误", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                        Case "en"
                            MsgBox("Incorrect barcode format", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                        Case Else
                            MsgBox("條碼格式錯誤", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    End Select
                End If
            Else
                ' The "A"/"a" cut applies only to non-barcode input here, whereas filterHerb also
                ' applies it to the part taken from a barcode.
                If psKeyWord.Length > 5 Then
                    If (psKeyWord.Substring(4, 1) = "A") Or (psKeyWord.Substring(4, 1) = "a") Then
                        psKeyWord = psKeyWord.Substring(0, 4)
                    ElseIf (psKeyWord.Substring(5, 1) = "A") Or (psKeyWord.Substring(5, 1) = "a") Then
                        psKeyWord = psKeyWord.Substring(0, 5)
                    End If
                End If
            End If

            ' The value is trimmed and its quotes doubled, and the returned string carries those
            ' doubled quotes.
            psKeyWord = psKeyWord.Trim().Replace("'", "''")

            If dbHerb.DataTable.Select("herb_id = '" & psKeyWord & "' OR herb_barcode = '" & psKeyWord & "'").Length > 0 Then Return psKeyWord

            Return ""

        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Maps the abbreviation to a table name and reads progress_status for psID through
    ''' fetchProgress. IIf gives False when that value converts to True, so the result is its
    ''' negation. Errors, including a value that will not convert, give False. An unknown
    ''' abbreviation leaves tableName empty.
    ''' </summary>
    Public Function bNotProgress(ByVal psTableAbbr As String, ByVal psID As String) As Boolean

        Dim tableName As String = ""

        Try

            ' bUpdateProgressStatus and bIDExist repeat this same five-way mapping, so a new
            ' document type must be added to all three.
            Select Case psTableAbbr
                Case "po"
                    tableName = "purchase_order"
                Case "stkIn"
                    tableName = "stock_in"
                Case "stkTake"
                    tableName = "stock_take"
                Case "stkAdj"
                    tableName = "stock_adjust"
                Case "stkShift"
                    tableName = "stock_shift"
            End Select

            Return IIf(dbHerb.sExReader(clsSQL.fetchProgress(tableName, psTableAbbr, psID.Replace("'", "''")), "progress_status"), False, True)

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    Public Function bUpdateProgressStatus(ByVal psTableAbbr As String, ByVal psID As String, ByVal pbStatus As Boolean) As Boolean

        Dim tableName As String = ""

        Try

            Select Case psTableAbbr
                Case "po"
                    tableName = "purchase_order"
                Case "stkIn"
                    tableName = "stock_in"
                Case "stkTake"
                    tableName = "stock_take"
                Case "stkAdj"
                    tableName = "stock_adjust"
                Case "stkShift"
                    tableName = "stock_shift"
            End Select

            ' The executor's Boolean result is returned unchanged. The arguments True, "" and
            ' "tcma" are the same ones bUpdateStock passes.
            Return dbHerb.bExNonQuery(clsSQL.updateProgressStatus(tableName, psTableAbbr, psID.Replace("'", "''"), pbStatus), True, "", "tcma")

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Like drSelectHerb but also matches herb_barcode, and returns Nothing when nothing matches or
    ''' on error, so callers must test for Nothing. If an id and a barcode match different rows, the
    ''' one earlier in table order is returned.
    ''' </summary>
    Public Function drAddHerb(ByVal psHerbID As String) As DataRow

        Dim drret() As DataRow = Nothing
        Try

            drret = dbHerb.DataTable.Select("herb_id = '" & psHerbID & "' OR herb_barcode = '" & psHerbID & "'")
            If drret.Length > 0 Then Return drret(0)
            Return Nothing

        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True when COUNTID for psID is 0, meaning no record with that id exists yet in the
    ''' mapped table. An existing id and any error both give False.
    ''' </summary>
    Public Function bIDExist(ByVal psTableAbbr As String, ByVal psID As String) As Boolean

        Dim tableName As String = ""

        Try

            Select Case psTableAbbr
                Case "po"
                    tableName = "purchase_order"
                Case "stkIn"
                    tableName = "stock_in"
                Case "stkTake"
                    tableName = "stock_take"
                Case "stkAdj"
                    tableName = "stock_adjust"
                Case "stkShift"
                    tableName = "stock_shift"
            End Select

            ' CDbl of the reader value means an empty or non-numeric COUNTID throws and ends in
            ' the Catch's False.
            If CDbl(dbHerb.sExReader(clsSQL.fetchID(tableName, psTableAbbr, psID.Replace("'", "''")), "COUNTID")) = 0 Then Return True
            Return False

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True for text that parses as a Double and is zero or more, so True means the input
    ''' is accepted. "0" gives True, while "-1" and "abc" both show the same warning and give False.
    ''' </summary>
    Public Function bInvalidNumber(ByVal psNumber As String) As Boolean

        Try

            Dim d As Double = 0

            If Double.TryParse(psNumber, d) = True Then
                ' CDbl parses the text again; TryParse has already shown it is numeric.
                If CDbl(psNumber) >= 0 Then
                    Return True
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("輸入資料不是數字或小於零", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                        Case "sc"
                            MsgBox("输入资料不是数字或小於零", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                        Case "en"
                            MsgBox("Invalid Input", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                        Case Else
                            MsgBox("輸入資料不是數字或小於零", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    End Select
                    Return False
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("輸入資料不是數字或小於零", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "sc"
                        MsgBox("输入资料不是数字或小於零", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "en"
                        MsgBox("Invalid Input", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                    Case Else
                        MsgBox("輸入資料不是數字或小於零", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                End Select
                Return False

            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Like bInvalidNumber without the sign test: anything Double.TryParse accepts, negatives
    ''' included, returns True, and the warning text leaves out the below-zero part.
    ''' </summary>
    Public Function bInvalidNumberSTZero(ByVal psNumber As String) As Boolean

        Try

            Dim d As Double = 0

            If Double.TryParse(psNumber, d) = True Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("輸入資料不是數字", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "sc"
                        MsgBox("输入资料不是数字", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "en"
                        MsgBox("Input is not numeric", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                    Case Else
                        MsgBox("輸入資料不是數字", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                End Select
                Return False
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Turns each row's confirmed quantity in psColName into a stock change and runs
    ''' clsSQL.updateStock for it inside one transaction on dbHerb, then commits. Stock-in rows are
    ''' multiplied by herb_weight, adjustments are used as is, and shifts are multiplied by
    ''' herb_weight and negated. A quantity of 3 with herb_weight 500 adds 1500 for stock-in and
    ''' subtracts 1500 for a shift.
    ''' </summary>
    Public Function bUpdateStock(ByVal pdv As DataView, ByVal psColName As String) As Boolean

        Dim drherb() As DataRow = Nothing
        Dim dUpdateQty As Double = 0

        Try

            ' The transaction opens before the loop so that all item updates are committed
            ' together by bCommitTransaction. Every Return before that point skips the commit
            ' call.
            dbHerb.beginTransaction(True, "")

            Dim i As Integer
            For i = 0 To pdv.Count - 1
                Dim dr As DataRowView = pdv.Item(i)
                ' Rows whose herb_id is missing from dbHerb's table are passed over with no
                ' message, so refreshHerb must already have loaded the table.
                drherb = dbHerb.DataTable.Select("herb_id = '" & dr("herb_id").ToString & "'")
                If drherb.Length > 0 Then
                    ' psColName both names the column read from the row and selects which
                    ' conversion applies.
                    Select Case psColName
                        Case "stkInDtl_confirm_qty"
                            dUpdateQty = dr.Item(psColName) * drherb(0)("herb_weight")
                        Case "stkAdjDtl_confirm_qty"
                            dUpdateQty = dr.Item(psColName)
                        Case "stkShiftDtl_confirm_qty"
                            dUpdateQty = -(dr.Item(psColName) * drherb(0)("herb_weight"))
                    End Select

                    ' The first failed statement shows the save-failed message and returns False
                    ' at once. Rows after it are not attempted.
                    If dbHerb.bExNonQuery(clsSQL.updateStock(dr.Item("herb_id").ToString, CStr(dUpdateQty)), True, "", "tcma") = False Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                            Case "sc"
                                MsgBox("储存失败", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                            Case "en"
                                MsgBox("Save Failed", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                            Case Else
                                MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")

                        End Select
                        Return False
                    End If
                End If
                dr = Nothing
            Next

            If dbHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                    Case "en"
                        MsgBox("Save Failed", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")

                End Select
                Return False
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs clsSQL.fetchStock and returns the new clsDB's view. On error the message is shown,
    ''' passed to EL.errLog, and Nothing is returned.
    ''' </summary>
    Public Function dvLackStkList() As DataView

        Dim db As New DLL_Connection.clsDB

        Try

            db = New DLL_Connection.clsDB(clsSQL.fetchStock)
            Return db.DataView

        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' piCalMethod 1 loads the inv_autocal_% settings and 2 loads the inv_suggest_qty_% ones. Any
    ''' other value, or no setting rows, returns False without querying usage. Otherwise it sums
    ''' each item's dispensed quantity in its prescription unit and returns True at the first item
    ''' that fails the method's test.
    ''' </summary>
    Public Function bCheckInsufficientStock(ByVal piCalMethod As Integer, ByVal psLocationId As String) As Boolean
        Try
            Dim dtGenSetting As DataTable = Nothing

            If piCalMethod = 1 Then
                dtGenSetting = (New DLL_Connection.clsDB("SELECT * FROM general_setting WHERE genSet_name like 'inv_autocal_%'")).DataTable
            ElseIf piCalMethod = 2 Then
                dtGenSetting = (New DLL_Connection.clsDB("SELECT * FROM general_setting WHERE genSet_name like 'inv_suggest_qty_%'")).DataTable
            End If

            If Not dtGenSetting Is Nothing Then
                If dtGenSetting.Rows.Count > 0 Then
                    Dim dtUsageHistory As DataTable = (New DLL_Connection.clsDB(fetchUsageHistory(dtGenSetting, piCalMethod, psLocationId))).DataTable
                    ' Clone copies the columns without rows, so this table collects one summary
                    ' row per herb_id.
                    Dim dtSumUsageHistory As DataTable = dtUsageHistory.Clone
                    Dim drSumUsageHistory As DataRow = Nothing

                    For Each drUsageHistory As DataRow In dtUsageHistory.Rows
                        ' The first row for an item copies its fields. Later rows for the same
                        ' item, grouped under another dispense unit, only add their converted
                        ' quantity. 10 in the item's own unit plus 6 sGranule converted to sQian
                        ' (6 / 3 = 2.0) gives 12.0.
                        If dtSumUsageHistory.Select("herb_id = '" & drUsageHistory("herb_id") & "'").Length = 0 Then
                            drSumUsageHistory = dtSumUsageHistory.NewRow
                            drSumUsageHistory("herb_id") = drUsageHistory("herb_id")
                            drSumUsageHistory("herb_type") = drUsageHistory("herb_type")
                            drSumUsageHistory("herb_pres_unit") = drUsageHistory("herb_pres_unit")
                            drSumUsageHistory("herb_ratio") = drUsageHistory("herb_ratio")
                            drSumUsageHistory("herb_weight") = drUsageHistory("herb_weight")
                            drSumUsageHistory("presDtl_qty") = UnitConversion(drUsageHistory("presDtl_qty"), drUsageHistory("herb_ratio"), drUsageHistory("presDtl_unit"), drUsageHistory("herb_pres_unit"))
                            drSumUsageHistory("presDtl_unit") = drUsageHistory("herb_pres_unit")
                            drSumUsageHistory("currentStk_herb_stk") = drUsageHistory("currentStk_herb_stk")
                            dtSumUsageHistory.Rows.Add(drSumUsageHistory)
                        Else
                            With dtSumUsageHistory.Select("herb_id = '" & drUsageHistory("herb_id") & "'")(0)
                                .Item("presDtl_qty") += UnitConversion(drUsageHistory("presDtl_qty"), drUsageHistory("herb_ratio"), drUsageHistory("presDtl_unit"), drUsageHistory("herb_pres_unit"))
                            End With
                        End If
                    Next

                    ' Method 1 returns True when usage minus current stock exceeds the type's
                    ' minstk setting; herb_type 0 uses the herbal value, any other type the
                    ' granule value. Usage 120, stock 50 and a setting of 60 give 70 > 60, so
                    ' True.
                    If piCalMethod = 1 Then
                        ' Settings are read with (0), so a missing setting row throws and the
                        ' method returns False from the Catch.
                        Dim iGranule_Minstk As Integer = dtGenSetting.Select("genSet_name = 'inv_autocal_granule_minstk'")(0)("genSet_val")
                        Dim iHerbal_Minstk As Integer = dtGenSetting.Select("genSet_name = 'inv_autocal_herbal_minstk'")(0)("genSet_val")
                        For Each drSumUsageHistory In dtSumUsageHistory.Rows
                            If drSumUsageHistory("herb_type") = 0 Then
                                If drSumUsageHistory("presDtl_qty") - drSumUsageHistory("currentStk_herb_stk") > iHerbal_Minstk Then
                                    Return True
                                End If
                            ElseIf drSumUsageHistory("presDtl_qty") - drSumUsageHistory("currentStk_herb_stk") > iGranule_Minstk Then
                                Return True
                            End If
                        Next
                    ElseIf piCalMethod = 2 Then
                        Dim iGranule_Avg_Month As Integer = dtGenSetting.Select("genSet_name = 'inv_suggest_qty_granule_avg_month'")(0)("genSet_val")
                        Dim iHerbal_Avg_Month As Integer = dtGenSetting.Select("genSet_name = 'inv_suggest_qty_herbal_avg_month'")(0)("genSet_val")
                        For Each drSumUsageHistory In dtSumUsageHistory.Rows
                            ' Method 2 returns True when current stock is below usage divided by
                            ' the type's month setting, rounded to one decimal. Usage 90 over a
                            ' setting of 3 gives 30.0, so a stock of 29 returns True.
                            If drSumUsageHistory("currentStk_herb_stk") < FormatNumber(drSumUsageHistory("presDtl_qty") / IIf(drSumUsageHistory("herb_type") = 0, iHerbal_Avg_Month, iGranule_Avg_Month), 1) Then
                                Return True
                            End If
                        Next
                    End If
                End If
            End If

            Return False
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same summing as bCheckInsufficientStock, but returns a herb_id/min_stk table for
    ''' every item in the usage history instead of testing. The caller supplies the settings table,
    ''' which must hold the rows named below for the chosen method. Items with no dispensing in the
    ''' period get no row. Returns Nothing on error, and an empty table for a method other than 1 or
    ''' 2.
    ''' </summary>
    Public Function getMinStkLvlList(ByVal pdtGenSetting As DataTable, ByVal piCalMethod As Integer, ByVal psLocationId As String) As DataTable
        Try
            Dim dtUsageHistory As DataTable = (New DLL_Connection.clsDB(fetchUsageHistory(pdtGenSetting, piCalMethod, psLocationId))).DataTable
            Dim dtSumUsageHistory As DataTable = dtUsageHistory.Clone
            Dim drSumUsageHistory As DataRow = Nothing
            Dim dtMinStkList As New DataTable

            ' Columns added without a type are String columns, so min_stk holds text such as
            ' "30.0".
            dtMinStkList.Columns.Add("herb_id")
            dtMinStkList.Columns.Add("min_stk")

            For Each drUsageHistory As DataRow In dtUsageHistory.Rows
                If dtSumUsageHistory.Select("herb_id = '" & drUsageHistory("herb_id") & "'").Length = 0 Then
                    drSumUsageHistory = dtSumUsageHistory.NewRow
                    drSumUsageHistory("herb_id") = drUsageHistory("herb_id")
                    drSumUsageHistory("herb_type") = drUsageHistory("herb_type")
                    drSumUsageHistory("herb_pres_unit") = drUsageHistory("herb_pres_unit")
                    drSumUsageHistory("herb_ratio") = drUsageHistory("herb_ratio")
                    drSumUsageHistory("herb_weight") = drUsageHistory("herb_weight")
                    drSumUsageHistory("presDtl_qty") = UnitConversion(drUsageHistory("presDtl_qty"), drUsageHistory("herb_ratio"), drUsageHistory("presDtl_unit"), drUsageHistory("herb_pres_unit"))
                    drSumUsageHistory("presDtl_unit") = drUsageHistory("herb_pres_unit")
                    drSumUsageHistory("currentStk_herb_stk") = drUsageHistory("currentStk_herb_stk")
                    dtSumUsageHistory.Rows.Add(drSumUsageHistory)
                Else
                    With dtSumUsageHistory.Select("herb_id = '" & drUsageHistory("herb_id") & "'")(0)
                        .Item("presDtl_qty") += UnitConversion(drUsageHistory("presDtl_qty"), drUsageHistory("herb_ratio"), drUsageHistory("presDtl_unit"), drUsageHistory("herb_pres_unit"))
                    End With
                End If
            Next

            If piCalMethod = 1 Then
                Dim iGranule_Minstk As Integer = pdtGenSetting.Select("genSet_name = 'inv_autocal_granule_minstk'")(0)("genSet_val")
                Dim iHerbal_Minstk As Integer = pdtGenSetting.Select("genSet_name = 'inv_autocal_herbal_minstk'")(0)("genSet_val")
                For Each drSumUsageHistory In dtSumUsageHistory.Rows
                    ' Method 1 gives every item the fixed minstk setting for its type: herbal for
                    ' herb_type 0, granule for any other type.
                    dtMinStkList.Rows.Add(drSumUsageHistory("herb_id"), IIf(drSumUsageHistory("herb_type") = 0, iHerbal_Minstk, iGranule_Minstk))
                Next
            ElseIf piCalMethod = 2 Then
                Dim iGranule_Avg_Month As Integer = pdtGenSetting.Select("genSet_name = 'inv_suggest_qty_granule_avg_month'")(0)("genSet_val")
                Dim iHerbal_Avg_Month As Integer = pdtGenSetting.Select("genSet_name = 'inv_suggest_qty_herbal_avg_month'")(0)("genSet_val")
                For Each drSumUsageHistory In dtSumUsageHistory.Rows
                    ' Method 2 gives usage divided by the type's month setting as one-decimal
                    ' text. Usage 45 over 3 months gives "15.0".
                    dtMinStkList.Rows.Add(drSumUsageHistory("herb_id"), FormatNumber(drSumUsageHistory("presDtl_qty") / IIf(drSumUsageHistory("herb_type") = 0, iHerbal_Avg_Month, iGranule_Avg_Month), 1))
                Next
            End If

            Return dtMinStkList
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a UNION of two grouped queries, one for herb_type 1 over the granule period and one
    ''' for herb_type 0 over the herbal period. Each sums dispensed quantities at psLocationId for
    ''' detail lines whose dispenseDtl_status_tc equals a fixed status text. The selected aliases
    ''' are exactly the columns the two summing loops read.
    ''' </summary>
    Private Function fetchUsageHistory(ByVal pdtGenSetting As DataTable, ByVal piCalMethod As Integer, ByVal psLocationId As String) As String
        Dim sSQL As String = ""
        Dim iGranule_Month, iHerbal_Month As Integer
        Dim dtGranule_StartDate As Date
        ' Both periods end today. BETWEEN on DATE(reg_start_time) includes both the start and end
        ' days in full.
        Dim dtGranule_EndDate As Date = Now.Date
        Dim dtHerbal_StartDate As Date
        Dim dtHerbal_EndDate As Date = Now.Date
        Dim sLocationId As String = Replace(psLocationId, "'", "''")

        If piCalMethod = 1 Then
            iGranule_Month = pdtGenSetting.Select("genSet_name = 'inv_autocal_granule_month'")(0)("genSet_val")
            iHerbal_Month = pdtGenSetting.Select("genSet_name = 'inv_autocal_herbal_month'")(0)("genSet_val")
            ' Under both methods the setting value is counted in months back from today.
            dtGranule_StartDate = Now.Date.AddMonths(iGranule_Month * -1)
            dtHerbal_StartDate = Now.Date.AddMonths(iHerbal_Month * -1)
        ElseIf piCalMethod = 2 Then
            iGranule_Month = pdtGenSetting.Select("genSet_name = 'inv_suggest_qty_granule_avg_month'")(0)("genSet_val")
            iHerbal_Month = pdtGenSetting.Select("genSet_name = 'inv_suggest_qty_herbal_avg_month'")(0)("genSet_val")
            dtGranule_StartDate = Now.Date.AddMonths(iGranule_Month * -1)
            dtHerbal_StartDate = Now.Date.AddMonths(iHerbal_Month * -1)
        End If

        Dim sGranuleCmd As String = " AND DATE(reg_start_time) BETWEEN '" & dtGranule_StartDate.ToString("yyyy/MM/dd") & "' AND '" & dtGranule_EndDate.ToString("yyyy/MM/dd") & "'"
        Dim sHerbalCmd As String = " AND DATE(reg_start_time) BETWEEN '" & dtHerbal_StartDate.ToString("yyyy/MM/dd") & "' AND '" & dtHerbal_EndDate.ToString("yyyy/MM/dd") & "'"

        ' IF takes dispenseDtl_dispense_qty unless it is 0, then falls back to
        ' dispenseDtl_pres_qty. Each value is rounded before SUM adds them.
        sSQL = "SELECT herb.herb_id, herb.herb_type, herb.herb_ratio, herb.herb_weight, SUM(round(IF(dispenseDtl_dispense_qty = 0, dispenseDtl_pres_qty, dispenseDtl_dispense_qty))) AS presDtl_qty,"
        ' msLang is spliced into the unit column names, so units come back in the display
        ' language, which is what UnitConversion compares against.
        sSQL &= " herb.herb_pres_unit_" & msLang & " AS herb_pres_unit, dispense_detail.dispenseDtl_unit_" & msLang & " AS presDtl_unit, current_stock.currentStk_herb_stk FROM dispense, dispense_detail, herb, registration, current_stock"
        sSQL &= " WHERE dispense.dispense_id = dispense_detail.dispense_id AND dispense_detail.herb_id = herb.herb_id AND dispense.reg_id = registration.reg_id"
        sSQL &= " AND dispenseDtl_status_tc = '已調配'"
        ' Lines with an empty unit in the current language are left out. herb_type 1 ties this
        ' half to the granule period.
        sSQL &= " AND dispense.dispense_no = dispense_detail.dispense_no AND dispenseDtl_unit_" & msLang & " <> '' AND herb_type = 1 AND current_stock.herb_id = herb.herb_id"
        sSQL &= " AND current_stock.location_id = '" & sLocationId & "'"
        sSQL &= " AND dispense.dispense_location_id = '" & sLocationId & "'"
        sSQL &= sGranuleCmd
        ' Grouping by item and both unit columns can yield several rows for one item dispensed in
        ' different units; the callers merge these rows.
        sSQL &= " GROUP BY herb_id, herb_pres_unit, dispenseDtl_unit_" & msLang
        ' The two halves select different herb_type values, so UNION's removal of duplicates never
        ' merges rows across them.
        sSQL &= " UNION"
        sSQL &= " SELECT herb.herb_id, herb.herb_type, herb.herb_ratio, herb.herb_weight, SUM(round(IF(dispenseDtl_dispense_qty = 0, dispenseDtl_pres_qty, dispenseDtl_dispense_qty))) AS presDtl_qty,"
        sSQL &= " herb.herb_pres_unit_" & msLang & " AS herb_pres_unit, dispense_detail.dispenseDtl_unit_" & msLang & " AS presDtl_unit, current_stock.currentStk_herb_stk FROM dispense, dispense_detail, herb, registration, current_stock"
        sSQL &= " WHERE dispense.dispense_id =  dispense_detail.dispense_id AND dispense_detail.herb_id = herb.herb_id AND dispense.reg_id = registration.reg_id"
        sSQL &= " AND dispenseDtl_status_tc = '已調配'"
        sSQL &= " AND dispense.dispense_no = dispense_detail.dispense_no AND dispenseDtl_unit_" & msLang & " <> '' AND herb_type = 0 AND current_stock.herb_id = herb.herb_id"
        sSQL &= " AND current_stock.location_id = '" & sLocationId & "'"
        sSQL &= " AND dispense.dispense_location_id = '" & sLocationId & "'"
        sSQL &= sHerbalCmd
        sSQL &= " GROUP BY herb_id, herb_pres_unit, dispenseDtl_unit_" & msLang

        Return sSQL
    End Function

    ''' <summary>
    ''' Converts pdQTY between three unit labels picked by msLang. sGranule to sQian divides by 3,
    ''' sGranule to sGranuleConc divides by pdRatio, and the reverse paths multiply. Converted
    ''' results are rounded to one decimal. The same unit, or an unknown one, returns pdQTY
    ''' unchanged. 9 sQian to sGranuleConc with pdRatio 5 gives 9 * 3 / 5 = 5.4.
    ''' </summary>
    Private Function UnitConversion(ByVal pdQTY As Double, ByVal pdRatio As Double, ByVal psFrom As String, ByVal psTo As String) As Object
        Dim sGranule, sGranuleConc, sQian As String
        Select Case msLang
            Case "tc"
                sGranule = "克"
                sGranuleConc = "克(濃)"
                sQian = "錢"
            Case "sc"
                sGranule = "克"
                sGranuleConc = "克(浓)"
                sQian = "钱"
            Case "en"
                sGranule = "g"
                sGranuleConc = "g(Conc.)"
                sQian = "qian"
            Case Else
                sGranule = "克"
                sGranuleConc = "克(濃)"
                sQian = "錢"
        End Select

        Dim dblQTY As Double = 0
        Select Case psFrom
            Case sGranule
                Select Case psTo
                    Case sGranuleConc
                        dblQTY = Format(pdQTY / pdRatio, "0.0")
                    Case sQian
                        ' Format yields one-decimal text that the assignment converts back to
                        ' Double: 10 / 3 becomes "3.3" and then 3.3.
                        dblQTY = Format(pdQTY / 3, "0.0")
                    Case Else
                        dblQTY = pdQTY
                End Select
            Case sGranuleConc
                Select Case psTo
                    Case sGranule
                        dblQTY = Format(pdQTY * pdRatio, "0.0")
                    Case sQian
                        ' This composes the two steps: sGranuleConc to sGranule multiplies by
                        ' pdRatio, then sGranule to sQian divides by 3.
                        dblQTY = Format(pdQTY / 3 * pdRatio, "0.0")
                    Case Else
                        dblQTY = pdQTY
                End Select
            Case sQian
                Select Case psTo
                    Case sGranuleConc
                        dblQTY = Format((pdQTY * 3) / pdRatio, "0.0")
                    Case sGranule
                        dblQTY = Format(pdQTY * 3, "0.0")
                    Case Else
                        dblQTY = pdQTY
                End Select
            Case Else
                dblQTY = pdQTY
        End Select

        ' The declared type is Object, but the value is the Double dblQTY, which the callers add
        ' into presDtl_qty.
        Return dblQTY
    End Function

    ''' <summary>
    ''' Reads min_year from fetchEarliestRecordYear(psTableName) and returns the year of that date.
    ''' An empty result or any error returns the current year instead.
    ''' </summary>
    Private Function iEarliestRecordYear(ByVal psTableName As String) As Integer

        Dim db As New DLL_Connection.clsDB
        Dim sEarliestDate As String = ""

        Try

            sEarliestDate = db.sExReader(clsSQL.fetchEarliestRecordYear(psTableName), "min_year")

            If sEarliestDate <> "" Then
                Return CDate(sEarliestDate).Year
            Else
                Return Now.Year
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return Now.Year
        End Try

    End Function

    ''' <summary>
    ''' Takes the first of the month, adds one month and subtracts one day. Month 2 of a leap year
    ''' goes to the first of month 3, then back to the 29th. Invalid input returns Now.
    ''' </summary>
    Private Function dtLastDayOfMonth(ByVal psYear As String, ByVal psMonth As String) As Date

        Try

            Dim dt As Date = New Date(CInt(psYear), CInt(psMonth), 1)
            dt = DateAdd(DateInterval.Month, 1, dt)
            Return DateAdd("d", -1, dt)

        Catch ex As Exception
            EL.errLog(ex, "")
            Return Now
        End Try

    End Function

    ''' <summary>
    ''' Returns a clsDB loaded with clsSQL.fetchHerbCost for the given year and month, with its last
    ''' two arguments empty. Any error returns Nothing.
    ''' </summary>
    Public Function fetchHerbCost(ByVal psYear As String, ByVal psMonth As String) As DLL_Connection.clsDB

        Try

            Return New DLL_Connection.clsDB(clsSQL.fetchHerbCost(psYear, psMonth, "", ""))

        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads the whole herb table on each call and returns True only when exactly one row has this
    ''' herb_id with herb_ratio equal to the quoted psRatio. There is no Try block, so a query
    ''' failure reaches the caller.
    ''' </summary>
    Public Function checkItemRatio(ByVal psRatio As String, ByVal psItemID As String) As Boolean
        Dim drReturn() As DataRow = Nothing
        Dim dtHerb As DataTable = (New DLL_Connection.clsDB("Select * from herb")).DataTable
        drReturn = dtHerb.Select(" herb_id = '" & psItemID & "' AND herb_ratio = '" & psRatio & "'")
        Return drReturn.Length = 1
    End Function
    ''' <summary>
    ''' Same check as checkItemRatio, applied to herb_weight and psWeight.
    ''' </summary>
    Public Function checkItemWeight(ByVal psWeight As String, ByVal psItemID As String) As Boolean
        Dim drReturn() As DataRow = Nothing
        Dim dtHerb As DataTable = (New DLL_Connection.clsDB("Select * from herb")).DataTable
        drReturn = dtHerb.Select(" herb_id = '" & psItemID & "' AND herb_weight = '" & psWeight & "'")
        Return drReturn.Length = 1
    End Function

End Class
