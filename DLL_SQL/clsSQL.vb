''' <summary>
''' One function per statement the inventory classes run. Each returns a command with its values
''' as parameters; clsDB runs it on its own connection. The classes double single quotes in the
''' values they pass, so string values are turned back before binding. Statements about this
''' clinic's own location use the setting TCMA_LOCATION_ID. The statements of each record type
''' stand in their own part of this class.
''' </summary>
Partial Public Class clsSQL

    Private ReadOnly Property sLocationID() As String
        Get
            Return Environment.GetEnvironmentVariable("TCMA_LOCATION_ID")
        End Get
    End Property

    ''' <summary>
    ''' Builds a command from the SQL and its parameters, given as name, value, name, value...
    ''' </summary>
    Private Function cmd(ByVal psSQL As String, ByVal ParamArray pParams() As Object) As MySqlCommand
        Dim c As New MySqlCommand(psSQL)
        For i As Integer = 0 To pParams.Length - 2 Step 2
            Dim v As Object = pParams(i + 1)
            If TypeOf v Is String Then v = CStr(v).Replace("''", "'")
            c.Parameters.AddWithValue(CStr(pParams(i)), If(v, DBNull.Value))
        Next
        Return c
    End Function

    ''' <summary>
    ''' Binds a grid line's values as they stand in its row (the classes do not double them), each
    ''' as a parameter named after its column; an expiry date, yyyy/MM/dd text or a date, goes as a date.
    ''' </summary>
    Private Function withLine(ByVal pCmd As MySqlCommand, ByVal pdr As DataRow, ByVal psCols() As String) As MySqlCommand
        For Each sCol As String In psCols
            Dim v As Object = pdr(sCol)
            If sCol.EndsWith("_expiry_date") AndAlso Not IsDBNull(v) Then v = If(v.ToString = "", DBNull.Value, CObj(CDate(v)))
            pCmd.Parameters.AddWithValue("@" & sCol, v)
        Next
        Return pCmd
    End Function

    ''' <summary>
    ''' Inserts a grid line under its record (psParentCol = psParentID).
    ''' </summary>
    Private Function insertLine(ByVal psTable As String, ByVal psParentCol As String, ByVal psParentID As String, ByVal pdr As DataRow, ByVal psCols() As String) As MySqlCommand
        Return withLine(cmd("INSERT INTO " & psTable & " (" & psParentCol & ", " & Join(psCols, ", ") & ") VALUES (@parent, @" & Join(psCols, ", @") & ")",
                            "@parent", psParentID), pdr, psCols)
    End Function

    ''' <summary>
    ''' Rewrites a saved grid line, found by its own id column psIDCol.
    ''' </summary>
    Private Function updateLine(ByVal psTable As String, ByVal psIDCol As String, ByVal pdr As DataRow, ByVal psCols() As String) As MySqlCommand
        Return withLine(cmd("UPDATE " & psTable & " SET " & String.Join(", ", psCols.Select(Function(c) c & " = @" & c)) & " WHERE " & psIDCol & " = @lineID",
                            "@lineID", pdr(psIDCol)), pdr, psCols)
    End Function

    ''' <summary>
    ''' Every location except psLocationID ("0" gives them all).
    ''' </summary>
    Public Function fetchLocation(ByVal psLocationID As String) As MySqlCommand
        Return cmd("SELECT location_id, location_name FROM location WHERE location_id <> @id ORDER BY location_id", "@id", psLocationID)
    End Function

    ''' <summary>
    ''' The statuses of one record type, for example "po" or "stkIn".
    ''' </summary>
    Public Function fetchStatus(ByVal psStatusType As String) As MySqlCommand
        Return cmd("SELECT invStatus_id, invStatus_name_tc AS invStatus_name, invStatus_name_tc, invStatus_name_sc, invStatus_name_en FROM inv_status" &
                   " WHERE invStatus_type = @type ORDER BY invStatus_id", "@type", psStatusType)
    End Function

    ''' <summary>
    ''' Every herb with this location's stock (0 where it has none), or the one herb psHerbID names.
    ''' </summary>
    Public Function fetchInventoryHerb(ByVal psItemEngName As String, ByVal psHerbID As String) As MySqlCommand
        Return cmd("SELECT herb.*, IFNULL(current_stock.currentStk_herb_stk, 0) AS currentStk_herb_stk FROM herb" &
                   " LEFT JOIN current_stock ON current_stock.herb_id = herb.herb_id AND current_stock.location_id = @loc" &
                   " WHERE @herb IS NULL OR herb.herb_id = @herb ORDER BY IF(@eng = 'lt', herb.herb_name_en_lt, herb.herb_name_en_py), herb.herb_id",
                   "@loc", sLocationID, "@herb", psHerbID, "@eng", psItemEngName)
    End Function

    ''' <summary>
    ''' The brands in one language (tc, sc or en), of active herbs only when pbActiveOnly.
    ''' </summary>
    Public Function fetchBrand(ByVal pbActiveOnly As Boolean, ByVal psLang As String) As MySqlCommand
        Dim sCol As String = "herb_brand_" & If(psLang = "sc" OrElse psLang = "en", psLang, "tc")
        Return cmd("SELECT DISTINCT " & sCol & " AS herb_brand FROM herb WHERE " & sCol & " <> '' AND (@all OR herb_status = 1) ORDER BY " & sCol,
                   "@all", Not pbActiveOnly)
    End Function

    Public Function fetchProgress(ByVal psTableName As String, ByVal psTableAbbr As String, ByVal psID As String) As MySqlCommand
        Return cmd("SELECT " & psTableAbbr & "_progress_status AS progress_status FROM " & psTableName & " WHERE " & psTableAbbr & "_id = @id", "@id", psID)
    End Function

    Public Function updateProgressStatus(ByVal psTableName As String, ByVal psTableAbbr As String, ByVal psID As String, ByVal pbStatus As Boolean) As MySqlCommand
        Return cmd("UPDATE " & psTableName & " SET " & psTableAbbr & "_progress_status = @status WHERE " & psTableAbbr & "_id = @id", "@status", pbStatus, "@id", psID)
    End Function

    Public Function fetchID(ByVal psTableName As String, ByVal psTableAbbr As String, ByVal psID As String) As MySqlCommand
        Return cmd("SELECT COUNT(*) AS COUNTID FROM " & psTableName & " WHERE " & psTableAbbr & "_id = @id", "@id", psID)
    End Function

    ''' <summary>
    ''' Adds psQty (negative to take) to this location's stock of the herb.
    ''' </summary>
    Public Function updateStock(ByVal psHerbID As String, ByVal psQty As String) As MySqlCommand
        Return cmd("INSERT INTO current_stock (location_id, herb_id, currentStk_herb_stk) VALUES (@loc, @herb, @qty)" &
                   " ON DUPLICATE KEY UPDATE currentStk_herb_stk = currentStk_herb_stk + VALUES(currentStk_herb_stk)",
                   "@loc", sLocationID, "@herb", psHerbID, "@qty", CDec(psQty))
    End Function

    ''' <summary>
    ''' The active herbs whose stock at this location is below their minimum.
    ''' </summary>
    Public Function fetchStock() As MySqlCommand
        Return cmd("SELECT herb.*, IFNULL(current_stock.currentStk_herb_stk, 0) AS currentStk_herb_stk FROM herb" &
                   " LEFT JOIN current_stock ON current_stock.herb_id = herb.herb_id AND current_stock.location_id = @loc" &
                   " WHERE herb.herb_status = 1 AND IFNULL(current_stock.currentStk_herb_stk, 0) < herb.herb_min_stk ORDER BY herb.herb_id",
                   "@loc", sLocationID)
    End Function

    ''' <summary>
    ''' The date of the earliest record in one of the five record tables, as min_year.
    ''' </summary>
    Public Function fetchEarliestRecordYear(ByVal psTableName As String) As MySqlCommand
        Dim sAbbr As String = ""
        Select Case psTableName
            Case "purchase_order" : sAbbr = "po"
            Case "stock_in" : sAbbr = "stkIn"
            Case "stock_adjust" : sAbbr = "stkAdj"
            Case "stock_shift" : sAbbr = "stkShift"
            Case "stock_take" : sAbbr = "stkTake"
        End Select
        Return cmd("SELECT MIN(" & sAbbr & "_dt) AS min_year FROM " & psTableName)
    End Function

    ''' <summary>
    ''' The herb costs of one month, of every herb or the one psHerbID names.
    ''' </summary>
    Public Function fetchHerbCost(ByVal psYear As String, ByVal psMonth As String, ByVal psHerbID As String, ByVal psBrand As String) As MySqlCommand
        Return cmd("SELECT herb_cost.herb_id, herb_cost.herb_cost FROM herb_cost JOIN herb ON herb.herb_id = herb_cost.herb_id" &
                   " WHERE herbCost_year = @year AND herbCost_month = @month AND (@herb = '' OR herb_cost.herb_id = @herb) AND (@brand = '' OR herb.herb_brand_tc = @brand)",
                   "@year", CInt(psYear), "@month", CInt(psMonth), "@herb", psHerbID, "@brand", psBrand)
    End Function

End Class
