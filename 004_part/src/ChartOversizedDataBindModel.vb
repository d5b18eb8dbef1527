Imports System.Data
Imports Syncfusion.Windows.Forms.Chart
Imports Syncfusion.Web.UI.WebControls.Chart

Namespace ChartImportData

    ''' <summary>
    ''' A chart series' points read from two columns of a DataTable: X a date-time, Y a number. The
    ''' graph pages build the table (compressed when a node has many readings) and hand this model to
    ''' the series as its SeriesModel; their tooltip and label handlers read the points back.
    ''' </summary>
    Public Class ChartOversizedDataBindModel
        Implements IChartSeriesModel

        Private ReadOnly chart As ChartWebControl
        Private ReadOnly table As DataTable
        Private ReadOnly xColumn As String
        Private ReadOnly yColumn As String

        Public Sub New(ByVal chart As ChartWebControl, ByVal table As DataTable, ByVal xColumn As String, ByVal yColumn As String)
            Me.chart = chart
            Me.table = table
            Me.xColumn = xColumn
            Me.yColumn = yColumn
        End Sub

        ''' <summary>Number of points; a missing table (the page's data query failed) has none.</summary>
        Public ReadOnly Property Count As Integer Implements IChartSeriesModel.Count
            Get
                If table Is Nothing Then Return 0
                Return table.Rows.Count
            End Get
        End Property

        ''' <summary>The point's time stamp.</summary>
        Public Function GetXData(ByVal index As Integer) As DateTime
            Return CDate(table.Rows(index)(xColumn))
        End Function

        ''' <summary>The point's X on a date-time axis (OLE Automation date).</summary>
        Public Function GetX(ByVal index As Integer) As Double Implements IChartSeriesModel.GetX
            Return GetXData(index).ToOADate()
        End Function

        Public Function GetY(ByVal index As Integer) As Double() Implements IChartSeriesModel.GetY
            Return New Double() {CDbl(table.Rows(index)(yColumn))}
        End Function

    End Class

End Namespace
