Imports System.Data
Imports System.Windows.Forms.DataVisualization.Charting
Imports CDat

''' <summary>
''' Makes a short roast (a chart and a data table), calls one CFunctions function of each group and
''' prints what came back.
''' </summary>
Module Charts
    Sub Run()
        Dim f As New CFunctions With {.TempUnit = 1}
        Dim chart As New Chart()
        chart.ChartAreas.Add(New ChartArea("ChartArea1"))
        chart.ChartAreas(0).AxisY.Maximum = 300
        ' The CFunctions calls below find these series by name, so the names must match.
        For Each name In {"B2pFlBzTemp", "Trend", "MiscPoints", "ProfileString"}
            chart.Series.Add(New Series(name) With {.ChartType = SeriesChartType.Spline})
        Next
        ' There are eight readings, 0.5 apart on the x axis, falling to 105 at index 3 and rising
        ' again, with the last at x 3.5.
        Dim temps = {200.0, 160, 120, 105, 110, 130, 150, 170}
        For i = 0 To temps.Length - 1
            chart.Series("B2pFlBzTemp").Points.AddXY(i * 0.5, temps(i))
        Next
        ' ProfileString holds a single point at the last x, 3.5, carrying a tooltip text.
        chart.Series("ProfileString").Points.AddXY(3.5, 0)
        chart.Series("ProfileString").Points(0).ToolTip = "Yellow"
        Dim table As New DataTable()
        For c = 0 To 15
            table.Columns.Add("c" & c, GetType(Double))
        Next
        For r = 0 To 5
            ' Cell (r, c) holds r * 2 + c, stored as Double, so column 8 runs 8, 10, 12, 14, 16,
            ' 18.
            table.Rows.Add(Enumerable.Range(0, 16).Select(Function(c) CObj(r * 2 + c)).ToArray())
        Next

        Console.WriteLine("temperature 100 C in F: {0}, rate of rise 10 C/min: {1}, 212 F in C: {2}", f.Deg(100), f.Deg(10, isROR:=True), f.fahrenheitToCelcius(212))
        Console.WriteLine("125 s: {0}, 00:02:05: {1} s, CleanInt(""0042""): {2}, PadInteger(42): {3}", f.ConvertToTime(125), f.TimeToInt("00:02:05"), f.CleanInt("0042"), f.PadInteger(42))
        Console.WriteLine("profile 10: {0}, profile ""RoR"": {1}", f.IntToLetter(10), f.LetterToInt("RoR"))
        ' In this list the value 3 occurs twice and every other value once.
        Console.WriteLine("mode of 3 1 3 2: {0}", f.CalcMode(New List(Of Double) From {3, 1, 3, 2}))
        Dim smoothing As New CFunctions.Smoothing()
        ' X is the index 0 to 7, not the chart's x, so 3.5 below lies between indices 3 and 4,
        ' while chart x 3.5 is index 7.
        Dim points = Enumerable.Range(0, temps.Length).Select(Function(i) New CFunctions.Smoothing.sPoint With {.X = i, .Y = temps(i)}).ToList()
        Dim coeffs = smoothing.FindPolynomialLeastSquaresFit(points, 2)
        Console.WriteLine("quadratic fit: {0}, at 3.5: {1:0.00}, error squared {2:0.00}", String.Join(" ", coeffs.Select(Function(c) c.ToString("0.00"))), smoothing.F(coeffs, 3.5), smoothing.ErrorSquared(points, coeffs))
        Dim tp = f.FindTurnPoint(chart)
        ' Point 0 of MiscPoints is read after the call, so FindTurnPoint must have added a point
        ' there or this line throws.
        Console.WriteLine("turn point: index {0}, {1} C, marked at {2}", tp.Time, tp.Temp, chart.Series("MiscPoints").Points(0).ToolTip)
        ' This runs before SmoothGraph on the same series, so the trend is built from the
        ' unsmoothed readings.
        f.TrendGraphFromGraph(chart, "B2pFlBzTemp", "Trend", 3)
        Console.WriteLine("trend of every 3rd point: {0}", String.Join(" ", chart.Series("Trend").Points.Select(Function(p) p.YValues(0))))
        f.SmoothGraph(chart, 2, "B2pFlBzTemp")
        Console.WriteLine("temperatures smoothed in twos: {0}", String.Join(" ", chart.Series("B2pFlBzTemp").Points.Select(Function(p) p.YValues(0))))
        Dim smoothed = f.SmoothDTAsDT(table, 3)
        ' Column 8 of the source table held 8 to 18 in steps of 2, which the printed values can be
        ' compared against.
        Console.WriteLine("column 8 smoothed in threes: {0}", String.Join(" ", smoothed.Rows.Cast(Of DataRow).Select(Function(r) r(8))))
        Console.WriteLine("notes: {0}", f.NotestoString(chart))
        Dim secret = f.AES_Encrypt("roast profile", "beans")
        Console.WriteLine("AES: {0} -> {1}", secret, f.AES_Decrypt(secret, "beans"))
        ' The string holds seven comma-separated numbers between two Rules: markers, the same
        ' count as the Rule fields set in the settings example.
        Dim rules = f.StringToRules("Rules:1,200,220,50,60,70,2Rules:")
        ' The (0) takes the first list view item, so the parsed rules must yield at least one.
        Console.WriteLine("rule as list view row: {0}", String.Join(" | ", f.RulesToListviewItems(rules, 1)(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)))
    End Sub
End Module
