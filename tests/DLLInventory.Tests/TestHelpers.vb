<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rows for the tests, written straight to the database named by TCMA_DB.
''' </summary>
Public Module TestDb

    Public Sub Exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object)
        Run(psSQL, pValues, Function(c) c.ExecuteNonQuery())
    End Sub

    Public Function Scalar(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As Object
        Return Run(psSQL, pValues, Function(c) c.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Runs the SQL with its values bound as @p0, @p1...
    ''' </summary>
    Private Function Run(ByVal psSQL As String, ByVal pValues() As Object, ByVal pAction As Func(Of MySqlCommand, Object)) As Object
        Using conn As New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
            conn.Open()
            Using c As New MySqlCommand(psSQL, conn)
                For i As Integer = 0 To pValues.Length - 1
                    c.Parameters.AddWithValue("@p" & i, pValues(i))
                Next
                Return pAction(c)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Empties the tables the tests write to.
    ''' </summary>
    Public Sub Reset(ByVal ParamArray psTables() As String)
        For Each t As String In psTables
            Exec("DELETE FROM " & t)
        Next
    End Sub

    ''' <summary>
    ''' A herb with the given stock at location 1 (this clinic) and 2.
    ''' </summary>
    Public Sub AddHerb(ByVal psID As String, ByVal psName As String, ByVal psBrand As String, ByVal pdStock As Decimal,
                       Optional ByVal pdWeight As Decimal = 1, Optional ByVal piType As Integer = 1, Optional ByVal pdMinStk As Decimal = 0,
                       Optional ByVal pdOtherStock As Decimal = 0, Optional ByVal psBarcode As String = "", Optional ByVal pdRatio As Decimal = 1)
        Exec("INSERT INTO herb (herb_id, herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, herb_brand_tc, herb_brand_sc, herb_brand_en," &
             " herb_type, herb_weight, herb_ratio, herb_min_stk, herb_max_stk, herb_barcode, herb_pres_unit_tc, herb_stk_unit_tc)" &
             " VALUES (@p0, @p1, @p1, @p1, @p1, @p2, @p2, @p2, @p3, @p4, @p5, @p6, @p6 * 3, @p7, '克', '瓶')",
             psID, psName, psBrand, piType, pdWeight, pdRatio, pdMinStk, psBarcode)
        Exec("INSERT INTO current_stock VALUES (1, @p0, @p1), (2, @p0, @p2)", psID, pdStock, pdOtherStock)
    End Sub

    Public Function Stock(ByVal psHerbID As String, Optional ByVal piLocation As Integer = 1) As Decimal
        Return CDec(Scalar("SELECT currentStk_herb_stk FROM current_stock WHERE herb_id = @p0 AND location_id = @p1", psHerbID, piLocation))
    End Function

    ''' <summary>
    ''' The barcode field map of the scans the tests make: "herb,batch,yyyyMMdd expiry,weight,ratio,
    ''' bottle,country,version", each field at its position in the split scan.
    ''' </summary>
    Public Function Barcodes() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("dynBar_name")
        dt.Columns.Add("dynBar_val")
        For Each s As String In {"batch_no", "expiry_date", "weight", "ratio", "bottle_id", "country", "version"}
            dt.Rows.Add(s, dt.Rows.Count + 1)
        Next
        dt.Rows.Add("expiry_date_format", "yyyyMMdd")
        Return dt
    End Function

    ''' <summary>
    ''' What the classes' Try blocks have logged so far.
    ''' </summary>
    Public Function ErrorLog() As String
        Dim sPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        Return If(IO.File.Exists(sPath), IO.File.ReadAllText(sPath), "")
    End Function

End Module

''' <summary>
''' Records the message boxes shown while it lives and answers them: a YesNo box with Yes or No,
''' any other box by closing it. A Timer on the test's thread ticks inside the box's modal loop.
''' </summary>
Public Class MsgBoxes
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly mbYes As Boolean
    Private WithEvents mTimer As New Timer With {.Interval = 20}

    Public Sub New(Optional ByVal pbYes As Boolean = True)
        mbYes = pbYes
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name <> "MessageBoxForm" Then Continue For
            Texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
            Dim answer As Button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = If(mbYes, "Yes", "No"))
            If answer IsNot Nothing Then answer.PerformClick() Else f.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub

End Class

''' <summary>
''' A test class that reads what the classes' Try blocks log while its test runs.
''' </summary>
Public MustInherit Class LoggedTest

    Private ReadOnly miLog As Integer = ErrorLog().Length

    ''' <summary>
    ''' What the classes logged since the test class was made.
    ''' </summary>
    Protected Function NewLog() As String
        Return ErrorLog().Substring(miLog)
    End Function

    Protected Sub NoNewErrors()
        Assert.Equal("", NewLog())
    End Sub

End Class
