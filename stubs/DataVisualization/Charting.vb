' Stand-in for the charting library System.Windows.Forms.DataVisualization, which Mono ships as an
' empty shell. It holds series and points for real, with only the members CDat calls; it draws
' nothing. CDat builds against it where the framework's own assembly is missing (off Windows).
Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Column
        Spline
    End Enum

    Public Class Chart
        Inherits Control
        Public ReadOnly Property Series As New NamedList(Of Series)
        Public ReadOnly Property ChartAreas As New NamedList(Of ChartArea)
    End Class

    ''' <summary>
    ''' A list whose items are also found by name, as the chart's Series and ChartAreas are.
    ''' </summary>
    Public Class NamedList(Of T As INamed)
        Inherits List(Of T)
        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Dim found = Find(Function(x) x.Name = name)
                If found Is Nothing Then Throw New ArgumentException("No item named " & name)
                Return found
            End Get
        End Property
    End Class

    Public Interface INamed
        ReadOnly Property Name As String
    End Interface

    Public Class Series
        Implements INamed
        Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String Implements INamed.Name
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public ReadOnly Property Points As New DataPointCollection
    End Class

    Public Class ChartArea
        Implements INamed
        Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String Implements INamed.Name
        Public ReadOnly Property AxisY As New Axis
    End Class

    Public Class Axis
        Public Property Maximum As Double = Double.NaN
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValues As Double()
        Public Property ToolTip As String = ""
    End Class

    Public Class DataPointCollection
        Inherits List(Of DataPoint)

        Public Function AddXY(xValue As Object, yValue As Object) As Integer
            Add(New DataPoint With {.XValue = CDbl(xValue), .YValues = {CDbl(yValue)}})
            Return Count - 1
        End Function

        Public Overloads Function Add(yValue As Double) As DataPoint
            Dim point As New DataPoint With {.YValues = {yValue}}
            Add(point)
            Return point
        End Function
    End Class
End Namespace
