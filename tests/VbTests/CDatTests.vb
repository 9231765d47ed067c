Imports System.Data
Imports System.Windows.Forms.DataVisualization.Charting
Imports CDat

Public Class CDatTests
    ''' <summary>
    ''' xUnit creates a new test class instance for each test, so a TempUnit set in one test does
    ''' not carry into another.
    ''' </summary>
    Private ReadOnly F As New CFunctions()

    ''' <summary>
    ''' The points get X values of 0, 0.5, 1 and so on, half their index. The series is added to the
    ''' chart and also returned so the test can read it back.
    ''' </summary>
    Private Shared Function Spline(chart As Chart, name As String, ParamArray y As Double()) As Series
        Dim s As New Series(name) With {.ChartType = SeriesChartType.Spline}
        For i = 0 To y.Length - 1
            s.Points.AddXY(i * 0.5, y(i))
        Next
        chart.Series.Add(s)
        Return s
    End Function

    ''' <summary>
    ''' Only each point's first Y value is read. Every point built here holds exactly one.
    ''' </summary>
    Private Shared Function Ys(s As Series) As Double()
        Return s.Points.Select(Function(p) p.YValues(0)).ToArray()
    End Function

    ''' <summary>
    ''' Each of the 17 Double columns holds c*100 + r + 1, so column 8 reads 801, 802, and so on,
    ''' and every value shows which cell it came from.
    ''' </summary>
    Private Shared Function Table(rows As Integer) As DataTable
        Dim dt As New DataTable()
        For c = 0 To 16
            dt.Columns.Add("c" & c, GetType(Double))
        Next
        For r = 0 To rows - 1
            dt.Rows.Add(Enumerable.Range(0, 17).Select(Function(c) CObj(c * 100 + r + 1)).ToArray())
        Next
        Return dt
    End Function

    <Fact>
    Public Sub TemperaturesInEachUnit()
        ' With the default unit 100 comes back as 100C. Unit 1 gives 212F, and a rate of rise of
        ' 10 gives 18F, scaled by 1.8 with no 32 offset.
        Assert.Equal("100C", F.Deg(100))
        F.TempUnit = 1
        Assert.Equal({"212F", "212", "18F", "F"}, {F.Deg(100), F.Deg(100, False), F.Deg(10, isROR:=True), F.Deg(0, JustShowType:=True)})
        F.TempUnit = 2
        Assert.Equal("373.15K", F.Deg(100))
        ' 100F works out to 37.777..., which is expected as 37.78.
        Assert.Equal({100.0, 37.78}, {F.fahrenheitToCelcius(212), F.fahrenheitToCelcius(100)})
    End Sub

    <Fact>
    Public Sub TimesAndNumbers()
        ' 125 seconds reads as 02:05, and TimeToInt parses the hours form back to 125.
        Assert.Equal("02:05", F.ConvertToTime(125))
        Assert.Equal(125.0, F.TimeToInt("00:02:05"))
        ' CleanInt gives 0 for blank text and -1 for text that is not a number. PadInteger writes
        ' four digits but turns 0 into a single space.
        Assert.Equal({42.0, 0.0, -1.0}, {F.CleanInt("0042"), F.CleanInt(" "), F.CleanInt("abc")})
        Assert.Equal({"0042", " "}, {F.PadInteger(42), F.PadInteger(0)})
    End Sub

    <Fact>
    Public Sub ProfileLettersGoBothWays()
        ' Letters 1 to 26 must survive the round trip. The spot checks show 10 maps to A, 15 to Q,
        ' 20 to Q2 and 99 to an empty string.
        For n = 1 To 26
            Assert.Equal(n, F.LetterToInt(F.IntToLetter(n)))
        Next
        Assert.Equal({"A", "Q", "Q2", ""}, {F.IntToLetter(10), F.IntToLetter(15), F.IntToLetter(20), F.IntToLetter(99)})
        Assert.Equal(0, F.LetterToInt("unknown"))
    End Sub

    <Fact>
    Public Sub CalcModeFindsTheCommonestValue()
        ' 3 occurs three times, more than 2, which occurs twice. An empty list returns -22.
        Assert.Equal(3.0, F.CalcMode(New List(Of Double) From {3, 1, 3, 2, 2, 3}))
        Assert.Equal(-22.0, F.CalcMode(New List(Of Double)))
    End Sub

    <Fact>
    Public Sub LeastSquaresFitsALine()
        Dim smoothing As New CFunctions.Smoothing()
        Dim points = Enumerable.Range(0, 4).Select(Function(x) New CFunctions.Smoothing.sPoint With {.X = x, .Y = 1 + 2 * x}).ToList()
        ' Points on y = 1 + 2x fit exactly at degree 1, so the coefficients come back constant
        ' first, then slope. F at x = 4 gives 1 + 8 = 9, and the squared error is 0. The third
        ' Assert argument is the number of decimal places compared.
        Dim coeffs = smoothing.FindPolynomialLeastSquaresFit(points, 1)
        Assert.Equal(1.0, coeffs(0), 9)
        Assert.Equal(2.0, coeffs(1), 9)
        Assert.Equal(9.0, smoothing.F(coeffs, 4), 9)
        Assert.Equal(0.0, smoothing.ErrorSquared(points, coeffs), 9)
    End Sub

    <Fact>
    Public Sub SmoothGraphAveragesSplineSeriesOnlyOrTheOneNamed()
        Dim chart As New Chart()
        Dim a = Spline(chart, "A", 1, 2, 3, 4, 5, 6)
        Dim b = Spline(chart, "B", 1, 2, 3, 4, 5, 6)
        Dim column = Spline(chart, "C", 1, 2, 3, 4, 5, 6)
        column.ChartType = SeriesChartType.Column
        ' Named B, only that series is smoothed, in blocks of two: 1 and 2 become 1.5, 3 and 4
        ' become 3.5. A stays as it was.
        F.SmoothGraph(chart, 2, "B")
        Assert.Equal({1.0, 2, 3, 4, 5, 6}, Ys(a))
        Assert.Equal({1.5, 1.5, 3.5, 3.5, 5.5, 5.5}, Ys(b))
        ' With no name every Spline series is smoothed in blocks of three: (1+2+3)/3 = 2 and
        ' (4+5+6)/3 = 5. The Column series is skipped.
        F.SmoothGraph(chart, 3)
        Assert.Equal({2.0, 2, 2, 5, 5, 5}, Ys(a))
        Assert.Equal({1.0, 2, 3, 4, 5, 6}, Ys(column))
        ' Each block of three becomes its least squares line: 1, 4, 1 lies about the flat line at 2.
        Dim d = Spline(chart, "D", 1, 4, 1, 10, 12, 14)
        ' Only D changes. 10, 12, 14 already lies on a line, so it stays. Values are rounded to
        ' nine places because the fit works in floating point.
        F.SmoothGraphNEW(chart, 3, "D")
        Assert.Equal({2.0, 2, 2, 10, 12, 14}, Ys(d).Select(Function(y) Math.Round(y, 9)))
        Assert.Equal({2.0, 2, 2, 5, 5, 5}, Ys(a))
        Assert.Equal({1.0, 2, 3, 4, 5, 6}, Ys(column))
    End Sub

    <Fact>
    Public Sub SmoothingADataTable()
        Dim dt = Table(6)
        ' SmoothDTAsDT returns a smoothed copy and leaves dt unchanged. Rows 2 and 3 of column 11
        ' hold 1103 and 1104, which average to 1103.5.
        Dim copy = F.SmoothDTAsDT(dt, 2)
        Assert.Equal({801.0, 802.0, 803.0}, {dt.Rows(0)(8), dt.Rows(1)(8), dt.Rows(2)(8)})
        Assert.Equal({801.5, 801.5, 803.5, 1101.5, 1103.5}, {copy.Rows(0)(8), copy.Rows(1)(8), copy.Rows(2)(8), copy.Rows(0)(11), copy.Rows(3)(11)})
        ' With True, SmoothDT changes dt in place. Column 12 rows 0 to 2 hold 1201, 1202 and 1203,
        ' which average to 1202. Column 15 rows 3 to 5 average to 1505.
        F.SmoothDT(dt, 3, True)
        Assert.Equal({1202.0, 1202.0, 1505.0, 1202.0}, {dt.Rows(0)(12), dt.Rows(2)(12), dt.Rows(3)(15), dt.Rows(1)(12)})
        Dim chart As New Chart()
        chart.Series.Add(New Series("RoR"))
        ' Column 13 is averaged in pairs into the RoR series, 1301 and 1302 giving 1301.5. The
        ' points' X values count from 1.
        F.SmoothGraphSeriesFromDT(chart, "RoR", Table(4), Table(4), 13, 2)
        Assert.Equal({1301.5, 1301.5, 1303.5, 1303.5}, Ys(chart.Series("RoR")))
        Assert.Equal({1.0, 2, 3, 4}, chart.Series("RoR").Points.Select(Function(p) p.XValue))
    End Sub

    <Fact>
    Public Sub TrendsTakeEveryNthPoint()
        Dim chart As New Chart()
        Spline(chart, "Temp", 10, 20, 30, 40, 50, 60, 70, 80)
        Dim trend = Spline(chart, "Trend", 99)
        ' Every third Temp point replaces Trend's single 99 and keeps its source X: 0, 1.5 and 3.
        F.TrendGraphFromGraph(chart, "Temp", "Trend", 3)
        Assert.Equal({10.0, 40, 70}, Ys(trend))
        Assert.Equal({0.0, 1.5, 3.0}, trend.Points.Select(Function(p) p.XValue))
        ' Rows 0, 2 and 4 of column 8 refill Trend, again replacing what it held before.
        F.TrendGraphFromDataTable(Table(5), chart, 0, 8, "Trend", 2)
        Assert.Equal({801.0, 803, 805}, Ys(trend))
    End Sub

    <Fact>
    Public Sub ChartToDataSetAndGasFanBack()
        Dim chart As New Chart()
        ' Each series holds its name's length and one more, so any value in the result shows which
        ' series it came from.
        For Each name In {"B2pFlBz", "B2pFlBzTemp", "B2pFlBzCPM", "B2pFlBzRoR", "B2pTm", "B2pGas", "B2pFan", "CauldronBT", "CauldronET", "B2pDrum"}
            Spline(chart, name, name.Length, name.Length + 1)
        Next
        Dim orig As New DataSet()
        orig.Tables.Add(Table(2))
        orig.Tables(0).TableName = "dt_Cauldron"
        Dim ds = F.UpdateGraphToDS(chart, New Chart(), False, orig)
        Assert.Equal({"0", "0.5"}, ds.Tables("dt_Probat").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        ' dt_Cauldron's row starts with B2pFlBzTemp's 11, and its last eight entries are orig's
        ' row 0 values from column 8 on.
        Assert.Equal({"11", "10", "10", "5", "6", "6", "10", "10", "801", "901", "1001", "1101", "1201", "1301", "1401", "1501"},
                     ds.Tables("dt_Cauldron").Rows(0).ItemArray)
        Dim gasFan = F.UpdateGasFan(chart, orig)
        ' B2pGas's and B2pFan's second points, 6 + 1, land in row 1 columns 4 and 5, and B2pDrum's
        ' 8 lands in column 16. Afterwards orig's row 0 column 4 still reads 401.
        Assert.Equal({7.0, 7.0, 8.0}, {gasFan.Tables("dt_Cauldron").Rows(1)(4), gasFan.Tables("dt_Cauldron").Rows(1)(5), gasFan.Tables("dt_Cauldron").Rows(1)(16)})
        Assert.Equal(401.0, orig.Tables("dt_Cauldron").Rows(0)(4))
    End Sub

    <Theory>
    <InlineData(False, "B2pFlBzTemp", "MiscPoints", "TP:  01:00")>
    <InlineData(True, "CompareTemp", "CompareMiscPoints", "TP: 01:00")>
    Public Sub FindTurnPointMarksTheLowestTemperature(compare As Boolean, temps As String, markers As String, tip As String)
        Dim charts = {New Chart(), New Chart()}
        For Each c In charts
            c.ChartAreas.Add(New ChartArea("ChartArea1"))
            c.Series.Add(New Series(markers))
        Next
        charts(0).ChartAreas(0).AxisY.Maximum = 300
        charts(1).ChartAreas(0).AxisY.Maximum = 50
        Spline(charts(0), temps, 200, 150, 120, 130, 180)
        Dim tp = F.FindTurnPoint(charts(0), charts(1), compare)
        ' The lowest temperature, 120, is at index 2. Time reports that index, while the marker
        ' takes the point's X of 1.0 and sits at each chart's own Y axis maximum.
        Assert.Equal({2.0, 120.0}, {tp.Time, tp.Temp})
        For Each c In charts
            Dim mark = c.Series(markers).Points.Single()
            Assert.Equal({1.0, c.ChartAreas(0).AxisY.Maximum}, {mark.XValue, mark.YValues(0)})
            Assert.Equal(tip, mark.ToolTip)
        Next
    End Sub

    <Fact>
    Public Sub NotesBecomeOneString()
        Dim chart As New Chart()
        Dim notes = Spline(chart, "ProfileString", 0, 0)
        notes.Points(0).ToolTip = "Yellow" & vbCrLf & "early"
        notes.Points(1).ToolTip = "First crack"
        ' Each point is written as Rules:, then its X value and tooltip, and the tooltip's line
        ' break becomes a space. One more Rules: closes the string.
        Assert.Equal("Rules:0,Yellow earlyRules:0.5,First crackRules:", F.NotestoString(chart))
    End Sub

    <Fact>
    Public Sub AesRoundTrip()
        Dim secret = F.AES_Encrypt("roast profile 42", "beans")
        Assert.NotEqual("roast profile 42", secret)
        ' The same text and password always give the same ciphertext, and a different password
        ' gives a different one.
        Assert.Equal(secret, F.AES_Encrypt("roast profile 42", "beans"))
        Assert.Equal("roast profile 42", F.AES_Decrypt(secret, "beans"))
        Assert.NotEqual(secret, F.AES_Encrypt("roast profile 42", "beans2"))
    End Sub

    <Theory>
    <InlineData(0, "200C", "220C")>
    <InlineData(1, "392F", "428F")>
    Public Sub RulesFromAListViewToItemsAndAString(unit As Integer, fromText As String, toText As String)
        Dim list As New ListView()
        list.Items.Add(New ListViewItem({"Active", fromText, toText, "50%", "60%", "70%", "2"}))
        list.Items.Add(New ListViewItem({"", fromText, toText, "5%", "6%", "7%", "1"}))
        ' The rules come out the same from either unit: degree strings are read back as numbers,
        ' percent signs are dropped, and Active becomes 1 while blank becomes 0.
        Dim rules = F.ListviewToRules(list, unit)
        Dim text = F.RulesToString(rules)
        Assert.Equal("Rules:1,200,220,50,60,70,2Rules:0,200,220,5,6,7,1Rules:", text)
        ' The string form must survive the round trip through StringToRules.
        Assert.Equal(text, F.RulesToString(F.StringToRules(text)))
        Dim items = F.RulesToListviewItems(rules, unit)
        ' When rules turn back into items, degrees are written with Deg in the list's unit.
        Assert.Equal({"Active", F.Deg(200, True, False, 0), F.Deg(220, True, False, 0), "50%", "60%", "70%", "2"}, items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
        Assert.Equal("", items(1).Text)
        list.Items.Clear()
        list.Items.AddRange(items.ToArray())
        ' Reading the rebuilt items gives the same string again, so the trip from list to rules to
        ' items to list keeps every field.
        Assert.Equal(text, F.RulesToString(F.ListviewToRules(list, unit)))
    End Sub
End Class
