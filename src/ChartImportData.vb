Imports Syncfusion.Windows.Forms.Chart

Namespace ChartImportData

    ''' <summary>
    ''' A chart series over a DataTable: X is a date column, Y a number column. The chart reads X as
    ''' an OLE Automation date (its DateTime axis); the pages read the date back with GetXData.
    ''' </summary>
    Public Class ChartOversizedDataBindModel
        Implements IChartSeriesModel

        Private ReadOnly table As DataTable
        Private ReadOnly xColumn As String
        Private ReadOnly yColumn As String

        Public Sub New(ByVal chart As Syncfusion.Web.UI.WebControls.Chart.ChartWebControl, ByVal table As DataTable, ByVal xColumn As String, ByVal yColumn As String)
            Me.table = table
            Me.xColumn = xColumn
            Me.yColumn = yColumn
        End Sub

        Public ReadOnly Property Count() As Integer Implements IChartSeriesModel.Count
            Get
                Return If(table Is Nothing, 0, table.Rows.Count)
            End Get
        End Property

        Public Function GetXData(ByVal index As Integer) As Object
            Return table.Rows(index)(xColumn)
        End Function

        Public Function GetX(ByVal index As Integer) As Double Implements IChartSeriesModel.GetX
            Return CDate(GetXData(index)).ToOADate()
        End Function

        ''' <summary>The Y value of the point; NaN where the cell is empty.</summary>
        Public Function GetY(ByVal index As Integer) As Double() Implements IChartSeriesModel.GetY
            Dim value As Object = table.Rows(index)(yColumn)
            Return New Double() {If(IsDBNull(value), Double.NaN, CDbl(value))}
        End Function

    End Class

End Namespace
