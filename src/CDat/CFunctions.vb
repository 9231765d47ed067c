Imports System.Security.Cryptography
Imports System.Windows.Forms.DataVisualization.Charting

''' <summary>
''' Groups helpers for temperature units, time text, chart and table smoothing, profile table
''' building and rule serialization. The state shared between calls is TempUnit, which Deg reads and
''' RulesToListviewItems overwrites.
''' </summary>
Public Class CFunctions
    Private intReserved As Integer
    ''' <summary>
    ''' 0 is Celsius, 1 is Fahrenheit and 2 is Kelvin. Deg treats any other value as Celsius.
    ''' RulesToListviewItems sets this field as a side effect, so later Deg calls on the same
    ''' instance use the unit it was given.
    ''' </summary>
    Public TempUnit As Integer = 0

    ''' <summary>
    ''' One roasting rule. Temperatures are held in whole degrees Celsius whatever the display unit,
    ''' because ListviewToRules converts into Celsius and RulesToListviewItems converts back out
    ''' through Deg. All fields are Integer, so converted values are rounded when assigned.
    ''' </summary>
    Public Class Rule
        ''' <summary>
        ''' ListviewToRules stores 1 or 0 here. RulesToListviewItems shows any nonzero value as
        ''' active.
        ''' </summary>
        Public isEnabled As Integer
        Public FromTemp As Integer
        Public ToTemp As Integer
        Public Gas As Integer
        Public Fan As Integer
        Public DrumSpeed As Integer
        ''' <summary>
        ''' Stored and shown without a unit suffix, unlike the other fields in the list view.
        ''' </summary>
        Public Instances As Integer
    End Class

    ''' <summary>
    ''' Holds no state. FindPolynomialLeastSquaresFit builds the normal equations,
    ''' GaussEliminationLS solves them and F evaluates the resulting polynomial. SmoothGraphNEW uses
    ''' this class with degree 1.
    ''' </summary>
    Public Class Smoothing
        'least squares regression

        Public Class sPoint
            ''' <summary>
            ''' One sample passed to the fit.
            ''' </summary>
            Public X As Double
            Public Y As Double

        End Class
        ''' <summary>
        ''' Coefficients are ordered lowest power first. A running power of x is kept instead of
        ''' raising x for each term. An empty list gives 0. Example: coeffs {1.5, 0.5} at x = 2
        ''' gives 1.5*1 + 0.5*2 = 2.5.
        ''' </summary>
        Public Function F(ByVal coeffs As List(Of Double), ByVal x As Double) As Double
            ' Calculate F(x) for the polynimial
            ' coeffs[0] + coeffs[1]*x + coeffs[2]*x^2 ....

            F = 0
            Dim x_pow As Double = 1
            Dim i As Int32
            For i = 0 To coeffs.Count - 1
                F += x_pow * coeffs(i)
                x_pow *= x
            Next i
        End Function
        ''' <summary>
        ''' Sums (Y − F(X))² over all points. The result is 0 for an empty list or for a polynomial
        ''' that passes through every point.
        ''' </summary>
        Public Function ErrorSquared(ByVal points As List(Of sPoint), ByVal coeffs As List(Of Double)) As Double
            Dim diff As Double

            ErrorSquared = 0
            For Each pt As sPoint In points
                diff = pt.Y - F(coeffs, pt.X)
                ErrorSquared = ErrorSquared + diff * diff
            Next pt
        End Function

        Public Function FindPolynomialLeastSquaresFit(ByVal points As List(Of sPoint), ByVal degree As Integer) As List(Of Double)
            ' Return the best fit polynomial of the given degree.
            ' In this array:
            ' Sum{k=0 to n}(F(x[k])*x[k]^j) = Sum(y[k]*x[k]^j)
            '
            ' Sum(F(x[k])*x[k]^j) = Sum(((Sum(i=0 to m)(a[i]*x[k]^i))*x[k]^j)
            '                    = Sum(Sum(i=0 to m)(a[i]*x[k]^i)*x[k]^j)
            '                    = Sum(Sum(i=0 to m)(a[i]*x[k]^(i+j)))
            '                    = Sum(i=0 to m)(a[i]*Sum(x[k]^(i+j)))
            Dim i, j As Integer
            ' Augmented matrix with one normal equation per power j, so degree+1 rows. It has
            ' degree+2 columns, the last holding the right-hand side. VB array bounds are upper
            ' indices, hence (degree, degree+1).
            Dim m(degree, degree + 1) As Double

            For j = 0 To degree
                m(j, degree + 1) = 0

                For Each pt As sPoint In points
                    ' Both sides are stored negated. Multiplying a whole equation by −1 leaves its
                    ' solution unchanged, so the coefficients still come out with the right sign.
                    m(j, degree + 1) -= (pt.X ^ j) * pt.Y
                Next pt
                For i = 0 To degree
                    m(j, i) = 0
                    For Each pt As sPoint In points
                        ' Entry (j,i) is Σ x^(i+j), so the matrix is symmetric. VB's ^ gives 0^0 =
                        ' 1, so a point at X = 0 still counts in the constant term. Example with
                        ' degree 1 and points (0,1), (1,3), (2,2): the equations are 3a+3b=6 and
                        ' 3a+5b=7 (signs aside), giving a = 1.5 and b = 0.5.
                        m(j, i) -= pt.X ^ (i + j)
                    Next pt
                Next i
            Next j
            ' Returns degree+1 coefficients, lowest power first, which is the order F expects. If
            ' elimination finds no nonzero pivot, its ArithmeticException passes through to the
            ' caller.
            Return GaussEliminationLS(m).ToList
        End Function

        ''' <summary>
        ''' Gauss-Jordan elimination done in place. For each column it scales the pivot row so the
        ''' pivot becomes 1, then subtracts that row from every other row. This leaves the identity
        ''' on the left and the solution in the last column. The caller's array is overwritten.
        ''' </summary>
        Private Function GaussEliminationLS(ByVal m As Double(,)) As Double()
            Dim i, j, k, numRows, numCols As Integer
            Dim tmp, pivotVal, factor As Double

            ' GetUpperBound returns the last index, so numRows is the row count minus one and
            ' numCols is the right-hand-side column. The loops below use inclusive To bounds.
            numRows = m.GetUpperBound(0)
            numCols = m.GetUpperBound(1)

            For i = 0 To numRows
                ' make sure the pivot is not zero
                If m(i, i) = 0 Then
                    ' A swap happens only for a pivot that is exactly zero, using the first row
                    ' below with a nonzero entry in this column. Columns left of i are already
                    ' zero in both rows, so swapping starts at k = i.
                    For j = i + 1 To numRows
                        If m(j, i) <> 0 Then
                            For k = i To numCols
                                tmp = m(i, k)
                                m(i, k) = m(j, k)
                                m(j, k) = tmp
                            Next k
                            Exit For
                        End If
                    Next j
                End If

                pivotVal = m(i, i)
                ' No row below could supply a nonzero pivot, so this column has no unique
                ' solution.
                If (pivotVal = 0) Then
                    Throw New ArithmeticException(String.Format("Matrix is singular at row {0}.", m.GetUpperBound(0) - 1))
                End If

                For k = i To numCols
                    m(i, k) /= pivotVal
                Next k

                ' Rows above the pivot are cleared as well as rows below, so no back-substitution
                ' pass is needed.
                For j = 0 To numRows
                    If j <> i Then
                        factor = m(j, i)
                        For k = 0 To numCols
                            m(j, k) -= m(i, k) * factor
                        Next k
                    End If
                Next j
            Next i

            ' Each row now reads 1 on the diagonal and 0 elsewhere on the left, so the last column
            ' is the solution directly.
            Dim x(numRows) As Double
            For i = 0 To numRows
                x(i) = m(i, numCols)
            Next i

            Return x
        End Function

    End Class

    ''' <summary>
    ''' Reads a field in the format PadInteger writes. " " and "," mean 0, leading zeros are
    ''' dropped, and any conversion failure returns −1. Examples: "0007" gives 7, "0000" gives 0, "
    ''' " gives 0, "" gives −1 because CDbl("") throws, and Nothing gives −1 because TrimStart
    ''' throws. The result is a Double.
    ''' </summary>
    Public Function CleanInt(ByVal strval As String) As Double
        Try
            Dim tmpstr As String
            If strval = " " Or strval = "," Then
                tmpstr = "0"
            Else
                tmpstr = strval.TrimStart("0")
                ' "0" and "0000" trim to nothing and stand for 0.
                If tmpstr = "" And strval <> "" Then tmpstr = "0"
            End If

            Return CDbl(tmpstr)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 0 becomes a single space, which CleanInt reads back as 0. Other values are left-padded with
    ''' zeros to four characters: 7 becomes "0007", while 12345 stays "12345".
    ''' </summary>
    Public Function PadInteger(ByVal intVal As Double) As String
        If intVal = 0 Then
            Return " "
        Else
            Return intVal.ToString.PadLeft(4, "0")
        End If
    End Function

    ''' <summary>
    ''' Maps profile numbers 1 to 26 to names. LetterToInt is its exact inverse over these 26 pairs,
    ''' so any of them survives a round trip. Unknown numbers give "", which LetterToInt maps to 0.
    ''' </summary>
    Public Function IntToLetter(ByVal ProfNum As Integer) As String
        Select Case ProfNum
            Case 10 : Return "A"
            Case 24 : Return "B"
            Case 16 : Return "Double Q"
            Case 2 : Return "E2"
            Case 9 : Return "Quick Done"
            Case 23 : Return "RoR"
            Case 12 : Return "Q Drum"
            Case 22 : Return "Timer"
            Case 11 : Return "Bat"
            Case 26 : Return "ZUpperFanOnly"
            Case 3 : Return "L"
            Case 18 : Return "Q No Drum"
            Case 13 : Return "G"
            Case 20 : Return "Q2"
            Case 14 : Return "P"
            Case 7 : Return "SssH1"
            Case 15 : Return "Q"
            Case 25 : Return "ZDebug"
            Case 5 : Return "K"
            Case 8 : Return "SssH2"
            Case 1 : Return "A2"
            Case 6 : Return "J"
            Case 17 : Return "Q D2 D1"
            Case 4 : Return "E"
            Case 21 : Return "M"
            Case 19 : Return "Coffee"
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Matches the exact text. Any unlisted text, including "", gives 0. Entries here must stay
    ''' paired with IntToLetter so the round trip keeps working.
    ''' </summary>
    Public Function LetterToInt(ByVal Letter As String) As Integer

        Select Case Letter
            Case "B" : Return 24
            Case "A" : Return 10
            Case "E" : Return 4
            Case "Q No Drum" : Return 18
            Case "Quick Done" : Return 9
            Case "K" : Return 5
            Case "J" : Return 6
            Case "RoR" : Return 23
            Case "Q Drum" : Return 12
            Case "Timer" : Return 22
            Case "Bat" : Return 11
            Case "ZUpperFanOnly" : Return 26
            Case "L" : Return 3
            Case "Q" : Return 15
            Case "G" : Return 13
            Case "Q2" : Return 20
            Case "P" : Return 14
            Case "SssH1" : Return 7
            Case "Double Q" : Return 16
            Case "ZDebug" : Return 25
            Case "A2" : Return 1
            Case "Coffee" : Return 19
            Case "E2" : Return 2
            Case "SssH2" : Return 8
            Case "M" : Return 21
            Case "Q D2 D1" : Return 17

            Case Else : Return 0
        End Select
    End Function
    ''' <summary>
    ''' Builds mm:ss from the Minutes and Seconds components of the TimeSpan. Whole hours are not
    ''' shown and fractions of a second are cut: 65.9 gives "01:05" and 3725 gives "02:05".
    ''' TimeSpan.FromSeconds throws for NaN or out-of-range input.
    ''' </summary>
    Public Function ConvertToTime(ByVal Secval As Double) As String
        Dim ts As TimeSpan = TimeSpan.FromSeconds(Secval)
        Return ts.Minutes.ToString.PadLeft(2, "0") & ":" & ts.Seconds.ToString.PadLeft(2, "0")
    End Function

    ''' <summary>
    ''' Returns TotalSeconds, including any fraction. TimeSpan.Parse reads two-part text such as
    ''' "01:30" as hours and minutes, giving 5400. Unparseable text throws FormatException, which is
    ''' not caught here.
    ''' </summary>
    Public Function TimeToInt(ByVal Timeval As String) As Double
        Dim ts As TimeSpan = TimeSpan.Parse(Timeval)
        Return ts.TotalSeconds
    End Function
    ''' <summary>
    ''' Converts a Celsius value to the TempUnit unit and formats it. In Fahrenheit, 200 gives
    ''' "392F", or "392" with ShowUnit False. isROR drops the +32 offset in Fahrenheit because a
    ''' rate is a temperature difference: 10 C/min gives 18. JustShowType returns only the unit
    ''' letter.
    ''' </summary>
    Public Function Deg(ByVal Celcius As Double, Optional ByVal ShowUnit As Boolean = True, Optional ByVal JustShowType As Boolean = False, Optional ByVal decimals As Integer = 2, Optional ByVal isROR As Boolean = False) As String
        Dim tmpdbl As Double
        Dim strUnit As String

        strUnit = "C"

        Select Case TempUnit
            Case 0 '"C"
                tmpdbl = Celcius
            Case 1 '"F"
                tmpdbl = (Celcius * 1.8) + 32
                If isROR Then
                    tmpdbl = Celcius * 1.8
                End If
                strUnit = "F"
            Case 2 '"K"
                tmpdbl = Celcius + 273.15
                strUnit = "K"
            Case Else
                tmpdbl = Celcius
        End Select
        ' Math.Round rounds midpoints to even. Because rounding happens before formatting,
        ' decimals = 0 gives whole-number text that ListviewToRules can parse once it strips the
        ' unit letter.
        tmpdbl = Math.Round(tmpdbl, decimals)

        If JustShowType Then
            Return strUnit
        End If
        If ShowUnit Then
            Return tmpdbl & strUnit
        Else
            ' The Double is converted to String on return, using the current culture.
            Return tmpdbl
        End If

    End Function

    ''' <summary>
    ''' Sorts the caller's list in place, then counts runs of equal values. A run wins only when it
    ''' is strictly longer, so ties go to the smallest value. Example: {3,1,3,2,1} sorts to
    ''' {1,1,2,3,3}, with runs 1×2, 2×1 and 3×2, so the result is 1. An empty list makes Item(0)
    ''' throw and returns −22. A Nothing list fails at Sort, outside the Try.
    ''' </summary>
    Public Function CalcMode(ByVal NumList As List(Of Double)) As Double
        Dim count As Double
        Dim NewNumber As Double
        Dim ModeNumber As Double
        Dim ModeCount As Double

        'sort the number
        NumList.Sort()
        Try
            'Compare the  numbers
            Dim tmpnum As Double = NumList.Item(0)
            For i As Integer = 0 To NumList.Count - 1
                NewNumber = NumList.Item(i)
                If NewNumber = tmpnum Then
                    count = count + 1
                Else
                    If count > ModeCount Then
                        ModeNumber = tmpnum
                        ModeCount = count
                    End If
                    count = 1
                    tmpnum = NewNumber
                End If
            Next
            ' The loop closes a run only when a new value appears, so the last run is checked
            ' here.
            If count > ModeCount Then
                ModeNumber = tmpnum
                ModeCount = count
            End If
            Return ModeNumber
        Catch
            Return -22
        End Try
    End Function

    ''' <summary>
    ''' For each Spline series, or only the one named, replaces each non-overlapping block of
    ''' Sensitivity points with the block's mean Y and leaves X unchanged. A series needs at least 5
    ''' points. Example with Sensitivity 5 and 12 points: blocks 0–4 and 5–9 are averaged. The block
    ''' at 10 reads index 12 and throws, and the inner Catch ends that series, so points 10 and 11
    ''' keep their values. Other series are still processed.
    ''' </summary>
    Public Sub SmoothGraph(ByVal Graph As Chart, ByVal Sensitivity As Integer, Optional ByVal SpecificSeries As String = "")
        Dim i As Integer
        Dim q As Integer
        Dim j As Integer
        Dim ptMax As Integer
        Dim sum As Double

        Try
            For i = 0 To Graph.Series.Count - 1
                If Graph.Series(i).ChartType = Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline And (SpecificSeries = "" Or SpecificSeries = Graph.Series(i).Name) Then
                    ptMax = Graph.Series(i).Points.Count - 1
                    'find for the average of every 5,10 or whatever points
                    If ptMax > 3 Then
                        Dim vdiff As Integer = ptMax / Sensitivity
                        sum = 0
                        If ptMax > 1 Then
                            Try
                                For j = 0 To ptMax Step Sensitivity
                                    sum = 0 'reset average
                                    For q = 0 To Sensitivity - 1
                                        sum += Graph.Series(i).Points(j + q).YValues(0)
                                    Next
                                    sum = sum / Sensitivity

                                    'now change the values to the average
                                    For q = 0 To Sensitivity - 1
                                        Graph.Series(i).Points(j + q).YValues(0) = sum
                                    Next
                                Next
                            Catch
                            End Try
                        End If
                    End If
                End If
            Next


            ' The Y values were changed in place, so the chart is told to repaint.
            Graph.Invalidate()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Walks the same blocks as SmoothGraph but replaces each block with its least-squares straight
    ''' line, read at the points' own X values. The slope inside the block is kept instead of
    ''' flattened. Example: block (0,1), (1,3), (2,2) becomes 1.5, 2, 2.5. A fit or index failure
    ''' inside the inner Try stops the rest of that series.
    ''' </summary>
    Public Sub SmoothGraphNEW(ByVal Graph As Chart, ByVal Sensitivity As Integer, Optional ByVal SpecificSeries As String = "")
        Dim mySmooth As CFunctions.Smoothing
        Dim lstPoints As List(Of CFunctions.Smoothing.sPoint)
        Dim i As Integer
        Dim q As Integer
        Dim j As Integer
        Dim ptMax As Integer
        Dim myCurve As List(Of Double)
        Dim PointY As CFunctions.Smoothing.sPoint

        Try
            For i = 0 To Graph.Series.Count - 1
                If Graph.Series(i).ChartType = Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline And (SpecificSeries = "" Or SpecificSeries = Graph.Series(i).Name) Then
                    ptMax = Graph.Series(i).Points.Count - 1
                    'find for the average of every 5,10 or whatever points
                    If ptMax > 3 Then
                        Dim vdiff As Integer = ptMax / Sensitivity
                        If ptMax > 1 Then
                            Try
                                For j = 0 To ptMax Step Sensitivity
                                    mySmooth = New CFunctions.Smoothing
                                    lstPoints = New List(Of CFunctions.Smoothing.sPoint)
                                    For q = 0 To Sensitivity - 1
                                        PointY = New CFunctions.Smoothing.sPoint
                                        PointY.X = Graph.Series(i).Points(j + q).XValue
                                        PointY.Y = Graph.Series(i).Points(j + q).YValues(0)
                                        lstPoints.Add(PointY)
                                    Next
                                    ' Each block of Sensitivity points is replaced by its least squares line,
                                    ' read at the points' own X values.
                                    myCurve = mySmooth.FindPolynomialLeastSquaresFit(lstPoints, 1)
                                    For q = 0 To Sensitivity - 1
                                        Graph.Series(i).Points(j + q).YValues(0) = mySmooth.F(myCurve, lstPoints(q).X)
                                    Next
                                Next
                            Catch
                            End Try
                        End If
                    End If
                End If
            Next


            Graph.Invalidate()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inverse of Deg's non-rate Fahrenheit conversion, rounded to Rounding places: 392 gives 200
    ''' and 390 gives 198.89.
    ''' </summary>
    Public Function fahrenheitToCelcius(ByVal FahrenheitVal As Double, Optional ByVal Rounding As Integer = 2) As Double
        Return Math.Round((FahrenheitVal - 32) / 1.8, Rounding)
    End Function

    ''' <summary>
    ''' Averages the rows in blocks, over four columns: 8–11, or 12–15 when Delta is set. Each block
    ''' of Sensitivity rows receives the column means. At least 4 rows are needed, and no block
    ''' starts on the last row. Any exception ends the pass silently, with earlier blocks already
    ''' written. Example with 10 rows and Sensitivity 4: rows 0–3 and 4–7 are averaged, and the
    ''' block at 8 throws reading row 10, leaving rows 8 and 9 unchanged.
    ''' </summary>
    Public Sub SmoothDT(ByVal DT As DataTable, ByVal Sensitivity As Integer, Optional ByVal Delta As Boolean = False)
        Dim i As Integer
        Dim k As Integer
        Dim div As Integer
        Dim ptMax As Integer
        Dim sum As Double
        Dim CPM As Double
        Dim AvgCPM As Double
        Dim DeltaTemp As Double

        Dim ColDiff As Integer = 0
        ' The Delta columns sit four places after the default ones.
        If Delta = True Then ColDiff = 4
        Try
            ptMax = DT.Rows.Count - 1
            If ptMax >= 3 Then
                div = ptMax / Sensitivity
                If ptMax > 1 Then
                    For i = 0 To ptMax - 1 Step Sensitivity
                        CPM = 0
                        sum = 0
                        AvgCPM = 0
                        DeltaTemp = 0

                        'these are the range of indexes that need to be averaged
                        For k = 0 To Sensitivity - 1
                            sum += DT.Rows(i + k)(8 + ColDiff)
                            CPM += DT.Rows(i + k)(9 + ColDiff)
                            AvgCPM += DT.Rows(i + k)(10 + ColDiff)
                            DeltaTemp += DT.Rows(i + k)(11 + ColDiff)
                        Next
                        sum /= Sensitivity
                        CPM /= Sensitivity
                        AvgCPM /= Sensitivity
                        DeltaTemp /= Sensitivity

                        For k = 0 To Sensitivity - 1
                            DT.Rows(i + k)(8 + ColDiff) = sum
                            DT.Rows(i + k)(9 + ColDiff) = CPM
                            DT.Rows(i + k)(10 + ColDiff) = AvgCPM
                            DT.Rows(i + k)(11 + ColDiff) = DeltaTemp
                        Next
                    Next
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the named series from scratch. It smooths a copy of DTFrom using the Delta columns,
    ''' then pairs X from column 0 of DTXFrom with Y from column DTYInt of the copy, row by row.
    ''' DTFrom needs at least as many rows as DTXFrom. Both values pass through ToString and CDbl,
    ''' so the cells must hold numeric text.
    ''' </summary>
    Public Sub SmoothGraphSeriesFromDT(ByVal Graph As Chart, ByVal SeriesName As String, ByVal DTFrom As DataTable, ByVal DTXFrom As DataTable, ByVal DTYInt As Integer, ByVal RoRSensitivity As Integer)
        '3,4 rolling average RoR draw

        Dim TempDT As DataTable

        TempDT = SmoothDTAsDT(DTFrom, RoRSensitivity, True)

        Dim i, iMax As Integer

        Graph.Series(SeriesName).Points.Clear()

        iMax = DTXFrom.Rows.Count - 1

        For i = 0 To iMax
            Graph.Series(SeriesName).Points.AddXY(CDbl(DTXFrom.Rows(i)(0).ToString), CDbl(TempDT.Rows(i)(DTYInt).ToString))
        Next
        ' The smoothed copy is no longer needed once the points hold its values.
        TempDT.Dispose()
        Return

    End Sub

    ''' <summary>
    ''' DataTable.Copy duplicates both the schema and the rows, so smoothing the copy leaves the
    ''' caller's DT untouched.
    ''' </summary>
    Public Function SmoothDTAsDT(ByVal DT As DataTable, ByVal Sensitivity As Integer, Optional ByVal Delta As Boolean = False) As DataTable
        Dim OutDT As DataTable

        OutDT = DT.Copy
        SmoothDT(OutDT, Sensitivity, Delta)
        Return OutDT
    End Function

    ''' <summary>
    ''' Thins a series to every Sensitivity-th point, starting with the first: 10 points with
    ''' Sensitivity 3 keeps indices 0, 3, 6 and 9. The target is cleared before the source is
    ''' counted, so passing the same name twice leaves that series empty.
    ''' </summary>
    Public Sub TrendGraphFromGraph(ByVal Graph As Chart, ByVal SeriesNameFrom As String, ByVal SeriesNameTo As String, ByVal Sensitivity As Integer)
        Dim ptMax As Integer
        Dim i As Integer

        'take every n-th point
        Dim dp As DataPoint

        Graph.Series(SeriesNameTo).Points.Clear()
        ptMax = Graph.Series(SeriesNameFrom).Points.Count - 1

        For i = 0 To ptMax Step Sensitivity
            dp = Graph.Series(SeriesNameFrom).Points(i)
            Graph.Series(SeriesNameTo).Points.AddXY(dp.XValue, dp.YValues(0))
            dp = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Same thinning as TrendGraphFromGraph, but over table rows. Cell values go to AddXY as they
    ''' are, without conversion.
    ''' </summary>
    Public Sub TrendGraphFromDataTable(ByVal DT As DataTable, ByVal Graph As Chart, ByVal XColumnInt As Integer, ByVal YColumnInt As Integer, ByVal SeriesNameTo As String, ByVal Sensitivity As Integer)
        Dim ptMax As Integer
        Dim i As Integer

        'take every n-th row
        Dim dr As DataRow

        Graph.Series(SeriesNameTo).Points.Clear()
        ptMax = DT.Rows.Count - 1

        For i = 0 To ptMax Step Sensitivity
            dr = DT.Rows(i)
            Graph.Series(SeriesNameTo).Points.AddXY(dr(XColumnInt), dr(YColumnInt))
            dr = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Builds a new DataSet. dt_Probat gets one Time row per point of B2pFlBz. dt_Cauldron gets 16
    ''' columns with no type given, which makes them String. Columns 0–7 come from the Y values of
    ''' eight named series at the same index, and 8–15 are copied from OrigDS's dt_Cauldron. Each of
    ''' those series, and OrigDS's rows, must have at least as many entries as B2pFlBz. OrigDS is
    ''' required despite its Nothing default.
    ''' </summary>
    Public Function UpdateGraphToDS(ByVal Graph As Chart, ByVal CPMGraph As Chart, Optional ByVal AppendData As Boolean = False, Optional ByVal OrigDS As DataSet = Nothing) As DataSet

        Dim ds As DataSet
        Dim dt_Probat As DataTable
        Dim dt_Cauldron As DataTable
        Dim strB2pFlBzTemp As String
        Dim strB2pFlBzCPM As String
        Dim strB2pFlBzROR As String
        Dim strB2pTm As String
        Dim strB2pFlBzGas As String
        Dim strB2pFlBzFan As String
        Dim strCauldronBT As String
        Dim strCauldronET As String
        Dim strCauldronTimeTemp As String
        Dim strCauldronROR As String
        Dim strCauldronTimeROR As String
        Dim strB2pAC As String
        Dim strCo2FanThreshold As String
        Dim strCo2FanTemp As String
        Dim strCo2GasThreshold As String
        Dim strCo2GasTemp As String
        Dim NumPoints As Integer
        Dim Rowpointer As Integer

        ds = New DataSet("dsProfile")
        dt_Probat = New DataTable("dt_Probat")
        dt_Cauldron = New DataTable("dt_Cauldron")

        dt_Probat.Clear()
        dt_Probat.Columns.Add("Time")

        dt_Cauldron.Clear()
        dt_Cauldron.Columns.Add("B2pFlBzTemp")
        dt_Cauldron.Columns.Add("B2pFlBzCPM")
        dt_Cauldron.Columns.Add("B2pFlBzROR")
        dt_Cauldron.Columns.Add("B2pTm")
        dt_Cauldron.Columns.Add("B2pFlBzGas")
        dt_Cauldron.Columns.Add("B2pFlBzFan")
        dt_Cauldron.Columns.Add("CauldronBT")
        dt_Cauldron.Columns.Add("CauldronET")
        dt_Cauldron.Columns.Add("CauldronTimeTemp")
        dt_Cauldron.Columns.Add("CauldronROR")
        dt_Cauldron.Columns.Add("CauldronTimeROR")
        dt_Cauldron.Columns.Add("B2pAC")
        dt_Cauldron.Columns.Add("Co2FanThreshold")
        dt_Cauldron.Columns.Add("Co2FanTemp")
        dt_Cauldron.Columns.Add("Co2GasThreshold")
        dt_Cauldron.Columns.Add("Co2GasTemp")

        ds.Tables.Add(dt_Probat)
        ds.Tables.Add(dt_Cauldron)

        ' This is the last index, not a count. The point count of B2pFlBz drives every lookup
        ' below.
        NumPoints = Graph.Series("B2pFlBz").Points.Count - 1
        For Rowpointer = 0 To NumPoints
            ds.Tables("dt_Probat").Rows.Add(Graph.Series("B2pFlBz").Points(Rowpointer).XValue)

            strB2pFlBzTemp = Graph.Series("B2pFlBzTemp").Points(Rowpointer).YValues(0)
            strB2pFlBzCPM = Graph.Series("B2pFlBzCPM").Points(Rowpointer).YValues(0)
            strB2pFlBzROR = Graph.Series("B2pFlBzRoR").Points(Rowpointer).YValues(0)
            strB2pTm = Graph.Series("B2pTm").Points(Rowpointer).YValues(0)
            strB2pFlBzGas = Graph.Series("B2pGas").Points(Rowpointer).YValues(0)
            strB2pFlBzFan = Graph.Series("B2pFan").Points(Rowpointer).YValues(0)
            strCauldronBT = Graph.Series("CauldronBT").Points(Rowpointer).YValues(0)
            strCauldronET = Graph.Series("CauldronET").Points(Rowpointer).YValues(0)

            strCauldronTimeTemp = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(8).ToString
            strCauldronROR = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(9).ToString
            strCauldronTimeROR = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(10).ToString
            strB2pAC = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(11).ToString
            ' Columns 12–15 are read inside their own Try, so an OrigDS table without them does
            ' not abort building the row.
            Try
                strCo2FanThreshold = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(12).ToString
                strCo2FanTemp = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(13).ToString
                strCo2GasThreshold = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(14).ToString
                strCo2GasTemp = OrigDS.Tables("dt_Cauldron").Rows(Rowpointer)(15).ToString
            Catch
            End Try

            ' The argument order must match the order the columns were added above.
            ds.Tables("dt_Cauldron").Rows.Add(strB2pFlBzTemp, strB2pFlBzCPM, strB2pFlBzROR, strB2pTm, strB2pFlBzGas, strB2pFlBzFan, strCauldronBT, strCauldronET, strCauldronTimeTemp, strCauldronROR, strCauldronTimeROR, strB2pAC, strCo2FanThreshold, strCo2FanTemp, strCo2GasThreshold, strCo2GasTemp)
        Next

        Return ds
    End Function
    ''' <summary>
    ''' Copies OrigDS, then overwrites the gas, fan and drum columns (4, 5 and 16) of dt_Cauldron
    ''' from the matching points of B2pGas, B2pFan and B2pDrum. The row count is taken from the
    ''' second series by index, so the table and those three series need that many entries.
    ''' dt_Cauldron needs at least 17 columns. Values pass through String on the way in.
    ''' </summary>
    Public Function UpdateGasFan(ByVal Graph As Chart, ByVal OrigDS As DataSet) As DataSet
        Dim NewDS As DataSet
        Dim strB2pFlBzGas, strB2pFlBzFan, strB2pDrum As String
        Dim max, i As Integer

        NewDS = OrigDS.Copy
        max = Graph.Series(1).Points.Count - 1
        For i = 0 To max
            strB2pFlBzGas = Graph.Series("B2pGas").Points(i).YValues(0)
            strB2pFlBzFan = Graph.Series("B2pFan").Points(i).YValues(0)
            strB2pDrum = Graph.Series("B2pDrum").Points(i).YValues(0)
            NewDS.Tables("dt_Cauldron").Rows(i)(4) = strB2pFlBzGas
            NewDS.Tables("dt_Cauldron").Rows(i)(5) = strB2pFlBzFan
            NewDS.Tables("dt_Cauldron").Rows(i)(16) = strB2pDrum
        Next
        Return NewDS
    End Function

    ''' <summary>
    ''' Returns Base64 text that AES_Decrypt turns back into the input when given the same pass. Any
    ''' exception is rethrown to the caller.
    ''' </summary>
    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim hash() As Byte
        Try
            ReDim hash(31)
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.Encoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = CipherMode.ECB
            Dim Encryptor As ICryptoTransform = AES.CreateEncryptor
            Dim Buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(input)
            Return Convert.ToBase64String(Encryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Expects Base64 text from AES_Encrypt and derives the key exactly as it does. Any exception
    ''' is rethrown to the caller.
    ''' </summary>
    Public Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim Decryptor As ICryptoTransform
        Dim Buffer As Byte()
        Dim hash() As Byte
        Try
            ReDim hash(31)
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.Encoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = CipherMode.ECB
            Decryptor = AES.CreateDecryptor
            Buffer = Convert.FromBase64String(input)
            Return System.Text.Encoding.ASCII.GetString(Decryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' FindTurnPoint fills Time with the index of the lowest point, not a clock time, and Temp with
    ''' that point's Y value.
    ''' </summary>
    Public Class TPointer
        Public Time As Integer
        Public Temp As Double
    End Class

    ''' <summary>
    ''' Finds the lowest Y in the temperature series, or in CompareTemp when CompareVals is set, and
    ''' marks it. The marker series is cleared first, so an old marker disappears even when nothing
    ''' is found. If no point is below the 1000 starting value, for example in an empty series, no
    ''' marker is drawn and the result is Temp 1000 with Time 0.
    ''' </summary>
    Public Function FindTurnPoint(ByVal Graph As Chart, Optional ByVal AdjacentGraph As Chart = Nothing, Optional ByVal CompareVals As Boolean = False, Optional ByVal IsRoasting As Boolean = False) As TPointer
        Dim TP As TPointer
        Dim i As Integer
        Dim Finder As Double
        Dim Val As Double
        Dim TPindex As Integer
        Dim TempSeries As String
        Dim MarkerSeries As String
        Dim strTime As String
        Dim MaxPoint As Integer
        Dim dp As DataPoint
        Dim dpAdjacent As DataPoint

        TP = New TPointer
        Finder = 1000
        Val = 0
        TPindex = 0
        TempSeries = "B2pFlBzTemp"
        MarkerSeries = "MiscPoints"
        If CompareVals Then
            TempSeries = "CompareTemp"
            MarkerSeries = "CompareMiscPoints"
        End If
        Graph.Series(MarkerSeries).Points.Clear()

        Try
            'the turn point is the lowest temperature of the roast
            MaxPoint = Graph.Series(TempSeries).Points.Count - 1
            For i = 0 To MaxPoint
                ' The comparison is strict, so the earliest of equal minima is kept.
                If Graph.Series(TempSeries).Points(i).YValues(0) < Finder Then
                    Finder = Graph.Series(TempSeries).Points(i).YValues(0)
                    Val = Graph.Series(TempSeries).Points(i).XValue
                    TPindex = i
                End If
            Next
        Catch ex As Exception
            ' The error is shown, then the method goes on with whatever minimum was found so far.
            MsgBox(ex.Message)
        End Try

        ' X is taken as minutes: 1.5 becomes 90 seconds, giving "01:30".
        strTime = ConvertToTime(Val * 60)
        TP.Time = TPindex
        TP.Temp = Finder

        If Finder <> 1000 Then
            'mark the turn point
            dp = Graph.Series(MarkerSeries).Points.Add(Graph.ChartAreas("ChartArea1").AxisY.Maximum)
            dp.XValue = Val
            If CompareVals Then
                dp.ToolTip = "TP: " & strTime
            Else
                dp.ToolTip = "TP:  " & strTime
            End If
            dp = Nothing

            ' The adjacent chart is marked at the same X only when it has chart areas. Its marker
            ' series is cleared only in that case.
            If AdjacentGraph IsNot Nothing AndAlso AdjacentGraph.ChartAreas.Count <> 0 Then
                AdjacentGraph.Series(MarkerSeries).Points.Clear()
                dpAdjacent = AdjacentGraph.Series(MarkerSeries).Points.Add(AdjacentGraph.ChartAreas("ChartArea1").AxisY.Maximum)
                dpAdjacent.XValue = Val
                If CompareVals Then
                    dpAdjacent.ToolTip = "TP: " & strTime
                Else
                    dpAdjacent.ToolTip = "TP:  " & strTime
                End If
                dpAdjacent = Nothing
            End If
        End If

        TP.Time = TPindex
        TP.Temp = Finder
        Return TP
    End Function
    ''' <summary>
    ''' Writes each ProfileString point as "x,tooltip" followed by "Rules:", after a leading
    ''' "Rules:". Line breaks in tooltips become spaces. Example: X 2 with tooltip "Gas" + CRLF +
    ''' "50" gives "Rules:2,Gas 50Rules:". On any error, such as a missing series, it returns what
    ''' was built so far.
    ''' </summary>
    Public Function NotestoString(ByVal Graph As Chart, Optional ByVal Comparevals As Boolean = False) As String
        Dim dp As DataPoint
        Dim rslt As String

        rslt = "Rules:"
        Try
            For Each dp In Graph.Series("ProfileString").Points
                rslt = rslt & dp.XValue & "," & Replace(dp.ToolTip, vbCrLf, " ") & "Rules:"
            Next
            Return rslt
        Catch
            Return rslt
        End Try

    End Function

    ''' <summary>
    ''' Reverses RulesToListviewItems. Nonempty item text means enabled. Sub-items 1–5 lose their
    ''' last character, the unit letter or "%", while Instances in sub-item 6 is read whole.
    ''' Temperatures are converted to Celsius according to TUnit, and an unknown TUnit leaves them
    ''' 0. An empty sub-item makes Substring throw, which is not caught. An empty view gives an
    ''' empty list.
    ''' </summary>
    Public Function ListviewToRules(ByVal lstRules As ListView, ByVal TUnit As Integer) As List(Of Rule)
        Dim rc As Integer
        Dim rslt As String
        Dim RuleRow As Rule
        Dim Rules As List(Of Rule)

        If lstRules.Items.Count = 0 Then
            Return New List(Of Rule)
        End If
        Rules = New List(Of Rule)

        rslt = "0"
        For rc = 0 To lstRules.Items.Count - 1
            If lstRules.Items(rc).Text <> "" Then
                rslt = "1"
            Else
                rslt = "0"
            End If

            RuleRow = New Rule
            With RuleRow
                .isEnabled = rslt
                Select Case TUnit 'Temp unit
                    Case 0 'C
                        .FromTemp = lstRules.Items(rc).SubItems.Item(1).Text.Substring(0, lstRules.Items(rc).SubItems.Item(1).Text.Length - 1)
                        .ToTemp = lstRules.Items(rc).SubItems.Item(2).Text.Substring(0, lstRules.Items(rc).SubItems.Item(2).Text.Length - 1)
                    Case 1 'F
                        ' Example: "390F" becomes 390, then 198.89, stored as 199 in the Integer
                        ' field.
                        .FromTemp = fahrenheitToCelcius(CInt(lstRules.Items(rc).SubItems.Item(1).Text.Substring(0, lstRules.Items(rc).SubItems.Item(1).Text.Length - 1)), 2)
                        .ToTemp = fahrenheitToCelcius(CInt(lstRules.Items(rc).SubItems.Item(2).Text.Substring(0, lstRules.Items(rc).SubItems.Item(2).Text.Length - 1)), 2)
                    Case 2 'K
                        ' Example: "473K" gives 199.85, stored as 200.
                        .FromTemp = CDbl(lstRules.Items(rc).SubItems.Item(1).Text.Substring(0, lstRules.Items(rc).SubItems.Item(1).Text.Length - 1)) - 273.15
                        .ToTemp = CDbl(lstRules.Items(rc).SubItems.Item(2).Text.Substring(0, lstRules.Items(rc).SubItems.Item(2).Text.Length - 1)) - 273.15
                End Select
                .Gas = lstRules.Items(rc).SubItems.Item(3).Text.Substring(0, lstRules.Items(rc).SubItems.Item(3).Text.Length - 1)
                .Fan = lstRules.Items(rc).SubItems.Item(4).Text.Substring(0, lstRules.Items(rc).SubItems.Item(4).Text.Length - 1)
                .DrumSpeed = lstRules.Items(rc).SubItems.Item(5).Text.Substring(0, lstRules.Items(rc).SubItems.Item(5).Text.Length - 1)
                .Instances = lstRules.Items(rc).SubItems.Item(6).Text

            End With
            Rules.Add(RuleRow)
        Next

        Return Rules
    End Function

    ''' <summary>
    ''' Builds one item per rule in the column order ListviewToRules reads. Temperatures are
    ''' formatted with 0 decimals plus the unit letter, and gas, fan and drum get "%". An empty list
    ''' returns Nothing rather than an empty list.
    ''' </summary>
    Public Function RulesToListviewItems(ByVal lstRules As List(Of Rule), ByVal TUnit As Integer) As List(Of ListViewItem)
        Dim rc As Integer
        Dim rslt As String
        Dim Rules As List(Of ListViewItem)

        If lstRules.Count = 0 Then
            Return Nothing
        End If
        Rules = New List(Of ListViewItem)

        TempUnit = TUnit

        rslt = ""
        For rc = 0 To lstRules.Count - 1
            If lstRules(rc).isEnabled <> 0 Then
                rslt = "Active"
            Else
                rslt = ""
            End If

            Dim itm = New ListViewItem
            itm.Text = rslt
            With itm
                .SubItems.Add(Deg(lstRules(rc).FromTemp, True, False, 0))
                .SubItems.Add(Deg(lstRules(rc).ToTemp, True, False, 0))
                .SubItems.Add(lstRules(rc).Gas & "%")
                .SubItems.Add(lstRules(rc).Fan & "%")
                .SubItems.Add(lstRules(rc).DrumSpeed & "%")
                .SubItems.Add(lstRules(rc).Instances)
            End With
            Rules.Add(itm)
        Next

        Return Rules
    End Function

    ''' <summary>
    ''' Writes "Rules:" followed by each rule as seven comma-separated integers ending in "Rules:".
    ''' Example: {1,200,210,50,60,70,2} gives "Rules:1,200,210,50,60,70,2Rules:". An empty list
    ''' gives "Rules:", and any exception, such as a Nothing list, gives "".
    ''' </summary>
    Public Function RulesToString(ByVal RuleCol As List(Of Rule)) As String

        Try
            If RuleCol.Count = 0 Then
                Return "Rules:"
            End If
            Dim rslt As String = "Rules:"
            For rc As Integer = 0 To RuleCol.Count - 1
                rslt = rslt & RuleCol(rc).isEnabled & ","
                rslt = rslt & RuleCol(rc).FromTemp & ","
                rslt = rslt & RuleCol(rc).ToTemp & ","
                rslt = rslt & RuleCol(rc).Gas & ","
                rslt = rslt & RuleCol(rc).Fan & ","
                rslt = rslt & RuleCol(rc).DrumSpeed & ","
                rslt = rslt & RuleCol(rc).Instances & "Rules:"
            Next
            Return rslt
        Catch : Return ""
        End Try
    End Function

    ''' <summary>
    ''' Splits on the "Rules:" marker. Segment 0, the text before the first marker, is skipped, and
    ''' so are empty segments such as the trailing one. The example string from RulesToString yields
    ''' one rule, "Rules:" alone yields an empty list and "" yields Nothing. Fields are read by
    ''' position and converted from String to Integer. Fewer than seven fields, or non-numeric text,
    ''' throws to the caller.
    ''' </summary>
    Public Function StringToRules(ByVal RuleStr As String) As List(Of Rule)
        Dim InternalRule As Rule
        Dim InternalRuleStr As String()
        Dim rc As Integer
        Dim Rules As List(Of Rule)

        Rules = New List(Of Rule)
        If RuleStr = "" Then Return Nothing

        InternalRuleStr = Split(RuleStr, "Rules:")

        For rc = 1 To InternalRuleStr.Count - 1
            If InternalRuleStr(rc) <> "" Then
                InternalRule = New Rule
                Dim rstr() As String
                rstr = Split(InternalRuleStr(rc), ",")
                InternalRule.isEnabled = rstr(0)
                InternalRule.FromTemp = rstr(1)
                InternalRule.ToTemp = rstr(2)
                InternalRule.Gas = rstr(3)
                InternalRule.Fan = rstr(4)
                InternalRule.DrumSpeed = rstr(5)
                InternalRule.Instances = rstr(6)
                Rules.Add(InternalRule)
            End If
        Next
        Return Rules

    End Function
End Class
