' Stand-in for Syncfusion's grid grouping web control: binds a DataTable (or the data of the
' SqlDataSource named by DataSourceID), renders it as an HTML table of its visible columns, raises
' QueryCellStyleInfo for each header and record cell and applies the style the handler set; the
' Excel export sends the same table as a download.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports Syncfusion.Windows.Forms.Grid

Namespace Syncfusion.Windows.Forms.Grid

    Public Enum GridHorizontalAlignment
        Left
        Center
        Right
    End Enum

    ''' <summary>How one cell (or, as AnyCell, every cell of a column or grid) is shown.</summary>
    <Serializable>
    Public Class GridStyleInfo
        Public Property HorizontalAlignment As GridHorizontalAlignment = GridHorizontalAlignment.Left
        Public Property BackColor As Color = Color.Empty
        Public Property CellValue As Object
        Public Property Format As String
        Public Property WrapText As Boolean = True
    End Class

End Namespace

Namespace Syncfusion.Grouping

    ''' <summary>One row of the bound data.</summary>
    Public Class Record
        Private ReadOnly row As DataRow
        Public Sub New(row As DataRow)
            Me.row = row
        End Sub
        ''' <summary>The value of any column of the row, visible or not; DBNull for nulls.</summary>
        Public Function GetValue(name As String) As Object
            Return If(row.Table.Columns.Contains(name), row(name), DBNull.Value)
        End Function
    End Class

End Namespace

Namespace Syncfusion.Web.UI.WebControls.Grid.Grouping

    ''' <summary>Header is the column header cell; DataCell is any record cell (all are raised as
    ''' RecordFieldCell).</summary>
    Public Enum GridTableCellType
        ColumnHeaderCell = 1
        Header = 1
        RecordFieldCell = 2
        DataCell = 2
        AlternateRecordFieldCell = 3
        CoveredCell = 4
    End Enum

    Public Class GridAppearance
        Public ReadOnly Property AnyCell As New GridStyleInfo
    End Class

    Public Class GridColumnDescriptor
        Public ReadOnly Property Name As String
        Public ReadOnly Property Appearance As New GridAppearance
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>Column descriptors by name, made on first use, any letter case.</summary>
    Public Class GridColumnDescriptorCollection
        Private ReadOnly descriptors As New Dictionary(Of String, GridColumnDescriptor)(StringComparer.OrdinalIgnoreCase)
        Public Function GetColumnDescriptor(name As String) As GridColumnDescriptor
            If Not descriptors.ContainsKey(name) Then descriptors(name) = New GridColumnDescriptor(name)
            Return descriptors(name)
        End Function
        Friend ReadOnly Property Formats As Dictionary(Of String, String)
            Get
                Return descriptors.Where(Function(d) d.Value.Appearance.AnyCell.Format IsNot Nothing).ToDictionary(Function(d) d.Key, Function(d) d.Value.Appearance.AnyCell.Format)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The columns shown. Until it is changed it follows the data (all its columns); Add starts an
    ''' explicit list, Remove drops a column from the list or from all columns; Reset goes back to all.
    ''' </summary>
    Public Class GridVisibleColumnDescriptorCollection
        Friend Names As List(Of String)
        Private ReadOnly grid As GridGroupingControl
        Friend Sub New(grid As GridGroupingControl)
            Me.grid = grid
        End Sub
        Public Sub Add(name As String)
            If Names Is Nothing Then Names = New List(Of String)
            If Not Names.Contains(name, StringComparer.OrdinalIgnoreCase) Then Names.Add(name)
        End Sub
        Public Sub Remove(name As Object)
            If Names Is Nothing Then Names = grid.AllColumns()
            Names.RemoveAll(Function(n) String.Equals(n, CStr(name), StringComparison.OrdinalIgnoreCase))
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Shown().Count
            End Get
        End Property
        Public Sub Reset()
            Names = Nothing
        End Sub
        Friend Function Shown() As List(Of String)
            Return If(Names, grid.AllColumns())
        End Function
    End Class

    Public Class GridTableDescriptor
        Public ReadOnly Property Columns As New GridColumnDescriptorCollection
        Public ReadOnly Property VisibleColumns As GridVisibleColumnDescriptorCollection
        Public Property AllowColumnResize As Boolean
        Friend Sub New(grid As GridGroupingControl)
            VisibleColumns = New GridVisibleColumnDescriptorCollection(grid)
        End Sub
    End Class

    Public Class GridDisplayElement
        Public ReadOnly Property ParentRecord As Syncfusion.Grouping.Record
        Friend Sub New(record As Syncfusion.Grouping.Record)
            ParentRecord = record
        End Sub
    End Class

    Public Class GridTableCellIdentity
        Public ReadOnly Property TableCellType As GridTableCellType
        Public ReadOnly Property Column As GridColumnDescriptor
        Public ReadOnly Property DisplayElement As GridDisplayElement
        Friend Sub New(type As GridTableCellType, column As GridColumnDescriptor, element As GridDisplayElement)
            TableCellType = type
            Me.Column = column
            DisplayElement = element
        End Sub
    End Class

    Public Class GridTableCellStyleInfoEventArgs
        Inherits EventArgs
        Public ReadOnly Property TableCellIdentity As GridTableCellIdentity
        Public ReadOnly Property Style As GridStyleInfo
        Public Property Handled As Boolean
        Friend Sub New(identity As GridTableCellIdentity, style As GridStyleInfo)
            TableCellIdentity = identity
            Me.Style = style
        End Sub
    End Class

    Public Class GridGroupingControl
        Inherits WebControl

        Private table As DataTable
        Private source As Object
        Public ReadOnly Property TableDescriptor As GridTableDescriptor
        Public ReadOnly Property Appearance As New GridAppearance
        Public Property PageSize As Integer
        Public Property CurrentPage As Integer
        Public Property DataSourceID As String
        Public Event QueryCellStyleInfo As EventHandler(Of GridTableCellStyleInfoEventArgs)

        Public Sub New()
            TableDescriptor = New GridTableDescriptor(Me)
        End Sub

        ''' <summary>The data set with DataSource, or the table read from DataSourceID.</summary>
        Public Property DataSource As Object
            Get
                If source Is Nothing Then
                    EnsureData()
                    Return table
                End If
                Return source
            End Get
            Set(value As Object)
                source = value
            End Set
        End Property

        Public Overrides Sub DataBind()
            OnDataBinding(EventArgs.Empty)
            If source Is Nothing AndAlso Not String.IsNullOrEmpty(DataSourceID) Then
                table = SelectFromDataSource()
            Else
                table = ToTable(source)
            End If
        End Sub

        Private Shared Function ToTable(data As Object) As DataTable
            If data Is Nothing Then Return Nothing
            If TypeOf data Is DataTable Then Return DirectCast(data, DataTable)
            If TypeOf data Is DataView Then Return DirectCast(data, DataView).ToTable()
            If TypeOf data Is DataSet Then Return DirectCast(data, DataSet).Tables(0)
            Throw New NotSupportedException("The grid binds a DataTable, DataView or DataSet.")
        End Function

        Private Function SelectFromDataSource() As DataTable
            Dim control = TryCast(NamingContainer.FindControl(DataSourceID), IDataSource)
            If control Is Nothing Then Throw New InvalidOperationException("No data source control with ID " & DataSourceID)
            Dim result As DataTable = Nothing
            control.GetView("").Select(DataSourceSelectArguments.Empty, Sub(data) result = ToTable(data))
            Return result
        End Function

        Private Sub EnsureData()
            If table Is Nothing AndAlso Not String.IsNullOrEmpty(DataSourceID) Then DataBind()
        End Sub

        Friend Function AllColumns() As List(Of String)
            EnsureData()
            If table Is Nothing Then Return New List(Of String)
            Return table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
        End Function

        ' The bound rows and the layout set on the first request go with the page's view state.
        Protected Overrides Function SaveViewState() As Object
            Return New Object() {MyBase.SaveViewState(), If(String.IsNullOrEmpty(DataSourceID), SaveTable(table), Nothing),
                                 TableDescriptor.VisibleColumns.Names?.ToArray(), TableDescriptor.Columns.Formats, Appearance.AnyCell.WrapText, PageSize, CurrentPage}
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim state = DirectCast(savedState, Object())
            MyBase.LoadViewState(state(0))
            If table Is Nothing Then table = LoadTable(state(1))
            Dim names = DirectCast(state(2), String())
            If names IsNot Nothing Then TableDescriptor.VisibleColumns.Names = names.ToList()
            For Each pair In DirectCast(state(3), Dictionary(Of String, String))
                TableDescriptor.Columns.GetColumnDescriptor(pair.Key).Appearance.AnyCell.Format = pair.Value
            Next
            Appearance.AnyCell.WrapText = CBool(state(4))
            PageSize = CInt(state(5))
            CurrentPage = CInt(state(6))
        End Sub

        ' The rows are kept as their plain values (nulls as Nothing), which the view state writes far
        ' more compactly than a serialized DataTable; the columns keep their names and types.
        Private Shared Function SaveTable(table As DataTable) As Object
            If table Is Nothing Then Return Nothing
            Return New Object() {table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray(),
                                 table.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType).ToArray(),
                                 table.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray.Select(Function(v) If(Convert.IsDBNull(v), Nothing, v)).ToArray()).ToArray()}
        End Function

        Private Shared Function LoadTable(state As Object) As DataTable
            If state Is Nothing Then Return Nothing
            Dim parts = DirectCast(state, Object())
            Dim names = DirectCast(parts(0), String()), types = DirectCast(parts(1), Type())
            Dim table As New DataTable()
            For i = 0 To names.Length - 1
                table.Columns.Add(names(i), types(i))
            Next
            For Each values As Object() In DirectCast(parts(2), Object()())
                table.Rows.Add(values)
            Next
            Return table
        End Function

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            ' A grid fed by a data source control shows fresh data on every request.
            If Not String.IsNullOrEmpty(DataSourceID) AndAlso source Is Nothing Then DataBind()
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            RenderTable(writer)
        End Sub

        ''' <summary>The visible columns as an HTML table, each cell styled by QueryCellStyleInfo.</summary>
        Friend Sub RenderTable(writer As HtmlTextWriter)
            EnsureData()
            Dim columns = TableDescriptor.VisibleColumns.Shown().Where(Function(c) table IsNot Nothing AndAlso table.Columns.Contains(c)).ToList()
            writer.Write("<table id=""" & ClientID & """ class=""grid"" border=""1"">")
            writer.Write("<tr>")
            For Each name In columns
                Dim column = TableDescriptor.Columns.GetColumnDescriptor(name)
                RenderCell(writer, "th", GridTableCellType.ColumnHeaderCell, column, Nothing, name)
            Next
            writer.Write("</tr>")
            If table IsNot Nothing Then
                For Each row As DataRow In table.Rows
                    Dim element As New GridDisplayElement(New Syncfusion.Grouping.Record(row))
                    writer.Write("<tr>")
                    For Each name In columns
                        RenderCell(writer, "td", GridTableCellType.RecordFieldCell, TableDescriptor.Columns.GetColumnDescriptor(name), element, row(name))
                    Next
                    writer.Write("</tr>")
                Next
            End If
            writer.Write("</table>")
        End Sub

        Private Sub RenderCell(writer As HtmlTextWriter, tag As String, type As GridTableCellType, column As GridColumnDescriptor, element As GridDisplayElement, value As Object)
            ' Only the column's Format is carried over from its AnyCell; the column's
            ' HorizontalAlignment and BackColor, and the grid-wide Appearance apart from WrapText,
            ' are not applied, whereas Syncfusion merges these into each cell's style.
            Dim style As New GridStyleInfo With {.CellValue = value, .[Format] = column.Appearance.AnyCell.[Format]}
            RaiseEvent QueryCellStyleInfo(Me, New GridTableCellStyleInfoEventArgs(New GridTableCellIdentity(type, column, element), style))
            Dim text As String
            ' Format is applied only to DateTime values and everything else goes through
            ' Convert.ToString, whereas Syncfusion also formats numbers with it.
            If TypeOf style.CellValue Is DateTime AndAlso style.[Format] IsNot Nothing Then
                text = CDate(style.CellValue).ToString(style.[Format])
            Else
                text = Convert.ToString(style.CellValue)
            End If
            Dim css = "text-align:" & style.HorizontalAlignment.ToString().ToLowerInvariant() & ";"
            If Not style.BackColor.IsEmpty Then css &= "background-color:" & ColorTranslator.ToHtml(style.BackColor) & ";"
            If Not Appearance.AnyCell.WrapText Then css &= "white-space:nowrap;"
            writer.Write("<" & tag & " style=""" & css & """>" & HttpUtility.HtmlEncode(text) & "</" & tag & ">")
        End Sub
    End Class

    ''' <summary>Stand-in for the grid's pager: all rows are on one page, so it shows nothing.</summary>
    Public Class GridPager
        Inherits WebControl
        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>Sends the grid's table (as the grid renders it) as a spreadsheet download and ends
    ''' the response.</summary>
    Public Class GridExcelExport
        Private ReadOnly grid As GridGroupingControl
        Private ReadOnly fileName As String
        Public Property ExportNestedTable As Boolean
        Public Sub New(grid As GridGroupingControl, fileName As String)
            Me.grid = grid
            Me.fileName = fileName
        End Sub
        ''' <summary>
        ''' No workbook is built: the HTML table is sent with an Excel content type for the
        ''' spreadsheet program to open, and ExportNestedTable is ignored, while Syncfusion's export
        ''' writes a real Excel file.
        ''' </summary>
        Public Sub Export()
            Dim text As New IO.StringWriter
            grid.RenderTable(New HtmlTextWriter(text))
            Dim response = HttpContext.Current.Response
            response.Clear()
            response.ContentType = "application/vnd.ms-excel"
            response.AppendHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.Write("<html><head><meta charset=""utf-8""></head><body>" & text.ToString() & "</body></html>")
            response.End()
        End Sub
    End Class

End Namespace
